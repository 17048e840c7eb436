' Stand-in for the CAD host (SolidWorks): the document interfaces and ModelDocument, the one
' document class that is a part, an assembly and a drawing at once, over the JSON model of
' ModelFile.vb (format at the top of SldWorks.vb). Every answer is computed from that model.
Imports System.Text.RegularExpressions
Imports SolidWorks.Interop.swconst
Imports SolidWorks.StandIn

Namespace SolidWorks.Interop.sldworks

    Partial Public Interface ModelDoc2
        Function [GetType]() As Integer
        Function GetPathName() As String
        Function GetTitle() As String
        Function GetModelViewNames() As Object
        Sub ShowNamedView2(VName As String, ViewId As Integer)
        Sub ViewZoomtofit2()
        Function GetActiveConfiguration() As Object
        Function GetConfigurationCount() As Integer
        Function GetConfigurationNames() As Object
        Function GetConfigurationByName(Name As String) As Object
        ReadOnly Property ConfigurationManager As ConfigurationManager
        ReadOnly Property Extension As ModelDocExtension
    End Interface

    ''' <summary>The older document interface some helpers still take.</summary>
    Partial Public Interface ModelDoc
        Function GetActiveConfiguration() As Object
        Function GetConfigurationCount() As Integer
        Function GetConfigurationNames() As Object
        Function GetConfigurationByName(Name As String) As Object
    End Interface

    Partial Public Interface PartDoc
        Function GetMaterialPropertyName2(ConfigName As String, ByRef Database As String) As String
    End Interface

    Partial Public Interface AssemblyDoc
    End Interface

    Partial Public Interface DrawingDoc
    End Interface

    Partial Public Interface ModelDocExtension
        Function CustomPropertyManager(ConfigName As String) As CustomPropertyManager
    End Interface

    Partial Public Interface Configuration
        Property Name As String
        Function IsDerived() As Boolean
        Function GetParent() As Configuration
        Property BOMPartNoSource As Integer
        Property AlternateName As String
    End Interface

    Partial Public Interface ConfigurationManager
        Function GetConfigurationNames() As Object
        Function GetConfigurationByName(Name As String) As Configuration
    End Interface

    Partial Public Interface CustomPropertyManager
        ReadOnly Property Count As Integer
        Function GetAll3(ByRef PropNames As Object, ByRef PropTypes As Object, ByRef PropValues As Object, ByRef Resolved As Object, ByRef PropLink As Object) As Integer
        Function GetType2(FieldName As String) As Integer
        Function Get2(FieldName As String, ByRef ValOut As String, ByRef ResolvedValOut As String) As Boolean
    End Interface

    Partial Public Interface SelectionMgr
    End Interface

    Partial Public Interface Feature
    End Interface

    Partial Public Interface Body2
    End Interface

    ''' <summary>One open document: part, assembly or drawing by its extension.</summary>
    Partial Public Class ModelDocument
        Implements ModelDoc2, ModelDoc, PartDoc, AssemblyDoc, DrawingDoc

        Public ReadOnly Property Application As SldWorksClass
        ''' <summary>Full path; "" for a document never saved.</summary>
        Public Property PathName As String
        Public ReadOnly Property Data As ModelFile
        Public ReadOnly Property DocumentType As Integer
        Public Property OpenedReadOnly As Boolean
        ''' <summary>Last named view shown (name, or the view id as text).</summary>
        Public Property CurrentView As String = ""
        Private activeConfigurationName As String
        Private ReadOnly configs As New Dictionary(Of ConfigurationData, ModelConfiguration)
        Private ReadOnly configManager As ModelConfigurationManager
        Private ReadOnly docExtension As ModelDocumentExtension

        ''' <summary>A document over data; its type comes from the path's extension.</summary>
        Public Sub New(app As SldWorksClass, path As String, data As ModelFile)
            Me.Application = app
            Me.PathName = If(path, "")
            Me.Data = If(data, New ModelFile())
            Me.DocumentType = TypeFromPath(Me.PathName)
            If Me.Data.Configurations.Count = 0 Then Me.Data.Configurations.Add(New ConfigurationData With {.Name = "Default"})
            activeConfigurationName = If(FindConfiguration(Me.Data.ActiveConfiguration)?.Name, Me.Data.Configurations(0).Name)
            configManager = New ModelConfigurationManager(Me)
            docExtension = New ModelDocumentExtension(Me)
        End Sub

        ''' <summary>Document type of a file name by its extension (0 for any other).</summary>
        Public Shared Function TypeFromPath(path As String) As Integer
            Select Case IO.Path.GetExtension(If(path, "")).ToLowerInvariant()
                Case ".sldprt" : Return swDocumentTypes_e.swDocPART
                Case ".sldasm" : Return swDocumentTypes_e.swDocASSEMBLY
                Case ".slddrw" : Return swDocumentTypes_e.swDocDRAWING
            End Select
            Return swDocumentTypes_e.swDocNONE
        End Function

        Public ReadOnly Property Title As String
            Get
                If Not String.IsNullOrEmpty(Data.Title) Then Return Data.Title
                Return IO.Path.GetFileName(PathName)
            End Get
        End Property

        Public Shadows Function [GetType]() As Integer Implements ModelDoc2.GetType
            Return DocumentType
        End Function

        Public Function GetPathName() As String Implements ModelDoc2.GetPathName
            Return PathName
        End Function

        Public Function GetTitle() As String Implements ModelDoc2.GetTitle
            Return Title
        End Function

        Public Function GetModelViewNames() As Object Implements ModelDoc2.GetModelViewNames
            Return Data.ModelViews.ToArray()
        End Function

        Public Sub ShowNamedView2(VName As String, ViewId As Integer) Implements ModelDoc2.ShowNamedView2
            CurrentView = If(String.IsNullOrEmpty(VName), CStr(ViewId), VName)
        End Sub

        ''' <summary>
        ''' An empty body: the host zooms the active view to fit the model, while here nothing
        ''' changes.
        ''' </summary>
        Public Sub ViewZoomtofit2() Implements ModelDoc2.ViewZoomtofit2
        End Sub

        Public Function GetActiveConfiguration() As Object Implements ModelDoc2.GetActiveConfiguration, ModelDoc.GetActiveConfiguration
            Return GetConfigurationByName(activeConfigurationName)
        End Function

        Public Function GetConfigurationCount() As Integer Implements ModelDoc2.GetConfigurationCount, ModelDoc.GetConfigurationCount
            Return Data.Configurations.Count
        End Function

        Public Function GetConfigurationNames() As Object Implements ModelDoc2.GetConfigurationNames, ModelDoc.GetConfigurationNames
            Return Data.Configurations.Select(Function(c) c.Name).ToArray()
        End Function

        Public Function GetConfigurationByName(Name As String) As Object Implements ModelDoc2.GetConfigurationByName, ModelDoc.GetConfigurationByName
            Dim data = FindConfiguration(Name)
            If data Is Nothing Then Return Nothing
            If Not configs.ContainsKey(data) Then configs(data) = New ModelConfiguration(Me, data)
            Return configs(data)
        End Function

        ''' <summary>Makes a configuration the active one; False when the model has none of that name.</summary>
        Public Function ShowConfiguration2(Name As String) As Boolean
            Dim data = FindConfiguration(Name)
            If data Is Nothing Then Return False
            activeConfigurationName = data.Name
            Return True
        End Function

        Public Function FindConfiguration(name As String) As ConfigurationData
            If String.IsNullOrEmpty(name) Then Return Nothing
            Return Data.Configurations.FirstOrDefault(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property ConfigurationManager As ConfigurationManager Implements ModelDoc2.ConfigurationManager
            Get
                Return configManager
            End Get
        End Property

        Public ReadOnly Property Extension As ModelDocExtension Implements ModelDoc2.Extension
            Get
                Return docExtension
            End Get
        End Property

        ''' <summary>Material of a configuration ("" : the active one): its own, else the file's.</summary>
        Public Function GetMaterialPropertyName2(ConfigName As String, ByRef Database As String) As String Implements PartDoc.GetMaterialPropertyName2
            Dim config = FindConfiguration(If(String.IsNullOrEmpty(ConfigName), activeConfigurationName, ConfigName))
            Dim material = If(config?.Material, Data.Material)
            Database = If(material?.Database, "")
            Return If(material?.Name, "")
        End Function
    End Class

    Partial Public Class ModelConfiguration
        Implements Configuration

        Public ReadOnly Property Document As ModelDocument
        Public ReadOnly Property Data As ConfigurationData

        Public Sub New(document As ModelDocument, data As ConfigurationData)
            Me.Document = document
            Me.Data = data
        End Sub

        Public Property Name As String Implements Configuration.Name
            Get
                Return Data.Name
            End Get
            Set(value As String)
                Data.Name = value
            End Set
        End Property

        Public Function IsDerived() As Boolean Implements Configuration.IsDerived
            Return Data.Derived
        End Function

        ''' <summary>The parent configuration, Nothing for a top-level one.</summary>
        Public Function GetParent() As Configuration Implements Configuration.GetParent
            Return Document.GetConfigurationByName(Data.Parent)
        End Function

        Public Property BOMPartNoSource As Integer Implements Configuration.BOMPartNoSource
            Get
                Return Data.BomPartNoSource
            End Get
            Set(value As Integer)
                Data.BomPartNoSource = value
            End Set
        End Property

        Public Property AlternateName As String Implements Configuration.AlternateName
            Get
                Return Data.AlternateName
            End Get
            Set(value As String)
                Data.AlternateName = value
            End Set
        End Property
    End Class

    Partial Public Class ModelConfigurationManager
        Implements ConfigurationManager

        Public ReadOnly Property Document As ModelDocument

        Public Sub New(document As ModelDocument)
            Me.Document = document
        End Sub

        Public Function GetConfigurationNames() As Object Implements ConfigurationManager.GetConfigurationNames
            Return Document.GetConfigurationNames()
        End Function

        Public Function GetConfigurationByName(Name As String) As Configuration Implements ConfigurationManager.GetConfigurationByName
            Return Document.GetConfigurationByName(Name)
        End Function
    End Class

    Partial Public Class ModelDocumentExtension
        Implements ModelDocExtension

        Public ReadOnly Property Document As ModelDocument

        Public Sub New(document As ModelDocument)
            Me.Document = document
        End Sub

        ''' <summary>"" gives the file-level properties; a configuration name gives that
        ''' configuration's; Nothing for a name the model has not.</summary>
        Public Function CustomPropertyManager(ConfigName As String) As CustomPropertyManager Implements ModelDocExtension.CustomPropertyManager
            If String.IsNullOrEmpty(ConfigName) Then Return New ModelPropertyManager(Document.Data.Properties, Nothing)
            Dim config = Document.FindConfiguration(ConfigName)
            If config Is Nothing Then Return Nothing
            Return New ModelPropertyManager(config.Properties, Document.Data.Properties)
        End Function
    End Class

    ''' <summary>Custom properties of a file or of a configuration, over the model's own list.</summary>
    Partial Public Class ModelPropertyManager
        Implements CustomPropertyManager

        Public ReadOnly Property Items As List(Of CustomPropertyData)
        Private ReadOnly fileItems As List(Of CustomPropertyData)
        Private Shared ReadOnly PrpLink As New Regex("\$PRP:""([^""]*)""", RegexOptions.IgnoreCase)

        ''' <summary>items: this manager's list; fileItems: the file-level list a configuration's
        ''' $PRP link falls back to (Nothing for the file's own manager).</summary>
        Public Sub New(items As List(Of CustomPropertyData), fileItems As List(Of CustomPropertyData))
            Me.Items = items
            Me.fileItems = fileItems
        End Sub

        Public ReadOnly Property Count As Integer Implements CustomPropertyManager.Count
            Get
                Return Items.Count
            End Get
        End Property

        Public Function GetAll3(ByRef PropNames As Object, ByRef PropTypes As Object, ByRef PropValues As Object, ByRef Resolved As Object, ByRef PropLink As Object) As Integer Implements CustomPropertyManager.GetAll3
            PropNames = Items.Select(Function(p) p.Name).ToArray()
            PropTypes = Items.Select(Function(p) p.Type).ToArray()
            PropValues = Items.Select(Function(p) p.Value).ToArray()
            Resolved = Items.Select(Function(p) Resolve(p.Value, 0)).ToArray()
            PropLink = Items.Select(Function(p) If(PrpLink.IsMatch(If(p.Value, "")), 1, 0)).ToArray()
            Return Items.Count
        End Function

        Public Function GetType2(FieldName As String) As Integer Implements CustomPropertyManager.GetType2
            Dim item = Find(Items, FieldName)
            Return If(item Is Nothing, 0, item.Type)
        End Function

        ''' <summary>Stored and resolved value of the first property of that name; False and ""
        ''' when there is none.</summary>
        Public Function Get2(FieldName As String, ByRef ValOut As String, ByRef ResolvedValOut As String) As Boolean Implements CustomPropertyManager.Get2
            Dim item = Find(Items, FieldName)
            ValOut = If(item?.Value, "")
            ResolvedValOut = Resolve(ValOut, 0)
            Return item IsNot Nothing
        End Function

        ''' <summary>Replaces each $PRP:"Name" with that property's resolved value (this list first,
        ''' then the file's).</summary>
        Private Function Resolve(value As String, depth As Integer) As String
            If String.IsNullOrEmpty(value) OrElse depth > 8 Then Return If(value, "")
            Return PrpLink.Replace(value, Function(m)
                                              Dim item = If(Find(Items, m.Groups(1).Value), Find(fileItems, m.Groups(1).Value))
                                              Return If(item Is Nothing, "", Resolve(item.Value, depth + 1))
                                          End Function)
        End Function

        Private Shared Function Find(list As List(Of CustomPropertyData), name As String) As CustomPropertyData
            If list Is Nothing Then Return Nothing
            Return list.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace
