' Declares the nested data holders of PRIVORIXExport: classes with public fields or
' auto-properties, one enum, and no logic beyond field initializers and one constructor.
' ComponentMeshData owns a list of PrimitiveMeshData, each tied to a MaterialDescriptor. MeshInfo
' pairs a ComponentMeshData with PrimitiveInfo records that hold offsets, lengths and slot numbers
' for each primitive. HierarchicalNode links nodes by integer child indices and can point at a
' ComponentMeshData and a mesh index. Index fields that start at -1 hold a value no zero-based
' position can equal, and list or array fields without an initializer start as Nothing, so readers
' must check them first.
Imports System.Linq
Imports SolidWorks.Interop.sldworks

Partial Public Class PRIVORIXExport
    ''' <summary>
    ''' Per-component mesh and material state; the Material* fields share MaterialDescriptor's
    ''' defaults (same grey, alpha 1, metallic 0, roughness 1), so a component with no material
    ''' applied still carries a complete opaque, non-metallic, fully rough description.
    ''' </summary>
    Public Class ComponentMeshData
        Public Name As String
        ''' <summary>
        ''' Unlike HierarchicalNode.Transform this has no initializer, so it is Nothing until
        ''' assigned and must be checked before reading.
        ''' </summary>
        Public Transform As List(Of Single)
        Public Vertices As List(Of Single) = New List(Of Single)()
        Public Normals As List(Of Single) = New List(Of Single)()
        Public Texcoords As List(Of Single) = New List(Of Single)()
        Public Indices As List(Of UInteger) = New List(Of UInteger)()
        Public MaterialName As String = ""
        Public MaterialR As Double = 0.498039
        Public MaterialG As Double = 0.498039
        Public MaterialB As Double = 0.498039
        Public MaterialAlpha As Double = 1.0
        Public MaterialMetallic As Double = 0.0
        Public MaterialRoughness As Double = 1.0
        ''' <summary>
        ''' Both override flags start False, so the colour values above are only the defaults until
        ''' other code sets these flags.
        ''' </summary>
        Public HasCustomMaterial As Boolean = False
        Public HasDirectColorOverride As Boolean = False
        Public MaterialIsMetal As Boolean = False
        Public BaseColorTexturePath As String = ""
        Public NormalTexturePath As String = ""
        Public MetallicRoughnessTexturePath As String = ""
        Public TextureScaleU As Double = 1.0
        Public TextureScaleV As Double = 1.0
        Public MaterialDoubleSided As Boolean = False
        ''' <summary>
        ''' Primitives starts as an empty list rather than Nothing, so entries can be added at once;
        ''' the Vertices, Normals, Texcoords and Indices lists above are separate list objects from
        ''' those inside each primitive.
        ''' </summary>
        Public Primitives As List(Of PrimitiveMeshData) = New List(Of PrimitiveMeshData)()
    End Class

    ''' <summary>
    ''' Pairs one component's mesh data with a list of PrimitiveInfo records; PrimitiveInfos starts
    ''' empty.
    ''' </summary>
    Public Class MeshInfo
        Public ComponentData As ComponentMeshData
        Public PrimitiveInfos As List(Of PrimitiveInfo) = New List(Of PrimitiveInfo)()
    End Class

    ''' <summary>
    ''' Bookkeeping for one primitive: an Offset/Length pair per data stream plus slot numbers and
    ''' an index component type, all plain Integers; nothing here checks that an Offset plus its
    ''' Length stays within its stream.
    ''' </summary>
    Public Class PrimitiveInfo
        Public Primitive As PrimitiveMeshData
        Public HasTexcoords As Boolean = False
        Public VertexOffset As Integer
        Public NormalOffset As Integer
        Public TexcoordOffset As Integer
        Public IndexOffset As Integer
        Public VertexLength As Integer
        Public NormalLength As Integer
        Public TexcoordLength As Integer
        Public IndexLength As Integer
        Public IndexAccessorIndex As Integer
        Public PositionAccessorIndex As Integer
        Public NormalAccessorIndex As Integer
        ''' <summary>
        ''' Only the texcoord accessor and buffer-view slots start at -1; every other slot here
        ''' defaults to 0, which is itself a valid position, so for those an unset value cannot be
        ''' told apart from the first entry.
        ''' </summary>
        Public TexcoordAccessorIndex As Integer = -1
        Public PositionBufferViewIndex As Integer
        Public NormalBufferViewIndex As Integer
        Public TexcoordBufferViewIndex As Integer = -1
        Public IndexBufferViewIndex As Integer
        Public IndexComponentType As Integer
    End Class

    ''' <summary>
    ''' One material's geometry: flat Single lists, UInteger indices, and six bounds fields that
    ''' default to 0 until assigned.
    ''' </summary>
    Public Class PrimitiveMeshData
        Public Material As MaterialDescriptor
        Public Vertices As List(Of Single) = New List(Of Single)()
        Public Normals As List(Of Single) = New List(Of Single)()
        Public Texcoords As List(Of Single) = New List(Of Single)()
        Public Indices As List(Of UInteger) = New List(Of UInteger)()
        ''' <summary>
        ''' Maps a string key to a UInteger, the same type as the Indices entries; keys use the
        ''' default String comparer, which is ordinal and case-sensitive.
        ''' </summary>
        Public VertexLookup As Dictionary(Of String, UInteger) = New Dictionary(Of String, UInteger)()
        Public MinX As Single
        Public MinY As Single
        Public MinZ As Single
        Public MaxX As Single
        Public MaxY As Single
        Public MaxZ As Single
    End Class

    ''' <summary>
    ''' Name defaults to "default" and MaterialIndex to 0; the colour and surface defaults match
    ''' ComponentMeshData's.
    ''' </summary>
    Public Class MaterialDescriptor
        Public Name As String = "default"
        Public R As Double = 0.498039
        Public G As Double = 0.498039
        Public B As Double = 0.498039
        Public Alpha As Double = 1.0
        Public Metallic As Double = 0.0
        Public Roughness As Double = 1.0
        Public HasCustomMaterial As Boolean = False
        Public ForceMetalAppearance As Boolean = False
        Public MaterialIndex As Integer = 0
        Public HasDirectColorOverride As Boolean = False
        Public HasDirectNameOverride As Boolean = False
        Public BaseColorTexturePath As String = ""
        Public NormalTexturePath As String = ""
        Public MetallicRoughnessTexturePath As String = ""
        ''' <summary>
        ''' Texture index fields start at -1 while the path fields start empty, so a descriptor can
        ''' hold a path without any texture slot being set.
        ''' </summary>
        Public BaseColorTextureIndex As Integer = -1
        Public NormalTextureIndex As Integer = -1
        Public MetallicRoughnessTextureIndex As Integer = -1
        Public TextureScaleU As Double = 1.0
        Public TextureScaleV As Double = 1.0
        Public DoubleSided As Boolean = False
    End Class

    ''' <summary>
    ''' Holds one texture's source path, MIME type and bytes with its byte range and slot numbers;
    ''' Data stays Nothing and the slots stay -1 until filled, while BufferOffset and BufferLength
    ''' start at 0.
    ''' </summary>
    Private Class TextureResource
        Public SourcePath As String = ""
        Public MimeType As String = ""
        Public Data As Byte() = Nothing
        Public BufferOffset As Integer = 0
        Public BufferLength As Integer = 0
        Public BufferViewIndex As Integer = -1
        Public ImageIndex As Integer = -1
        Public TextureIndex As Integer = -1
        Public SamplerIndex As Integer = -1
    End Class
    Private Class EntityAppearanceEntry
        Public Entity As Object
        Public Material As MaterialDescriptor
    End Class

    ''' <summary>
    ''' Appearance data for one lookup: an optional override, body and face material maps keyed by
    ''' string, lists of entity/material pairs, and a second body set keyed by name. ReadOnly fixes
    ''' which collection object each field refers to; the contents stay mutable.
    ''' </summary>
    Private Class EntityAppearanceLookup
        Public ComponentMaterialOverride As MaterialDescriptor = Nothing
        Public ComponentMaterialOverrideDominatesEntityMaterials As Boolean = False
        Public ReadOnly BodyMaterials As New Dictionary(Of String, MaterialDescriptor)(StringComparer.Ordinal)
        Public ReadOnly FaceMaterials As New Dictionary(Of String, MaterialDescriptor)(StringComparer.Ordinal)
        Public ReadOnly BodyEntries As New List(Of EntityAppearanceEntry)()
        Public ReadOnly FaceEntries As New List(Of EntityAppearanceEntry)()
        ''' <summary>
        ''' BodyMaterials and FaceMaterials compare keys with Ordinal, but this map uses
        ''' OrdinalIgnoreCase, so the names "Steel" and "steel" share one entry;
        ''' SafeBodyMaterialsInOrder is a separate list with no such merging.
        ''' </summary>
        Public ReadOnly SafeBodyMaterialsByName As New Dictionary(Of String, MaterialDescriptor)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly SafeBodyMaterialsInOrder As New List(Of MaterialDescriptor)()
    End Class

    Private Class MaterialVote
        Public Material As MaterialDescriptor
        Public Count As Integer = 0
        Public Priority As Integer = 0
    End Class

    Private Class P2mProperties
        Public ShaderName As String = ""
        ''' <summary>
        ''' Nullable numbers keep Nothing for a value that was not given, which stays distinct from
        ''' an explicit 0.0; the Boolean? DoubleSided likewise has three states.
        ''' </summary>
        Public Roughness As Double? = Nothing
        Public Reflectivity As Double? = Nothing
        Public SpecularFactor As Double? = Nothing
        Public IsMetalMaterial As Boolean = False
        Public BaseColorTexturePath As String = ""
        Public NormalTexturePath As String = ""
        Public MetallicRoughnessTexturePath As String = ""
        Public TextureWidth As Double? = Nothing
        Public TextureHeight As Double? = Nothing
        Public DoubleSided As Boolean? = Nothing
        Public BaseColorR As Double? = Nothing
        Public BaseColorG As Double? = Nothing
        Public BaseColorB As Double? = Nothing
    End Class

    ''' <summary>
    ''' Every member is nullable, so an instance with no fields set carries no values at all rather
    ''' than zeros and False.
    ''' </summary>
    Private Class KnownMaterialCalibration
        Public Roughness As Double? = Nothing
        Public Metallic As Double? = Nothing
        Public ForceMetalAppearance As Boolean? = Nothing
        Public BaseColorR As Double? = Nothing
        Public BaseColorG As Double? = Nothing
        Public BaseColorB As Double? = Nothing
    End Class
    ''' <summary>
    ''' Field names here are lower camel case, unlike the other classes. sourceRoots and materials
    ''' have no initializer and stay Nothing when not assigned, while the scalar fields fall back to
    ''' empty strings and 0.
    ''' </summary>
    Private Class MaterialCatalogFileDto
        Public catalogType As String = ""
        Public version As Integer = 0
        Public sourceRoot As String = ""
        Public sourceRoots As List(Of String)
        Public generatedAtUtc As String = ""
        Public materialCount As Integer = 0
        Public materials As Dictionary(Of String, MaterialCatalogEntryDto)
    End Class

    Private Class MaterialCatalogEntryDto
        Public id As String = ""
        Public fileName As String = ""
        Public relativePath As String = ""
        Public shaderName As String = ""
        Public roughness As Double? = Nothing
        Public reflectivity As Double? = Nothing
        Public specularFactor As Double? = Nothing
        Public isMetal As Boolean = False
        Public lastWriteUtc As String = ""
    End Class
    ''' <summary>
    ''' Properties has no initializer, so it is Nothing until a P2mProperties instance is assigned.
    ''' </summary>
    Private Class MaterialCatalogRecord
        Public Id As String = ""
        Public FileName As String = ""
        Public RelativePath As String = ""
        Public NormalizedRelativePath As String = ""
        Public NormalizedFileName As String = ""
        Public NormalizedFileBaseName As String = ""
        Public ShaderName As String = ""
        Public NormalizedShaderName As String = ""
        Public Properties As P2mProperties
    End Class
    ''' <summary>
    ''' Children holds Integer indices rather than node references, and it starts empty.
    ''' </summary>
    Public Class HierarchicalNode
        Public Index As Integer
        Public Name As String
        Public Children As New List(Of Integer)()
        Public ComponentData As ComponentMeshData
        ''' <summary>
        ''' Defaults to the 4x4 identity: 16 values with 1 at positions 0, 5, 10 and 15; because the
        ''' identity is symmetric, it reads the same as row-major or column-major.
        ''' </summary>
        Public Transform As List(Of Single) = New List(Of Single) From {1.0F, 0.0F, 0.0F, 0.0F, 0.0F, 1.0F, 0.0F, 0.0F, 0.0F, 0.0F, 1.0F, 0.0F, 0.0F, 0.0F, 0.0F, 1.0F}
        Public IsAssembly As Boolean = False
        ''' <summary>
        ''' MeshIndex starts at -1, a value no zero-based index can equal, until a mesh is assigned.
        ''' </summary>
        Public MeshIndex As Integer = -1
        Public OccurrenceKey As String = ""
    End Class
    ''' <summary>
    ''' Every set and map here compares keys with Ordinal, so keys differing only in case stay
    ''' separate; the four Integer counters start at 0.
    ''' </summary>
    Private Class OccurrenceDeduplicationContext
        Public ReadOnly ReferenceModel As ModelDoc2
        Public ReadOnly CanonicalNameByKey As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Public ReadOnly IndexedRepresentationTokens As New HashSet(Of String)(StringComparer.Ordinal)
        Public ReadOnly RepresentationsByKey As New Dictionary(Of String, List(Of Component2))(StringComparer.Ordinal)
        Public ReadOnly ProcessedOccurrenceKeys As New HashSet(Of String)(StringComparer.Ordinal)
        Public IndexedRepresentations As Integer = 0
        Public MissingPersistentReferences As Integer = 0
        Public AliasRepresentations As Integer = 0
        Public SkippedDuplicates As Integer = 0

        ''' <summary>
        ''' The only constructor among these types; ReferenceModel is ReadOnly, so it can be set
        ''' only here.
        ''' </summary>
        Public Sub New(referenceModel As ModelDoc2)
            Me.ReferenceModel = referenceModel
        End Sub
    End Class

    ''' <summary>
    ''' FirstOccurrence keeps a Component2 reference beside the mesh data and MeshIndex; it has no
    ''' initializer and is Nothing until assigned.
    ''' </summary>
    Public Class UniqueComponent
        Public Name As String
        Public ComponentData As ComponentMeshData
        Public MeshIndex As Integer
        Public FirstOccurrence As Component2
    End Class
    ''' <summary>
    ''' Holds two transforms for one node, Montada and Explosionada, as List(Of Single)
    ''' auto-properties with no initializer, so both are Nothing until set.
    ''' </summary>
    Private Class TransformacionExplosionadaNodo
        Public Property NodeIndex As Integer
        Public Property ComponentName As String
        Public Property Montada As List(Of Single)
        Public Property Explosionada As List(Of Single)
    End Class

    ''' <summary>
    ''' Stores a ModelDoc2 reference, two view names and a Boolean; all start as Nothing or False.
    ''' </summary>
    Private Class EstadoVistaExplosionadaOriginal
        Public Property SwModel As ModelDoc2
        Public Property NombreVistaSeleccionada As String
        Public Property EstabaExplosionada As Boolean
        Public Property NombreVistaActivaOriginal As String
    End Class

    ''' <summary>
    ''' Ninguno is 0, the value any field of this enum type holds before assignment.
    ''' </summary>
    Private Enum ModoVistaExplosionadaExperimental
        Ninguno = 0
        Estatico = 1
        Animado = 2
    End Enum

    ''' <summary>
    ''' Translation, Rotation and Scale are Single arrays with no length set here and start as
    ''' Nothing.
    ''' </summary>
    Private Class TransformacionTrs
        Public Property Translation As Single()
        Public Property Rotation As Single()
        Public Property Scale As Single()
    End Class
End Class
