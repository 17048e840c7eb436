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

Namespace SolidWorks.StandIn

    ''' <summary>The host gives a component's transform in the top assembly's space, also for a
    ''' component inside a subassembly (and an exploded subassembly carries its components along):
    ''' ModelComponent composes each occurrence's own transform with its parent's.</summary>
    Public Module ComponentTransforms

        ''' <summary>child (relative to its parent) followed by parent, both as the 13 numbers of
        ''' the format (rows of the rotation, translation, scale): rotation Rc·Rp, translation
        ''' tc·Rp·sp + tp, scale sc·sp.</summary>
        Public Function InParent(child As SolidWorks.Interop.sldworks.TransformObject, parent As SolidWorks.Interop.sldworks.TransformObject) As SolidWorks.Interop.sldworks.TransformObject
            Dim c = child.Values, p = parent.Values
            Dim result(Math.Max(c.Length, 13) - 1) As Double
            For i = 0 To 2
                For j = 0 To 2
                    result(i * 3 + j) = c(i * 3) * p(j) + c(i * 3 + 1) * p(3 + j) + c(i * 3 + 2) * p(6 + j)
                Next
            Next
            For j = 0 To 2
                result(9 + j) = (c(9) * p(j) + c(10) * p(3 + j) + c(11) * p(6 + j)) * p(12) + p(9 + j)
            Next
            result(12) = c(12) * p(12)
            Return New SolidWorks.Interop.sldworks.TransformObject(result)
        End Function

    End Module

End Namespace
