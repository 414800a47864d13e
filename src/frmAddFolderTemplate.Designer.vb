Partial Public Class frmAddFolderTemplate
    Inherits System.Windows.Forms.Form

    Private WithEvents fgList As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents txtFolderName As System.Windows.Forms.TextBox
    Private lblDescr As System.Windows.Forms.Label
    Private pnlDescr As System.Windows.Forms.Panel
    Private lblFolderIcon As System.Windows.Forms.Label
    Private lblFolderName As System.Windows.Forms.Label
    Private MM As System.Windows.Forms.MainMenu
    Private PB As System.Windows.Forms.ProgressBar
End Class
