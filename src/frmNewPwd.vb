''' <summary>
''' Collects a new password, its confirmation and a hint, plus the current password when Mode is not
''' "NEW", and stores them in shared state. The caller sets Mode and calls PreLoad before each
''' showing. Closing the form while it is active does not close it. Instead, CheckPwd validates the
''' input, and ChangePwd writes either the user or the export password and hint. The result then
''' goes to myParent through DialogResultCallback, and the form hides so the same instance can be
''' reused. Closing while the form is not active reports Cancel and lets the close go ahead.
''' </summary>
Public Class frmNewPwd
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

#Region " Windows Form Designer generated code"
    ''' <summary>
    ''' Every control is built in code with fixed pixel bounds. The rows sit 24 pixels apart, and
    ''' the current-password row comes first so that PreLoad can remove it by shifting the rows
    ''' below it up.
    ''' </summary>
    Public Sub New(ByVal parent As IModelessDialogCallback)

        myParent = parent

        lblDescr = New Label
        With lblDescr
            .Parent = Me
            .Font = New Font("Tahoma", 9, FontStyle.Bold)
            .Bounds = New Rectangle(8, 8, 224, 16)
            .Text = "New Password and Hint"
        End With

        pnlDescr = New Panel
        With pnlDescr
            .Parent = Me
            .BackColor = SystemColors.ControlText
            .Bounds = New Rectangle(0, 24, 240, 1)
        End With

        'lblCurPwd
        lblCurPwd = New Label
        With lblCurPwd
            .Parent = Me
            .Bounds = New Rectangle(8, 64, 120, 16)
            .Text = "Current Password:"
            .TextAlign = ContentAlignment.TopRight
        End With

        'txtCurPwd
        txtCurPwd = New TextBox
        With txtCurPwd
            .Parent = Me
            .PasswordChar = "*"
            .Bounds = New Rectangle(128, 56, 107, 22)
        End With

        'lblPWD
        lblPWD = New Label
        With lblPWD
            .Parent = Me
            .Bounds = New Rectangle(8, 88, 120, 16)
            .Text = "New Password:"
            .TextAlign = ContentAlignment.TopRight
        End With

        'txtPassword1
        txtPassword1 = New TextBox
        With txtPassword1
            .Parent = Me
            .PasswordChar = "*"
            .Bounds = New Rectangle(128, 80, 107, 22)
        End With

        'lblCPWD
        lblCPWD = New Label
        With lblCPWD
            .Parent = Me
            .Bounds = New Rectangle(8, 112, 120, 18)
            .Text = "Confirm Password:"
            .TextAlign = ContentAlignment.TopRight
        End With

        'txtPassword2
        txtPassword2 = New TextBox
        With txtPassword2
            .Parent = Me
            .PasswordChar = "*"
            .Bounds = New Rectangle(128, 104, 107, 22)
        End With

        'lblHint
        lblHint = New Label
        With lblHint
            .Parent = Me
            .Bounds = New Rectangle(64, 144, 64, 16)
            .Text = "Hint:"
            .TextAlign = ContentAlignment.TopRight
        End With

        'txtUserHint
        txtUserHint = New TextBox
        With txtUserHint
            .Parent = Me
            .Multiline = True
            .Bounds = New Rectangle(128, 128, 107, 40)
            .Text = ""
        End With

        'lblCaution
        lblCaution = New Label
        With lblCaution
            .Parent = Me
            .ForeColor = Color.Black
            .Bounds = New Rectangle(8, 176, 224, 128)
            .Text = _
                "Do not lose this password. It will not be possible to open the " & _
                "file and access your data without the correct, original password. " & _
                "Please consider this very seriously."
        End With

        'chkHideTyping
        chkHideTyping = New CheckBox
        With chkHideTyping
            .Parent = Me
            .Checked = True
            .Bounds = New Rectangle(128, 32, 96, 16)
            .Text = "Hide Typing"
        End With

        MM = New MainMenu
        Menu = MM

        'IP
        On Error Resume Next
        ' From here to the end of the constructor, any runtime error is skipped, so the form is
        ' still built if creating IP raises one.
        IP = New IP(Nothing)

        MinimizeBox = False

        Text = "Password Saver"
    End Sub

    ''' <summary>
    ''' Called only from CheckPwd, after the input has passed validation. In "NEW" mode the hint is
    ''' also copied to RestoreUserHint. A change to an existing password sets TreeChanged instead.
    ''' LoginSucceeded is how the caller learns that a password was stored.
    ''' </summary>
    Private Sub ChangePwd()
        ' For an export, the export password and hint are set instead of the user's own.
        If ExportPending Then
            ExportPwd = txtPassword1.Text
            ExportHint = txtUserHint.Text
        Else
            UserPwd = txtPassword1.Text
            UserHint = txtUserHint.Text
            If Mode = "NEW" Then
                RestoreUserHint = UserHint
            Else
                TreeChanged = True
            End If
        End If
        LoginSucceeded = True
    End Sub
