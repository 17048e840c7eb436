Imports SldWorks = SolidWorks.Interop.sldworks
Module test

    Public Sub TestGetModelProperties()
        ' Crear una instancia de SolidWorks
        Dim swApp As SldWorks.SldWorks = CreateObject("SldWorks.Application")
        ' ActiveDoc is Nothing when no document is open, which the check below reports before
        ' stopping.
        Dim swModel As SldWorks.ModelDoc2 = swApp.ActiveDoc

        ' Validar que haya un documento activo
        If swModel Is Nothing Then
            Console.WriteLine("No hay un documento activo.")
            Return
        End If

        ' Crear una instancia de SolidWorksModelManager y obtener las propiedades
        Dim modelManager As New SolidWorksModelManager()
        ' The null check above keeps this call from throwing ArgumentNullException.
        Dim modelProperties As ModelProperties = modelManager.GetModelProperties(swModel)

        ' Mostrar las propiedades principales
        Console.WriteLine($"FullName: {modelProperties.FullName}")
        ' Path fields print as blank for a model never saved, since they stay Nothing.
        Console.WriteLine($"FileLocation: {modelProperties.FileLocation}")
        Console.WriteLine($"FileNameWithExtension: {modelProperties.FileNameWithExtension}")
        Console.WriteLine($"FileName: {modelProperties.FileName}")
        Console.WriteLine($"Extension: {modelProperties.Extension}")

        ' Mostrar las propiedades generales
        Console.WriteLine("Propiedades Generales:")
        For Each propertyName As String In modelProperties.GeneralProperties.Keys
            Console.WriteLine($"    {propertyName}: {modelProperties.GeneralProperties(propertyName)}")
        Next

        ' Mostrar las propiedades de cada configuración
        Console.WriteLine("Configuraciones:")
        For Each configurationName As String In modelProperties.Configurations.Keys
            Dim configurationProperties As ConfigurationProperties = modelProperties.Configurations(configurationName)
            ' Name always equals the dictionary key it is stored under.
            Console.WriteLine($"    Configuración: {configurationProperties.Name}, IsDerived: {configurationProperties.IsDerived}")

            ' Mostrar las propiedades personalizadas
            For Each propertyName As String In configurationProperties.Properties.Keys
                Console.WriteLine($"        {propertyName}: {configurationProperties.Properties(propertyName)}")
            Next
        Next
    End Sub

    Public Sub TestOpenSolidWorksFile()
        ' Crear o obtener una instancia de SolidWorks
        Dim swApp As SldWorks.SldWorks = CreateObject("SldWorks.Application")

        ' Ruta completa del archivo a abrir
        Dim filePath As String = "C:\Ruta\Del\Archivo3D.sldprt"

        ' Abrir y procesar el archivo usando OpenSolidWorksFile
        Dim swFile As SolidWorksFile = OpenSolidWorksFile(swApp, filePath, True, True)

        ' Verificar si el archivo se abrió correctamente
        If Not swFile Is Nothing Then

            ' Acceder al modelo abierto
            Dim model As SldWorks.ModelDoc2 = swFile.Model

            ' Imprimir información del archivo
            Console.WriteLine("Información del archivo:")
            ' For an unsaved model FullName shows the fixed placeholder text instead of a path.
            Console.WriteLine($"FullName: {swFile.FullName}")
            Console.WriteLine($"FileLocation: {swFile.FileLocation}")
            Console.WriteLine($"FileNameWithExtension: {swFile.FileNameWithExtension}")
            Console.WriteLine($"FileName: {swFile.FileName}")
            Console.WriteLine($"Extension: {swFile.Extension}")
            Console.WriteLine($"DocumentTitle: {swFile.DocumentTitle}")
            ' DocumentType prints blank unless the file is a part, assembly or drawing.
            Console.WriteLine($"DocumentType: {swFile.DocumentType}")
        Else
            Console.WriteLine("No se pudo obtener información del archivo.")
        End If
    End Sub


End Module
