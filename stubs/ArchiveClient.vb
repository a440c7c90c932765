' Stand-in for the archive's desktop client, which cannot be had here. It answers the add-in's
' registry handshake: the rrc_* values under HKCU\Software\JavaSoft\Prefs\obsalin digital
' office\eloenterprise. Since the registry under Mono is cached per process, it runs on a
' background thread of the process that hosts the add-in. It files a mail by copying the file the
' add-in saved into its archive folder as a new document.
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32

Public Class ArchiveClient
    Private Const ClientKey As String = "HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise"

    Private ReadOnly archiveFolder As String
    Private ReadOnly configuration As String
    Private worker As Thread
    Private running As Boolean

    ''' <summary>configuration is the client's Outlook configuration, "flag|format|prefix|".</summary>
    Public Sub New(ByVal archiveFolder As String, ByVal configuration As String)
        Me.archiveFolder = archiveFolder
        Me.configuration = configuration
    End Sub

    ''' <summary>Starts waiting for commands.</summary>
    Public Sub Start()
        SetValue("rrc_command", "")
        SetValue("rrc_return", "waiting")
        running = True
        worker = New Thread(AddressOf Poll) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub [Stop]()
        running = False
        worker.Join()
        SetValue("rrc_return", "")
    End Sub

    Private Shared Function GetValue(ByVal name As String) As String
        Return CStr(Registry.GetValue(ClientKey, name, ""))
    End Function

    Private Shared Sub SetValue(ByVal name As String, ByVal value As String)
        Registry.SetValue(ClientKey, name, value)
    End Sub

    ''' <summary>
    ''' Runs each "CallScript" command and answers in rrc_return; once the add-in has cleared
    ''' rrc_return after an answer, it is "waiting" again.
    ''' </summary>
    Private Sub Poll()
        While running
            If GetValue("rrc_command") = "CallScript" Then
                SetValue("rrc_command", "")
                SetValue("rrc_return", CallScript(GetValue("rrc_name")))
            ElseIf GetValue("rrc_return") = "" Then
                SetValue("rrc_return", "waiting")
            End If
            Thread.Sleep(20)
        End While
    End Sub

    Private Function CallScript(ByVal name As String) As String
        Select Case name
            Case "obsalinRegOutlookMacro"
                If GetValue("rrc_param2") = "configuration" Then
                    SetValue("rrc_value", configuration)
                    If GetValue("rrc_param3") <> "nodisplay" Then Console.WriteLine("Archive client, Outlook configuration: " & configuration)
                    Return "ok"
                End If
                Return FileMail(GetValue("rrc_param1"))
            Case "obsalinRegActivateApp"
                Console.WriteLine("Archive client comes to the front: " & GetValue("rrc_param1") & ", " & GetValue("rrc_param2") & ", " & GetValue("rrc_param3"))
                Return "ok"
            Case Else
                Return "error jc.1018 no script " & name
        End Select
    End Function

    ''' <summary>Copies the mail into the archive folder as the next document; rrc_value is its number.</summary>
    Private Function FileMail(ByVal mailFile As String) As String
        Try
            Directory.CreateDirectory(archiveFolder)
            Dim number As Integer = 1
            While File.Exists(Path.Combine(archiveFolder, number & ".msg"))
                number += 1
            End While
            File.Copy(mailFile, Path.Combine(archiveFolder, number & ".msg"))
            SetValue("rrc_value", CStr(number))
            Return "ok"
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            SetValue("rrc_value", "")
            Return "error " & ex.Message
        End Try
    End Function
End Class