#End Region

#Region " Variable declaration "
    Dim MM As MainMenu
    Dim IP As IP

    Public myParent As IModelessDialogCallback
    Public LoginSucceeded As Boolean
    Public Mode As String

    Private FormActivated As Boolean
#End Region

    ''' <summary>
    ''' Resets the text boxes and LoginSucceeded, then puts every row back at its default top before
    ''' any shift. Without that reset, calling it again in "NEW" mode would move the rows up a
    ''' second time.
    ''' </summary>
    Public Sub PreLoad()
        LoginSucceeded = False
        txtPassword1.Text = ""
        txtPassword2.Text = ""
        txtUserHint.Text = ""
        txtCurPwd.Text = ""

        lblPWD.Top = 88
        lblCPWD.Top = 112
        lblHint.Top = 144
        txtPassword1.Top = 80
        txtPassword2.Top = 104
        txtUserHint.Top = 128
        lblCaution.Top = 176

        lblCurPwd.Visible = True
        txtCurPwd.Visible = True

        ' In "NEW" mode there is no current password, so its row is hidden and every row below
        ' moves up by one text-box height. For example, with a height of 22, lblPWD goes from 88
        ' to 66 and txtPassword1 from 80 to 58.
        If Mode = "NEW" Then
            Dim YDIF As Integer = txtCurPwd.Height
            lblCurPwd.Visible = False
            txtCurPwd.Visible = False
            lblPWD.Top -= YDIF
            lblCPWD.Top -= YDIF
            lblHint.Top -= YDIF
            txtPassword1.Top -= YDIF
            txtPassword2.Top -= YDIF
            txtUserHint.Top -= YDIF
            lblCaution.Top -= YDIF
        End If
    End Sub

    Private Sub cmdCancel_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Chr(0) as PasswordChar shows the typed characters. After the toggle, focus returns to the
    ''' new-password box.
    ''' </summary>
    Private Sub chkHideTyping_CheckStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkHideTyping.CheckStateChanged
        If chkHideTyping.Checked Then
            txtPassword1.PasswordChar = "*"
            txtPassword2.PasswordChar = "*"
            txtCurPwd.PasswordChar = "*"
        Else
            txtPassword1.PasswordChar = Chr(0)
            txtPassword2.PasswordChar = Chr(0)
            txtCurPwd.PasswordChar = Chr(0)
        End If
        txtPassword1.Focus()
    End Sub

    ''' <summary>
    ''' Each text box's GotFocus points the shared cmTextPopup menu and its Textbox at the box that
    ''' now has focus. Errors are skipped.
    ''' </summary>
    Private Sub txtCurPwd_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCurPwd.GotFocus
        On Error Resume Next
        txtCurPwd.ContextMenu = cmTextPopup
        cmTextPopup.Textbox = txtCurPwd
        If Not IP.Enabled Then IP.Enabled = True 'ver 1.1.1.7
    End Sub

    Private Sub txtPassword1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPassword1.GotFocus
        On Error Resume Next
        txtPassword1.ContextMenu = cmTextPopup
        cmTextPopup.Textbox = txtPassword1
        If Not IP.Enabled Then IP.Enabled = True 'ver 1.1.1.7
    End Sub

    Private Sub txtPassword2_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPassword2.GotFocus
        On Error Resume Next
        txtPassword2.ContextMenu = cmTextPopup
        cmTextPopup.Textbox = txtPassword2
        If Not IP.Enabled Then IP.Enabled = True 'ver 1.1.1.7
    End Sub

    Private Sub txtUserHint_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUserHint.GotFocus
        On Error Resume Next
        txtUserHint.ContextMenu = cmTextPopup
        cmTextPopup.Textbox = txtUserHint
        If Not IP.Enabled Then IP.Enabled = True 'ver 1.1.1.7
    End Sub

    ''' <summary>
    ''' Widths come from the primary screen's width, not the form's, leaving equal margins on both
    ''' sides. On a 240-pixel screen, lblDescr and lblCaution (left 8) get 224, and pnlDescr (left
    ''' 0) spans the full 240.
    ''' </summary>
    Private Sub frmNewPwd_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        With lblDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With

        With pnlDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With

        With lblCaution
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
    End Sub

    ''' <summary>
    ''' Handles every close request. When the form is not active, Cancel is reported and the close
    ''' goes ahead normally.
    ''' </summary>
    Private Sub frmNewPwd_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Not FormActivated Then
            myParent.DialogResultCallback(DialogResult.Cancel, Me)
            Exit Sub
        End If

        ' Cancelling the close keeps the form alive. Every path below ends either by leaving it
        ' open or by reporting back and hiding it.
        e.Cancel = True

        ' When AccessGranted fails, OK is reported without validating or storing anything, so
        ' LoginSucceeded keeps the False that PreLoad set.
        If Not AccessGranted() Then
            MsgBox("Trial period has expired." & vbCrLf & _
                   "File Saving - Disabled." & vbCrLf & _
                   "Data Exporting - Disabled." & vbCrLf & _
                   "Password Generating - Disabled." & vbCrLf & _
                   "Templates Managing - Disabled." & vbCrLf & _
                   "Select Help->Registration item for registration information." _
                   , MsgBoxStyle.Information)

            myParent.DialogResultCallback(DialogResult.OK, Me)
            Hide()

            Exit Sub
        End If

        ' Answering Yes to the retry prompt keeps the form open with focus on the new password.
        ' Answering No falls through, reports OK and hides the form with nothing stored.
        If CheckPwd() Then
            If Mode <> "NEW" Then
                MsgBox("The Password has been changed successfully", _
                    MsgBoxStyle.Information)
            End If
        Else
            If MsgBox("Wrong password! Try again?", _
                MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                txtPassword1.Focus()
                Exit Sub
            End If
        End If
        myParent.DialogResultCallback(DialogResult.OK, Me)
        Hide()
    End Sub

    ''' <summary>
    ''' The new password must be non-empty and match the confirmation. Outside "NEW" mode, the
    ''' current password must also equal UserPwd. Any failure falls off the end of the function and
    ''' returns False.
    ''' </summary>
    Private Function CheckPwd() As Boolean
        If Mode = "NEW" Then
            If txtPassword1.Text <> "" And txtPassword1.Text = txtPassword2.Text Then
                ChangePwd()
                Return True
            End If
        Else
            If txtPassword1.Text <> "" And txtPassword1.Text = txtPassword2.Text And UserPwd = txtCurPwd.Text Then
                ChangePwd()
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' FormActivated records whether the form is in the foreground. The Closing handler uses it to
    ''' tell a user close from other closes.
    ''' </summary>
    Private Sub frmNewPwd_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        FormActivated = True
    End Sub

    Private Sub frmNewPwd_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        FormActivated = False
    End Sub

    'in case user clicks on selected text and start typing -remove selected text
    Public Function PreFilterMessage(ByRef m As  _
     Microsoft.WindowsCE.Forms.Message, _
     Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean _
     Implements IMessageFilter.PreFilterMessage

        ' CurText starts as Nothing. The Select Case True picks the first focused box in the order
        ' listed.
        Dim CurText As TextBox

        ' The first focused box in this order is used.
        Select Case True
            Case txtCurPwd.Focused
                CurText = txtCurPwd
            Case txtPassword1.Focused
                CurText = txtPassword1
            Case txtPassword2.Focused
                CurText = txtPassword2
            Case txtUserHint.Focused
                CurText = txtUserHint
        End Select

        ' When none of the four boxes has focus, the selection values are left unchanged.
        If CurText Is Nothing Then Return True
        With CurText

            ' On a left-button press in the focused box, its selection start and length are saved
            ' to SelStart and SelLength. If nothing is selected, only SelLength is reset to 0 and
            ' SelStart keeps its old value.
            If m.Msg = WM_LBUTTONDOWN Then
                'selected text clicked
                If .SelectedText <> "" Then 'ver 1.1.1.7
                    SelStart = .SelectionStart
                    SelLength = .SelectionLength
                Else
                    SelLength = 0
                End If
            End If
        End With
        ' Returns True for every message, whether or not a box had focus or the message was a
        ' click.
        Return True
    End Function
End Class
