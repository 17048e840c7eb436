Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text
Imports System.Management
Imports System.IO

''' <summary>
''' On the same hardware the same Guid is always produced, because it is a hash of hardware
''' identifiers.
''' </summary>
Public Class UniqueSerialGenerator

    Public Shared Function GenerateSerial() As Guid
        ' Generar un serial único basado en el hardware
        ' Verificar el hardware de la PC donde se ejecuta la aplicación
        ' y crear un serial único basado en el hardware
        ' El objetivo es vincular la licencia a una PC específica
        Dim generatedSerial As Guid
        ' The order of concatenation, processor then motherboard, is part of the serial. Swapping
        ' the two changes every generated serial.
        Dim hardwareInfo As String = ""
        Dim flag As Boolean = False
        Dim flag_2 As Boolean = False

        ' Each source fails independently. If only one fails, the other alone is hashed.
        Try
            hardwareInfo &= AddProcessorId()
        Catch ex As Exception
            flag = True
        End Try
        Try
            hardwareInfo &= AddMotherboardSerialNumber()
        Catch ex As Exception
            flag_2 = True
        End Try
        ' Si no se pudiera obtener la información de HW (ProcessorId y SerialNumber),
        ' se usa el valor MachineGuid del registro de windows. No es lo ideal porque
        ' podrían manipular el registro de windows (MachineGuid) y cambiar el valor
        ' para bypassear la autorización de la versión trial.

        If (flag And flag_2) Then
            Dim cadenaMachineGuid As String = ""
            ' el hardwareInfo tendría la información del registro de windows (el valor MachineGuid):
            Try
                ' The machine ID replaces the input only when both hardware reads failed. If this
                ' read also throws, hardwareInfo stays as it was.
                hardwareInfo = GetMachineGuid()
            Catch ex As Exception

            End Try
        End If
        ' The encoding is part of the serial; changing it changes every result.
        Dim hardwareInfoBytes As Byte() = Encoding.UTF8.GetBytes(hardwareInfo)
        Try
            Using md5 As MD5 = MD5.Create()
                Dim hash As Byte() = md5.ComputeHash(hardwareInfoBytes)
                ' MD5 gives 16 bytes, exactly what Guid(Byte()) needs. The first three Guid fields
                ' take their bytes little-endian, so ToString does not match the hash's hex order.
                generatedSerial = New Guid(hash)
                Exit Try
            End Using
        Catch ex As Exception
        End Try
        Return generatedSerial
    End Function

    Private Shared Function GetMachineGuid() As String
        Dim machineGuid As String = ""
        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Cryptography", False)
                If key IsNot Nothing Then
                    ' An absent value yields "" through the default argument.
                    machineGuid = key.GetValue("MachineGuid", "").ToString()
                End If
            End Using
        Catch ex As Exception
            machineGuid = "machineGuid"
        End Try

        Return machineGuid
    End Function

    Private Shared Function AddMachineName() As String
        Return Environment.MachineName
    End Function

    Private Shared Function AddOsVersion() As String
        Return Environment.OSVersion.ToString()
    End Function

    Private Shared Function AddProcessorId() As String
        Dim processorId As String = ""
        Dim searcher As New ManagementObjectSearcher("SELECT * FROM Win32_Processor")
        For Each obj As ManagementObject In searcher.Get()
            ' Only the first processor is used. A null ProcessorId makes ToString throw, which
            ' counts as a failed source.
            processorId = obj("ProcessorId").ToString()
            Exit For
        Next
        Return processorId
    End Function

    Private Shared Function AddMotherboardSerialNumber() As String
        Dim serialNumber As String = ""
        Dim searcher As New ManagementObjectSearcher("SELECT * FROM Win32_BaseBoard")
        For Each obj As ManagementObject In searcher.Get()
            ' Only the first board is used. A null SerialNumber likewise throws and marks this
            ' source as failed.
            serialNumber = obj("SerialNumber").ToString()
            Exit For
        Next
        Return serialNumber
    End Function

#Region "No usadas"

    Private Shared Function AddSystemDriveSerialNumber() As String
        Dim serialNumber As String = ""
        Dim systemDrive As String = Path.GetPathRoot(Environment.SystemDirectory).TrimEnd("\"c) ' Unidad donde está instalado el sistema

        Dim searcher As New ManagementObjectSearcher("SELECT * FROM Win32_LogicalDisk WHERE DeviceID = '" & systemDrive & "'")
        For Each obj As ManagementObject In searcher.Get()
            serialNumber = obj("VolumeSerialNumber").ToString()
            Exit For
        Next

        Return serialNumber
    End Function

#End Region

End Class
