''' <summary>
''' Representa los diferentes modos de orientación que puede adoptar la exportación
''' en AR. Esta enumeración determina la relación espacial entre el modelo 3D y el
''' marcador de anclaje, por ejemplo si el objeto se situará apoyado sobre el suelo o
''' adherido a una superficie vertical (pared).
''' </summary>
Public Enum OrientacionExportAR
    ''' <summary>
    ''' Suelo is 0, so an unset orientation means resting on the floor.
    ''' </summary>
    Suelo = 0
    Pared = 1
End Enum
