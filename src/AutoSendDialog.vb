Option Strict Off
Option Explicit On

''' <summary>
''' Each button sets all three flags, so a reused instance never keeps an earlier answer.
''' </summary>
Friend Class AutoSendDialog
    Inherits System.Windows.Forms.Form

    '// Dieses Dialogfenster ist optional! Die Entscheidung kann auch
    '// über den Konfigurationsfile automatisch getroffen werden.
    '// In den öffentlichen Variablen wird festgehalten was gemacht wurde
    '// bzw. was gemacht werden soll.

    Public bAutoTarget As Boolean
    '  // Soll automatisch nachgesehen werden ob eine ablageniveaucode.lst Datei im
    '  // identischen Verzeichnis existiert, in welcher das Ablageziel für diese
    '  // Email definiert ist? Wenn nicht, dann soll das Ablageziel manuell erfolgen

    Public bManualTarget As Boolean
    ' // Soll die Ablage dieser Email manuell erfolgen? Kann man zum Beispiel
    ' // dann durchführen wenn Emails in andere OBSALIN Verzeichnisse als focus abgelegt
    ' // werden sollen.

    Public bCancelBtnPressed As Boolean
    '  // Soll die Ablage grundsätzlich abgebrochen werden? In manchen Fällen
    '  // soll eine Email macht automatisch sondern vom Anwender entschieden
    '  // abgelegt werden. Hintergrund war die Frage was man tun soll wenn eine
    '  // andere Email auf gleiche Nummer wie gerade abgelegte Email assigniert ist

    Public bDebugMode As Boolean
    ' // Soll der Debugmodus aktiviert werden?


    Private Sub AutoTarget_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles AutoTarget.Click
        bAutoTarget = True
        bManualTarget = False
        bCancelBtnPressed = False
        ' Hide instead of Close ends a modal ShowDialog without disposing the form, so the caller
        ' can still read the flags afterwards.
        Me.Hide()
    End Sub
    ''' <summary>
    ''' Cancel differs from NoTransfer only by bCancelBtnPressed.
    ''' </summary>
    Private Sub CancelBtn_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CancelBtn.Click
        bAutoTarget = False
        bManualTarget = False
        bCancelBtnPressed = True
        Me.Hide()
    End Sub
    Private Sub AutoSendDialog_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

    End Sub
    Private Sub ManualTarget_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ManualTarget.Click
        bAutoTarget = False
        bManualTarget = True
        bCancelBtnPressed = False
        Me.Hide()
    End Sub
    ''' <summary>
    ''' All three flags False means this email is not filed. Closing with the title bar X sets no
    ''' flag, so a fresh instance reads the same way.
    ''' </summary>
    Private Sub NoTransfer_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles NoTransfer.Click
        bAutoTarget = False
        bManualTarget = False
        bCancelBtnPressed = False
        Me.Hide()
    End Sub
End Class
