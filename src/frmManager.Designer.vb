Partial Class frmManager
    Inherits System.Windows.Forms.Form
    Private lblDescr As System.Windows.Forms.Label
    Private pnlDescr As System.Windows.Forms.Panel
    Private cmPopup As System.Windows.Forms.ContextMenu
    Private mnMain As System.Windows.Forms.MainMenu
    Private WithEvents mnEdit As System.Windows.Forms.MenuItem
    Private WithEvents mnuNew As System.Windows.Forms.MenuItem
    Private WithEvents mnuEdit As System.Windows.Forms.MenuItem
    Private WithEvents mnuDelete As System.Windows.Forms.MenuItem
    Private mnuSep As System.Windows.Forms.MenuItem
    Private WithEvents mnuMoveUp As System.Windows.Forms.MenuItem
    Private WithEvents mnuMoveDown As System.Windows.Forms.MenuItem
    Private WithEvents cmNew As System.Windows.Forms.MenuItem
    Private WithEvents cmEdit As System.Windows.Forms.MenuItem
    Private WithEvents cmDelete As System.Windows.Forms.MenuItem
    Private WithEvents cmMoveUp As System.Windows.Forms.MenuItem
    Private WithEvents cmMoveDown As System.Windows.Forms.MenuItem
    Private WithEvents fgList As C1.Win.C1FlexGrid.C1FlexGrid

#Region "Windows Form Designer generated code"
    Private Sub InitializeComponent()
        '
        'cmPopup
        '
        Me.cmPopup.MenuItems.Add(Me.cmNew)
        Me.cmPopup.MenuItems.Add(Me.cmEdit)
        Me.cmPopup.MenuItems.Add(Me.cmDelete)
        Me.cmPopup.MenuItems.Add(Me.cmMoveUp)
        Me.cmPopup.MenuItems.Add(Me.cmMoveDown)
        '
        'cmNew
        '
        Me.cmNew.Text = "New"
        '
        'cmEdit
        '
        Me.cmEdit.Text = "Edit"
        '
        'cmDelete
        '
        Me.cmDelete.Text = "Delete"
        '
        'cmMoveUp
        '
        Me.cmMoveUp.Text = "Move Up"
        '
        'cmMoveDown
        '
        Me.cmMoveDown.Text = "Move Down"
        '
        'lblDescr
        '
        Me.lblDescr.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblDescr.Location = New System.Drawing.Point(8, 8)
        Me.lblDescr.Size = New System.Drawing.Size(224, 16)
        Me.lblDescr.Text = "Folder Manager"
        '
        'mnMain
        '
        Me.mnMain.MenuItems.Add(Me.mnEdit)
        '
        'mnEdit
        '
        Me.mnEdit.MenuItems.Add(Me.mnuNew)
        Me.mnEdit.MenuItems.Add(Me.mnuEdit)
        Me.mnEdit.MenuItems.Add(Me.mnuDelete)
        Me.mnEdit.MenuItems.Add(Me.mnuSep)
        Me.mnEdit.MenuItems.Add(Me.mnuMoveUp)
        Me.mnEdit.MenuItems.Add(Me.mnuMoveDown)
        Me.mnEdit.Text = "&Edit"
        '
        'mnuNew
        '
        Me.mnuNew.Text = "&New"
        '
        'mnuEdit
        '
        Me.mnuEdit.Text = "&Edit"
        '
        'mnuDelete
        '
        Me.mnuDelete.Text = "&Delete"
        '
        'mnuSep
        '
        Me.mnuSep.Text = "-"
        '
        'mnuMoveUp
        '
        Me.mnuMoveUp.Text = "Move &Up"
        '
        'mnuMoveDown
        '
        Me.mnuMoveDown.Text = "&Move Down"
        '
        'fgList
        '
        Me.fgList.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.fgList.AllowEditing = False
        Me.fgList.AllowResizing = C1.Win.C1FlexGrid.AllowResizingEnum.None
        Me.fgList.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.fgList.AutoResize = False
        Me.fgList.BackColor = System.Drawing.SystemColors.Window
        Me.fgList.Cols.Count = 1
        Me.fgList.Cols.Fixed = 0
        Me.fgList.ContextMenu = Me.cmPopup
        Me.fgList.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.fgList.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Never
        Me.fgList.KeyActionEnter = C1.Win.C1FlexGrid.KeyActionEnum.None
        Me.fgList.Location = New System.Drawing.Point(0, 32)
        Me.fgList.Rows.Count = 0
        Me.fgList.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.fgList.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row
        Me.fgList.ShowSort = False
        Me.fgList.Size = New System.Drawing.Size(224, 200)
        Me.fgList.Styles.Alternate.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.fgList.Styles.Alternate.Border.Color = System.Drawing.SystemColors.ActiveCaption
        Me.fgList.Styles.EmptyArea.BackColor = System.Drawing.Color.Transparent
        Me.fgList.Styles.EmptyArea.Border.Color = System.Drawing.Color.Black
        Me.fgList.Styles.EmptyArea.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
        Me.fgList.Styles.Fixed.BackColor = System.Drawing.SystemColors.Control
        Me.fgList.Styles.Fixed.Border.Color = System.Drawing.SystemColors.ControlDark
        Me.fgList.Styles.Fixed.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fgList.Styles.Focus.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.fgList.Styles.Focus.Border.Color = System.Drawing.Color.Black
        Me.fgList.Styles.Focus.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        Me.fgList.Styles.Focus.Margins.Left = 8
        Me.fgList.Styles.Focus.ForeColor = System.Drawing.SystemColors.Info
        Me.fgList.Styles.Frozen.BackColor = System.Drawing.Color.Beige
        Me.fgList.Styles.Frozen.Border.Color = System.Drawing.Color.Black
        Me.fgList.Styles.Frozen.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        Me.fgList.Styles.Highlight.BackColor = System.Drawing.SystemColors.Highlight
        Me.fgList.Styles.Highlight.Border.Color = System.Drawing.SystemColors.ActiveCaption
        Me.fgList.Styles.Highlight.Margins.Left = 8
        Me.fgList.Styles.Highlight.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.fgList.Styles.Normal.Border.Color = System.Drawing.Color.Black
        Me.fgList.Styles.Normal.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        Me.fgList.Styles.Normal.Margins.Left = 8
        Me.fgList.Styles.Normal.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.fgList.Styles.Search.BackColor = System.Drawing.SystemColors.Highlight
        Me.fgList.Styles.Search.Border.Color = System.Drawing.Color.Black
        Me.fgList.Styles.Search.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        Me.fgList.Styles.Search.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.fgList.SupportInfo = "+wDWDnsDkgwSAbwOoAKwDOYAbg48AsAMnADqDhQDkwxfAd8OBgJoDFsB1g6NAg=="
        Me.fgList.Rows.Fixed = 0
        Me.fgList.Cols.DefaultSize = Me.fgList.Width
        '
        'pnlDescr
        '
        Me.pnlDescr.BackColor = System.Drawing.SystemColors.ControlText
        Me.pnlDescr.Location = New System.Drawing.Point(0, 24)
        Me.pnlDescr.Size = New System.Drawing.Size(240, 1)
        '
        'frmManager
        '
        Me.ClientSize = New System.Drawing.Size(240, 243)
        Me.Controls.Add(Me.pnlDescr)
        Me.Controls.Add(Me.fgList)
        Me.Controls.Add(Me.lblDescr)
        Me.Menu = Me.mnMain
        Me.MinimizeBox = False
        Me.Text = "Password Saver"

    End Sub
#End Region

End Class
