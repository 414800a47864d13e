' Stand-in for the C1FlexGrid control (written from the program's calls): cells, selection, tree and layout.
Imports System.Drawing.Printing
Imports GRow = C1.Win.C1FlexGrid.Row

''' <summary>
''' A grid control with fixed (header) rows and columns, an outline tree in one column, in-place
''' editing, cell styles and owner drawing. See GridPaint.vb for drawing and GridInput.vb for
''' mouse, keyboard and the cell editor.
''' </summary>
Partial Public Class C1FlexGrid
    Inherits Control

    Friend ReadOnly RowList As New List(Of GRow)
    Private ReadOnly mRows As RowCollection
    Private ReadOnly mCols As ColumnCollection
    Private ReadOnly mStyles As CellStyleCollection
    Private ReadOnly mTree As GridTree

    ' The cursor: the current row (as an object, so it follows the row when rows move) and column.
    Private mCur As GRow
    Private mCol As Integer = -1
    Private mMouseRow As Integer = -1

    Private mRedraw As Boolean = True
    Private mBorderStyle As Util.BaseControls.BorderStyleEnum = Util.BaseControls.BorderStyleEnum.Fixed3D
    Private mScrollBars As ScrollBars = ScrollBars.Both
    Private mExtendLastCol As Boolean
    Private mHighLight As HighLightEnum = HighLightEnum.Always
    Private mFocusRect As FocusRectEnum = FocusRectEnum.Light
    Private mSelectionMode As SelectionModeEnum = SelectionModeEnum.Default
    Private mDrawMode As DrawModeEnum = DrawModeEnum.Normal
    Private mShowButtons As ShowButtonsEnum = ShowButtonsEnum.WithFocus
    Private mShowCursor As Boolean
    Private mCellButtonImage As Image

    ' Layout, rebuilt when mDirty is set.
    Private mDirty As Boolean = True
    Private ReadOnly mVis As New List(Of Integer)       ' visible scrollable rows, top to bottom
    Private ReadOnly mVisY As New List(Of Integer)      ' mVisY(p) = height of mVis(0 .. p - 1)
    Private mVisPos As Integer() = New Integer() {}     ' row index -> position in mVis, or -1
    Private mTop As Integer                             ' position in mVis of the first row shown
    Private mScrollX As Integer
    Private mView As Rectangle                          ' the cell area
    Private mFixedH, mFixedW As Integer
    Private mColX As Integer() = New Integer() {}
    Private mColW As Integer() = New Integer() {}
    Private ReadOnly mVBar As New VScrollBar
    Private ReadOnly mHBar As New HScrollBar
    Private mSyncing As Boolean

    Friend Const Indent As Integer = 13
    Friend Const ButtonWidth As Integer = 16

    Public Event BeforeSelChange As RangeEventHandler
    Public Event AfterSelChange As RangeEventHandler
    Public Event BeforeCollapse As RowColEventHandler
    Public Event AfterCollapse As RowColEventHandler
    Public Event BeforeEdit As RowColEventHandler
    Public Event StartEdit As RowColEventHandler
    Public Event SetupEditor As RowColEventHandler
    Public Event AfterEdit As RowColEventHandler
    Public Event KeyUpEdit As KeyEditEventHandler
    Public Event CellButtonClick As RowColEventHandler
    Public Event BeforeResizeColumn As RowColEventHandler
    Public Event AfterResizeColumn As RowColEventHandler
    Public Event OwnerDrawCell As OwnerDrawCellEventHandler

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.Opaque Or
                 ControlStyles.Selectable Or ControlStyles.ResizeRedraw Or ControlStyles.StandardClick Or
                 ControlStyles.StandardDoubleClick, True)
        mRows = New RowCollection(Me)
        mCols = New ColumnCollection(Me)
        mStyles = New CellStyleCollection(Me)
        mTree = New GridTree(Me)
        BackColor = SystemColors.Window
        mCols.Count = 2
        mRows.Count = 1
        mVBar.Visible = False
        mHBar.Visible = False
        mVBar.TabStop = False
        mHBar.TabStop = False
        AddHandler mVBar.ValueChanged, AddressOf ScrollBarMoved
        AddHandler mHBar.ValueChanged, AddressOf ScrollBarMoved
        Controls.Add(mVBar)
        Controls.Add(mHBar)
    End Sub

#Region "Collections and settings"
    Public ReadOnly Property Rows() As RowCollection
        Get
            Return mRows
        End Get
    End Property

    Public ReadOnly Property Cols() As ColumnCollection
        Get
            Return mCols
        End Get
    End Property

    Public ReadOnly Property Styles() As CellStyleCollection
        Get
            Return mStyles
        End Get
    End Property

    Public ReadOnly Property Tree() As GridTree
        Get
            Return mTree
        End Get
    End Property

    ''' <summary>False stops painting (the last picture stays); True repaints.</summary>
    Public Property Redraw() As Boolean
        Get
            Return mRedraw
        End Get
        Set(ByVal value As Boolean)
            mRedraw = value
            If value Then LayoutChanged()
        End Set
    End Property

    Public Property BorderStyle() As Util.BaseControls.BorderStyleEnum
        Get
            Return mBorderStyle
        End Get
        Set(ByVal value As Util.BaseControls.BorderStyleEnum)
            mBorderStyle = value
            LayoutChanged()
        End Set
    End Property

    ''' <summary>Which scroll bars may appear; each shows only when the cells outgrow the control.</summary>
    Public Property ScrollBars() As ScrollBars
        Get
            Return mScrollBars
        End Get
        Set(ByVal value As ScrollBars)
            mScrollBars = value
            LayoutChanged()
        End Set
    End Property

    ''' <summary>Widens the last visible column to the right edge of the control.</summary>
    Public Property ExtendLastCol() As Boolean
        Get
            Return mExtendLastCol
        End Get
        Set(ByVal value As Boolean)
            mExtendLastCol = value
            LayoutChanged()
        End Set
    End Property

    ''' <summary>When the Highlight style is drawn on the selected row/cell (Focus is drawn on the
    ''' cursor cell in any case).</summary>
    Public Property HighLight() As HighLightEnum
        Get
            Return mHighLight
        End Get
        Set(ByVal value As HighLightEnum)
            mHighLight = value
            Invalidate()
        End Set
    End Property

    Public Property FocusRect() As FocusRectEnum
        Get
            Return mFocusRect
        End Get
        Set(ByVal value As FocusRectEnum)
            mFocusRect = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Row and ListBox highlight the whole current row.</summary>
    Public Property SelectionMode() As SelectionModeEnum
        Get
            Return mSelectionMode
        End Get
        Set(ByVal value As SelectionModeEnum)
            mSelectionMode = value
            Invalidate()
        End Set
    End Property

    ''' <summary>OwnerDraw raises OwnerDrawCell for every cell drawn.</summary>
    Public Property DrawMode() As DrawModeEnum
        Get
            Return mDrawMode
        End Get
        Set(ByVal value As DrawModeEnum)
            mDrawMode = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Never hides the cell buttons; otherwise the current cell shows its button.</summary>
    Public Property ShowButtons() As ShowButtonsEnum
        Get
            Return mShowButtons
        End Get
        Set(ByVal value As ShowButtonsEnum)
            mShowButtons = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Draws a row marker in fixed column 0 of the current row.</summary>
    Public Property ShowCursor() As Boolean
        Get
            Return mShowCursor
        End Get
        Set(ByVal value As Boolean)
            mShowCursor = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Picture for the "..." cell button (Nothing draws three dots).</summary>
    Public Property CellButtonImage() As Image
        Get
            Return mCellButtonImage
        End Get
        Set(ByVal value As Image)
            mCellButtonImage = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Whether cells may be edited by typing, F2 or a click on the current cell
    ''' (StartEditing works regardless).</summary>
    Public Property AllowEditing() As Boolean = True
    ''' <summary>Columns or Both lets the mouse drag column borders in the fixed rows.</summary>
    Public Property AllowResizing() As AllowResizingEnum = AllowResizingEnum.Columns
    ' Kept only (nothing here acts on them): this stand-in does not drag, merge, sort or auto-resize,
    ' Enter in the grid does nothing, the scroll bars always track, and SupportInfo is just a string.
    Public Property AllowDragging() As AllowDraggingEnum = AllowDraggingEnum.None
    Public Property AllowMerging() As AllowMergingEnum = AllowMergingEnum.None
    Public Property AllowSorting() As AllowSortingEnum = AllowSortingEnum.None
    Public Property AutoResize() As Boolean
    Public Property KeyActionEnter() As KeyActionEnum = KeyActionEnum.MoveDown
    Public Property ShowSort() As Boolean
    Public Property ScrollTrack() As Boolean = True
    Public Property SupportInfo() As String = ""
#End Region

#Region "Cells"
    ''' <summary>The value of a cell (Nothing when never set).</summary>
    Default Public Property Item(ByVal row As Integer, ByVal col As Integer) As Object
        Get
            CheckCell(row, col)
            Return RowList(row).GetValue(col)
        End Get
        Set(ByVal value As Object)
            CheckCell(row, col)
            RowList(row).SetValue(col, value)
            Invalidate()
        End Set
    End Property

    Private Sub CheckCell(ByVal r As Integer, ByVal c As Integer)
        If r < 0 OrElse r >= RowList.Count Then Throw New ArgumentOutOfRangeException("row", "Row index " & r & " is out of range.")
        If c < 0 OrElse c >= mCols.Count Then Throw New ArgumentOutOfRangeException("col", "Column index " & c & " is out of range.")
    End Sub

    Friend Function CellText(ByVal r As Integer, ByVal c As Integer) As String
        Return Convert.ToString(RowList(r).GetValue(c))
    End Function

    Public Function GetCellImage(ByVal row As Integer, ByVal col As Integer) As Image
        CheckCell(row, col)
        Return CellImage(RowList(row), col)
    End Function

    Friend Function CellImage(ByVal r As GRow, ByVal c As Integer) As Image
        Dim img As Image = Nothing
        If r.Images IsNot Nothing Then r.Images.TryGetValue(c, img)
        Return img
    End Function

    Public Sub SetCellImage(ByVal row As Integer, ByVal col As Integer, ByVal newImage As Image)
        CheckCell(row, col)
        Dim r As GRow = RowList(row)
        If r.Images Is Nothing Then r.Images = New Dictionary(Of Integer, Image)
        If newImage Is Nothing Then r.Images.Remove(col) Else r.Images(col) = newImage
        Invalidate()
    End Sub

    ''' <summary>The cell's own style, Nothing when it has none.</summary>
    Public Function GetCellStyle(ByVal row As Integer, ByVal col As Integer) As CellStyle
        CheckCell(row, col)
        Dim s As CellStyle = Nothing
        If RowList(row).CellStyles IsNot Nothing Then RowList(row).CellStyles.TryGetValue(col, s)
        Return s
    End Function

    Public Sub SetCellStyle(ByVal row As Integer, ByVal col As Integer, ByVal newStyle As CellStyle)
        CheckCell(row, col)
        Dim r As GRow = RowList(row)
        If r.CellStyles Is Nothing Then r.CellStyles = New Dictionary(Of Integer, CellStyle)
        If newStyle Is Nothing Then r.CellStyles.Remove(col) Else r.CellStyles(col) = newStyle
        Invalidate()
    End Sub

    Public Function GetCellRange(ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer) As CellRange
        Return New CellRange(Me, row1, col1, row2, col2)
    End Function

    ''' <summary>The built-in look under every style.</summary>
    Friend Function BaseStyle() As CellStyle
        Dim s As New CellStyle(Nothing)
        s.BackColor = BackColor
        s.ForeColor = ForeColor
        s.Font = Font
        s.TextAlign = TextAlignEnum.LeftCenter
        s.Margins = New Margins(2, 2, 1, 1)
        s.Trimming = StringTrimming.None
        s.WordWrap = False
        s.ImageSpacing = 2
        s.Border.Style = BorderStyleEnum.Flat
        s.Border.Color = SystemColors.ControlDark
        s.Border.Width = 1
        s.Border.Direction = BorderDirEnum.Both
        Return s
    End Function

    ''' <summary>How a cell looks: Normal (Fixed for header cells, Alternate for every second row),
    ''' then the row's style and TextAlign, the column's, the cell's own, and when
    ''' <paramref name="selection"/> is set the Highlight and Focus styles.</summary>
    Friend Function ResolveStyle(ByVal r As Integer, ByVal c As Integer, ByVal selection As Boolean) As CellStyle
        Dim s As CellStyle = BaseStyle()
        s.MergeFrom(mStyles.Normal)
        If r < 0 OrElse r >= RowList.Count OrElse c < 0 OrElse c >= mCols.Count Then Return s
        Dim fixedCell As Boolean = r < mRows.Fixed OrElse c < mCols.Fixed
        If fixedCell Then
            s.MergeFrom(mStyles.Fixed)
        ElseIf (r - mRows.Fixed) Mod 2 = 1 Then
            s.MergeFrom(mStyles.Alternate)
        End If
        Dim rw As GRow = RowList(r)
        s.MergeFrom(rw.Style)
        s.SetAlign(rw.mAlign)
        s.MergeFrom(mCols(c).mStyle)
        s.SetAlign(mCols(c).mAlign)
        If rw.CellStyles IsNot Nothing AndAlso rw.CellStyles.ContainsKey(c) Then s.MergeFrom(rw.CellStyles(c))
        If selection AndAlso Not fixedCell AndAlso mCur Is rw Then
            Dim cursorCell As Boolean = (c = mCol)
            Dim wholeRow As Boolean = mSelectionMode = SelectionModeEnum.Row OrElse mSelectionMode = SelectionModeEnum.ListBox
            Dim show As Boolean = mHighLight = HighLightEnum.Always OrElse (mHighLight = HighLightEnum.WithFocus AndAlso ContainsFocus)
            If show AndAlso (cursorCell OrElse wholeRow) Then s.MergeFrom(mStyles.Highlight)
            If cursorCell Then s.MergeFrom(mStyles.Focus)
        End If
        Return s
    End Function

    Private mHeightFont As Font
    Private mHeightOfFont As Integer

    Friend ReadOnly Property DefaultRowHeight() As Integer
        Get
            Dim f As Font = mStyles.Normal.Font
            If f IsNot mHeightFont Then
                mHeightFont = f
                mHeightOfFont = f.Height
            End If
            Return mHeightOfFont + 4
        End Get
    End Property
#End Region

#Region "Selection"
    ''' <summary>The current row, -1 when nothing is selected.</summary>
    Public ReadOnly Property Row() As Integer
        Get
            Return If(mCur Is Nothing, -1, mCur.mIndex)
        End Get
    End Property

    ''' <summary>The current column, -1 when nothing is selected.</summary>
    Public ReadOnly Property Col() As Integer
        Get
            Return If(mCur Is Nothing, -1, mCol)
        End Get
    End Property

    ''' <summary>The other end of the selection; this stand-in selects one row, so it equals Row.</summary>
    Public ReadOnly Property RowSel() As Integer
        Get
            Return Row
        End Get
    End Property

    ''' <summary>The row under the mouse at the last mouse event, -1 when none.</summary>
    Public ReadOnly Property MouseRow() As Integer
        Get
            Return mMouseRow
        End Get
    End Property

    ''' <summary>The first scrollable row shown, -1 when there is none.</summary>
    Public ReadOnly Property TopRow() As Integer
        Get
            EnsureLayout()
            Return If(mTop < mVis.Count, mVis(mTop), -1)
        End Get
    End Property

    ''' <summary>Makes (row, col) the current cell. A column inside the fixed columns moves to the
    ''' first scrollable one; a row out of range clears the selection.</summary>
    Public Overloads Sub [Select](ByVal row As Integer, ByVal col As Integer)
        DoSelect(row, col, False)
    End Sub

    ''' <summary>As Select(row, col), and with <paramref name="show"/> scrolls the cell into view.</summary>
    Public Overloads Sub [Select](ByVal row As Integer, ByVal col As Integer, ByVal show As Boolean)
        DoSelect(row, col, show)
    End Sub

    ''' <summary>Raises BeforeSelChange (which may cancel), commits an open edit, moves the cursor
    ''' and raises AfterSelChange. Nothing happens when the cell is already current.</summary>
    Friend Function DoSelect(ByVal r As Integer, ByVal c As Integer, ByVal show As Boolean) As Boolean
        If r < 0 OrElse r >= RowList.Count Then r = -1
        If r = -1 Then
            c = -1
        Else
            If c >= mCols.Count Then c = mCols.Count - 1
            If c < mCols.Fixed AndAlso mCols.Count > mCols.Fixed Then c = FirstScrollableCol()
        End If
        If r = Row AndAlso c = Col Then
            If show Then ShowCell(r, c)
            Return True
        End If
        Dim e As New RangeEventArgs(GetCellRange(Row, Col, Row, Col), GetCellRange(r, c, r, c))
        RaiseEvent BeforeSelChange(Me, e)
        If e.Cancel Then Return False
        If mEditor IsNot Nothing Then FinishEditing(False)
        mCur = If(r < 0, Nothing, RowList(r))
        mCol = c
        Invalidate()
        If show Then ShowCell(r, c)
        RaiseEvent AfterSelChange(Me, New RangeEventArgs(e.OldRange, e.NewRange))
        Return True
    End Function

    Private Function FirstScrollableCol() As Integer
        For c As Integer = mCols.Fixed To mCols.Count - 1
            If mCols(c).Width > 0 Then Return c
        Next
        Return mCols.Fixed
    End Function
#End Region

#Region "Rows and tree structure"
    Friend Sub InsertRows(ByVal index As Integer, ByVal rows As List(Of GRow))
        Dim oldRange As CellRange = GetCellRange(Row, Col, Row, Col)
        RowList.InsertRange(index, rows)
        Reindex()
        LayoutChanged()
        CursorMoved(oldRange)
    End Sub

    ''' <summary>The current row stays current when rows go round it; when that changes its index,
    ''' AfterSelChange tells so.</summary>
    Private Sub CursorMoved(ByVal oldRange As CellRange)
        If Row <> oldRange.TopRow Then RaiseEvent AfterSelChange(Me, New RangeEventArgs(oldRange, GetCellRange(Row, Col, Row, Col)))
    End Sub

    ''' <summary>Removes rows. When the current row goes, the row that takes its place (or the last
    ''' row) becomes current, or none when only fixed rows are left, and AfterSelChange is raised.</summary>
    Friend Sub RemoveRows(ByVal start As Integer, ByVal count As Integer)
        If count <= 0 Then Return
        Dim removed As List(Of GRow) = RowList.GetRange(start, count)
        Dim oldRange As CellRange = GetCellRange(Row, Col, Row, Col)
        If mEditor IsNot Nothing AndAlso removed.Contains(mEditRow) Then CloseEditor()
        RowList.RemoveRange(start, count)
        For Each r As GRow In removed
            r.mIndex = -1
        Next
        Reindex()
        LayoutChanged()
        If mCur IsNot Nothing AndAlso mCur.mIndex < 0 Then
            Dim k As Integer = Math.Min(start, RowList.Count - 1)
            If k >= mRows.Fixed AndAlso k >= 0 Then
                mCur = RowList(k)
            Else
                mCur = Nothing
                mCol = -1
            End If
            RaiseEvent AfterSelChange(Me, New RangeEventArgs(oldRange, GetCellRange(Row, Col, Row, Col)))
        End If
    End Sub

    ''' <summary>Moves <paramref name="count"/> rows from <paramref name="start"/> so the first ends at <paramref name="dest"/>.</summary>
    Friend Sub MoveRows(ByVal start As Integer, ByVal count As Integer, ByVal dest As Integer)
        Dim oldRange As CellRange = GetCellRange(Row, Col, Row, Col)
        Dim block As List(Of GRow) = RowList.GetRange(start, count)
        RowList.RemoveRange(start, count)
        RowList.InsertRange(dest, block)
        Reindex()
        LayoutChanged()
        CursorMoved(oldRange)
    End Sub

    Private Sub Reindex()
        For i As Integer = 0 To RowList.Count - 1
            RowList(i).mIndex = i
        Next
    End Sub

    Friend Sub ColumnsDropped(ByVal count As Integer)
        For Each r As GRow In RowList
            r.TrimColumns(count)
        Next
        If mCol >= count Then mCol = count - 1
    End Sub

    ''' <summary>The index after the last row of row i's subtree.</summary>
    Friend Function SubtreeEnd(ByVal i As Integer) As Integer
        If i < 0 Then Return RowList.Count
        If Not RowList(i).mIsNode Then Return i + 1
        Dim level As Integer = RowList(i).mLevel
        Dim k As Integer = i + 1
        While k < RowList.Count AndAlso (Not RowList(k).mIsNode OrElse RowList(k).mLevel > level)
            k += 1
        End While
        Return k
    End Function

    Friend Function NodeHasChildren(ByVal i As Integer) As Boolean
        Return RowList(i).mIsNode AndAlso SubtreeEnd(i) > i + 1
    End Function

    ''' <summary>The nearest node above row i on a lower level, -1 when none.</summary>
    Friend Function ParentIndex(ByVal i As Integer) As Integer
        If i < 0 OrElse Not RowList(i).mIsNode Then Return -1
        Dim level As Integer = RowList(i).mLevel
        For k As Integer = i - 1 To 0 Step -1
            If RowList(k).mIsNode AndAlso RowList(k).mLevel < level Then Return k
        Next
        Return -1
    End Function

    ''' <summary>The direct children of node p (p = -1: the top-level nodes), in row order.</summary>
    Friend Function ChildIndexes(ByVal p As Integer) As List(Of Integer)
        Dim list As New List(Of Integer)
        Dim minLevel As Integer = Integer.MaxValue
        For k As Integer = p + 1 To SubtreeEnd(p) - 1
            If RowList(k).mIsNode AndAlso RowList(k).mLevel <= minLevel Then
                list.Add(k)
                minLevel = RowList(k).mLevel
            End If
        Next
        Return list
    End Function

    ''' <summary>Collapses or expands a node, raising BeforeCollapse (cancellable) and AfterCollapse
    ''' when the state changes.</summary>
    Friend Sub SetCollapsed(ByVal r As GRow, ByVal value As Boolean)
        If r.mIndex < 0 OrElse r.mCollapsed = value Then Return
        Dim e As New RowColEventArgs(r.mIndex, mTree.Column)
        RaiseEvent BeforeCollapse(Me, e)
        If e.Cancel Then Return
        If mEditor IsNot Nothing Then FinishEditing(False)
        r.mCollapsed = value
        LayoutChanged()
        RaiseEvent AfterCollapse(Me, New RowColEventArgs(r.mIndex, mTree.Column))
    End Sub
#End Region

#Region "Layout and scrolling"
    Friend Sub LayoutChanged()
        mDirty = True
        Invalidate()
    End Sub

    Private Function BorderWidth() As Integer
        Select Case mBorderStyle
            Case Util.BaseControls.BorderStyleEnum.FixedSingle : Return 1
            Case Util.BaseControls.BorderStyleEnum.Fixed3D : Return 2
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>Works out which rows show, where columns sit, and the scroll bars.</summary>
    Friend Sub EnsureLayout()
        If Not mDirty Then Return
        mDirty = False
        Dim n As Integer = RowList.Count
        Dim fixedRows As Integer = Math.Min(mRows.Fixed, n)
        mVis.Clear()
        mVisY.Clear()
        mVisY.Add(0)
        ReDim mVisPos(n - 1)
        mFixedH = 0
        Dim hideBelow As Integer = -1
        For i As Integer = 0 To n - 1
            Dim r As GRow = RowList(i)
            mVisPos(i) = -1
            If i < fixedRows Then
                mFixedH += r.Height
                Continue For
            End If
            If hideBelow >= 0 Then
                If r.mIsNode AndAlso r.mLevel <= hideBelow Then hideBelow = -1 Else Continue For
            End If
            mVisPos(i) = mVis.Count
            mVis.Add(i)
            mVisY.Add(mVisY(mVisY.Count - 1) + r.Height)
            If r.mIsNode AndAlso r.mCollapsed Then hideBelow = r.mLevel
        Next
        Dim nc As Integer = mCols.Count
        Dim fixedCols As Integer = Math.Min(mCols.Fixed, nc)
        mFixedW = 0
        Dim scrollW As Integer = 0
        For c As Integer = 0 To nc - 1
            If c < fixedCols Then mFixedW += mCols(c).Width Else scrollW += mCols(c).Width
        Next
        Dim bw As Integer = BorderWidth()
        Dim inner As Rectangle = ClientRectangle
        inner.Inflate(-bw, -bw)
        Dim vw As Integer = SystemInformation.VerticalScrollBarWidth
        Dim hh As Integer = SystemInformation.HorizontalScrollBarHeight
        Dim needV, needH As Boolean
        For pass As Integer = 1 To 2
            needV = (mScrollBars And ScrollBars.Vertical) <> 0 AndAlso mFixedH + mVisY(mVis.Count) > inner.Height - If(needH, hh, 0)
            needH = (mScrollBars And ScrollBars.Horizontal) <> 0 AndAlso mFixedW + scrollW > inner.Width - If(needV, vw, 0)
        Next
        mView = New Rectangle(inner.X, inner.Y, Math.Max(0, inner.Width - If(needV, vw, 0)), Math.Max(0, inner.Height - If(needH, hh, 0)))

        ' Vertical: mTop may go no further than the first row of the last full page.
        Dim pageH As Integer = mView.Height - mFixedH
        Dim t As Integer = mVis.Count
        While t > 0 AndAlso mVisY(mVis.Count) - mVisY(t - 1) <= pageH
            t -= 1
        End While
        Dim maxTop As Integer = Math.Min(t, Math.Max(0, mVis.Count - 1))
        mTop = Math.Max(0, Math.Min(mTop, maxTop))
        Dim maxX As Integer = Math.Max(0, mFixedW + scrollW - mView.Width)
        mScrollX = Math.Max(0, Math.Min(mScrollX, maxX))

        ReDim mColX(nc - 1)
        ReDim mColW(nc - 1)
        Dim x As Integer = mView.Left
        Dim last As Integer = -1
        For c As Integer = 0 To nc - 1
            If c = fixedCols Then x = mView.Left + mFixedW - mScrollX
            mColX(c) = x
            mColW(c) = mCols(c).Width
            x += mColW(c)
            If mColW(c) > 0 Then last = c
        Next
        If mExtendLastCol AndAlso last >= 0 AndAlso mColX(last) + mColW(last) < mView.Right Then
            mColW(last) = mView.Right - mColX(last)
        End If

        mSyncing = True
        mVBar.Visible = needV
        If needV Then
            Dim fit As Integer = 0
            While mTop + fit < mVis.Count AndAlso mVisY(mTop + fit + 1) - mVisY(mTop) <= pageH
                fit += 1
            End While
            mVBar.Bounds = New Rectangle(mView.Right, inner.Top, vw, mView.Height)
            SetBar(mVBar, maxTop, Math.Max(1, fit), 1, mTop)
        End If
        mHBar.Visible = needH
        If needH Then
            mHBar.Bounds = New Rectangle(inner.Left, mView.Bottom, mView.Width, hh)
            SetBar(mHBar, maxX, Math.Max(1, mView.Width - mFixedW), 16, mScrollX)
        End If
        mSyncing = False
        PlaceEditor()
    End Sub

    ''' <summary>Sets a scroll bar to run from 0 to <paramref name="max"/> (its top value).</summary>
    Private Shared Sub SetBar(ByVal bar As ScrollBar, ByVal max As Integer, ByVal page As Integer, ByVal stepSize As Integer, ByVal value As Integer)
        bar.Value = 0
        bar.Minimum = 0
        bar.Maximum = max + page - 1
        bar.LargeChange = page
        bar.SmallChange = stepSize
        bar.Value = value
    End Sub

    Private Sub ScrollBarMoved(ByVal sender As Object, ByVal e As EventArgs)
        If mSyncing Then Return
        If sender Is mVBar Then mTop = mVBar.Value Else mScrollX = mHBar.Value
        LayoutChanged()
    End Sub

    Friend Sub ScrollRows(ByVal delta As Integer)
        mTop = Math.Max(0, mTop + delta)
        LayoutChanged()
        EnsureLayout()
    End Sub

    ''' <summary>Client y of row r's top edge, Integer.MinValue when the row is hidden.</summary>
    Private Function RowTop(ByVal r As Integer) As Integer
        EnsureLayout()
        If r < 0 OrElse r >= RowList.Count Then Return Integer.MinValue
        If r < mRows.Fixed Then
            Dim y As Integer = mView.Top
            For i As Integer = 0 To r - 1
                y += RowList(i).Height
            Next
            Return y
        End If
        Dim p As Integer = mVisPos(r)
        If p < 0 Then Return Integer.MinValue
        Return mView.Top + mFixedH + mVisY(p) - mVisY(mTop)
    End Function

    ''' <summary>The cell's rectangle in client coordinates (Empty for a hidden row or a bad index);
    ''' <paramref name="show"/> scrolls it into view first.</summary>
    Public Function GetCellRect(ByVal row As Integer, ByVal col As Integer, ByVal show As Boolean) As Rectangle
        If show Then ShowCell(row, col)
        EnsureLayout()
        If col < 0 OrElse col >= mCols.Count Then Return Rectangle.Empty
        Dim y As Integer = RowTop(row)
        If y = Integer.MinValue Then Return Rectangle.Empty
        Return New Rectangle(mColX(col), y, mColW(col), RowList(row).Height)
    End Function

    ''' <summary>Scrolls so the cell is in view; bad or hidden cells are ignored.</summary>
    Public Sub ShowCell(ByVal row As Integer, ByVal col As Integer)
        EnsureLayout()
        If row >= mRows.Fixed AndAlso row < RowList.Count AndAlso mVisPos(row) >= 0 Then
            Dim p As Integer = mVisPos(row)
            Dim pageH As Integer = mView.Height - mFixedH
            If p < mTop Then mTop = p
            While mTop < p AndAlso mVisY(p + 1) - mVisY(mTop) > pageH
                mTop += 1
            End While
        End If
        If col >= mCols.Fixed AndAlso col < mCols.Count Then
            Dim rel As Integer = 0
            For c As Integer = mCols.Fixed To col - 1
                rel += mCols(c).Width
            Next
            Dim w As Integer = mCols(col).Width
            Dim viewW As Integer = mView.Width - mFixedW
            If rel < mScrollX Then
                mScrollX = rel
            ElseIf rel + w > mScrollX + viewW Then
                mScrollX = Math.Min(rel, rel + w - viewW)
            End If
        End If
        LayoutChanged()
        EnsureLayout()
    End Sub

    ''' <summary>The cell under a client point; Row and Column are -1 where there is none.</summary>
    Public Function HitTest(ByVal x As Integer, ByVal y As Integer) As HitTestInfo
        EnsureLayout()
        If Not mView.Contains(x, y) Then Return New HitTestInfo(-1, -1)
        Dim row As Integer = -1
        Dim yy As Integer = mView.Top
        If y < mView.Top + mFixedH Then
            For i As Integer = 0 To Math.Min(mRows.Fixed, RowList.Count) - 1
                If y < yy + RowList(i).Height Then row = i : Exit For
                yy += RowList(i).Height
            Next
        Else
            yy += mFixedH
            For p As Integer = mTop To mVis.Count - 1
                Dim h As Integer = RowList(mVis(p)).Height
                If y < yy + h Then row = mVis(p) : Exit For
                yy += h
                If yy >= mView.Bottom Then Exit For
            Next
        End If
        Dim col As Integer = -1
        For c As Integer = 0 To mCols.Count - 1
            If mColW(c) <= 0 Then Continue For
            If c >= mCols.Fixed AndAlso x < mView.Left + mFixedW Then Continue For
            If x >= mColX(c) AndAlso x < mColX(c) + mColW(c) Then col = c : Exit For
        Next
        Return New HitTestInfo(row, col)
    End Function
#End Region

#Region "Auto size"
    Private Shared ReadOnly MeasureBitmap As New Bitmap(1, 1)
    Private Shared ReadOnly MeasureGraphics As Graphics = Graphics.FromImage(MeasureBitmap)

    ''' <summary>Sizes a column to its widest cell (all rows).</summary>
    Public Sub AutoSizeCol(ByVal col As Integer)
        AutoSizeCols(0, col, RowList.Count - 1, col, 4, AutoSizeFlags.None)
    End Sub

    ''' <summary>Sizes columns col1..col2 to the widest cell in rows row1..row2, plus <paramref name="extra"/> pixels.</summary>
    Public Sub AutoSizeCols(ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer, ByVal extra As Integer, ByVal flags As AutoSizeFlags)
        EnsureLayout()
        row1 = Math.Max(0, row1)
        row2 = Math.Min(RowList.Count - 1, row2)
        If row2 < row1 Then Return
        For c As Integer = Math.Max(0, col1) To Math.Min(mCols.Count - 1, col2)
            Dim widest As Integer = 0
            Dim plain(1) As CellStyle   ' styles of rows with no look of their own, by row parity
            For r As Integer = row1 To row2
                If (flags And AutoSizeFlags.IgnoreHidden) <> 0 AndAlso r >= mRows.Fixed AndAlso mVisPos(r) < 0 Then Continue For
                Dim rw As GRow = RowList(r)
                Dim st As CellStyle
                If r >= mRows.Fixed AndAlso rw.Style Is Nothing AndAlso Not rw.mAlign.HasValue AndAlso (rw.CellStyles Is Nothing OrElse Not rw.CellStyles.ContainsKey(c)) Then
                    Dim k As Integer = (r - mRows.Fixed) Mod 2
                    If plain(k) Is Nothing Then plain(k) = ResolveStyle(r, c, False)
                    st = plain(k)
                Else
                    st = ResolveStyle(r, c, False)
                End If
                widest = Math.Max(widest, ContentWidth(r, c, st))
            Next
            mCols(c).Width = widest + extra
        Next
    End Sub

    Private Function ContentWidth(ByVal r As Integer, ByVal c As Integer, ByVal st As CellStyle) As Integer
        Dim rw As GRow = RowList(r)
        Dim w As Integer = st.Margins.Left + st.Margins.Right
        If c = mTree.Column AndAlso rw.mIsNode Then w += (rw.mLevel + 1) * Indent
        Dim img As Image = CellImage(rw, c)
        If img IsNot Nothing Then w += ImageSize(img, rw.Height - 2).Width + st.ImageSpacing
        Dim text As String = CellText(r, c)
        If text <> "" Then
            ' Text widths are kept per cell until the text or the font changes.
            If rw.Measured Is Nothing Then rw.Measured = New Dictionary(Of Integer, Measure)
            Dim m As Measure = Nothing
            If Not rw.Measured.TryGetValue(c, m) OrElse m.Text <> text OrElse m.Font IsNot st.Font Then
                m = New Measure With {.Text = text, .Font = st.Font, .Width = CInt(Math.Ceiling(MeasureGraphics.MeasureString(text, st.Font).Width))}
                rw.Measured(c) = m
            End If
            w += m.Width
        End If
        Return w
    End Function

    Friend Class Measure
        Public Text As String
        Public Font As Font
        Public Width As Integer
    End Class

    ''' <summary>An image's drawn size: its own, shrunk to fit <paramref name="maxHeight"/>.</summary>
    Friend Shared Function ImageSize(ByVal img As Image, ByVal maxHeight As Integer) As Size
        If maxHeight < 1 Then maxHeight = 1
        If img.Height <= maxHeight Then Return img.Size
        Return New Size(Math.Max(1, img.Width * maxHeight \ img.Height), maxHeight)
    End Function
#End Region

    Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
        mStyles.Normal.Font = Font
        LayoutChanged()
        MyBase.OnFontChanged(e)
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        mDirty = True
        MyBase.OnResize(e)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso mBuffer IsNot Nothing Then
            mBuffer.Dispose()
            mBuffer = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
