' Stand-in for the CAD host's program file (SLDWORKS.exe): not the real program, a plain process
' that stays running until it is ended, so ObdaDor has an instance to close and to start again.
Module Sldworks

    Sub Main()
        System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite)
    End Sub

End Module
