Imports System.IO
Imports Microsoft.Win32
Imports System.Threading
Imports System.Windows.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' The base of every test: Outlook's part (loading the add-in as Outlook does) and the registry
''' kept as the test found it. The trees under HKCU\Software\JavaSoft and
''' HKCU\Software\OBSALIN Digital, and the files given to KeepFile, are put back after each test.
''' Each test starts with the add-in's three buttons shown.
''' </summary>
Public MustInherit Class AddinTest
    Implements IDisposable

    Public Const ClientKey As String = "HKEY_CURRENT_USER\Software\JavaSoft\Prefs\OBSALIN Digital Office\eloenterprise"
    Public Const MacrosKey As String = "HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros"
    Private Shared ReadOnly Roots As String() = {"Software\JavaSoft", "Software\OBSALIN Digital"}

    Private ReadOnly saved As New Dictionary(Of String, Dictionary(Of String, Object))
    Private ReadOnly keptFiles As New Dictionary(Of String, Byte())
    Private client As ArchiveClient
    Protected ReadOnly ArchiveFolder As String = Path.Combine(Path.GetTempPath(), "VelsaRexArchive" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        For Each root In Roots
            Save(Registry.CurrentUser.OpenSubKey(root), root)
        Next
        For Each name In {"IsVisibleArchiveBtn", "IsVisibleAutotransferBtn", "IsVisibleConfigBtn"}
            SetRegistry(MacrosKey, name, Nothing)
        Next
    End Sub

    Private Sub Save(ByVal key As RegistryKey, ByVal path As String)
        If key Is Nothing Then Return
        saved(path) = key.GetValueNames().ToDictionary(Function(n) n, Function(n) key.GetValue(n))
        For Each subKey In key.GetSubKeyNames()
            Save(key.OpenSubKey(subKey), path & "\" & subKey)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopClient()
        If Directory.Exists(ArchiveFolder) Then Directory.Delete(ArchiveFolder, True)
        For Each kept In keptFiles
            If kept.Value Is Nothing Then File.Delete(kept.Key) Else File.WriteAllBytes(kept.Key, kept.Value)
        Next
        For Each root In Roots
            Registry.CurrentUser.DeleteSubKeyTree(root, False)
        Next
        For Each entry In saved
            Using key = Registry.CurrentUser.CreateSubKey(entry.Key)
                For Each value In entry.Value
                    key.SetValue(value.Key, value.Value)
                Next
            End Using
        Next
    End Sub

    ''' <summary>Sets a registry value, or deletes it when value is Nothing.</summary>
    Protected Shared Sub SetRegistry(ByVal keyName As String, ByVal name As String, ByVal value As String)
        If value IsNot Nothing Then
            Registry.SetValue(keyName, name, value)
        Else
            Using key = Registry.CurrentUser.OpenSubKey(keyName.Substring("HKEY_CURRENT_USER\".Length), True)
                If key IsNot Nothing Then key.DeleteValue(name, False)
            End Using
        End If
    End Sub

    ''' <summary>Has the file put back as it is now after the test, or deleted if there is none.</summary>
    Protected Sub KeepFile(ByVal path As String)
        keptFiles(path) = If(File.Exists(path), File.ReadAllBytes(path), Nothing)
    End Sub

    ''' <summary>Starts the archive client's stand-in, filing into folder (ArchiveFolder when not given).</summary>
    Protected Sub StartClient(ByVal configuration As String, Optional ByVal folder As String = Nothing)
        client = New ArchiveClient(If(folder, ArchiveFolder), configuration)
        client.Start()
    End Sub

    Protected Sub StopClient()
        If client IsNot Nothing Then client.Stop()
        client = Nothing
    End Sub

    Protected Shared Function ClientValue(ByVal name As String) As String
        Return CStr(Registry.GetValue(ClientKey, name, ""))
    End Function

    ''' <summary>Waits until the client is waiting again, once the add-in is done with it.</summary>
    Protected Shared Sub WaitForClient()
        Dim limit = Now.AddSeconds(10)
        While ClientValue("rrc_return") <> "waiting"
            If Now > limit Then Throw New TimeoutException("The client is not waiting")
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>The documents in the archive, in the order they were filed.</summary>
    Protected Function Archived() As String()
        If Not Directory.Exists(ArchiveFolder) Then Return {}
        Return Directory.GetFiles(ArchiveFolder).OrderBy(Function(f) CInt(Path.GetFileNameWithoutExtension(f))).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    ''' <summary>Loads the add-in into app as Outlook does.</summary>
    Protected Shared Function Connect(ByVal app As Outlook.Application) As Object
        Dim addin As Object = CreateObject("VelsaRex.Connect")
        addin.OnConnection(app, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, New Object() {})
        Return addin
    End Function
End Class

''' <summary>
''' Answers each message box that the code under test shows, with the next of the answers given
''' (then OK), and keeps what each one said.
''' </summary>
Public Class MessageBoxes
    Implements IDisposable

    Public ReadOnly Shown As New List(Of String)
    Private ReadOnly answers As Queue(Of DialogResult)
    Private ReadOnly watcher As Thread
    Private running As Boolean = True

    Public Sub New(ByVal ParamArray answers As DialogResult())
        Me.answers = New Queue(Of DialogResult)(answers)
        watcher = New Thread(AddressOf Answer) With {.IsBackground = True}
        watcher.Start()
    End Sub

    Private Sub Answer()
        Dim seen As New HashSet(Of Form)
        While running
            Thread.Sleep(50)
            Dim boxes As List(Of Form)
            Try
                boxes = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible).ToList()
            Catch ex As InvalidOperationException
                Continue While ' the forms changed while they were read
            End Try
            For Each box In boxes
                If Not seen.Add(box) Then Continue For
                ' Mono keeps the message box's text in a private field.
                Dim text = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
                Dim result = If(answers.Count > 0, answers.Dequeue(), DialogResult.OK)
                Shown.Add(CStr(text))
                box.BeginInvoke(Sub() box.DialogResult = result)
            Next
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        running = False
        watcher.Join()
    End Sub
End Class
