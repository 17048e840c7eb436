' Stand-in for the CAD host (SolidWorks): not the real program, only the types and members the
' project's parts call, so their code can run on a machine without it.
Imports System.Runtime.InteropServices

Namespace SolidWorks.Interop.sldworks

    ''' <summary>The host application as the parts see it.</summary>
    Public Interface SldWorks
        Property UserControl As Boolean
        Function SetUserPreferenceToggle(UserPreferenceValue As Integer, OnFlag As Boolean) As Boolean
        Function GetProcessID() As Integer
    End Interface

    ''' <summary>The application class that CreateObject("SldWorks.Application") makes.</summary>
    <ProgId("SldWorks.Application")>
    <ComVisible(True)>
    Public Class SldWorksClass
        Implements SldWorks

        Private ReadOnly toggles As New Dictionary(Of Integer, Boolean)

        Public Property UserControl As Boolean Implements SldWorks.UserControl

        Public Function SetUserPreferenceToggle(UserPreferenceValue As Integer, OnFlag As Boolean) As Boolean Implements SldWorks.SetUserPreferenceToggle
            toggles(UserPreferenceValue) = OnFlag
            Return True
        End Function

        Public Function GetProcessID() As Integer Implements SldWorks.GetProcessID
            Return Process.GetCurrentProcess().Id
        End Function
    End Class

End Namespace
