''' <summary>
''' Representa los diferentes modos en los que se puede exportar un modelo 3D al formato GLB
''' desde AR. Esta enumeración permite seleccionar el estado del modelo ensamblado que se desea
''' exportar: como ensamblaje completo, con piezas explosionadas o como secuencia animada de
''' explosiones.
''' </summary>
''' <remarks>
''' Cuando el método de exportación o la configuración del sistema solicitan uno de estos modos,
''' se interpreta el valor como un identificador explícito del tipo de exportación que debe
''' realizarse sobre el ensamblaje activo, no como una simple configuración estética o
''' visual.
''' </remarks>
Public Enum ModoGlbExportAR
    ''' <summary>
    ''' Values are explicit, so each number stays fixed if members are reordered. Montado, being 0,
    ''' is what an unset value of this type holds.
    ''' </summary>
    Montado = 0
    Explosionado = 1
    AnimacionExplosionada = 2
End Enum
