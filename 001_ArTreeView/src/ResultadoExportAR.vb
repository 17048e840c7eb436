''' <summary>
''' Carries an export's outcome: success flag, model URL, QR image path, message, and an error list
''' that starts empty.
''' </summary>
Public Class ResultadoExportAR
    Public Property Ok As Boolean
    Public Property UrlModelo As String = String.Empty
    Public Property RutaQrPng As String = String.Empty
    Public Property Mensaje As String = String.Empty
    Public Property Errores As List(Of String) = New List(Of String)()
End Class
