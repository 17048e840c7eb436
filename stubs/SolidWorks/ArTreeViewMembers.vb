' Stand-in for the CAD host (SolidWorks): the members 001_ArTreeView calls (F_ExportAR and its
' export engine) that PrivorixMembers.vb does not hold, over the JSON model of ModelFile.vb
' (format at the top of SldWorks.vb): the host version, preferences, document visibility, the
' active view's position, property names, and SaveAs, which writes a real file of the asked kind: a
' PNG preview of the model's triangles or a PDF of a drawing's sheets and views.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports SolidWorks.Interop.swconst
Imports SolidWorks.StandIn

Namespace SolidWorks.Interop.sldworks

    Partial Public Interface SldWorks
        Function RevisionNumber() As String
        Function GetUserPreferenceIntegerValue(UserPreferenceValue As Integer) As Integer
        Function GetExportFileData(FileType As Integer) As Object
    End Interface

    Partial Public Interface ModelDoc2
        Property Visible As Boolean
        Function ShowConfiguration2(Name As String) As Boolean
    End Interface

    Partial Public Interface AssemblyDoc
        Function ResolveAllLightWeightComponents(WarnUser As Boolean) As Integer
    End Interface

    Partial Public Interface ModelDocExtension
        Function SaveAs(Name As String, Version As Integer, Options As Integer, ExportData As Object, ByRef Errors As Integer, ByRef Warnings As Integer) As Boolean
    End Interface

    Partial Public Interface CustomPropertyManager
        Function GetNames() As Object
        Function Get4(FieldName As String, UseCached As Boolean, ByRef ValOut As String, ByRef ResolvedValOut As String) As Boolean
    End Interface

    Partial Public Interface ModelView
        Property Orientation3 As MathTransform
        Property Translation3 As MathVector
        Property Scale2 As Double
    End Interface

    Partial Public Interface MathVector
        ReadOnly Property ArrayData As Object
    End Interface

    Partial Public Interface ExportPdfData
        Property ExportAs3D As Boolean
    End Interface

    Partial Public Class SldWorksClass
        ''' <summary>The host version the stand-in plays: 31 (2023).</summary>
        Public Function RevisionNumber() As String Implements SldWorks.RevisionNumber
            Return "31.0.0"
        End Function

        Public Function GetUserPreferenceIntegerValue(UserPreferenceValue As Integer) As Integer Implements SldWorks.GetUserPreferenceIntegerValue
            Dim value As Integer
            integerPreferences.TryGetValue(UserPreferenceValue, value)
            Return value
        End Function

        ''' <summary>PDF export settings for swExportPdfData; Nothing for any other kind.</summary>
        Public Function GetExportFileData(FileType As Integer) As Object Implements SldWorks.GetExportFileData
            Return If(FileType = swExportDataFileType_e.swExportPdfData, New PdfExportData(), Nothing)
        End Function
    End Class

    Partial Public Class ModelDocument
        Public Property Visible As Boolean = True Implements ModelDoc2.Visible

        Private Function ShowConfigurationByName(Name As String) As Boolean Implements ModelDoc2.ShowConfiguration2
            Return ShowConfiguration2(Name)
        End Function

        ''' <summary>The stand-in loads every component in full: nothing is lightweight.</summary>
        Public Function ResolveAllLightWeightComponents(WarnUser As Boolean) As Integer Implements AssemblyDoc.ResolveAllLightWeightComponents
            Return 0
        End Function

        ''' <summary>Writes the document as the extension asks: .png/.jpg/.bmp a preview of the
        ''' model, .pdf a drawing's sheets; False for any other kind.</summary>
        Public Function WriteAs(name As String, options As Integer) As Boolean
            Try
                Select Case Path.GetExtension(name).ToLowerInvariant()
                    Case ".png", ".jpg", ".bmp"
                        Using image = RenderPreview(480, 360)
                            image.Save(name, If(name.ToLowerInvariant().EndsWith(".png"), Imaging.ImageFormat.Png,
                                               If(name.ToLowerInvariant().EndsWith(".bmp"), Imaging.ImageFormat.Bmp, Imaging.ImageFormat.Jpeg)))
                        End Using
                    Case ".pdf"
                        If DocumentType <> swDocumentTypes_e.swDocDRAWING Then Return False
                        File.WriteAllBytes(name, DrawingPdf())
                    Case Else
                        Return False
                End Select
                Return File.Exists(name)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Isometric view of every triangle of the part, or of the assembly's unsuppressed
        ''' components placed by their transforms, filled in one colour.</summary>
        Public Function RenderPreview(width As Integer, height As Integer) As Bitmap
            Dim triangles As New List(Of Double())
            CollectTriangles(Me, New List(Of List(Of Double)), triangles, 0)
            Dim image As New Bitmap(width, height)
            Using g = Graphics.FromImage(image)
                g.Clear(Color.White)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                If triangles.Count = 0 Then
                    g.DrawString(Title, SystemFonts.DefaultFont, Brushes.Gray, 10, 10)
                    Return image
                End If
                Dim project = Function(t As Double(), i As Integer) New PointF(CSng((t(i) - t(i + 2)) * 0.866), CSng(-(t(i + 1) - (t(i) + t(i + 2)) * 0.5)))
                Dim points = triangles.SelectMany(Function(t) {project(t, 0), project(t, 3), project(t, 6)}).ToList()
                Dim minX = points.Min(Function(p) p.X), maxX = points.Max(Function(p) p.X)
                Dim minY = points.Min(Function(p) p.Y), maxY = points.Max(Function(p) p.Y)
                Dim scale = 0.9F * Math.Min(width / Math.Max(maxX - minX, 0.000001F), height / Math.Max(maxY - minY, 0.000001F))
                Dim offsetX = (width - (maxX - minX) * scale) / 2, offsetY = (height - (maxY - minY) * scale) / 2
                For Each t In triangles
                    Dim corners = {project(t, 0), project(t, 3), project(t, 6)}.
                        Select(Function(p) New PointF(offsetX + (p.X - minX) * scale, offsetY + (p.Y - minY) * scale)).ToArray()
                    g.FillPolygon(Brushes.SteelBlue, corners)
                Next
            End Using
            Return image
        End Function

        ''' <summary>Adds doc's triangles, each moved by transforms (innermost first).</summary>
        Private Shared Sub CollectTriangles(doc As ModelDocument, transforms As List(Of List(Of Double)), triangles As List(Of Double()), depth As Integer)
            If depth > 30 Then Return
            For Each face In doc.Data.Bodies.SelectMany(Function(b) b.Faces)
                For i = 0 To face.Triangles.Count - 9 Step 9
                    Dim t = face.Triangles.Skip(i).Take(9).ToArray()
                    For Each m In transforms
                        For c = 0 To 6 Step 3
                            Dim x = t(c), y = t(c + 1), z = t(c + 2)
                            Dim s = If(m.Count >= 13 AndAlso m(12) <> 0, m(12), 1.0)
                            If m.Count >= 12 Then
                                t(c) = (x * m(0) + y * m(3) + z * m(6)) * s + m(9)
                                t(c + 1) = (x * m(1) + y * m(4) + z * m(7)) * s + m(10)
                                t(c + 2) = (x * m(2) + y * m(5) + z * m(8)) * s + m(11)
                            End If
                        Next
                    Next
                    triangles.Add(t)
                Next
            Next
            If doc.DocumentType <> swDocumentTypes_e.swDocASSEMBLY Then Return
            For Each child In doc.Components()
                CollectComponent(child, transforms, triangles, depth + 1)
            Next
        End Sub

        Private Shared Sub CollectComponent(component As ModelComponent, transforms As List(Of List(Of Double)), triangles As List(Of Double()), depth As Integer)
            If component.IsSuppressed() OrElse depth > 30 Then Return
            Dim inner = New List(Of List(Of Double)) From {component.Data.Transform}
            inner.AddRange(transforms)
            Dim doc = component.Model
            If doc Is Nothing OrElse doc.DocumentType = swDocumentTypes_e.swDocASSEMBLY OrElse component.Data.Children.Count > 0 Then
                For Each child In component.Children()
                    CollectComponent(child, inner, triangles, depth + 1)
                Next
            Else
                CollectTriangles(doc, inner, triangles, depth + 1)
            End If
        End Sub

        ''' <summary>A PDF with one page per sheet (A3 landscape when the drawing has none): the
        ''' sheet's frame, each view as a frame at its position with its name and model, and the
        ''' title block; the document info carries the title.</summary>
        Public Function DrawingPdf() As Byte()
            Const PointsPerMetre As Double = 72 / 0.0254
            Dim sheets = If(Data.Sheets.Count > 0, Data.Sheets, New List(Of SheetData) From {New SheetData With {.Name = "Hoja1", .Width = 0.42, .Height = 0.297}})
            Dim objects As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", "", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
            Dim kids As New List(Of String)
            Dim number = Function(v As Double) v.ToString("0.##", Globalization.CultureInfo.InvariantCulture)
            Dim text = Function(s As String) "(" & If(s, "").Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ")"
            For Each sheet In sheets
                Dim w = If(sheet.Width > 0, sheet.Width, 0.42) * PointsPerMetre, h = If(sheet.Height > 0, sheet.Height, 0.297) * PointsPerMetre
                Dim content As New StringBuilder()
                content.AppendLine($"1 w 10 10 {number(w - 20)} {number(h - 20)} re S")
                ' The sheet format's title block at the bottom right: a row each for the title, the
                ' sheet, the paper size and the date.
                Dim rows = {("TITULO", Title), ("HOJA", $"{sheet.Name}  {sheets.IndexOf(sheet) + 1} / {sheets.Count}"),
                            ("FORMATO", $"{number(w / PointsPerMetre * 1000)} x {number(h / PointsPerMetre * 1000)} mm"), ("FECHA", $"{DateTime.Now:yyyy-MM-dd}")}
                For r = 0 To rows.Length - 1
                    Dim top = 10 + 20 * (rows.Length - r)
                    content.AppendLine($"0.5 w {number(w - 270)} {top - 20} 260 20 re S BT /F1 6 Tf {number(w - 266)} {top - 7} Td {text(rows(r).Item1)} Tj /F1 10 Tf 60 -9 Td {text(rows(r).Item2)} Tj ET")
                Next
                For Each v In sheet.Views
                    Dim x = If(v.Position.Count > 0, v.Position(0), 0.1) * PointsPerMetre, y = If(v.Position.Count > 1, v.Position(1), 0.1) * PointsPerMetre
                    Dim size = 0.05 * PointsPerMetre * If(v.Scale > 0, v.Scale, 1)
                    content.AppendLine($"0.5 w {number(x - size / 2)} {number(y - size / 2)} {number(size)} {number(size)} re S")
                    content.AppendLine($"BT /F1 9 Tf {number(x - size / 2)} {number(y - size / 2 - 12)} Td {text(v.Name & "  " & Path.GetFileName(v.Model))} Tj ET")
                Next
                objects.Add($"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {number(w)} {number(h)}] /Resources << /Font << /F1 3 0 R >> >> /Contents {objects.Count + 2} 0 R >>")
                kids.Add($"{objects.Count} 0 R")
                objects.Add($"<< /Length {Encoding.GetEncoding(28591).GetByteCount(content.ToString())} >>" & vbLf & "stream" & vbLf & content.ToString() & "endstream")
            Next
            objects(1) = $"<< /Type /Pages /Kids [{String.Join(" ", kids)}] /Count {kids.Count} >>"
            objects.Add($"<< /Title {text(Title)} /Producer (SolidWorks stand-in) /CreationDate (D:{DateTime.UtcNow:yyyyMMddHHmmss}Z) >>")

            Dim latin1 = Encoding.GetEncoding(28591)
            Using output As New MemoryStream()
                Dim write = Sub(s As String)
                                Dim bytes = latin1.GetBytes(s)
                                output.Write(bytes, 0, bytes.Length)
                            End Sub
                write("%PDF-1.4" & vbLf)
                Dim offsets As New List(Of Long)
                For i = 0 To objects.Count - 1
                    offsets.Add(output.Position)
                    write($"{i + 1} 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
                Next
                Dim xref = output.Position
                write($"xref" & vbLf & $"0 {objects.Count + 1}" & vbLf & "0000000000 65535 f " & vbLf)
                For Each o In offsets
                    write(o.ToString("0000000000") & " 00000 n " & vbLf)
                Next
                write($"trailer" & vbLf & $"<< /Size {objects.Count + 1} /Root 1 0 R /Info {objects.Count} 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
                Return output.ToArray()
            End Using
        End Function
    End Class

    Partial Public Class ModelDocumentExtension
        ''' <summary>
        ''' Version and ExportData are ignored, and WriteAs ignores Options as well. Only image
        ''' files and a drawing's PDF are written, so saving to the host's own document formats
        ''' returns False here, unlike the host. Any failure sets Errors to 1, and Warnings is
        ''' always 0.
        ''' </summary>
        Public Function SaveAs(Name As String, Version As Integer, Options As Integer, ExportData As Object, ByRef Errors As Integer, ByRef Warnings As Integer) As Boolean Implements ModelDocExtension.SaveAs
            Warnings = 0
            Dim written = Document.WriteAs(Name, Options)
            Errors = If(written, 0, 1)
            Return written
        End Function
    End Class

    Partial Public Class ModelPropertyManager
        Public Function GetNames() As Object Implements CustomPropertyManager.GetNames
            Return Items.Select(Function(p) p.Name).ToArray()
        End Function

        ''' <summary>
        ''' UseCached is ignored here, so the value is always read from the stored list, exactly as
        ''' Get2 does.
        ''' </summary>
        Public Function Get4(FieldName As String, UseCached As Boolean, ByRef ValOut As String, ByRef ResolvedValOut As String) As Boolean Implements CustomPropertyManager.Get4
            Return Get2(FieldName, ValOut, ResolvedValOut)
        End Function
    End Class

    ''' <summary>The view's orientation, translation and scale as the exporter sets them back.</summary>
    Partial Public Class ModelViewObject
        Public Property Orientation3 As MathTransform = TransformObject.FromComponent(Nothing) Implements ModelView.Orientation3
        Public Property Translation3 As MathVector = New VectorValues() Implements ModelView.Translation3
        Public Property Scale2 As Double = 1 Implements ModelView.Scale2
    End Class

    Partial Public Class VectorValues
        Implements MathVector
        Public Property Values As Double() = {0, 0, 0}
        Public ReadOnly Property ArrayData As Object Implements MathVector.ArrayData
            Get
                Return Values
            End Get
        End Property
    End Class

    Partial Public Class PdfExportData
        Implements ExportPdfData
        Public Property ExportAs3D As Boolean Implements ExportPdfData.ExportAs3D
    End Class

End Namespace

Namespace SolidWorks.Interop.swconst

    Public Enum swExportDataFileType_e
        swExportPdfData = 1
    End Enum

End Namespace
