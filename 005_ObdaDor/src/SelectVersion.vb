''' <summary>
''' Empty Load handler; MostrarSeleccionDeVersion builds its own plain Form instead.
''' </summary>
Public Class SelectVersion

    Private Sub SelectVersion_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
