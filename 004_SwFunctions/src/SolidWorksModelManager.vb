Imports System.IO
Imports SldWorks = SolidWorks.Interop.sldworks
''' <summary>
''' Contiene las propiedades principales de un modelo de SolidWorks, incluyendo su ubicación, nombre y configuraciones.
''' </summary>
''' <remarks>
''' Proporciona detalles como la ruta completa, nombre del archivo, y propiedades generales y específicas de las configuraciones.
''' </remarks>
Public Class ModelProperties

    ''' <summary>
    ''' Ruta completa del modelo en el sistema de archivos.
    ''' </summary>
    Public Property FullName As String

    ''' <summary>
    ''' Directorio donde se encuentra el modelo.
    ''' </summary>
    Public Property FileLocation As String

    ''' <summary>
    ''' Nombre del archivo con extensión (ejemplo: "Modelo.sldprt").
    ''' </summary>
    Public Property FileNameWithExtension As String

    ''' <summary>
    ''' Nombre del archivo sin extensión (ejemplo: "Modelo").
    ''' </summary>
    Public Property FileName As String

    ''' <summary>
    ''' Extensión del archivo (ejemplo: ".sldprt").
    ''' </summary>
    Public Property Extension As String

    ''' <summary>
    ''' Propiedades generales del modelo, almacenadas como pares clave-valor.
    ''' </summary>
    Public Property GeneralProperties As Dictionary(Of String, String)

    ''' <summary>
    ''' Configuraciones del modelo almacenadas con sus propiedades específicas.
    ''' </summary>
    Public Property Configurations As Dictionary(Of String, ConfigurationProperties)
End Class

''' <summary>
''' Permite obtener y estructurar las propiedades principales de un modelo de SolidWorks, 
''' incluyendo ubicación del archivo, propiedades personalizadas generales y por configuración.
''' </summary>
''' <remarks>
''' Esta clase proporciona métodos para acceder a información detallada de un modelo abierto en SolidWorks.
''' </remarks>
Public Class SolidWorksModelManager

    ''' <summary>
    ''' Obtiene las propiedades principales de un modelo de SolidWorks, incluyendo ubicación y propiedades personalizadas.
    ''' </summary>
    ''' <param name="swModel">El modelo de SolidWorks del cual se extraerán las propiedades.</param>
    ''' <returns>Una instancia de <see cref="ModelProperties"/> que contiene la información extraída del modelo.</returns>
    ''' <exception cref="ArgumentNullException">Se lanza si el modelo proporcionado es nulo.</exception>
    Public Function GetModelProperties(ByVal swModel As SldWorks.ModelDoc2) As ModelProperties
        ' Crear una nueva instancia de ModelProperties
        Dim properties As New ModelProperties() With {
            .GeneralProperties = New Dictionary(Of String, String)(),
            .Configurations = New Dictionary(Of String, ConfigurationProperties)()
        }

        ' Validar el modelo
        If swModel Is Nothing Then
            Throw New ArgumentNullException(NameOf(swModel), "El modelo no puede ser nulo.")
        End If

        ' Obtiene la ruta completa del modelo desde SolidWorks
        Dim modelPath As String = swModel.GetPathName()

        ' Validar que la ruta sea válida
        If Not String.IsNullOrEmpty(modelPath) Then
            ' Usar las propiedades existentes para extraer la información
            properties.FullName = modelPath
            ' These stay Nothing when the model has never been saved, since its path is then
            ' empty.
            properties.FileLocation = Path.GetDirectoryName(modelPath)
            properties.FileNameWithExtension = Path.GetFileName(modelPath)
            properties.FileName = Path.GetFileNameWithoutExtension(modelPath)
            properties.Extension = Path.GetExtension(modelPath)
        End If

        ' Model-wide custom properties are read first. Any exception from here to End Try is
        ' discarded, so GeneralProperties may be empty or hold only the entries read before the
        ' failure.
        Dim swCustPropMngr As SldWorks.CustomPropertyManager = Nothing

        ' Obtener el Gestor de Propiedades Personalizadas para el modelo
        Try
            swCustPropMngr = swModel.Extension.CustomPropertyManager("")
            Dim fieldNames As Object = Nothing
            Dim fieldTypes As Object = Nothing
            Dim fieldValues As Object = Nothing
            Dim resolvedValues As Object = Nothing
            Dim fieldLinks As Object = Nothing

            ' With no properties, GetAll3 is skipped and GeneralProperties stays an empty
            ' dictionary, never Nothing.
            If Not swCustPropMngr Is Nothing AndAlso swCustPropMngr.Count > 0 Then
                ' The loop runs to Count, not to the array length, so it relies on GetAll3
                ' returning at least Count entries in each array.
                Dim Count As Integer = swCustPropMngr.Count
                swCustPropMngr.GetAll3(fieldNames, fieldTypes, fieldValues, resolvedValues, fieldLinks)

                For i As Integer = 0 To Count - 1
                    Dim fieldName As String = fieldNames(i).ToString()
                    ' Values come from fieldValues, the stored text, not from the evaluated
                    ' resolvedValues.
                    Dim fieldValue As String = fieldValues(i).ToString()
                    ' Add throws on a repeated name. The catch then stops the loop and keeps only
                    ' the earlier entries.
                    properties.GeneralProperties.Add(fieldName, fieldValue)
                Next
            End If

        Catch ex As Exception
        End Try

        ' Obtener propiedades de configuraciones específicas
        Dim swConfMngr As SldWorks.ConfigurationManager = swModel.ConfigurationManager
        If swConfMngr IsNot Nothing Then
            Dim vConfNames As Object = swConfMngr.GetConfigurationNames()
            If vConfNames IsNot Nothing Then
                For Each confName As String In CType(vConfNames, String())
                    Dim swConf As SldWorks.Configuration = swConfMngr.GetConfigurationByName(confName)
                    ' A name that returns no Configuration is left out of Configurations
                    ' altogether.
                    If swConf IsNot Nothing Then
                        Dim configurationProperties As New ConfigurationProperties() With {
                            .Name = confName,
                            .IsDerived = swConf.IsDerived(),
                            .Properties = New Dictionary(Of String, String)()
                        }

                        ' Obtener las propiedades personalizadas de la configuración
                        Dim swConfCustPropMngr As SldWorks.CustomPropertyManager = Nothing
                        ' A failure here is discarded like the one above, and the configuration is
                        ' still added with whatever properties were read.
                        Try
                            swConfCustPropMngr = swModel.Extension.CustomPropertyManager(confName)
                            Dim fieldNames As Object = Nothing
                            Dim fieldTypes As Object = Nothing
                            Dim fieldValues As Object = Nothing
                            Dim resolvedValues As Object = Nothing
                            Dim fieldLinks As Object = Nothing

                            If Not swConfCustPropMngr Is Nothing AndAlso swConfCustPropMngr.Count > 0 Then
                                Dim Count As Integer = swConfCustPropMngr.Count
                                swConfCustPropMngr.GetAll3(fieldNames, fieldTypes, fieldValues, resolvedValues, fieldLinks)

                                For i As Integer = 0 To Count - 1
                                    Dim fieldName As String = fieldNames(i).ToString()
                                    Dim fieldValue As String = fieldValues(i).ToString()
                                    configurationProperties.Properties.Add(fieldName, fieldValue)
                                Next
                            End If

                        Catch ex As Exception
                        End Try

                        ' This Add is outside any Try, so a repeated configuration name would make
                        ' the whole call throw.
                        properties.Configurations.Add(confName, configurationProperties)
                    End If
                Next
            End If
        End If
        ' Both dictionaries are always set, even when the model has no properties or
        ' configurations.
        Return properties
    End Function
End Class
