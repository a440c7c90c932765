' Stand-in for Outlook's explorer window, which cannot be had here: the Standard command bar, the
' add-in's ribbon tab, the folders Inbox and Sent Items, and the current folder's mails, whose
' selected rows are the explorer's Selection.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Outlook

Public Class ExplorerWindow
    Inherits Form

    Private ReadOnly explorer As Explorer
    Private ReadOnly addin As Object
    Private ReadOnly mails As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False}
    Private ReadOnly folders As New ListBox With {.Dock = DockStyle.Fill, .DisplayMember = "Name"}

    ''' <summary>ribbonXml is what the add-in's GetCustomUI gave for the explorer.</summary>
    Public Sub New(ByVal app As Microsoft.Office.Interop.Outlook.Application, ByVal addin As Object, ByVal ribbonXml As String)
        explorer = app.ActiveExplorer()
        Me.addin = addin
        Size = New Size(700, 450)
        mails.Columns.Add("Subject", 600)
        AddHandler mails.SelectedIndexChanged, AddressOf SelectMails
        Controls.Add(mails)

        Dim mapi = app.GetNamespace("MAPI")
        Dim folderPane As New Panel With {.Dock = DockStyle.Left, .Width = 140}
        Dim send As New Button With {.Text = "Send", .Dock = DockStyle.Bottom}
        AddHandler send.Click, AddressOf SendMails
        folderPane.Controls.Add(folders)
        folderPane.Controls.Add(send)
        Controls.Add(folderPane)
        For Each folder In {mapi.GetDefaultFolder(OlDefaultFolders.olFolderInbox), mapi.GetDefaultFolder(OlDefaultFolders.olFolderSentMail)}
            folders.Items.Add(folder)
            Dim shown = folder
            AddHandler folder.Items.ItemAdd, Sub(item) If shown Is explorer.CurrentFolder Then AddRow(item)
            AddHandler folder.Items.ItemChange, Sub(item) mails.Items.Cast(Of ListViewItem)().Where(Function(row) row.Tag Is item).ToList().ForEach(Sub(row) row.Text = item.Subject)
            AddHandler folder.Items.ItemRemove, Sub() If shown Is explorer.CurrentFolder Then ShowFolder(shown)
        Next
        AddHandler folders.SelectedIndexChanged, Sub() ShowFolder(folders.SelectedItem)

        If ribbonXml <> "" Then Controls.Add(Ribbon(XDocument.Parse(ribbonXml)))
        Controls.Add(StandardBar())
        folders.SelectedIndex = 0
    End Sub

    Private Shared Function ImageOf(ByVal picture As stdole.IPictureDisp) As Image
        Return If(picture Is Nothing, Nothing, Image.FromHbitmap(picture.Handle))
    End Function

    ''' <summary>The Standard command bar: a button for each control; a click raises its Click.</summary>
    Private Function StandardBar() As ToolStrip
        Dim bar As New ToolStrip()
        For Each control In explorer.CommandBars("Standard").Controls.OfType(Of CommandBarButton)()
            If control.BeginGroup Then bar.Items.Add(New ToolStripSeparator())
            Dim button As New ToolStripButton(control.Caption, ImageOf(control.Picture)) With {.ToolTipText = control.TooltipText, .Enabled = control.Enabled}
            Dim clicked = control
            AddHandler button.Click, Sub() clicked.Execute()
            bar.Items.Add(button)
        Next
        Return bar
    End Function

    ''' <summary>
    ''' The add-in's ribbon tab: each group's label, then its buttons and separators. Labels,
    ''' pictures and visibility come from the callbacks that the XML names, called by name with a
    ''' control whose Id is the element's id; a click calls its onAction.
    ''' </summary>
    Private Function Ribbon(ByVal customUI As XDocument) As ToolStrip
        Dim bar As New ToolStrip()
        For Each element In customUI.Descendants().Where(Function(e) e.Name.LocalName = "group" OrElse e.Name.LocalName = "button" OrElse e.Name.LocalName = "separator")
            Dim control As New RibbonControl(element.@id)
            Dim callback = Function(name As String) If(element.Attribute(name) Is Nothing, Nothing, CallByName(addin, element.Attribute(name).Value, CallType.Method, control))
            Dim item As ToolStripItem
            Select Case element.Name.LocalName
                Case "group"
                    item = New ToolStripLabel(CStr(If(callback("getLabel"), element.@label)) & ":")
                Case "separator"
                    item = New ToolStripSeparator()
                Case Else
                    item = New ToolStripButton(CStr(If(callback("getLabel"), element.@label)), ImageOf(callback("getImage")))
                    Dim action = element.@onAction
                    AddHandler item.Click, Sub() CallByName(addin, action, CallType.Method, control)
            End Select
            item.Visible = If(callback("getVisible"), True)
            bar.Items.Add(item)
        Next
        Return bar
    End Function

    Private Sub ShowFolder(ByVal folder As MAPIFolder)
        explorer.CurrentFolder = folder
        explorer.ClearSelection()
        Text = explorer.Caption
        mails.Items.Clear()
        For Each mail In folder.Items
            AddRow(mail)
        Next
    End Sub

    Private Sub AddRow(ByVal mail As MailItem)
        mails.Items.Add(New ListViewItem(mail.Subject) With {.Tag = mail})
    End Sub

    Private Sub SelectMails(ByVal sender As Object, ByVal e As EventArgs)
        explorer.ClearSelection()
        For Each row As ListViewItem In mails.SelectedItems
            explorer.AddToSelection(row.Tag)
        Next
    End Sub

    ''' <summary>Sends each selected mail of the Inbox.</summary>
    Private Sub SendMails(ByVal sender As Object, ByVal e As EventArgs)
        If folders.SelectedIndex <> 0 Then Return
        For Each row In mails.SelectedItems.Cast(Of ListViewItem)().ToList()
            DirectCast(row.Tag, MailItem).Send()
        Next
    End Sub
End Class
