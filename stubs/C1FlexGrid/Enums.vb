' Stand-in for the C1FlexGrid control (written from the program's calls): the enumerations the forms assign.

Public Enum AllowDraggingEnum
    None
    Columns
    Rows
    Both
End Enum

Public Enum AllowResizingEnum
    None
    Columns
    Rows
    Both
End Enum

Public Enum AllowSortingEnum
    None
    Free
End Enum

Public Enum AllowMergingEnum
    None
    Free
End Enum

''' <summary>Cell border look.</summary>
Public Enum BorderStyleEnum
    None
    Flat
    [Double]
    Raised
    Inset
End Enum

''' <summary>Which cell edges get a border: Horizontal draws the bottom line, Vertical the right one.</summary>
Public Enum BorderDirEnum
    Both
    Horizontal
    Vertical
End Enum

Public Enum DrawModeEnum
    Normal
    OwnerDraw
End Enum

Public Enum FocusRectEnum
    None
    Light
    Solid
End Enum

Public Enum HighLightEnum
    Never
    Always
    WithFocus
End Enum

Public Enum KeyActionEnum
    None
    MoveDown
End Enum

Public Enum NodeTypeEnum
    Parent
    FirstChild
    LastChild
    NextSibling
    PreviousSibling
End Enum

Public Enum NodeMoveEnum
    Up
    Down
    ChildOf
End Enum

Public Enum SelectionModeEnum
    [Default]
    Cell
    Row
    ListBox
End Enum

Public Enum ShowButtonsEnum
    WithFocus
    Always
    Never
End Enum

Public Enum TextAlignEnum
    LeftTop
    LeftCenter
    LeftBottom
    CenterTop
    CenterCenter
    CenterBottom
    RightTop
    RightCenter
    RightBottom
End Enum

<Flags()> Public Enum TreeStyleFlags
    None = 0
    Lines = 1
    Symbols = 2
    Leaf = 4
    Simple = Lines Or Symbols
    SimpleLeaf = Simple Or Leaf
End Enum

<Flags()> Public Enum AutoSizeFlags
    None = 0
    IgnoreHidden = 1
End Enum

Namespace Util.BaseControls
    ''' <summary>The border drawn around the whole grid.</summary>
    Public Enum BorderStyleEnum
        None
        FixedSingle
        Fixed3D
    End Enum
End Namespace
