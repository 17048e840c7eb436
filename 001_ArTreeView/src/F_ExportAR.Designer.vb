<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class F_ExportAR
    Inherits System.Windows.Forms.Form

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlCabecera As Panel
    Friend WithEvents lblMarca As Label
    Friend WithEvents lblTitulo As Label
    Friend WithEvents cmbIdioma As ComboBox
    Friend WithEvents grpModelo As GroupBox
    Friend WithEvents lblModeloEtiqueta As Label
    Friend WithEvents lblModelo As Label
    Friend WithEvents lblConfiguracionEtiqueta As Label
    Friend WithEvents lblConfiguracion As Label
    Friend WithEvents lblCuentaAr As Label
    Friend WithEvents btnRecargar As Button
    Friend WithEvents grpOpciones As GroupBox
    Friend WithEvents lblModoGlb As Label
    Friend WithEvents cboModoGlb As ComboBox
    Friend WithEvents lblOrientacion As Label
    Friend WithEvents cboOrientacion As ComboBox
    Friend WithEvents chkSubensamblajes As CheckBox
    Friend WithEvents chkGenerarPdf As CheckBox
    Friend WithEvents pnlQr As Panel
    Friend WithEvents chkQrEnPlano As CheckBox
    Friend WithEvents lblQrPosicion As Label
    Friend WithEvents cboQrPosicion As ComboBox
    Friend WithEvents lblQrTam As Label
    Friend WithEvents nudQrTam As NumericUpDown
    Friend WithEvents lblQrTamUnidad As Label
    Friend WithEvents lblQrMargen As Label
    Friend WithEvents nudQrMargen As NumericUpDown
    Friend WithEvents lblQrMargenUnidad As Label
    Friend WithEvents lblQrX As Label
    Friend WithEvents nudQrX As NumericUpDown
    Friend WithEvents lblQrY As Label
    Friend WithEvents nudQrY As NumericUpDown
    Friend WithEvents lblQrCoordenadasUnidad As Label
    Friend WithEvents grpProgreso As GroupBox
    Friend WithEvents barraProgreso As ProgressBar
    Friend WithEvents lblEstado As Label
    Friend WithEvents txtConsola As RichTextBox
    Friend WithEvents grpResultado As GroupBox
    Friend WithEvents picQr As PictureBox
    Friend WithEvents lblUrl As LinkLabel
    Friend WithEvents btnCopiar As Button
    Friend WithEvents btnAbrir As Button
    Friend WithEvents btnTokenAr As Button
    Friend WithEvents btnExportar As Button
    Friend WithEvents btnCerrar As Button
    Friend WithEvents tt As ToolTip

    Private Const ApiBasePredeterminada As String = "https://api.dalrelio.example"
    Private Const PublicBasePredeterminada As String = "https://ar.dalrelio.example/arfilesr2/ar-"
    Private Const ApiKeyCompatibilidad As String = "YOUR-API-KEY"

    Private _swApp As SolidWorks.Interop.sldworks.SldWorks
    Private _modeloActivo As SolidWorks.Interop.sldworks.ModelDoc2
    Private _inicializando As Boolean
    Private _exportando As Boolean
    Private _resultadoEvento As ResultadoExportAR
    Private _idiomaDesdeAddin As Boolean

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
