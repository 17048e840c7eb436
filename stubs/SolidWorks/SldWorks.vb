' Stand-in for the CAD host (SolidWorks): not the real program, only the types and members the
' project's parts call, so their code can run on a machine without it. Main file of the stand-in.
'
' FILES (stubs/SolidWorks)
'   SldWorks.vb       this file: the document format, the application interface SldWorks and its
'                     class SldWorksClass (ProgId "SldWorks.Application"), DocumentSpecification
'   ModelDocument.vb  the document interfaces (ModelDoc2, ModelDoc, PartDoc, AssemblyDoc,
'                     DrawingDoc, ModelDocExtension, Configuration, ConfigurationManager,
'                     CustomPropertyManager, ...) and ModelDocument, the one class that is a part,
'                     an assembly and a drawing at once, with its helper classes
'   ModelFile.vb      the JSON document model (namespace SolidWorks.StandIn), plain classes
'   swconst.vb        SolidWorks.Interop.swconst: the enum values the parts use
' Every interface and the application / document classes are Partial: a part that needs more
' members adds them in its own file here (interface member and implementing member together).
'
' DOCUMENT FORMAT
' A document is a UTF-8 JSON file carrying the real extension: .sldprt (part, type 1), .sldasm
' (assembly, type 2) or .slddrw (drawing, type 3); the type comes from the extension. Every member
' may be left out. Names are matched without regard to case. Lengths are in metres.
'   {
'     "title": "brida",                       shown title; default: the file name
'     "activeConfiguration": "Default",       default: the first configuration
'     "configurations": [ {                   none given: one configuration "Default"
'         "name": "Default", "derived": false, "parent": "",     parent of a derived one
'         "bomPartNoSource": 1,               1 file name, 2 configuration name, 3 user text,
'                                             4 the parent's, 8 the alternate name
'         "alternateName": "",
'         "properties": [ {"name": "Descripcion", "type": 30, "value": "Brida DN50"} ],
'         "material": { ... },                this configuration's material if not the file's
'         "displayStates": ["Estado1"] } ],
'     "properties": [ ... ],                  file-level custom properties; names may repeat;
'                                             a value $PRP:"Other" resolves to Other's value
'     "material": { "name": "AISI 304", "database": "materiales",
'                   "values": [r, g, b, ambient, diffuse, specular, shininess, transparency, emission] },
'     "appearances": [ { "name": "Rojo", "fileName": "rojo.p2m", "primaryColor": 16711680,
'                        "secondaryColor": 0, "transparency": 0, "textureFilename": "",
'                        "textureScaleU": 1, "textureScaleV": 1,
'                        "targets": ["Solido1", "Cara1", "brida-1"],   empty: the whole model
'                        "configuration": "" } ],                      empty: all configurations
'     "bodies": [ { "name": "Solido1", "type": "solid",              or "sheet"
'                   "faces": [ { "name": "Cara1",
'                                "triangles": [x1,y1,z1, x2,y2,z2, x3,y3,z3, ...] } ] } ],
'     "components": [ { "name": "brida-1", "path": "brida.sldprt",  relative to this file's folder
'                       "configuration": "Default",
'                       "transform": [r11,r12,r13, r21,r22,r23, r31,r32,r33, tx,ty,tz, scale],
'                                                                  empty: identity
'                       "suppressed": false, "children": [ ... ] } ],
'     "explodedViews": [ { "name": "ExplView1", "configuration": "Default",
'                          "steps": [ { "name": "Paso1", "components": ["brida-1"],
'                                       "translation": [0, 0.1, 0] } ] } ],
'     "sheets": [ { "name": "Hoja1", "width": 0.42, "height": 0.297,
'                   "views": [ { "name": "Vista1", "type": 7, "model": "brida.sldprt",
'                                "configuration": "Default", "position": [0.1, 0.1],
'                                "scale": 1 } ] } ],
'     "features": [ { "name": "Saliente-Extruir1", "type": "Extrusion", "suppressed": false } ],
'     "modelViews": ["*Isometrica"]           named views of the model
'   }
Imports System.Runtime.InteropServices
Imports SolidWorks.Interop.swconst
Imports SolidWorks.StandIn

