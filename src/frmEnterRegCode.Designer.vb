Partial Class frmEnterRegCode
    Inherits Form

    Private lblDescr As Label
    Private pnlDescr As Panel
    Private lblUserName As Label
    Private lblUserCode As Label
    Private lblUserMail As Label
    Friend WithEvents txtUserName As TextBox
    Friend WithEvents txtUserCode As TextBox
    Friend WithEvents txtUserMail As TextBox
    Dim MM As MainMenu
End Class
