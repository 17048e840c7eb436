Imports System.IO
Imports System.Resources
Imports System.Windows.Forms
Imports MessageLibrary
Imports Xunit

Public Class MessageLibraryTests

    ' Writes a .resx holding the given name/value pairs and returns its path.
    Private Shared Function WriteResx(ParamArray entries() As String) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".resx")
        Using writer As New ResXResourceWriter(path)
            ' Entries are read as name, value pairs; an odd count leaves a last name with no
            ' value, and entries(i + 1) is then out of range.
            For i As Integer = 0 To entries.Length - 1 Step 2
                writer.AddResource(entries(i), entries(i + 1))
            Next
        End Using
        Return path
    End Function

    <Fact>
    Public Sub MessageById_And_IdByMessage()
        Assert.Equal("Chapa desplegada!", GetMessageById(11))
        ' An id with no message gives a fixed fallback text rather than Nothing or an exception.
        Assert.Equal("Mensaje no encontrado", GetMessageById(178))
        Assert.Equal(11, GetIdByMessage("Chapa desplegada!"))
        ' Lookup by text needs an exact match: without the "!" no id is found and -1 comes back.
        Assert.Equal(-1, GetIdByMessage("Chapa desplegada"))
        Assert.Equal(-1, GetIdByMessage(GetMessageById(0)))
    End Sub

    <Fact>
    Public Sub LoadTranslations_ThenTranslateMessage()
        Dim resx = WriteResx("MSG_Hola_en", "Hello", "MSG_Hola_it", "Ciao", "MSG_Solo_it", "Solo")
        ' Only entries ending in _en are kept, with the suffix dropped, so they are looked up by
        ' bare name.
        LoadTranslations(resx, "en")
        Assert.Equal("Hello", TranslateMessage("MSG_Hola"))
        ' Only the loaded language is kept: other languages' entries fall back to the name.
        Assert.Equal("MSG_Solo", TranslateMessage("MSG_Solo"))
        ' Loading again replaces the set, so the same name now gives the Italian text.
        LoadTranslations(resx, "it")
        Assert.Equal("Ciao", TranslateMessage("MSG_Hola"))
    End Sub

    <Fact>
    Public Sub LoadMessageTranslations_ChangesMessageField()
        Dim original = MSG_Chapa_desplegada
        Try
            ' The MessageDictionary_en entry is named after the ReadOnly dictionary, to show the
            ' loader leaves that member untouched.
            Dim resx = WriteResx("MSG_Chapa_desplegada_en", "Sheet metal flattened!", "MessageDictionary_en", "x")
            LoadMessageTranslations(resx, "en", GetType(Messages))
            Assert.Equal("Sheet metal flattened!", MSG_Chapa_desplegada)
            ' The ReadOnly dictionary is skipped and keeps the texts it was built with.
            Assert.Equal(original, GetMessageById(11))
        Finally
            ' The field is shared, so it is put back for the other tests.
            MSG_Chapa_desplegada = original
        End Try
    End Sub

    <Fact>
    Public Sub ApplyMessageTranslations_UsesLoadedLanguage()
        Dim original = MSG_Chapa_desplegada
        Try
            LoadTranslations(WriteResx("MSG_Chapa_desplegada_de", "Blech abgewickelt!"), "de")
            ' With no language passed, the fields take the de texts LoadTranslations kept.
            ApplyMessageTranslations()
            Assert.Equal("Blech abgewickelt!", MSG_Chapa_desplegada)
        Finally
            MSG_Chapa_desplegada = original
        End Try
    End Sub

    <Fact>
    Public Sub ApplyTranslations_OnFormWithNestedControls()
        ' Button1_es belongs to another language and must not be used when fr is asked for.
        Dim resx = WriteResx("Form1_fr", "Titre", "Panel1_fr", "Panneau", "Button1_fr", "Bouton",
                             "Number1_fr", "texte", "Button1_es", "Botón")
        Using form As New Form With {.Name = "Form1", .Text = "Title"}
            Dim panel As New Panel With {.Name = "Panel1"}
            Dim button As New Button With {.Name = "Button1", .Text = "Button"}
            Dim number As New NumericUpDown With {.Name = "Number1", .Value = 42}
            panel.Controls.Add(button)
            panel.Controls.Add(number)
            form.Controls.Add(panel)

            ApplyTranslations(form, resx, "fr")

            Assert.Equal("Titre", form.Text)
            Assert.Equal("Panneau", panel.Text)
            Assert.Equal("Bouton", button.Text)
            ' Number1 has an fr entry, yet the NumericUpDown keeps both its value and its text, so
            ' numeric boxes are left out of translation.
            Assert.Equal(42D, number.Value)
            Assert.Equal("42", number.Text)
        End Using
    End Sub

End Class
