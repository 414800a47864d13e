' Shows one XML record's FIELD elements as editable rows of a grid and writes the edits back into
' the same elements when the form closes. A caller sets RecItem and then calls PreLoad, which adds
' one row per FIELD in document order; PreClose later walks the FIELD elements in that same order,
' so row i always matches the i-th FIELD. Column 0 is hidden and holds the real value, column 1
' the name, and column 2 the shown and edited value, which is masked for password rows. Each row's
' type is kept in its UserData and drives masking, the multiline popup, copying and the generator
' button. The form is hidden instead of closed so it can be reused, and it reports to its parent
' through DialogResultCallback.
Imports C1.Win.C1FlexGrid
Imports Microsoft.WindowsCE.Forms
Imports System.Runtime.InteropServices
Imports System.Xml


Public Class frmDetails
    Implements IMessageFilter
    Implements IModelessDialogCallback
    ''' <summary>
    ''' Receives OK when the form is hidden after saving, or Cancel when it closes while inactive.
    ''' </summary>
    Private myParent As IModelessDialogCallback
    ''' <summary>
    ''' Set by Activated and cleared by Deactivate; editor setup, selection handling and Closing all
    ''' check it.
    ''' </summary>
    Private FormActivated As Boolean

    Private ShowPwd As Boolean
    Private BtnClicked As Boolean
    ''' <summary>
    ''' Row and column whose cell button opened PopupTB; PopupTB_TextChanged writes into them.
    ''' </summary>
    Private curRow, curCol As Integer
    ''' <summary>
    ''' Lets FG_OwnerDrawCell copy the header text into lblDescr only once per PreLoad, which resets
    ''' it.
    ''' </summary>
    Private WasFirstTime As Boolean
    Private IP As IP
    ''' <summary>
    ''' While True, FG_OwnerDrawCell does no custom trimming; it is True from construction until
    ''' PreLoad and again after Closing.
    ''' </summary>
    Private Initializing As Boolean
    ''' <summary>
    ''' Shared multiline editor for MULTILINE cells, shown over the grid by FG_CellButtonClick.
    ''' </summary>
    Private WithEvents PopupTB As New TextBox

    ''' <summary>
    ''' Record whose FIELD children are loaded; it must be set before PreLoad and must not change
    ''' before PreClose.
    ''' </summary>
    Public RecItem As XmlElement
    ''' <summary>
    ''' Counts PreLoad calls.
    ''' </summary>
    Public ExecNo As Integer

    ''' <summary>
    ''' The controls are created here so they exist when InitializeComponent runs.
    ''' </summary>
    Public Sub New(ByVal parent As IModelessDialogCallback)
        MyBase.New()
        myParent = parent
        Initializing = True
        FG = New C1FlexGrid
        MainMenu1 = New System.Windows.Forms.MainMenu
        lblDescr = New System.Windows.Forms.Label
        TB = New System.Windows.Forms.ToolBar
        tbbHidePwd = New System.Windows.Forms.ToolBarButton
        tbSep = New System.Windows.Forms.ToolBarButton
        tbbCopy = New System.Windows.Forms.ToolBarButton
        tbbPaste = New System.Windows.Forms.ToolBarButton
        tbbPwdGen = New System.Windows.Forms.ToolBarButton
        tbbIE = New System.Windows.Forms.ToolBarButton
        ImageList1 = New System.Windows.Forms.ImageList
        pnlDescr = New System.Windows.Forms.Panel
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' On a tap while the grid editor or PopupTB has focus, the current selection is stored in the
    ''' shared SelStart and SelLength before the tap can change it.
    ''' </summary>
    Private Function IMessageFilter_PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean Implements IMessageFilter.PreFilterMessage
        Dim editTB As TextBox = FG.Editor

        If Not editTB Is Nothing Then
            If editTB.Focused AndAlso m.Msg = WM_LBUTTONDOWN Then
                RememberSelection(editTB)
            End If
        ElseIf PopupTB.Focused AndAlso m.Msg = WM_LBUTTONDOWN Then
            RememberSelection(PopupTB)
        End If
        Return True
    End Function

    ''' <summary>
    ''' With nothing selected, only SelLength is zeroed and SelStart keeps its old value.
    ''' </summary>
    Private Sub RememberSelection(ByVal box As TextBox)
        If box.SelectedText <> "" Then
            SelStart = box.SelectionStart
            SelLength = box.SelectionLength
        Else
            SelLength = 0
        End If
    End Sub

    ''' <summary>
    ''' Image order is 0 hide, 1 show, 2 copy, 3 browser, 4 generator; buttons 0, 2, 4 and 5 use
    ''' them, matching the cases in TB_ButtonClick.
    ''' </summary>
    Private Sub LoadButtons()
        ImageList1.Images.Add(GetResImage("pass_hide"))
        ImageList1.Images.Add(GetResImage("pass_show"))
        ImageList1.Images.Add(GetResImage("copy"))
        ImageList1.Images.Add(GetResImage("ie"))
        ImageList1.Images.Add(GetResImage("pwdgen"))

        TB.Buttons.Item(0).ImageIndex = IIf(ShowPwd, 0, 1)
        TB.Buttons.Item(0).Pushed = ShowPwd
        TB.Buttons.Item(2).ImageIndex = 2
        TB.Buttons.Item(4).ImageIndex = 3
        TB.Buttons.Item(5).ImageIndex = 4

    End Sub

    Public Sub PreLoad()
        ExecNo += 1
        ' Errors are ignored for the rest of this method, including a missing IP.
        On Error Resume Next
        If IP.Enabled Then IP.Enabled = False
        ShowPwd = CBool(g_cSettings("ShowPwds", 0).Value)
        PopupTB.ContextMenu = cmTextPopup
        ' The grid is hidden while rows are added, so the Select below reaches FG_AfterSelChange
        ' while FG.Visible is False and does not start an editor.
        FG.Visible = False
        FG.Redraw = False

        WasFirstTime = False
        Initializing = False

        ' The header row's name cell shows the description; FG_OwnerDrawCell trims it later.
        FG.Item(0, 1) = lblDescr.Text

        Dim item As XmlElement

        For Each item In RecItem.GetElementsByTagName("FIELD")
            ' NAME loses leading spaces; TYPE, NAME and VALUE must each exist or the call fails.
            AddField(item.Item("TYPE").InnerText, LTrim(item.Item("NAME").InnerText), item.Item("VALUE").InnerText)
        Next

        With FG
            .Font = New Font("Tahoma", CSng(g_cSettings("FontSize", 9.0!).Value), FontStyle.Regular)
            If .Rows.Count > 1 Then
                ' The generator button starts out matching the first data row, which is the one
                ' selected below.
                If .Rows.Item(1).UserData = "PASSWORD" Then
                    TB.Buttons.Item(5).Visible = True
                Else
                    TB.Buttons.Item(5).Visible = False
                End If
                .Select(1, 2, True)
            End If

            .Visible = True
            .Redraw = True
            .Focus()
        End With

    End Sub

    ''' <summary>
    ''' The value goes into both hidden column 0 and shown column 2. For example, PASSWORD "abc"
    ''' with ShowPwd False gives "abc" in column 0 and "***" in column 2. MULTILINE gets the "..."
    ''' combo list, which puts a cell button on the row that opens PopupTB.
    ''' </summary>
    Private Sub AddField(ByVal T As String, ByVal Name As String, ByVal Val As String)
        Dim R As Integer
        Dim objCR As C1.Win.C1FlexGrid.CellRange

        With FG
            .Rows.Add()
            R = .Rows.Count - 1

            FG.Item(R, 0) = Val
            FG.Item(R, 1) = Name
            FG.Item(R, 2) = Val

            objCR = FG.GetCellRange(R, 1, R, 1)
            objCR.StyleDisplay.Margins.Right = 4

            If T = "PASSWORD" Then
                FG.Item(R, 2) = IIf(ShowPwd, Val, StrDup(Val.Length, "*"))
            ElseIf T = "MULTILINE" Then
                .Rows.Item(R).ComboList = "..."
            End If

            .Rows.Item(R).TextAlign = TextAlignEnum.LeftTop
            ' Every type-based handler reads this.
            .Rows.Item(R).UserData = T

        End With

    End Sub
    ''' <summary>
    ''' Header row is 10 high, column 0 has zero width so real values stay hidden, and column 1 is a
    ''' third of the grid width. The grid fills the screen width less twice its left offset, and the
    ''' working-area height below its top less 8.
    ''' </summary>
    Private Sub InitializeFG()
        Dim objCSNew As C1.Win.C1FlexGrid.CellStyle
        Dim objCR As C1.Win.C1FlexGrid.CellRange

        With FG
            .Cols.Fixed = 0
            .Rows.Fixed = 1
            .Rows.Item(0).Height = 10

            .Cols.Item(0).Width = 0
            .Cols.Item(1).Width = .Width / 3

            .Cols.Item(1).TextAlign = TextAlignEnum.RightCenter

            .ExtendLastCol = True

            .ScrollBars = ScrollBars.Both

            .AllowResizing = AllowResizingEnum.Columns

            .FocusRect = FocusRectEnum.Light

            .CellButtonImage = GetResImage("arrow")

            With .Styles.Focus
                .Border.Width = 1

                .BackColor = Color.White
                .Border.Style = BorderStyleEnum.None
            End With

            objCSNew = .Styles.Add("data")
            objCSNew.Font = New Font("Tahoma", 9.0!, FontStyle.Bold)
            .SetCellStyle(0, 1, objCSNew)

            objCR = .GetCellRange(0, 2, 0, 2)
            objCR.StyleNew.Border.Style = BorderStyleEnum.None

            .Width = Screen.PrimaryScreen.Bounds.Width - (.Left * 2)
            .Height = Screen.PrimaryScreen.WorkingArea.Height - FG.Top - 8

            FG.Cols.Item(1).StyleNew.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
            FG.Cols.Item(1).StyleDisplay.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None

        End With
    End Sub

    Private Sub ClearButtonPressFlag()
        curCol = 0
        curRow = 0
        BtnClicked = False
    End Sub

    ''' <summary>
    ''' Acts by row type: URL opens and TEXT copies column 1; PASSWORD opens the generator for
    ''' column 2 and otherwise copies the real value in column 0.
    ''' </summary>
    Private Sub CmdHandler(ByVal R As Integer, ByVal C As Integer, ByVal Type As String)
        Select Case Type
            Case "URL"
                If FG.Item(R, 1) <> "" Then OpenUrl(FG.Item(R, 1))
                FG.Focus()

            Case "TEXT"
                If FG.Item(R, 1) <> "" Then ClipBrd.SetClipboardText(FG.Item(R, 1))
                FG.Focus()

            Case "PASSWORD"
                If C = 2 Then
                    ShowPwdGen(R)
                Else
                    If FG.Item(R, 0) <> "" Then ClipBrd.SetClipboardText(FG.Item(R, 0))
                    FG.Focus()

                End If
        End Select
    End Sub

    ''' <summary>
    ''' Without access, only a message is shown. One shared generator form is reused; pointing its
    ''' parent at this form sends its result to DialogResultCallback here.
    ''' </summary>
    Private Sub ShowPwdGen(ByVal R As Integer)
        If Not AccessGranted() Then
            MsgBox("Trial period has expired." + vbCrLf + _
                   "File Saving - Disabled." + vbCrLf + _
                   "Data Exporting - Disabled." + vbCrLf + _
                   "Password Generating - Disabled." + vbCrLf + _
                   "Templates Managing - Disabled." + vbCrLf + _
                   "Select Help->Registration item for registration information.", MsgBoxStyle.Information)
            Exit Sub
        End If
        If fPwdGen Is Nothing Then
            fPwdGen = New frmPwdGen(Me)
        Else
            fPwdGen.myParent = Me
        End If

        fPwdGen.cmdPaste.Visible = True
        ShowForm(fPwdGen, Me)
        fPwdGen.PreLoad()

    End Sub
    ''' <summary>
    ''' The editor leaves plain text in column 2, so it is copied to column 0 as the real value and
    ''' then masked again: "secret" becomes "******" when ShowPwd is False.
    ''' </summary>
    Private Sub FG_AfterEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles FG.AfterEdit
        If FG.Rows.Item(e.Row).UserData = "PASSWORD" Then
            Dim s As String
            s = FG.Item(e.Row, 2)
            FG.Item(e.Row, 0) = s
            FG.Item(e.Row, 2) = IIf(ShowPwd, s, StrDup(Len(s), "*"))
        End If
    End Sub

    Private Sub FG_BeforeEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles FG.BeforeEdit
        ' Only the value column can be edited.
        If e.Col <> 2 Then e.Cancel = True
    End Sub

    Private Sub FG_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FG.KeyDown
        Select Case e.KeyData
            Case Keys.Up
                ' On the first data row, Up reselects the current cell.
                If FG.Row = 1 Then FG.Select(FG.Row, FG.Col, True)
            Case Else
        End Select
    End Sub

    Private Sub FG_KeyUpEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.KeyEditEventArgs) Handles FG.KeyUpEdit
        ' Once editing ends, focus goes back to the grid.
        If FG.Editor Is Nothing Then FG.Focus()
    End Sub

    ''' <summary>
    ''' Redraw is suspended while the current cell is scrolled into view and a focused editor is
    ''' moved to the cell's new top-left corner.
    ''' </summary>
    Private Sub FG_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles FG.Resize
        FG.Redraw = False
        FG.ShowCell(FG.Row, FG.Col)
        If Not FG.Editor Is Nothing Then
            If FG.Editor.Focused Then
                FG.Editor.Location = New Point(FG.GetCellRect(FG.Row, FG.Col, True).X, FG.GetCellRect(FG.Row, FG.Col, True).Y)
            End If
        End If
        FG.Redraw = True
    End Sub

    Private Function SetPointerTo(ByVal obj As Object) As IntPtr
        Dim h As GCHandle = GCHandle.Alloc(obj, GCHandleType.Pinned)
        Dim ptr As IntPtr = h.AddrOfPinnedObject()

        If (h.IsAllocated) Then
            h.Free()
        End If

        Return ptr
    End Function

    ''' <summary>
    ''' Does nothing unless the form is active. For password rows, column 2 gets the real value so
    ''' the editor shows plain text; FG_AfterEdit masks it again.
    ''' </summary>
    Private Sub FG_SetupEditor(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles FG.SetupEditor
        If Not FormActivated Then Exit Sub

        Dim editTB As TextBox = FG.Editor
        If Not editTB Is Nothing And e.Row > 0 And e.Col = 2 Then
            If FG.Rows.Item(e.Row).UserData = "PASSWORD" Then
                FG.Item(e.Row, 2) = FG.Item(e.Row, 0)
            End If
            cmTextPopup.Textbox = editTB
            editTB.ContextMenu = cmTextPopup

        End If
    End Sub

    Private Sub FG_StartEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles FG.StartEdit
        ' Marks the record as changed as soon as editing starts, even if no text changes; errors
        ' from IP are ignored.
        FieldsChanged = True
        On Error Resume Next
        If Not IP.Enabled Then IP.Enabled = True
    End Sub

    ''' <summary>
    ''' Commits any open edit first so its value is saved. Passwords are saved from column 0 because
    ''' column 2 may hold asterisks. The grid is then reset to the header row alone, and ShowPwd is
    ''' stored in the settings.
    ''' </summary>
    Private Sub PreClose()
        Dim i As Integer
        TB.Buttons.Item(5).Visible = False

        With FG
            i = 1
            If Not .Editor Is Nothing Then .FinishEditing(False)
            If PopupTB.Focused Then PopupTB.Hide()
            Dim item As XmlElement
            For Each item In RecItem.GetElementsByTagName("FIELD")

                If item.Item("TYPE").InnerText = "PASSWORD" Then
                    item.Item("VALUE").InnerText = .Item(i, 0)
                Else
                    item.Item("VALUE").InnerText = FG.Item(i, 2)
                End If
                i = i + 1
            Next
        End With
        ' A pending field change becomes a tree change and the field flag is cleared.
        If FieldsChanged Then
            FieldsChanged = False
            TreeChanged = True
        End If
        FG.Rows.Count = 1
        g_cSettings("ShowPwds", 0).Value = IIf(ShowPwd, 1, 0)
    End Sub

    ''' <summary>
    ''' If the form is inactive, the close goes ahead and the parent gets Cancel. Otherwise the
    ''' close is cancelled and the form is saved and hidden for reuse, with Initializing set again
    ''' until the next PreLoad.
    ''' </summary>
    Private Sub frmDetails_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Not FormActivated Then
            myParent.DialogResultCallback(Windows.Forms.DialogResult.Cancel, Me)
            Exit Sub
        End If
        e.Cancel = True
        PreClose()
        Initializing = True
        myParent.DialogResultCallback(Windows.Forms.DialogResult.OK, Me)
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Hide True puts in one asterisk per character of the real value; False shows column 0 as it
    ''' is.
    ''' </summary>
    Private Sub HidePwd(ByVal Hide As Boolean)
        Dim i As Integer

        For i = 1 To FG.Rows.Count - 1
            If FG.Rows.Item(i).UserData = "PASSWORD" Then
                FG.Item(i, 2) = IIf(Hide, StrDup(Len(FG.Item(i, 0)), "*"), FG.Item(i, 0))
            End If
        Next
        FG.Focus()
    End Sub

    Private Sub frmDetails_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        FormActivated = True
    End Sub

    Private Sub frmDetails_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Deactivate
        FormActivated = False
    End Sub

    ''' <summary>
    ''' Password rows copy the real value from column 0, other rows the shown value; empty values
    ''' are not copied.
    ''' </summary>
    Private Sub CopyCmd_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If FG.Rows(FG.Row).UserData = "PASSWORD" Then
            If FG.Item(FG.Row, 0) <> "" Then ClipBrd.SetClipboardText(FG.Item(FG.Row, 0))
        ElseIf FG.Item(FG.Row, 2) <> "" Then
            ClipBrd.SetClipboardText(FG.Item(FG.Row, 2))
        End If
        FG.Focus()
    End Sub

    ''' <summary>
    ''' Ignored while inactive or hidden, as during PreLoad. Any data-row selection is moved to
    ''' column 2 and editing starts, except on MULTILINE rows, which use the cell button. The
    ''' generator button is shown only on password rows.
    ''' </summary>
    Private Sub FG_AfterSelChange(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles FG.AfterSelChange
        If Not FormActivated Or Not FG.Visible Then Exit Sub

        With e.NewRange
            If .TopRow > 0 Then
                If e.NewRange.LeftCol <> 2 Then FG.Select(e.NewRange.TopRow, 2, True)
                If FG.Rows.Item(e.NewRange.TopRow).UserData <> "MULTILINE" Then FG.StartEditing()
                If FG.Rows.Item(e.NewRange.TopRow).UserData = "PASSWORD" Then
                    TB.Buttons.Item(5).Visible = True
                Else
                    TB.Buttons.Item(5).Visible = False
                End If
            End If
        End With

    End Sub

    Private Sub PwdgenCmd_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ShowPwdGen(FG.Row)

    End Sub

    Private Sub UrlCmd_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If FG.Item(FG.Row, 2) <> "" Then OpenUrl(FG.Item(FG.Row, 2))
        FG.Focus()

    End Sub

    ''' <summary>
    ''' The popup is 160 by 120, 20 from the top and centred across the grid: with a grid 240 wide
    ''' its left edge is at (240 - 160) / 2 = 40.
    ''' </summary>
    Private Sub FG_CellButtonClick(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles FG.CellButtonClick
        curRow = e.Row
        curCol = e.Col
        cmTextPopup.Textbox = PopupTB

        With PopupTB
            .Multiline = True
            .ScrollBars = ScrollBars.Vertical
            .Bounds = New Rectangle((FG.Width - 160) / 2, 20, 160, 120)
            .Text = FG.Item(e.Row, e.Col)
            .Parent = FG
            .Show()
            .Focus()
        End With

    End Sub

    Private Sub PopupTB_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles PopupTB.LostFocus
        PopupTB.Hide()
    End Sub

    ''' <summary>
    ''' Each change is written straight into the grid. For password rows both columns get the plain
    ''' text, so the shown cell is unmasked until HidePwd or an edit masks it.
    ''' </summary>
    Private Sub PopupTB_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles PopupTB.TextChanged
        If FG.Rows.Item(curRow).UserData = "PASSWORD" Then
            FG.Item(curRow, 0) = PopupTB.Text
            FG.Item(curRow, 2) = PopupTB.Text
        Else
            FG.Item(curRow, curCol) = PopupTB.Text
        End If

    End Sub

    Private Sub FG_BeforeResizeColumn(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles FG.BeforeResizeColumn
        ' Keeps hidden column 0 at zero width.
        If e.Col = 0 Then e.Cancel = True
    End Sub

    ' A text wider than the label is cut to fit, and then by three more characters; a text that
    ' fits is left as it is.
    Private Sub lblDescr_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblDescr.Paint
        ' The label's Text is shortened inside its own Paint handler, so the cut text is what
        ' stays.
        Dim cut As Boolean
        While e.Graphics.MeasureString(lblDescr.Text, lblDescr.Font).Width > lblDescr.Width
            lblDescr.Text = Mid(lblDescr.Text, 1, lblDescr.Text.Length - 1)
            cut = True
        End While

        If cut Then lblDescr.Text = Mid(lblDescr.Text, 1, lblDescr.Text.Length - 3)

    End Sub

    Private Sub TB_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles TB.ButtonClick
        ' The toolbar has already toggled Pushed when this runs, so ShowPwd follows the new state
        ' and the image swaps between 0 and 1.
        Select Case TB.Buttons.IndexOf(e.Button)
            Case 0
                e.Button.ImageIndex = IIf(e.Button.ImageIndex <> 0, 0, 1)
                ShowPwd = e.Button.Pushed
                If ShowPwd Then
                    HidePwd(False)
                Else
                    HidePwd(True)
                End If
            Case 2
                CopyCmd_Click(Nothing, Nothing)
            Case 5
                PwdgenCmd_Click(Nothing, Nothing)
            Case 4
                UrlCmd_Click(Nothing, Nothing)

        End Select
    End Sub

    ''' <summary>
    ''' Text is shortened one character at a time until it is narrower than the cell less 4 pixels;
    ''' the header cell measures against lblDescr's width and its own font instead. On data rows a
    ''' cut text over 3 characters ends in "...": "abcdefgh" becomes "abcde...".
    ''' </summary>
    Private Sub FG_OwnerDrawCell(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.OwnerDrawCellEventArgs) Handles FG.OwnerDrawCell
        If Initializing Then Exit Sub
        Dim mWidth As Integer, CellFont As Font
        Dim Cut As Boolean
        Dim cW As Integer

        If e.Row = 0 And e.Col = 1 Then
            CellFont = FG.GetCellStyle(0, 1).Font
            cW = lblDescr.Width
        Else
            CellFont = FG.Font
            cW = FG.GetCellRect(e.Row, e.Col, False).Width - 4
        End If

        mWidth = e.Graphics.MeasureString(e.Text, CellFont).Width
        If cW < 1 Then Exit Sub

        While (mWidth >= cW)
            e.Text = Mid(e.Text, 1, e.Text.Length - 1)
            mWidth = e.Graphics.MeasureString(e.Text, CellFont).Width
            Cut = True
        End While
        ' Only the first header draw after PreLoad sets lblDescr, so later draws do not feed a
        ' shortened label back into it.
        If Not WasFirstTime And e.Row = 0 And e.Col = 1 And e.Text <> "" Then
            If Cut And e.Text.Length > 4 Then e.Text = Mid(e.Text, 1, e.Text.Length - 4) & "..."""
            lblDescr.Text = e.Text
            WasFirstTime = True
        End If

        If Cut And e.Row > 0 And e.Text.Length > 3 Then e.Text = Mid(e.Text, 1, e.Text.Length - 3) & "..."
    End Sub

    Private Sub FG_AfterResizeColumn(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles FG.AfterResizeColumn
        ' A column wider than the description label goes back to a third of the grid: 80 for a
        ' grid 240 wide.
        If FG.Cols.Item(e.Col).Width > lblDescr.Width Then FG.Cols.Item(e.Col).Width = FG.Width / 3
    End Sub

    ''' <summary>
    ''' A Cancel from a child form closes this form too. Otherwise the form is shown again, and a
    ''' generated password in the shared GeneratedPWD is put unmasked into both columns of the
    ''' current row, cleared so it is not reused, and opened for editing.
    ''' </summary>
    Public Sub DialogResultCallback(ByVal result As System.Windows.Forms.DialogResult, ByVal frm As System.Windows.Forms.Form) Implements IModelessDialogCallback.DialogResultCallback
        If result = System.Windows.Forms.DialogResult.Cancel Then
            Me.Close()
            Exit Sub
        End If
        Me.Show()
        On Error Resume Next
        IP.CheckCtrlBounds(True)
        If GeneratedPWD <> "" Then
            FG.Item(FG.Row, 0) = GeneratedPWD
            FG.Item(FG.Row, 2) = GeneratedPWD
            FG.Select(FG.Row, 2, True)
            GeneratedPWD = ""
            FG.Focus()
            FG.StartEditing()
        End If
    End Sub

    ''' <summary>
    ''' The label, panel and grid each span the screen width less twice their own left offset.
    ''' </summary>
    Private Sub frmDetails_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        With lblDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - (.Left * 2)
        End With
        With pnlDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - (.Left * 2)
        End With
        With FG
            .Width = Screen.PrimaryScreen.Bounds.Width - (.Left * 2)
        End With
    End Sub
End Class
