Partial Public Class frmLogin
    Inherits System.Windows.Forms.Form

    Private WithEvents cmdHint As Button
    Private WithEvents txtPassword As TextBox
    Private WithEvents chbHide As CheckBox
    Private WithEvents cmdOK As Button
    Private lblDescr As Label
    Private pnlDescr As Panel
    Private lblFileName As Label
    Private MM As MainMenu

End Class
