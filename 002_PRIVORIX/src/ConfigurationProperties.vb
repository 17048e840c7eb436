''' <summary>
''' Groups a configuration's name, a derived flag and a map of string property names to string
''' values.
''' </summary>
Public Class ConfigurationProperties
    Public Property Name As String
    Public Property IsDerived As Boolean
    Public Property Properties As Dictionary(Of String, String)
End Class
