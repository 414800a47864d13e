' Stand-in for the C1FlexGrid control (written from the program's calls): cell editor, mouse and keyboard.
Imports GRow = C1.Win.C1FlexGrid.Row

Partial Public Class C1FlexGrid
    Private mEditor As Control
    Private mEditRow As GRow
    Private mEditCol As Integer = -1
    Private mEditOld As Object
    Private mFinishing As Boolean
    Private mTextBox As EditTextBox
    Private mCombo As EditComboBox

    Private mMouseSelecting As Boolean
    Private mClickEdits As Boolean
    Private mResizeCol As Integer = -1
    Private mResizeX, mResizeWidth As Integer

#Region "Editing"
    ''' <summary>The control editing the current cell (a TextBox, or a ComboBox for a cell with a
    ''' list), Nothing when not editing.</summary>
    Public ReadOnly Property Editor() As Control
        Get
            Return mEditor
        End Get
    End Property

    ''' <summary>Edits the current cell even where AllowEditing is off. Raises BeforeEdit (may
    ''' cancel), StartEdit, then SetupEditor with Editor already set; the editor then takes the
    ''' cell's text as it is after SetupEditor and gets the focus. A "..." cell has no editor.</summary>
    Public Sub StartEditing()
        If mCur Is Nothing Then Return
        StartEditingAt(mCur.mIndex, mCol, Nothing)
    End Sub

    Private Sub StartEditingAt(ByVal r As Integer, ByVal c As Integer, ByVal typed As String)
        If r < mRows.Fixed OrElse c < mCols.Fixed OrElse r >= RowList.Count OrElse c >= mCols.Count Then Return
        Dim rw As GRow = RowList(r)
        If mEditor IsNot Nothing Then
            If mEditRow Is rw AndAlso mEditCol = c Then Return
            FinishEditing(False)
            If mEditor IsNot Nothing Then Return
        End If
        Dim list As String = ComboListFor(r, c)
        If list = "..." Then Return
        Dim e As New RowColEventArgs(r, c)
        RaiseEvent BeforeEdit(Me, e)
        If e.Cancel Then Return
        Dim old As Object = rw.GetValue(c)
        e = New RowColEventArgs(r, c)
        RaiseEvent StartEdit(Me, e)
        If e.Cancel OrElse rw.mIndex < 0 Then Return
        ShowCell(rw.mIndex, c)

        Dim ed As Control
        If list <> "" Then
            If mCombo Is Nothing Then
                mCombo = New EditComboBox
                HookEditor(mCombo)
                AddHandler mCombo.SelectionChangeCommitted, AddressOf EditorPicked
            End If
            mCombo.Items.Clear()
            mCombo.DropDownStyle = If(list.StartsWith("|"), ComboBoxStyle.DropDown, ComboBoxStyle.DropDownList)
            For Each item As String In list.Split("|"c)
                If item <> "" Then mCombo.Items.Add(item)
            Next
            ed = mCombo
        Else
            If mTextBox Is Nothing Then
                mTextBox = New EditTextBox
                mTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
                mTextBox.AutoSize = False
                HookEditor(mTextBox)
            End If
            ed = mTextBox
        End If
        mEditor = ed
        mEditRow = rw
        mEditCol = c
        mEditOld = old
        RaiseEvent SetupEditor(Me, New RowColEventArgs(rw.mIndex, c))
        If mEditor IsNot ed OrElse rw.mIndex < 0 Then Return

        Dim text As String = If(typed, CellText(rw.mIndex, c))
        ed.Font = ResolveStyle(rw.mIndex, c, False).Font
        If ed Is mCombo Then
            If mCombo.DropDownStyle = ComboBoxStyle.DropDownList Then
                mCombo.SelectedIndex = mCombo.Items.IndexOf(text)
            Else
                mCombo.Text = text
            End If
        Else
            mTextBox.Text = text
            If typed IsNot Nothing Then mTextBox.SelectionStart = text.Length Else mTextBox.SelectAll()
        End If
        PlaceEditor()
        ed.Visible = True
        ed.BringToFront()
        ed.Focus()
        Invalidate()
    End Sub

    Private Sub HookEditor(ByVal ed As Control)
        ed.Visible = False
        AddHandler ed.KeyDown, AddressOf EditorKeyDown
        AddHandler ed.KeyUp, AddressOf EditorKeyUp
        AddHandler ed.LostFocus, AddressOf EditorLostFocus
        Controls.Add(ed)
    End Sub

    ''' <summary>Puts the editor over its cell (after the tree glyph and image).</summary>
    Private Sub PlaceEditor()
        If mEditor Is Nothing OrElse mEditRow Is Nothing OrElse mEditRow.mIndex < 0 Then Return
        Dim r As Integer = mEditRow.mIndex
        Dim rect As Rectangle = GetCellRect(r, mEditCol, False)
        If rect.IsEmpty Then Return
        Dim p As CellParts = CellLayout(r, mEditCol, rect, ResolveStyle(r, mEditCol, False))
        Dim x As Integer = If(p.Image.IsEmpty AndAlso p.Glyph.IsEmpty, rect.Left + 1, p.Text.Left - 1)
        Dim b As New Rectangle(x, rect.Top + 1, Math.Max(1, rect.Right - 1 - x), Math.Max(1, rect.Height - 2))
        ' Scrolled out of the cell area, the editor is parked out of sight (hiding it would commit).
        If rect.Top < mView.Top + mFixedH OrElse rect.Top >= mView.Bottom Then b.Y = -1000
        If mEditor.Bounds <> b Then mEditor.Bounds = b
    End Sub

    ''' <summary>Ends editing. False commits: the cell gets the editor's text. True cancels: the
    ''' editor's text is dropped and the cell keeps what it holds (which is what SetupEditor left
    ''' there). Either way the editor goes (Editor is Nothing) and then AfterEdit is raised; if its
    ''' handler sets Cancel the cell gets back the value it had before editing began.</summary>
    Public Sub FinishEditing(ByVal cancel As Boolean)
        If mEditor Is Nothing Then Return
        FinishEditingCore(cancel, mEditor.ContainsFocus)
    End Sub

    Private Sub FinishEditingCore(ByVal cancel As Boolean, ByVal refocus As Boolean)
        If mEditor Is Nothing OrElse mFinishing Then Return
        Dim rw As GRow = mEditRow
        Dim c As Integer = mEditCol
        Dim old As Object = mEditOld
        Dim value As Object = mEditor.Text
        If mEditor Is mCombo AndAlso mCombo.DropDownStyle = ComboBoxStyle.DropDownList AndAlso mCombo.SelectedIndex < 0 Then value = old
        mFinishing = True
        Try
            Dim ed As Control = mEditor
            mEditor = Nothing
            If refocus AndAlso CanFocus Then Focus()
            ed.Visible = False
            If rw.mIndex >= 0 AndAlso Not cancel Then rw.SetValue(c, value)
            Invalidate()
        Finally
            mFinishing = False
        End Try
        If rw.mIndex < 0 Then Return
        Dim e As New RowColEventArgs(rw.mIndex, c)
        RaiseEvent AfterEdit(Me, e)
        If e.Cancel AndAlso rw.mIndex >= 0 Then
            rw.SetValue(c, old)
            Invalidate()
        End If
    End Sub

    ''' <summary>Drops the editor without touching the cell (its row is being removed).</summary>
    Private Sub CloseEditor()
        Dim ed As Control = mEditor
        mEditor = Nothing
        mFinishing = True
        Try
            If ed.ContainsFocus AndAlso CanFocus Then Focus()
            ed.Visible = False
        Finally
            mFinishing = False
        End Try
    End Sub

    Private Sub EditorKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If sender IsNot mEditor Then Return
        Select Case e.KeyCode
            Case Keys.Enter, Keys.Escape
                e.Handled = True
                e.SuppressKeyPress = True
                FinishEditingCore(e.KeyCode = Keys.Escape, True)
            Case Keys.Up, Keys.Down
                ' Commits and moves to the row above/below, when there is one.
                EnsureLayout()
                Dim p As Integer = If(mEditRow.mIndex >= 0, mVisPos(mEditRow.mIndex), -1)
                Dim target As Integer = p + If(e.KeyCode = Keys.Up, -1, 1)
                If sender Is mTextBox AndAlso p >= 0 AndAlso target >= 0 AndAlso target < mVis.Count Then
                    e.Handled = True
                    FinishEditingCore(False, True)
                    MoveCursor(If(e.KeyCode = Keys.Up, -1, 1))
                End If
        End Select
    End Sub

    Private Sub EditorKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        RaiseEvent KeyUpEdit(Me, New KeyEditEventArgs(If(mEditRow Is Nothing, -1, mEditRow.mIndex), mEditCol, e.KeyData))
    End Sub

    Private Sub EditorLostFocus(ByVal sender As Object, ByVal e As EventArgs)
        If sender IsNot mEditor OrElse mFinishing Then Return
        If sender Is mCombo AndAlso mCombo.DroppedDown Then Return
        FinishEditingCore(False, False)
    End Sub

    Private Sub EditorPicked(ByVal sender As Object, ByVal e As EventArgs)
        If sender Is mEditor Then FinishEditingCore(False, True)
    End Sub

    ''' <summary>Cell editors that keep Enter, Escape and the arrows for the grid's use.</summary>
    Friend Class EditTextBox
        Inherits TextBox
        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            Select Case keyData And Keys.KeyCode
                Case Keys.Enter, Keys.Escape, Keys.Up, Keys.Down
                    Return True
            End Select
            Return MyBase.IsInputKey(keyData)
        End Function
    End Class

    Friend Class EditComboBox
        Inherits ComboBox
        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            Select Case keyData And Keys.KeyCode
                Case Keys.Enter, Keys.Escape
                    Return True
            End Select
            Return MyBase.IsInputKey(keyData)
        End Function
    End Class
