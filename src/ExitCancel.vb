''' <summary>
''' A confirmation dialog whose message and button captions are chosen by the MSG value passed to
''' the constructor. The caller shows the form and then reads DialogResult: the confirm path returns
''' OK and the cancel path returns Cancel, each closing the form.
''' </summary>
Public Class ExitCancel

    Public Enum MSG
        msgEXIT = 0
        msgUnsaved = 3
        msgNoLinked = 4
        msgWantRemove = 5
        msgDeleteCropped = 6
    End Enum

    Private Const MSG_EXIT As String = "There is no cropped face. Are you sure you want to exit?"
    Private Const MSG_UNSAVED As String = "There are unsaved changes. Do you want to exit?"
    Private Const MSG_NOLINKED As String = "There are no IDs linked to the SSN. Do you want to exit?"
    Private Const MSG_WANT_REMOVE As String = "Are you sure you want to remove this ID image?"
    Private Const MSG_DELETE_CROPPED As String = "This will delete the ID and the cropped face.  Do you want to proceed?"
    Private Const BTN_OK_EXIT As String = "Exit"
    Private Const BTN_OK_INSERTED As String = "Inserted"
    Private Const BTN_OK_YES As String = "Yes"
    Private Const BTN_CANCEL_NO As String = "No"

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The caller reads this value after the form closes; OK means the user agreed to the
        ' prompt shown in lblMessage.
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' InitializeComponent must run first so that lblMessage, btnExit and btnCancel exist before
    ''' their fonts and texts are assigned.
    ''' </summary>
    Public Sub New(ByVal enmMsg As MSG)
        InitializeComponent()
        ' Using the system message box font makes this dialog match a standard message box.
        lblMessage.Font = SystemFonts.MessageBoxFont
        btnCancel.Font = SystemFonts.MessageBoxFont
        btnExit.Font = SystemFonts.MessageBoxFont
       
        ' msgEXIT sets only the exit caption, so btnCancel keeps its designer text; a MSG value
        ' that matches no case leaves all three controls as the designer set them.
        Select Case enmMsg
            Case MSG.msgEXIT
                lblMessage.Text = MSG_EXIT
                btnExit.Text = BTN_OK_EXIT
            Case MSG.msgUnsaved
                lblMessage.Text = MSG_UNSAVED
                btnExit.Text = BTN_OK_YES
                btnCancel.Text = BTN_CANCEL_NO
            Case MSG.msgNoLinked
                lblMessage.Text = MSG_NOLINKED
                btnExit.Text = BTN_OK_YES
                btnCancel.Text = BTN_CANCEL_NO
            Case MSG.msgDeleteCropped
                lblMessage.Text = MSG_DELETE_CROPPED
                btnExit.Text = BTN_OK_YES
                btnCancel.Text = BTN_CANCEL_NO
            Case MSG.msgWantRemove
                lblMessage.Text = MSG_WANT_REMOVE
                btnExit.Text = BTN_OK_YES
                btnCancel.Text = BTN_CANCEL_NO
        End Select
    End Sub

End Class
