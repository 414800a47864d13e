' Stand-in for the C1FlexGrid control (written from the program's calls): the outline tree.
' The tree lives in the rows: a node row has a level, and the rows after it with a deeper level
' (up to the next node on its own level or above) are its subtree.

''' <summary>Tree settings of the grid.</summary>
Public Class GridTree
    Private ReadOnly mGrid As C1FlexGrid
    Private mColumn As Integer = 0
    Private mStyle As TreeStyleFlags = TreeStyleFlags.Simple

    Friend Sub New(ByVal grid As C1FlexGrid)
        mGrid = grid
    End Sub

    ''' <summary>The column that shows the outline (indent, +/- glyph, node image and text).</summary>
    Public Property Column() As Integer
        Get
            Return mColumn
        End Get
        Set(ByVal value As Integer)
            mColumn = value
            mGrid.LayoutChanged()
        End Set
    End Property

    ''' <summary>Symbols draws the +/- glyph; Lines and Leaf are kept but draw nothing here.</summary>
    Public Property Style() As TreeStyleFlags
        Get
            Return mStyle
        End Get
        Set(ByVal value As TreeStyleFlags)
            mStyle = value
            mGrid.Invalidate()
        End Set
    End Property
End Class

''' <summary>The tree node of a node row. It stays tied to its row wherever the row moves.</summary>
Public Class Node
    Private ReadOnly mRow As Row

    Friend Sub New(ByVal r As Row)
        mRow = r
    End Sub

    Private ReadOnly Property G() As C1FlexGrid
        Get
            Return mRow.Grid
        End Get
    End Property

    Public ReadOnly Property Row() As Row
        Get
            Return mRow
        End Get
    End Property

    Public ReadOnly Property Level() As Integer
        Get
            Return mRow.mLevel
        End Get
    End Property

    ''' <summary>The value of the node's cell in the tree column.</summary>
    Public Property Data() As Object
        Get
            Return G.Item(mRow.Index, G.Tree.Column)
        End Get
        Set(ByVal value As Object)
            G.Item(mRow.Index, G.Tree.Column) = value
        End Set
    End Property

    ''' <summary>The image of the node's cell in the tree column.</summary>
    Public Property Image() As System.Drawing.Image
        Get
            Return G.GetCellImage(mRow.Index, G.Tree.Column)
        End Get
        Set(ByVal value As System.Drawing.Image)
            G.SetCellImage(mRow.Index, G.Tree.Column, value)
        End Set
    End Property

    ''' <summary>Number of direct children.</summary>
    Public ReadOnly Property Children() As Integer
        Get
            Return G.ChildIndexes(mRow.Index).Count
        End Get
    End Property

    ''' <summary>Expanding or collapsing raises BeforeCollapse (which may cancel) and AfterCollapse.</summary>
    Public Property Expanded() As Boolean
        Get
            Return Not mRow.mCollapsed
        End Get
        Set(ByVal value As Boolean)
            G.SetCollapsed(mRow, Not value)
        End Set
    End Property

    Public Property Collapsed() As Boolean
        Get
            Return mRow.mCollapsed
        End Get
        Set(ByVal value As Boolean)
            G.SetCollapsed(mRow, value)
        End Set
    End Property

    ''' <summary>A related node, or Nothing when there is none.</summary>
    Public Function GetNode(ByVal which As NodeTypeEnum) As Node
        Dim i As Integer = mRow.Index
        Dim k As Integer = -1
        Select Case which
            Case NodeTypeEnum.Parent
                k = G.ParentIndex(i)
            Case NodeTypeEnum.FirstChild, NodeTypeEnum.LastChild
                Dim kids As List(Of Integer) = G.ChildIndexes(i)
                If kids.Count > 0 Then k = If(which = NodeTypeEnum.FirstChild, kids(0), kids(kids.Count - 1))
            Case NodeTypeEnum.NextSibling, NodeTypeEnum.PreviousSibling
                Dim sibs As List(Of Integer) = G.ChildIndexes(G.ParentIndex(i))
                Dim p As Integer = sibs.IndexOf(i) + If(which = NodeTypeEnum.NextSibling, 1, -1)
                If p >= 0 AndAlso p < sibs.Count Then k = sibs(p)
        End Select
        If k < 0 Then Return Nothing
        Return G.RowList(k).Node
    End Function

    ''' <summary>Moves the node with its subtree Up (before its previous sibling) or Down (after its
    ''' next sibling's subtree). False when there is no such sibling.</summary>
    Public Overloads Function Move(ByVal how As NodeMoveEnum) As Boolean
        Return Move(how, Nothing)
    End Function

    ''' <summary>ChildOf makes the node, with its subtree, the FIRST child of <paramref name="target"/>,
    ''' adjusting levels. False (nothing moves) when the target is the node itself or lies in its subtree.</summary>
    Public Overloads Function Move(ByVal how As NodeMoveEnum, ByVal target As Node) As Boolean
        Dim rows As List(Of Row) = G.RowList
        Dim i As Integer = mRow.Index
        If i < 0 Then Return False
        Dim e As Integer = G.SubtreeEnd(i)
        Dim n As Integer = e - i
        Dim dest, delta As Integer
        Select Case how
            Case NodeMoveEnum.ChildOf
                If target Is Nothing OrElse target.Row.Index < 0 Then Return False
                Dim t As Integer = target.Row.Index
                If t >= i AndAlso t < e Then Return False
                delta = target.Level + 1 - mRow.mLevel
                dest = If(t > i, t - n, t) + 1
            Case NodeMoveEnum.Up, NodeMoveEnum.Down
                Dim sibs As List(Of Integer) = G.ChildIndexes(G.ParentIndex(i))
                Dim p As Integer = sibs.IndexOf(i) + If(how = NodeMoveEnum.Down, 1, -1)
                If p < 0 OrElse p >= sibs.Count Then Return False
                Dim s As Integer = sibs(p)
                delta = rows(s).mLevel - mRow.mLevel
                dest = If(how = NodeMoveEnum.Down, G.SubtreeEnd(s) - n, s)
            Case Else
                Return False
        End Select
        For k As Integer = i To e - 1
            If rows(k).mIsNode Then rows(k).mLevel = Math.Max(0, rows(k).mLevel + delta)
        Next
        G.MoveRows(i, n, dest)
        Return True
    End Function

    ''' <summary>Removes the node row and its whole subtree.</summary>
    Public Sub RemoveNode()
        Dim i As Integer = mRow.Index
        If i < 0 Then Return
        G.RemoveRows(i, G.SubtreeEnd(i) - i)
    End Sub

    ''' <summary>Makes the node's row the current row (keeping the current column, or the tree
    ''' column when there is none) and scrolls it into view.</summary>
    Public Sub [Select]()
        Dim c As Integer = G.Col
        If c < G.Cols.Fixed Then c = G.Tree.Column
        G.Select(mRow.Index, c, True)
    End Sub

    ''' <summary>Expands every ancestor and scrolls the node into view.</summary>
    Public Sub EnsureVisible()
        Dim chain As New List(Of Row)
        Dim p As Integer = G.ParentIndex(mRow.Index)
        While p >= 0
            chain.Insert(0, G.RowList(p))
            p = G.ParentIndex(p)
        End While
        For Each r As Row In chain
            G.SetCollapsed(r, False)
        Next
        G.ShowCell(mRow.Index, G.Tree.Column)
    End Sub
End Class
