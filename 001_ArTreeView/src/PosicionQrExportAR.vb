''' <summary>
''' Five QR placement choices numbered from 1, so zero matches no member.
''' </summary>
Public Enum PosicionQrExportAR
    SuperiorIzquierda = 1
    SuperiorDerecha = 2
    InferiorIzquierda = 3
    InferiorDerecha = 4
    Personalizada = 5
End Enum
