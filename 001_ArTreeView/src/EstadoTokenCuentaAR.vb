''' <summary>
''' Five account-token states, valued implicitly from zero: Ausente through ErrorLectura.
''' </summary>
Friend Enum EstadoTokenCuentaAR
    Ausente
    Valido
    Caducado
    Invalido
    ErrorLectura
End Enum
