Imports System.IO
Imports System.Threading
Imports Microsoft.Office.Core
Imports Microsoft.Win32
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>The jobs that go through the archive client: archive, automatic transfer, configuration, sent mail.</summary>
Public Class TransferTests
    Inherits AddinTest

    ''' <summary>
    ''' xUnit makes a new instance of the test class for each test, so every test gets its own
    ''' Application, and inbox and sent are the Items of its default folders.
    ''' </summary>
    Private ReadOnly app As New Outlook.Application()
    Private ReadOnly inbox As Outlook.Items = app.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox).Items
    Private ReadOnly sent As Outlook.Items = app.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Items

    ''' <summary>
    ''' Passes values for the client's language, the handshake values and the sent-mail setting
    ''' before each test, so values left by an earlier test do not carry over.
    ''' </summary>
    Public Sub New()
        SetRegistry(ClientKey, "language", "en")
        SetRegistry(ClientKey, "rrc_return", Nothing)
        SetRegistry(ClientKey, "rrc_command", Nothing)
        SetRegistry(MacrosKey, "Outlook_SaveSentMail", Nothing)
    End Sub

    ''' <summary>Clicks the add-in's toolbar button that has this tooltip.</summary>
    Private Sub Click(ByVal tooltip As String)
        ' Single throws if no button, or more than one, has this tooltip.
        app.ActiveExplorer().CommandBars("Standard").Controls.Cast(Of CommandBarButton)().Single(Function(b) b.TooltipText = tooltip).Execute()
    End Sub

    Private Sub SelectMails(ByVal ParamArray mails As Outlook.MailItem())
        For Each mail In mails
            app.ActiveExplorer().AddToSelection(mail)
        Next
    End Sub

    <Fact>
    Public Sub ArchiveFilesTheSelectedMailsAndPrefixesThemPassingOverThoseWithThePrefix()
        ' As the tests use it, the answer's first field holds the flag bits and its third the
        ' subject prefix.
        StartClient("0|msg|[A]|")
        Connect(app)
        ' This click has nothing selected, and nothing is filed by it: only the Offer appears in
        ' Archived below.
        Click("Archive")
        WaitForClient()
        SelectMails(inbox.Add("Offer", "Body of the offer"), inbox.Add("[A] Old", "Filed before"))
        Click("Archive")
        WaitForClient()

        Assert.Equal({"Offer" & vbCrLf & "Body of the offer"}, Archived())
        ' Only the mail without the prefix was filed, as subject, CRLF, body. The mail that
        ' already had the prefix keeps it unchanged and is not filed again.
        Assert.Equal({"[A] Offer", "[A] Old"}, inbox.Select(Function(m) m.Subject))
        ' rrc_name and rrc_param3 tell the client which job is meant.
        Assert.Equal({"obsalinRegActivateApp", "archive"}, {ClientValue("rrc_name"), ClientValue("rrc_param3")})
    End Sub

    <Fact>
    Public Sub AutomaticTransferFromTheRibbonFilesAndDeletesWithFlagBit8()
        StartClient("8|msg|[A]|")
        Dim addin = Connect(app)
        SelectMails(inbox.Add("Invoice", "Please pay"))
        ' Calls the ribbon callback the way the ribbon would, with the button's id.
        CallByName(addin, "AutoTransfer", CallType.Method, New RibbonControl("ButtonAutoTransfer"))
        WaitForClient()

        Assert.Equal({"Invoice" & vbCrLf & "Please pay"}, Archived())
        ' Flag bit 8 removes the filed mail from the inbox.
        Assert.Empty(inbox)
        Assert.Equal("autosave", ClientValue("rrc_param3"))
    End Sub

    <Fact>
    Public Sub ConfigurationIsReadAndShownAndSetsSentMailFilingFromFlagBit64()
        SetRegistry(MacrosKey, "Outlook_SaveSentMail", "0")
        ' 72 is 64 plus 8; bit 64 turns Outlook_SaveSentMail from 0 to 1 when the configuration is
        ' read.
        StartClient("72|msg||")
        Dim addin = Connect(app)
        Click("Configuration")
        WaitForClient()
        Assert.Equal("1", Registry.GetValue(MacrosKey, "Outlook_SaveSentMail", ""))
        Assert.Equal({"obsalinRegActivateApp", "config"}, {ClientValue("rrc_name"), ClientValue("rrc_param3")})

        ' The same loaded add-in now files sent mail, so the new setting takes effect without
        ' reloading.
        sent.Add("Report", "Sent text")
        WaitForClient()
        Assert.Equal({"Report" & vbCrLf & "Sent text"}, Archived())

        ' A bit taken away in the client takes effect at the next read.
        StopClient()
        ' 8 lacks bit 64, so reading the configuration again sets the value back to 0 and the next
        ' sent mail is not filed.
        StartClient("8|msg||")
        CallByName(addin, "ShowConfigDlg", CallType.Method, New RibbonControl("ButtonCfg"))
        WaitForClient()
        Assert.Equal("0", Registry.GetValue(MacrosKey, "Outlook_SaveSentMail", ""))
        sent.Add("Not filed", "")
        Assert.Single(Archived())
    End Sub

    <Fact>
    Public Sub MailLandingInSentItemsIsFiledOnlyWithAutosaveOn()
        StartClient("0|msg|[A]|")
        Connect(app)
        sent.Add("Without autosave", "")
        ' With no Outlook_SaveSentMail value, mail landing in Sent Items is not filed.
        Assert.Empty(Archived())

        SetRegistry(MacrosKey, "Outlook_SaveSentMail", "1")
        Dim other As New Outlook.Application()
        ' A second application, loaded after the setting is 1, is used for the case that files.
        Connect(other)
        Dim report = other.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Items.Add("Report", "Sent text")
        WaitForClient()
        Assert.Equal({"Report" & vbCrLf & "Sent text"}, Archived())
        ' The filed sent mail gets the prefix from the answer.
        Assert.Equal("[A] Report", report.Subject)
        Assert.Equal("autosavesentmail", ClientValue("rrc_param3"))
    End Sub

    <Fact>
    Public Sub WithoutAWaitingClientNothingIsFiled()
        Connect(app)
        SelectMails(inbox.Add("Offer", ""))
        Dim boxes As New MessageBoxes()
        ' With no client started, each job shows its own message: Archive asks the user to click
        ' again, Configuration to repeat the transfer. With rrc_return set to busy, both show the
        ' busy message.
        Using boxes
            Click("Archive")
            Click("Configuration")
            SetRegistry(ClientKey, "rrc_return", "busy")
            Click("Archive")
            Click("Configuration")
        End Using

        Assert.Equal({"Please start the Java Client and click the button again.", "Please start the Java Client and repeat the transfer.",
                      "The OBSALIN client is busy.", "The OBSALIN client is busy."}, boxes.Shown)
        ' An empty rrc_command shows that no command reached the client in any of the four clicks.
        Assert.Equal("", ClientValue("rrc_command"))
    End Sub

    <Fact>
    Public Sub MoreThan200SelectedMailsAreRefused()
        Connect(app)
        ' 201 is one more than the 200 mails that may be selected.
        For i = 1 To 201
            SelectMails(inbox.Add("Mail " & i, ""))
        Next
        Dim boxes As New MessageBoxes()
        Using boxes
            Click("Archive")
        End Using

        ' The refusal text is German even though the client language is en, and it ends with the
        ' count of selected mails.
        Assert.StartsWith("Ungültige Selektion", boxes.Shown.Single())
        Assert.EndsWith(" 201", boxes.Shown.Single())
    End Sub

    <Fact>
    Public Sub AnErrorAnswerIsReportedAndLeavesTheMailAsItWas()
        Dim notAFolder = Path.GetTempFileName()
        ' The second argument is an existing file rather than a folder, and the test expects the
        ' client to answer with an error.
        StartClient("0|msg|[A]|", notAFolder)
        Connect(app)
        Dim mail = inbox.Add("Offer", "")
        SelectMails(mail)
        Dim boxes As New MessageBoxes()
        Using boxes
            Click("Archive")
        End Using
        WaitForClient()
        File.Delete(notAFolder)

        Assert.Equal({"Error filing to the archive, return value = "}, boxes.Shown)
        ' The message ends right after 'return value = ', and the subject gets no prefix.
        Assert.Equal("Offer", mail.Subject)
    End Sub

    ''' <summary>Stands in for a client that answers the add-in's first call and then stops.</summary>
    Private Shared Function AnswerOnce(ByVal answer As String, ByVal value As String) As Thread
        ' Setting rrc_return to waiting makes the client look ready. The thread then polls
        ' rrc_command every 20 ms, up to 500 times (about 10 seconds), for CallScript, and answers
        ' even if it never comes.
        SetRegistry(ClientKey, "rrc_return", "waiting")
        Dim client As New Thread(Sub()
                                     For wait = 1 To 500
                                         If ClientValue("rrc_command") = "CallScript" Then Exit For
                                         Thread.Sleep(20)
                                     Next
                                     ' rrc_value is written before rrc_return, so the value is in
                                     ' place by the time rrc_return changes.
                                     Registry.SetValue(ClientKey, "rrc_value", value)
                                     Registry.SetValue(ClientKey, "rrc_return", answer)
                                 End Sub)
        client.Start()
        Return client
    End Function

    <Fact>
    Public Sub AClientThatDoesNotWaitAgainAfterTheConfigurationIsAskedAbout()
        Connect(app)
        AnswerOnce("ok", "0|msg||")
        ' Clicking on a background thread lets Join time out after 20 seconds instead of hanging
        ' the test run.
        Dim clicking As New Thread(Sub() Click("Configuration")) With {.IsBackground = True}
        ' No is passed to MessageBoxes as the answer for the boxes it records.
        Dim boxes As New MessageBoxes(Windows.Forms.DialogResult.No)
        Using boxes
            clicking.Start()
            Assert.True(clicking.Join(TimeSpan.FromSeconds(20)), "Configuration waits for the client for ever")
        End Using

        ' After its one answer the client is no longer waiting, so the add-in asks once whether to
        ' keep waiting and stops on No.
        Assert.Equal({"The OBSALIN client is busy. Do you want to keep waiting?"}, boxes.Shown)
    End Sub

    <Fact>
    Public Sub AClientWithoutTheScriptIsReported()
        SetRegistry(MacrosKey, "Outlook_SaveSentMail", "1")
        Connect(app)
        ' A client that lacks the add-in's script answers its call.
        Dim client = AnswerOnce("error jc.1018 obsalinRegOutlookMacro", "")
        Dim boxes As New MessageBoxes()
        Using boxes
            Click("Configuration")
        End Using
        ' Waits for the client thread so that it cannot write registry values after the test ends.
        client.Join()

        Assert.Equal({"The RRC script required for the connection was not found in the Java Client. Transfer canceled."}, boxes.Shown)
        ' The canceled configuration leaves the sent-mail setting at 1.
        Assert.Equal("1", Registry.GetValue(MacrosKey, "Outlook_SaveSentMail", ""))
    End Sub
End Class
