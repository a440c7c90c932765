Imports Microsoft.Office.Core
Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class Outladdin

    Public Const GENERIC_WRITE = &H40000000 
    Public Const GENERIC_READ = &H80000000 
    Private Const INVALID_HANDLE_VALUE As Short = (-1) 
    Private Const OPEN_ALWAYS As Short = 4 
    Private Const FILE_ATTRIBUTE_NORMAL = &H80 
    Public dfile As System.IO.StreamWriter 
    Private fHandle As Integer

    Private sErrorArchiveTransfer, sErrorIntrayTransfer, sErrorSetIndexFieldInIntray, sErrorSetNameInIntray, sErrorSetDateInIntray, _
            sFolderIn, sFolderOut, sUnKnown, OL_ObsalinPostboxTransfer, _
            sCfg_Format, sCfg_Prefix As String
    Private OL_ObsalinArchiveTransfer, OL_TransferMsg, AutoSendDlgCanceled, OL_SaveEmail, sTooMuchSelected, sOL_NoCdoInstalled, _
            OL_ObsalinSearch, AutomaticTransfer, sSelectedEntries As String
    Private bDebugMode As Boolean
    ''' <summary>
    ''' Filled by ReadConfig from the client's rrc_value and kept until the next successful read.
    ''' </summary>
    Private Cfg_Flag As Long
    Private Cfg_OutlDelete As Boolean
    Private Cfg_OutlAutoSave As Boolean
    ''' <summary>
    ''' True means ReadConfig has to ask the client again. It is cleared after a successful read.
    ''' </summary>
    Private bCheckConfig As Boolean 

    Private WithEvents objOutlook As Outlook.Application 
    Private WithEvents objNS As Outlook.NameSpace 
    Private WithEvents objExpl As Outlook.Explorer 
    Private WithEvents colExpl As Outlook.Explorers 
    Private WithEvents objInsp As Outlook.Inspector 
    Private WithEvents colInsp As Outlook.Inspectors 
    Private WithEvents objMailItem As Outlook.MailItem 
    Private WithEvents objMailItems As Outlook.Items 
    Private WithEvents objPostItem As Outlook.PostItem 
    Private WithEvents objContactItem As Outlook.ContactItem 
    Private WithEvents objDistListItem As Outlook.DistListItem 
    Private WithEvents objApptItem As Outlook.AppointmentItem 
    Private WithEvents objTaskItem As Outlook.TaskItem 
    Private WithEvents objJournalItem As Outlook.JournalItem 
    Private WithEvents objDocumentItem As Outlook.DocumentItem
 
    Public Sub test()
        MsgBox("Button gedrückt")
    End Sub

    Private gstrProgID As String 
    Private WithEvents myOutl As Outlook.Explorer 
    Private WithEvents myExplorers As Outlook.Explorers 
    Private OutlookApplication_definst As Outlook.Application

    Private Structure OSVERSIONINFO
        Public dwOSVersionInfoSize As Integer
        Public dwMajorVersion As Integer
        Public dwMinorVersion As Integer
        Public dwBuildNumber As Integer
        Public dwPlatformID As Integer
        ''' <summary>
        ''' 128 characters match the fixed CSD buffer of the ANSI OSVERSIONINFO. dwOSVersionInfoSize
        ''' has to hold the structure size before GetVersionEx is called.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128), VBFixedString(128)> Public szCSDVersion() As Char
    End Structure

    Private Structure SYSTEMTIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure

    Private Declare Function GetVersionEx Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVERSIONINFO) As Integer
    Private Declare Function ShellExecute Lib "Shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Private Declare Sub GetLocalTime Lib "kernel32.dll" (ByRef lpSystemTime As SYSTEMTIME)
    Private Declare Function GetLastError Lib "kernel32.dll" () As Integer
    Private Declare Function MessageBoxA Lib "user32" (ByVal hWnd As Integer, ByVal lpstr1 As String, ByVal lpStr2 As String, ByVal lpdwType As Integer) As Short
    Public Declare Function SetWindowPos Lib "user32" (ByVal hWnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    Private Declare Function GetVersion Lib "kernel32" () As Integer
    Private Declare Function SetSystemParametersInfoA Lib "user32" Alias "SystemParametersInfoA" (ByVal UiAction As Integer, ByVal UiParam As Integer, ByVal pvParam As Integer, ByVal flag As Integer) As Boolean
    Private Declare Function GetSystemParametersInfoA Lib "user32" Alias "SystemParametersInfoA" (ByVal UiAction As Integer, ByVal UiParam As Integer, ByRef pvParam As Integer, ByVal flag As Integer) As Boolean
    Public Declare Function GetProfileString Lib "kernel32" Alias "GetProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer) As Integer
    Private Declare Function GetPrivateProfileStringA Lib "kernel32" (ByVal lpIniSectionName As String, ByVal lpIniKeyName As String, ByVal lpIniDefault As String, ByVal lpIniReturnedString As String, ByVal nSize As Integer, ByVal lpIniFileName As String) As Integer
    Private Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Private Declare Function FlushFileBuffers Lib "kernel32" (ByVal hFile As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Function WriteFile Lib "kernel32" (ByVal hFile As Integer, ByRef lpBuffer As Integer, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
    Private Declare Function OBSALINRegOpenKey Lib "advapi32" Alias "RegOpenKeyA" (ByVal hKey As Integer, ByVal lpszSubKey As String, ByRef phkResult As Integer) As Integer
    Private Declare Function OBSALINRegCloseKey Lib "advapi32.dll" Alias "RegCloseKey" (ByVal hKey As Integer) As Integer
    Private Declare Function OBSALINRegQueryValueEx Lib "advapi32" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpszValueName As String, ByVal dwReserved As Integer, ByRef lpdwType As Integer, ByRef lpbData As Integer, ByRef cbData As Integer) As Integer

    Private Sub myOutl_SelectionChange() Handles myOutl.SelectionChange

    End Sub

    ''' <summary>
    ''' The buttons were added as temporary controls, so Outlook drops them itself. If other
    ''' explorers are still open, objExpl moves to the active one. The log file is closed last,
    ''' after the final debug lines.
    ''' </summary>
    Sub uninit(ByVal app As Microsoft.Office.Interop.Outlook.Application)

        Dim cmdBar As CommandBars 
        Dim btn As CommandBarControl

        Dim i As String
        Dim minilog As Long 

        If bDebugMode Then dfile.WriteLine("In function UnInitHandler") 

        ' Wenn es noch ein geöffnetes Outlook gibt, neues ActiveExplorer definieren
        ' ansonsten closevariablen
        If objOutlook.Explorers.Count >= 1 Then
            objExpl = objOutlook.ActiveExplorer
        Else
            If bDebugMode Then dfile.WriteLine("Set objExpl = Nothing")
            objExpl = Nothing
        End If

        If bDebugMode Then dfile.WriteLine("Set objNS = Nothing") 
        objNS = Nothing 
        ' Sent Items stops calling objMailItems_ItemAdd; init hands it on again at the next load.
        objMailItems = Nothing

        If bDebugMode Then dfile.WriteLine("End function UnInitHandler, debug finished") 

        ' closing down
        If bDebugMode Then dfile.WriteLine("Uninit application") 

        If bDebugMode Then dfile.WriteLine("Close log file") 
        If dfile IsNot Nothing Then dfile.Close() 

    End Sub

    ''' <summary>
    ''' Binds the Outlook objects, optionally opens the log, and loads the texts. bCheckConfig is
    ''' set so the first transfer fetches the configuration from the client.
    ''' </summary>
    Sub init(ByVal app As Object)
        Dim Ini As String
        Dim sTmp As String
        Dim sLang As String

        ' Start the addin, set the handles
        objOutlook = app
        objExpl = objOutlook.ActiveExplorer
        objNS = objOutlook.GetNamespace("MAPI")
        ' ItemAdd on the Sent Items collection drives automatic filing of sent mails. Holding the
        ' collection in a WithEvents field keeps it referenced, so the event keeps firing.
        objMailItems = objNS.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Items
        bCheckConfig = True

        ' Check if debugging should be done and if a logfile should be created and
        ' where it should be written
        bDebugMode = False
        Ini = GetIniFilePath()
        ' Debug=1 in the [System] section of language.ini turns on logging.
        If OBSALINGetIniEntry(Ini, "System", "Debug", "0") = "1" Then
            ' open file for writes
            sTmp = System.IO.Path.GetTempPath + "ObsalinAddinJC.log"

            sLang = ObsalinGetMacroLanguageJC()
            MsgBox(OBSALINGetIniEntry1(Ini, sLang, "DebugMode", "Note:" & vbNewLine & vbNewLine & "Debug mode, log file name: %s", sTmp), , "OBSALIN Message")

            ' True appends to an existing log instead of replacing it. AutoFlush below writes
            ' every line at once.
            dfile = My.Computer.FileSystem.OpenTextFileWriter(sTmp, True)
            dfile.AutoFlush = True   ' auto-flush the buffer
            dfile.WriteLine("OpenTmpFile: " & sTmp)
            bDebugMode = True
        End If

        ' Ueberpruefen, ob in der Registry ein "export in archive after saving" hinterlegt ist

            'New Stuff für AutoSave Button
        sTmp = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "Outlook_SaveSentMail", "0"), string)
        ' Anything other than "1", including a missing value, leaves autosave off until ReadConfig
        ' reads the client's flag.
        If sTmp = "1" Then
                Cfg_OutlAutoSave = true
          Else
                Cfg_OutlAutoSave = false
        End If

        ' New Stuff for Menu Item German/English
        ReadIni()