Namespace SolidWorks.Interop.sldworks

    ''' <summary>The host application as the parts see it.</summary>
    Partial Public Interface SldWorks
        Property UserControl As Boolean
        Property Visible As Boolean
        Function SetUserPreferenceToggle(UserPreferenceValue As Integer, OnFlag As Boolean) As Boolean
        Function GetProcessID() As Integer
        ReadOnly Property ActiveDoc As Object
        Function GetOpenDocSpec(FileName As String) As Object
        Function OpenDoc6(FileName As String, Type As Integer, Options As Integer, Configuration As String, ByRef Errors As Integer, ByRef Warnings As Integer) As ModelDoc2
        Function OpenDoc7(Specification As DocumentSpecification) As ModelDoc2
        Function ActivateDoc2(Name As String, Silent As Boolean, ByRef Errors As Integer) As ModelDoc2
        Function GetOpenDocumentByName(DocumentName As String) As Object
        Function GetDocuments() As Object
        Sub CloseDoc(Name As String)
        Function SendMsgToUser2(Message As String, Icon As Integer, Buttons As Integer) As Integer
    End Interface

    ''' <summary>What OpenDoc7 opens: file, type, options, configuration; it reports errors back.</summary>
    Partial Public Interface DocumentSpecification
        Property FileName As String
        Property DocumentType As Integer
        Property ConfigurationName As String
        Property [ReadOnly] As Boolean
        Property Silent As Boolean
        Property LoadModel As Boolean
        Property [Error] As Integer
        Property Warning As Integer
    End Interface

    ''' <summary>The application class that CreateObject("SldWorks.Application") makes. It keeps
    ''' the open documents in opening order; the active one is the last opened or activated.</summary>
    <ProgId("SldWorks.Application")>
    <ComVisible(True)>
    Partial Public Class SldWorksClass
        Implements SldWorks

        Private ReadOnly documents As New List(Of ModelDocument)
        Private active As ModelDocument

        ''' <summary>Every text shown with SendMsgToUser2, in order, so a test or a run can read
        ''' what the user was told.</summary>
        Public ReadOnly Property Messages As New List(Of String)

        Public Property UserControl As Boolean Implements SldWorks.UserControl
        Public Property Visible As Boolean Implements SldWorks.Visible

        Public Function SetUserPreferenceToggle(UserPreferenceValue As Integer, OnFlag As Boolean) As Boolean Implements SldWorks.SetUserPreferenceToggle
            Return True
        End Function

        Public Function GetProcessID() As Integer Implements SldWorks.GetProcessID
            Return Process.GetCurrentProcess().Id
        End Function

        Public ReadOnly Property ActiveDoc As Object Implements SldWorks.ActiveDoc
            Get
                Return active
            End Get
        End Property

        Public Function GetOpenDocSpec(FileName As String) As Object Implements SldWorks.GetOpenDocSpec
            Return New OpenSpecification With {.FileName = FileName, .DocumentType = ModelDocument.TypeFromPath(FileName)}
        End Function

        ''' <summary>Opens (or returns the already open) document; Nothing with Errors set when
        ''' the file is missing or its extension is not the asked type.</summary>
        Public Function OpenDoc6(FileName As String, Type As Integer, Options As Integer, Configuration As String, ByRef Errors As Integer, ByRef Warnings As Integer) As ModelDoc2 Implements SldWorks.OpenDoc6
            Errors = 0
            Warnings = 0
            If String.IsNullOrEmpty(FileName) OrElse Not IO.File.Exists(FileName) Then
                Errors = swFileLoadError_e.swFileNotFoundError
                Return Nothing
            End If
            Dim kind = ModelDocument.TypeFromPath(FileName)
            If kind = swDocumentTypes_e.swDocNONE OrElse (Type <> swDocumentTypes_e.swDocNONE AndAlso Type <> kind) Then
                Errors = swFileLoadError_e.swInvalidFileTypeError
                Return Nothing
            End If
            Dim doc = FindDocument(FileName)
            If doc Is Nothing Then
                doc = New ModelDocument(Me, IO.Path.GetFullPath(FileName), ModelFile.Load(FileName))
                doc.OpenedReadOnly = (Options And swOpenDocOptions_e.swOpenDocOptions_ReadOnly) <> 0
                documents.Add(doc)
            End If
            If Not String.IsNullOrEmpty(Configuration) Then doc.ShowConfiguration2(Configuration)
            active = doc
            Return doc
        End Function

        Public Function OpenDoc7(Specification As DocumentSpecification) As ModelDoc2 Implements SldWorks.OpenDoc7
            Dim options As Integer = If(Specification.Silent, swOpenDocOptions_e.swOpenDocOptions_Silent, 0) Or
                                     If(Specification.ReadOnly, swOpenDocOptions_e.swOpenDocOptions_ReadOnly, 0)
            Dim errors, warnings As Integer
            Dim doc = OpenDoc6(Specification.FileName, Specification.DocumentType, options, Specification.ConfigurationName, errors, warnings)
            Specification.Error = errors
            Specification.Warning = warnings
            Return doc
        End Function

        ''' <summary>Makes an open document (by path, title or file name) the active one.</summary>
        Public Function ActivateDoc2(Name As String, Silent As Boolean, ByRef Errors As Integer) As ModelDoc2 Implements SldWorks.ActivateDoc2
            Dim doc = FindDocument(Name)
            Errors = If(doc Is Nothing, swFileLoadError_e.swFileNotFoundError, 0)
            If doc IsNot Nothing Then active = doc
            Return doc
        End Function

        Public Function GetOpenDocumentByName(DocumentName As String) As Object Implements SldWorks.GetOpenDocumentByName
            Return FindDocument(DocumentName)
        End Function

        ''' <summary>The open documents as an array of ModelDoc2 (Nothing when none is open).</summary>
        Public Function GetDocuments() As Object Implements SldWorks.GetDocuments
            If documents.Count = 0 Then Return Nothing
            Return documents.Cast(Of ModelDoc2)().ToArray()
        End Function

        Public Sub CloseDoc(Name As String) Implements SldWorks.CloseDoc
            Dim doc = FindDocument(Name)
            If doc Is Nothing Then Return
            documents.Remove(doc)
            If active Is doc Then active = documents.LastOrDefault()
        End Sub

        ''' <summary>The host's message box: records the text; no user answers it (0).</summary>
        Public Function SendMsgToUser2(Message As String, Icon As Integer, Buttons As Integer) As Integer Implements SldWorks.SendMsgToUser2
            Messages.Add(Message)
            Console.WriteLine("[SolidWorks] " & Message)
            Return 0
        End Function

        Private Function FindDocument(name As String) As ModelDocument
            If String.IsNullOrEmpty(name) Then Return Nothing
            Dim full As String = Nothing
            Try
                full = IO.Path.GetFullPath(name)
            Catch
            End Try
            Return documents.FirstOrDefault(Function(d) (d.PathName <> "" AndAlso String.Equals(d.PathName, full, StringComparison.OrdinalIgnoreCase)) OrElse
                                                    String.Equals(d.Title, name, StringComparison.OrdinalIgnoreCase) OrElse
                                                    (d.PathName <> "" AndAlso (String.Equals(IO.Path.GetFileName(d.PathName), name, StringComparison.OrdinalIgnoreCase) OrElse
                                                     String.Equals(IO.Path.GetFileNameWithoutExtension(d.PathName), name, StringComparison.OrdinalIgnoreCase))))
        End Function
    End Class

    ''' <summary>The stand-in host is version 2023: its versioned ProgId (year - 2000 + 8), which
    ''' CreateObject needs when a version is asked for; other versions are not installed.</summary>
    <ProgId("SldWorks.Application.31")>
    <ComVisible(True)>
    Public Class SldWorksClass31
        Inherits SldWorksClass
    End Class

    ''' <summary>The DocumentSpecification GetOpenDocSpec hands out.</summary>
    Partial Public Class OpenSpecification
        Implements DocumentSpecification
        Public Property FileName As String Implements DocumentSpecification.FileName
        Public Property DocumentType As Integer Implements DocumentSpecification.DocumentType
        Public Property ConfigurationName As String = "" Implements DocumentSpecification.ConfigurationName
        Public Property [ReadOnly] As Boolean Implements DocumentSpecification.ReadOnly
        Public Property Silent As Boolean Implements DocumentSpecification.Silent
        Public Property LoadModel As Boolean Implements DocumentSpecification.LoadModel
        Public Property [Error] As Integer Implements DocumentSpecification.Error
        Public Property Warning As Integer Implements DocumentSpecification.Warning
    End Class

End Namespace
