' Stand-in for the C1FlexGrid control (written from the program's calls): rows and columns.

''' <summary>One grid row: its cells, its tree state and its own look.</summary>
Public Class Row
    Friend ReadOnly Grid As C1FlexGrid
    Friend mIndex As Integer = -1
    Friend Cells As Object() = New Object() {}
    Friend Images As Dictionary(Of Integer, Image)
    Friend CellStyles As Dictionary(Of Integer, CellStyle)
    Friend Measured As Dictionary(Of Integer, C1FlexGrid.Measure)
    Friend mIsNode As Boolean
    Friend mLevel As Integer
    Friend mCollapsed As Boolean
    Friend mNode As Node
    Friend mAlign As TextAlignEnum?
    Private mStyle As CellStyle
    Private mOwnStyle As Boolean
    Private mHeight As Integer = -1
    Private mComboList As String = ""

    Friend Sub New(ByVal grid As C1FlexGrid)
        Me.Grid = grid
    End Sub

    ''' <summary>Any object the program keeps with the row.</summary>
    Public Property UserData() As Object

    ''' <summary>The row's position in the grid, -1 once removed.</summary>
    Public ReadOnly Property Index() As Integer
        Get
            Return mIndex
        End Get
    End Property

    Public ReadOnly Property IsNode() As Boolean
        Get
            Return mIsNode
        End Get
    End Property

    ''' <summary>The row's tree node, Nothing for a plain row.</summary>
    Public ReadOnly Property Node() As Node
        Get
            If Not mIsNode Then Return Nothing
            If mNode Is Nothing Then mNode = New Node(Me)
            Return mNode
        End Get
    End Property

    ''' <summary>The style drawn over the row (Nothing for none).</summary>
    Public Property Style() As CellStyle
        Get
            Return mStyle
        End Get
        Set(ByVal value As CellStyle)
            mStyle = value
            mOwnStyle = False
            Grid.Invalidate()
        End Set
    End Property

    ''' <summary>The row's own style, made on first use from the current Style.</summary>
    Public ReadOnly Property StyleNew() As CellStyle
        Get
            If Not mOwnStyle Then
                Dim s As New CellStyle(Grid)
                s.MergeFrom(mStyle)
                mStyle = s
                mOwnStyle = True
            End If
            Return mStyle
        End Get
    End Property

    ''' <summary>Height in pixels; -1 restores the default height.</summary>
    Public Property Height() As Integer
        Get
            Return If(mHeight >= 0, mHeight, Grid.DefaultRowHeight)
        End Get
        Set(ByVal value As Integer)
            mHeight = value
            Grid.LayoutChanged()
        End Set
    End Property

    Public Property TextAlign() As TextAlignEnum
        Get
            Return If(mAlign.HasValue, mAlign.Value, TextAlignEnum.LeftCenter)
        End Get
        Set(ByVal value As TextAlignEnum)
            mAlign = value
            Grid.Invalidate()
        End Set
    End Property

    ''' <summary>Editor list for the row's cells: "A|B|C" gives a list, "..." a cell button.
    ''' It overrides the column's list.</summary>
    Public Property ComboList() As String
        Get
            Return mComboList
        End Get
        Set(ByVal value As String)
            mComboList = If(value, "")
            Grid.Invalidate()
        End Set
    End Property

    Friend Function GetValue(ByVal c As Integer) As Object
        Return If(c < Cells.Length, Cells(c), Nothing)
    End Function

    Friend Sub SetValue(ByVal c As Integer, ByVal v As Object)
        If c >= Cells.Length Then Array.Resize(Cells, c + 1)
        Cells(c) = v
    End Sub

    ''' <summary>Drops what lies in columns from <paramref name="count"/> on.</summary>
    Friend Sub TrimColumns(ByVal count As Integer)
        If Cells.Length > count Then Array.Resize(Cells, count)
        For Each d As IDictionary In New IDictionary() {Images, CellStyles, Measured}
            If d Is Nothing Then Continue For
            Dim keys As New List(Of Integer)
            For Each k As Integer In d.Keys
                If k >= count Then keys.Add(k)
            Next
            For Each k As Integer In keys
                d.Remove(k)
            Next
        Next
    End Sub
End Class

