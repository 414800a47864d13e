' Stand-in for the C1FlexGrid control (written from the program's calls): event data, cell ranges, hit tests.

Public Delegate Sub RowColEventHandler(ByVal sender As Object, ByVal e As RowColEventArgs)
Public Delegate Sub RangeEventHandler(ByVal sender As Object, ByVal e As RangeEventArgs)
Public Delegate Sub OwnerDrawCellEventHandler(ByVal sender As Object, ByVal e As OwnerDrawCellEventArgs)
Public Delegate Sub KeyEditEventHandler(ByVal sender As Object, ByVal e As KeyEditEventArgs)

''' <summary>A cell event; a handler may set Cancel where the event allows it.</summary>
Public Class RowColEventArgs
    Inherits EventArgs
    Private ReadOnly mRow, mCol As Integer

    Public Sub New(ByVal row As Integer, ByVal col As Integer)
        mRow = row
        mCol = col
    End Sub

    Public ReadOnly Property Row() As Integer
        Get
            Return mRow
        End Get
    End Property

    Public ReadOnly Property Col() As Integer
        Get
            Return mCol
        End Get
    End Property

    Public Property Cancel() As Boolean
End Class

''' <summary>A selection change: the cursor cell before and after.</summary>
Public Class RangeEventArgs
    Inherits EventArgs
    Private ReadOnly mOld, mNew As CellRange

    Public Sub New(ByVal oldRange As CellRange, ByVal newRange As CellRange)
        mOld = oldRange
        mNew = newRange
    End Sub

    Public ReadOnly Property OldRange() As CellRange
        Get
            Return mOld
        End Get
    End Property

    Public ReadOnly Property NewRange() As CellRange
        Get
            Return mNew
        End Get
    End Property

    Public Property Cancel() As Boolean
End Class

''' <summary>Raised for each cell drawn when DrawMode is OwnerDraw. The grid draws Text as the
''' handler leaves it.</summary>
Public Class OwnerDrawCellEventArgs
    Inherits EventArgs
    Private ReadOnly mRow, mCol As Integer
    Private ReadOnly mGraphics As Graphics

    Public Sub New(ByVal g As Graphics, ByVal row As Integer, ByVal col As Integer, ByVal text As String)
        mGraphics = g
        mRow = row
        mCol = col
        Me.Text = text
    End Sub

    Public ReadOnly Property Row() As Integer
        Get
            Return mRow
        End Get
    End Property

    Public ReadOnly Property Col() As Integer
        Get
            Return mCol
        End Get
    End Property

    Public ReadOnly Property Graphics() As Graphics
        Get
            Return mGraphics
        End Get
    End Property

    Public Property Text() As String
End Class

''' <summary>A key event from the cell editor.</summary>
Public Class KeyEditEventArgs
    Inherits KeyEventArgs
    Private ReadOnly mRow, mCol As Integer

    Public Sub New(ByVal row As Integer, ByVal col As Integer, ByVal keyData As Keys)
        MyBase.New(keyData)
        mRow = row
        mCol = col
    End Sub

    Public ReadOnly Property Row() As Integer
        Get
            Return mRow
        End Get
    End Property

    Public ReadOnly Property Col() As Integer
        Get
            Return mCol
        End Get
    End Property
End Class

''' <summary>What lies under a point of the grid: Row and Column are -1 where there is no cell.</summary>
Public Class HitTestInfo
    Private ReadOnly mRow, mCol As Integer

    Friend Sub New(ByVal row As Integer, ByVal col As Integer)
        mRow = row
        mCol = col
    End Sub

    Public ReadOnly Property Row() As Integer
        Get
            Return mRow
        End Get
    End Property

    Public ReadOnly Property Column() As Integer
        Get
            Return mCol
        End Get
    End Property
End Class

''' <summary>A block of cells. TopRow etc. are -1 for "no selection".</summary>
Public Structure CellRange
    Private ReadOnly mGrid As C1FlexGrid
    Private ReadOnly mTop, mLeft, mBottom, mRight As Integer

    Friend Sub New(ByVal grid As C1FlexGrid, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)
        mGrid = grid
        mTop = Math.Min(r1, r2)
        mBottom = Math.Max(r1, r2)
        mLeft = Math.Min(c1, c2)
        mRight = Math.Max(c1, c2)
    End Sub

    Public ReadOnly Property TopRow() As Integer
        Get
            Return mTop
        End Get
    End Property

    Public ReadOnly Property BottomRow() As Integer
        Get
            Return mBottom
        End Get
    End Property

    Public ReadOnly Property LeftCol() As Integer
        Get
            Return mLeft
        End Get
    End Property

    Public ReadOnly Property RightCol() As Integer
        Get
            Return mRight
        End Get
    End Property

    ''' <summary>A style shared by the cells of the range, made (and given to them) when they do not
    ''' already share one.</summary>
    Public ReadOnly Property StyleNew() As CellStyle
        Get
            Dim first As CellStyle = mGrid.GetCellStyle(mTop, mLeft)
            Dim same As Boolean = first IsNot Nothing
            For r As Integer = mTop To mBottom
                For c As Integer = mLeft To mRight
                    If same AndAlso mGrid.GetCellStyle(r, c) IsNot first Then same = False
                Next
            Next
            If same Then Return first
            Dim s As New CellStyle(mGrid)
            s.MergeFrom(first)
            For r As Integer = mTop To mBottom
                For c As Integer = mLeft To mRight
                    mGrid.SetCellStyle(r, c, s)
                Next
            Next
            Return s
        End Get
    End Property

    ''' <summary>A snapshot of how the top-left cell looks; changing it changes nothing.</summary>
    Public ReadOnly Property StyleDisplay() As CellStyle
        Get
            Return mGrid.ResolveStyle(mTop, mLeft, False)
        End Get
    End Property
End Structure
