Imports System.IO
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' OutlookExample MAILDIR [ARCHIVEDIR [CONFIG]]: each file in MAILDIR is a mail in the Inbox (first
''' line the subject, the rest the body). With ARCHIVEDIR, the archive client's stand-in files into
''' it, with CONFIG ("flag|format|prefix|", "0|msg||" when not given) as its Outlook configuration.
''' </summary>
Module Program
    <STAThread>
    Function Main(ByVal args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: OutlookExample.exe MAILDIR [ARCHIVEDIR [CONFIG]]")
            Return 2
        End If
        Dim app As New Outlook.Application()
        Dim inbox = app.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox).Items
        For Each mailFile In Directory.GetFiles(args(0)).OrderBy(Function(f) f)
            Dim lines = File.ReadAllLines(mailFile)
            inbox.Add(lines.FirstOrDefault(), String.Join(vbCrLf, lines.Skip(1)))
        Next
        Dim client As ArchiveClient = Nothing
        If args.Length > 1 Then
            client = New ArchiveClient(args(1), If(args.Length > 2, args(2), "0|msg||"))
            client.Start()
        End If

        ' Outlook finds the add-in by its ProgId among the loaded assemblies.
        Reflection.Assembly.Load("VelsaRex")
        Dim addin As Object = CreateObject("VelsaRex.Connect")
        Dim custom As Array = New Object() {}
        addin.OnConnection(app, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, custom)
        addin.OnStartupComplete(custom)
        ' Outlook drops an error that an add-in's button or ribbon callback raises and keeps running.
        AddHandler Windows.Forms.Application.ThreadException, Sub(sender, e) Console.Error.WriteLine(e.Exception)
        Windows.Forms.Application.Run(New ExplorerWindow(app, addin, addin.GetCustomUI("Microsoft.Outlook.Explorer")))

        addin.OnBeginShutdown(custom)
        addin.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, custom)
        If client IsNot Nothing Then client.Stop()
        Return 0
    End Function
End Module
