' Example for SwFunctions: starts the CAD host (the stand-in in stubs/SolidWorks), opens the
' model file given on the command line and prints its type, configurations and properties.
Imports SolidWorks.Interop.sldworks
Imports SwFunctions

''' <summary>
''' Calls the SwFunctions helpers on one model. The module's swApp is set first because both openers
''' are given it: OpenSolidWorksFile opens the file, and abrir_archivo reopens it with True as its
''' last argument. Type checks, configurations, the active configuration's material and the file and
''' configuration properties are printed next. Each configuration property appears beside the value
''' LeerPropiedadConfiguracion reads for the same name, so the two readings can be compared. Exit
''' code 1 means no file argument; 2 means the file did not open.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("Uso: SwFunctionsExample.exe <archivo .sldprt/.sldasm/.slddrw>")
            Return 1
        End If
        swApp = StartSolidWorks()
        Dim swFile = OpenSolidWorksFile(swApp, args(0))
        If swFile Is Nothing Then Return 2
        Dim model As ModelDoc2 = swFile.Model
        Console.WriteLine($"Archivo: {swFile.FullName} ({swFile.DocumentType}, título {swFile.DocumentTitle})")
        Console.WriteLine($"Documento abierto: {Comprobar_doc_abierto(model)}, pieza: {es_pieza(model)}, plano: {es_plano(model)}")
        Dim releido As ModelDoc2 = abrir_archivo(swApp, args(0), True)
        Console.WriteLine($"abrir_archivo (solo lectura): tipo {releido?.GetType()}, configuraciones {String.Join(", ", CType(obtener_nombres_configuraciones_modelo(model), String()))}")
        Dim activa As String = nombre_conf_activa(model)
        Console.WriteLine($"Configuración activa: {activa}")
        ' Each entry's Value is a pair: Item1 goes to OBTENER_DRAWING_NAME, and Item2 is printed
        ' as is.
        For Each conf In GetConfigurations(model)
            Console.WriteLine($"  {conf.Key}: derivada {conf.Value.Item2}, plano {OBTENER_DRAWING_NAME(model, conf.Value.Item1)}")
        Next
        Console.WriteLine($"Material: {obtener_material(model, activa)}")
        Dim props = New SolidWorksModelManager().GetModelProperties(model)
        For Each p In props.GeneralProperties
            Console.WriteLine($"  Archivo {p.Key} = {p.Value}")
        Next
        For Each c In props.Configurations.Values
            For Each p In c.Properties
                Console.WriteLine($"  {c.Name} {p.Key} = {p.Value} (leída: {LeerPropiedadConfiguracion(model, c.Name, p.Key)})")
            Next
        Next
        ' SQL look-ups (stubs/SqlServer): connection string, query, field, then table, column to search and value.
        If args.Length > 6 Then Console.WriteLine($"SQL {args(3)}: {String.Join(", ", GetFieldValuesFromQuery(args(1), args(2), args(3)))}; {args(3)} donde {args(5)} = {args(6)}: {Buscar_unico_valor_sql(args(1), args(4), args(3), args(5), args(6))}")
        Return 0
    End Function
End Module
