' Stand-in for the CAD host (SolidWorks): the JSON document model. Not the real file format; the
' stand-in's own plain format, described at the top of SldWorks.vb. Plain public classes read
' with Newtonsoft.Json (property names are matched without regard to case).
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Namespace SolidWorks.StandIn

    ''' <summary>A whole document file (.sldprt, .sldasm or .slddrw).</summary>
    Public Class ModelFile
        Public Property Title As String
        Public Property ActiveConfiguration As String
        Public Property Configurations As New List(Of ConfigurationData)
        Public Property Properties As New List(Of CustomPropertyData)
        Public Property Material As MaterialData
        Public Property Appearances As New List(Of AppearanceData)
        Public Property Bodies As New List(Of BodyData)
        Public Property Components As New List(Of ComponentData)
        Public Property ExplodedViews As New List(Of ExplodedViewData)
        Public Property Sheets As New List(Of SheetData)
        Public Property Features As New List(Of FeatureData)
        Public Property ModelViews As New List(Of String)

        Private Shared ReadOnly Settings As New JsonSerializerSettings With {
            .ContractResolver = New CamelCasePropertyNamesContractResolver(),
            .NullValueHandling = NullValueHandling.Ignore}

        Public Shared Function Load(path As String) As ModelFile
            Dim data = JsonConvert.DeserializeObject(Of ModelFile)(IO.File.ReadAllText(path), Settings)
            If data Is Nothing Then data = New ModelFile()
            Return data
        End Function
    End Class

    Public Class ConfigurationData
        Public Property Name As String
        Public Property Derived As Boolean
        ''' <summary>Name of the parent configuration of a derived one.</summary>
        Public Property Parent As String
        ''' <summary>Where the BOM part number comes from: 1 file name, 2 configuration name,
        ''' 3 user text, 4 parent's, 8 alternate name.</summary>
        Public Property BomPartNoSource As Integer = 1
        Public Property AlternateName As String = ""
        Public Property Properties As New List(Of CustomPropertyData)
        ''' <summary>Material of this configuration when it differs from the file's.</summary>
        Public Property Material As MaterialData
        Public Property DisplayStates As New List(Of String)
    End Class

    ''' <summary>A custom property. Names may repeat: the list keeps the file's order.</summary>
    Public Class CustomPropertyData
        Public Property Name As String
        Public Property Type As Integer
        ''' <summary>Stored text; $PRP:"Other" is resolved to that property's value.</summary>
        Public Property Value As String = ""
    End Class

    Public Class MaterialData
        Public Property Name As String = ""
        Public Property Database As String = ""
        ''' <summary>Colour and light values: red, green, blue, ambient, diffuse, specular,
        ''' shininess, transparency, emission (0..1).</summary>
        Public Property Values As New List(Of Double)
    End Class

    Public Class AppearanceData
        Public Property Name As String
        Public Property FileName As String = ""
        ''' <summary>RGB colour as 0xRRGGBB.</summary>
        Public Property PrimaryColor As Integer
        Public Property SecondaryColor As Integer
        Public Property Transparency As Double
        Public Property TextureFilename As String = ""
        Public Property TextureScaleU As Double = 1
        Public Property TextureScaleV As Double = 1
        ''' <summary>Names of the bodies, faces or components it is applied to (empty: the whole model).</summary>
        Public Property Targets As New List(Of String)
        ''' <summary>Configuration it belongs to (empty: every configuration).</summary>
        Public Property Configuration As String = ""
    End Class

    Public Class BodyData
        Public Property Name As String
        ''' <summary>"solid" or "sheet".</summary>
        Public Property Type As String = "solid"
        Public Property Faces As New List(Of FaceData)
    End Class

    Public Class FaceData
        Public Property Name As String
        ''' <summary>Flat list of triangle corners: x, y, z for each of 3 corners, 9 numbers a triangle (metres).</summary>
        Public Property Triangles As New List(Of Double)
    End Class

    Public Class ComponentData
        Public Property Name As String
        ''' <summary>Path of the component's document, absolute or relative to the assembly's folder.</summary>
        Public Property Path As String
        Public Property Configuration As String = ""
        ''' <summary>Rotation (3x3 by rows), translation (x, y, z) and scale: 13 numbers; empty is identity.</summary>
        Public Property Transform As New List(Of Double)
        Public Property Suppressed As Boolean
        Public Property Children As New List(Of ComponentData)
    End Class

    Public Class ExplodedViewData
        Public Property Name As String
        Public Property Configuration As String = ""
        Public Property Steps As New List(Of ExplodeStepData)
    End Class

    Public Class ExplodeStepData
        Public Property Name As String
        Public Property Components As New List(Of String)
        ''' <summary>Displacement x, y, z (metres).</summary>
        Public Property Translation As New List(Of Double)
    End Class

    Public Class SheetData
        Public Property Name As String
        Public Property Width As Double
        Public Property Height As Double
        Public Property Views As New List(Of ViewData)
    End Class

    Public Class ViewData
        Public Property Name As String
        Public Property Type As Integer
        ''' <summary>Path of the referenced model, absolute or relative to the drawing's folder.</summary>
        Public Property Model As String = ""
        Public Property Configuration As String = ""
        ''' <summary>Position x, y on the sheet (metres).</summary>
        Public Property Position As New List(Of Double)
        Public Property Scale As Double = 1
    End Class

    Public Class FeatureData
        Public Property Name As String
        Public Property Type As String = ""
        Public Property Suppressed As Boolean
    End Class

End Namespace
