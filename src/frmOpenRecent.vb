' Lists up to five recently used password files from the settings and lets the user open one,
' browse for another file or create a new one. Opening an existing file goes through OpenProcess
' to the login form. Creating one goes through the save dialog to the new-password form and, when
' the ShowCryptoNew setting is on, to the crypto selection form. Each of these child forms reports
' back through DialogResultCallback, which either loads the main form through ShowMainForm or
' shows this list again. The shared values CommandLine, OpenedFile, UserPwd, UserHint and xmlDoc
' carry state between these steps.
Partial Public Class frmOpenRecent
    Implements IModelessDialogCallback

    ''' <summary>
    ''' Finds which child form closed by comparing references under Select Case True, where the
    ''' first matching Case wins. The message filter is removed first, for every result. Because of
    ''' the DirectCast, frm must implement IMessageFilter or an InvalidCastException is thrown.
    ''' </summary>
    Public Sub DialogResultCallback(ByVal result As System.Windows.Forms.DialogResult, ByVal frm As System.Windows.Forms.Form) Implements IModelessDialogCallback.DialogResultCallback
        mApp.RemoveMessageFilter(DirectCast(frm, IMessageFilter))
        ' Cancel from any child form calls mApp.appExit instead of returning to this list.
        If result = DialogResult.Cancel Then
            mApp.appExit()
            Exit Sub
        End If
        Select Case True
            Case frm Is fLogin
                ' A failed login clears CommandLine, so the next Browse shows the file dialog
                ' instead of retrying the start-up file.
                If fLogin.LoginSucceeded Then
                    ShowMainForm(fLogin.FileName, True)
                Else
                    CommandLine = ""
                    Me.Show()
                End If
            Case frm Is fNewPwd
                If fNewPwd.LoginSucceeded Then
                    ' When ShowCryptoNew is true, the new file passes through the crypto selection
                    ' form first, and that form's close returns here as the fSelectCrypt case.
                    If CBool(g_cSettings("ShowCryptoNew", 1).Value) Then
                        ' Child forms are kept and reused between openings, and only their parent
                        ' link is refreshed.
                        If fSelectCrypt Is Nothing Then
                            fSelectCrypt = New frmSelectCrypt(Me)
                        Else
                            fSelectCrypt.myParent = Me
                        End If
                        fSelectCrypt.Show()
                        fSelectCrypt.PreLoad()
                    Else
                        ShowMainForm(OpenedFile, False)
                    End If
                Else
                    ' OpenedFile still holds the path from the save dialog, and the next New
                    ' overwrites it.
                    Me.Show()
                End If
            Case frm Is fSelectCrypt
                ' Any non-Cancel close of the crypto selection form opens the new, still empty
                ' file.
                ShowMainForm(OpenedFile, False)
            Case Else
                ' The closed file may have been saved or opened: it heads the list now.
                GetRecentFiles()
                Me.Show()
        End Select
    End Sub
    ''' <summary>
    ''' For an existing file, it records the file as recent and copies RestoreUserPwd and
    ''' RestoreUserHint into the current user values before GetCryptInfo(True). For a new file, it
    ''' calls only GetCryptInfo(False) and replaces xmlDoc with an empty document.
    ''' </summary>
    Private Sub ShowMainForm(ByVal FileName As String, ByVal ExistingFile As Boolean)
        If ExistingFile Then
            AddRecent(FileName)
            UserPwd = RestoreUserPwd
            UserHint = RestoreUserHint
            OpenedFile = FileName
            GetCryptInfo(True)
        Else
            GetCryptInfo(False)
            xmlDoc = New System.Xml.XmlDocument()
        End If
        ' The main form is created once and then reused, except when its ExecNo is 20, in which
        ' case a new instance replaces it.
        If fMain Is Nothing Then
            fMain = New frmMain(Me)
        ElseIf fMain.ExecNo = 20 Then
            fMain = New frmMain(Me)
        End If
        fMain.Show()
        ' The filter is added after Show, and DoEvents processes pending messages before PreLoad
        ' runs.
        mApp.AddMessageFilter(fMain)
        mApp.DoEvents()
        fMain.PreLoad()
    End Sub
    ''' <summary>
    ''' Builds every control in code with fixed pixel rectangles sized for a 240-pixel-wide form,
    ''' and the Resize handler later stretches the widths. The six rows and one column set on the
    ''' grid here are replaced when GetRecentFiles resets the counts.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        cmPopup = New ContextMenu()
        mnuClearRecent = New MenuItem()
        cmPopup.MenuItems.Add(mnuClearRecent)
        mnuClearRecent.Text = "Clear Recent Files List"

        lblDescr = New Label()
        lblDescr.Parent = Me
        lblDescr.Font = New Font("Tahoma", 9.0!, FontStyle.Bold)
        lblDescr.Bounds = New Rectangle(8, 8, 224, 16)
        lblDescr.Text = "Open"

        pnlDescr = New Panel()
        pnlDescr.Parent = Me
        pnlDescr.BackColor = Color.Black
        pnlDescr.Bounds = New Rectangle(0, 24, 240, 1)

        fgFiles = New C1.Win.C1FlexGrid.C1FlexGrid()
        fgFiles.Parent = Me
        fgFiles.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        fgFiles.AllowEditing = False
        fgFiles.AllowResizing = C1.Win.C1FlexGrid.AllowResizingEnum.None
        fgFiles.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        fgFiles.AutoResize = False
        fgFiles.BackColor = SystemColors.Window
        fgFiles.Cols.Count = 1
        fgFiles.Cols.Fixed = 0
        fgFiles.ContextMenu = cmPopup
        fgFiles.Font = New Font("Tahoma", 9.0!, FontStyle.Regular)
        fgFiles.KeyActionEnter = C1.Win.C1FlexGrid.KeyActionEnum.None
        fgFiles.Location = New Point(8, 32)
        fgFiles.Rows.Count = 6
        fgFiles.ScrollBars = ScrollBars.None
        fgFiles.ScrollTrack = False
        fgFiles.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row
        fgFiles.ShowSort = False
        fgFiles.Size = New Size(224, 120)
        fgFiles.Styles.Alternate.Border.Color = SystemColors.ActiveCaption
        fgFiles.Styles.EmptyArea.BackColor = Color.Transparent
        fgFiles.Styles.EmptyArea.Border.Color = Color.Black
        fgFiles.Styles.EmptyArea.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
        fgFiles.Styles.Fixed.BackColor = SystemColors.Control
        fgFiles.Styles.Fixed.Border.Color = SystemColors.ControlDark
        fgFiles.Styles.Fixed.ForeColor = SystemColors.ControlText
        fgFiles.Styles.Focus.BackColor = SystemColors.ActiveCaption
        fgFiles.Styles.Focus.Border.Color = Color.Black
        fgFiles.Styles.Focus.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        fgFiles.Styles.Focus.ForeColor = SystemColors.HighlightText
        fgFiles.Styles.Frozen.BackColor = Color.Beige
        fgFiles.Styles.Frozen.Border.Color = Color.Black
        fgFiles.Styles.Frozen.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        fgFiles.Styles.Highlight.BackColor = SystemColors.Highlight
        fgFiles.Styles.Highlight.Border.Color = SystemColors.ActiveCaption
        fgFiles.Styles.Highlight.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Double
        fgFiles.Styles.Highlight.ForeColor = SystemColors.HighlightText
        fgFiles.Styles.Normal.Border.Color = Color.Black
        fgFiles.Styles.Normal.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        fgFiles.Styles.Normal.Font = New Font("Tahoma", 9.0!, FontStyle.Regular)
        fgFiles.Styles.Search.BackColor = SystemColors.Highlight
        fgFiles.Styles.Search.Border.Color = Color.Black
        fgFiles.Styles.Search.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        fgFiles.Styles.Search.ForeColor = SystemColors.HighlightText
        fgFiles.SupportInfo = "+wDWDnsDkgcSAbwOoAKwB+YAbg48AsAHnADqDhQDkwdfAd8OBgJoB1sB1g6NAg=="

        cmdOK = New Button()
        cmdOK.Parent = Me
        cmdOK.Bounds = New Rectangle(8, 160, 72, 24)
        cmdOK.Text = "Ok"

        cmdNew = New Button()
        cmdNew.Parent = Me
        cmdNew.Bounds = New Rectangle(84, 160, 72, 24)
        cmdNew.Text = "New"

        cmdBrowse = New Button()
        cmdBrowse.Parent = Me
        cmdBrowse.Bounds = New Rectangle(160, 160, 72, 24)
        cmdBrowse.Text = "Browse..."

        mnMain = New MainMenu()
        mnuHelp = New MenuItem()
        mnMain.MenuItems.Add(mnuHelp)
        mnuHelp.Text = "Help"

        OFD = New OpenFileDialog()
        SFD = New SaveFileDialog()

        Me.Menu = mnMain

        Me.Text = "Password Saver"
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' The list is filled before any start-up file is processed, so it is ready if that login
        ' fails and the form is shown again.
        GetRecentFiles()
        ' A file given at startup goes through the Browse path, which skips the dialog when
        ' CommandLine is set; it runs once this form is shown, so that the login can hide it.
        If CommandLine <> "" Then BeginInvoke(New EventHandler(AddressOf cmdBrowse_Click), Me, New System.EventArgs)
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from RECENT1 to RECENT5. Column 0 shows the short name with an icon, and
    ''' column 1, at width 0, holds the full path that cmdOK_Click reads. Reading stops at the first
    ''' empty slot, so grid row i always matches slot i. For example, if only RECENT1 and RECENT2
    ''' are set, Rows.Count becomes 3, row 1 is selected and OK is enabled. A gap at RECENT2 would
    ''' hide RECENT3 to RECENT5.
    ''' </summary>
    Sub GetRecentFiles()
        With Me.fgFiles
            .Cols.DefaultSize = Me.fgFiles.Width
            .Rows.Count = 1
            .Cols.Count = 2
            .Cols(1).Width = 0
            Me.fgFiles(0, 0) = "Recent Files"
            Dim i As Integer, ipath As String
            For i = 1 To 5
                ipath = CStr(g_cSettings("RECENT" & i, Nothing).Value)
                If ipath <> "" Then
                    .Rows.Add()
                    Me.fgFiles(i, 0) = ShortFileName(ipath)
                    Me.fgFiles(i, 1) = ipath
                    .SetCellImage(i, 0, GetResImage("passdoc"))
                Else
                    Exit For
                End If
            Next
            ' When the list is empty, only the header row remains and OK is disabled.
            If .Rows.Count > 1 Then
                .Select(1, 1)
                cmdOK.Enabled = True
            Else
                cmdOK.Enabled = False
            End If
        End With
    End Sub

    ''' <summary>
    ''' Widths come from the primary screen width, not the form width, keeping a right margin equal
    ''' to each control's Left. For example, on a 240-pixel screen the grid at Left 8 gets width 240
    ''' - 16 = 224.
    ''' </summary>
    Private Sub frmOpenRecent_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        With Me.lblDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
        With Me.pnlDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
        With Me.fgFiles
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
    End Sub

    ''' <summary>
    ''' A pending start-up path is used directly, without the dialog. Cancelling the dialog leaves
    ''' everything unchanged.
    ''' </summary>
    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click
        Dim FileName As String
        FileName = CommandLine
        If FileName = "" Then
            With Me.OFD
                .Filter = "Password Saver Files (*.pss)|*.pss"
                If .ShowDialog() = DialogResult.Cancel Then Exit Sub
                FileName = .FileName
            End With
        End If
        OpenProcess(FileName)
    End Sub

    ''' <summary>
    ''' A missing file shows a message and clears CommandLine so that a bad start-up path is not
    ''' retried. When GetRestoreHint returns False, CommandLine is cleared and nothing else happens.
    ''' Otherwise the login form receives the path, is shown with this form as its parent and is
    ''' preloaded, and its close arrives in DialogResultCallback.
    ''' </summary>
    Private Sub OpenProcess(ByVal FileName As String)
        If Not System.IO.File.Exists(FileName) Then
            MsgBox("No such file.", MsgBoxStyle.Exclamation)
            CommandLine = ""
        Else
            If GetRestoreHint(FileName) Then
                If fLogin Is Nothing Then
                    fLogin = New frmLogin(Me)
                Else
                    fLogin.myParent = Me
                End If
                With fLogin
                    .FileName = FileName
                    ShowForm(fLogin, Me)
                    .PreLoad()
                End With
            Else
                CommandLine = ""
            End If
        End If
    End Sub


    Private Sub cmdNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNew.Click
        GetFileNameAndPwd()
    End Sub

    ''' <summary>
    ''' The save dialog proposes Untitled.pss. The chosen path goes into OpenedFile before the
    ''' password form opens, and ShowMainForm reads it later. Cancelling the dialog stops here
    ''' without touching OpenedFile.
    ''' </summary>
    Private Sub GetFileNameAndPwd()
        With Me.SFD
            .Filter = "Password Saver Files (*.pss)|*.pss"
            .FileName = "Untitled.pss"
            If .ShowDialog() = DialogResult.Cancel Then Exit Sub
            OpenedFile = .FileName
        End With
        If fNewPwd Is Nothing Then
            fNewPwd = New frmNewPwd(Me)
        Else
            fNewPwd.myParent = Me
        End If
        fNewPwd.Mode = "NEW"
        ShowForm(fNewPwd, Me)
        fNewPwd.PreLoad()
    End Sub

    ''' <summary>
    ''' Blanks all five slots and refreshes the grid. The change is written out only by the Save
    ''' call that follows.
    ''' </summary>
    Private Sub mnuClearRecent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClearRecent.Click
        g_cSettings("RECENT1", Nothing).Value = ""
        g_cSettings("RECENT2", Nothing).Value = ""
        g_cSettings("RECENT3", Nothing).Value = ""
        g_cSettings("RECENT4", Nothing).Value = ""
        g_cSettings("RECENT5", Nothing).Value = ""
        GetRecentFiles()
        g_cSettings.Save()
    End Sub

    ''' <summary>
    ''' Row 0 is the header and rows with no display text are skipped. The path is read from the
    ''' hidden column 1.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        If Me.fgFiles.Row > 0 Then
            If Me.fgFiles(Me.fgFiles.Row, 0) <> "" Then
                Dim FileName As String = CStr(Me.fgFiles(Me.fgFiles.Row, 1))
                OpenProcess(FileName)
            End If
        End If
    End Sub

    Private Sub mnuHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelp.Click
        ' The help page is expected as help.htm in the application folder.
        OpenUrl(AppPath & "\help.htm")
    End Sub
End Class
