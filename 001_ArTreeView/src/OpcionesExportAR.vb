''' <summary>
''' Holds AR export settings with defaults: PDF output, a QR code on the drawing at the lower right,
''' sized and spaced in millimetres, floor orientation, assembled GLB mode, subassemblies included,
''' plus service connection values.
''' </summary>
Public Class OpcionesExportAR
    Public Property GenerarPdf As Boolean = True
    Public Property QrEnPlano As Boolean = True
    Public Property QrPosicion As PosicionQrExportAR = PosicionQrExportAR.InferiorDerecha
    Public Property QrTamMm As Decimal = 20
    Public Property QrMargenMm As Decimal = 5
    ''' <summary>
    ''' QrX and QrY default to zero, and nothing in this class links them to QrPosicion.
    ''' </summary>
    Public Property QrX As Decimal = 0D
    Public Property QrY As Decimal = 0D
    Public Property Orientacion As OrientacionExportAR = OrientacionExportAR.Suelo
    Public Property ModoGlb As ModoGlbExportAR = ModoGlbExportAR.Montado
    Public Property ExportarSubensamblajes As Boolean = True

    ''' <summary>
    ''' Client, account, API key and cache-purge values all start empty and are not checked here.
    ''' </summary>
    Public Property IdCliente As String = String.Empty
    Public Property IdCuentaTokenAR As String = String.Empty
    Public Property ApiBase As String = "https://api.dalrelio.example"
    Public Property ApiKey As String = String.Empty
    ''' <summary>
    ''' Ends in a partial file-name prefix rather than a slash.
    ''' </summary>
    Public Property PublicBase As String = "https://ar.dalrelio.example/arfilesr2/ar-"
    Public Property CloudflareZoneId As String = String.Empty
    Public Property CloudflarePurgeToken As String = String.Empty
End Class
