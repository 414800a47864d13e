Partial Public Class frmAbout
    Inherits System.Windows.Forms.Form

    Private PictureBox1 As System.Windows.Forms.PictureBox
    Private lblProduct As System.Windows.Forms.Label
    Private lblReg As System.Windows.Forms.Label
    Private pnlDescr As System.Windows.Forms.Panel
    Private lblDescr As System.Windows.Forms.Label
End Class
