' Stand-in for the CAD host (SolidWorks): the members the GLB exporter (002_PRIVORIX) calls. Bodies
' and faces with their triangles, components with their transforms, appearances and material
' values, exploded views and their steps, drawing views and features, all computed from the JSON
' model (format at the top of SldWorks.vb). Not the real program.
'   Transforms: ArrayData is the component's 13 numbers (rotation rows = images of the x, y and z
'   axes, translation, scale) and three zeros. A nested component's transform is in the top
'   assembly's space: its own composed with its parents' (ComponentTransforms). An exploded view
'   adds the translation of each of its steps naming the component or one of its parents.
'   Colours: appearance colours in the file are 0xRRGGBB; PrimaryColor hands them out as OLE colours
'   (0x00BBGGRR). Material values are r, g, b, ambient, diffuse, specular, shininess,
'   transparency, emission; a whole-model appearance gives the document's r, g, b and transparency.
'   Persistent references are the bytes of a text naming the object ("comp:", "body:", "face:").
Imports System.Text
Imports SolidWorks.Interop.swconst
Imports SolidWorks.StandIn

Namespace SolidWorks.StandIn
    Partial Public Class AppearanceData
        ''' <summary>PBR values of the appearance, 0..1.</summary>
        Public Property Roughness As Double = 0.5
        Public Property Metallic As Double
    End Class
End Namespace

Namespace SolidWorks.Interop.sldworks

    Partial Public Interface SldWorks
        Function IsSame(Object1 As Object, Object2 As Object) As Integer
        Function SetUserPreferenceIntegerValue(UserPreferenceValue As Integer, Value As Integer) As Boolean
        Function SetUserPreferenceStringValue(UserPreference As Integer, Value As String) As Boolean
        Function GetUserPreferenceStringValue(UserPreference As Integer) As String
    End Interface

    Partial Public Interface ModelDoc2
        ReadOnly Property ActiveView As Object
        ReadOnly Property MaterialIdName As String
        Function GetFeatureCount() As Integer
        Function FeatureByPositionReverse(Num As Integer) As Object
        Function EditDelete() As Boolean
        Function ForceRebuild3(TopOnly As Boolean) As Boolean
        Sub GraphicsRedraw2()
        Function SaveAs3(NewName As String, SaveAsVersion As Integer, Options As Integer) As Integer
    End Interface

    Partial Public Interface PartDoc
        Function GetBodies2(BodyType As Integer, BVisibleOnly As Boolean) As Object
    End Interface

    Partial Public Interface AssemblyDoc
        Function GetComponents(ToplevelOnly As Boolean) As Object
        Function GetExplodedViewNames2(ConfigName As String) As Object
        Function ShowExploded2(ShowIt As Boolean, ConfigName As String) As Boolean
    End Interface

    Partial Public Interface DrawingDoc
        Function GetViews() As Object
    End Interface

    Partial Public Interface IDrawingDoc
        Function GetViews() As Object
    End Interface

    Partial Public Interface ModelDocExtension
        Function GetRenderMaterials2(DisplayStateOption As Integer, DisplayStateNames As Object) As Object
        Function GetRenderMaterialsCount2(DisplayStateOption As Integer, DisplayStateNames As Object) As Integer
        Function GetMaterialPropertyValues(ConfigOption As Integer, ConfigNames As Object) As Object
        Function GetMaterial(MaterialId As Integer, ConfigName As String) As Object
        Function GetPersistReference3(DispatchObject As Object) As Object
        Function IsExploded(ByRef ExplodedViewName As String) As Boolean
        Function SelectByID2(Name As String, Type As String, X As Double, Y As Double, Z As Double, Append As Boolean, Mark As Integer, Callout As Object, SelectOption As Integer) As Boolean
        Function UpdateStandardViews(ViewName As String, ViewId As Integer) As Boolean
    End Interface

    Partial Public Interface IModelDocExtension
        Function GetPersistReference3(DispatchObject As Object) As Object
    End Interface

    Partial Public Interface Configuration
        Function GetDisplayStates() As Object
        Function GetDisplayStatesCount() As Integer
        Function GetRootComponent3(Resolve As Boolean) As Object
    End Interface

    Partial Public Interface ConfigurationManager
        ReadOnly Property ActiveConfiguration As Configuration
    End Interface

    Partial Public Interface Feature
        Property Name As String
        Function GetTypeName2() As String
    End Interface

    Partial Public Interface Component2
        Property Name2 As String
        ReadOnly Property ReferencedConfiguration As String
        Property Transform2 As MathTransform
        Function GetSpecificTransform(Collapsed As Boolean) As Object
        Function GetChildren() As Object
        Function GetParent() As Component2
        Function GetPathName() As String
        Function GetModelDoc2() As Object
        Function IsSuppressed() As Boolean
        Function GetBodies2(BodyType As Integer) As Object
        Function GetBodies3(BodyType As Integer, ByRef BodiesInfo As Object) As Object
        Function GetRenderMaterials2(DisplayStateOption As Integer, DisplayStateNames As Object) As Object
        Function GetRenderMaterialsCount2(DisplayStateOption As Integer, DisplayStateNames As Object) As Integer
        Function GetCorresponding(Entity As Object) As Object
        Function GetCorrespondingEntity(Entity As Object) As Object
    End Interface

    Partial Public Interface Body2
        Function GetFirstFace() As Object
        Function GetMaterialPropertyValues(Config_opt As Integer, Config_names As Object) As Object
    End Interface

    Partial Public Interface Face2
        Function GetNextFace() As Object
        Function GetTessTriangles(NoConversion As Boolean) As Object
    End Interface

    Partial Public Interface IFace2
        ReadOnly Property Normal As Object
        Function GetTessNorms() As Object
    End Interface

    Partial Public Interface MathTransform
        ReadOnly Property ArrayData As Object
    End Interface

    Partial Public Interface ModelView
        ReadOnly Property Transform As MathTransform
    End Interface

    Partial Public Interface View
        Function GetName2() As String
        ReadOnly Property Type As Integer
        Function UseDefaultAlignment() As Boolean
    End Interface

    Partial Public Interface IView
        Property Name As String
    End Interface

    Partial Public Interface IRenderMaterial
        ReadOnly Property FileName As String
        ReadOnly Property PrimaryColor As Integer
        ReadOnly Property SecondaryColor As Integer
        ReadOnly Property TertiaryColor As Integer
        ReadOnly Property MetallicScale As Double
        ReadOnly Property Roughness As Double
        Function GetEntities() As Object
    End Interface

    Partial Public Interface RenderMaterial
        ReadOnly Property FileName As String
        ReadOnly Property PrimaryColor As Integer
        ReadOnly Property SecondaryColor As Integer
        ReadOnly Property TertiaryColor As Integer
        ReadOnly Property ColorForm As Integer
        ReadOnly Property MetallicScale As Double
        ReadOnly Property MetallicAmplitude As Double
        ReadOnly Property MetallicFlakeMaterial As String
        ReadOnly Property MetallicMix As Double
        ReadOnly Property MetallicRoughness As Double
        ReadOnly Property Roughness As Double
        ReadOnly Property Transparency As Double
        ReadOnly Property Translucency As Double
        ReadOnly Property TextureFilename As String
        Function GetEntities() As Object
        Function GetMaterialIds(ByRef Id1 As Integer, ByRef Id2 As Integer) As Boolean
    End Interface

    Partial Public Class SldWorksClass
        Private ReadOnly integerPreferences As New Dictionary(Of Integer, Integer)
        Private ReadOnly stringPreferences As New Dictionary(Of Integer, String)

        ''' <summary>1 when both stand for the same document, component, body or face.</summary>
        Public Function IsSame(Object1 As Object, Object2 As Object) As Integer Implements SldWorks.IsSame
            If Object1 Is Nothing OrElse Object2 Is Nothing Then Return 0
            If ReferenceEquals(Object1, Object2) Then Return 1
            Dim key = PrivorixEntities.KeyOf(Object1)
            Return If(key <> "" AndAlso key = PrivorixEntities.KeyOf(Object2), 1, 0)
        End Function

        ''' <summary>
        ''' Any preference number is stored only in this object's dictionary, and the call always
        ''' returns True. SolidWorks applies the setting to the host itself.
        ''' </summary>
        Public Function SetUserPreferenceIntegerValue(UserPreferenceValue As Integer, Value As Integer) As Boolean Implements SldWorks.SetUserPreferenceIntegerValue
            integerPreferences(UserPreferenceValue) = Value
            Return True
        End Function

        Public Function SetUserPreferenceStringValue(UserPreference As Integer, Value As String) As Boolean Implements SldWorks.SetUserPreferenceStringValue
            stringPreferences(UserPreference) = Value
            Return True
        End Function

        Public Function GetUserPreferenceStringValue(UserPreference As Integer) As String Implements SldWorks.GetUserPreferenceStringValue
            ' A preference that was never set here reads back as "". SolidWorks returns its own
            ' current setting for every preference.
            Dim value As String = Nothing
            Return If(stringPreferences.TryGetValue(UserPreference, value), value, "")
        End Function
    End Class

    Partial Public Class ModelDocument
        Implements IDrawingDoc

        ''' <summary>Name of the exploded view shown; "" when the assembly is collapsed.</summary>
        Public Property ShownExplodedView As String = ""
        ''' <summary>What SelectByID2 selected last (Nothing: nothing selected).</summary>
        Public Property SelectedObject As Object
        ''' <summary>Named view the standard drawing views were last updated to.</summary>
        Public Property StandardViewsName As String = ""
        Public Property RebuildCount As Integer
        Private modelBodies As List(Of ModelBody)
        Private topComponents As List(Of ModelComponent)
        Private sheetViews As List(Of List(Of DrawingViewObject))
        Private ReadOnly componentModels As New Dictionary(Of String, ModelDocument)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Material values of the active configuration (late-bound by the exporter).</summary>
        Public ReadOnly Property MaterialPropertyValues As Object
            Get
                Return PrivorixEntities.DocumentMaterialValues(Me)
            End Get
        End Property

        Public ReadOnly Property ActiveView As Object Implements ModelDoc2.ActiveView
            Get
                ' A new view object is built on each read, and its orientation is always the
                ' identity. In SolidWorks the active view's transform follows how the window is
                ' rotated.
                Return New ModelViewObject()
            End Get
        End Property

        Public ReadOnly Property MaterialIdName As String Implements ModelDoc2.MaterialIdName
            Get
                Dim database As String = ""
                Return GetMaterialPropertyName2("", database)
            End Get
        End Property

        Public Function GetFeatureCount() As Integer Implements ModelDoc2.GetFeatureCount
            Return Data.Features.Count
        End Function

        ''' <summary>Num 0 is the last feature of the tree.</summary>
        Public Function FeatureByPositionReverse(Num As Integer) As Object Implements ModelDoc2.FeatureByPositionReverse
            Dim index = Data.Features.Count - 1 - Num
            If index < 0 OrElse index >= Data.Features.Count Then Return Nothing
            Return New ModelFeature(Data.Features(index))
        End Function

        ''' <summary>Deletes the selected drawing view from its sheet.</summary>
        Public Function EditDelete() As Boolean Implements ModelDoc2.EditDelete
            ' Only a drawing view selected through SelectByID2 can be deleted here; any other
            ' selection gives False. SolidWorks deletes whatever is currently selected.
            Dim view = TryCast(SelectedObject, DrawingViewObject)
            If view Is Nothing Then Return False
            For Each sheet In Data.Sheets
                If sheet.Views.Remove(view.Data) Then
                    sheetViews = Nothing
                    SelectedObject = Nothing
                    Return True
                End If
            Next
            Return False
        End Function

        Public Function ForceRebuild3(TopOnly As Boolean) As Boolean Implements ModelDoc2.ForceRebuild3
            ' Nothing is rebuilt and TopOnly is ignored; the call only raises RebuildCount so a
            ' caller's rebuilds can be counted.
            RebuildCount += 1
            Return True
        End Function

        ''' <summary>
        ''' This stub redraws nothing, unlike SolidWorks, which repaints the document's window.
        ''' </summary>
        Public Sub GraphicsRedraw2() Implements ModelDoc2.GraphicsRedraw2
        End Sub

        ''' <summary>Writes a preview image or a drawing's PDF under another name (WriteAs in
        ''' ArTreeViewMembers.vb); 0 on success, 1 for a kind this stand-in cannot write.</summary>
        Public Function SaveAs3(NewName As String, SaveAsVersion As Integer, Options As Integer) As Integer Implements ModelDoc2.SaveAs3
            ' SaveAsVersion is ignored here, and failure is always reported as 1. SolidWorks
            ' returns its own error bits.
            Return If(WriteAs(NewName, Options), 0, 1)
        End Function

        Public Function GetBodies2(BodyType As Integer, BVisibleOnly As Boolean) As Object Implements PartDoc.GetBodies2
            ' BVisibleOnly is ignored: every body of the requested type is returned, hidden or
            ' not. SolidWorks leaves out hidden bodies when the flag is True.
            Dim found = Bodies().Where(Function(b) b.IsOfType(BodyType)).Cast(Of Object)().ToArray()
            Return If(found.Length = 0, Nothing, found)
        End Function

        Public Function GetComponents(ToplevelOnly As Boolean) As Object Implements AssemblyDoc.GetComponents
            If ToplevelOnly Then Return Components().Cast(Of Object)().ToArray()
            Dim all As New List(Of Object)
            Dim pending As New Stack(Of ModelComponent)(Enumerable.Reverse(Components()))
            While pending.Count > 0
                Dim comp = pending.Pop()
                all.Add(comp)
                For Each child In Enumerable.Reverse(comp.Children())
                    pending.Push(child)
                Next
            End While
            Return all.ToArray()
        End Function

        Public Function GetExplodedViewNames2(ConfigName As String) As Object Implements AssemblyDoc.GetExplodedViewNames2
            Return ExplodedViewsOf(ConfigName).Select(Function(v) v.Name).ToArray()
        End Function

        ''' <summary>Shows (or collapses) an exploded view of the active configuration; False when
        ''' there is none of that name.</summary>
        Public Function ShowExploded2(ShowIt As Boolean, ConfigName As String) As Boolean Implements AssemblyDoc.ShowExploded2
            Dim config = CType(GetActiveConfiguration(), Configuration)
            Dim view = ExplodedViewsOf(config.Name).FirstOrDefault(Function(v) String.Equals(v.Name, ConfigName, StringComparison.OrdinalIgnoreCase))
            If view Is Nothing Then Return False
            If ShowIt Then
                ShownExplodedView = view.Name
            ElseIf String.Equals(ShownExplodedView, view.Name, StringComparison.OrdinalIgnoreCase) Then
                ShownExplodedView = ""
            End If
            Return True
        End Function

        ''' <summary>One array per sheet, holding that sheet's views.</summary>
        Public Function GetViews() As Object Implements DrawingDoc.GetViews, IDrawingDoc.GetViews
            If Data.Sheets.Count = 0 Then Return Nothing
            ' Each sheet's array here holds only its drawing views. SolidWorks puts the sheet's
            ' own view first in each sheet's array, ahead of the drawing views.
            Return DrawingViews().Select(Function(s) CObj(s.Cast(Of Object)().ToArray())).ToArray()
        End Function

        Public Function ExplodedViewsOf(configName As String) As IEnumerable(Of ExplodedViewData)
            Return Data.ExplodedViews.Where(Function(v) String.IsNullOrEmpty(v.Configuration) OrElse String.Equals(v.Configuration, configName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function ShownExplodedSteps() As IEnumerable(Of ExplodeStepData)
            If ShownExplodedView = "" Then Return Enumerable.Empty(Of ExplodeStepData)()
            Dim view = Data.ExplodedViews.FirstOrDefault(Function(v) String.Equals(v.Name, ShownExplodedView, StringComparison.OrdinalIgnoreCase))
            Return If(view Is Nothing, Enumerable.Empty(Of ExplodeStepData)(), view.Steps)
        End Function

        Public Function Bodies() As List(Of ModelBody)
            If modelBodies Is Nothing Then modelBodies = Data.Bodies.Select(Function(b) New ModelBody(Me, b)).ToList()
            Return modelBodies
        End Function

        Public Function Components() As List(Of ModelComponent)
            If topComponents Is Nothing Then topComponents = Data.Components.Select(Function(c) New ModelComponent(Me, Nothing, c, FolderOfFile())).ToList()
            Return topComponents
        End Function

        Public Function DrawingViews() As List(Of List(Of DrawingViewObject))
            If sheetViews Is Nothing Then sheetViews = Data.Sheets.Select(Function(s) s.Views.Select(Function(v) New DrawingViewObject(Me, v)).ToList()).ToList()
            Return sheetViews
        End Function

        Public Function FolderOfFile() As String
            Return If(PathName = "", Environment.CurrentDirectory, IO.Path.GetDirectoryName(PathName))
        End Function

        ''' <summary>The document a component refers to: the open one of that path, else one read
        ''' for this assembly (once); Nothing when the file is missing.</summary>
        Public Function ComponentModel(fullPath As String) As ModelDocument
            Dim doc As ModelDocument = Nothing
            If componentModels.TryGetValue(fullPath, doc) Then Return doc
            doc = TryCast(Application?.GetOpenDocumentByName(fullPath), ModelDocument)
            If doc Is Nothing AndAlso IO.File.Exists(fullPath) Then doc = New ModelDocument(Application, fullPath, ModelFile.Load(fullPath))
            If doc IsNot Nothing Then componentModels(fullPath) = doc
            Return doc
        End Function

        ''' <summary>Appearances of the active configuration, each as one stand-in object.</summary>
        Public Function Appearances() As List(Of ModelAppearance)
            Dim config = CType(GetActiveConfiguration(), Configuration)
            Dim result As New List(Of ModelAppearance)
            For index = 0 To Data.Appearances.Count - 1
                Dim appearance = Data.Appearances(index)
                If String.IsNullOrEmpty(appearance.Configuration) OrElse String.Equals(appearance.Configuration, config.Name, StringComparison.OrdinalIgnoreCase) Then
                    result.Add(New ModelAppearance(Me, appearance, index + 1))
                End If
            Next
            Return result
        End Function
    End Class

    Partial Public Class ModelDocumentExtension
        Implements IModelDocExtension

        Public Function GetRenderMaterials2(DisplayStateOption As Integer, DisplayStateNames As Object) As Object Implements ModelDocExtension.GetRenderMaterials2
            ' DisplayStateOption and DisplayStateNames are ignored: the appearances of the active
            ' configuration are returned whatever display states are asked for.
            Dim list = Document.Appearances()
            Return If(list.Count = 0, Nothing, list.Cast(Of Object)().ToArray())
        End Function

        Public Function GetRenderMaterialsCount2(DisplayStateOption As Integer, DisplayStateNames As Object) As Integer Implements ModelDocExtension.GetRenderMaterialsCount2
            Return Document.Appearances().Count
        End Function

        Public Function GetMaterialPropertyValues(ConfigOption As Integer, ConfigNames As Object) As Object Implements ModelDocExtension.GetMaterialPropertyValues
            ' ConfigOption and ConfigNames are ignored, so the values always come from the active
            ' configuration. Nothing is returned when the document has neither a material nor a
            ' whole-model appearance.
            Return PrivorixEntities.DocumentMaterialValues(Document)
        End Function

        ''' <summary>The appearance whose first material id (see GetMaterialIds) is MaterialId.</summary>
        Public Function GetMaterial(MaterialId As Integer, ConfigName As String) As Object Implements ModelDocExtension.GetMaterial
            Return Document.Appearances().FirstOrDefault(Function(a) a.Id = MaterialId)
        End Function

        Public Function GetPersistReference3(DispatchObject As Object) As Object Implements ModelDocExtension.GetPersistReference3, IModelDocExtension.GetPersistReference3
            Dim key = PrivorixEntities.KeyOf(DispatchObject)
            If key = "" Then Return Nothing
            Return Encoding.UTF8.GetBytes(key)
        End Function

        Public Function IsExploded(ByRef ExplodedViewName As String) As Boolean Implements ModelDocExtension.IsExploded
            ExplodedViewName = Document.ShownExplodedView
            Return ExplodedViewName <> ""
        End Function

        ''' <summary>Selects a drawing view ("DRAWINGVIEW") by its name.</summary>
        Public Function SelectByID2(Name As String, Type As String, X As Double, Y As Double, Z As Double, Append As Boolean, Mark As Integer, Callout As Object, SelectOption As Integer) As Boolean Implements ModelDocExtension.SelectByID2
            Dim found As Object = Nothing
            ' Only the "DRAWINGVIEW" type is handled. The coordinates, Append, Mark, Callout and
            ' SelectOption are ignored, and the found view replaces any earlier selection.
            ' SolidWorks selects many kinds of entity and can add to the existing selection.
            If String.Equals(Type, "DRAWINGVIEW", StringComparison.OrdinalIgnoreCase) Then
                found = Document.DrawingViews().SelectMany(Function(s) s).FirstOrDefault(Function(v) String.Equals(v.Data.Name, Name, StringComparison.OrdinalIgnoreCase))
            End If
            If found Is Nothing Then Return False
            Document.SelectedObject = found
            Return True
        End Function

        ''' <summary>Points the standard views at a named view of the model; False when the drawing
        ''' names no such view.</summary>
        Public Function UpdateStandardViews(ViewName As String, ViewId As Integer) As Boolean Implements ModelDocExtension.UpdateStandardViews
            If String.IsNullOrEmpty(ViewName) Then Return False
            Document.StandardViewsName = ViewName
            Return True
        End Function
    End Class

    Partial Public Class ModelConfiguration
        Public Function GetDisplayStates() As Object Implements Configuration.GetDisplayStates
            Return Data.DisplayStates.ToArray()
        End Function

        Public Function GetDisplayStatesCount() As Integer Implements Configuration.GetDisplayStatesCount
            Return Data.DisplayStates.Count
        End Function

        ''' <summary>The assembly itself as a component whose children are its top-level components;
        ''' Nothing for a part or drawing.</summary>
        Public Function GetRootComponent3(Resolve As Boolean) As Object Implements Configuration.GetRootComponent3
            If Document.DocumentType <> swDocumentTypes_e.swDocASSEMBLY Then Return Nothing
            Return New ModelComponent(Document, Nothing, Nothing, Document.FolderOfFile())
        End Function
    End Class

    Partial Public Class ModelConfigurationManager
        Public ReadOnly Property ActiveConfiguration As Configuration Implements ConfigurationManager.ActiveConfiguration
            Get
                Return CType(Document.GetActiveConfiguration(), Configuration)
            End Get
        End Property
    End Class

    ''' <summary>A feature of the tree.</summary>
    Public Class ModelFeature
        Implements Feature
        Public ReadOnly Property Data As FeatureData

        Public Sub New(data As FeatureData)
            Me.Data = data
        End Sub

        Public Property Name As String Implements Feature.Name
            Get
                Return Data.Name
            End Get
            Set(value As String)
                Data.Name = value
            End Set
        End Property

        Public Function GetTypeName2() As String Implements Feature.GetTypeName2
            Return Data.Type
        End Function
    End Class

    ''' <summary>A transform as the host hands it out (see the top of this file).</summary>
    Public Class TransformObject
        Implements MathTransform
        Public ReadOnly Property Values As Double()

        Public Sub New(values As Double())
            Me.Values = values
        End Sub

        ''' <summary>The 13 numbers of a component's transform ("" or missing: identity).</summary>
        Public Shared Function FromComponent(numbers As IList(Of Double)) As TransformObject
            Dim values As Double() = {1, 0, 0, 0, 1, 0, 0, 0, 1, 0, 0, 0, 1, 0, 0, 0}
            If numbers IsNot Nothing Then
                For index = 0 To Math.Min(13, numbers.Count) - 1
                    values(index) = numbers(index)
                Next
            End If
            Return New TransformObject(values)
        End Function

        Public ReadOnly Property ArrayData As Object Implements MathTransform.ArrayData
            Get
                Return Values.Clone()
            End Get
        End Property
    End Class

    ''' <summary>The view of a model window: its orientation (this stand-in shows no rotation).</summary>
    Public Class ModelViewObject
        Implements ModelView
        Public ReadOnly Property Transform As MathTransform Implements ModelView.Transform
            Get
                Return TransformObject.FromComponent(Nothing)
            End Get
        End Property
    End Class

    ''' <summary>A component occurrence of an assembly (or, with no data, the assembly itself as
    ''' its root component).</summary>
    Public Class ModelComponent
        Implements Component2

        Public ReadOnly Property Root As ModelDocument
        Public ReadOnly Property Parent As ModelComponent
        Public ReadOnly Property Data As ComponentData
        Private ReadOnly folder As String
        Private childComponents As List(Of ModelComponent)

        Public Sub New(root As ModelDocument, parent As ModelComponent, data As ComponentData, folder As String)
            Me.Root = root
            Me.Parent = parent
            Me.Data = data
            Me.folder = folder
        End Sub

        Public ReadOnly Property FullPath As String
            Get
                If Data Is Nothing Then Return Root.PathName
                If String.IsNullOrEmpty(Data.Path) Then Return ""
                Return IO.Path.GetFullPath(IO.Path.Combine(folder, Data.Path.Replace("\"c, IO.Path.DirectorySeparatorChar)))
            End Get
        End Property

        Public ReadOnly Property Model As ModelDocument
            Get
                If Data Is Nothing Then Return Root
                Dim target = FullPath
                Return If(target = "", Nothing, Root.ComponentModel(target))
            End Get
        End Property

        ''' <summary>Inline children of the file, else the components of the referenced assembly.</summary>
        Public Function Children() As List(Of ModelComponent)
            If childComponents Is Nothing Then
                If Data Is Nothing Then
                    childComponents = Root.Components()
                ElseIf Data.Children.Count > 0 Then
                    childComponents = Data.Children.Select(Function(c) New ModelComponent(Root, Me, c, folder)).ToList()
                Else
                    Dim sub_ = Model
                    If sub_ IsNot Nothing AndAlso sub_.DocumentType = swDocumentTypes_e.swDocASSEMBLY Then
                        childComponents = sub_.Data.Components.Select(Function(c) New ModelComponent(Root, Me, c, sub_.FolderOfFile())).ToList()
                    Else
                        childComponents = New List(Of ModelComponent)
                    End If
                End If
            End If
            Return childComponents
        End Function

        ''' <summary>Occurrence path: "sub-1/tornillo-1" for a component inside sub-1.</summary>
        Public Property Name2 As String Implements Component2.Name2
            Get
                If Data Is Nothing Then Return ""
                Return If(Parent Is Nothing, Data.Name, Parent.Name2 & "/" & Data.Name)
            End Get
            Set(value As String)
                If Data IsNot Nothing Then Data.Name = value.Split("/"c).Last()
            End Set
        End Property

        Public ReadOnly Property ReferencedConfiguration As String Implements Component2.ReferencedConfiguration
            Get
                If Data IsNot Nothing AndAlso Not String.IsNullOrEmpty(Data.Configuration) Then Return Data.Configuration
                Dim doc = Model
                If doc Is Nothing Then Return ""
                Return CType(doc.GetActiveConfiguration(), Configuration).Name
            End Get
        End Property

        Public Property Transform2 As MathTransform Implements Component2.Transform2
            Get
                Dim own = TransformObject.FromComponent(If(Data Is Nothing, Nothing, Data.Transform))
                Return If(Parent Is Nothing, own, ComponentTransforms.InParent(own, CType(Parent.Transform2, TransformObject)))
            End Get
            Set(value As MathTransform)
                If Data IsNot Nothing Then Data.Transform = CType(value.ArrayData, Double()).Take(13).ToList()
            End Set
        End Property

        ''' <summary>In the top assembly's space. Collapsed: the assembled transform. Otherwise the transform in the exploded
        ''' view shown, moved by each of its steps that names this component.</summary>
        Public Function GetSpecificTransform(Collapsed As Boolean) As Object Implements Component2.GetSpecificTransform
            Dim transform = TransformObject.FromComponent(If(Data Is Nothing, Nothing, Data.Transform))
            If Parent IsNot Nothing Then transform = ComponentTransforms.InParent(transform, CType(Parent.GetSpecificTransform(Collapsed), TransformObject))
            If Collapsed OrElse Data Is Nothing Then Return transform
            For Each stepData In Root.ShownExplodedSteps()
                If stepData.Components.Any(Function(n) String.Equals(n, Name2, StringComparison.OrdinalIgnoreCase)) Then
                    For axis = 0 To Math.Min(3, stepData.Translation.Count) - 1
                        transform.Values(9 + axis) += stepData.Translation(axis)
                    Next
                End If
            Next
            Return transform
        End Function

        Public Function GetChildren() As Object Implements Component2.GetChildren
            Return Children().Cast(Of Object)().ToArray()
        End Function

        Public Function GetParent() As Component2 Implements Component2.GetParent
            Return Parent
        End Function

        Public Function GetPathName() As String Implements Component2.GetPathName
            Return FullPath
        End Function

        Public Function GetModelDoc2() As Object Implements Component2.GetModelDoc2
            ' The referenced document is returned even when the component is suppressed.
            ' SolidWorks gives Nothing for a suppressed component.
            Return Model
        End Function

        Public Function IsSuppressed() As Boolean Implements Component2.IsSuppressed
            Return Data IsNot Nothing AndAlso (Data.Suppressed OrElse (Parent IsNot Nothing AndAlso Parent.IsSuppressed()))
        End Function

        Public Function GetBodies2(BodyType As Integer) As Object Implements Component2.GetBodies2
            Dim doc = Model
            If doc Is Nothing OrElse doc.DocumentType <> swDocumentTypes_e.swDocPART OrElse IsSuppressed() Then Return Nothing
            Return doc.GetBodies2(BodyType, False)
        End Function

        Public Function GetBodies3(BodyType As Integer, ByRef BodiesInfo As Object) As Object Implements Component2.GetBodies3
            Dim bodies = GetBodies2(BodyType)
            BodiesInfo = If(bodies Is Nothing, Nothing, Enumerable.Repeat(0, CType(bodies, Object()).Length).ToArray())
            Return bodies
        End Function

        ''' <summary>Appearances the assembly applies to this occurrence, then those of its own
        ''' document.</summary>
        Public Function GetRenderMaterials2(DisplayStateOption As Integer, DisplayStateNames As Object) As Object Implements Component2.GetRenderMaterials2
            Dim list = RenderMaterials()
            Return If(list.Count = 0, Nothing, list.Cast(Of Object)().ToArray())
        End Function

        Public Function GetRenderMaterialsCount2(DisplayStateOption As Integer, DisplayStateNames As Object) As Integer Implements Component2.GetRenderMaterialsCount2
            Return RenderMaterials().Count
        End Function

        Private Function RenderMaterials() As List(Of ModelAppearance)
            Dim result = Root.Appearances().Where(Function(a) a.Data.Targets.Any(Function(t) PrivorixEntities.NamesComponent(t, Me))).ToList()
            Dim doc = Model
            If doc IsNot Nothing AndAlso doc IsNot Root Then result.AddRange(doc.Appearances())
            Return result
        End Function

        ''' <summary>Bodies and faces are the same objects in the part and in the assembly.</summary>
        Public Function GetCorresponding(Entity As Object) As Object Implements Component2.GetCorresponding
            Return Entity
        End Function

        Public Function GetCorrespondingEntity(Entity As Object) As Object Implements Component2.GetCorrespondingEntity
            Return Entity
        End Function
    End Class

    ''' <summary>A body of a part: its faces as triangles.</summary>
    Public Class ModelBody
        Implements Body2
        Public ReadOnly Property Document As ModelDocument
        Public ReadOnly Property Data As BodyData
        Public ReadOnly Property Faces As List(Of ModelFace)

        Public Sub New(document As ModelDocument, data As BodyData)
            Me.Document = document
            Me.Data = data
            Faces = New List(Of ModelFace)
            For index = 0 To data.Faces.Count - 1
                Faces.Add(New ModelFace(Me, data.Faces(index), index))
            Next
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Data.Name
            End Get
        End Property

        ''' <summary>swBodyType_e: 0 solid, 1 sheet; -1 any.</summary>
        Public Function IsOfType(bodyType As Integer) As Boolean
            Dim sheet = String.Equals(Data.Type, "sheet", StringComparison.OrdinalIgnoreCase)
            Return bodyType = -1 OrElse (bodyType = swBodyType_e.swSheetBody) = sheet
        End Function

        Public Function GetFirstFace() As Object Implements Body2.GetFirstFace
            Return Faces.FirstOrDefault()
        End Function

        ''' <summary>The body's appearance colour over the document's material values.</summary>
        Public Function GetMaterialPropertyValues(Config_opt As Integer, Config_names As Object) As Object Implements Body2.GetMaterialPropertyValues
            Return PrivorixEntities.EntityMaterialValues(Document, Data.Name, PrivorixEntities.DocumentMaterialValues(Document))
        End Function

        Public ReadOnly Property MaterialPropertyValues As Object
            Get
                Return GetMaterialPropertyValues(1, Nothing)
            End Get
        End Property
    End Class

    ''' <summary>A face of a body: its triangles, flat normals and the next face.</summary>
    Public Class ModelFace
        Implements Face2, IFace2
        Public ReadOnly Property Body As ModelBody
        Public ReadOnly Property Data As FaceData
        Private ReadOnly index As Integer

        Public Sub New(body As ModelBody, data As FaceData, index As Integer)
            Me.Body = body
            Me.Data = data
            Me.index = index
        End Sub

        Public Function GetNextFace() As Object Implements Face2.GetNextFace
            Return If(index + 1 < Body.Faces.Count, Body.Faces(index + 1), Nothing)
        End Function

        Public Function GetTessTriangles(NoConversion As Boolean) As Object Implements Face2.GetTessTriangles
            Return Data.Triangles.Select(Function(v) CSng(v)).ToArray()
        End Function

        ''' <summary>One normal per triangle corner: the triangle's own (flat) normal.</summary>
        Public Function GetTessNorms() As Object Implements IFace2.GetTessNorms
            Dim normals As New List(Of Single)
            For start = 0 To Data.Triangles.Count - 9 Step 9
                Dim n = TriangleNormal(start)
                For corner = 1 To 3
                    normals.AddRange({CSng(n(0)), CSng(n(1)), CSng(n(2))})
                Next
            Next
            Return normals.ToArray()
        End Function

        ''' <summary>The face's normal: the area-weighted sum of its triangles', made unit length.</summary>
        Public ReadOnly Property Normal As Object Implements IFace2.Normal
            Get
                Dim sum = {0.0, 0.0, 0.0}
                For start = 0 To Data.Triangles.Count - 9 Step 9
                    Dim n = TriangleCross(start)
                    For axis = 0 To 2
                        sum(axis) += n(axis)
                    Next
                Next
                Return Unit(sum)
            End Get
        End Property

        ''' <summary>A face-level appearance's values; Nothing when the face has none.</summary>
        Public ReadOnly Property MaterialPropertyValues As Object
            Get
                Return PrivorixEntities.EntityMaterialValues(Body.Document, Data.Name, Nothing)
            End Get
        End Property

        Private Function TriangleNormal(start As Integer) As Double()
            Return Unit(TriangleCross(start))
        End Function

        Private Function TriangleCross(start As Integer) As Double()
            Dim t = Data.Triangles
            Dim ux = t(start + 3) - t(start), uy = t(start + 4) - t(start + 1), uz = t(start + 5) - t(start + 2)
            Dim vx = t(start + 6) - t(start), vy = t(start + 7) - t(start + 1), vz = t(start + 8) - t(start + 2)
            Return {uy * vz - uz * vy, uz * vx - ux * vz, ux * vy - uy * vx}
        End Function

        Private Shared Function Unit(v As Double()) As Double()
            Dim length = Math.Sqrt(v(0) * v(0) + v(1) * v(1) + v(2) * v(2))
            If length <= 0 Then Return {0.0, 0.0, 0.0}
            Return {v(0) / length, v(1) / length, v(2) / length}
        End Function
    End Class

    ''' <summary>An appearance of a document.</summary>
    Public Class ModelAppearance
        Implements RenderMaterial, IRenderMaterial
        Public ReadOnly Property Document As ModelDocument
        Public ReadOnly Property Data As AppearanceData
        ''' <summary>Its 1-based place among the document's appearances.</summary>
        Public ReadOnly Property Id As Integer

        Public Sub New(document As ModelDocument, data As AppearanceData, id As Integer)
            Me.Document = document
            Me.Data = data
            Me.Id = id
        End Sub

        Public ReadOnly Property FileName As String Implements RenderMaterial.FileName, IRenderMaterial.FileName
            Get
                Return If(Data.FileName, "")
            End Get
        End Property

        Public ReadOnly Property PrimaryColor As Integer Implements RenderMaterial.PrimaryColor, IRenderMaterial.PrimaryColor
            Get
                Return PrivorixEntities.RgbToOle(Data.PrimaryColor)
            End Get
        End Property

        Public ReadOnly Property SecondaryColor As Integer Implements RenderMaterial.SecondaryColor, IRenderMaterial.SecondaryColor
            Get
                Return PrivorixEntities.RgbToOle(Data.SecondaryColor)
            End Get
        End Property

        Public ReadOnly Property TertiaryColor As Integer Implements RenderMaterial.TertiaryColor, IRenderMaterial.TertiaryColor
            Get
                ' The tertiary colour is always 0 in this stub, whatever the appearance holds.
                Return 0
            End Get
        End Property

        ''' <summary>1: one colour; 2: primary and secondary (a secondary colour is given).</summary>
        Public ReadOnly Property ColorForm As Integer Implements RenderMaterial.ColorForm
            Get
                Return If(Data.SecondaryColor <> 0, 2, 1)
            End Get
        End Property

        Public ReadOnly Property MetallicScale As Double Implements RenderMaterial.MetallicScale, IRenderMaterial.MetallicScale
            Get
                ' MetallicScale, MetallicAmplitude and MetallicMix all give the same Metallic
                ' value here. SolidWorks keeps them as separate settings of the appearance.
                Return Data.Metallic
            End Get
        End Property

        Public ReadOnly Property MetallicAmplitude As Double Implements RenderMaterial.MetallicAmplitude
            Get
                Return Data.Metallic
            End Get
        End Property

        Public ReadOnly Property MetallicFlakeMaterial As String Implements RenderMaterial.MetallicFlakeMaterial
            Get
                ' The flake material is always "" in this stub.
                Return ""
            End Get
        End Property

        Public ReadOnly Property MetallicMix As Double Implements RenderMaterial.MetallicMix
            Get
                Return Data.Metallic
            End Get
        End Property

        Public ReadOnly Property MetallicRoughness As Double Implements RenderMaterial.MetallicRoughness
            Get
                ' This is the same Roughness value as the Roughness property, not a separate
                ' metallic roughness.
                Return Data.Roughness
            End Get
        End Property

        Public ReadOnly Property Roughness As Double Implements RenderMaterial.Roughness, IRenderMaterial.Roughness
            Get
                Return Data.Roughness
            End Get
        End Property

        Public ReadOnly Property Transparency As Double Implements RenderMaterial.Transparency
            Get
                Return Data.Transparency
            End Get
        End Property

        Public ReadOnly Property Translucency As Double Implements RenderMaterial.Translucency
            Get
                ' Translucency is always 0 here; only Transparency comes from the file.
                Return 0
            End Get
        End Property

        Public ReadOnly Property TextureFilename As String Implements RenderMaterial.TextureFilename
            Get
                Return If(Data.TextureFilename, "")
            End Get
        End Property

        ''' <summary>What it is applied to: the document itself when it names no target, else the
        ''' named bodies, faces and components it finds.</summary>
        Public Function GetEntities() As Object Implements RenderMaterial.GetEntities, IRenderMaterial.GetEntities
            If Data.Targets.Count = 0 Then Return New Object() {Document}
            Dim found As New List(Of Object)
            For Each target In Data.Targets
                Dim entity = PrivorixEntities.FindEntity(Document, target)
                If entity IsNot Nothing Then found.Add(entity)
            Next
            Return If(found.Count = 0, Nothing, found.ToArray())
        End Function

        Public Function GetMaterialIds(ByRef Id1 As Integer, ByRef Id2 As Integer) As Boolean Implements RenderMaterial.GetMaterialIds
            Id1 = Id
            ' The second id is always 0, so GetMaterial can only find an appearance by its first
            ' id.
            Id2 = 0
            Return True
        End Function
    End Class

    ''' <summary>A view of a drawing sheet.</summary>
    Public Class DrawingViewObject
        Implements View, IView
        Public ReadOnly Property Document As ModelDocument
        Public ReadOnly Property Data As ViewData
        ''' <summary>Set once UseDefaultAlignment has put the view back to its default alignment.</summary>
        Public Property DefaultAlignment As Boolean

        Public Sub New(document As ModelDocument, data As ViewData)
            Me.Document = document
            Me.Data = data
        End Sub

        Public Property Name As String Implements IView.Name
            Get
                Return Data.Name
            End Get
            Set(value As String)
                Data.Name = value
            End Set
        End Property

        Public Function GetName2() As String Implements View.GetName2
            Return Data.Name
        End Function

        Public ReadOnly Property Type As Integer Implements View.Type
            Get
                Return Data.Type
            End Get
        End Property

        Public Function UseDefaultAlignment() As Boolean Implements View.UseDefaultAlignment
            ' Only the DefaultAlignment flag is set; the view's position on the sheet is not
            ' changed.
            DefaultAlignment = True
            Return True
        End Function
    End Class

    ''' <summary>Look-ups the members above share.</summary>
    Public Module PrivorixEntities
        ''' <summary>The text a persistent reference holds: what the object is and where.</summary>
        Public Function KeyOf(entity As Object) As String
            Dim doc = TryCast(entity, ModelDocument)
            If doc IsNot Nothing Then Return "doc:" & If(doc.PathName <> "", doc.PathName, doc.Title)
            Dim comp = TryCast(entity, ModelComponent)
            If comp IsNot Nothing Then Return "comp:" & comp.Root.PathName & "|" & comp.Name2
            Dim body = TryCast(entity, ModelBody)
            If body IsNot Nothing Then Return "body:" & body.Document.PathName & "|" & body.Data.Name
            Dim face = TryCast(entity, ModelFace)
            If face IsNot Nothing Then Return "face:" & face.Body.Document.PathName & "|" & face.Body.Data.Name & "|" & face.Data.Name
            Return ""
        End Function

        ''' <summary>A body, face or component of the document called name (components by their
        ''' occurrence path or their own name); Nothing when there is none.</summary>
        Public Function FindEntity(doc As ModelDocument, name As String) As Object
            For Each body In doc.Bodies()
                If String.Equals(body.Data.Name, name, StringComparison.OrdinalIgnoreCase) Then Return body
                For Each face In body.Faces
                    If String.Equals(face.Data.Name, name, StringComparison.OrdinalIgnoreCase) Then Return face
                Next
            Next
            Dim components = CType(doc.GetComponents(False), Object())
            Return components.Cast(Of ModelComponent)().FirstOrDefault(Function(c) NamesComponent(name, c))
        End Function

        Public Function NamesComponent(name As String, comp As ModelComponent) As Boolean
            Return comp.Data IsNot Nothing AndAlso (String.Equals(name, comp.Name2, StringComparison.OrdinalIgnoreCase) OrElse
                   (comp.Parent Is Nothing AndAlso String.Equals(name, comp.Data.Name, StringComparison.OrdinalIgnoreCase)))
        End Function

        ''' <summary>0xRRGGBB to the OLE colour 0x00BBGGRR.</summary>
        Public Function RgbToOle(rgb As Integer) As Integer
            Return ((rgb And &HFF) << 16) Or (rgb And &HFF00) Or ((rgb >> 16) And &HFF)
        End Function

        ''' <summary>The document's material values for its active configuration, with the colour
        ''' and transparency of a whole-model appearance; Nothing when it has neither.</summary>
        Public Function DocumentMaterialValues(doc As ModelDocument) As Double()
            Dim database As String = ""
            Dim config = doc.FindConfiguration(CType(doc.GetActiveConfiguration(), Configuration).Name)
            Dim material = If(config?.Material, doc.Data.Material)
            Dim values As Double() = Nothing
            If material IsNot Nothing AndAlso material.Values.Count > 0 Then values = PadValues(material.Values)
            Dim whole = doc.Appearances().FirstOrDefault(Function(a) a.Data.Targets.Count = 0)
            If whole IsNot Nothing Then values = WithAppearance(If(values, PadValues(Nothing)), whole.Data)
            Return values
        End Function

        ''' <summary>The values of the appearance that names this body or face; fallback when none.</summary>
        Public Function EntityMaterialValues(doc As ModelDocument, name As String, fallback As Double()) As Double()
            Dim own = doc.Appearances().FirstOrDefault(Function(a) a.Data.Targets.Any(Function(t) String.Equals(t, name, StringComparison.OrdinalIgnoreCase)))
            If own Is Nothing Then Return fallback
            Return WithAppearance(If(fallback, PadValues(Nothing)).ToArray(), own.Data)
        End Function

        Private Function PadValues(values As IList(Of Double)) As Double()
            Dim result As Double() = {1, 1, 1, 1, 1, 0.5, 0.4, 0, 0}
            If values IsNot Nothing Then
                For index = 0 To Math.Min(result.Length, values.Count) - 1
                    result(index) = values(index)
                Next
            End If
            Return result
        End Function

        Private Function WithAppearance(values As Double(), appearance As AppearanceData) As Double()
            values(0) = ((appearance.PrimaryColor >> 16) And &HFF) / 255.0
            values(1) = ((appearance.PrimaryColor >> 8) And &HFF) / 255.0
            values(2) = (appearance.PrimaryColor And &HFF) / 255.0
            values(7) = appearance.Transparency
            Return values
        End Function
    End Module

End Namespace

Namespace SolidWorks.Interop.swconst

    ''' <summary>
    ''' The enumeration in SolidWorks also has swAllBodies (-1), which ModelBody.IsOfType accepts
    ''' here only as a bare number.
    ''' </summary>
    Public Enum swBodyType_e
        swSolidBody = 0
        swSheetBody = 1
    End Enum

    Public Enum swSolidBodyType_e
        swSolidBody = 0
        swSheetBody = 1
    End Enum

    ''' <summary>1 is the value the exporter passes as a literal.</summary>
    Public Enum swDisplayStateOpts_e
        swThisDisplayState = 1
        swAllDisplayState = 2
    End Enum

    Public Enum swInConfigurationOpts_e
        swThisConfiguration = 1
    End Enum

    Public Enum swMessageBoxIcon_e
        swMbWarning = 1
        swMbInformation = 2
        swMbQuestion = 3
        swMbStop = 4
    End Enum

    Public Enum swMessageBoxBtn_e
        swMbOk = 2
        swMbYesNo = 4
    End Enum

    ''' <summary>The answers SendMsgToUser2 gives; No is the Visual Basic MsgBox value the parts
    ''' compare it with (vbNo).</summary>
    Public Enum swMessageBoxResult_e
        swMbHitNo = 7
    End Enum

    Public Enum swSaveAsVersion_e
        swSaveAsCurrentVersion = 0
    End Enum

    <Flags>
    Public Enum swSaveAsOptions_e
        swSaveAsOptions_Silent = 1
        swSaveAsOptions_Copy = 2
    End Enum

    Public Enum swFileSaveError_e
        swGenericSaveError = 1
    End Enum

End Namespace
