' Wraps an open SolidWorks document and, in its constructor, splits the saved path into directory,
' name and extension. It also records the title and a short type code. Every property is set once
' there, so later changes to the model are not reflected.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Public Class SolidWorksFile
    ' Propiedades principales del archivo
    Public Property FullName As String
    Public Property FileLocation As String
    Public Property FileNameWithExtension As String
    Public Property FileName As String
    Public Property Extension As String
    Public Property DocumentTitle As String
    Public Property DocumentType As String

    ' Objeto ModelDoc2
    Public Property Model As ModelDoc2

    Public Sub New(swModel As ModelDoc2)

        ' Validación del modelo proporcionado
        If swModel Is Nothing Then
            Throw New ArgumentNullException(NameOf(swModel), "El modelo de SolidWorks no puede ser nulo.")
        End If

        Me.Model = swModel

        ' Ruta completa del archivo
        Dim swModelPath As String = swModel.GetPathName()

        ' Descomponer la ruta en sus partes principales
        If Not String.IsNullOrEmpty(swModelPath) Then
            ' For example, "C:\Piezas\Eje.SLDPRT" gives "C:\Piezas", "Eje.SLDPRT", "Eje" and
            ' ".SLDPRT".
            Me.FullName = swModelPath
            Me.FileLocation = IO.Path.GetDirectoryName(swModelPath)
            Me.FileNameWithExtension = IO.Path.GetFileName(swModelPath)
            Me.FileName = IO.Path.GetFileNameWithoutExtension(swModelPath)
            Me.Extension = IO.Path.GetExtension(swModelPath)
        Else
            ' An unsaved document has no path, so FullName gets placeholder text and the other
            ' parts become empty strings rather than Nothing.
            Me.FullName = "Archivo no guardado"
            Me.FileLocation = ""
            Me.FileNameWithExtension = ""
            Me.FileName = ""
            Me.Extension = ""
        End If

        ' Obtener título y tipo del documento
        Me.DocumentTitle = swModel.GetTitle()
        ' The type is compared as text with the string form of each document-type constant, and if
        ' none matches, DocumentType stays Nothing.
        Dim swDocType As String = swModel.GetType().ToString()

        ' Asignar tipo de documento
        If swDocType = CStr(swDocumentTypes_e.swDocASSEMBLY) Then
            Me.DocumentType = "assy"
        ElseIf swDocType = CStr(swDocumentTypes_e.swDocPART) Then
            Me.DocumentType = "part"
        ElseIf swDocType = CStr(swDocumentTypes_e.swDocDRAWING) Then
            Me.DocumentType = "draw"
        End If
    End Sub
End Class
