' Connects an Outlook add-in to its host. On connection it initialises the shared outlookAddin
' helper, then either adds up to three temporary buttons to the active explorer's Standard command
' bar or, through the ribbon callbacks, supplies an OBSALIN tab with the same three actions. Both
' paths read per-user visibility flags from the registry, where only the exact string "0" hides a
' control. Labels come from a language.ini beside the assembly, in a section named after the
' language found in Java preference keys. Each toolbar Click handler and ribbon action forwards to
' a matching outlookAddin method with True, and button images are PNG files loaded from the
' assembly's folder whenever a button or ribbon image is built.
Imports Extensibility
Imports System.Runtime.InteropServices
Imports Microsoft.Office
Imports IRibbonControl = Microsoft.Office.Core.IRibbonControl
Imports Microsoft.Office.Core
Imports System.Windows.Forms
Imports System.Drawing
Imports Microsoft.Win32
Imports System.Reflection

''' <summary>
''' The Guid and ProgId are the COM identity under which Office creates this class. It implements
''' IDTExtensibility2 for load and unload, and IRibbonExtensibility so the same object serves the
''' ribbon callbacks named in GetRibbonXML.
''' </summary>
<Guid("ACD4BD10-B3AD-44FE-B192-131C9E346E70"), _
 ProgId("VelsaRex.Connect")> _
Public Class Connect
    Implements IDTExtensibility2
    Implements IRibbonExtensibility


    ''' <summary>
    ''' Kept from OnConnection so OnDisconnection can hand the same application object back to
    ''' outlookAddin.uninit.
    ''' </summary>
    Private applicationObject As Object
    Private addInInstance As Object

    ''' <summary>
    ''' The buttons are held in WithEvents fields so the Handles clauses further down receive their
    ''' Click events for as long as this instance lives. A field stays Nothing when its registry
    ''' flag hides the button, and then no handler is wired.
    ''' </summary>
    Private WithEvents objObsalinArchiveBtn As Microsoft.Office.Core.CommandBarButton
    Private WithEvents objObsalinAutoTransferBtn As Microsoft.Office.Core.CommandBarButton
    Private WithEvents objObsalinConfigBtn As Microsoft.Office.Core.CommandBarButton
    ''' <summary>
    ''' Standard command bar of the explorer that was active at connection; it is set only when an
    ''' explorer existed.
    ''' </summary>
    Private objObsalinBar As CommandBar
    ''' <summary>
    ''' One helper instance, created with Connect and shared by OnConnection, OnDisconnection, the
    ''' toolbar Click handlers and the ribbon callbacks.
    ''' </summary>
    Dim outlookAddin As New VelsaRex.Outladdin()

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements IDTExtensibility2.OnBeginShutdown
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements IDTExtensibility2.OnAddInsUpdate
    End Sub

    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements IDTExtensibility2.OnStartupComplete
    End Sub

    ''' <summary>
    ''' Mirrors OnConnection: the helper is released with the same application object it was
    ''' initialised with.
    ''' </summary>
    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements IDTExtensibility2.OnDisconnection
        outlookAddin.uninit(applicationObject)
    End Sub

    ''' <summary>
    ''' Stores the host objects, initialises the helper, then builds the toolbar buttons. A flag of
    ''' exactly "0" skips a button, while any other value, an empty one, or a missing value or key
    ''' adds it. Example: IsVisibleAutotransferBtn = "0" with the other two flags absent gives the
    ''' Archive and Config buttons only.
    ''' </summary>
    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements IDTExtensibility2.OnConnection
        applicationObject = application
        addInInstance = addInInst
        ' Runs before any toolbar button exists. Click handlers call into outlookAddin, so it must be
        ' set up first.
        outlookAddin.init(application)
        ' Without an explorer window there is no toolbar for the buttons.
        If application.ActiveExplorer Is Nothing Then Exit Sub
        ' Lade die Standard Toolbar
        objObsalinBar = application.ActiveExplorer.CommandBars("Standard")

        ' Lade Visible Registry
        Dim IsVisibleArchiveBtn As String = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleArchiveBtn", ""))
        ' Button archive
        If IsVisibleArchiveBtn <> "0" Then
            ' Images are resolved against the folder holding this assembly, not the working
            ' directory. A missing PNG makes the Bitmap constructor throw, which ends OnConnection
            ' before any later button is added.
            Dim ArchiveBtnPicture As New Bitmap(IO.Path.Combine(IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "ObsalinArchive.png"))
            ' The mask image supplies the transparency for the Picture assigned below.
            Dim ArchiveMaskBtnPicture As New Bitmap(IO.Path.Combine(IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "ObsalinArchiveMask.png"))
            ' Add(1, 1, , , True) appends a plain button control at the end of the bar and marks
            ' it temporary, so Office drops it when the host closes and it is rebuilt on each
            ' connection.
            objObsalinArchiveBtn = objObsalinBar.Controls.Add(1, 1, , , True)
            With objObsalinArchiveBtn
                .Enabled = True
                ' Caption stays empty so only the icon shows; the localised text appears as the
                ' tooltip instead.
                .Caption = ""
                .TooltipText = GetLabelArchiveBtn()
                .FaceId = 1
                .Style = MsoButtonStyle.msoButtonIconAndCaption
                ' BeginGroup is set on the archive button alone. When that button is hidden, the
                ' remaining two follow the existing controls with no divider.
                .BeginGroup = True
                ' PictureDispConverter turns the GDI+ bitmap into the OLE picture type that
                ' CommandBarButton.Picture expects.
                .Picture = PictureDispConverter.ToIPictureDisp(ArchiveBtnPicture)
                .Mask = PictureDispConverter.ToIPictureDisp(ArchiveMaskBtnPicture)
            End With

        End If
        ' Lade Visible Registry
        Dim IsVisibleAutotransferBtn As String = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleAutotransferBtn", ""))
        ' Button autotransfer
        If IsVisibleAutotransferBtn <> "0" Then
            Dim AutoArchiveBtnPicture As New Bitmap(IO.Path.Combine(IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "ObsalinAutoArchive.png"))
            Dim AutoArchiveMaskBtnPicture As New Bitmap(IO.Path.Combine(IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "ObsalinAutoArchiveMask.png"))
            ' Same Add call as for the archive button. Controls are appended in code order, so the
            ' bar reads archive, auto transfer, config.
            objObsalinAutoTransferBtn = objObsalinBar.Controls.Add(1, 1, , , True)
            With objObsalinAutoTransferBtn
                .Enabled = True
                .Caption = ""
                .TooltipText = GetLabelAutoTransferBtn()
                .FaceId = 1
                .Style = MsoButtonStyle.msoButtonIconAndCaption
                .Picture = PictureDispConverter.ToIPictureDisp(AutoArchiveBtnPicture)
                .Mask = PictureDispConverter.ToIPictureDisp(AutoArchiveMaskBtnPicture)
            End With
        End If
        ' Lade Visible Registry
        Dim IsVisibleConfigBtn As String = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleConfigBtn", ""))

        ' Button config
        If IsVisibleConfigBtn <> "0" Then
            Dim ConfigBtnPicture As New Bitmap(IO.Path.Combine(IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "ObsalinConfig.png"))
            Dim ConfigMaskBtnPicture As New Bitmap(IO.Path.Combine(IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "ObsalinConfigMask.png"))
            objObsalinConfigBtn = objObsalinBar.Controls.Add(1, 1, , , True)
            With objObsalinConfigBtn
                .Enabled = True
                .Caption = ""
                .TooltipText = GetLabelConfigBtn()
                .FaceId = 1
                .Style = MsoButtonStyle.msoButtonIconAndCaption
                .Picture = PictureDispConverter.ToIPictureDisp(ConfigBtnPicture)
                .Mask = PictureDispConverter.ToIPictureDisp(ConfigMaskBtnPicture)
            End With
        End If

    End Sub

    ''' <summary>
    ''' Toolbar tooltip: looks up key ArchiveTransfer in the current language's section of
    ''' language.ini, falling back to "Archive". GetLabel uses the same key for ButtonTransfer, so
    ''' toolbar and ribbon show the same wording.
    ''' </summary>
    Function GetLabelArchiveBtn() As String
        Dim Language As String
        Dim LibName As String

        Language = ObsalinGetMacroLanguageJC()
        LibName = IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\language.ini"
        GetLabelArchiveBtn = OBSALINGetIniEntry(LibName, Language, "ArchiveTransfer", "Archive")
    End Function
    ''' <summary>
    ''' Same lookup with key AutomaticTransfer and default "Auto Transfer", matching GetLabel's
    ''' ButtonAutoTransfer case.
    ''' </summary>
    Function GetLabelAutoTransferBtn() As String
        Dim Language As String
        Dim LibName As String

        Language = ObsalinGetMacroLanguageJC()
        LibName = IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\language.ini"
        GetLabelAutoTransferBtn = OBSALINGetIniEntry(LibName, Language, "AutomaticTransfer", "Auto Transfer")
    End Function
    ''' <summary>
    ''' Key OL_ObsalinConfig with default "Configuration", matching GetLabel's ButtonCfg case.
    ''' </summary>
    Function GetLabelConfigBtn() As String
        Dim Language As String
        Dim LibName As String

        Language = ObsalinGetMacroLanguageJC()
        LibName = IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\language.ini"
        GetLabelConfigBtn = OBSALINGetIniEntry(LibName, Language, "OL_ObsalinConfig", "Configuration")
    End Function
    ''' <summary>
    ''' Toolbar and ribbon share the helper methods: this handler and ArchivTransfer both call
    ''' objCBButton_Click(True).
    ''' </summary>
    Private Sub objObsalinArchiveBtn_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles objObsalinArchiveBtn.Click
        outlookAddin.objCBButton_Click(True)
    End Sub
    Private Sub objObsalinConfigBtn_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles objObsalinConfigBtn.Click
        outlookAddin.objConfigButton_Click(True)
    End Sub
    Private Sub objObsalinAutoTransferBtn_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles objObsalinAutoTransferBtn.Click
        outlookAddin.objAutoSaveButton_Click(True)
    End Sub

