Imports C1.Win.C1FlexGrid

Partial Class frmAddRecordTemplate
    Dim lblDescr As New Label
    Friend WithEvents txtRecName As New TextBox
    Dim lblFields As New Label
    Dim lblRecName As New Label
    Dim mnMain As New MainMenu
    Dim mnFields As New MenuItem
    Dim WithEvents mnuNew As New MenuItem
    Dim WithEvents mnuDelete As New MenuItem
    Dim WithEvents mnuMoveUp As New MenuItem
    Dim WithEvents mnuMoveDown As New MenuItem
    Dim WithEvents cmPopup As New ContextMenu
    Dim WithEvents cmNew As New MenuItem
    Dim WithEvents cmEdit As New MenuItem
    Dim WithEvents cmDelete As New MenuItem
    Dim WithEvents cmMoveUp As New MenuItem
    Dim WithEvents cmMoveDown As New MenuItem
    Dim mnuSep As New MenuItem
    Dim WithEvents mnuEdit As New MenuItem
    Dim WithEvents fgList As New C1.Win.C1FlexGrid.C1FlexGrid
    Dim lblRecIcon As New Label
    Dim PB As New PictureBox
    Dim WithEvents cmdIcon As New Button
    Dim pnlDescr As New Panel

    Private Sub InitializeComponent()
        lblDescr.Font = New Font("Tahoma", 9, FontStyle.Bold)
        With lblDescr
            .Location = New System.Drawing.Point(8, 8)
            .Size = New System.Drawing.Size(224, 16)
            .Text = "New Record Template"
        End With
        With lblFields
            .Location = New System.Drawing.Point(8, 80)
            .Size = New System.Drawing.Size(224, 16)
            .Text = "Fields:"
        End With
        With cmPopup.MenuItems
            .Add(cmNew)
            .Add(cmEdit)
            .Add(cmDelete)
            .Add(cmMoveUp)
            .Add(cmMoveDown)
        End With
        With cmNew
            .Text = "New"
        End With
        With cmEdit
            .Text = "Edit"
        End With
        With cmDelete
            .Text = "Delete"
        End With
        With cmMoveUp
            .Text = "Move Up"
        End With
        With cmMoveDown
            .Text = "Move Down"
        End With
        With txtRecName
            .Location = New Point(8, 48)
            .Size = New Size(152, 22)
            .Text = ""
            .ContextMenu = cmTextPopup
        End With
        With lblRecName
            .Location = New Point(8, 32)
            .Size = New Size(136, 16)
            .Text = "Record Name:"
        End With
        With mnMain.MenuItems
            .Add(mnFields)
        End With
        With mnFields.MenuItems
            .Add(mnuNew)
            .Add(mnuEdit)
            .Add(mnuDelete)
            .Add(mnuSep)
            .Add(mnuMoveUp)
            .Add(mnuMoveDown)
        End With
        With mnFields
            .Text = "&Fields"
        End With
        With mnuNew
            .Text = "&New"
        End With
        With mnuEdit
            .Text = "&Edit"
        End With
        With mnuDelete
            .Text = "&Delete"
        End With
        With mnuSep
            .Text = "-"
        End With
        With mnuMoveUp
            .Text = "Move &Up"
        End With
        With mnuMoveDown
            .Text = "&Move Down"
        End With
        With fgList
            .AllowDragging = AllowDraggingEnum.None
            .AllowResizing = AllowResizingEnum.None
            .AllowSorting = AllowSortingEnum.None
            .AutoResize = False
            .BackColor = SystemColors.Window
            .Cols.Count = 2
            .Cols.Fixed = 0
            .Font = New Font("Tahoma", 9, FontStyle.Regular)
            .KeyActionEnter = KeyActionEnum.None
            .Location = New Point(8, 96)
            .Rows.Count = 1
            .ScrollBars = ScrollBars.Vertical
            .SelectionMode = SelectionModeEnum.Row
            .ShowSort = False
            .Size = New Size(224, 128)
            .Styles.Alternate.BackColor = SystemColors.ActiveCaptionText
            .Styles.Alternate.Border.Color = SystemColors.ActiveCaption
            .Styles.EmptyArea.BackColor = Color.Transparent
            .Styles.EmptyArea.Border.Color = Color.Black
            .Styles.EmptyArea.Border.Style = BorderStyleEnum.None
            .Styles.Fixed.BackColor = SystemColors.Control
            .Styles.Fixed.Border.Color = SystemColors.ControlDark
            .Styles.Fixed.ForeColor = SystemColors.ControlText
            .Styles.Focus.BackColor = SystemColors.ActiveCaption
            .Styles.Focus.Border.Color = Color.Black
            .Styles.Focus.Border.Style = BorderStyleEnum.Raised
            .Styles.Focus.ForeColor = SystemColors.Info
            .Styles.Frozen.BackColor = Color.Beige
            .Styles.Frozen.Border.Color = Color.Black
            .Styles.Frozen.Border.Style = BorderStyleEnum.Raised
            .Styles.Highlight.BackColor = SystemColors.Highlight
            .Styles.Highlight.Border.Color = SystemColors.ActiveCaption
            .Styles.Highlight.ForeColor = SystemColors.HighlightText
            .Styles.Normal.Border.Color = Color.Black
            .Styles.Normal.Border.Style = BorderStyleEnum.Raised
            .Styles.Normal.Font = New Font("Tahoma", 9, FontStyle.Regular)
            .Styles.Search.BackColor = SystemColors.Highlight
            .Styles.Search.Border.Color = Color.Black
            .Styles.Search.Border.Style = BorderStyleEnum.Raised
            .Styles.Search.ForeColor = SystemColors.HighlightText
            .SupportInfo = "+wDWDnsHmggSAbwOoAa4COYAbg48BsgInADqDhQHmwhfAd8OBgZgCFsB1g6NBg=="
        End With
        With lblRecIcon
            .Location = New Point(168, 32)
            .Size = New Size(40, 16)
            .Text = "Icon:"
        End With
        With PB
            .Location = New Point(216, 28)
            .Size = New Size(16, 16)
        End With
        With cmdIcon
            .Location = New Point(168, 48)
            .Size = New Size(64, 22)
            .Text = "Change"
        End With
        With pnlDescr
            .BackColor = SystemColors.ControlText
            .Location = New Point(0, 24)
            .Size = New Size(240, 1)
        End With
        With Me
            .ClientSize = New System.Drawing.Size(240, 235)
            .Controls.Add(pnlDescr)
            .Controls.Add(cmdIcon)
            .Controls.Add(PB)
            .Controls.Add(lblRecIcon)
            .Controls.Add(fgList)
            .Controls.Add(lblFields)
            .Controls.Add(txtRecName)
            .Controls.Add(lblRecName)
            .Controls.Add(lblDescr)
            .Menu = mnMain
            .MinimizeBox = False
            .Text = "Password Saver"
        End With
    End Sub
End Class
