''' <summary>
''' Result of LicenseApiClient.ValidateLicenseAsync: whether the licence passed, the licence the
''' checks ran on (Nothing when none was loaded) and the reason.
''' </summary>
Public Class LicenseValidationResult
    Public Property IsValid As Boolean
    Public Property License As License
    Public Property Message As String
End Class
