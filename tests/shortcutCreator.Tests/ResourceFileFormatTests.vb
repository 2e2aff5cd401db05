Imports System.Linq
Imports shortcutCreator
Imports Xunit

' Reads the README example's files (copied beside the tests), named with "\" as the program names them.
Public Class ResourceFileFormatTests
    Private Shared Function Read(file As String) As ResourceFileFormat
        Return New ResourceFileFormat(IO.Path.Combine(AppContext.BaseDirectory, "example") & "\" & file)
    End Function

    <Theory>
    <InlineData("de-de\resources.xml", "ResourceXML de-de: de-DE appName=Hilfe und Support")>
    <InlineData("names.xml", "ResLocaleXML en-us: en-US appName=Help and Support; fr-FR appName=Aide et support")>
    <InlineData("locales.xml", "LocaleResXML en-us: en-US appName=Help and Support; it-IT appName=Guida e supporto")>
    <InlineData("nl-nl.xml", "TranslationKeys nl-nl: nl-NL appName=Help en ondersteuning")>
    <InlineData("es\labels.xaml", "LocaleXAML es: es-ES appName=Ayuda y soporte")>
    <InlineData("shortcut_ja.xml", "TSRegXML ja: ja-JP appName=ヘルプとサポート; de-DE appName=Hilfe und Support")>
    Public Sub ReadsEachLayoutWithItsLocale(file As String, expected As String)
        Dim r = Read(file)
        Assert.Equal(expected, r.type.ToString & " " & r.locale & ": " &
                     String.Join("; ", r.resources.Select(Function(x) x.resLocale & " " & x.resName & "=" & x.resValue)))
    End Sub

    <Fact>
    Public Sub NonLocaleElementsAreInvalid()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "scInvalid.xml")
        IO.File.WriteAllText(path, "<root><appName><title>x</title></appName></root>")
        Assert.Equal(ResourceFileFormat.fileFormatType.Invalid, New ResourceFileFormat(path).type)
        path = IO.Path.Combine(IO.Path.GetTempPath(), "scNoKey.xaml")
        IO.File.WriteAllText(path, "<ResourceDictionary><String>x</String></ResourceDictionary>")
        Assert.Equal(ResourceFileFormat.fileFormatType.Invalid, New ResourceFileFormat(path).type)
    End Sub

    ''' <summary>With no locale in the path, a lone locale element keeps its own locale in both layouts.</summary>
    <Theory>
    <InlineData("<root><appName><de-de>Hilfe</de-de></appName></root>")>
    <InlineData("<root><de-de><appName>Hilfe</appName></de-de></root>")>
    Public Sub LoneLocaleElementKeepsItsLocale(xml As String)
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "scLone.xml")
        IO.File.WriteAllText(path, xml)
        Assert.Equal("de-DE", New ResourceFileFormat(path).resources.Single().resLocale)
    End Sub

    <Fact>
    Public Sub HelpSectionOfLayout()
        Assert.StartsWith("TSRegXML:", ResourceFileFormat.FileFormatHelp(6))
    End Sub

    <Fact>
    Public Sub LocaleConversionsUseTheLookup()
        Dim r = Read("nl-nl.xml")
        Assert.Equal("Dutch (Netherlands)", r.localeDesc)
        Assert.Equal(1043, r.resources(0).LCID)
        Assert.Equal("nb-NO", ResourceFileFormat.convertToFiveLetterCode("nb"))
        Assert.Equal("pt-PT", ResourceFileFormat.convertToFiveLetterCode("pt"))
        Assert.Equal("xx-XX", ResourceFileFormat.convertToFiveLetterCode("qq"))
        Assert.Equal("zh-tw", ResourceFileFormat.convertToTwoOrFiveLetterCode("zh-TW"))
        ' A locale of the suite outside the two-letter set: French (Canada), as a folder name.
        IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "scLocales", "fr-ca"))
        IO.File.Copy(IO.Path.Combine(AppContext.BaseDirectory, "example", "de-de", "resources.xml"), IO.Path.Combine(IO.Path.GetTempPath(), "scLocales", "fr-ca", "resources.xml"), True)
        Dim fr = New ResourceFileFormat(IO.Path.GetTempPath() & "scLocales\fr-ca\resources.xml")
        Assert.Equal("French (Canada)", fr.localeDesc)
        Assert.Equal(3084, fr.resources(0).LCID)
        Assert.Equal("fr-ca", ResourceFileFormat.convertToTwoOrFiveLetterCode("fr-CA"))
        Assert.True(ResourceFileFormat.isValidLocale("pt_BR"))
        Assert.False(ResourceFileFormat.isValidLocale("p1-BR"))
    End Sub
End Class
