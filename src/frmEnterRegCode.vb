''' <summary>
''' Shows a form for entering a registration name, e-mail and code, with every control created and
''' placed in the constructor. PreLoad clears the three fields and focuses the name box, and it is
''' meant to run before each showing, because closing hides this form rather than disposing it, so
''' the same instance is reused. Closing does the real work: while the form is active, the trimmed
''' code, name and e-mail go to RegMeNow, and its Boolean result decides between a thank-you
''' message, another try, or reporting OK to the parent. A close while the form is not active
''' reports Cancel instead. The message filter records the focused box's selection on each tap into
''' SelStart and SelLength.
''' </summary>
Public Class frmEnterRegCode
    Implements IMessageFilter

    ''' <summary>
    ''' Set once in the constructor. Closing reports each outcome through it, either Cancel or OK,
    ''' except when the user chooses to try again.
    ''' </summary>
    Dim myParent As IModelessDialogCallback
    Dim IP As IP
    ''' <summary>
    ''' True between Activated and Deactivate. Closing uses it to tell a close made by the user on
    ''' the active form from a close while the form is in the background.
    ''' </summary>
    Dim FormActivated As Boolean
    Public Sub New(ByVal parent As IModelessDialogCallback)
        MyBase.New()

        myParent = parent

        lblDescr = New Label
        With lblDescr
            .Parent = Me
            .Font = New Font("Tahoma", 9, FontStyle.Bold)
            .Bounds = New Rectangle(8, 8, 224, 16)
            .Text = "Enter Registration Code"
        End With

        pnlDescr = New Panel
        With pnlDescr
            .Parent = Me
            .BackColor = Color.Black
            .Bounds = New Rectangle(0, 24, 240, 1)
        End With

        lblUserName = New Label
        With lblUserName
            .Parent = Me
            .Bounds = New Rectangle(8, 32, 226, 16)
            .Text = "Registration Name:"
        End With

        txtUserName = New TextBox
        With txtUserName
            .Parent = Me
            .Bounds = New Rectangle(8, 48, 224, 22)
            .Text = ""
        End With

        lblUserMail = New Label
        With lblUserMail
            .Parent = Me
            .Bounds = New Rectangle(8, 72, 225, 16)
            .Text = "Registration e-Mail:"
        End With

        txtUserMail = New TextBox
        With txtUserMail
            .Parent = Me
            .Bounds = New Rectangle(8, 88, 224, 22)
            .Text = ""
        End With

        lblUserCode = New Label
        With lblUserCode
            .Parent = Me
            .Bounds = New Rectangle(8, 112, 225, 16)
            .Text = "Registration Code:"
        End With

        txtUserCode = New TextBox
        With txtUserCode
            .Parent = Me
            .Bounds = New Rectangle(8, 128, 224, 22)
            .Text = ""
        End With

        MM = New MainMenu
        ' From here on, errors are ignored. If creating IP fails, the menu, MinimizeBox and
        ' caption are still set.
        On Error Resume Next
        IP = New IP(Nothing)
        Me.Menu = MM
        Me.MinimizeBox = False
        Me.Text = "Password Saver"
    End Sub

    ''' <summary>
    ''' Without this call, text from the last use would remain in the fields, since the hidden form
    ''' keeps its controls.
    ''' </summary>
    Public Sub PreLoad()
        On Error Resume Next
        txtUserCode.Text = ""
        txtUserName.Text = ""
        txtUserMail.Text = ""
        txtUserName.Focus()
    End Sub

    ''' <summary>
    ''' Widths follow the primary screen, not the form. On a 240-pixel screen, lblDescr at Left 8
    ''' gets 240 - 16 = 224, and pnlDescr at Left 0 spans the full 240. Every field and caption then
    ''' copies lblDescr's width.
    ''' </summary>
    Private Sub frmEnterRegCode_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        With lblDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
        With pnlDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
        With lblDescr
            lblUserName.Width = .Width
            lblUserCode.Width = .Width
            txtUserName.Width = .Width
            txtUserCode.Width = .Width
            txtUserMail.Width = .Width
            lblUserMail.Width = .Width
        End With
    End Sub

    ''' <summary>
    ''' Each GotFocus handler points the shared cmTextPopup at the box that now has focus, so its
    ''' commands act on that box. It also turns IP on if it is off.
    ''' </summary>
    Private Sub txtUserName_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUserName.GotFocus
        On Error Resume Next
        txtUserName.ContextMenu = cmTextPopup
        cmTextPopup.Textbox = txtUserName
        If Not IP.Enabled Then IP.Enabled = True
    End Sub

    Private Sub txtUserCode_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUserCode.GotFocus
        On Error Resume Next
        txtUserCode.ContextMenu = cmTextPopup
        cmTextPopup.Textbox = txtUserCode
        If Not IP.Enabled Then IP.Enabled = True
    End Sub

    Private Sub frmEnterRegCode_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Not FormActivated Then
            myParent.DialogResultCallback(DialogResult.Cancel, Me)
        Else
            ' Cancel is set before checking, so the close never completes here. On success, or
            ' when a retry is declined, the form is only hidden.
            e.Cancel = True
            Dim ans As Boolean = RegMeNow(Trim(txtUserCode.Text), Trim(txtUserName.Text), Trim(txtUserMail.Text))
            If ans Then
                MsgBox("Thank you for the registration!", MsgBoxStyle.Information)
            Else
                ' Answering Yes leaves without calling the parent, with the code selected for
                ' retyping. Answering No falls through, and the parent receives OK although
                ' registration failed.
                If MsgBox("Incorrect registration key or email. Try again?", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    With txtUserCode
                        .Focus()
                        .SelectAll()
                    End With
                    Exit Sub
                End If
            End If
            myParent.DialogResultCallback(DialogResult.OK, Me)
            Me.Hide()
        End If
    End Sub

    Private Sub frmEnterRegCode_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        FormActivated = True
    End Sub

    Private Sub frmEnterRegCode_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        FormActivated = False
    End Sub

    ''' <summary>
    ''' Y and X are not used. The focused box is chosen in the order code, name, e-mail, and the
    ''' function returns True on every path.
    ''' </summary>
    Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean Implements IMessageFilter.PreFilterMessage
        Dim CurText As TextBox = Nothing
        Select Case True
            Case txtUserCode.Focused : CurText = txtUserCode
            Case txtUserName.Focused : CurText = txtUserName
            Case txtUserMail.Focused : CurText = txtUserMail
        End Select
        If CurText Is Nothing Then Return True
        With CurText
            ' On a tap the selection is saved to SelStart and SelLength. With nothing selected
            ' only SelLength is reset to 0, and SelStart keeps its old value.
            If m.Msg = WM_LBUTTONDOWN Then
                If .SelectedText <> "" Then
                    SelStart = .SelectionStart
                    SelLength = .SelectionLength
                Else
                    SelLength = 0
                End If
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Same steps as the other GotFocus handlers, for the e-mail box.
    ''' </summary>
    Private Sub txtUserMail_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUserMail.GotFocus
        On Error Resume Next
        txtUserMail.ContextMenu = cmTextPopup
        cmTextPopup.Textbox = txtUserMail
        If Not IP.Enabled Then IP.Enabled = True
    End Sub
End Class
