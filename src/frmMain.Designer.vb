Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Dim WithEvents mnuOptions As MenuItem
    Dim WithEvents mnuHomePage As MenuItem
    Dim WithEvents mnuAbout As MenuItem
    Dim WithEvents cmAddFolder As MenuItem
    Dim WithEvents cmAddRecord As MenuItem
    Dim WithEvents cmExport As MenuItem
    Dim WithEvents cmPopup As ContextMenu
    Dim WithEvents mnuRename As MenuItem
    Dim WithEvents cmBinPopup As ContextMenu
    Dim WithEvents cmEmpty As MenuItem
    Dim WithEvents mnuDuplicate As MenuItem
    Dim WithEvents mnuEdit As MenuItem
    Dim WithEvents cmBinItemPopup As ContextMenu
    Dim WithEvents mnuDelete As MenuItem
    Dim WithEvents cmRestore As MenuItem
    Dim WithEvents mnuTools As MenuItem
    Dim WithEvents cmDelete1 As MenuItem
    Dim WithEvents mnuDetails As MenuItem
    Dim WithEvents mnuExportAll As MenuItem
    Dim WithEvents cmDetails As MenuItem
    Dim WithEvents mnuChgPwd As MenuItem
    Dim WithEvents mnuNewRec As MenuItem
    Dim WithEvents mnuNewFld As MenuItem
    Dim WithEvents mnuSaveAs As MenuItem
    Dim WithEvents mnuPwdGen As MenuItem
    Dim WithEvents mnuFileInfo As MenuItem
    Friend WithEvents FGTree As C1.Win.C1FlexGrid.C1FlexGrid
    Private WithEvents Tb As ToolBar
    Dim WithEvents mnuHelpT As MenuItem
    Dim WithEvents mnuRMngr As MenuItem
    Dim WithEvents mnuFMngr As MenuItem
    Dim WithEvents mnuReg As MenuItem
    Dim WithEvents mnuFind As MenuItem
    Private WithEvents tbLock As ToolBarButton

    Private mnMainMenu As MainMenu
    Private mnEdit As MenuItem
    Private mnuSep1 As MenuItem
    Private mnuSep6 As MenuItem
    Private mnuSep7 As MenuItem
    Private mnuSep8 As MenuItem
    Private mnuHelp As MenuItem
    Private mnuSep9 As MenuItem
    Private mnuSep10 As MenuItem
    Private cmSep3 As MenuItem
    Private SFD As SaveFileDialog
    Private mnuNew As MenuItem
    Private PB As ProgressBar