End Sub

    ''' <summary>
    ''' The button handlers pass the mode to ObsalinArchiveJC: 1 for archive, 2 for postbox, 3 for
    ''' autosave. A negative result leads to no further action.
    ''' </summary>
    Sub objAutoSaveButton_Click(ByRef CancelDefault As Boolean)

    ' Neue Automatisierung
    If ObsalinArchiveJC(3) < 0 Then
        ' Unclarified state
    End If

    End Sub

    Sub objPostboxButton_Click(ByRef CancelDefault As Boolean)

    If ObsalinArchiveJC(2) < 0 Then
        ' Unclarified state
    End If
    End Sub

    Sub objCBButton_Click(ByRef CancelDefault As Boolean)

        If ObsalinArchiveJC(1) < 0 Then
            ' Unclarified state
        End If
    End Sub

    ''' <summary>
    ''' Forces a fresh read and shows the configuration in the client.
    ''' </summary>
    Sub objConfigButton_Click(ByRef CancelDefault As Boolean)
        bCheckConfig = True
        ReadConfig (true)
    End Sub

    Sub objSearchButton_Click(ByRef CancelDefault As Boolean)
    End Sub

    ''' <summary>
    ''' Reads one ini value into a 1024-character buffer and cuts it at the first NUL. sDefault is
    ''' returned when the key is missing or empty, because nothing is copied then and the count is
    ''' 0. Literal "\n" is turned into a line break, in ini text and defaults alike. Values longer
    ''' than the buffer come back cut.
    ''' </summary>
    Function OBSALINGetIniEntry(ByVal IniFile As String, ByVal IniSection As String, ByVal IniKey As String, ByVal sDefault As String) As String

        Dim ze As String = Space(1024)
        Dim erg As String 
        Dim pos As Integer

        If Kernel32.GetPrivateProfileStringA(IniSection, IniKey, "", ze, Len(ze), IniFile) > 0 Then
            erg = Trim(Left(ze, InStr(ze, Chr(0)) - 1))
        Else
            erg = sDefault
        End If

        erg = Replace(erg, "\n", vbNewLine)

        Return (erg)

    End Function

    ''' <summary>
    ''' Works like OBSALINGetIniEntry, but replaces the first "%s" with sParam1, and only the first.
    ''' For example, "Error %s here" with "7": pos is 7, Left gives "Error ", Right(13 - 8) gives "
    ''' here", and the result is "Error 7 here". Line breaks are converted after the insert, so a
    ''' literal "\n" inside sParam1 also becomes a line break.
    ''' </summary>
    Function OBSALINGetIniEntry1(ByVal IniFile As String, ByVal IniSection As String, ByVal IniKey As String, ByVal sDefault As String, ByVal sParam1 As String) As String

        Dim ze As String = Space(1024)
        Dim erg As String
        Dim temp As String 
        Dim pos, pos2 As Integer

        If Kernel32.GetPrivateProfileStringA(IniSection, IniKey, "", ze, Len(ze), IniFile) > 0 Then
            temp = Trim(Left(ze, InStr(ze, Chr(0)) - 1))
        Else
            temp = sDefault
        End If

        ' Ersten %-Platzhalter suchen
        pos = InStr(1, temp, "%s")

        ' Platzhalter durch Text sParam1 ersetzen
        erg = Nothing
        If pos > 0 Then erg = Left(temp, pos - 1) Else Return Replace(temp, "\n", vbNewLine)
        erg = erg + sParam1
        erg = erg + Right(temp, Len(temp) - (pos + 1))

        erg = Replace(erg, "\n", vbNewLine)

        Return (erg)

    End Function

    Private Sub objOutlook_ItemSend(ByVal Item As Object, ByRef Cancel As Boolean) Handles objOutlook.ItemSend
 
    End Sub

    ' Read INI file and check language    
    Private Function ReadIni() As Integer

        Dim Ini As String
        Dim sLang As String

        If bDebugMode Then dfile.WriteLine("Start function ReadIni")

        ' Get macro language
        sLang = ObsalinGetMacroLanguageJC()
        If bDebugMode Then dfile.WriteLine("ObsalinGetMacroLanguageJC=" & sLang)

        ' Get INI File Path
        Ini = GetIniFilePath()
        If bDebugMode Then dfile.WriteLine("sIni=" & Ini)

        OL_ObsalinArchiveTransfer = OBSALINGetIniEntry(Ini, sLang, "ArchiveTransfer", "OBSALIN Archivtransfer") 
        OL_TransferMsg = OBSALINGetIniEntry(Ini, sLang, "TransferMsg", "Übertragung der ausgewählten Emails ins OBSALIN Archiv") 
        AutoSendDlgCanceled = OBSALINGetIniEntry(Ini, sLang, "TxtCancel", "Abbruch") 
        OL_SaveEmail = OBSALINGetIniEntry(Ini, sLang, "OL_SaveEmail", "EMail speichern:") 
        sErrorArchiveTransfer = OBSALINGetIniEntry(Ini, sLang, "ErrorArchiveTransfer", "Fehler bei der Ablage ins Archiv.") 
        sErrorIntrayTransfer = OBSALINGetIniEntry(Ini, sLang, "ErrorIntrayTransfer", "Fehler bei der Ablage in die Postbox.") 
        sErrorSetIndexFieldInIntray = OBSALINGetIniEntry(Ini, sLang, "ErrorSetIndexFieldInIntray", "Fehler beim Beschreiben eines Indexfeldes in der Postbox.") 
        sErrorSetNameInIntray = OBSALINGetIniEntry(Ini, sLang, "ErrorSetNameInIntray", "Fehler bei der Zuweisung der Kurzbezeichnung in der Postbox.") 
        sErrorSetDateInIntray = OBSALINGetIniEntry(Ini, sLang, "ErrorSetDateInIntray", "Fehler beim Setzen des Datums in der Postbox.") 
        sFolderIn = OBSALINGetIniEntry(Ini, sLang, "FolderIn", "") 
        sFolderOut = OBSALINGetIniEntry(Ini, sLang, "FolderOut", "") 
        sTooMuchSelected = OBSALINGetIniEntry(Ini, sLang, "TooMuchSelected", "Ungültige Selektion, eventuell wurde die maximale Anzahl von selektierten Einträgen (200) überschritten. Bitte verkleinern Sie die Selektion und versuchen Sie die Übertragung erneut.") 
        sOL_NoCdoInstalled = OBSALINGetIniEntry(Ini, sLang, "NoCdoInstalled", "CDO (Collaboration Data Objects) muß installiert sein um die Präfix-Option nutzen zu können (Windows-Systemsteuerung: Software, Microsoft Office..., Features hinzufügen, Outlook). Ab Outlook 2007 ist dies nicht mehr Bestandteil der CD und muß von der Microsoft Homepage runtergeladen werden. Outlook muß nach einer Installation beendet und wieder gestartet werden.") 
        OL_ObsalinSearch = OBSALINGetIniEntry(Ini, sLang, "SearchTitle", "OBSALIN Volltextsuche") 
        AutomaticTransfer = OBSALINGetIniEntry(Ini, sLang, "AutomaticTransfer", "Automatisierte Archivablage") 
        OL_ObsalinPostboxTransfer = OBSALINGetIniEntry(Ini, sLang, "PostboxTransfer", "OBSALIN Postboxablage") 
        sUnKnown = OBSALINGetIniEntry(Ini, sLang, "UnKnown", "<unbekannt>") 

        If bDebugMode Then dfile.WriteLine("End function ReadIni") 

        Return (1)

    End Function

    ' Read macro language from registry
    Function ObsalinGetMacroLanguage() As String

        ' The lookup order is HKCU, HKLM, then Wow6432Node, with GERMAN when all three are empty.
        ' The value is returned without mapping.
        Dim STmp As String

        If bDebugMode Then dfile.WriteLine("In function ObsalinGetMacroLanguage, try to read HKCU\Software\OBSALIN Digital\Macros\Language")

        ' Read language
        STmp = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "Language", ""), string)

        ' If no entry in HKCU, check the HKLM
        If STmp = "" Then
            If bDebugMode Then dfile.WriteLine("STmp = NoRegistryEntry, try to read HKLM")

            ' Read language
            STmp = CType(Microsoft.Win32.registry.GetValue("HKEY_LOCAL_MACHINE\Software\OBSALIN Digital\Macros", "Language", ""), string)

            ' If no entry in HKLM, try 64-Bit
            If STmp = "" Then
                If bDebugMode Then dfile.WriteLine("STmp = NoRegistryEntry, try to read 32-bit entry on 64-bit system")

                ' Read language
                STmp = CType(Microsoft.Win32.registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\OBSALIN Digital\Macros", "Language", ""), string)

                ' Nothing worked
                If STmp = "" Then
                    If bDebugMode Then dfile.WriteLine("NoRegistryEntry, language = GERMAN")
                    STmp = "GERMAN"
                End If
            End If
        End If

        If bDebugMode Then dfile.WriteLine("Exit function, ObsalinGetMacroLanguage = " & STmp)

        Return STmp

    End Function

    ''' <summary>
    ''' Returns the string value of RegString under SubKey in HKCU or HKLM; no other hive is read.
    ''' key is the hive, RegistryHive.CurrentUser or RegistryHive.LocalMachine. A missing key or
    ''' value gives "NoRegistryEntry", which callers test for.
    ''' </summary>
    Function ObsalinReadRegistry(ByVal key As Long, ByVal SubKey As String, ByVal RegString As String) As String
        Dim STmp As String
        Dim value As Object = Nothing

        ObsalinReadRegistry = "NoRegistryEntry"

        If key = Microsoft.Win32.RegistryHive.CurrentUser Then
            STmp = "HKEY_CURRENT_USER\" + SubKey
            value = Microsoft.Win32.registry.GetValue(STmp, RegString, Nothing)
        ElseIf key = Microsoft.Win32.RegistryHive.LocalMachine Then
            STmp = "HKEY_LOCAL_MACHINE\" + SubKey
            value = Microsoft.Win32.registry.GetValue(STmp, RegString, Nothing)
        End If

        If value Is Nothing Then
            ObsalinReadRegistry = "NoRegistryEntry"
        Else
            ObsalinReadRegistry = CType(value, String)
        End If

    End Function

    ' Read macro language from registry JavaClient
    Function ObsalinGetMacroLanguageJC() As String

        ' Looks in HKCU first, then HKLM, then the 32-bit view under Wow6432Node. A missing value
        ' gives ENGLISH. A code not listed is returned as read and then used as the ini section
        ' name as it stands. GetPrivateProfileString ignores case in section names, so "Dutch"
        ' matches a [DUTCH] section.
        Dim treffer As String
        Dim strgreturn As String

        treffer = ObsalinReadRegistry(Microsoft.Win32.RegistryHive.CurrentUser, "Software\JavaSoft\Prefs\OBSALIN Digital Office\eloenterprise", "language")

        If treffer = "NoRegistryEntry" Then
            treffer = ObsalinReadRegistry(Microsoft.Win32.RegistryHive.LocalMachine, "Software\JavaSoft\Prefs\OBSALIN Digital Office\eloenterprise", "language")

            If treffer = "NoRegistryEntry" Then
                treffer = ObsalinReadRegistry(Microsoft.Win32.RegistryHive.LocalMachine, "Software\Wow6432Node\JavaSoft\Prefs\OBSALIN Digital Office\eloenterprise", "language")
            End If
        End If

        strgreturn = treffer
        If strgreturn = "NoRegistryEntry" Then
            treffer = "ENGLISH"
        ElseIf strgreturn = "de" Then
            treffer = "GERMAN"
        ElseIf strgreturn = "en" Then
            treffer = "ENGLISH"
        ElseIf strgreturn = "fr" Then
            treffer = "FRENCH"
        ElseIf strgreturn = "cs" Then
            treffer = "CZECH"
        ElseIf strgreturn = "da" Then
            treffer = "DANISH"
        ElseIf strgreturn = "pl" Then
            treffer = "POLISH"
        ElseIf strgreturn = "it" Then
            treffer = "ITALIAN"
        ElseIf strgreturn = "nl" Then
            treffer = "Dutch"
        End If

        ObsalinGetMacroLanguageJC = treffer

    End Function

    ' Get path and name of ini file
    Function GetIniFilePath() As String

        ' language.ini lies beside the add-in dll
        GetIniFilePath = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\language.ini"

    End Function

    ''' <summary>
    ''' Files the current Explorer selection one item at a time through the client's registry
    ''' handshake. For each item it saves the mail to the temp .msg file, writes the parameters and
    ''' rrc_name, then rrc_command, and polls rrc_return. Nothing is done when objExpl is Nothing.
    ''' </summary>
    Function ObsalinArchiveJC(ByRef Mode As Integer) As Integer

        Dim i, RetCode, Dummy As Integer 
        Dim MsgReturnValue As Long 
        Dim Counter As Integer 

        Dim TempFolder, TempFileName, STmp, rrc_return, rrc_value, sLange, sIni, sPopup As String
        Dim objItem As Object
        Dim objMyOl As Outlook.Selection
        Dim bObjOl As Boolean

        ' begin jc
        Const CfgMaxEntries As Integer = 200 

        If bDebugMode Then dfile.WriteLine("Start function ObsalinArchiveJC") 

        ' Get macro language
        sLange = ObsalinGetMacroLanguageJC()

        If bDebugMode Then dfile.WriteLine("sLang=" & sLange)

        ' Get INI File Path
        sIni = GetIniFilePath()

        If bDebugMode Then dfile.WriteLine("sIni=C" & sIni) 

            On Error GoTo 0

            ' Holen TEMP path + setzen Tempdateiname    
            TempFolder = New String(Chr(0), 255)
            ' GetTempPathA returns a path ending in a backslash, so the file name is appended
            ' directly. Passing 250 for the 255-character buffer leaves room for the terminating
            ' NUL, and the text is cut at the first NUL.
            GetTempPathA(250, TempFolder)
            TempFolder = Left(TempFolder, InStr(TempFolder, Chr(0)) - 1)
            If bDebugMode Then dfile.WriteLine("TempFolder=" & TempFolder) 

            TempFileName = TempFolder & "OutlookItem.msg"
            If bDebugMode Then dfile.WriteLine("TempFileName=" & TempFileName)

            ' Prüfe, ob der Wert existiert, ob etwas im
            ' explorer überhaupt markiert worden ist.
            ' Explorer ist kein Datentyp -> Nothing-Test macht Sinn
            If TypeName(objExpl) <> "Nothing" Then

                ' Hole die Objekte, die ausgewählt wurden
                If bDebugMode Then dfile.WriteLine("Get selection from Outlook explorer")

                objMyOl = objExpl.Selection

                ' Prüfe, ob etwas überhaupt gefunden wurde
                If objMyOl Is Nothing Then 

                    If bDebugMode Then dfile.WriteLine("Error get selection from " & _
                        "Outlook explorer, to much selected?") 

                    ' To much selected
                    MsgBox(sTooMuchSelected, , "OBSALIN")
                    ' -2 and -3 are the only negative results. Every other exit, including a
                    ' finished run or a busy or absent client, returns 0, and the button handlers
                    ' test only for < 0.
                    ObsalinArchiveJC = -2
                    If bDebugMode Then dfile.WriteLine("Return with error -2, exit function")

                    Exit Function
                End If

                ' Prüfen, ob die Maximalmenge von 200 Einträgen an Selektierung überschritten wurde.
                If objMyOl.Count > CfgMaxEntries Then 

                    If bDebugMode Then dfile.WriteLine("Selection Count > 200 -> exit function with -3")

                    ' To much selected
                    MsgBox(sTooMuchSelected & vbNewLine & vbNewLine & sSelectedEntries & " " & Str(objMyOl.Count), , "OBSALIN")
                    ObsalinArchiveJC = -3
                    Exit Function
                End If

                ' Only work wenn the Java Client is running
                rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string)
                ' An empty rrc_return is taken to mean the client is not running. Any value other
                ' than "waiting" means it is busy, and no item is touched.
                If rrc_return = "" Then
                    MsgBox(OBSALINGetIniEntry(sIni, sLange, "RestartJavaClient", "Please start the Java Client and click the button again."), , "OBSALIN Transfer")
                    Exit Function
                End If

                ' OBSALIN client muss auf Sonderfall "waiting" stehen
                rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string) 
                If rrc_return <> "waiting" Then
                    MsgBox(OBSALINGetIniEntry(sIni, sLange, "ELOisBusy", "The OBSALIN client is busy."), MsgBoxStyle.Information, "OBSALIN Transfer")
                    Exit Function
                End If

                ' Read configuration
                ReadConfig(False)

                ' Variable bObjOL = true, falls der Ordner gleich "gesendete Objekte" ist
                ' und für Amis wird weiterhin unterstützt, falls sie "Sent item" benutzen
                bObjOl = False
                ' Item(1) is read only for a non-empty selection. Only the first item's folder is
                ' checked, and it is compared by display name with the default Sent Items folder, so
                ' the result applies to every item in the run.
                If objMyOl.Count > 0 AndAlso objNS.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Name = objMyOl.Item(1).Parent.Name Then bObjOl = True

                If bDebugMode Then dfile.WriteLine("Get selected items now")

                ' Element der Selection nach und nach bearbeiten
                For i = 1 To objMyOl.Count


                    ' Fetching an item is trapped on its own. On failure the user is told the
                    ' position, and the loop goes on with the next item through Weiter.
                    On Error Resume Next
                    Err.Clear()

                    objItem = objMyOl.Item(i)

                    ' Error handling if no mail could be retrieved from the selection
                    If Err.Number <> 0 Then
                        MsgBox(OBSALINGetIniEntry1(sIni, sLange, "SelectionError", "Error selecting object %s in the selection", Str(i)), , "OBSALIN Transfer")
                        Err.Clear()
                        On Error GoTo 0
                        GoTo Weiter
                    End If

                    ' From here errors are raised again. Items that are not MailItem are passed
                    ' over but still reach the rrc_return reset after the End If.
                    On Error GoTo 0

                    ' Nur MailItems berücksichtigen --> alles andere ist Sch...
                    If TypeName(objItem) = "MailItem" Then

                        ' Jede E-Mail als .msg-Datei vorbereiten            

                        If bDebugMode Then dfile.WriteLine("Try to save as: " & TempFileName)
                        ' One fixed file name serves every item, so the file from the previous
                        ' mail is deleted before SaveAs. The second Dir check stops the whole run
                        ' if the file is still there.
                        If Dir(TempFileName) <> "" Then Kill(TempFileName)
                        If Dir(TempFileName) <> "" Then
                            MsgBox(OBSALINGetIniEntry(sIni, sLange, "ErrorFileOverwrite", "Error while filing. The existing file could not be overwritten."), , "OBSALIN Transfer")
                            Exit Function
                        End If

                        ' Falls OL-Präfix konfiguriert ist, diesen bei der Ablage abziehen
                        If Len(sCfg_Prefix) > 0 Then
                            STmp = objItem.Subject
                            ' Subjects that already begin with the prefix are skipped, since a
                            ' filed mail gets that prefix in front of its subject. The subject has
                            ' to be longer than the prefix: with prefix "[A]", "[A] Offer" is
                            ' skipped but a subject of just "[A]" is not. The skip goes to Weiter,
                            ' so rrc_return is not reset for that item.
                            If Len(STmp) > Len(sCfg_Prefix) Then
                                If Left(STmp, Len(sCfg_Prefix)) = sCfg_Prefix Then
                                    GoTo Weiter
                                End If
                            End If
                        End If

                        ' Falls der Versand fehlerhaft, die Selektion aufheben
                        On Error Resume Next
                        Err.Clear()

                        ' If saving fails, the user is told and the item is skipped through
                        ' Weiter. No registry values are written for it.
                        objItem.SaveAs(TempFileName, Outlook.OlSaveAsType.olMSGUnicode)

                        If Err.Number <> 0 Then
                            MsgBox(OBSALINGetIniEntry1(sIni, sLange, "ErrorSaveMail", "Error while saving as file from e-mail '%s'.", objItem.Subject.ToString), , "OBSALIN Transfer")
                            Err.Clear()
                            On Error GoTo 0
                            GoTo Weiter
                        End If

                        On Error GoTo 0

                        ' Ausgewählten Eintrag in die Registry eintragen. rrc_param2 = MODE_ARCHIVE 
                        Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param1", TempFileName) 
                        ' Mode 3 is sent as "autosave". Modes 1 and 2 are both sent as "archive".
                        If Mode = 3 Then
                            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param2", "autosave") 
                        Else
                            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param2", "archive")
                        End If

                        If bObjOl = True Then
                            ' Gesendete Nachrichten aus dem geöffneten Ordner nun also mit Markierung
                            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param3", "folderSentMail") 
                        Else
                            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param3", "")
                        End If

                        ' Post-ID aus Outlook. Diese aufsteigend; zulässig sind 1-999999.
                        Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param4", LTrim(Str(i)))

                        ' Starten der Aktion:
                        Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_name", "obsalinRegOutlookMacro") 
                        ' rrc_command is written last, after rrc_param1 to rrc_param4 and
                        ' rrc_name, so all parameters are in place once the command appears.
                        ' rrc_param4 is the item's position in the selection. LTrim removes the
                        ' leading space that Str gives positive numbers, so item 3 is sent as "3",
                        ' not " 3".
                        Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_command", "CallScript") 

                        ' Hier muss nun abgefragt werden ob die Mail schon im Client verarbeitet wurde,
                        ' da doch die Zeitspanne je nach Ausstattung groesser ist als ein einfaches Sleep.
                        ' Wichtig ist, dass der OBSALIN-Client funktioniert, da er die Mail sofort verarbeiten muss, ohne dass dazu ein Dialog
                        ' erscheint.

                        Dim wartedialog As Long 
                        Dim counter1 As Integer 
                        counter1 = 0

                        Do
                            rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string)

                            ' The wait ends on "ok" or on any value starting with "error".
                            ' Anything else, including "waiting" or an empty value, keeps polling.
                            ' The user is asked only after 600 rounds of 100 ms, about a minute
                            ' plus DoEvents time.
                            If rrc_return <> "ok" And Not Left(rrc_return, 5) = "error" Then
                                ' Erneut auf OBSALIN-Client warten (=auf waiting stehen)
                                If counter1 = 600 Then
                                    wartedialog = (MsgBox(OBSALINGetIniEntry(sIni, sLange, "WaitForMail", "E-mail filing has not finished. Do you want to keep waiting?"), vbYesNo, "OBSALIN Transfer"))
                                    ' On No, rrc_return is read once more
                                    ' because the client may have finished while the dialog was
                                    ' open. Only if it still has not finished is it forced back to
                                    ' "waiting", and the transfer stops without filing the
                                    ' remaining items. Otherwise counter1 is reset and the next
                                    ' round reads the final result.
                                    If wartedialog = vbNo Then

                                        ' Client setzen auf startklar für neue Mail
                                        rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string)
                                        If rrc_return <> "ok" And Not Left(rrc_return, 5) = "error" Then
                                            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", "waiting")
                                            ' Return nach abbrechen
                                            Exit Function
                                        End If
                                        counter1 = 0
                                    Else
                                        counter1 = 0
                                    End If
                                End If

                                System.Threading.Thread.Sleep(100)
                                counter1 = counter1 + 1
                                Windows.Forms.Application.DoEvents()
                            Else
                                Exit Do
                            End If
                        Loop

                        'Zurücklesen des RetCodes
                        rrc_value = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_value", ""), string)

                        ' Erfolgreiches Archiv =rrc_return = ok
                        If rrc_return = "ok" Then

                            ' Check if value <> 0 (0 = canceled by user)
                            If rrc_value <> "0" Then

                                ' Ggf. Löschen wenn in Ix-Konfig zugelassen
                                If Cfg_OutlDelete Then objItem.Delete()

                                ' Ggf. Mail "editieren" und Text nach Subject schreiben; 
                                If Len(sCfg_Prefix) > 0 And Not Cfg_OutlDelete Then
                                    ' The prefix is added only when the client returned ok and
                                    ' rrc_value is not "0", and only if the item was not deleted.
                                    ' The new subject is "<prefix> <old subject>", which the
                                    ' prefix check above skips on a later run.
                                    objItem.Subject = sCfg_Prefix & " " & objItem.Subject.ToString
                                    objItem.Save()
                                End If
                            End If
                        Else
                            MsgBox(OBSALINGetIniEntry1(sIni, sLange, "ErrorTransferToArchive", "Error filing to the archive, return value = %s", rrc_value), , "OBSALIN Transfer")
                        End If
                    End If

                    ' Send complete ... ready for the next jump
                    Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", "") 

' Weiter comes after the rrc_return reset. Items that could not be fetched or saved, or already
' carry the prefix, leave rrc_return as it was.
Weiter:
                Next
                On Error GoTo 0

                ' Send transfer complete to Java Client ... ready for the next jump
                Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param1", objOutlook.ActiveExplorer.Caption) 
                ' After the loop, the client gets an obsalinRegActivateApp command with the
                ' explorer caption in rrc_param1. rrc_command is again written last.
                Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param2", "outlook") 
                If Mode = 3 Then
                    Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param3", "autosave") 
                Else
                    Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param3", "archive") 
                End If

                Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_name", "obsalinRegActivateApp") 
                Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_command", "CallScript") 

                System.Threading.Thread.Sleep(50)

                ' Hier muss nun abgefragt werden ob die Anweisung ausgelesen wurde,
                ' da doch die Zeitspanne je nach Ausstattung groesser ist als ein einfaches Sleep.
                ' Wichtig ist, dass der OBSALIN-Client funktioniert, da er die Anweisung sofort ausführt

                Dim counter2 As Integer 
                Dim wartedialog2 As Long 
                counter2 = 0

                Do
                    rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string)

                    If rrc_return <> "ok" And Not Left(rrc_return, 5) = "error" Then
                        If counter2 = 600 Then
                            wartedialog2 = (MsgBox(OBSALINGetIniEntry(sIni, sLange, "WaitForMail", "E-mail filing has not finished. Do you want to keep waiting?"), vbYesNo, "OBSALIN Transfer"))
                            ' No returns at once and leaves rrc_return as the client wrote it.
                            If wartedialog2 = vbNo Then
                                Exit Function 
                            Else
                                counter2 = 0
                            End If
                        End If

                        System.Threading.Thread.Sleep(100)
                        counter2 = counter2 + 1
                        Windows.Forms.Application.DoEvents()
                    Else
                        Exit Do
                    End If
                Loop

                Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", "")

                If bDebugMode Then dfile.WriteLine("End function ObsalinArchiveJC") 

            End If

            ' End jc

    End Function

    ''' <summary>
    ''' Asks the client for the filing configuration through the registry handshake and stores flag,
    ''' format and prefix in fields. It runs only while bCheckConfig is True. init and the
    ''' configuration button set it, and a successful read clears it, so later transfers reuse the
    ''' stored values. The return value is never set, so it is always 0.
    ''' </summary>
    Function ReadConfig(ByVal isVisible As Boolean) As Integer

        Dim sFlag, Buffer As String
        Dim i, wartedialog As Integer 
        Dim StartPos1, StartPos2 As Integer
        Dim counter As Integer 
        Dim DEBUGSTR As String
        Dim IniFile As String
        Dim rrc_return, rrc_value As String

        Dim sLang As String
        Dim sIni As String

        ' Error handling
        On Error GoTo 0

        If bCheckConfig = False Then Exit Function

        ' Get macro language
        sLang = ObsalinGetMacroLanguageJC()

        ' Get INI File Path
        sIni = GetIniFilePath()

        Err.Clear()
        ' Warte, daß OBSALIN frei ist
        rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string)

        ' Whether the client is absent or busy, the stored configuration is kept and bCheckConfig
        ' stays True, so the next call tries again.
        If rrc_return = "" Then
            ' Hinweis das java client nicht gestartet ist
            MsgBox(OBSALINGetIniEntry(sIni, sLang, "StartJavaClient", "Please start the Java Client and repeat the transfer."), , "OBSALIN Transfer")

            Exit Function

        End If

        ' Holen des RRC Rückgabewertes der gedruckten Selektion, "rrc_return=waiting" für exit
        rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string)

        ' Infomeldung falls Client noch nicht bereit
        If rrc_return <> "waiting" Then
            MsgBox(OBSALINGetIniEntry(sIni, sLang, "ELOisBusy", "The OBSALIN client is busy."), MsgBoxStyle.Information, "OBSALIN Transfer")
            Exit Function
        End If

        'Übergabe der Konfig- und ggf Suchdaten an Java Client

        'Clearen des Ablagepfad-Feldes
        Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param1", "") 

        'Aufruf erfolgt über Config
        Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param2", "configuration") 

        'Config soll visible dargestellt werden
        If isVisible Then
            ' An empty rrc_param3 shows the configuration in the client. "nodisplay" is sent for
            ' the silent read before each transfer.
            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param3", "") 
        Else
            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param3", "nodisplay") 
        End If

        Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_name", "obsalinRegOutlookMacro") 
        Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_command", "CallScript") 

        System.Threading.Thread.Sleep(50)

        'Warten auf Abarbeitung Registry
        counter = 0

        Do
            rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string)

            ' Unlike the other waits, counter is only wrapped at 600 and no prompt is shown. This
            ' loop ends only when the client writes "ok" or an error.
            If rrc_return <> "ok" And Not Left(rrc_return, 5) = "error" Then
                If counter = 600 Then counter = 0

                System.Threading.Thread.Sleep(100)
                counter = counter + 1
                Windows.Forms.Application.DoEvents()
            Else
                Exit Do
            End If

        Loop

        'Lese Config aus Registry selbst mit

        rrc_value = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_value", ""), string)

        'Check auf fehlendes Script an und für sich
        If Left(rrc_return, 13) = "error jc.1018" Then
            ' "error jc.1018" is matched on its first 13 characters, so any text after the code is
            ' ignored.
            MsgBox(OBSALINGetIniEntry(sIni, sLang, "ScriptNotFound", "The RRC script required for the connection was not found in the Java Client. Transfer canceled."), MsgBoxStyle.Information, "OBSALIN Transfer")
            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", "")
            Exit Function
        ElseIf rrc_return = "ok" Then

            ' rrc_value is expected as "flag|format|prefix|..." with at least three '|'
            ' separators, and the prefix is taken only up to the third one. For example,
            ' "72|msg|[A]|" gives flag "72", format "msg" and prefix "[A]".
            StartPos1 = InStr(rrc_value, "|")
            sFlag = Left(rrc_value, StartPos1 - 1)
            StartPos2 = InStr(StartPos1 + 1, rrc_value, "|")
            sCfg_Format = Mid(rrc_value, StartPos1 + 1, StartPos2 - StartPos1 - 1)
            StartPos1 = InStr(StartPos2 + 1, rrc_value, "|")
            sCfg_Prefix = Mid(rrc_value, StartPos2 + 1, StartPos1 - StartPos2 - 1)

            ' Auswerten Config und Variablen setzen
            Cfg_Flag = CInt(sFlag)

            Cfg_OutlDelete = False    
            Cfg_OutlAutoSave = False 
            ' The flag bits are tested by a nonzero And result: 8 turns on deleting after filing,
            ' 64 turns on filing of sent mail. For example, flag 72 is 64 + 8 and sets both, while
            ' flag 8 sets only delete. Both settings are cleared first, so a bit removed in the
            ' client takes effect here.
            If Cfg_Flag And 8 Then Cfg_OutlDelete = True    
            ' The autosave bit is mirrored to Outlook_SaveSentMail because init reads that value
            ' at the next start, before any configuration has been fetched from the client.
            If Cfg_Flag And 64 Then    
                ' jc; Registry Värde für Autosave setzen 
                ' HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros\Outlook_SaveSentMail = 1    
                Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "Outlook_SaveSentMail", "1")
                Cfg_OutlAutoSave = true
            Else
                Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "Outlook_SaveSentMail", "0")
            End If

            'Configdaten erfolgreich ausgelesen -> Variable zurücksetzen, da Daten nun im Speicher
            bCheckConfig = False

            'New Stuff für das Debugging
            DEBUGSTR = "Übertragung abgeschlossen, Returnwert = " & rrc_value & vbCrLf & vbCrLf & _
                "Flag = " & sFlag & vbCrLf & _
                "Format = " & sCfg_Format & vbCrLf & _
                "Prefix = " & sCfg_Prefix & vbCrLf & _
                "Delete = " & Cfg_OutlDelete & vbCrLf & _
                "AutoSave = " & Cfg_OutlAutoSave

        Else
            'Configdaten konnten nicht ausgelesen werden
            'Fehlermeldung
            MsgBox(OBSALINGetIniEntry1(sIni, sLang, "ErrorConfig", "Error opening the configuration, return value = %s", rrc_value), , "OBSALIN Transfer")

        End If

        'Reset registry value
        Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", "")

        ' After rrc_return is cleared, the client has to set it back to "waiting" before a new
        ' command is sent. After 100 rounds of 50 ms, about 5 seconds plus DoEvents time, the user
        ' is asked whether to keep waiting; No ends the function.
        counter = 0
        Do
            rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string)

            If rrc_return = "waiting" Then
                Exit Do
            Else
                If counter = 100 Then
                    wartedialog = (MsgBox(OBSALINGetIniEntry(sIni, sLang, "ELOisBusy2", "The OBSALIN client is busy. Do you want to keep waiting?"), vbYesNo, "OBSALIN Transfer"))
                    If wartedialog = vbNo Then Exit Function
                    counter = 0
                End If
                System.Threading.Thread.Sleep(50)
                counter = counter + 1
                Windows.Forms.Application.DoEvents()
            End If
        Loop

        ' Anzeigen des Status in OBSALIN, wenn die Config vom Hauptprog ausgelöst wurde
        If isVisible = True Then

            ' Sende Exec an Client:
            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param1", objOutlook.ActiveExplorer.Caption) 
            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param2", "outlook") 
            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param3", "config") 

            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_name", "obsalinRegActivateApp") 
            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_command", "CallScript") 

            System.Threading.Thread.Sleep(50)

            ' Hier muss nun abgefragt werden ob die Anweisung ausgelesen wurde,
            ' da doch die Zeitspanne je nach Ausstattung groesser ist als ein einfaches Sleep.
            ' Wichtig ist, dass der OBSALIN-Client funktioniert, da er die Anweisung sofort ausfuehrt
            counter = 0
            Do
                rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string)

                If rrc_return <> "ok" And Not Left(rrc_return, 5) = "error" Then
                    If counter = 600 Then
                        wartedialog = (MsgBox(OBSALINGetIniEntry(sIni, sLang, "WaitForMail", "E-mail filing has not finished. Do you want to keep waiting?"), vbYesNo, "OBSALIN Transfer"))
                        ' No ends the function with rrc_return not reset.
                        If wartedialog = vbNo Then 
                            Exit Function
                        Else
                            counter = 0
                        End If
                    End If

                    System.Threading.Thread.Sleep(100)
                    counter = counter + 1
                    Windows.Forms.Application.DoEvents()
                Else
                    Exit Do
                End If
            Loop

            ' Reset registry value
            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", "")

            counter = 0
            Do
                rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string)

                If rrc_return = "waiting" Then
                    Exit Do
                Else
                    If counter = 100 Then
                        wartedialog = (MsgBox(OBSALINGetIniEntry(sIni, sLang, "ELOisBusy2", "The OBSALIN client is busy. Do you want to keep waiting?"), vbYesNo, "OBSALIN Transfer"))
                        If wartedialog = vbNo Then Exit Function
                        counter = 0
                    End If
                    System.Threading.Thread.Sleep(50)
                    counter = counter + 1
                    Windows.Forms.Application.DoEvents()
                End If
            Loop
        End If

    End Function

    ' Item added to folder 
    Private Sub objMailItems_ItemAdd(ByVal Item As Object) Handles objMailItems.ItemAdd

        ' Files each item added to Sent Items, only while autosave is on. It uses the same temp
        ' file and registry handshake as ObsalinArchiveJC, but for one item, without the selection
        ' checks, and with rrc_param4 fixed at "1".
        Dim i, RetCode, Dummy As Integer
        Dim MsgReturnValue As Long
        Dim Counter As Integer

        Dim TempFolder, TempFileName, STmp, rrc_return, rrc_value, sLange, sIni As String 

        ' Trap for autosave on send function
        If Cfg_OutlAutoSave Then

            ' begin jc
            Const CfgMaxEntries As Integer = 200
            Dim objMyOl As Outlook.Selection
            Dim objItem As Object
            Dim bObjOl As Boolean

            If bDebugMode Then dfile.WriteLine("Start function objMailItems_ItemAdd")

            ' Get macro language
            sLange = ObsalinGetMacroLanguageJC()
            If bDebugMode Then dfile.WriteLine("sLang=" & sLange)

            ' Get INI File Path
            sIni = GetIniFilePath()
            If bDebugMode Then dfile.WriteLine("sIni=C" & sIni)

            On Error GoTo 0

            ' Holen TEMP path + setzen Tempdateiname 
            TempFolder = New String(Chr(0), 255)
            GetTempPathA(250, TempFolder)
            TempFolder = Left(TempFolder, InStr(TempFolder, Chr(0)) - 1)
            If bDebugMode Then dfile.WriteLine("TempFolder=" & TempFolder)

            TempFileName = TempFolder & "OutlookItem.msg" 
            If bDebugMode Then dfile.WriteLine("TempFileName=" & TempFileName)

            ' Only work wenn the Java Client is running
            rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string)

            If rrc_return = "" Then
                MsgBox(OBSALINGetIniEntry(sIni, sLange, "MailReceived", "You have received a new e-mail. Please start the OBSALIN client to enable filing."), , "OBSALIN Transfer")
                ' Solange warten bis der OBSALIN-Client gestartet ist, läuft ein MsgBox-Abfrageloop

                ' 10 Sekunden warten, dann nachfragen
                Counter = 100

                ' Counter starts at 100 so the question comes up at once. After that it comes up
                ' every 100 rounds of 50 ms, about 5 seconds plus DoEvents time. No leaves
                ' without filing the mail.
                Do
                    rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string)

                    If rrc_return = "waiting" Then
                        Exit Do
                    Else
                        If Counter = 100 Then
                            MsgReturnValue = (MsgBox(OBSALINGetIniEntry(sIni, sLange, "ClientStillNotStarted", "OBSALIN client has still not started. Do you want to keep waiting?"), vbYesNo, "OBSALIN Transfer"))
                            If MsgReturnValue = vbNo Then
                                ' Bei NEIN aus der Funktion aussteigen
                                Exit Sub
                            Else
                                Counter = 0
                            End If
                        End If
                        Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(50)
                        Counter = Counter + 1
                    End If
                Loop

            End If

            '------------------------
            ' 1.0 - Initialisierung
            '------------------------

            ' Only work wenn the Java Client is running
            Counter = 100

            ' Here Yes keeps waiting, No leaves the wait and files anyway, and Cancel
            ' drops the mail. Counter again starts at 100 for an immediate first prompt. This loop
            ' does not call DoEvents.
            Do
                rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string)

                If rrc_return = "waiting" Then
                    Exit Do
                Else
                    If Counter = 100 Then
                        MsgReturnValue = (MsgBox(OBSALINGetIniEntry(sIni, sLange, "ELOisBusy2", "The OBSALIN client is busy. Do you want to keep waiting?"), vbYesNoCancel, "OBSALIN Transfer"))
                        If MsgReturnValue = vbCancel Then Exit Sub
                        If MsgReturnValue = vbNo Then Exit Do
                        Counter = 0
                    End If
                    System.Threading.Thread.Sleep(50)
                    Counter = Counter + 1
                End If
            Loop

            ' Read configuration
            ReadConfig(False)

            ' Variable bObjOL = true, falls der Ordner gleich "gesendete Objekte" ist
            bObjOl = False
            If objNS.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Name = Item.Parent.Name Then bObjOl = True

            If bDebugMode Then dfile.WriteLine("Get selected items now")

            ' Nur MailItems berücksichtigen --> alles andere ist Sch...
            If TypeName(Item) = "MailItem" Then

                ' Jede E-Mail als .msg-Datei vorbereiten    	

                If bDebugMode Then dfile.WriteLine("Try to save as: " & TempFileName)
                If Dir(TempFileName) <> "" Then Kill(TempFileName)
                If Dir(TempFileName) <> "" Then
                    MsgBox(OBSALINGetIniEntry(sIni, sLange, "ErrorFileOverwrite", "Error while filing. The existing file could not be overwritten."), , "OBSALIN Transfer")
                    Exit Sub
                End If

                ' Falls OL-Präfix konfiguriert ist, diesen bei der Ablage abziehen
                If Len(sCfg_Prefix) > 0 Then
                    STmp = Item.Subject
                    If Len(STmp) > Len(sCfg_Prefix) Then
                        If Left(STmp, Len(sCfg_Prefix)) = sCfg_Prefix Then
                            GoTo Weiter
                        End If
                    End If
                End If

                Item.SaveAs(TempFileName, Outlook.OlSaveAsType.olMSGUnicode) 

                ' Ausgewählten Eitnrag in die Registry eintragen
                Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param1", TempFileName) 

                Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param2", "autosave") 

                If bObjOl = True Then
                    ' Wenn immer in den versendeten mails auftauchen mails die 2sec-mazen, müsste noch ein temppfad über sFolderOut ermittelt werden ...
                    Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param3", "folderSentMail") 
                Else
                    Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param3", "")
                End If

                ' Post-ID aus Outlook
                Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param4", "1")

                ' Starten der Aktion:
                Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_name", "obsalinRegOutlookMacro") 
                Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_command", "CallScript") 

                ' Hier muss nun abgefragt werden ob die Mail schon im Client verarbeitet wurde,
                ' da doch die Zeitspanne je nach Ausstattung groesser ist als ein einfaches Sleep.
                ' Wichtig ist, dass der OBSALIN-Client funktioniert, da er die Mail sofort verarbeiten muss, ohne dass dazu ein Dialog
                ' erscheint.

                Counter = 0
                Do
                    rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string)

                    If rrc_return <> "ok" And Not Left(rrc_return, 5) = "error" Then
                        If Counter = 600 Then
                            MsgReturnValue = (MsgBox(OBSALINGetIniEntry(sIni, sLange, "WaitForMail", "E-mail filing has not finished. Do you want to keep waiting?"), vbYesNo, "OBSALIN Transfer"))
                            ' No leaves with rrc_return as the client wrote it and no
                            ' activation command sent.
                            If MsgReturnValue = vbNo Then
                                Exit Sub 
                            Else
                                Counter = 0
                            End If
                        End If

                        System.Threading.Thread.Sleep(100)
                        Counter = Counter + 1
                        Windows.Forms.Application.DoEvents()
                    Else
                        Exit Do
                    End If
                Loop

                rrc_value = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_value", ""), string)

                ' Erfolgreiches Archiv =rrc_return = ok
                If rrc_return = "ok" Then

                    ' Check if value <> 0 (0 = canceled by user)
                    If rrc_value <> "0" Then

                        ' Löschen wenn in Ix-Konfig zugelassen
                        If Cfg_OutlDelete Then Item.Delete()

                        ' Ggf. Mail "editieren" und Text nach Subject schreiben; 
                        If Len(sCfg_Prefix) > 0 And Not Cfg_OutlDelete Then
                            Item.Subject = sCfg_Prefix & " " & Item.Subject.ToString
                            Item.Save()
                        End If
                    End If
                Else
                    MsgBox(OBSALINGetIniEntry1(sIni, sLange, "ErrorTransferToArchive", "Error filing to the archive, return value = %s", rrc_value), , "OBSALIN Transfer")
                End If
            End If

            ' Send complete ... ready for the next jump
            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", "") 

            ' Send transfer complete to Java Client ... ready for the next jump

            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param1", objOutlook.ActiveExplorer.Caption) 
            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param2", "outlook") 
            ' The final activation sends rrc_param3 "autosavesentmail".
            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_param3", "autosavesentmail") 

            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_name", "obsalinRegActivateApp") 
            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_command", "CallScript") 

            System.Threading.Thread.Sleep(50)

            ' Hier muss nun abgefragt werden ob die Anweisung ausgelesen wurde,
            ' da doch die Zeitspanne je nach Ausstattung groesser ist als ein einfaches Sleep.
            ' Wichtig ist, dass der OBSALIN-Client funktioniert, da er die Anweisung sofort ausführt

            Counter = 0
            Do
                rrc_return = CType(Microsoft.Win32.registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", ""), string)

                If rrc_return <> "ok" And Not Left(rrc_return, 5) = "error" Then
                    If Counter = 600 Then
                        MsgReturnValue = (MsgBox(OBSALINGetIniEntry(sIni, sLange, "WaitForMail", "E-mail filing has not finished. Do you want to keep waiting?"), vbYesNo, "OBSALIN Transfer"))
                        If MsgReturnValue = vbNo Then Exit Sub 
                        Counter = 0
                    End If

                    System.Threading.Thread.Sleep(100)
                    Counter = Counter + 1
                    Windows.Forms.Application.DoEvents()
                Else
                    Exit Do
                End If
            Loop

            Microsoft.Win32.registry.SetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\obsalin digital office\eloenterprise", "rrc_return", "")

' Weiter is reached only for a mail that already carries the prefix. It skips the rrc_return reset
' and the activation command.
Weiter:
            ' end jc
            If bDebugMode Then dfile.WriteLine("End function ObsalinArchiveJC")

        End If
    End Sub

End Class
