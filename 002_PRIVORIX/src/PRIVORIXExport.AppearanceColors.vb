' Turns render appearances, material property arrays and entity material names into normalized 0
' to 1 colors, alpha values and material descriptors. An appearance's display color is the average
' of its primary, secondary and tertiary colors. A texture's representative color comes from a
' sampled average of its pixels. Results and failures for texture colors are kept per normalized
' path in TextureAverageColorCache and MissingTextureAverageColorPaths, so each image file is
' decoded at most once. Competing appearances and descriptors are ranked by priority numbers and
' merged by ChooseMoreSpecificMaterial, and BuildMaterialKey turns a descriptor into a string in
' which two descriptors are equal when all their formatted fields match. Reflection and
' late-binding helpers read members that the typed interop interfaces may not expose.
Option Explicit On
Option Strict Off

Imports System.Drawing
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst


Partial Public Class PRIVORIXExport

#Region "Funciones de Normalización y Validación de Colores"

    ''' <summary>
    ''' Uses a plain arithmetic mean per channel, and the alpha of the inputs is ignored. For
    ''' example (255,0,0) and (0,0,255) give totals 255,0,255 over a count of 2, so 127.5 per
    ''' channel, which CInt rounds to even, giving (128,0,128). The Long totals cannot overflow for
    ''' any realistic number of colors.
    ''' </summary>
    Private Function AverageColors(colors As IEnumerable(Of Color)) As Color
        Dim totalR As Long = 0
        Dim totalG As Long = 0
        Dim totalB As Long = 0
        Dim count As Integer = 0

        For Each c As Color In colors
            totalR += c.R
            totalG += c.G
            totalB += c.B
            count += 1
        Next

        ' An empty sequence yields mid grey rather than throwing a divide-by-zero, so callers
        ' always get a usable opaque color.
        If count <= 0 Then
            Return Color.FromArgb(127, 127, 127)
        End If

        Return Color.FromArgb(CInt(totalR / count), CInt(totalG / count), CInt(totalB / count))
    End Function

    ''' <summary>
    ''' Resolves TextureFilename in this order: a rooted path is expanded without any existence
    ''' check; a relative path is tried against the folder of the appearance file and used only if
    ''' that file exists; otherwise it is expanded against the process current directory, and if
    ''' that expansion throws the trimmed raw text is returned. Returns an empty string when there
    ''' is no appearance or no texture name.
    ''' </summary>
    Private Function ResolveAppearanceTexturePath(ByVal swAppearance As RenderMaterial) As String
        If swAppearance Is Nothing Then Return ""

        Dim rawTexturePath As String = ""
        Try
            rawTexturePath = swAppearance.TextureFilename
        Catch
        End Try

        If String.IsNullOrWhiteSpace(rawTexturePath) Then
            Return ""
        End If

        rawTexturePath = rawTexturePath.Trim()

        Try
            If System.IO.Path.IsPathRooted(rawTexturePath) Then
                Return System.IO.Path.GetFullPath(rawTexturePath)
            End If
        Catch
        End Try

        Try
            Dim appearanceFileName As String = swAppearance.FileName
            If Not String.IsNullOrWhiteSpace(appearanceFileName) Then
                Dim appearanceDir As String = System.IO.Path.GetDirectoryName(appearanceFileName)

                If Not String.IsNullOrWhiteSpace(appearanceDir) Then
                    Dim combinedPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(appearanceDir, rawTexturePath))
                    If System.IO.File.Exists(combinedPath) Then
                        Return combinedPath
                    End If
                End If
            End If
        Catch
        End Try

        Try
            Return System.IO.Path.GetFullPath(rawTexturePath)
        Catch
            Return rawTexturePath
        End Try
    End Function

    ''' <summary>
    ''' On success resultColor is opaque and the value is cached by full path, so later calls for
    ''' the same file return at once. Any path that does not exist, has no size or fails to load is
    ''' recorded as missing and never retried during the lifetime of these caches.
    ''' </summary>
    Private Function TryGetRepresentativeTextureColor(ByVal texturePath As String, ByRef resultColor As Color) As Boolean
        resultColor = Color.Empty

        If String.IsNullOrWhiteSpace(texturePath) Then
            Return False
        End If

        ' Normalizing first makes relative and differently written forms of the same file share
        ' one entry in both the cache and the missing set.
        Dim normalizedTexturePath As String = texturePath
        Try
            normalizedTexturePath = System.IO.Path.GetFullPath(texturePath)
        Catch
        End Try

        Dim cachedColor As Integer = 0
        If TextureAverageColorCache.TryGetValue(normalizedTexturePath, cachedColor) Then
            resultColor = Color.FromArgb(cachedColor)
            Return True
        End If

        If MissingTextureAverageColorPaths.Contains(normalizedTexturePath) Then
            Return False
        End If

        Try
            If Not System.IO.File.Exists(normalizedTexturePath) Then
                MissingTextureAverageColorPaths.Add(normalizedTexturePath)
                Return False
            End If

            Using bmp As New Bitmap(normalizedTexturePath)
                If bmp.Width <= 0 OrElse bmp.Height <= 0 Then
                    MissingTextureAverageColorPaths.Add(normalizedTexturePath)
                    Return False
                End If

                ' Samples roughly a 128 by 128 grid instead of every pixel so that large textures
                ' stay cheap to read with GetPixel. For a 1000 by 500 image, stepX is 7 and stepY
                ' is 3, giving 143 columns by 167 rows of samples; images under 128 pixels on a
                ' side are read in full.
                Dim stepX As Integer = Math.Max(1, bmp.Width \ 128)
                Dim stepY As Integer = Math.Max(1, bmp.Height \ 128)

                Dim totalR As Long = 0
                Dim totalG As Long = 0
                Dim totalB As Long = 0
                Dim count As Long = 0

                For y As Integer = 0 To bmp.Height - 1 Step stepY
                    For x As Integer = 0 To bmp.Width - 1 Step stepX
                        Dim pixel As Color = bmp.GetPixel(x, y)
                        ' Pixels that are almost fully transparent are skipped so that cut-out
                        ' regions do not pull the average towards their hidden RGB values.
                        If pixel.A <= 8 Then
                            Continue For
                        End If

                        totalR += pixel.R
                        totalG += pixel.G
                        totalB += pixel.B
                        count += 1
                    Next
                Next

                ' When every sampled pixel was skipped, the center pixel's RGB is used with its
                ' alpha dropped, so a fully transparent texture still gets a color.
                If count <= 0 Then
                    Dim centerColor As Color = bmp.GetPixel(Math.Max(0, bmp.Width \ 2), Math.Max(0, bmp.Height \ 2))
                    resultColor = Color.FromArgb(centerColor.R, centerColor.G, centerColor.B)
                Else
                    resultColor = Color.FromArgb(CInt(totalR / count), CInt(totalG / count), CInt(totalB / count))
                End If
            End Using

            ' Stored as an ARGB integer and rebuilt with Color.FromArgb on cache hits, which keeps
            ' the same opaque color.
            TextureAverageColorCache(normalizedTexturePath) = resultColor.ToArgb()
            Return True
        Catch ex As Exception
            Debug.Print("No se pudo calcular el color representativo de la textura '" & normalizedTexturePath & "': " & ex.Message)
            MissingTextureAverageColorPaths.Add(normalizedTexturePath)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Collects candidate colors and averages them with AverageColors. ColorForm selects how many
    ''' are used: 2 adds the secondary color and 3 adds the secondary and tertiary colors. If
    ''' nothing was collected, the secondary and then the tertiary color are tried alone as
    ''' fallbacks. For example, with ColorForm 2, primary (200,0,0) and secondary (0,0,100), the
    ''' result is (100,0,50).
    ''' </summary>
    Private Function TryResolveAppearanceDisplayColor(ByVal swAppearance As RenderMaterial, ByRef resultColor As Color) As Boolean
        resultColor = Color.Empty

        If swAppearance Is Nothing Then Return False

        ' Stays at -1 when reading ColorForm throws, so only the primary color and the fallbacks
        ' are tried.
        Dim colorForm As Integer = -1
        Try
            colorForm = swAppearance.ColorForm
        Catch
        End Try

        Dim candidateColors As New List(Of Color)()
        Dim currentColor As Color

        Try
            If TryConvertOleColor(swAppearance.PrimaryColor, currentColor) Then
                candidateColors.Add(currentColor)
            End If
        Catch
        End Try

        If colorForm = 2 OrElse colorForm = 3 Then
            Try
                If TryConvertOleColor(swAppearance.SecondaryColor, currentColor) Then
                    candidateColors.Add(currentColor)
                End If
            Catch
            End Try
        End If

        If colorForm = 3 Then
            Try
                If TryConvertOleColor(swAppearance.TertiaryColor, currentColor) Then
                    candidateColors.Add(currentColor)
                End If
            Catch
            End Try
        End If

        If candidateColors.Count = 0 Then
            Try
                If TryConvertOleColor(swAppearance.SecondaryColor, currentColor) Then
                    candidateColors.Add(currentColor)
                End If
            Catch
            End Try
        End If

        If candidateColors.Count = 0 Then
            Try
                If TryConvertOleColor(swAppearance.TertiaryColor, currentColor) Then
                    candidateColors.Add(currentColor)
                End If
            Catch
            End Try
        End If

        If candidateColors.Count = 0 Then
            Return False
        End If

        resultColor = AverageColors(candidateColors)
        Return True
    End Function

    ''' <summary>
    ''' Writes the appearance color onto the component as 0 to 1 channels (channel 128 becomes about
    ''' 0.50196) and flags it as both a custom material and a direct color override. The second flag
    ''' later gives it the top override rank in ChooseMoreSpecificMaterial and priority 90 in
    ''' GetMaterialAppearancePriority unless it looks like default plastic.
    ''' </summary>
    Private Function ApplyAppearanceDisplayColorToComponent(ByVal swAppearance As RenderMaterial, ByVal compData As ComponentMeshData) As Boolean
        If swAppearance Is Nothing OrElse compData Is Nothing Then Return False

        Dim displayColor As Color
        If Not TryResolveAppearanceDisplayColor(swAppearance, displayColor) Then
            Return False
        End If

        compData.MaterialR = Clamp01(displayColor.R / 255.0)
        compData.MaterialG = Clamp01(displayColor.G / 255.0)
        compData.MaterialB = Clamp01(displayColor.B / 255.0)
        compData.HasCustomMaterial = True
        compData.HasDirectColorOverride = True
        Return True
    End Function

    ''' <summary>
    ''' Reads three consecutive values starting at startIndex, so a start of 3 needs at least six
    ''' elements. The outputs are zeroed first, so a failed call never leaves stale values. Values
    ''' accepted by IsValidColorValue are used as they are after clamping.
    ''' </summary>
    Private Function TryExtractNormalizedColorTriplet(ByVal props() As Double, ByVal startIndex As Integer, ByRef r As Double, ByRef g As Double, ByRef b As Double) As Boolean
        r = 0.0R
        g = 0.0R
        b = 0.0R

        If props Is Nothing OrElse props.Length < startIndex + 3 Then Return False

        Dim cr As Double = props(startIndex)
        Dim cg As Double = props(startIndex + 1)
        Dim cb As Double = props(startIndex + 2)

        If IsValidColorValue(cr) AndAlso IsValidColorValue(cg) AndAlso IsValidColorValue(cb) Then
            r = Clamp01(cr)
            g = Clamp01(cg)
            b = Clamp01(cb)
            Return True
        End If

        ' Otherwise the triple is treated as 0 to 255 bytes, but only when at least one channel
        ' exceeds 1.0, because a triple with every channel at or below 1.0 cannot be told apart
        ' from a normalized one. For example (204,102,0) becomes (0.8,0.4,0).
        If IsValidByteColorValue(cr) AndAlso IsValidByteColorValue(cg) AndAlso IsValidByteColorValue(cb) AndAlso
           (cr > 1.0R OrElse cg > 1.0R OrElse cb > 1.0R) Then
            r = Clamp01(cr / 255.0R)
            g = Clamp01(cg / 255.0R)
            b = Clamp01(cb / 255.0R)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Prefers the triple at indices 0 to 2 and falls back to indices 3 to 5 when the first triple
    ''' is rejected.
    ''' </summary>
    Private Function TryExtractNormalizedRgbFromMaterialProperties(ByVal props() As Double, ByRef r As Double, ByRef g As Double, ByRef b As Double) As Boolean
        If TryExtractNormalizedColorTriplet(props, 0, r, g, b) Then Return True
        Return TryExtractNormalizedColorTriplet(props, 3, r, g, b)
    End Function

    ''' <summary>
    ''' Index 7 holds a transparency amount, so alpha is its complement: 0.25 gives alpha 0.75.
    ''' alpha stays 1.0 when the array is too short or the value is rejected.
    ''' </summary>
    Private Function TryExtractAlphaFromMaterialProperties(ByVal props() As Double, ByRef alpha As Double) As Boolean
        alpha = 1.0R
        If props Is Nothing OrElse props.Length <= 7 Then Return False

        Dim propAlpha As Double = props(7)
        If Not IsValidColorValue(propAlpha) Then Return False

        alpha = Clamp01(1.0R - propAlpha)
        Return True
    End Function

    ''' <summary>
    ''' Transparency wins over translucency, and each counts only above 0.0001, so near-zero values
    ''' do not make the part see-through. For example transparency 0 with translucency 0.3 gives
    ''' alpha 0.7. When neither applies, the function returns False and alpha is left at 1.0.
    ''' </summary>
    Private Function TryExtractAlphaFromAppearance(ByVal swAppearance As RenderMaterial, ByRef alpha As Double) As Boolean
        alpha = 1.0R
        If swAppearance Is Nothing Then Return False

        Dim appearanceTransparency As Double = 0.0R
        Dim hasTransparency As Boolean = False
        Try
            appearanceTransparency = Clamp01(swAppearance.Transparency)
            hasTransparency = True
        Catch
        End Try

        If hasTransparency AndAlso appearanceTransparency > 0.0001R Then
            alpha = Clamp01(1.0R - appearanceTransparency)
            Return True
        End If

        Dim appearanceTranslucency As Double = 0.0R
        Dim hasTranslucency As Boolean = False
        Try
            appearanceTranslucency = Clamp01(swAppearance.Translucency)
            hasTranslucency = True
        Catch
        End Try

        If hasTranslucency AndAlso appearanceTranslucency > 0.0001R Then
            alpha = Clamp01(1.0R - appearanceTranslucency)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Ajusta un componente de color asegurando que quede dentro del espacio 0.0 a 1.0.
    ''' </summary>
    Private Function Clamp01(ByVal value As Double) As Double
        Return Math.Max(0.0R, Math.Min(1.0R, value))
    End Function

    ''' <summary>
    ''' Only clamps the value, so 1.2 becomes 1.0 and -0.1 becomes 0.0.
    ''' </summary>
    Private Function NormalizeBaseColorChannel(ByVal value As Double) As Double
        ' En esta reactivación conservamos el valor tal como viene en el material,
        ' sólo acotándolo al rango válido para no amplificar valores en DCC.
        Return Clamp01(value)
    End Function

    ''' <summary>
    ''' Applies the standard sRGB transfer function after clamping. The linear segment covers dark
    ''' values, so 0.04 becomes about 0.0031, and the power curve covers the rest, so 0.5 becomes
    ''' about 0.214.
    ''' </summary>
    Private Function ConvertSrgbChannelToLinear(ByVal value As Double) As Double
        Dim channel As Double = Clamp01(value)
        If channel <= 0.04045R Then
            Return channel / 12.92R
        End If

        Return Math.Pow((channel + 0.055R) / 1.055R, 2.4R)
    End Function

    ''' <summary>
    ''' Genera un nombre determinista y legible para materiales sin nombre asignado.
    ''' </summary>
    Private Function NormalizeMaterialName(ByVal name As String, ByVal material As MaterialDescriptor) As String
        If Not String.IsNullOrWhiteSpace(name) Then
            Return name.Trim()
        End If

        ' Builds the name from clamped channels rounded to 0 to 255 with three digits each, so R
        ' 1.0, G 0.5, B 0 becomes color_255_128_000. Math.Round rounds 127.5 to even. The color_
        ' prefix is one of the prefixes that IsGeneratedMaterialName treats as generated.
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "color_{0:000}_{1:000}_{2:000}",
                             CInt(Math.Round(Clamp01(material.R) * 255.0R)),
                             CInt(Math.Round(Clamp01(material.G) * 255.0R)),
                             CInt(Math.Round(Clamp01(material.B) * 255.0R)))
    End Function

    ''' <summary>
    ''' Empty or whitespace names count as generated. Prefix matching ignores case and surrounding
    ''' spaces.
    ''' </summary>
    Private Function IsGeneratedMaterialName(ByVal name As String) As Boolean
        If String.IsNullOrWhiteSpace(name) Then Return True

        Dim normalized As String = name.Trim().ToLowerInvariant()
        Return normalized.StartsWith("material_") OrElse normalized.StartsWith("default_") OrElse
               normalized.StartsWith("error_") OrElse normalized.StartsWith("appearance_") OrElse
               normalized.StartsWith("color_")
    End Function

    ''' <summary>
    ''' The comparison is against the identifier after NormalizeMaterialIdentifier, so its rules
    ''' decide which spellings match these three values.
    ''' </summary>
    Private Function IsDefaultPlasticMaterialName(ByVal name As String) As Boolean
        Dim normalizedName As String = NormalizeMaterialIdentifier(name)
        Return normalizedName = "defaultplastic" OrElse
               normalizedName = "plastic" OrElse
               normalizedName = "plastico"
    End Function

    Private Function IsSolidWorksColorMaterialName(ByVal name As String) As Boolean
        Dim normalizedName As String = NormalizeMaterialIdentifier(name)
        ' Accepts any normalized identifier that begins with color, so color itself and names such
        ' as colorred both match.
        Return normalizedName = "color" OrElse normalizedName.StartsWith("color")
    End Function

    ''' <summary>
    ''' Each channel must lie within 0.03 of its reference value. All three must match, so a color
    ''' that matches in only two channels is not treated as default plastic.
    ''' </summary>
    Private Function LooksLikeSolidWorksDefaultPlasticColor(ByVal r As Double, ByVal g As Double, ByVal b As Double) As Boolean
        Return Math.Abs(r - 0.796078R) <= 0.03R AndAlso
               Math.Abs(g - 0.823529R) <= 0.03R AndAlso
               Math.Abs(b - 0.937254R) <= 0.03R
    End Function

    ''' <summary>
    ''' Ranks a descriptor for choosing between competing sources, and the checks run in this order.
    ''' Default-plastic name plus default-plastic color gives 10, below every other rank. A
    ''' color-style name gives 100. A direct color override that does not look like default plastic
    ''' gives 90. A direct name override gives 60, a custom material gives 50, and anything else
    ''' gives 20. Nothing gives 0.
    ''' </summary>
    Private Function GetMaterialAppearancePriority(ByVal material As MaterialDescriptor) As Integer
        If material Is Nothing Then Return 0

        If IsDefaultPlasticMaterialName(material.Name) AndAlso
           LooksLikeSolidWorksDefaultPlasticColor(material.R, material.G, material.B) Then
            Return 10
        End If

        If IsSolidWorksColorMaterialName(material.Name) Then
            Return 100
        End If

        If material.HasDirectColorOverride AndAlso
           Not LooksLikeSolidWorksDefaultPlasticColor(material.R, material.G, material.B) Then
            Return 90
        End If

        If material.HasDirectNameOverride Then Return 60
        If material.HasCustomMaterial Then Return 50

        Return 20
    End Function

    ''' <summary>
    ''' Mirrors GetMaterialAppearancePriority for a render appearance, using the appearance file
    ''' name without its extension as the name and the resolved display color, scaled to 0 to 1, as
    ''' the color. Any non-empty name without a qualifying color ranks 60.
    ''' TryResolveAppearanceDisplayColor runs once per call here.
    ''' </summary>
    Private Function GetRenderAppearancePriority(ByVal swAppearance As RenderMaterial) As Integer
        If swAppearance Is Nothing Then Return 0

        Dim appearanceName As String = ""
        Try
            appearanceName = IO.Path.GetFileNameWithoutExtension(swAppearance.FileName)
        Catch
        End Try

        Dim appearanceColor As Color
        Dim hasAppearanceColor As Boolean = TryResolveAppearanceDisplayColor(swAppearance, appearanceColor)

        If IsDefaultPlasticMaterialName(appearanceName) AndAlso hasAppearanceColor AndAlso
           LooksLikeSolidWorksDefaultPlasticColor(appearanceColor.R / 255.0R, appearanceColor.G / 255.0R, appearanceColor.B / 255.0R) Then
            Return 10
        End If

        If IsSolidWorksColorMaterialName(appearanceName) Then
            Return 100
        End If

        If hasAppearanceColor AndAlso
           Not LooksLikeSolidWorksDefaultPlasticColor(appearanceColor.R / 255.0R, appearanceColor.G / 255.0R, appearanceColor.B / 255.0R) Then
            Return 90
        End If

        If Not String.IsNullOrWhiteSpace(appearanceName) Then Return 60

        Return 20
    End Function

    ''' <summary>
    ''' Tries the sources in a fixed order: the properties MaterialUserName and MaterialIdName, then
    ''' the getter methods, then GetMaterialPropertyName. The first candidate that is non-empty
    ''' after trimming and is not default or (none), compared without regard to case, wins. Each
    ''' read is wrapped separately so one failing member does not stop the others.
    ''' </summary>
    Private Function TryResolveEntityMaterialName(ByVal entity As Object) As String
        If entity Is Nothing Then Return ""

        Dim candidates As New List(Of String)()

        Try
            candidates.Add(CStr(TryGetMemberValue(entity, "MaterialUserName")))
        Catch
        End Try

        Try
            candidates.Add(CStr(TryGetMemberValue(entity, "MaterialIdName")))
        Catch
        End Try

        Try
            candidates.Add(CStr(TryInvokeMember(entity, "GetMaterialUserName")))
        Catch
        End Try

        Try
            candidates.Add(CStr(TryInvokeMember(entity, "GetMaterialUserName2")))
        Catch
        End Try

        Try
            candidates.Add(CStr(TryInvokeMember(entity, "GetMaterialIdName")))
        Catch
        End Try

        Try
            candidates.Add(CStr(TryInvokeMember(entity, "GetMaterialIdName2")))
        Catch
        End Try

        Try
            Dim scratchConfig As String = ""
            ' Passes an empty configuration name plus a second argument, so only overloads with
            ' exactly two parameters are considered by TryInvokeMember.
            Dim resolvedName As Object = TryInvokeMember(entity, "GetMaterialPropertyName", "", scratchConfig)
            If resolvedName IsNot Nothing Then
                candidates.Add(CStr(resolvedName))
            End If
        Catch
        End Try

        For Each candidate In candidates
            ' Null candidates from failed or absent members are treated as empty and skipped.
            Dim normalizedCandidate As String = If(candidate, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(normalizedCandidate) Then Continue For
            If String.Equals(normalizedCandidate, "default", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalizedCandidate, "(none)", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            Return normalizedCandidate
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Merge rules in order. A missing side yields a clone of the other. An override with a direct
    ''' color replaces the base entirely. A custom override replaces a base that is not custom.
    ''' Otherwise the base is kept and only its name may change: a direct name override wins when
    ''' the base name is generated or not itself a direct override, and a non-generated override
    ''' name replaces a generated base name. Every returned value comes from CloneMaterial rather
    ''' than from either argument.
    ''' </summary>
    Private Function ChooseMoreSpecificMaterial(ByVal baseMaterial As MaterialDescriptor, ByVal overrideMaterial As MaterialDescriptor) As MaterialDescriptor
        If baseMaterial Is Nothing Then Return CloneMaterial(overrideMaterial)
        If overrideMaterial Is Nothing Then Return CloneMaterial(baseMaterial)

        Dim result As MaterialDescriptor = CloneMaterial(baseMaterial)

        If overrideMaterial.HasDirectColorOverride Then
            result = CloneMaterial(overrideMaterial)
            Return result
        End If

        ' El color explícito a nivel de componente/cuerpo tiene prioridad
        ' sobre los datos heredados del material aplicado al componente.
        If Not result.HasCustomMaterial AndAlso overrideMaterial.HasCustomMaterial Then
            result = CloneMaterial(overrideMaterial)
            Return result
        End If

        If overrideMaterial.HasDirectNameOverride AndAlso
           (IsGeneratedMaterialName(result.Name) OrElse Not result.HasDirectNameOverride) Then
            result.Name = overrideMaterial.Name
            result.HasDirectNameOverride = True
        ElseIf IsGeneratedMaterialName(result.Name) AndAlso
               Not IsGeneratedMaterialName(overrideMaterial.Name) Then
            result.Name = overrideMaterial.Name
        End If

        Return result
    End Function

    Private Function BuildMaterialKey(ByVal material As MaterialDescriptor) As String
        ' Numbers are clamped and formatted with the invariant culture and fixed decimals, so
        ' channel differences below 0.000001 and PBR factor differences below 0.0001 produce the
        ' same key. Texture paths are compared case-insensitively as full paths. Texture scales
        ' are floored at 0.000001, so zero or negative scales share one key.
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture,
                             "{0}|{1:F6}|{2:F6}|{3:F6}|{4:F4}|{5:F4}|{6:F4}|{7}|{8}|{9}|{10:F6}|{11:F6}|{12}",
                             NormalizeMaterialName(material.Name, material),
                             Clamp01(material.R),
                             Clamp01(material.G),
                             Clamp01(material.B),
                             Clamp01(material.Alpha),
                             Clamp01(material.Metallic),
                             Clamp01(material.Roughness),
                             NormalizeTexturePathForKey(material.BaseColorTexturePath),
                             NormalizeTexturePathForKey(material.NormalTexturePath),
                             NormalizeTexturePathForKey(material.MetallicRoughnessTexturePath),
                             Math.Max(0.000001R, material.TextureScaleU),
                             Math.Max(0.000001R, material.TextureScaleV),
                             material.DoubleSided)
    End Function

    ''' <summary>
    ''' Returns the lowercased full path. If expansion throws, it returns the trimmed lowercased
    ''' text instead, and it returns an empty string when there is no path.
    ''' </summary>
    Private Function NormalizeTexturePathForKey(ByVal texturePath As String) As String
        If String.IsNullOrWhiteSpace(texturePath) Then Return ""

        Try
            Return System.IO.Path.GetFullPath(texturePath).ToLowerInvariant()
        Catch
            Return texturePath.Trim().ToLowerInvariant()
        End Try
    End Function

    ''' <summary>
    ''' Matches public methods by name and argument count only, not by argument types, and returns
    ''' the result of the first matching overload whose invocation does not throw. Nothing is
    ''' returned both when no overload succeeds and when the method itself returns Nothing, so
    ''' callers cannot tell these cases apart.
    ''' </summary>
    Private Function TryInvokeMember(ByVal target As Object, ByVal methodName As String, ByVal ParamArray args() As Object) As Object
        If target Is Nothing Then Return Nothing

        Try
            Dim targetType = target.GetType()
            Dim methods As System.Reflection.MethodInfo() = targetType.GetMethods().Where(Function(candidateMethod) candidateMethod.Name = methodName).ToArray()

            For Each method As System.Reflection.MethodInfo In methods
                Dim parameters As System.Reflection.ParameterInfo() = method.GetParameters()
                If parameters.Length <> args.Length Then Continue For

                Try
                    Return method.Invoke(target, args)
                Catch
                End Try
            Next
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Tries a public property found by reflection first. If there is none or reading it throws, it
    ''' falls back to CallByName, which goes through late binding and can reach members that the
    ''' runtime type does not expose by reflection.
    ''' </summary>
    Private Function TryGetMemberValue(ByVal target As Object, ByVal propertyName As String) As Object
        If target Is Nothing Then Return Nothing

        Try
            Dim targetType = target.GetType()
            Dim propertyInfo = targetType.GetProperty(propertyName)
            If propertyInfo IsNot Nothing Then
                Return propertyInfo.GetValue(target, Nothing)
            End If
        Catch
        End Try

        Try
            Return CallByName(target, propertyName, CallType.Get)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an existing Double array as the same instance. Other arrays are converted element by
    ''' element with the invariant culture, and a single element that cannot be converted makes the
    ''' whole result Nothing. An empty array yields an empty array.
    ''' </summary>
    Private Function TryConvertToDoubleArray(ByVal value As Object) As Double()
        If value Is Nothing Then Return Nothing

        Dim doubleArray = TryCast(value, Double())
        If doubleArray IsNot Nothing Then Return doubleArray

        Dim genericArray = TryCast(value, Array)
        If genericArray Is Nothing Then Return Nothing

        Dim values As New List(Of Double)()
        For Each item In genericArray
            Try
                values.Add(Convert.ToDouble(item, System.Globalization.CultureInfo.InvariantCulture))
            Catch
                Return Nothing
            End Try
        Next

        Return values.ToArray()
    End Function

    ''' <summary>
    ''' Same rules as TryConvertToDoubleArray, with one extra case: a Double array is narrowed to
    ''' Single with CSng, which can lose precision.
    ''' </summary>
    Private Function TryConvertToSingleArray(ByVal value As Object) As Single()
        If value Is Nothing Then Return Nothing

        Dim singleArray = TryCast(value, Single())
        If singleArray IsNot Nothing Then Return singleArray

        Dim doubleArray = TryCast(value, Double())
        If doubleArray IsNot Nothing Then
            Return doubleArray.Select(Function(item) CSng(item)).ToArray()
        End If

        Dim genericArray = TryCast(value, Array)
        If genericArray Is Nothing Then Return Nothing

        Dim values As New List(Of Single)()
        For Each item In genericArray
            Try
                values.Add(Convert.ToSingle(item, System.Globalization.CultureInfo.InvariantCulture))
            Catch
                Return Nothing
            End Try
        Next

        Return values.ToArray()
    End Function

#End Region

End Class
