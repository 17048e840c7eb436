' Stand-in for the Windows shell (explorer.exe): not the real program, a plain process that stays
' running until it is ended, so ObdaDor has a shell to end and to start again.
Module Explorer

    Sub Main()
        System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite)
    End Sub

End Module
