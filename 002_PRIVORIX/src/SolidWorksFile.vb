' Wraps a SolidWorks ModelDoc2 and copies out, at construction, its saved path split into folder,
' name and extension, plus its title and a short type code. Each path field comes from the
' matching System.IO.Path helper applied to the same stored path.
Imports System.IO
Imports SolidWorks.Interop.sldworks

Public Class SolidWorksFile
    Public Property FullName As String
    Public Property FileLocation As String
    Public Property FileNameWithExtension As String
    Public Property FileName As String
    Public Property Extension As String
    Public Property DocumentTitle As String
    Public Property DocumentType As String
    Public Property Model As ModelDoc2

    Sub New(swModel As ModelDoc2)
        ' A null model is rejected before any property is assigned.
        If swModel Is Nothing Then
            Throw New ArgumentNullException(NameOf(swModel), "El modelo de SolidWorks no puede ser nulo.")
        End If
        Me.Model = swModel
        Dim fullPath As String = swModel.GetPathName()
        ' An unsaved document reports an empty path, so FullName gets a placeholder text and every
        ' other path field is set to the empty string.
        If Not String.IsNullOrEmpty(fullPath) Then
            Me.FullName = fullPath
            Me.FileLocation = Path.GetDirectoryName(fullPath)
            Me.FileNameWithExtension = Path.GetFileName(fullPath)
            Me.FileName = Path.GetFileNameWithoutExtension(fullPath)
            Me.Extension = Path.GetExtension(fullPath)
        Else
            Me.FullName = "Archivo no guardado"
            Me.FileLocation = ""
            Me.FileNameWithExtension = ""
            Me.FileName = ""
            Me.Extension = ""
        End If
        Me.DocumentTitle = swModel.GetTitle()
        Dim docType As String = swModel.GetType.ToString()
        ' The type is matched as text: "1" gives "part", "2" "assy" and "3" "draw"; any other
        ' value leaves DocumentType as Nothing.
        Select Case docType
            Case "2"
                Me.DocumentType = "assy"
            Case "1"
                Me.DocumentType = "part"
            Case "3"
                Me.DocumentType = "draw"
        End Select
    End Sub
End Class