''' <summary>The grid's rows. Rows are objects: a Row (and its Node) stays the same object when
''' rows are inserted, moved or removed around it.</summary>
Public Class RowCollection
    Private ReadOnly mGrid As C1FlexGrid
    Private mFixed As Integer = 1

    Friend Sub New(ByVal grid As C1FlexGrid)
        mGrid = grid
    End Sub

    ''' <summary>Number of rows; setting it adds empty rows at the end or drops rows from the end.</summary>
    Public Property Count() As Integer
        Get
            Return mGrid.RowList.Count
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then value = 0
            Dim n As Integer = mGrid.RowList.Count
            If value > n Then
                Dim added As New List(Of Row)
                For i As Integer = n To value - 1
                    added.Add(New Row(mGrid))
                Next
                mGrid.InsertRows(n, added)
            ElseIf value < n Then
                mGrid.RemoveRows(value, n - value)
            End If
        End Set
    End Property

    ''' <summary>How many rows at the top are header rows (drawn in the Fixed style, never scrolled
    ''' or selected).</summary>
    Public Property Fixed() As Integer
        Get
            Return mFixed
        End Get
        Set(ByVal value As Integer)
            mFixed = Math.Max(0, value)
            mGrid.LayoutChanged()
        End Set
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As Row
        Get
            Check(index)
            Return mGrid.RowList(index)
        End Get
    End Property

    Private Sub Check(ByVal index As Integer)
        If index < 0 OrElse index >= mGrid.RowList.Count Then Throw New ArgumentOutOfRangeException("index", "Row index " & index & " is out of range.")
    End Sub

    ''' <summary>Appends an empty row. The selection does not move.</summary>
    Public Function Add() As Row
        Dim r As New Row(mGrid)
        mGrid.InsertRows(mGrid.RowList.Count, New List(Of Row)(New Row() {r}))
        Return r
    End Function

    ''' <summary>Removes one row (only that row, even when it is a node with children).</summary>
    Public Sub Remove(ByVal index As Integer)
        Check(index)
        mGrid.RemoveRows(index, 1)
    End Sub

    ''' <summary>Moves the row at <paramref name="fromIndex"/> so that it ends up at <paramref name="toIndex"/>.
    ''' A selected row stays selected (the selection follows it).</summary>
    Public Sub Move(ByVal fromIndex As Integer, ByVal toIndex As Integer)
        Check(fromIndex)
        Check(toIndex)
        mGrid.MoveRows(fromIndex, 1, toIndex)
    End Sub

    ''' <summary>Inserts a tree node row at <paramref name="index"/> (Count appends) on the given level.</summary>
    Public Function InsertNode(ByVal index As Integer, ByVal level As Integer) As Node
        If index < 0 OrElse index > mGrid.RowList.Count Then Throw New ArgumentOutOfRangeException("index")
        Dim r As New Row(mGrid)
        r.mIsNode = True
        r.mLevel = Math.Max(0, level)
        mGrid.InsertRows(index, New List(Of Row)(New Row() {r}))
        Return r.Node
    End Function
End Class

''' <summary>One grid column.</summary>
Public Class Column
    Private ReadOnly mGrid As C1FlexGrid
    Friend mWidth As Integer = -1
    Friend mAlign As TextAlignEnum?
    Friend mStyle As CellStyle
    Private mAllowEditing As Boolean = True
    Private mComboList As String = ""

    Friend Sub New(ByVal grid As C1FlexGrid)
        mGrid = grid
    End Sub

    ''' <summary>Width in pixels (Cols.DefaultSize until set); 0 hides the column.</summary>
    Public Property Width() As Integer
        Get
            Return If(mWidth >= 0, mWidth, mGrid.Cols.DefaultSize)
        End Get
        Set(ByVal value As Integer)
            mWidth = Math.Max(0, value)
            mGrid.LayoutChanged()
        End Set
    End Property

    Public Property AllowEditing() As Boolean
        Get
            Return mAllowEditing
        End Get
        Set(ByVal value As Boolean)
            mAllowEditing = value
        End Set
    End Property

    ''' <summary>Editor list for the column's cells ("A|B|C" or "..."); a row's list wins.</summary>
    Public Property ComboList() As String
        Get
            Return mComboList
        End Get
        Set(ByVal value As String)
            mComboList = If(value, "")
            mGrid.Invalidate()
        End Set
    End Property

    Public Property TextAlign() As TextAlignEnum
        Get
            Return If(mAlign.HasValue, mAlign.Value, TextAlignEnum.LeftCenter)
        End Get
        Set(ByVal value As TextAlignEnum)
            mAlign = value
            mGrid.Invalidate()
        End Set
    End Property

    ''' <summary>The column's own style, made on first use.</summary>
    Public ReadOnly Property StyleNew() As CellStyle
        Get
            If mStyle Is Nothing Then mStyle = New CellStyle(mGrid)
            Return mStyle
        End Get
    End Property

    ''' <summary>A snapshot of how the column's plain cells look; changing it changes nothing.</summary>
    Public ReadOnly Property StyleDisplay() As CellStyle
        Get
            Dim s As CellStyle = mGrid.BaseStyle()
            s.MergeFrom(mGrid.Styles.Normal)
            s.MergeFrom(mStyle)
            s.SetAlign(mAlign)
            Return s
        End Get
    End Property
End Class

''' <summary>The grid's columns.</summary>
Public Class ColumnCollection
    Private ReadOnly mGrid As C1FlexGrid
    Friend ReadOnly List As New List(Of Column)
    Private mFixed As Integer = 1
    Private mDefaultSize As Integer = 64

    Friend Sub New(ByVal grid As C1FlexGrid)
        mGrid = grid
    End Sub

    ''' <summary>Number of columns; dropping columns drops their cell contents.</summary>
    Public Property Count() As Integer
        Get
            Return List.Count
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then value = 0
            While List.Count < value
                List.Add(New Column(mGrid))
            End While
            If List.Count > value Then
                List.RemoveRange(value, List.Count - value)
                mGrid.ColumnsDropped(value)
            End If
            mGrid.LayoutChanged()
        End Set
    End Property

    ''' <summary>How many columns at the left are header columns.</summary>
    Public Property Fixed() As Integer
        Get
            Return mFixed
        End Get
        Set(ByVal value As Integer)
            mFixed = Math.Max(0, value)
            mGrid.LayoutChanged()
        End Set
    End Property

    ''' <summary>Width of every column whose Width was never set.</summary>
    Public Property DefaultSize() As Integer
        Get
            Return mDefaultSize
        End Get
        Set(ByVal value As Integer)
            mDefaultSize = Math.Max(0, value)
            mGrid.LayoutChanged()
        End Set
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As Column
        Get
            If index < 0 OrElse index >= List.Count Then Throw New ArgumentOutOfRangeException("index", "Column index " & index & " is out of range.")
            Return List(index)
        End Get
    End Property
End Class
