' A login dialog that builds its controls in code, checks a typed password when the form closes,
' and reports back through myParent. PreLoad must run before each showing, because it creates IP
' and resets the caption, file label, masking and LoginSucceeded. The FormActivated flag is set in
' Activated and cleared in Deactivate. Closing uses it to choose between two paths: an inactive
' form just reports Cancel, while an active one cancels the close, checks the password, reports OK
' and hides itself. The message filter records the password box selection on mouse-down.
Partial Public Class frmLogin

    Implements IMessageFilter

    Public myParent As IModelessDialogCallback

    Private IP As IP
    Public FileName As String
    Public LoginSucceeded As Boolean

    ''' <summary>
    ''' Lets Closing tell a close made while the form is active, such as through cmdOK, from any
    ''' other close.
    ''' </summary>
    Private FormActivated As Boolean

    Public Sub New(ByVal parent As IModelessDialogCallback)
        MyBase.New()

        'Init controls
        myParent = parent

        lblDescr = New Label()
        With lblDescr
            .Parent = Me
            .Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
            .Bounds = New Rectangle(8, 8, 224, 16)
            .Text = "Login"
        End With

        pnlDescr = New Panel()
        With pnlDescr
            .Parent = Me
            .BackColor = System.Drawing.SystemColors.ControlText
            .Bounds = New Rectangle(0, 24, 240, 1)
        End With

        lblFileName = New Label()
        With lblFileName
            .Parent = Me
            .ForeColor = System.Drawing.Color.Black
            .Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
            .Bounds = New Rectangle(8, 28, 224, 16)
            .Text = ""
        End With

        chbHide = New CheckBox()
        With chbHide
            .Parent = Me
            .Bounds = New Rectangle(8, 46, 224, 16)
            .Text = "Hide Typing"
        End With

        txtPassword = New TextBox()
        With txtPassword
            .Parent = Me
            .Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
            .PasswordChar = "*"
            .Bounds = New Rectangle(8, 64, 224, 19)
            .Text = ""
        End With

        cmdOK = New Button()
        With cmdOK
            .Parent = Me
            .Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
            .Bounds = New Rectangle(8, 88, 72, 24)
            .Text = "Ok"
        End With

        cmdHint = New Button()
        With cmdHint
            .Parent = Me
            .Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
            .Bounds = New Rectangle(88, 88, 72, 24)
            .Text = "Hint"
        End With

        MM = New MainMenu()
        Menu = MM

        MinimizeBox = False
        Text = "Password Saver"
    End Sub

    Private Sub cmdHint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHint.Click
        MsgBox(RestoreUserHint, MsgBoxStyle.Information, "Hint")
        With txtPassword
            .Focus()
            .SelectAll()
        End With
    End Sub


    Private Sub frmLogin_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        On Error Resume Next
        txtPassword.Focus()
        On Error GoTo 0

        FormActivated = True
    End Sub

    Public Sub PreLoad()
        On Error Resume Next

        IP = New IP(Nothing)

        ' The caption depends on PSLocked, because a locked session is checked against UserPwd
        ' instead of the file.
        lblDescr.Text = IIf(PSLocked, "Enter password to Unlock", "Login")
        lblFileName.Text = ShortFileName(FileName)
        LoginSucceeded = False
        ' Typing starts masked on every showing, whatever the user chose last time.
        chbHide.Checked = True

        cmTextPopup.Textbox = txtPassword
        With txtPassword
            .ContextMenu = cmTextPopup
            .Text = ""
            .Focus()
        End With
    End Sub

    ' CheckedChanged, as Mono raises no CheckStateChanged when PreLoad sets Checked.
    Private Sub chbHide_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chbHide.CheckedChanged
        ' Chr(0) as PasswordChar turns masking off, so the typed text shows plainly.
        txtPassword.PasswordChar = IIf(chbHide.Checked, "*", Chr(0))
        txtPassword.Focus()
    End Sub

    Private Sub txtPassword_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPassword.GotFocus
        On Error Resume Next
        ' If PreLoad has not run yet, IP is Nothing, and On Error Resume Next swallows the
        ' resulting error.
        If Not IP.Enabled Then IP.Enabled = True
    End Sub

    Private Sub frmLogin_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        With lblDescr
            ' The width is the screen width minus the left margin on both sides. For a 240-pixel
            ' screen and Left = 8, that gives 224, matching the bounds set in New.
            .Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - .Left * 2
            lblFileName.Width = .Width
            txtPassword.Width = .Width
        End With

        pnlDescr.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
    End Sub

    Private Sub frmLogin_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim Data As String

        If Not FormActivated Then
            myParent.DialogResultCallback(System.Windows.Forms.DialogResult.Cancel, Me)
        Else
            ' The close is always cancelled on this path, so the same instance stays alive and is
            ' only hidden once it has reported back.
            e.Cancel = True
            ' ErrMsg is cleared first, so any message found afterwards belongs to this attempt.
            ErrMsg = ""
            RestoreUserPwd = txtPassword.Text

            'Check/Get Password
            If RestoreUserPwd = "" Then
                ' An empty password fails with no ErrMsg, so it leads to the "Try again?" prompt.
                LoginSucceeded = False
            ElseIf PSLocked Then
                LoginSucceeded = (RestoreUserPwd = UserPwd)
            Else
                LoginSucceeded = DecryptData(FileName, Data)
            End If

            ' Data is only filled by DecryptData, so the XML is parsed only after a successful
            ' decrypt in the unlocked case.
            If LoginSucceeded And Not PSLocked Then
                ' On success, CommandLine is cleared and the decrypted text replaces the shared
                ' xmlDoc. This path has no error handling, so LoadXml throws on malformed data.
                CommandLine = ""
                xmlDoc = New System.Xml.XmlDocument()
                xmlDoc.LoadXml(Data)
            Else
                If Not LoginSucceeded Then
                    If ErrMsg <> "" Then
                        MsgBox(ErrMsg, MsgBoxStyle.Exclamation)
                        FileName = ""
                    Else
                        ' Yes leaves the form open and skips the callback, so the user can retype.
                        ' No clears FileName and falls through to report OK.
                        If MsgBox("Wrong Password. Try again?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation) = MsgBoxResult.Yes Then
                            With txtPassword
                                .Focus()
                                .SelectAll()
                            End With
                            Exit Sub
                        Else
                            FileName = ""
                        End If
                    End If
                End If
            End If

            ' OK is reported whether or not the login worked, so the caller must read
            ' LoginSucceeded and FileName. FileName is empty after an error message or a declined
            ' retry.
            myParent.DialogResultCallback(System.Windows.Forms.DialogResult.OK, Me)
            Hide()
        End If
    End Sub

    Private Sub frmLogin_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        FormActivated = False
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

    Public Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean Implements IMessageFilter.PreFilterMessage
        With txtPassword
            If .Focused Then
                ' On a left-button press in the focused box, the current selection is saved to
                ' SelStart and SelLength, or SelLength is zeroed when nothing is selected.
                If m.Msg = WM_LBUTTONDOWN Then
                    If .SelectedText <> "" Then
                        SelStart = .SelectionStart
                        SelLength = .SelectionLength
                    Else
                        SelLength = 0
                    End If
                End If
            End If
        End With

        ' The function returns True every time, whatever message arrives.
        PreFilterMessage = True
    End Function

End Class
