Imports System.Windows.Forms
Imports Xunit

Public Class AutoSendDialogTests
    ''' <summary>Each button sets all three flags and ends the modal dialog without disposing it.</summary>
    <Theory>
    <InlineData("AutoTarget", True, False, False)>
    <InlineData("ManualTarget", False, True, False)>
    <InlineData("NoTransfer", False, False, False)>
    <InlineData("CancelBtn", False, False, True)>
    Public Sub EachButtonLeavesItsFlags(ByVal button As String, ByVal autoTarget As Boolean, ByVal manualTarget As Boolean, ByVal cancel As Boolean)
        Using dialog As New VelsaRex.AutoSendDialog()
            ' Each flag starts as the opposite of its expected value, so the assertion passes only
            ' if the button writes all three.
            dialog.bAutoTarget = Not autoTarget
            dialog.bManualTarget = Not manualTarget
            dialog.bCancelBtnPressed = Not cancel
            ' ShowDialog blocks until the dialog closes, so the click is made from Shown, once the
            ' dialog is on screen; the control is looked up by its Name.
            AddHandler dialog.Shown, Sub() DirectCast(dialog.Controls(button), Button).PerformClick()
            dialog.ShowDialog()

            Assert.False(dialog.IsDisposed)
            Assert.Equal({autoTarget, manualTarget, cancel}, {dialog.bAutoTarget, dialog.bManualTarget, dialog.bCancelBtnPressed})
        End Using
    End Sub
End Class
