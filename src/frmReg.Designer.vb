Partial Class frmReg
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
    Private WithEvents cmdOrder As System.Windows.Forms.Button
    Private WithEvents cmdRegister As System.Windows.Forms.Button
    Dim lblDescr As System.Windows.Forms.Label
    Dim pnlDescr As System.Windows.Forms.Panel
    Dim lblInform1 As System.Windows.Forms.Label
#End Region
End Class
