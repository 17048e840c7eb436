' Reads a SolidWorks document's file path parts and custom properties into a ModelProperties
' object. GetModelProperties first fills the path fields, then reads the document-level custom
' properties, then walks each configuration name and reads that configuration's own custom
' properties into a ConfigurationProperties entry keyed by the name. Values are taken from the
' value array returned by GetAll3 rather than the resolved-value array, and are converted to
' String. Both property reads sit in Try blocks that discard any exception, so a failed read
' leaves those dictionaries partly filled or empty instead of failing the call.
Imports System.IO
Imports System.Linq
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Public Class SolidWorksModelManager

    ''' <summary>
    ''' Both dictionaries are created before any read, so a caller gets empty dictionaries rather
    ''' than Nothing when nothing is found; a Nothing swModel raises ArgumentNullException.
    ''' </summary>
    Public Function GetModelProperties(swModel As ModelDoc2) As ModelProperties

        Dim modelProperties As New ModelProperties With {
            .GeneralProperties = New Dictionary(Of String, String)(),
            .Configurations = New Dictionary(Of String, ConfigurationProperties)()
        }

        If swModel Is Nothing Then
            Throw New ArgumentNullException("swModel", "El modelo no puede ser nulo.")
        End If

        ' ======================================================
        ' Obtener propiedades generales del modelo
        ' ======================================================

        Dim fullName As String = swModel.GetPathName()
        ' Example: a path D:\parts\Bracket.SLDPRT gives FileLocation D:\parts,
        ' FileNameWithExtension Bracket.SLDPRT, FileName Bracket and Extension .SLDPRT; when
        ' GetPathName returns Nothing or an empty string, all five fields are left unset.
        If Not String.IsNullOrEmpty(fullName) Then
            modelProperties.FullName = fullName
            modelProperties.FileLocation = Path.GetDirectoryName(fullName)
            modelProperties.FileNameWithExtension = Path.GetFileName(fullName)
            modelProperties.FileName = Path.GetFileNameWithoutExtension(fullName)
            modelProperties.Extension = Path.GetExtension(fullName)
        End If

        Dim generalPropertyManager As CustomPropertyManager = Nothing

        Try
            generalPropertyManager = swModel.Extension.CustomPropertyManager("")

            ' Obtener propiedades del modelo general
            Dim propertyNames As Object = Nothing
            Dim propertyTypes As Object = Nothing
            Dim propertyValues As Object = Nothing
            Dim propertyResolvedValues As Object = Nothing
            Dim propertyLinkToText As Object = Nothing

            ' The count is read before GetAll3 and used as the loop bound, so the returned arrays
            ' must hold at least that many entries; a manager of Nothing or with zero properties
            ' skips the read.
            If generalPropertyManager IsNot Nothing AndAlso generalPropertyManager.Count > 0 Then
                Dim propertyCount As Integer = generalPropertyManager.Count

                generalPropertyManager.GetAll3(propertyNames, propertyTypes, propertyValues, propertyResolvedValues, propertyLinkToText)
                For i As Integer = 0 To propertyCount - 1
                    ' The arrays come back typed as Object, so indexing them here is late-bound.
                    Dim propertyName As String = propertyNames(i).ToString()
                    Dim propertyValue As String = propertyValues(i).ToString()
                    ' Dictionary.Add throws on a repeated name; that exception, like any other in
                    ' this block, is swallowed by the empty Catch, which abandons the remaining
                    ' properties but keeps those already added.
                    modelProperties.GeneralProperties.Add(propertyName, propertyValue)
                Next
            End If

        Catch ex As Exception
        End Try

        ' ======================================================
        ' Obtener propiedades de configuraciones del modelo
        ' ======================================================

        Dim configurationManager As ConfigurationManager = swModel.ConfigurationManager

        ' Only the per-configuration property read below sits inside a Try; an exception from the
        ' configuration lookups themselves reaches the caller.
        If configurationManager IsNot Nothing Then
            Dim configurationNames As Object

            configurationNames = configurationManager.GetConfigurationNames()

            If configurationNames IsNot Nothing Then
                ' The name array is cast straight to String(), so the returned object must really
                ' be a String array.
                For Each configurationName As String In CType(configurationNames, String())
                    Dim swConfig As Configuration = configurationManager.GetConfigurationByName(configurationName)

                    ' A name whose Configuration lookup returns Nothing is skipped and gets no
                    ' entry in Configurations.
                    If swConfig IsNot Nothing Then
                        Dim configProperties As New ConfigurationProperties With {
                            .Name = configurationName,
                            .IsDerived = swConfig.IsDerived(),
                            .Properties = New Dictionary(Of String, String)()
                        }

                        ' Obtener propiedades personalizadas de esta configuración
                        Dim configPropertyManager As CustomPropertyManager = Nothing
                        Try
                            ' IMPORTANTE: Usar el nombre de la configuración, no string.Empty
                            ' El nombre de la configuración es el identificador válido para el CustomPropertyManager
                            configPropertyManager = swModel.Extension.CustomPropertyManager(configurationName)

                            Dim configPropertyNames As Object = Nothing
                            Dim configPropertyTypes As Object = Nothing
                            Dim configPropertyValues As Object = Nothing
                            Dim configPropertyResolvedValues As Object = Nothing
                            Dim configPropertyLinkToText As Object = Nothing

                            If configPropertyManager IsNot Nothing AndAlso configPropertyManager.Count > 0 Then
                                Dim configPropertyCount As Integer = configPropertyManager.Count
                                configPropertyManager.GetAll3(configPropertyNames, configPropertyTypes, configPropertyValues, configPropertyResolvedValues, configPropertyLinkToText)

                                ' Same pattern as the general properties: raw values, a
                                ' count-bounded loop, and any exception, including a repeated
                                ' name, ends the read for this configuration through the empty
                                ' Catch.
                                For i As Integer = 0 To configPropertyCount - 1
                                    Dim propertyName As String = configPropertyNames(i).ToString()
                                    Dim propertyValue As String = configPropertyValues(i).ToString()
                                    configProperties.Properties.Add(propertyName, propertyValue)
                                Next
                            End If

                        Catch ex As Exception
                        End Try

                        ' Runs after the Try, so a configuration is added even when its property
                        ' read failed, with whatever properties were collected before the failure.
                        modelProperties.Configurations.Add(configurationName, configProperties)
                    End If
                Next
            End If
        End If

        Return modelProperties
    End Function

End Class
