Partial Public Class frmFind
	Inherits System.Windows.Forms.Form

	Private WithEvents txtFind As System.Windows.Forms.TextBox
	Private WithEvents cmdFind As System.Windows.Forms.Button
	Private WithEvents chkFolder As System.Windows.Forms.CheckBox
	Private WithEvents chkRecord As System.Windows.Forms.CheckBox
	Private WithEvents chkField As System.Windows.Forms.CheckBox
    Private WithEvents fgList As C1.Win.C1FlexGrid.C1FlexGrid
	Private WithEvents cmdGo As System.Windows.Forms.Button
    Dim lblDescr As System.Windows.Forms.Label
    Dim pnlDescr As System.Windows.Forms.Panel
    Dim MM As System.Windows.Forms.MainMenu
End Class
