' Example for MessageLibrary: with a number, prints the catalogue's message with that id and the id
' found again from that text (M1); with a message name, a .resx file and a language code, loads
' that language's translations from the file and prints the name's translation (M2).
'   mono MessageLibraryExample.exe <id>
'   mono MessageLibraryExample.exe <name> <file.resx> <language>
Imports MessageLibrary

Module Program

    Function Main(args As String()) As Integer
        Dim id As Integer
        If args.Length = 1 AndAlso Integer.TryParse(args(0), id) Then
            Dim mensaje As String = Messages.GetMessageById(id)
            Console.WriteLine(mensaje)
            Console.WriteLine(Messages.GetIdByMessage(mensaje))
            Return 0
        End If

        If args.Length = 3 Then
            Traducir.LoadTranslations(args(1), args(2))
            Console.WriteLine(Traducir.TranslateMessage(args(0)))
            Return 0
        End If

        Console.WriteLine("Uso: MessageLibraryExample.exe <id> | <nombre> <archivo .resx> <idioma>")
        Return 1
    End Function

End Module
