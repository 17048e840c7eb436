' Stand-in for the CAD host (SolidWorks): how a component inside a subassembly is placed in the top
' assembly's space, for ModelComponent (PrivorixMembers.vb) and so for the AR export (001_ArTreeView
' ExportadorAR) and the GLB exporter.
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
