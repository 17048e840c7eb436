''' <summary>
''' Carries a model's path pieces, its general string properties, and its configurations keyed by
''' string to ConfigurationProperties.
''' </summary>
Public Class ModelProperties
    Public Property FullName As String
    Public Property FileLocation As String
    Public Property FileNameWithExtension As String
    Public Property FileName As String
    Public Property Extension As String
    Public Property GeneralProperties As Dictionary(Of String, String)
    Public Property Configurations As Dictionary(Of String, ConfigurationProperties)
End Class
