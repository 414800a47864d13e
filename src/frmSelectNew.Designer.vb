Partial Class frmSelectNew
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtNew As System.Windows.Forms.TextBox
    Private WithEvents fgList As C1.Win.C1FlexGrid.C1FlexGrid
    Private lblDescr As System.Windows.Forms.Label
    Private pnlDescr As System.Windows.Forms.Panel
    Private lblNew As System.Windows.Forms.Label
    Private MM As System.Windows.Forms.MainMenu
End Class
