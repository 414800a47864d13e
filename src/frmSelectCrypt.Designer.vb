Option Strict Off
Option Explicit On
Partial Class frmSelectCrypt
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
    Private WithEvents cmbProv As System.Windows.Forms.ComboBox
    Dim lblDescr As System.Windows.Forms.Label
    Dim pnlDescr As System.Windows.Forms.Panel
    Dim lblProv As System.Windows.Forms.Label
    Dim lblAlgs As System.Windows.Forms.Label
    Dim lblHash As System.Windows.Forms.Label
    Dim cmbHash As System.Windows.Forms.ComboBox
    Dim lblData As System.Windows.Forms.Label
    Dim cmbData As System.Windows.Forms.ComboBox
    Dim chkShowNew As System.Windows.Forms.CheckBox
    Dim chkShowSaveAs As System.Windows.Forms.CheckBox
#End Region
End Class
