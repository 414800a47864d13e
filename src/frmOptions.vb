' Builds an options dialog in code, fills its controls from the global g_cSettings store with
' PreLoad, and writes the values back when the form closes. Reads pass a default for each key,
' while writes pass Nothing. On a close while the form is active, the settings are saved and the
' font size is applied to the main tree. The parent is then told OK through DialogResultCallback,
' and the form hides instead of closing so it can be shown again. The form also acts as the
' callback target for the cryptography form it opens.
Imports Microsoft.WindowsCE.Forms

Public Class frmOptions
	Implements IMessageFilter, IModelessDialogCallback

	Private myParent As IModelessDialogCallback

	''' <summary>
	''' Set by Activated and cleared by Deactivate; Closing treats a close while inactive as Cancel
	''' and a close while active as OK.
	''' </summary>
	Private FormActivated As Boolean

	Public Sub New(ByVal parent As IModelessDialogCallback)
		MyBase.New()

		myParent = parent

		lblDescr = New Label()
		lblDescr.Parent = Me
		lblDescr.Font = New System.Drawing.Font("Tahoma", 9, FontStyle.Bold)
		lblDescr.Bounds = New System.Drawing.Rectangle(8, 8, 224, 16)
		lblDescr.Text = "Options"

		pnlDescr = New Panel()
		pnlDescr.Parent = Me
		pnlDescr.BackColor = System.Drawing.SystemColors.ControlText
		pnlDescr.Bounds = New System.Drawing.Rectangle(0, 24, 240, 1)

		chkShowPwds = New CheckBox()
		chkShowPwds.Parent = Me
		chkShowPwds.Bounds = New System.Drawing.Rectangle(8, 32, 224, 24)
		chkShowPwds.Text = "Show Passwords"
		chkAutoSave = New CheckBox()
		chkAutoSave.Parent = Me
		chkAutoSave.Bounds = New System.Drawing.Rectangle(8, 56, 224, 24)
		chkAutoSave.Text = "Auto save on closing file"
		chkClearClip = New CheckBox()
		chkClearClip.Parent = Me
		chkClearClip.Bounds = New System.Drawing.Rectangle(8, 80, 224, 24)
		chkClearClip.Text = "Clear clipboard on closing file"

		cmbFontSize = New ComboBox()
		cmbFontSize.Parent = Me
		cmbFontSize.Items.Add("Small")
		cmbFontSize.Items.Add("Normal")
		cmbFontSize.Items.Add("Large")
		cmbFontSize.Bounds = New System.Drawing.Rectangle(64, 107, 168, 22)
		lblFont = New Label()
		lblFont.Parent = Me
		lblFont.Bounds = New System.Drawing.Rectangle(8, 112, 80, 16)
		lblFont.Text = "Font size:"

		cmdCrypto = New Button()
		cmdCrypto.Parent = Me
		cmdCrypto.Bounds = New System.Drawing.Rectangle(8, 136, 104, 24)
		cmdCrypto.Text = "Cryptography"

		Me.MinimizeBox = False
		Me.Text = "Password Saver"
	End Sub

	''' <summary>
	''' Check boxes are stored as 1 or 0, and font sizes as the Singles 8, 9 or 12; a stored size
	''' matching none of these leaves the combo text unchanged.
	''' </summary>
	Public Sub PreLoad()
		chkClearClip.Checked = CBool(g_cSettings("ClearClip", 1).Value)
		chkShowPwds.Checked = CBool(g_cSettings("ShowPwds", 0).Value)
		chkAutoSave.Checked = CBool(g_cSettings("AutoSave", 0).Value)
		' For example, a stored 12 selects "Large", and a missing key falls back to 9, giving
		' "Normal".
		Select Case g_cSettings("FontSize", CSng(9)).Value
			Case CSng(8)
				cmbFontSize.Text = "Small"
			Case CSng(9)
				cmbFontSize.Text = "Normal"
			Case CSng(12)
				cmbFontSize.Text = "Large"
		End Select
	End Sub
	Private Sub frmOptions_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
		If Me.FormActivated = False Then
			myParent.DialogResultCallback(DialogResult.Cancel, Me)
		Else
			' Written as 1 or 0 so that PreLoad's CBool reads it back as the same check state.
			g_cSettings("ClearClip", Nothing).Value = IIf(chkClearClip.Checked, 1, 0)
			g_cSettings("ShowPwds", Nothing).Value = IIf(chkShowPwds.Checked, 1, 0)
			g_cSettings("AutoSave", Nothing).Value = IIf(chkAutoSave.Checked, 1, 0)
			' Text other than the three items leaves FontSize at its previous value.
			Select Case cmbFontSize.Text
				Case "Small"
					g_cSettings("FontSize", Nothing).Value = CSng(8)
				Case "Normal"
					g_cSettings("FontSize", Nothing).Value = CSng(9)
				Case "Large"
					g_cSettings("FontSize", Nothing).Value = CSng(12)
			End Select
			' Reads back with a default of 9 in case no font size was ever stored.
			fMain.FGTree.Font = New Font("Tahoma", CSng(g_cSettings("FontSize", CSng(9)).Value), FontStyle.Regular)

			myParent.DialogResultCallback(DialogResult.OK, Me)
			' Cancelling the close and hiding keeps this instance and its controls alive for the
			' next time it is shown.
			e.Cancel = True
			Me.Hide()
		End If
	End Sub

	Private Sub frmOptions_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
		Me.FormActivated = True
	End Sub

	Private Sub frmOptions_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
		Me.FormActivated = False
	End Sub

	''' <summary>
	''' Reuses the single fSelectCrypt instance, pointing its parent back at this form so its result
	''' returns through DialogResultCallback; PreLoad runs after ShowForm.
	''' </summary>
	Private Sub cmdCrypto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCrypto.Click
		If fSelectCrypt Is Nothing Then
			fSelectCrypt = New frmSelectCrypt(Me)
		Else
			fSelectCrypt.myParent = Me
		End If
		ShowForm(fSelectCrypt, Me)
		fSelectCrypt.PreLoad()

	End Sub

	Public Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean Implements IMessageFilter.PreFilterMessage
		Return True
	End Function

	''' <summary>
	''' A Cancel from the child closes this form as well, which passes through Closing; any other
	''' result shows this form again.
	''' </summary>
	Public Sub DialogResultCallback(ByVal result As System.Windows.Forms.DialogResult, ByVal frm As System.Windows.Forms.Form) Implements IModelessDialogCallback.DialogResultCallback
		If result = DialogResult.Cancel Then
			Me.Close()
		Else
			Me.Show()
		End If
	End Sub

	''' <summary>
	''' Stretches the header label and rule to the screen width with equal margins; a left of 8 on a
	''' 240-wide screen gives a width of 224.
	''' </summary>
	Private Sub frmOptions_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
		With lblDescr
			.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - (.Left * 2)
		End With
		With pnlDescr
			.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - (.Left * 2)
		End With
	End Sub
End Class
