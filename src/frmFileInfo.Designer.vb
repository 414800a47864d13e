Partial Class frmFileInfo
    Inherits System.Windows.Forms.Form

    Private lblFileName As System.Windows.Forms.Label
    Private lblFFileName As System.Windows.Forms.Label
    Private lblModif As System.Windows.Forms.Label
    Private lblFModif As System.Windows.Forms.Label
    Private lblCrypt As System.Windows.Forms.Label
    Private lblAlgs As System.Windows.Forms.Label
    Private lblFCrypt As System.Windows.Forms.Label
    Private lblFAlgs As System.Windows.Forms.Label
    Private pnlDescr As System.Windows.Forms.Panel
    Private lblDescr As System.Windows.Forms.Label
End Class
