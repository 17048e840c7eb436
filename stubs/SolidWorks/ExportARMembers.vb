' Stand-in for the CAD host (SolidWorks): what a drawing's PDF shows inside each view frame for the
' AR export (001_ArTreeView ExportadorAR): the triangle edges of the view's model, seen from the
' front (x right, y up) and fitted into the frame. Used by DrawingPdf in ArTreeViewMembers.vb.
Imports System.IO
Imports System.Text
Imports SolidWorks.StandIn

Namespace SolidWorks.Interop.sldworks

    Partial Public Class ModelDocument

        ''' <summary>PDF path operators for view's model inside the square frame of side size centred
        ''' at (x, y) points; "" when the model file cannot be found.</summary>
        Private Function ViewGeometry(view As ViewData, x As Double, y As Double, size As Double) As String
            If String.IsNullOrWhiteSpace(view.Model) Then Return ""
            Dim target = view.Model
            If Not Path.IsPathRooted(target) Then target = Path.Combine(Path.GetDirectoryName(PathName), target)
            Dim model = ComponentModel(Path.GetFullPath(target))
            If model Is Nothing Then Return ""
            Dim triangles As New List(Of Double())
            CollectTriangles(model, New List(Of List(Of Double)), triangles, 0)
            If triangles.Count = 0 Then Return ""
            Dim xs = triangles.SelectMany(Function(t) {t(0), t(3), t(6)}).ToList()
            Dim ys = triangles.SelectMany(Function(t) {t(1), t(4), t(7)}).ToList()
            Dim scale = 0.9 * size / Math.Max(Math.Max(xs.Max() - xs.Min(), ys.Max() - ys.Min()), 0.000001)
            Dim centreX = (xs.Max() + xs.Min()) / 2, centreY = (ys.Max() + ys.Min()) / 2
            Dim number = Function(v As Double) v.ToString("0.##", Globalization.CultureInfo.InvariantCulture)
            Dim point = Function(t As Double(), i As Integer) number(x + (t(i) - centreX) * scale) & " " & number(y + (t(i + 1) - centreY) * scale)
            Dim content As New StringBuilder("0.3 w" & vbLf)
            For Each t In triangles
                content.Append(point(t, 0)).Append(" m ").Append(point(t, 3)).Append(" l ").Append(point(t, 6)).Append(" l h").Append(vbLf)
            Next
            Return content.Append("S").Append(vbLf).ToString()
        End Function

    End Class

End Namespace
