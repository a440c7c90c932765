' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook): one explorer over the
' Inbox and Sent Items, whose mails live in memory. Outlook itself is not to be had here; its
' window is ExplorerWindow.vb.
Imports System.Collections.Generic
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Outlook
    Public Enum OlDefaultFolders
        olFolderInbox
        olFolderSentMail
    End Enum

    Public Enum OlSaveAsType
        olMSGUnicode
    End Enum

    Public Class Application
        Public Event ItemSend(ByVal Item As Object, ByRef Cancel As Boolean)

        Private ReadOnly mapi As New [NameSpace](Me)
        Public ReadOnly Property Explorers As Explorers

        Public Sub New()
            Explorers = New Explorers(New Explorer(mapi.GetDefaultFolder(OlDefaultFolders.olFolderInbox)))
        End Sub

        ''' <summary>Nothing once the explorer is closed.</summary>
        Public Function ActiveExplorer() As Explorer
            Return Explorers.FirstOrDefault()
        End Function

        ''' <summary>
        ''' The argument is ignored here; Outlook supports only "MAPI".
        ''' </summary>
        Public Function GetNamespace(ByVal Type As String) As [NameSpace]
            Return mapi
        End Function

        ''' <summary>Raises ItemSend; True when no handler cancelled the send.</summary>
        Friend Function RaiseItemSend(ByVal Item As Object) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent ItemSend(Item, cancel)
            Return Not cancel
        End Function
    End Class

    Public Class Explorers
        Inherits ObjectModel.ReadOnlyCollection(Of Explorer)

        Friend Sub New(ByVal explorer As Explorer)
            MyBase.New(New List(Of Explorer) From {explorer})
        End Sub

        Friend Sub Remove(ByVal explorer As Explorer)
            Items.Remove(explorer)
        End Sub
    End Class

    Public Class Explorer
        Public Event SelectionChange()

        Private ReadOnly selected As New List(Of Object)
        Public ReadOnly Property CommandBars As New CommandBars()
        Public Property CurrentFolder As MAPIFolder

        Friend Sub New(ByVal folder As MAPIFolder)
            CurrentFolder = folder
        End Sub

        Public ReadOnly Property Caption As String
            Get
                Return CurrentFolder.Name & " - Outlook"
            End Get
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return New Selection(selected)
            End Get
        End Property

        Public Sub AddToSelection(ByVal Item As Object)
            selected.Add(Item)
            RaiseEvent SelectionChange()
        End Sub

        Public Sub ClearSelection()
            selected.Clear()
            RaiseEvent SelectionChange()
        End Sub

        ''' <summary>Closes the explorer window: Outlook runs on without one.</summary>
        Public Sub Close()
            CurrentFolder.Application.Explorers.Remove(Me)
        End Sub
    End Class

    Public Class [NameSpace]
        Private ReadOnly folders As New Dictionary(Of OlDefaultFolders, MAPIFolder)

        Friend Sub New(ByVal app As Application)
            folders(OlDefaultFolders.olFolderInbox) = New MAPIFolder("Inbox", app)
            folders(OlDefaultFolders.olFolderSentMail) = New MAPIFolder("Sent Items", app)
        End Sub

        Public Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As MAPIFolder
            Return folders(FolderType)
        End Function
    End Class

    Public Class MAPIFolder
        Public ReadOnly Property Name As String
        Public ReadOnly Property Items As Items
        Friend ReadOnly Application As Application

        Friend Sub New(ByVal name As String, ByVal app As Application)
            Me.Name = name
            Application = app
            Items = New Items(Me)
        End Sub
    End Class

    Public Class Items
        Inherits ObjectModel.ReadOnlyCollection(Of MailItem)

        Public Event ItemAdd(ByVal Item As Object)
        Public Event ItemChange(ByVal Item As Object)
        Public Event ItemRemove()

        Private ReadOnly folder As MAPIFolder

        Friend Sub New(ByVal folder As MAPIFolder)
            MyBase.New(New List(Of MailItem))
            Me.folder = folder
        End Sub

        ''' <summary>Puts a new mail into the folder and raises ItemAdd.</summary>
        Public Function Add(ByVal Subject As String, ByVal Body As String) As MailItem
            ' Outlook's Items.Add takes the item's type and raises ItemAdd only once the new item
            ' is saved; this one takes subject and body and adds the mail at once.
            Dim mail As New MailItem(folder) With {.Subject = Subject, .Body = Body}
            MyBase.Items.Add(mail)
            RaiseEvent ItemAdd(mail)
            Return mail
        End Function

        Friend Sub Remove(ByVal mail As MailItem)
            MyBase.Items.Remove(mail)
            RaiseEvent ItemRemove()
        End Sub

        Friend Sub Change(ByVal mail As MailItem)
            RaiseEvent ItemChange(mail)
        End Sub
    End Class

    Public Class Selection
        Private ReadOnly list As List(Of Object)

        Friend Sub New(ByVal items As IEnumerable(Of Object))
            list = New List(Of Object)(items)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        ''' <summary>Counts from 1, as Outlook does.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                Return list(CInt(Index) - 1)
            End Get
        End Property
    End Class

    Public Class MailItem
        Private ReadOnly folder As MAPIFolder

        Friend Sub New(ByVal folder As MAPIFolder)
            Me.folder = folder
        End Sub

        Public Property Subject As String
        Public Property Body As String

        Public ReadOnly Property Parent As Object
            Get
                Return folder
            End Get
        End Property

        ''' <summary>Writes the subject, as the first line, and the body to the file Path.</summary>
        Public Sub SaveAs(ByVal Path As String, Optional ByVal Type As Object = Nothing)
            ' Type is ignored: the file holds plain text, where Outlook writes an .msg file for
            ' olMSGUnicode.
            IO.File.WriteAllText(Path, Subject & vbCrLf & Body)
        End Sub

        ''' <summary>Keeps the changes made to the mail; its folder raises ItemChange.</summary>
        Public Sub Save()
            folder.Items.Change(Me)
        End Sub

        Public Sub Delete()
            folder.Items.Remove(Me)
        End Sub

        ''' <summary>Raises ItemSend; unless that is cancelled, a copy lands in Sent Items.</summary>
        Public Sub Send()
            ' Outlook moves a sent mail out of its folder; here the mail stays where it was and no
            ' ItemRemove is raised.
            If folder.Application.RaiseItemSend(Me) Then
                folder.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderSentMail).Items.Add(Subject, Body)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' These classes have no members here, unlike Outlook's.
    ''' </summary>
    Public Class Inspector
    End Class

    Public Class Inspectors
    End Class

    Public Class PostItem
    End Class

    Public Class ContactItem
    End Class

    Public Class DistListItem
    End Class

    Public Class AppointmentItem
    End Class

    Public Class TaskItem
    End Class

    Public Class JournalItem
    End Class

    Public Class DocumentItem
    End Class
End Namespace