#End Region

#Region "Keyboard"
    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        Select Case keyData And Keys.KeyCode
            Case Keys.Up, Keys.Down, Keys.Left, Keys.Right, Keys.PageUp, Keys.PageDown, Keys.Home, Keys.End
                Return True
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    ''' <summary>KeyDown is raised first; unless its handler sets Handled, the arrows, PageUp/Down
    ''' and Home/End move the cursor over the rows shown, Left/Right collapse/expand a node in the
    ''' tree column (or move across columns), F2 edits an editable cell.</summary>
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.Handled OrElse e.Modifiers <> Keys.None Then Return
        Dim page As Integer = Math.Max(1, (mView.Height - mFixedH) \ Math.Max(1, DefaultRowHeight))
        Select Case e.KeyCode
            Case Keys.Up : MoveCursor(-1)
            Case Keys.Down : MoveCursor(1)
            Case Keys.PageUp : MoveCursor(-page)
            Case Keys.PageDown : MoveCursor(page)
            Case Keys.Home : MoveCursor(-RowList.Count)
            Case Keys.End : MoveCursor(RowList.Count)
            Case Keys.Left, Keys.Right : SideKey(e.KeyCode = Keys.Right)
            Case Keys.F2
                If mCur IsNot Nothing AndAlso CanEdit(Row, Col) Then StartEditing()
            Case Else
                Return
        End Select
        e.Handled = True
    End Sub

    ''' <summary>Typing a character in an editable text cell starts editing with that character.</summary>
    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        If e.Handled OrElse mEditor IsNot Nothing OrElse Char.IsControl(e.KeyChar) OrElse mCur Is Nothing Then Return
        If CanEdit(Row, Col) AndAlso ComboListFor(Row, Col) = "" Then
            e.Handled = True
            StartEditingAt(Row, Col, e.KeyChar.ToString())
        End If
    End Sub

    ''' <summary>Moves the cursor by <paramref name="delta"/> rows among the rows shown.</summary>
    Private Sub MoveCursor(ByVal delta As Integer)
        EnsureLayout()
        If mVis.Count = 0 Then Return
        Dim p As Integer = -1
        If mCur IsNot Nothing Then
            ' A current row hidden in a collapsed node counts from the nearest row shown above it.
            Dim k As Integer = mCur.mIndex
            While k >= 0 AndAlso p < 0
                p = mVisPos(k)
                k -= 1
            End While
        End If
        Dim target As Integer
        If p < 0 Then
            target = If(delta > 0, 0, mVis.Count - 1)
        Else
            target = Math.Max(0, Math.Min(mVis.Count - 1, p + delta))
            If target = p Then Return
        End If
        DoSelect(mVis(target), If(mCol >= mCols.Fixed, mCol, FirstScrollableCol()), True)
    End Sub

    Private Sub SideKey(ByVal right As Boolean)
        If mCur Is Nothing Then Return
        Dim r As Integer = mCur.mIndex
        If mCol = mTree.Column AndAlso mCur.mIsNode Then
            If NodeHasChildren(r) AndAlso mCur.mCollapsed = right Then
                SetCollapsed(mCur, Not right)
            ElseIf Not right Then
                Dim p As Integer = ParentIndex(r)
                If p >= mRows.Fixed Then DoSelect(p, mCol, True)
            ElseIf NodeHasChildren(r) Then
                DoSelect(r + 1, mCol, True)
            End If
            Return
        End If
        Dim c As Integer = mCol
        Do
            c += If(right, 1, -1)
        Loop While c >= mCols.Fixed AndAlso c < mCols.Count AndAlso mCols(c).Width <= 0
        If c >= mCols.Fixed AndAlso c < mCols.Count Then DoSelect(r, c, True)
    End Sub
#End Region

#Region "Mouse"
    ''' <summary>The column whose right border (in a fixed row) is under the point, when the
    ''' mouse may resize columns; -1 otherwise.</summary>
    Private Function ResizeColAt(ByVal x As Integer, ByVal y As Integer) As Integer
        If AllowResizing <> AllowResizingEnum.Columns AndAlso AllowResizing <> AllowResizingEnum.Both Then Return -1
        EnsureLayout()
        If y < mView.Top OrElse y >= mView.Top + mFixedH OrElse x < mView.Left OrElse x >= mView.Right Then Return -1
        For c As Integer = mCols.Count - 1 To 0 Step -1
            Dim edge As Integer = mColX(c) + mColW(c)
            If Math.Abs(x - edge) <= 3 AndAlso (c < mCols.Fixed OrElse edge >= mView.Left + mFixedW) Then Return c
        Next
        Return -1
    End Function

    Private mMenuShown As Boolean

    ''' <summary>As on the device, where a tap-and-hold opens the context menu before the tap's
    ''' Click: the right button's release shows the menu first, then raises Click and MouseUp, and
    ''' the menu Mono would show after that Click is kept back.</summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Const WM_CONTEXTMENU As Integer = &H7B, WM_RBUTTONUP As Integer = &H205
        If m.Msg = WM_CONTEXTMENU AndAlso mMenuShown Then Return
        If m.Msg <> WM_RBUTTONUP OrElse ContextMenu Is Nothing Then
            MyBase.WndProc(m)
            Return
        End If
        ContextMenu.Show(Me, New Point(m.LParam.ToInt32() And &HFFFF, m.LParam.ToInt32() >> 16))
        mMenuShown = True
        Try
            MyBase.WndProc(m)
        Finally
            mMenuShown = False
        End Try
    End Sub

    ''' <summary>Left or right button on a cell: a column border in a fixed row starts a resize,
    ''' the +/- glyph toggles the node, the current cell's button is pressed, else the cell becomes
    ''' current. MouseDown is raised after that.</summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        Dim ht As HitTestInfo = HitTest(e.X, e.Y)
        mMouseRow = ht.Row
        mMouseSelecting = False
        mClickEdits = False
        If e.Button = MouseButtons.Left Then
            Dim rc As Integer = ResizeColAt(e.X, e.Y)
            If rc >= 0 Then
                Dim a As New RowColEventArgs(-1, rc)
                RaiseEvent BeforeResizeColumn(Me, a)
                If Not a.Cancel Then
                    mResizeCol = rc
                    mResizeX = e.X
                    mResizeWidth = mCols(rc).Width
                End If
                MyBase.OnMouseDown(e)
                Return
            End If
        End If
        If e.Button = MouseButtons.Left OrElse e.Button = MouseButtons.Right Then
            If CanFocus AndAlso Not Focused Then Focus()
            If mEditor IsNot Nothing Then FinishEditingCore(False, False)
            Dim r As Integer = ht.Row
            Dim c As Integer = ht.Column
            If r >= mRows.Fixed AndAlso c >= 0 Then
                Dim rect As Rectangle = GetCellRect(r, c, False)
                Dim parts As CellParts = CellLayout(r, c, rect, ResolveStyle(r, c, False))
                Dim glyph As Rectangle = parts.Glyph
                glyph.Inflate(2, 2)
                If e.Button = MouseButtons.Left AndAlso glyph.Contains(e.X, e.Y) AndAlso NodeHasChildren(r) AndAlso (mTree.Style And TreeStyleFlags.Symbols) <> 0 Then
                    SetCollapsed(RowList(r), Not RowList(r).mCollapsed)
                ElseIf e.Button = MouseButtons.Left AndAlso parts.Button.Contains(e.X, e.Y) Then
                    If ComboListFor(r, c) = "..." Then
                        RaiseEvent CellButtonClick(Me, New RowColEventArgs(r, c))
                    Else
                        StartEditing()
                        If mEditor Is mCombo AndAlso mCombo IsNot Nothing Then mCombo.DroppedDown = True
                    End If
                Else
                    Dim wasCurrent As Boolean = (r = Row AndAlso c = Col)
                    If DoSelect(r, c, True) AndAlso e.Button = MouseButtons.Left Then
                        mMouseSelecting = True
                        mClickEdits = wasCurrent
                    End If
                End If
            End If
        End If
        MyBase.OnMouseDown(e)
    End Sub

    ''' <summary>MouseMove is raised first; then, while the left button is held after selecting a
    ''' cell, the row under the mouse becomes current (scrolling at the edges).</summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        Dim ht As HitTestInfo = HitTest(e.X, e.Y)
        mMouseRow = ht.Row
        If mResizeCol >= 0 Then
            mCols(mResizeCol).Width = Math.Max(0, mResizeWidth + e.X - mResizeX)
            MyBase.OnMouseMove(e)
            Return
        End If
        If e.Button = MouseButtons.None Then
            Dim want As Cursor = If(ResizeColAt(e.X, e.Y) >= 0, Cursors.VSplit, Cursors.Default)
            If Cursor IsNot want Then Cursor = want
        End If
        MyBase.OnMouseMove(e)
        If mMouseSelecting AndAlso (e.Button And MouseButtons.Left) <> 0 AndAlso mVis.Count > 0 Then
            Dim target As Integer = ht.Row
            If e.Y < mView.Top + mFixedH AndAlso mTop > 0 Then
                ScrollRows(-1)
                target = mVis(mTop)
            ElseIf e.Y >= mView.Bottom Then
                ScrollRows(1)
                Dim y As Integer = mView.Top + mFixedH
                target = -1
                For p As Integer = mTop To mVis.Count - 1
                    y += RowList(mVis(p)).Height
                    If y > mView.Bottom Then Exit For
                    target = mVis(p)
                Next
            End If
            If target >= mRows.Fixed Then DoSelect(target, If(ht.Column >= mCols.Fixed, ht.Column, mCol), True)
        End If
    End Sub

    ''' <summary>Ends a column resize (AfterResizeColumn) and raises MouseUp; a click on the cell
    ''' that was already current starts editing when the cell is editable.</summary>
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        Dim ht As HitTestInfo = HitTest(e.X, e.Y)
        mMouseRow = ht.Row
        If mResizeCol >= 0 Then
            Dim c As Integer = mResizeCol
            mResizeCol = -1
            RaiseEvent AfterResizeColumn(Me, New RowColEventArgs(-1, c))
            MyBase.OnMouseUp(e)
            Return
        End If
        MyBase.OnMouseUp(e)
        If mClickEdits AndAlso e.Button = MouseButtons.Left AndAlso mEditor Is Nothing AndAlso ht.Row = Row AndAlso ht.Column = Col AndAlso CanEdit(Row, Col) Then
            StartEditing()
        End If
        mMouseSelecting = False
        mClickEdits = False
    End Sub

    ''' <summary>A double click on a node's text toggles it.</summary>
    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        Dim ht As HitTestInfo = HitTest(e.X, e.Y)
        If e.Button <> MouseButtons.Left OrElse ht.Row < mRows.Fixed OrElse ht.Column <> mTree.Column OrElse Not NodeHasChildren(ht.Row) Then Return
        Dim p As CellParts = CellLayout(ht.Row, ht.Column, GetCellRect(ht.Row, ht.Column, False), ResolveStyle(ht.Row, ht.Column, False))
        If e.X > p.Glyph.Right + 2 Then SetCollapsed(RowList(ht.Row), Not RowList(ht.Row).mCollapsed)
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        ScrollRows(-Math.Sign(e.Delta) * 3)
        MyBase.OnMouseWheel(e)
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        Invalidate()
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        Invalidate()
        MyBase.OnLostFocus(e)
    End Sub
#End Region
End Class
