' Example: does the CAD add-in host's part for the ArTreeView dialogs. It creates the CAD
' stand-in (stubs/SolidWorks), opens the model file given on the command line and shows
' F_ExportAR with that application, then F_RUTAS.
'   ArTreeViewExample.exe <model.sldprt|model.sldasm> [language ES|EN|DE|FR|IT|PT]
' With a language the dialog is opened as the add-in does, with the installation's language
' (locked); without one, it keeps the language the user chose last time.
Imports SolidWorks.Interop.sldworks
Imports ArTreeView

Module Program

    <STAThread>
    Sub Main(args As String())
        Application.EnableVisualStyles()
        Dim swApp As SldWorks = New SldWorksClass()
        If args.Length > 0 Then
            Dim errores, avisos As Integer
            If swApp.OpenDoc6(IO.Path.GetFullPath(args(0)), 0, 0, "", errores, avisos) Is Nothing Then
                Console.Error.WriteLine("No se pudo abrir " & args(0) & " (error " & errores & ")")
            End If
        End If

        Dim idioma As String = If(args.Length > 1, args(1), String.Empty)
        Using formulario As New F_ExportAR(swApp, String.Empty, String.Empty, String.Empty, String.Empty, idioma)
            formulario.ShowDialog()
        End Using

        If idioma <> String.Empty Then IDIOMA_INSTALACION = idioma
        Using rutas As New F_RUTAS()
            rutas.ShowDialog()
        End Using
    End Sub

End Module