#Region " Windows Form Designer generated code "

    Private Sub InitializeComponent()
        Me.mnMainMenu.MenuItems.Add(mnuNew)
        Me.mnMainMenu.MenuItems.Add(mnEdit)
        Me.mnMainMenu.MenuItems.Add(mnuTools)
        Me.mnMainMenu.MenuItems.Add(mnuHelp)
        mnuNew.MenuItems.Add(mnuNewRec)
        mnuNew.MenuItems.Add(mnuNewFld)
        mnuNew.Text = "New"
        mnuNewRec.Text = "Record"
        mnuNewFld.Text = "Folder"
        mnEdit.MenuItems.Add(mnuDetails)
        mnEdit.MenuItems.Add(mnuSep1)
        mnEdit.MenuItems.Add(mnuRename)
        mnEdit.MenuItems.Add(mnuEdit)
        mnEdit.MenuItems.Add(mnuDuplicate)
        mnEdit.MenuItems.Add(mnuDelete)
        mnEdit.Text = "&Edit"
        mnuDetails.Text = "Details"
        mnuSep1.Text = "-"
        mnuRename.Text = "&Rename"
        mnuEdit.Text = "&Edit"
        mnuDuplicate.Text = "Du&plicate"
        mnuDelete.Text = "&Delete"
        mnuTools.MenuItems.Add(mnuChgPwd)
        mnuTools.MenuItems.Add(mnuPwdGen)
        mnuTools.MenuItems.Add(mnuFind)
        mnuTools.MenuItems.Add(mnuSep6)
        mnuTools.MenuItems.Add(mnuExportAll)
        mnuTools.MenuItems.Add(mnuSaveAs)
        mnuTools.MenuItems.Add(mnuSep7)
        mnuTools.MenuItems.Add(mnuFMngr)
        mnuTools.MenuItems.Add(mnuRMngr)
        mnuTools.MenuItems.Add(mnuSep8)
        mnuTools.MenuItems.Add(mnuOptions)
        mnuTools.Text = "&Tools"
        mnuChgPwd.Text = "&Change Password"
        mnuPwdGen.Text = "&Password Generator"
        mnuFind.Text = "&Find..."
        mnuSep6.Text = "-"
        mnuExportAll.Text = "Export &All Data To File"
        mnuSaveAs.Text = "Save As"
        mnuSep7.Text = "-"
        mnuFMngr.Text = "Manage Folder Templates"
        mnuRMngr.Text = "Manage &Record Templates"
        mnuSep8.Text = "-"
        mnuOptions.Text = "&Options"
        mnuHelp.MenuItems.Add(mnuHelpT)
        mnuHelp.MenuItems.Add(mnuSep9)
        mnuHelp.MenuItems.Add(mnuReg)
        mnuHelp.MenuItems.Add(mnuHomePage)
        mnuHelp.MenuItems.Add(mnuSep10)
        mnuHelp.MenuItems.Add(mnuAbout)
        mnuHelp.MenuItems.Add(mnuFileInfo)
        mnuHelp.Text = "&Help"
        mnuHelpT.Text = "&Help"
        mnuSep9.Text = "-"
        mnuReg.Text = "&Registration"
        mnuHomePage.Text = "&WWW Home Page"
        mnuSep10.Text = "-"
        mnuAbout.Text = "About Pwd Saver..."
        mnuFileInfo.Text = "File Info"

        cmPopup.MenuItems.Add(cmDetails)
        cmPopup.MenuItems.Add(cmAddFolder)
        cmPopup.MenuItems.Add(cmAddRecord)
        cmPopup.MenuItems.Add(cmSep3)
        cmPopup.MenuItems.Add(cmExport)
        cmDetails.Text = "Details"
        cmAddFolder.Text = "New Folder"
        cmAddRecord.Text = "New Record"
        cmSep3.Text = "-"
        cmExport.Text = "Export Record"

        Me.cmBinPopup.MenuItems.Add(cmEmpty)
        Me.cmEmpty.Text = "Empty Recycle Bin"

        Me.cmBinItemPopup.MenuItems.Add(cmRestore)
        Me.cmBinItemPopup.MenuItems.Add(cmDelete1)
        Me.cmRestore.Text = "Restore"
        Me.cmDelete1.Text = "Delete"

        SFD.FileName = "doc1"
        '
        'FGTree
        '
        FGTree.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        FGTree.AllowResizing = C1.Win.C1FlexGrid.AllowResizingEnum.None
        FGTree.BackColor = System.Drawing.SystemColors.Window
        FGTree.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None
        FGTree.Cols.Fixed = 0
        FGTree.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        FGTree.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Never
        FGTree.Rows.Count = 0
        FGTree.Rows.Fixed = 0
        FGTree.ShowCursor = True
        FGTree.Bounds = New System.Drawing.Rectangle(0, 0, 240, 200)
        FGTree.Styles.Alternate.Trimming = System.Drawing.StringTrimming.Character
        FGTree.Styles.EmptyArea.BackColor = System.Drawing.Color.White
        FGTree.Styles.EmptyArea.Border.Color = System.Drawing.Color.Black
        FGTree.Styles.EmptyArea.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
        FGTree.Styles.EmptyArea.Margins = New System.Drawing.Printing.Margins(0, 0, 0, 0)
        FGTree.Styles.EmptyArea.Trimming = System.Drawing.StringTrimming.Character
        FGTree.Styles.Fixed.BackColor = System.Drawing.SystemColors.Control
        FGTree.Styles.Fixed.Border.Color = System.Drawing.SystemColors.ControlDark
        FGTree.Styles.Fixed.ForeColor = System.Drawing.SystemColors.ControlText
        FGTree.Styles.Fixed.Trimming = System.Drawing.StringTrimming.Character
        FGTree.Styles.Focus.BackColor = System.Drawing.SystemColors.ActiveCaption
        FGTree.Styles.Focus.Border.Color = System.Drawing.Color.Black
        FGTree.Styles.Focus.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
        FGTree.Styles.Focus.ForeColor = System.Drawing.SystemColors.Info
        FGTree.Styles.Focus.Trimming = System.Drawing.StringTrimming.Character
        FGTree.Styles.Frozen.BackColor = System.Drawing.Color.Beige
        FGTree.Styles.Frozen.Trimming = System.Drawing.StringTrimming.Character
        FGTree.Styles.Highlight.BackColor = System.Drawing.SystemColors.ActiveCaption
        FGTree.Styles.Highlight.ForeColor = System.Drawing.SystemColors.Info
        FGTree.Styles.Highlight.Trimming = System.Drawing.StringTrimming.Character
        FGTree.Styles.Normal.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        FGTree.Styles.Normal.Trimming = System.Drawing.StringTrimming.Character
        FGTree.Styles.Search.BackColor = System.Drawing.SystemColors.Highlight
        FGTree.Styles.Search.ForeColor = System.Drawing.SystemColors.HighlightText
        FGTree.Styles.Search.Trimming = System.Drawing.StringTrimming.Character
        FGTree.SupportInfo = "8wDWD3sBkgwaAbwPoACwDO4Abg88AMAMlADqDxQBkwxXAd8PBgBoDFMB1g+NAA=="
        FGTree.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Always
        Me.FGTree.Visible = False

        '
        'PB
        '
        Me.PB.Bounds = New System.Drawing.Rectangle(8, 8, 224, 8)

        '
        'Tb
        '
        Me.Tb.Buttons.Add(tbLock)
        ' The device shows the toolbar in the bottom bar, in front of the tree.
        Me.Tb.Dock = DockStyle.Bottom
        '
        ' frmMain
        '
        Me.ClientSize = New System.Drawing.Size(240, 217)
        Me.Controls.Add(Me.Tb)
        Me.Controls.Add(Me.PB)
        Me.Controls.Add(Me.FGTree)
        Me.Menu = Me.mnMainMenu
        Me.MinimizeBox = False
        Me.Text = "Password Saver"

    End Sub
#End Region

End Class
