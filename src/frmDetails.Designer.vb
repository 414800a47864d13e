Partial Class frmDetails
    Inherits System.Windows.Forms.Form

    Friend WithEvents FG As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents lblDescr As System.Windows.Forms.Label
    Friend WithEvents TB As System.Windows.Forms.ToolBar
    Friend WithEvents tbbHidePwd As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbCopy As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbPaste As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbPwdGen As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbIE As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbSep As System.Windows.Forms.ToolBarButton
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents pnlDescr As System.Windows.Forms.Panel

    Private Sub InitializeComponent()
        '
        'FG
        '
        Me.FG.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.FG.AllowMerging = C1.Win.C1FlexGrid.AllowMergingEnum.Free
        Me.FG.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.FG.AutoResize = False
        Me.FG.BackColor = System.Drawing.SystemColors.Window
        Me.FG.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None
        Me.FG.Cols.Count = 3
        Me.FG.Cols.Fixed = 0
        Me.FG.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw
        Me.FG.ExtendLastCol = True
        Me.FG.KeyActionEnter = C1.Win.C1FlexGrid.KeyActionEnum.None
        Me.FG.Location = New System.Drawing.Point(0, 24)
        Me.FG.Rows.Count = 1
        Me.FG.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.FG.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row
        Me.FG.ShowButtons = C1.Win.C1FlexGrid.ShowButtonsEnum.Always
        Me.FG.ShowSort = False
        Me.FG.Size = New System.Drawing.Size(224, 240)
        Me.FG.Styles.Alternate.Border.Color = System.Drawing.Color.RoyalBlue
        Me.FG.Styles.Alternate.Border.Direction = C1.Win.C1FlexGrid.BorderDirEnum.Horizontal
        Me.FG.Styles.Alternate.ImageSpacing = 0
        Me.FG.Styles.Alternate.Margins = New System.Drawing.Printing.Margins(0, 0, 0, 0)
        Me.FG.Styles.Alternate.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter
        Me.FG.Styles.Alternate.Trimming = System.Drawing.StringTrimming.Character
        Me.FG.Styles.EmptyArea.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.FG.Styles.EmptyArea.Border.Color = System.Drawing.Color.Black
        Me.FG.Styles.EmptyArea.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
        Me.FG.Styles.EmptyArea.ImageSpacing = 0
        Me.FG.Styles.EmptyArea.Margins = New System.Drawing.Printing.Margins(0, 0, 0, 0)
        Me.FG.Styles.EmptyArea.Trimming = System.Drawing.StringTrimming.Character
        Me.FG.Styles.Fixed.BackColor = System.Drawing.Color.Transparent
        Me.FG.Styles.Fixed.Border.Color = System.Drawing.Color.Black
        Me.FG.Styles.Fixed.Border.Direction = C1.Win.C1FlexGrid.BorderDirEnum.Vertical
        Me.FG.Styles.Fixed.Border.Width = 2
        Me.FG.Styles.Fixed.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.FG.Styles.Fixed.ImageSpacing = 0
        Me.FG.Styles.Fixed.Margins = New System.Drawing.Printing.Margins(0, 0, 0, 0)
        Me.FG.Styles.Fixed.Trimming = System.Drawing.StringTrimming.Character
        Me.FG.Styles.Focus.Border.Color = System.Drawing.Color.Black
        Me.FG.Styles.Focus.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
        Me.FG.Styles.Focus.ImageSpacing = 0
        Me.FG.Styles.Focus.Margins = New System.Drawing.Printing.Margins(0, 4, 0, 0)
        Me.FG.Styles.Focus.Trimming = System.Drawing.StringTrimming.Character
        Me.FG.Styles.Frozen.BackColor = System.Drawing.Color.Beige
        Me.FG.Styles.Frozen.Border.Color = System.Drawing.Color.Black
        Me.FG.Styles.Frozen.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
        Me.FG.Styles.Frozen.ImageSpacing = 0
        Me.FG.Styles.Frozen.Margins = New System.Drawing.Printing.Margins(0, 0, 0, 0)
        Me.FG.Styles.Frozen.Trimming = System.Drawing.StringTrimming.Character
        Me.FG.Styles.Highlight.BackColor = System.Drawing.Color.Transparent
        Me.FG.Styles.Highlight.Border.Color = System.Drawing.Color.Black
        Me.FG.Styles.Highlight.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
        Me.FG.Styles.Highlight.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FG.Styles.Highlight.ImageSpacing = 0
        Me.FG.Styles.Highlight.Margins = New System.Drawing.Printing.Margins(0, 4, 0, 0)
        Me.FG.Styles.Highlight.Trimming = System.Drawing.StringTrimming.Character
        Me.FG.Styles.Normal.Border.Color = System.Drawing.Color.RoyalBlue
        Me.FG.Styles.Normal.Border.Direction = C1.Win.C1FlexGrid.BorderDirEnum.Horizontal
        Me.FG.Styles.Normal.ImageSpacing = 0
        Me.FG.Styles.Normal.Margins = New System.Drawing.Printing.Margins(0, 4, 0, 0)
        Me.FG.Styles.Normal.Trimming = System.Drawing.StringTrimming.Word
        Me.FG.Styles.Search.BackColor = System.Drawing.SystemColors.Highlight
        Me.FG.Styles.Search.Border.Color = System.Drawing.Color.RoyalBlue
        Me.FG.Styles.Search.Border.Direction = C1.Win.C1FlexGrid.BorderDirEnum.Horizontal
        Me.FG.Styles.Search.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.FG.Styles.Search.ImageSpacing = 0
        Me.FG.Styles.Search.Margins = New System.Drawing.Printing.Margins(0, 0, 0, 0)
        Me.FG.Styles.Search.Trimming = System.Drawing.StringTrimming.Word
        Me.FG.SupportInfo = "+wDWDnMAmg8SAbwOqAG4D+YAbg40AcgPnADqDhwAmw9fAd8ODgFgD1sB1g6FAQ=="
        '
        'lblDescr
        '
        Me.lblDescr.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblDescr.Location = New System.Drawing.Point(8, 8)
        Me.lblDescr.Size = New System.Drawing.Size(224, 16)
        Me.lblDescr.Text = "Details of"
        '
        'TB
        '
        Me.TB.Buttons.Add(Me.tbbHidePwd)
        Me.TB.Buttons.Add(Me.tbSep)
        Me.TB.Buttons.Add(Me.tbbCopy)
        Me.TB.Buttons.Add(Me.tbbPaste)
        Me.TB.Buttons.Add(Me.tbbPwdGen)
        Me.TB.Buttons.Add(Me.tbbIE)
        Me.TB.ImageList = Me.ImageList1
        ' The device shows the toolbar in the bottom bar, in front of the grid.
        Me.TB.Dock = DockStyle.Bottom
        '
        'tbbHidePwd
        '
        Me.tbbHidePwd.Style = System.Windows.Forms.ToolBarButtonStyle.ToggleButton
        '
        'tbSep
        '
        Me.tbSep.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        '
        'tbbPaste
        '
        Me.tbbPaste.Visible = False
        '
        'ImageList1
        '
        Me.ImageList1.ImageSize = New System.Drawing.Size(16, 16)
        '
        'pnlDescr
        '
        Me.pnlDescr.BackColor = System.Drawing.SystemColors.ControlText
        Me.pnlDescr.Location = New System.Drawing.Point(0, 24)
        Me.pnlDescr.Size = New System.Drawing.Size(240, 1)
        '
        'frmDetails
        '
        Me.Controls.Add(Me.TB)
        Me.Controls.Add(Me.pnlDescr)
        Me.Controls.Add(Me.lblDescr)
        Me.Controls.Add(Me.FG)
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Text = "Password Saver"

        On Error Resume Next
        Me.IP = New IP(FG)
        LoadButtons()
        InitializeFG()

    End Sub
End Class
