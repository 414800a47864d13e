' Stand-in for the C1FlexGrid control (written from the program's calls): cell styles.
Imports System.Drawing.Printing

''' <summary>
''' A set of look settings. Only the settings that were assigned count: a style drawn on top of
''' another overrides just those (a transparent BackColor keeps the colour below).
''' </summary>
Public Class CellStyle
    Friend Owner As C1FlexGrid
    Private mBack, mFore As Color?
    Private mFont As Font
    Private mAlign As TextAlignEnum?
    Private mMargins As Margins
    Private mTrim As StringTrimming?
    Private mWrap As Boolean?
    Private mSpacing As Integer?
    Private ReadOnly mBorder As CellBorder

    Friend Sub New(ByVal owner As C1FlexGrid)
        Me.Owner = owner
        mBorder = New CellBorder(Me)
    End Sub

    Friend Sub Changed()
        If Owner IsNot Nothing Then Owner.Invalidate()
    End Sub

    Public Property BackColor() As Color
        Get
            Return If(mBack.HasValue, mBack.Value, Color.Empty)
        End Get
        Set(ByVal value As Color)
            mBack = value : Changed()
        End Set
    End Property

    Public Property ForeColor() As Color
        Get
            Return If(mFore.HasValue, mFore.Value, Color.Empty)
        End Get
        Set(ByVal value As Color)
            mFore = value : Changed()
        End Set
    End Property

    ''' <summary>The style's font; unset, the grid's font.</summary>
    Public Property Font() As Font
        Get
            If mFont Is Nothing AndAlso Owner IsNot Nothing Then Return Owner.Font
            Return mFont
        End Get
        Set(ByVal value As Font)
            mFont = value : Changed()
        End Set
    End Property

    Public Property TextAlign() As TextAlignEnum
        Get
            Return If(mAlign.HasValue, mAlign.Value, TextAlignEnum.LeftCenter)
        End Get
        Set(ByVal value As TextAlignEnum)
            mAlign = value : Changed()
        End Set
    End Property

    ''' <summary>Space between the cell edges and its content. Reading it makes the style own a
    ''' Margins object (default 2, 2, 1, 1), so <c>Style.Margins.Left = 8</c> works.</summary>
    Public Property Margins() As Margins
        Get
            If mMargins Is Nothing Then mMargins = New Margins(2, 2, 1, 1)
            Return mMargins
        End Get
        Set(ByVal value As Margins)
            mMargins = value : Changed()
        End Set
    End Property

    Public Property Trimming() As StringTrimming
        Get
            Return If(mTrim.HasValue, mTrim.Value, StringTrimming.None)
        End Get
        Set(ByVal value As StringTrimming)
            mTrim = value : Changed()
        End Set
    End Property

    Public Property WordWrap() As Boolean
        Get
            Return mWrap.HasValue AndAlso mWrap.Value
        End Get
        Set(ByVal value As Boolean)
            mWrap = value : Changed()
        End Set
    End Property

    ''' <summary>Pixels between a cell image and the cell text.</summary>
    Public Property ImageSpacing() As Integer
        Get
            Return If(mSpacing.HasValue, mSpacing.Value, 2)
        End Get
        Set(ByVal value As Integer)
            mSpacing = value : Changed()
        End Set
    End Property

    Public ReadOnly Property Border() As CellBorder
        Get
            Return mBorder
        End Get
    End Property

    ''' <summary>Copies the settings that <paramref name="s"/> has assigned onto this style.</summary>
    Friend Sub MergeFrom(ByVal s As CellStyle)
        If s Is Nothing Then Return
        If s.mBack.HasValue AndAlso s.mBack.Value.A <> 0 Then mBack = s.mBack
        If s.mFore.HasValue AndAlso s.mFore.Value.A <> 0 Then mFore = s.mFore
        If s.mFont IsNot Nothing Then mFont = s.mFont
        If s.mAlign.HasValue Then mAlign = s.mAlign
        If s.mMargins IsNot Nothing Then mMargins = New Margins(s.mMargins.Left, s.mMargins.Right, s.mMargins.Top, s.mMargins.Bottom)
        If s.mTrim.HasValue Then mTrim = s.mTrim
        If s.mWrap.HasValue Then mWrap = s.mWrap
        If s.mSpacing.HasValue Then mSpacing = s.mSpacing
        mBorder.MergeFrom(s.mBorder)
    End Sub

    Friend Sub SetAlign(ByVal a As TextAlignEnum?)
        If a.HasValue Then mAlign = a
    End Sub

    Friend ReadOnly Property HasBackColor() As Boolean
        Get
            Return mBack.HasValue
        End Get
    End Property
End Class

''' <summary>The border part of a cell style.</summary>
Public Class CellBorder
    Private ReadOnly mStyleOwner As CellStyle
    Private mStyle As BorderStyleEnum?
    Private mColor As Color?
    Private mWidth As Integer?
    Private mDir As BorderDirEnum?

    Friend Sub New(ByVal owner As CellStyle)
        mStyleOwner = owner
    End Sub

    Public Property Style() As BorderStyleEnum
        Get
            Return If(mStyle.HasValue, mStyle.Value, BorderStyleEnum.Flat)
        End Get
        Set(ByVal value As BorderStyleEnum)
            mStyle = value : mStyleOwner.Changed()
        End Set
    End Property

    Public Property Color() As Color
        Get
            Return If(mColor.HasValue, mColor.Value, SystemColors.ControlDark)
        End Get
        Set(ByVal value As Color)
            mColor = value : mStyleOwner.Changed()
        End Set
    End Property

    Public Property Width() As Integer
        Get
            Return If(mWidth.HasValue, mWidth.Value, 1)
        End Get
        Set(ByVal value As Integer)
            mWidth = value : mStyleOwner.Changed()
        End Set
    End Property

    Public Property Direction() As BorderDirEnum
        Get
            Return If(mDir.HasValue, mDir.Value, BorderDirEnum.Both)
        End Get
        Set(ByVal value As BorderDirEnum)
            mDir = value : mStyleOwner.Changed()
        End Set
    End Property

    Friend Sub MergeFrom(ByVal b As CellBorder)
        If b.mStyle.HasValue Then mStyle = b.mStyle
        If b.mColor.HasValue Then mColor = b.mColor
        If b.mWidth.HasValue Then mWidth = b.mWidth
        If b.mDir.HasValue Then mDir = b.mDir
    End Sub
