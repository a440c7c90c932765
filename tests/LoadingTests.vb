Imports System.IO
Imports System.Drawing
Imports Xunit
Imports Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class LoadingTests
    Inherits AddinTest

    ''' <summary>
    ''' Every control on the Standard bar is cast to CommandBarButton, so a control of another type
    ''' would make the cast throw.
    ''' </summary>
    Private Shared Function Buttons(ByVal app As Outlook.Application) As List(Of CommandBarButton)
        Return app.ActiveExplorer().CommandBars("Standard").Controls.Cast(Of CommandBarButton)().ToList()
    End Function

    <Fact>
    Public Sub LoadingPutsTheButtonsOnTheStandardBarWithTooltipsInTheClientsLanguage()
        SetRegistry(ClientKey, "language", "de")
        Dim app As New Outlook.Application()
        Connect(app)

        Dim all = Buttons(app)
        ' German texts come from language.ini; its [GERMAN] section has no OL_ObsalinConfig.
        Assert.Equal({"OBSALIN Archivtransfer", "Automatisierte Archivablage", "Configuration"}, all.Select(Function(b) b.TooltipText))
        ' Only the first button starts a new group on the bar.
        Assert.Equal({True, False, False}, all.Select(Function(b) b.BeginGroup))
        ' Each button picture must be a 16 by 16 bitmap.
        Assert.All(all, Sub(b) Assert.Equal(New Size(16, 16), Image.FromHbitmap(b.Picture.Handle).Size))

        ' A setting of 0 leaves the automatic-transfer button off the next bar that is built, and
        ' 1 keeps the configuration button on it.
        SetRegistry(MacrosKey, "IsVisibleAutotransferBtn", "0")
        SetRegistry(MacrosKey, "IsVisibleConfigBtn", "1")
        Dim other As New Outlook.Application()
        Connect(other)
        Assert.Equal({"OBSALIN Archivtransfer", "Configuration"}, Buttons(other).Select(Function(b) b.TooltipText))

        ' Outlook started without an explorer window loads the add-in too.
        Dim windowless As New Outlook.Application()
        ' With its explorer closed there is no Standard bar, and the test only needs Connect to
        ' finish without throwing.
        windowless.ActiveExplorer().Close()
        Connect(windowless)
    End Sub

    <Fact>
    Public Sub DebugModeNamesTheLogAtLoadingAndUnloadingClosesIt()
        ' language.ini is looked for in the folder of the add-in's assembly.
        Dim ini = Path.Combine(Path.GetDirectoryName(GetType(VelsaRex.Connect).Assembly.Location), "language.ini")
        Dim log = Path.Combine(Path.GetTempPath(), "ObsalinAddinJC.log")
        KeepFile(ini)
        KeepFile(log)
        File.Delete(log)
        ' The file is replaced by a bare [System] section whose Debug=1 switches debug mode on.
        File.WriteAllText(ini, "[System]" & vbCrLf & "Debug=1" & vbCrLf)
        ' Typed as Object so that OnBeginShutdown and OnDisconnection are called late bound.
        Dim addin As Object
        Using boxes As New MessageBoxes()
            addin = Connect(New Outlook.Application())
            ' In debug mode, loading shows exactly one message box, and it names the full log
            ' path.
            Assert.Contains(log, Assert.Single(boxes.Shown))
        End Using
        addin.OnBeginShutdown(New Object() {})
        addin.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, New Object() {})
        ' After OnBeginShutdown and then OnDisconnection with host shutdown, the log's last line
        ' must be Close log file.
        Assert.EndsWith("Close log file", File.ReadAllText(log).TrimEnd())
    End Sub
End Class
