Imports PwdSaver.PictureButton
Imports Microsoft.WindowsCE.Forms

''' <summary>
''' Password generator dialog that is hidden and reused rather than closed; the owner calls PreLoad
''' before each showing and receives the result through myParent's callback.
''' </summary>
Public Class frmPwdGen : Implements IMessageFilter

    ''' <summary>
    ''' Receives DialogResultCallback with OK or Cancel when the form tries to close.
    ''' </summary>
    Public myParent As IModelessDialogCallback
    Dim IP As IP
    ''' <summary>
    ''' Set on Activated and cleared on Deactivate; the Closing handler uses it to tell a user close
    ''' from any other close.
    ''' </summary>
    Dim FormActivated As Boolean
    ''' <summary>
    ''' Stays Nothing until the first PreLoad, which creates the button only once so the control is
    ''' not added again when the form is reused.
    ''' </summary>
    Dim CopyButton As PwdSaver.PictureButton
    Sub New(ByVal parent As IModelessDialogCallback)
        MyBase.New()
        Me.myParent = parent
        ' Every later construction step is under Resume Next, so one failing step is skipped and
        ' the rest of the form is still built.
        On Error Resume Next
        Me.IP = New IP(Nothing)
        Me.MM = New System.Windows.Forms.MainMenu

        Me.chbNumbers = New System.Windows.Forms.CheckBox
        Me.chbNumbers.Parent = Me
        chbNumbers.Bounds = New System.Drawing.Rectangle(8, 32, 224, 16)
        chbNumbers.Text = "Numbers: 0-9"

        Me.chbSmallL = New System.Windows.Forms.CheckBox
        Me.chbSmallL.Parent = Me
        chbSmallL.Bounds = New System.Drawing.Rectangle(8, 48, 224, 16)
        chbSmallL.Text = "Small Letters : a-z"


        Me.chbCaptlL = New System.Windows.Forms.CheckBox
        Me.chbCaptlL.Parent = Me
        chbCaptlL.Bounds = New System.Drawing.Rectangle(8, 64, 224, 16)
        chbCaptlL.Text = "Capital Letters: A-Z"

        Me.chbSpecSmbls = New System.Windows.Forms.CheckBox
        Me.chbSpecSmbls.Parent = Me
        chbSpecSmbls.Bounds = New System.Drawing.Rectangle(8, 80, 224, 16)
        chbSpecSmbls.Text = "Special Symbols: !@#$%^"

        Me.lblPwdLen = New System.Windows.Forms.Label
        Me.lblPwdLen.Parent = Me
        lblPwdLen.Bounds = New System.Drawing.Rectangle(8, 104, 120, 16)
        lblPwdLen.Text = "Password Length:"


        Me.NumUpDown = New System.Windows.Forms.NumericUpDown
        Me.NumUpDown.Parent = Me
        NumUpDown.Bounds = New System.Drawing.Rectangle(128, 104, 58, 20)
        NumUpDown.Minimum = 1
        NumUpDown.Value = 1

        Me.cmdGenerate = New System.Windows.Forms.Button
        Me.cmdGenerate.Parent = Me
        cmdGenerate.Bounds = New System.Drawing.Rectangle(8, 128, 76, 26)
        cmdGenerate.Text = "Generate"

        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.txtPassword.Parent = Me
        txtPassword.Bounds = New System.Drawing.Rectangle(88, 128, 112, 22)
        txtPassword.Text = ""
        ' cmTextPopup is attached here, but its Textbox is only set in PreLoad, so PreLoad must
        ' run before the popup is used.
        txtPassword.ContextMenu = cmTextPopup

        lblDescr = New Label
        lblDescr.Parent = Me
        lblDescr.Font = New Font("Tahoma", 9, FontStyle.Bold)
        lblDescr.Bounds = New Rectangle(8, 8, 224, 16)
        lblDescr.Text = "Password Generator"

        Me.cmdPaste = New System.Windows.Forms.Button
        Me.cmdPaste.Parent = Me
        cmdPaste.Bounds = New System.Drawing.Rectangle(8, 160, 224, 16 + 10)
        cmdPaste.Text = "Paste to filed and close"

        pnlDescr = New Panel
        pnlDescr.Parent = Me
        pnlDescr.BackColor = System.Drawing.SystemColors.ControlText
        pnlDescr.Bounds = New Rectangle(0, 24, 240, 1)
        Me.Menu = Me.MM
        Me.MinimizeBox = False

        Me.Text = "Password Saver"

    End Sub
    Private Sub cmdGenerate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGenerate.Click
        ' Charset starts as Nothing; Len of Nothing is 0, so with no boxes checked the loop runs
        ' but appends nothing and the field ends empty.
        Dim tInt As Long, tStr$, Charset$
        If chbNumbers.Checked Then Charset = "1234567890"
        If chbSmallL.Checked Then Charset &= "abcdefghijklmnopqrstuvwxyz"
        If chbCaptlL.Checked Then Charset &= "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        If chbSpecSmbls.Checked Then Charset &= "!@#$%^"
        tStr = ""
        ' Four random bytes per character are read as a UInt32 and reduced modulo the charset
        ' length, plus 1 because Mid is 1-based. With all four sets (10+26+26+6 = 68 chars), a
        ' value of 135 gives 135 Mod 68 = 67, so Mid takes character 68, "^".
        Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider, rndBytes(3) As Byte
        ' One character per step, so the password length equals the NumUpDown value.
        For tInt = 1 To CType(NumUpDown.Value, Long)

            rng.GetBytes(rndBytes)
            If Len(Charset) > 0 Then tStr &= Mid(Charset, CInt(BitConverter.ToUInt32(rndBytes, 0) Mod CUInt(Len(Charset))) + 1, 1)

        Next
        Me.txtPassword.Text = tStr
    End Sub

    ''' <summary>
    ''' Restores the last saved choices from g_cSettings, clears any earlier password, and re-syncs
    ''' the Generate button to the restored checkboxes.
    ''' </summary>
    Public Sub PreLoad()
        cmTextPopup.Textbox = txtPassword
        chbCaptlL.Checked = CBool(g_cSettings("SimbolBigChecked", 1).Value)
        chbNumbers.Checked = CBool(g_cSettings("SimbolNumberChecked", 1).Value)
        chbSmallL.Checked = CBool(g_cSettings("SimbolSmallChecked", 1).Value)
        chbSpecSmbls.Checked = CBool(g_cSettings("SimbolSpecChecked", 0).Value)
        NumUpDown.Value = g_cSettings("GenPwdLength", 8).Value
        Me.txtPassword.Text = ""

        ' The form is reused, so its copy button is made at the first PreLoad only.
        If CopyButton Is Nothing Then
            CopyButton = New PwdSaver.PictureButton
            With CopyButton
                .BackColor = Color.White
                .BackgroundImage = GetResImage("copy1")
                .PressedImage = GetResImage("copydown")
                ' Placed 9 px right of the password box and 5 px below its top, so it follows the
                ' box if the box moves.
                .Location = New Point(txtPassword.Left + txtPassword.Width + 4 + 5, txtPassword.Top + 5)
                .Size = New Size(16, 16)
                AddHandler .Click, AddressOf CopyButtonClick
            End With
            Me.Controls.Add(CopyButton)
        End If
        CheckGenerateButton()
    End Sub

    Private Sub CopyButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        ' Nothing is copied while no password has been generated.
        If Me.txtPassword.Text = "" Then Exit Sub
        ClipBrd.SetClipboardText(Me.txtPassword.Text)

    End Sub

    ''' <summary>
    ''' When the form was not active, the owner gets Cancel and the close goes ahead. Otherwise the
    ''' close is cancelled, the checkbox states (as 1 or 0) and the length are saved, the owner gets
    ''' OK, and the form is only hidden for reuse.
    ''' </summary>
    Private Sub frmPwdGen_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Not Me.FormActivated Then Me.myParent.DialogResultCallback(DialogResult.Cancel, Me) : Exit Sub
        e.Cancel = True : g_cSettings("SimbolBigChecked", Nothing).Value = IIf(chbCaptlL.Checked, 1, 0) : g_cSettings("SimbolNumberChecked", Nothing).Value = IIf(chbNumbers.Checked, 1, 0)
        g_cSettings("SimbolSmallChecked", Nothing).Value = IIf(chbSmallL.Checked, 1, 0) : g_cSettings("SimbolSpecChecked", Nothing).Value = IIf(chbSpecSmbls.Checked, 1, 0)
        g_cSettings("GenPwdLength", Nothing).Value = Me.NumUpDown.Value : Me.myParent.DialogResultCallback(DialogResult.OK, Me)
        Me.Hide()
    End Sub

    Private Sub txtPassword_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPassword.GotFocus
        On Error Resume Next
        ' Resume Next above keeps a failure here from breaking focus handling.
        If Not Me.IP.Enabled Then Me.IP.Enabled = True
    End Sub

    Private Sub chbNumbers_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chbNumbers.CheckStateChanged
        CheckGenerateButton()
    End Sub
    Private Sub CheckGenerateButton()
        ' Generate is enabled only when at least one character set is checked, which keeps
        ' cmdGenerate_Click from running with an empty charset. Each checkbox handler below calls
        ' this.
        If chbNumbers.Checked Or chbSmallL.Checked Or chbCaptlL.Checked Or chbSpecSmbls.Checked = True Then cmdGenerate.Enabled = True Else cmdGenerate.Enabled = False
    End Sub
    Private Sub chbSmallL_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chbSmallL.CheckStateChanged
        CheckGenerateButton()
    End Sub
    Private Sub chbCaptlL_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chbCaptlL.CheckStateChanged
        CheckGenerateButton()
    End Sub
    Private Sub chbSpecSmbls_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chbSpecSmbls.CheckStateChanged
        CheckGenerateButton()
    End Sub

    ''' <summary>
    ''' Clamps typed text before it reaches Value: a number above Maximum (100 by default, since it
    ''' is never set) becomes Maximum, 0 or below becomes Minimum (1), and non-numeric text is
    ''' replaced by the current Value.
    ''' </summary>
    Private Sub NumUpDown_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles NumUpDown.Validating
        With NumUpDown
            If IsNumeric(.Text) Then
                If CType(.Text, Double) > CType(.Maximum, Double) Then .Text = .Maximum
                If CType(.Text, Double) <= 0 Then .Text = .Minimum
                .Value = CDec(.Text)
            Else
                .Text = .Value
            End If
        End With
    End Sub

    Private Sub cmdPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPaste.Click
        ' GeneratedPWD must be set before Close, because Close runs the Closing handler, which
        ' reports OK to the owner while the form is still active.
        GeneratedPWD = Me.txtPassword.Text : Me.Close()
    End Sub

    Private Sub frmPwdGen_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        Me.FormActivated = False
    End Sub

    Private Sub frmPwdGen_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Me.FormActivated = True
    End Sub

    ''' <summary>
    ''' Only a left-button press inside the focused password box has an effect: it stores that box's
    ''' selection in SelStart and SelLength, or sets SelLength to 0 when nothing is selected. The
    ''' function returns True for every message.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean Implements IMessageFilter.PreFilterMessage
        With txtPassword
            If .Focused = True Then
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
        Return True
    End Function

    ''' <summary>
    ''' Stretches the header label and the separator line across the screen, leaving equal margins
    ''' on both sides. On a 240 px screen the label (Left 8) becomes 224 wide and the line (Left 0)
    ''' becomes 240.
    ''' </summary>
    Private Sub frmPwdGen_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        With lblDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
        With pnlDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
    End Sub
End Class