End Class

''' <summary>The grid's named styles: the built-in ones plus those made with Add.</summary>
Public Class CellStyleCollection
    Private ReadOnly mGrid As C1FlexGrid
    Private ReadOnly mStyles As New Dictionary(Of String, CellStyle)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal grid As C1FlexGrid)
        mGrid = grid
        ' This stub creates only eight built-in styles; the real C1FlexGrid collection also has
        ' others, such as Editor, NewRow, GrandTotal and Subtotal0 to Subtotal5. Here those names
        ' give Nothing from Item until Add creates them as empty styles.
        For Each n As String In New String() {"Normal", "Alternate", "Fixed", "Highlight", "Focus", "EmptyArea", "Frozen", "Search"}
            mStyles(n) = New CellStyle(grid)
        Next
        With Fixed
            .BackColor = SystemColors.Control
            .ForeColor = SystemColors.ControlText
        End With
        With Highlight
            .BackColor = SystemColors.Highlight
            .ForeColor = SystemColors.HighlightText
        End With
        With Search
            .BackColor = SystemColors.Highlight
            .ForeColor = SystemColors.HighlightText
        End With
        EmptyArea.BackColor = SystemColors.AppWorkspace
        EmptyArea.Border.Style = BorderStyleEnum.None
    End Sub

    ''' <summary>The named style, or Nothing when there is none of that name.</summary>
    Default Public ReadOnly Property Item(ByVal name As String) As CellStyle
        Get
            Dim s As CellStyle = Nothing
            If name IsNot Nothing AndAlso mStyles.TryGetValue(name, s) Then Return s
            Return Nothing
        End Get
    End Property

    ''' <summary>Adds an empty style of that name (or returns the one already there).</summary>
    Public Function Add(ByVal name As String) As CellStyle
        Dim s As CellStyle = Item(name)
        If s Is Nothing Then
            s = New CellStyle(mGrid)
            mStyles(name) = s
        End If
        Return s
    End Function

    Public ReadOnly Property Normal() As CellStyle
        Get
            Return mStyles("Normal")
        End Get
    End Property
    Public ReadOnly Property Alternate() As CellStyle
        Get
            Return mStyles("Alternate")
        End Get
    End Property
    Public ReadOnly Property Fixed() As CellStyle
        Get
            Return mStyles("Fixed")
        End Get
    End Property
    Public ReadOnly Property Highlight() As CellStyle
        Get
            Return mStyles("Highlight")
        End Get
    End Property
    Public ReadOnly Property Focus() As CellStyle
        Get
            Return mStyles("Focus")
        End Get
    End Property
    Public ReadOnly Property EmptyArea() As CellStyle
        Get
            Return mStyles("EmptyArea")
        End Get
    End Property
    Public ReadOnly Property Frozen() As CellStyle
        Get
            Return mStyles("Frozen")
        End Get
    End Property
    Public ReadOnly Property Search() As CellStyle
        Get
            Return mStyles("Search")
        End Get
    End Property
End Class
