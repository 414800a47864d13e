Partial Public Class frmOpenRecent
    Inherits System.Windows.Forms.Form

    Private WithEvents cmdOK As System.Windows.Forms.Button
    Private WithEvents cmdNew As System.Windows.Forms.Button
    Private WithEvents cmdBrowse As System.Windows.Forms.Button
    Private WithEvents mnuClearRecent As System.Windows.Forms.MenuItem
    Private WithEvents mnuHelp As System.Windows.Forms.MenuItem
    Private pnlDescr As System.Windows.Forms.Panel
    Private lblDescr As System.Windows.Forms.Label
    Private fgFiles As C1.Win.C1FlexGrid.C1FlexGrid
    Private OFD As System.Windows.Forms.OpenFileDialog
    Private SFD As System.Windows.Forms.SaveFileDialog
    Private cmPopup As System.Windows.Forms.ContextMenu
    Private mnMain As System.Windows.Forms.MainMenu

End Class
