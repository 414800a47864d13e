' Lets the user name a folder template or folder and pick its icon, or only pick an icon, from a
' grid listing a default icon plus every file in IconLocation. Mode, CurrIcon and DefIcon are
' public and read by PreLoad. PreLoad rearranges the layout for the mode and fills the grid on
' first use, or only reselects CurrIcon when rows already exist. The Activated, Deactivate and
' Closing handlers share FormActivated: closing while active validates the input, writes the
' choice to ItemName and IconFile or to CurrIcon, and hides the form, while closing when inactive
' reports Cancel to the parent.
Imports C1.Win.C1FlexGrid
Imports Microsoft.WindowsCE.Forms
Imports System.IO

Partial Public Class frmAddFolderTemplate
    Implements IMessageFilter

    ''' <summary>
    ''' Told of each close request through DialogResultCallback by the Closing handler.
    ''' </summary>
    Public myParent As IModelessDialogCallback
    Private IP As IP
    ''' <summary>
    ''' Expected to be NEW, EDIT, EDITFOLDER or ICON: PreLoad picks captions and layout from it, and
    ''' Closing picks its prompt. Any other value keeps the previous heading in PreLoad and gets the
    ''' Folder Template prompt in Closing.
    ''' </summary>
    Public Mode As String
    ''' <summary>
    ''' Icon name to preselect in the grid; in ICON mode Closing overwrites it with the chosen row's
    ''' caption.
    ''' </summary>
    Public CurrIcon As String
    ''' <summary>
    ''' Caption and resource image of row 0, which is always the first row added to the grid.
    ''' </summary>
    Public DefIcon As String = "Folder"
    Public Sub New(ByVal parent As IModelessDialogCallback)
        MyBase.New()

        myParent = parent

        'This code simulates the design time creation of the form.

        ' Instantiate Objects
        PB = New ProgressBar
        ' Controls are placed at fixed pixel bounds that fit a 240-pixel width, with 8-pixel
        ' margins and 224-pixel widths; the Resize handler later stretches the widths to the real
        ' screen.
        PB.Parent = Me
        PB.Bounds = New System.Drawing.Rectangle(96, 80, 136, 8)
        lblDescr = New System.Windows.Forms.Label
        lblDescr.Parent = Me
        Me.lblDescr.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblDescr.Bounds = New System.Drawing.Rectangle(8, 8, 224, 16)
        Me.lblDescr.Text = "New Folder Template"
        Me.pnlDescr = New System.Windows.Forms.Panel
        pnlDescr.Parent = Me
        Me.pnlDescr.BackColor = System.Drawing.SystemColors.ControlText
        Me.pnlDescr.Bounds = New System.Drawing.Rectangle(0, 24, 240, 1)
        Me.lblFolderIcon = New System.Windows.Forms.Label
        lblFolderIcon.Parent = Me
        Me.lblFolderIcon.Bounds = New System.Drawing.Rectangle(8, 72, 224, 16)
        Me.lblFolderIcon.Text = "Loading Icons..."
        Me.lblFolderName = New System.Windows.Forms.Label
        lblFolderName.Parent = Me
        Me.lblFolderName.Bounds = New System.Drawing.Rectangle(8, 32, 224, 16)
        Me.lblFolderName.Text = "Folder Name:"
        ' 
        ' txtFolderName
        '
        Me.txtFolderName = New System.Windows.Forms.TextBox
        txtFolderName.Parent = Me
        Me.txtFolderName.Bounds = New System.Drawing.Rectangle(8, 48, 224, 22)
        Me.txtFolderName.Text = ""
        Me.txtFolderName.ContextMenu = cmTextPopup
        Me.fgList = New C1FlexGrid
        fgList.Parent = Me
        Me.fgList.AllowDragging = AllowDraggingEnum.None
        Me.fgList.AllowEditing = False
        Me.fgList.AllowResizing = AllowResizingEnum.None
        Me.fgList.AllowSorting = AllowSortingEnum.None
        Me.fgList.AutoResize = False
        Me.fgList.BackColor = System.Drawing.SystemColors.Window
        ' A single column with no fixed rows or columns, so every row is an icon entry and row 0
        ' is the first entry.
        Me.fgList.Cols.Count = 1
        Me.fgList.Cols.Fixed = 0
        Me.fgList.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.fgList.HighLight = HighLightEnum.Never
        Me.fgList.KeyActionEnter = KeyActionEnum.None
        Me.fgList.Location = New System.Drawing.Point(8, 88)
        ' Starts empty; PreLoad treats an empty grid as the sign that icons have not been loaded
        ' yet.
        Me.fgList.Rows.Count = 0
        Me.fgList.Rows.Fixed = 0
        Me.fgList.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.fgList.SelectionMode = SelectionModeEnum.Row
        Me.fgList.ShowSort = False
        Me.fgList.Size = New System.Drawing.Size(224, 128)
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
        Me.fgList.Styles.Focus.ForeColor = System.Drawing.SystemColors.Info
        Me.fgList.Styles.Frozen.BackColor = System.Drawing.Color.Beige
        Me.fgList.Styles.Frozen.Border.Color = System.Drawing.Color.Black
        Me.fgList.Styles.Frozen.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        Me.fgList.Styles.Highlight.BackColor = System.Drawing.SystemColors.Highlight
        Me.fgList.Styles.Highlight.Border.Color = System.Drawing.SystemColors.ActiveCaption
        Me.fgList.Styles.Highlight.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.fgList.Styles.Normal.Border.Color = System.Drawing.Color.Black
        Me.fgList.Styles.Normal.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        Me.fgList.Styles.Normal.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.fgList.Styles.Search.BackColor = System.Drawing.SystemColors.Highlight
        Me.fgList.Styles.Search.Border.Color = System.Drawing.Color.Black
        Me.fgList.Styles.Search.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        Me.fgList.Styles.Search.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.fgList.SupportInfo = "+wDWDnMEmggSAbwOqAW4COYAbg40BcgInADqDhwEmwhfAd8ODgVgCFsB1g6FBQ=="
        ' From here on errors are skipped, so a failure creating IP does not stop the form from
        ' being built; each later call on IP is wrapped the same way.
        On Error Resume Next
        IP = New IP(fgList)
        
        MM = New MainMenu
        Me.Menu = MM
        Me.MinimizeBox = False
        Me.Text = "Password Saver"
    End Sub
    
    Public Sub PreLoad()
        cmTextPopup.Textbox = Me.txtFolderName
        ' Positions and visibility are reset on every call because ICON mode moves and hides
        ' controls, so a later call in another mode starts from the normal layout.
        Me.lblFolderIcon.Top = 72
        Me.fgList.Top = 88
        Me.lblFolderName.Visible = True
        Me.txtFolderName.Visible = True
        Select Case Mode
            Case "NEW"
                Me.lblDescr.Text = "New Folder Template"
                Me.lblFolderName.Text = "Template Name:"
                Me.txtFolderName.Text = ""
                Me.txtFolderName.Focus()
            Case "EDIT"
                Me.lblDescr.Text = "Edit Folder Template"
                Me.lblFolderName.Text = "Template Name:"
                ' EDIT and EDITFOLDER keep whatever text txtFolderName already holds; only NEW and
                ' ICON clear it.
                Me.txtFolderName.Focus()
            Case "EDITFOLDER"
                Me.lblDescr.Text = "Edit Folder"
                Me.lblFolderName.Text = "Folder Name:"
                Me.txtFolderName.Focus()
            Case "ICON"
                Me.lblDescr.Text = "Select Icon"
                Me.lblFolderName.Visible = False
                Me.txtFolderName.Visible = False
                Me.txtFolderName.Text = ""
                ' With the name controls hidden, the icon label and grid move up into their
                ' places, and the progress bar sits just above the grid.
                Me.lblFolderIcon.Top = Me.lblFolderName.Top
                Me.fgList.Top = Me.txtFolderName.Top
                Me.PB.Top = Me.fgList.Top - Me.PB.Height
        End Select
        With Me.fgList
            ' Icons are read from disk only the first time; later calls keep the loaded rows and
            ' only move the selection to CurrIcon. The grid is hidden while loading, and DoEvents
            ' lets the form paint first.
            If .Rows.Count = 0 Then
                .Visible = False
                mApp.DoEvents()
                LoadIconList(Me.CurrIcon)
                .Visible = True
            Else
                SelectCurrent()
            End If
        End With
        Me.lblFolderIcon.Text = "Icon:"
    End Sub

    Private Sub SelectCurrent()
        ' Row 0 is rewritten from DefIcon in case it changed since loading. Then the first row
        ' whose caption matches CurrIcon, ignoring case, is selected; with no match the selection
        ' is left as it was.
        Me.fgList.Item(0, 0) = Me.DefIcon
        Me.fgList.SetCellImage(0, 0, GetResImage(Me.DefIcon))

        Dim i As Integer
        For i = 0 To Me.fgList.Rows.Count - 1
            If LCase(Me.CurrIcon) = LCase(CStr(Me.fgList.Item(i, 0))) Then
                Me.fgList.Select(i, 0, True)
                Exit For
            End If
        Next i
        On Error Resume Next
        IP.CheckCtrlBounds(False)
    End Sub

    Private Sub LoadIconList(ByVal CurrIcon As String)
        Dim Icon As String, ShortFN As String
        PB.Value = 0
        With Me.fgList
            .Redraw = False
            ' Redraw stays off until every row is added, and the one column spans the grid's full
            ' width.
            .Cols.DefaultSize = .Width
            .HighLight = HighLightEnum.WithFocus
        End With

        ' The default icon always becomes row 0, whether or not IconLocation exists.
        AddListItem(DefIcon, GetResImage(DefIcon))
        If Directory.Exists(IconLocation) Then
            Dim Files() As String = Directory.GetFiles(IconLocation, "*.*")
            ' The bar counts one step per file: for 3 files Maximum is 3 and Value ends at 3, with
            ' the guard below keeping it from passing Maximum.
            PB.Maximum = Files.GetLength(0)
            PB.Visible = True
            PB.Refresh()
            For Each Icon In Files
                ShortFN = ShortFileName(Icon)
                ' Errors while reading one file's icon or adding its row are skipped so the loop
                ' moves on; On Error GoTo 0 restores normal error handling for the rest of each
                ' pass.
                On Error Resume Next
                AddListItem(ShortFN, GetIconFromFile(ShortFN, DefIcon))
                ' This match is case-sensitive and uses the last row, which AddListItem has just
                ' added.
                If CurrIcon = ShortFN Then Me.fgList.Select(Me.fgList.Rows.Count - 1, 0, True)
                On Error GoTo 0
                If PB.Value < PB.Maximum Then PB.Value += 1
            Next
        End If
        PB.Visible = False
        Me.fgList.Redraw = True
        ' When nothing matched CurrIcon, including when CurrIcon equals DefIcon, row 0 is selected
        ' so a row is chosen after loading.
        If Me.fgList.Rows.Count > 0 Then
            If Me.fgList.RowSel = -1 Then
                Me.fgList.Select(0, 0)
            End If
        End If

        On Error Resume Next
        IP.CheckCtrlBounds(False)
    End Sub
    Private Sub AddListItem(ByVal Caption As String, ByVal img As System.Drawing.Image)
        Dim Row As Integer
        ' The new row's index is the old count: with 2 rows, the added row is row 2.
        Row = Me.fgList.Rows.Count
        Me.fgList.Rows.Add()
        Me.fgList.Item(Row, 0) = Caption
        Me.fgList.SetCellImage(Row, 0, img)
    End Sub

    Private Sub txtFolderName_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFolderName.GotFocus
        On Error Resume Next
        ' Errors from the IP call are ignored so the focus event itself does not fail.
        If Not IP.Enabled Then IP.Enabled = True
    End Sub
    Private Sub frmAddFolderTemplate_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' Each width is the screen width minus the left margin on both sides: with Left 8 on a
        ' 240-pixel screen this gives 224, and the divider panel at Left 0 spans all 240.
        With Me.lblDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
        With Me.pnlDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
        With Me.txtFolderName
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
        With Me.fgList
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
    End Sub
    
    ''' <summary>
    ''' True between Activated and Deactivate; Closing uses it to choose between a plain close and
    ''' one that validates and hides.
    ''' </summary>
    Private FormActivated As Boolean
    
    Private Sub frmAddFolderTemplate_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' An inactive close reports Cancel and lets the form close. An active one always cancels
        ' the close and, unless the user chooses to stay, reports OK and hides the form.
        If Not FormActivated Then
            myParent.DialogResultCallback(DialogResult.Cancel, Me)
        Else
            e.Cancel = True
            ' A non-empty name and a selected row are both needed to write ItemName and IconFile.
            ' In ICON mode PreLoad emptied the name box, so that mode takes the Else path and
            ' records only the selected caption in CurrIcon.
            If Me.txtFolderName.Text <> "" And Me.fgList.Row > -1 Then

                ItemName = Me.txtFolderName.Text
                IconFile = Me.fgList.Item(Me.fgList.Row, 0)
            Else
                If Me.Mode = "ICON" Then
                    Me.CurrIcon = Me.fgList.Item(Me.fgList.Row, 0)
                ElseIf Me.Mode = "NEW" Then
                    ' Answering No keeps the dialog open with focus on the name box and skips the
                    ' callback; Yes falls through to report OK without writing ItemName or
                    ' IconFile.
                    If MsgBox("Folder name is empty or icon is not selected. New template will not be added. Exit anyway?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
                        Me.txtFolderName.Focus()
                        Exit Sub
                    End If
                ElseIf Me.Mode = "EDITFOLDER" Then
                    If MsgBox("Folder name is empty or icon is not selected. Folder Name will not be updated. Exit anyway?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
                        Me.txtFolderName.Focus()
                        Exit Sub
                    End If
                Else
                    If MsgBox("Folder name is empty or icon is not selected. Folder Template will not be updated. Exit anyway?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
                        Me.txtFolderName.Focus()
                        Exit Sub
                    End If
                End If
            End If
            myParent.DialogResultCallback(DialogResult.OK, Me)
            Me.Hide()
        End If
    End Sub
    Private Sub frmAddFolderTemplate_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        FormActivated = True
    End Sub
    
    Private Sub frmAddFolderTemplate_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        FormActivated = False
    End Sub
    Private Sub fgList_AfterSelChange(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles fgList.AfterSelChange
        With e.NewRange
            ' Rows swap between the Selected and UnSelected named styles: moving from row 2 to row
            ' 5 sets row 5 to Selected and row 2 back to UnSelected. A range with no row or column
            ' changes nothing.
            If .TopRow > -1 And .LeftCol > -1 Then
                Me.fgList.Rows.Item(.TopRow).Style = Me.fgList.Styles("Selected")
                If e.OldRange.TopRow > -1 Then
                    Me.fgList.Rows.Item(e.OldRange.TopRow).Style = Me.fgList.Styles("UnSelected")
                End If
            End If
        End With
    End Sub
    Private Sub fgList_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgList.Resize
        ' Keeps the current cell scrolled into view after a size change, with repainting suspended
        ' while it moves.
        With Me.fgList
            .Redraw = False
            .ShowCell(.Row, .Col)
            .Redraw = True
        End With
    End Sub
    Public Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean Implements IMessageFilter.PreFilterMessage
        With Me.txtFolderName
            If .Focused Then
                ' A tap on the focused box records its selection before the tap can change it.
                If m.Msg = WM_LBUTTONDOWN Then
                    ' With nothing selected only SelLength is cleared, and SelStart keeps its
                    ' earlier value.
                    If .SelectedText <> "" Then
                        SelStart = .SelectionStart
                        SelLength = .SelectionLength
                    Else
                        SelLength = 0
                    End If
                End If

            End If
        End With
        ' Returns True for every message, whether or not the box was focused.
        Return True
    End Function
End Class
