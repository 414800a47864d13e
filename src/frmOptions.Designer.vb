Partial Class frmOptions
	Inherits Form

	Private lblDescr As Label, pnlDescr As Panel
	Private WithEvents cmdCrypto As Button
	Private chkShowPwds As CheckBox, chkAutoSave As CheckBox, chkClearClip As CheckBox
	Private lblFont As Label, cmbFontSize As ComboBox
End Class
