''' <summary>
''' Immutable result of an account-token check, with its state, client id and optional UTC expiry
''' all set once by the constructor.
''' </summary>
Friend NotInheritable Class ResultadoTokenCuentaAR

    Public ReadOnly Property Estado As EstadoTokenCuentaAR
    Public ReadOnly Property IdCliente As String
    Public ReadOnly Property CaducaUtc As Date?

    Public Sub New(estado As EstadoTokenCuentaAR,
                   Optional idCliente As String = "",
                   Optional caducaUtc As Date? = Nothing)
        Me.Estado = estado
        ' A Nothing id is stored as an empty string, so IdCliente is never Nothing.
        Me.IdCliente = If(idCliente, String.Empty)
        Me.CaducaUtc = caducaUtc
    End Sub

End Class
