Imports System.IO
Imports Xunit

Public Class IniAndLanguageTests
    Inherits AddinTest

    ''' <summary>Connect and Outladdin each map the client's language code to a language.ini section.</summary>
    <Theory>
    <InlineData("de", "GERMAN")>
    <InlineData("nl", "Dutch")>
    <InlineData("xx", "xx")>
    <InlineData("", "")>
    <InlineData(Nothing, "ENGLISH")>
    Public Sub TheClientsLanguageNamesTheIniSection(ByVal code As String, ByVal section As String)
        ' The rows give the mapping: a known code names its section (de gives GERMAN, nl gives
        ' Dutch), an unknown code such as xx comes back unchanged, an empty value stays empty, and
        ' only Nothing falls back to ENGLISH.
        SetRegistry(ClientKey, "language", code)
        Assert.Equal(section, New VelsaRex.Connect().ObsalinGetMacroLanguageJC())
        Assert.Equal(section, New VelsaRex.Outladdin().ObsalinGetMacroLanguageJC())
    End Sub

    <Fact>
    Public Sub IniTextsFallBackToTheirDefaultsAndTakeLineBreaksAndAParameter()
        Dim ini = Path.Combine(Path.GetTempPath(), "VelsaRexTest.ini")
        ' The header is lower case, the key and value have spaces around them and the value holds
        ' a literal backslash-n (VB strings have no escapes), so the reads below test
        ' case-insensitive lookup, trimming and line-break conversion.
        File.WriteAllText(ini, "[german]" & vbLf & " Saved =  %s Mails\ngespeichert  " & vbLf & "Empty=" & vbLf)
        ' Rebuilds the path with an explicit backslash between folder and file name.
        Dim windowsPath = Path.GetDirectoryName(ini) & "\" & Path.GetFileName(ini)
        Try
            Dim connect As New VelsaRex.Connect()
            Dim outladdin As New VelsaRex.Outladdin()
            ' Connect and Outladdin run through the same three assertions, each asked for the
            ' upper-case section GERMAN.
            For Each read As Func(Of String, String, String) In {
                    Function(key, def) connect.OBSALINGetIniEntry(windowsPath, "GERMAN", key, def),
                    Function(key, def) outladdin.OBSALINGetIniEntry(windowsPath, "GERMAN", key, def)}
                Assert.Equal("%s Mails" & vbCrLf & "gespeichert", read("saved", "x"))
                ' An empty value counts as missing, and the default's literal \n is turned into
                ' CRLF too.
                Assert.Equal("A" & vbCrLf & "B", read("Empty", "A\nB"))
                Assert.Equal("C", read("Missing", "C"))
            Next
            ' The fifth argument replaces %s, so '%s Mails\ngespeichert' with 3 becomes '3 Mails',
            ' CRLF, 'gespeichert'.
            Assert.Equal("3 Mails" & vbCrLf & "gespeichert", connect.OBSALINGetIniEntry1(windowsPath, "GERMAN", "Saved", "", "3"))
            ' When the file does not exist, the default is used and the parameter is still put in:
            ' 'Error %s here' with 7 gives 'Error 7 here'.
            Assert.Equal("Error 7 here", connect.OBSALINGetIniEntry1(ini & ".missing", "GERMAN", "Saved", "Error %s here", "7"))
            ' Outladdin turns "\n" into a line break after the parameter is put in.
            Assert.Equal("a" & vbCrLf & "b Mails" & vbCrLf & "gespeichert", outladdin.OBSALINGetIniEntry1(windowsPath, "GERMAN", "Saved", "", "a\nb"))
            ' In Connect, a \n that comes in through the parameter stays literal.
            Assert.Equal("a\nb here", connect.OBSALINGetIniEntry1(windowsPath, "GERMAN", "Missing", "%s here", "a\nb"))
        Finally
            ' Runs even when an assertion fails, so the temp file never outlives the test.
            File.Delete(ini)
        End Try
    End Sub

    <Fact>
    Public Sub WriteLogfileReplacesItsLogAndTheMacroLanguageFallsBackToGerman()
        Dim log = Path.Combine(Path.GetTempPath(), "ObsalinWordReg.log")
        KeepFile(log)
        Dim connect As New VelsaRex.Connect()
        Dim outladdin As New VelsaRex.Outladdin()
        connect.WriteLogfile("first")
        connect.WriteLogfile("second")
        ' Two writes leave only the second text plus one newline, so each WriteLogfile call
        ' replaces the log instead of appending to it.
        Assert.Equal("second" & Environment.NewLine, File.ReadAllText(log))

        SetRegistry(MacrosKey, "Language", "FRENCH")
        Assert.Equal({"FRENCH", "FRENCH"}, {connect.ObsalinGetMacroLanguage(), outladdin.ObsalinGetMacroLanguage()})
        SetRegistry(MacrosKey, "Language", Nothing)
        ' With Nothing passed for Language, both classes give GERMAN, while
        ' ObsalinGetMacroLanguageJC falls back to ENGLISH.
        Assert.Equal({"GERMAN", "GERMAN"}, {connect.ObsalinGetMacroLanguage(), outladdin.ObsalinGetMacroLanguage()})
    End Sub
End Class
