Partial Class frmPwdGen
    Inherits System.Windows.Forms.Form

    Friend WithEvents cmdPaste As Button
    Private WithEvents txtPassword As TextBox
    Private WithEvents cmdGenerate As Button
    Private WithEvents NumUpDown As System.Windows.Forms.NumericUpDown
    Private WithEvents chbSpecSmbls As System.Windows.Forms.CheckBox
    Private WithEvents chbCaptlL As System.Windows.Forms.CheckBox
    Private WithEvents chbSmallL As System.Windows.Forms.CheckBox
    Private WithEvents chbNumbers As System.Windows.Forms.CheckBox
    Private WithEvents MM As Windows.Forms.MainMenu
    Dim lblDescr As Label, pnlDescr As Panel, lblPwdLen As Label
End Class