#Region "IRibbonExtensibility-Member"
    ''' <summary>
    ''' Office passes the identifier of the ribbon it is loading. Only the main explorer ribbon gets
    ''' the OBSALIN tab, and the empty string returned for any other ribbon adds nothing to it.
    ''' </summary>
    Public Function GetCustomUI(ByVal RibbonID As String) As String Implements IRibbonExtensibility.GetCustomUI

        If (RibbonID = "Microsoft.Outlook.Explorer") Then
            Return GetRibbonXML()
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Each getLabel, getImage, getVisible and onAction attribute names a method of this class that
    ''' Office looks up by name at run time. Renaming one of those methods breaks the attribute that
    ''' refers to it. The group and all three buttons share GetLabel, and the buttons share
    ''' GetImage; both branch on the control id.
    ''' </summary>
    Function GetRibbonXML() As String
        Return "<customUI xmlns=""http://schemas.microsoft.com/office/2006/01/customui"">" & _
                            "<ribbon>" & _
                            "<tabs>" & _
                            "<tab id=""CustomTab"" label=""OBSALIN"">" & _
                            "<group id=""ObsalinGroup"" getLabel=""GetLabel"">" & _
            "<button id=""ButtonTransfer"" getImage=""GetImage"" getLabel=""GetLabel"" size=""large"" onAction=""ArchivTransfer"" getVisible=""IsVisibleArchiveBtn""/>" & _
                            "<separator id=""mySeparator1"" getVisible=""IsVisibleSep1""/>" & _
            "<button id=""ButtonAutoTransfer"" getImage=""GetImage"" getLabel=""GetLabel"" size=""large"" onAction=""AutoTransfer"" getVisible=""IsVisibleAutotransferBtn""/>" & _
                            "<separator id=""mySeparator3"" getVisible=""IsVisibleSep2"" />" & _
             "<button id=""ButtonCfg"" getImage=""GetImage"" getLabel=""GetLabel"" size=""large"" onAction=""ShowConfigDlg"" getVisible=""IsVisibleConfigBtn"" />" & _
                            "</group >" & _
                            "</tab>" & _
                            "</tabs>" & _
                            "</ribbon>" & _
                            "</customUI>"
    End Function

    ''' <summary>
    ''' Ribbon visibility callbacks read the registry on each call rather than caching. They use the
    ''' same rule as OnConnection: only the exact string "0" hides the button, so a missing value
    ''' shows it.
    ''' </summary>
    Function IsVisibleConfigBtn(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Dim sIsVisibleConfigBtn As String = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleConfigBtn", ""))
        If sIsVisibleConfigBtn = "0" Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Same rule for the auto transfer flag.
    ''' </summary>
    Function IsVisibleAutotransferBtn(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Dim sIsVisibleAutotransferBtn As String = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleAutotransferBtn", ""))
        If sIsVisibleAutotransferBtn = "0" Then
            Return False
        Else
            Return True
        End If
    End Function
    Function IsVisibleArchiveBtn(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Dim sIsVisibleArchiveBtn As String = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleArchiveBtn", ""))
        If sIsVisibleArchiveBtn = "0" Then
            Return False
        Else
            Return True
        End If
    End Function
    ' Separator
    Function IsVisibleSep2(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Separator between auto transfer and config. It shows only when config is visible and at
        ' least one of archive or auto transfer is, so it is hidden whenever config is. Example:
        ' archive "0", auto transfer "0", config "1" gives False because of the second test.
        Dim IsVisibleConfigBtn As String = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleConfigBtn", ""))
        Dim IsVisibleAutoBtn As String = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleAutotransferBtn", ""))
        Dim IsVisibleArchiveBtn As String = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleArchiveBtn", ""))

        IsVisibleSep2 = True
        If IsVisibleConfigBtn = "0" Then
            IsVisibleSep2 = False
        End If
        If IsVisibleArchiveBtn = "0" And IsVisibleAutoBtn = "0" Then
            IsVisibleSep2 = False
        End If
    End Function
    Function IsVisibleSep1(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Separator between archive and auto transfer. It shows only when archive is visible and
        ' auto transfer or config is too. Example: archive "1", auto transfer "0", config absent
        ' gives True, because only both later flags being "0" hides it.
        Dim IsVisibleConfigBtn As String = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleConfigBtn", ""))
        Dim IsVisibleAutoBtn As String = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleAutotransferBtn", ""))
        Dim IsVisibleArchiveBtn As String = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "IsVisibleArchiveBtn", ""))

        IsVisibleSep1 = True
        If IsVisibleArchiveBtn = "0" Then
            IsVisibleSep1 = False
        End If
        If IsVisibleAutoBtn = "0" And IsVisibleConfigBtn = "0" Then
            IsVisibleSep1 = False
        End If

    End Function
    ''' <summary>
    ''' Resolves the label for a control id through the same ini lookup, with the group id
    ''' ObsalinGroup given its own key. Ids without a case get an empty string.
    ''' </summary>
    Function GetLabel(ByVal Control As Microsoft.Office.Core.IRibbonControl) As String

        Dim Language As String
        Dim LibName As String

        LibName = IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\language.ini"

        Language = ObsalinGetMacroLanguageJC()
        GetLabel = ""
        Select Case Control.Id
            Case "ButtonCfg"
                GetLabel = OBSALINGetIniEntry(LibName, Language, "OL_ObsalinConfig", "Configuration")
            Case "ButtonPostbox"
                GetLabel = OBSALINGetIniEntry(LibName, Language, "PostboxTransfer", "Mailbox")
            Case "ButtonSearch"
                GetLabel = OBSALINGetIniEntry(LibName, Language, "SearchTitle", "Search")
            Case "ButtonTransfer"
                GetLabel = OBSALINGetIniEntry(LibName, Language, "ArchiveTransfer", "Archive")
            Case "ButtonAutoTransfer"
                GetLabel = OBSALINGetIniEntry(LibName, Language, "AutomaticTransfer", "Auto Transfer")
            Case "ObsalinGroup"
                GetLabel = OBSALINGetIniEntry(LibName, Language, "ObsalinConnection", "OBSALIN Connector")
        End Select

    End Function
    ''' <summary>
    ''' A new Bitmap is loaded from disk on every call. Case Else serves ButtonAutoTransfer, so any
    ''' other unmatched id also receives the auto archive image.
    ''' </summary>
    Function GetImage(ByVal Control As Microsoft.Office.Core.IRibbonControl) As stdole.IPictureDisp
        Select Case Control.Id
            Case "ButtonPostbox"
                Dim PostboxBtnPicture As New Bitmap(IO.Path.Combine(IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "ObsalinMailbox.png"))
                Return PictureDispConverter.ToIPictureDisp(PostboxBtnPicture)
            Case "ButtonSearch"
                Dim SearchBtnPicture As New Bitmap(IO.Path.Combine(IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "ObsalinSearch.png"))
                Return PictureDispConverter.ToIPictureDisp(SearchBtnPicture)
            Case "ButtonCfg"
                Dim ConfigBtnPicture As New Bitmap(IO.Path.Combine(IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "ObsalinConfig.png"))
                Return PictureDispConverter.ToIPictureDisp(ConfigBtnPicture)
            Case "ButtonTransfer"
                Dim ArchiveBtnPicture As New Bitmap(IO.Path.Combine(IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "ObsalinArchive.png"))
                Return PictureDispConverter.ToIPictureDisp(ArchiveBtnPicture)
            Case Else
                Dim AutoArchiveBtnPicture As New Bitmap(IO.Path.Combine(IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "ObsalinAutoArchive.png"))
                Return PictureDispConverter.ToIPictureDisp(AutoArchiveBtnPicture)
        End Select

    End Function

    ''' <summary>
    ''' ShowConfigDlg, AutoTransfer and ArchivTransfer forward to the same helper methods as their
    ''' toolbar buttons. Each keeps the IRibbonControl parameter that an onAction callback receives,
    ''' but does not read it.
    ''' </summary>
    Sub ShowConfigDlg(ByVal Control As Microsoft.Office.Core.IRibbonControl)
        outlookAddin.objConfigButton_Click(True)
    End Sub
    Sub AutoTransfer(ByVal Control As Microsoft.Office.Core.IRibbonControl)
        outlookAddin.objAutoSaveButton_Click(True)
    End Sub
    ''' <summary>
    ''' Forwards to the helper's postbox action; GetLabel and GetImage carry matching cases for
    ''' ButtonPostbox and ButtonSearch.
    ''' </summary>
    Sub StartPostboxTransfer(ByVal Control As Microsoft.Office.Core.IRibbonControl)
        outlookAddin.objPostboxButton_Click(True)
    End Sub
    Sub ArchivTransfer(ByVal Control As Microsoft.Office.Core.IRibbonControl)
        outlookAddin.objCBButton_Click(True)
    End Sub
    Sub StartSearch(ByVal Control As Microsoft.Office.Core.IRibbonControl)
        outlookAddin.objSearchButton_Click(True)
    End Sub


#End Region

    ''' <summary>
    ''' Win32 INI reader. With Auto, the marshaller picks the ANSI or Unicode entry point. It fills
    ''' lpReturnedString up to nSize characters and returns the count copied, without the
    ''' terminating null.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" _
    Alias "GetPrivateProfileString" _
        (ByVal lpAppName As String, _
         ByVal lpKeyName As String, _
         ByVal lpDefault As String, _
         ByVal lpReturnedString As System.Text.StringBuilder, _
         ByVal nSize As Int32, _
         ByVal lpFileName As String) As Integer
    ' Solution 2 for GDI+

    Public Structure GdiplusStartupInput
        Dim GdiplusVersion As Long
        Dim DebugEventCallback As Long
        Dim SuppressBackgroundThread As Long
        Dim SuppressExternalCodecs As Long
    End Structure

    Public Structure PICTDESC
        Dim Size As Long
        Dim Type As Long
        Dim hPic As Long
        Dim hPal As Long
    End Structure

    ''' <summary>
    ''' Looks in HKCU, then HKLM, then the 32-bit HKLM view. If none has a value, it uses GERMAN,
    ''' while ObsalinGetMacroLanguageJC falls back to ENGLISH.
    ''' </summary>
    Public Function ObsalinGetMacroLanguage() As String
        Dim Language As String
        ' Registry.GetValue returns the default "" for a missing value and Nothing for a missing
        ' key. Both compare equal to "" in VB, so either case moves on to the next location.
        Language = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\OBSALIN Digital\Macros", "Language", "")
        If Language = "" Then
            Language = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\OBSALIN Digital\Macros", "Language", "")
            If Language = "" Then
                Language = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\OBSALIN Digital\Macros", "Language", "")
                If Language = "" Then
                    Language = "GERMAN"
                End If
            End If
        End If
        ObsalinGetMacroLanguage = Language
    End Function

    ''' <summary>
    ''' Reads one localised string. A 1024-character buffer of spaces receives the value, the text
    ''' up to the first null is trimmed, and the two-character sequence backslash-n becomes CR LF,
    ''' so one ini line can hold several lines. Example: Archive\nTransfer becomes Archive, a line
    ''' break, then Transfer.
    ''' </summary>
    Public Function OBSALINGetIniEntry(ByVal IniFile As String, ByVal IniSection As String, ByVal IniKey As String, ByVal sDefault As String) As String
        Dim sBuffer As String
        Dim lBufferSize As Integer
        Dim lCharsRead As Integer
        Dim sTempString As String

        sBuffer = Space$(1024)
        lBufferSize = Len(sBuffer)
        ' The API default is empty, so a count of zero means the key is missing or blank, and the
        ' caller's default is applied in managed code instead.
        lCharsRead = Kernel32.GetPrivateProfileStringA(IniSection, IniKey, "", sBuffer, lBufferSize, IniFile)
        If lCharsRead > 0 Then
            sTempString = Trim$(Left$(sBuffer, InStr(sBuffer, Chr(0)) - 1))
            OBSALINGetIniEntry = Replace$(sTempString, "\n", vbCrLf)
        Else
            OBSALINGetIniEntry = Replace$(sDefault, "\n", vbCrLf)
        End If
    End Function
    ''' <summary>
    ''' Same lookup as OBSALINGetIniEntry, then the first %s in the result is replaced by sParam1.
    ''' Later occurrences stay as they are, and text without %s is returned unchanged.
    ''' </summary>
    Public Function OBSALINGetIniEntry1(ByVal IniFile As String, ByVal IniSection As String, ByVal IniKey As String, ByVal sDefault As String, ByVal sParam1 As String) As String
        Dim sBuffer As String
        Dim lBufferSize As Integer
        Dim lCharsRead As Integer
        Dim sTempString As String
        Dim lStartPos As Integer
        Dim sRet As String

        sBuffer = Space$(1024)
        lBufferSize = Len(sBuffer)
        lCharsRead = Kernel32.GetPrivateProfileStringA(IniSection, IniKey, "", sBuffer, lBufferSize, IniFile)
        If lCharsRead > 0 Then
            sTempString = Trim$(Left$(sBuffer, InStr(sBuffer, Chr(0)) - 1))
            sRet = Replace$(sTempString, "\n", vbCrLf)
        Else
            sRet = Replace$(sDefault, "\n", vbCrLf)
        End If
        ' Example: sRet "Saved %s files" has length 14 and gives lStartPos 7. Left keeps the 6
        ' characters "Saved ", sParam1 "3" is appended, and Right takes 14 - 8 = 6 characters,
        ' giving "Saved 3 files".
        lStartPos = InStr(1, sRet, "%s")
        OBSALINGetIniEntry1 = ""
        If (lStartPos > 0) Then
            OBSALINGetIniEntry1 = Left$(sRet, lStartPos - 1)
        Else
            Return sRet
        End If
        OBSALINGetIniEntry1 = OBSALINGetIniEntry1 + sParam1
        OBSALINGetIniEntry1 = OBSALINGetIniEntry1 + Right$(sRet, Len(sRet) - (lStartPos + 1))
    End Function
    'Function liest einen Eintrag aus der Registry, ohne auf Wow32Node zu verzeichten
    Function ObsalinReadRegistry(ByVal key As Long, ByVal SubKey As String, ByVal RegString As String) As String
        Dim buffer As Object = Nothing
        Dim regPath As String

        ' NoRegistryEntry is the sentinel that callers compare against, so a stored value with
        ' that exact text reads the same as a missing one.
        ObsalinReadRegistry = "NoRegistryEntry"
        ' key is the hive, RegistryHive.CurrentUser or RegistryHive.LocalMachine (the Win32 handle
        ' values &H80000001 and &H80000002). Any other key yields the sentinel.
        If key = RegistryHive.CurrentUser Then
            regPath = "HKEY_CURRENT_USER\" + SubKey
            ' Passing Nothing as the default makes a missing value and a missing key both come
            ' back as Nothing.
            buffer = Registry.GetValue(regPath, RegString, Nothing)
        ElseIf key = RegistryHive.LocalMachine Then
            regPath = "HKEY_LOCAL_MACHINE\" + SubKey
            buffer = Registry.GetValue(regPath, RegString, Nothing)
        End If

        If buffer Is Nothing Then
            ObsalinReadRegistry = "NoRegistryEntry"
        Else
            ' The value object is converted to String implicitly on return.
            ObsalinReadRegistry = buffer
        End If
    End Function
    ' Sprachliste aus der Registry
    Public Function ObsalinGetMacroLanguageJC() As String
        Dim Language As String
        ' Tries the per-user Java preferences first, then the machine-wide key, then the 32-bit
        ' machine view, stopping at the first value found.
        Language = ObsalinReadRegistry(RegistryHive.CurrentUser, "Software\JavaSoft\Prefs\OBSALIN Digital Office\eloenterprise", "language")
        If Language = "NoRegistryEntry" Then
            Language = ObsalinReadRegistry(RegistryHive.LocalMachine, "Software\JavaSoft\Prefs\OBSALIN Digital Office\eloenterprise", "language")
            If Language = "NoRegistryEntry" Then
                Language = ObsalinReadRegistry(RegistryHive.LocalMachine, "Software\Wow6432Node\JavaSoft\Prefs\OBSALIN Digital Office\eloenterprise", "language")
            End If
        End If
        ' Maps the short code to the section names used in language.ini. A missing value gives
        ' ENGLISH, while a code with no case, such as es, passes through unchanged and is used as
        ' the section name as it is.
        Select Case Language
            Case "NoRegistryEntry"
                Language = "ENGLISH"
            Case "de"
                Language = "GERMAN"
            Case "en"
                Language = "ENGLISH"
            Case "fr"
                Language = "FRENCH"
            Case "cs"
                Language = "CZECH"
            Case "da"
                Language = "DANISH"
            Case "pl"
                Language = "POLISH"
            Case "it"
                Language = "ITALIAN"
            Case "nl"
                Language = "Dutch"
        End Select

        ObsalinGetMacroLanguageJC = Language
    End Function

    Public Sub WriteLogfile(ByVal sTxt As String)
        ' Write Logfile
        Dim sFilename As String
        Dim logfile As System.IO.StreamWriter
        Dim nulPos As Integer

        ' GetTempPath ends with a directory separator, so the log file name is appended to it
        ' directly.
        sFilename = System.IO.Path.GetTempPath
        ' Anything after a null character is cut off before the name is appended.
        nulPos = InStr(sFilename, Chr(0))
        If nulPos > 0 Then
            sFilename = Left(sFilename, nulPos - 1)
        End If
        sFilename = sFilename & "ObsalinWordReg.log"
        ' The StreamWriter path constructor overwrites an existing file, so ObsalinWordReg.log
        ' holds only the text of the latest call.
        logfile = New System.IO.StreamWriter(sFilename)
        logfile.WriteLine(sTxt)
        logfile.Flush()
        logfile.Close()
    End Sub
End Class
