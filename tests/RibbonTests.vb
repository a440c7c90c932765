Imports System.Drawing
Imports System.Xml.Linq
Imports Xunit
Imports Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class RibbonTests
    Inherits AddinTest

    ''' <summary>
    ''' The Office 2006/01 customUI namespace, needed to find elements in the ribbon XML.
    ''' </summary>
    Private Shared ReadOnly ns As XNamespace = "http://schemas.microsoft.com/office/2006/01/customui"

    <Fact>
    Public Sub TheExplorerRibbonNamesCallbacksThatGiveLabelsPicturesAndVisibility()
        SetRegistry(ClientKey, "language", "en")
        Dim addin = Connect(New Outlook.Application())
        ' Any ribbon ID other than the explorer's, such as a mail read inspector, gets an empty
        ' string.
        Assert.Equal("", addin.GetCustomUI("Microsoft.Outlook.Mail.Read"))

        ' Single() makes the test fail unless the explorer XML holds exactly one group.
        Dim group = XDocument.Parse(addin.GetCustomUI("Microsoft.Outlook.Explorer")).Descendants(ns + "group").Single()
        ' Callbacks are found by the names in the XML attributes and called late bound with a
        ' RibbonControl carrying the element's id, so renaming a method without changing the XML
        ' breaks this.
        Assert.Equal("OBSALIN Connector", CallByName(addin, group.@getLabel, CallType.Method, New RibbonControl(group.@id)))
        Dim labels As New List(Of String)
        For Each element In group.Elements()
            Dim control As New RibbonControl(element.@id)
            ' Every child element, separators as well as buttons, must have a getVisible callback
            ' that returns True here.
            Assert.True(CallByName(addin, element.@getVisible, CallType.Method, control))
            If element.Name = ns + "button" Then
                labels.Add(CallByName(addin, element.@getLabel, CallType.Method, control))
                Dim picture As stdole.IPictureDisp = CallByName(addin, element.@getImage, CallType.Method, control)
                Assert.Equal(New Size(16, 16), Image.FromHbitmap(picture.Handle).Size)
                ' GetMethod returns Nothing unless onAction names a public method of Connect that
                ' takes one IRibbonControl.
                Assert.NotNull(GetType(VelsaRex.Connect).GetMethod(element.@onAction, {GetType(IRibbonControl)}))
            End If
        Next
        ' English labels in the order of the XML.
        Assert.Equal({"Archive", "Auto Transfer", "Configuration"}, labels)
    End Sub

    ''' <summary>Only the exact value "0" hides a button; a separator needs its neighbours.</summary>
    <Theory>
    <InlineData(Nothing, "", "yes", True, True, True, True, True)>
    <InlineData("0", Nothing, Nothing, False, False, True, True, True)>
    <InlineData(Nothing, "0", Nothing, True, True, False, True, True)>
    <InlineData(Nothing, Nothing, "0", True, True, True, False, False)>
    <InlineData("0", "0", Nothing, False, False, False, False, True)>
    <InlineData(Nothing, "0", "0", True, False, False, False, False)>
    Public Sub ButtonsAndSeparatorsShowAsTheMacroSettingsSay(ByVal archive As String, ByVal auto As String, ByVal config As String,
            ByVal archiveShown As Boolean, ByVal sep1Shown As Boolean, ByVal autoShown As Boolean, ByVal sep2Shown As Boolean, ByVal configShown As Boolean)
        ' The rows show the rule: a separator shows only if the button on its own side shows and
        ' so does at least one button beyond it. With archive and config shown and auto hidden,
        ' both separators show; with only archive shown, neither does. Empty and "yes" count as
        ' shown.
        SetRegistry(MacrosKey, "IsVisibleArchiveBtn", archive)
        SetRegistry(MacrosKey, "IsVisibleAutotransferBtn", auto)
        SetRegistry(MacrosKey, "IsVisibleConfigBtn", config)
        Dim addin As New VelsaRex.Connect()
        ' The callbacks are used without loading the add-in, and an arbitrary control id "x" is
        ' enough for them.
        Dim control As New RibbonControl("x")
        Assert.Equal({archiveShown, sep1Shown, autoShown, sep2Shown, configShown},
            {addin.IsVisibleArchiveBtn(control), addin.IsVisibleSep1(control), addin.IsVisibleAutotransferBtn(control), addin.IsVisibleSep2(control), addin.IsVisibleConfigBtn(control)})
    End Sub
End Class
