Partial Class frmNewPwd
    Private lblDescr As System.Windows.Forms.Label
    Private lblCurPwd As System.Windows.Forms.Label
    Private lblHint As System.Windows.Forms.Label
    Private lblCPWD As System.Windows.Forms.Label
    Private lblPWD As System.Windows.Forms.Label
    Private lblCaution As System.Windows.Forms.Label
    Private pnlDescr As System.Windows.Forms.Panel
    Private WithEvents txtCurPwd As System.Windows.Forms.TextBox
    Private WithEvents txtUserHint As System.Windows.Forms.TextBox
    Private WithEvents txtPassword1 As System.Windows.Forms.TextBox
    Private WithEvents txtPassword2 As System.Windows.Forms.TextBox
    Private WithEvents chkHideTyping As System.Windows.Forms.CheckBox
End Class
