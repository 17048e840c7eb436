Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

Public Class StartTests

    Private Const Flags As BindingFlags = BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    <Fact>
    Public Sub Main_ShowsTrayIconAndMenuInInstalledLanguage()
        Dim module1 As Type = GetType(ObdaDor.SelectVersion).Assembly.GetType("ObdaDor.Module1")
        Dim key = Registry.CurrentUser.CreateSubKey("SOFTWARE\Norrevex\2\SETTINGS")
        ' Upper-case IT is matched, unlike the lowercase codes tried in MenuTests.
        key.SetValue("language", "IT")

        Dim captions As New List(Of String)
        Dim iconShown As Boolean
        ' Runs once Main's loop is idle: records the icon's state and the menu captions, then
        ' exits so Main returns.
        Dim onIdle As EventHandler =
            Sub(sender, e)
                RemoveHandler Application.Idle, onIdle
                Dim icon = DirectCast(module1.GetField("notifyIcon", Flags).GetValue(Nothing), NotifyIcon)
                iconShown = icon.Visible AndAlso icon.Icon IsNot Nothing AndAlso icon.ContextMenuStrip IsNot Nothing
                For Each item As ToolStripItem In icon.ContextMenuStrip.Items
                    captions.Add(item.Text)
                Next
                module1.GetMethod("ExitItem_Click", Flags).Invoke(Nothing, {Nothing, EventArgs.Empty})
            End Sub
        AddHandler Application.Idle, onIdle
        Try
            ' Blocks until ExitItem_Click ends the message loop.
            module1.GetMethod("Main", Flags).Invoke(Nothing, Nothing)
        Finally
            key.DeleteValue("language")
            key.Close()
        End Try

        Assert.True(iconShown)
        ' The empty caption is the fourth item, between the process jobs and Esci.
        Assert.Equal({"Chiudi tutti i processi di SolidWorks", "Chiudi e riavvia SolidWorks",
                      "Riavvia PDM ed Explorer", "", "Esci"}, captions)
    End Sub

End Class
