' The main window of a password store. It shows the XML document held in xmlDoc as a two-column
' grid tree and keeps grid rows and XML elements matched through add, rename, move, delete,
' restore, duplicate and edit. Each row keeps its key in UserData and its type in hidden column 0.
' The key is "PASSDOC" for the root row, "GARBAGE" for the recycle bin, and otherwise the text of
' the item's IID element; IsItemKeyOk turns a key back into its element. The bin is both the
' root's last child node and ROOT's last XML child, so every row after the bin row is a binned
' item. Secondary forms are shown modeless and report back through DialogResultCallback, often
' acting on the xNode element chosen before the form opened.
Imports C1.Win.C1FlexGrid
Imports PwdSaver.modFuncs
Imports System.Xml

Public Class frmMain
Implements IMessageFilter, IModelessDialogCallback

    ''' <summary>
    ''' Counts how many times PreLoad has run on this instance; each call adds one.
    ''' </summary>
    Public ExecNo As Integer
    ''' <summary>
    ''' Helper built around FGTree in PreLoad; its CheckCtrlBounds call is made after loading,
    ''' unlocking, saving and every dialog callback, always with errors ignored.
    ''' </summary>
    Private IP As IP
    ''' <summary>
    ''' Pixel threshold for starting a drag, measured as the sum of the horizontal and vertical
    ''' distances from the press point.
    ''' </summary>
    Private Const DRAGTOL As Integer = 8
    Public g_DragInfo As DRAGINFO
    ''' <summary>
    ''' Set by Save As so that SaveTree shows the file dialog even when a file is already open;
    ''' SaveTree clears it after a save or a cancelled dialog.
    ''' </summary>
    Private SaveAs As Boolean
    ''' <summary>
    ''' Row recorded by PreFilterMessage on a left-button press. Click and MouseDown act only when
    ''' the current row still equals it, and the popup handlers set it to -1 so a press that opened
    ''' a menu doesn't count.
    ''' </summary>
    Private curRow As Integer
    ''' <summary>
    ''' Insertion cursor for BuildTree: -1 means append at the end of the grid, a non-negative value
    ''' is the row for the next inserted item.
    ''' </summary>
    Private NextRow As Integer
    ''' <summary>
    ''' Running counter used to number items in a file that has no IID elements; its final value is
    ''' written into the new LASTID element.
    ''' </summary>
    Private UniqID As Integer
    ''' <summary>
    ''' Nonzero (-1) only while loading a document that has no IID elements at all, which makes
    ''' BuildTree number every item from UniqID instead of reading or drawing IDs.
    ''' </summary>
    Private MakeID As Integer
    ''' <summary>
    ''' True while this form is the active window; Closing uses it to tell a user close from a close
    ''' that happens while another form is active.
    ''' </summary>
    Private FormActivated As Boolean
    ''' <summary>
    ''' Row that was selected when the lock button was pressed; UnlockPS selects it again.
    ''' </summary>
    Private LastSelectedRow As Integer

    'Structures
    Structure DRAGINFO
        ''' <summary>
        ''' bCheckDrag is set by MouseDown and cleared once MouseMove passes DRAGTOL, at which point
        ''' bDragging takes over until MouseUp; PreFilterMessage clears both on every left press.
        ''' lSrc stays valid only while rows don't shift during the drag.
        ''' </summary>
        Dim bDragging As Boolean               ' Is dragging in progress?
        Dim bCheckDrag As Boolean              ' Is button down?
        Dim lSrc As Integer               ' Which row started the drag?
        Dim xDown As Integer                ' Where was mouse down?
        Dim yDown As Integer
    End Structure

    ''' <summary>
    ''' Creates the menu items, context menus, save dialog, grid, progress bar and toolbar, then
    ''' runs InitializeComponent. The parent receives this form's own result through
    ''' DialogResultCallback when it closes.
    ''' </summary>
    Public Sub New(ByVal parent As IModelessDialogCallback)
        myParent = parent
        Me.mnMainMenu = New MainMenu
        Me.mnuNew = New MenuItem
        Me.mnuNewRec = New MenuItem
        Me.mnuNewFld = New MenuItem
        Me.mnEdit = New MenuItem
        Me.mnuDetails = New MenuItem
        Me.mnuSep1 = New MenuItem
        Me.mnuRename = New MenuItem
        Me.mnuEdit = New MenuItem
        Me.mnuDuplicate = New MenuItem
        Me.mnuDelete = New MenuItem
        Me.mnuTools = New MenuItem
        Me.mnuChgPwd = New MenuItem
        Me.mnuPwdGen = New MenuItem
        Me.mnuFind = New MenuItem
        Me.mnuSep6 = New MenuItem
        Me.mnuExportAll = New MenuItem
        Me.mnuSaveAs = New MenuItem
        Me.mnuSep7 = New MenuItem
        Me.mnuFMngr = New MenuItem
        Me.mnuRMngr = New MenuItem
        Me.mnuSep8 = New MenuItem
        Me.mnuOptions = New MenuItem
        Me.mnuHelp = New MenuItem
        mnuHelpT = New MenuItem
        mnuSep9 = New MenuItem
        Me.mnuReg = New MenuItem
        mnuHomePage = New MenuItem
        mnuSep10 = New MenuItem
        Me.mnuAbout = New MenuItem
        Me.mnuFileInfo = New MenuItem

        Me.cmPopup = New System.Windows.Forms.ContextMenu
        Me.cmDetails = New System.Windows.Forms.MenuItem
        Me.cmAddFolder = New System.Windows.Forms.MenuItem
        Me.cmAddRecord = New System.Windows.Forms.MenuItem
        Me.cmSep3 = New System.Windows.Forms.MenuItem
        Me.cmExport = New System.Windows.Forms.MenuItem

        Me.cmBinPopup = New ContextMenu
        Me.cmEmpty = New MenuItem

        Me.cmBinItemPopup = New ContextMenu
        Me.cmRestore = New MenuItem
        Me.cmDelete1 = New MenuItem

        SFD = New SaveFileDialog

        FGTree = New C1.Win.C1FlexGrid.C1FlexGrid
        PB = New ProgressBar
        Tb = New ToolBar
        tbLock = New ToolBarButton

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Reverses the lock from Tb_ButtonClick. The flag is cleared first because BeforeCollapse
    ''' cancels collapses while it is set. The root caption is rewritten from the file name, which
    ''' drops the " - Locked" suffix, and the root is expanded again.
    ''' </summary>
    Public Sub UnlockPS()
        PSLocked = False
        Me.FGTree.Item(0, 1) = modFuncs.ShortFileName(OpenedFile)

        Me.FGTree.Rows.Item(0).Node.Expanded = True
        Me.Refresh()
        Me.FGTree.Refresh()
        mApp.DoEvents()

        ' Returns the selection to the row saved when the lock was applied, selecting its whole
        ' row.
        Me.FGTree.Select(LastSelectedRow, 0, True)

        ' From here a failing bounds check doesn't stop the lock button from being enabled again.
        On Error Resume Next
        IP.CheckCtrlBounds(True)
        tbLock.Enabled = True
    End Sub


#Region "Form Events and Initialization"
    ''' <summary>
    ''' Prepares the form for a document already loaded into xmlDoc. It warns when access isn't
    ''' granted, builds the grid, marks the tree unchanged and sets up the lock button. It must run
    ''' before the tree handlers can find rows.
    ''' </summary>
    Sub PreLoad()

        ExecNo = ExecNo + 1

        If Not modReg.AccessGranted() Then
            MsgBox("Trial period has expired." & vbCrLf & _
                "File Saving - Disabled." & vbCrLf & _
                "Data Exporting - Disabled." & vbCrLf & _
                "Password Generating - Disabled." & vbCrLf & _
                "Templates Managing - Disabled." & vbCrLf & _
                "Select Help->Registration item for registration information.", MsgBoxStyle.Information)
        End If

        ' Errors from here to the end of PreLoad are skipped, so a failure in tree building or the
        ' toolbar setup leaves the form partly prepared instead of raising.
        On Error Resume Next

        IP = New IP(FGTree)

        InitializeTree()
        OpenProcess()
        ' Loading can add IID and LASTID elements to the document. The tree is still marked
        ' unchanged, so those additions alone don't trigger a save prompt on close.
        modFuncs.TreeChanged = False

        IP.CheckCtrlBounds(True)

        ' The lock button's image comes from a one-image list built here, so the button uses index
        ' 0.
        Dim imgs As New ImageList
        imgs.Images.Add(modFuncs.GetResImage("lock"))
        Tb.ImageList = imgs
        Tb.Buttons(0).ImageIndex = 0
        Tb.Buttons(0).Enabled = True

        PSLocked = False
    End Sub

#End Region
#Region " Open File Proc"
    ''' <summary>
    ''' Fills the grid from xmlDoc: the root row first, then every item found under ROOT, or a fresh
    ''' ROOT with LASTID 0 and an empty bin when the document has no ROOT. Afterwards all nodes are
    ''' collapsed except the root, which is expanded and selected.
    ''' </summary>
    Private Sub OpenProcess()

        PB.Value = 0
        ' One progress step per IID element, because AddTreeItem advances the bar once per
        ' inserted row.
        PB.Maximum = xmlDoc.GetElementsByTagName("IID").Count
        ' A document without IID elements would give a zero maximum, so the bar gets 100 and is
        ' hidden instead.
        If PB.Maximum = 0 Then PB.Maximum = 100 : PB.Visible = False Else PB.Visible = True : PB.Refresh()

        ' Row 0, level 0, is the root; its key is "PASSDOC" and its caption is the short name of
        ' the opened file.
        AddTreeItem("PASSDOC", ShortFileName(OpenedFile), modFuncs.GetResImage("passdoc"), 0, 0)
        MakeID = 0
        Dim x As Integer
        If xmlDoc.GetElementsByTagName("ROOT").Count > 0 Then
            ' With no IID elements anywhere, every item is numbered from 1 in document order. For
            ' example, three items get IIDs 1, 2 and 3, and LASTID becomes 3.
            If xmlDoc.GetElementsByTagName("IID").Count = 0 Then MakeID = -1 : UniqID = 0
            NextRow = 0
            ' NextRow starts at 0, which BuildTree turns into its ToRow of -1, so every row is
            ' appended in document order.
            BuildTree(xmlDoc.GetElementsByTagName("ROOT")(0), 1)
            If MakeID <> 0 Then
                ' The new LASTID goes in front of every other child of ROOT, where AddXmlItem and
                ' IsItemKeyOk expect ROOT's first child to be LASTID.
                xmlDoc.GetElementsByTagName("ROOT")(0).PrependChild(xmlDoc.CreateElement("LASTID")).InnerText = UniqID.ToString
            End If
        Else
            ' New documents get the layout the rest of the form relies on: LASTID first, then
            ' GARBAGE, which stays ROOT's last child.
            With xmlDoc.AppendChild(xmlDoc.CreateElement("ROOT"))
                .AppendChild(xmlDoc.CreateElement("LASTID")).InnerText = 0
                .AppendChild(xmlDoc.CreateElement("GARBAGE"))
            End With
            ' Row 1 directly under the root is the bin. It is both the root's only child and its
            ' last child, as CheckGarbageImage and NodeInGarbage need.
            AddTreeItem("GARBAGE", "Recycle Bin", modFuncs.GetResImage("bin(empty)"), 1, 1)
        End If
        CheckGarbageImage()

        With FGTree
            .Cols(0).Width = 0
            .AutoSizeCol(1)

            ' Collapses every node below the root, walking from the bottom row up; the root is
            ' expanded again afterwards.
            For x = .Rows.Count - 1 To 1 Step -1
                If .Rows.Item(x).IsNode Then .Rows(x).Node.Expanded = False
            Next x

            .Redraw = True
            .Visible = True
            .Focus()
            .Rows.Item(0).Node.Expanded = True
            .Rows.Item(0).Node.Select()
        End With
        PB.Visible = False
    End Sub
    ''' <summary>
    ''' Uses the root node's last child as the recycle bin and shows the full or empty bin image
    ''' depending on whether it has child nodes.
    ''' </summary>
    Private Sub CheckGarbageImage()
        With FGTree.Rows(0).Node.GetNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild)
            .Image = IIf(.Children <> 0, modFuncs.GetResImage("bin(full)"), modFuncs.GetResImage("bin(empty)"))
        End With
    End Sub

    ''' <summary>
    ''' Walks the children of an XML element and adds a grid row for each FOLDER, RECORD or GARBAGE
    ''' element, recursing into folders and the bin one outline level deeper. ToRow -1 appends rows;
    ''' a non-negative ToRow inserts at successive rows starting there. Other child elements (IID,
    ''' NAME, ICON, LASTID, FIELDS) are skipped.
    ''' </summary>
    Private Sub BuildTree(ByVal Node As XmlElement, Optional ByVal OutLine As Integer = 1, Optional ByVal ToRow As Integer = -1)

        Dim Caption As String
        Dim Key As String
        Dim img As Image
        Dim iType As String
        Dim xNode As XmlElement

        For Each xNode In Node.ChildNodes
            ' NextRow is 0 only before the first child of the top call; it then takes ToRow. Later
            ' iterations keep the running cursor.
            NextRow = IIf(NextRow = 0, ToRow, NextRow)
            If StrComp(xNode.Name, "GARBAGE") = 0 Then
                If ToRow = -1 Then
                    AddTreeItem("GARBAGE", "Recycle Bin", modFuncs.GetResImage("bin(empty)"), -1, 1)
                Else
                    ' With a positional insert, bin items go right after the existing bin row,
                    ' which is the root's last child.
                    NextRow = FGTree.Rows(0).Node.GetNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild).Row.Index + 1
                End If
                If xNode.ChildNodes.Count > 0 Then
                    BuildTree(xNode, OutLine + 1, NextRow)
                End If
            ElseIf StrComp(xNode.Name, "FOLDER") = 0 Or StrComp(xNode.Name, "RECORD") = 0 Then
                ' GetElementsByTagName searches descendants in document order, and an item's own
                ' NAME and ICON come before any nested item. The first match is therefore the
                ' item's own NAME and ICON. Leading spaces are trimmed from the caption.
                Caption = LTrim(xNode.GetElementsByTagName("NAME")(0).InnerText)
                iType = xNode.GetElementsByTagName("ICON")(0).InnerText
                ' MakeID is an Integer here; any nonzero value counts as true.
                If MakeID Then
                    UniqID = UniqID + 1
                    xNode.PrependChild(xmlDoc.CreateElement("IID")).InnerText = UniqID
                    Key = UniqID.ToString
                ElseIf StrComp(xNode.FirstChild.Name, "IID") <> 0 Then
                    Key = GetTreeItemID()
                    xNode.PrependChild(xmlDoc.CreateElement("IID")).InnerText = Key
                Else 'the Unique Index Exists    
                    Key = xNode.GetElementsByTagName("IID")(0).InnerText
                End If
                If StrComp(xNode.Name, "FOLDER") = 0 Then
                    img = GetIconFromFile(iType, "folder")
                    AddTreeItem(Key, Caption, img, NextRow, OutLine, "FOLDER")
                    ' In append mode the cursor stays -1; in insert mode it moves one row down for
                    ' the next item.
                    NextRow = IIf(NextRow = -1, NextRow, NextRow + 1)
                    ' A FOLDER always holds IID, NAME and ICON, so more than three children means
                    ' it contains items to add beneath it.
                    If xNode.ChildNodes.Count > 3 Then
                        BuildTree(xNode, OutLine + 1, NextRow)
                    End If
                ElseIf StrComp(xNode.Name, "RECORD") = 0 Then
                    img = GetIconFromFile(iType, "record")
                    AddTreeItem(Key, Caption, img, NextRow, OutLine, "RECORD")
                    NextRow = IIf(NextRow = -1, NextRow, NextRow + 1)
                End If

            End If

        Next

    End Sub
    ''' <summary>
    ''' Inserts a node row at Index, or appends when Index is -1. The type goes into hidden column
    ''' 0, the caption into the node, and the key into the row's UserData. The new node is selected,
    ''' which callers such as Add, DuplicateTreeItem and the new-record callback rely on to find the
    ''' new row.
    ''' </summary>
    Private Sub AddTreeItem(ByVal Key As String, ByVal Caption As String, ByVal Img As Image, ByVal Index As Integer, ByVal Level As Integer, Optional ByVal Type As String = "")
        Dim ind As Integer = IIf(Index > -1, Index, FGTree.Rows.Count)

        Dim nod As Node = FGTree.Rows.InsertNode(ind, Level)
        FGTree.Item(ind, 0) = Type
        With nod
            .Data = Caption
            .Row.UserData = Key
            .Image = Img
            .Select()
        End With
        ' The bar is never pushed past its maximum, which matters when more rows are added than
        ' IID elements were counted.
        If PB.Value < PB.Maximum Then PB.Value = PB.Value + 1
    End Sub
#End Region

    ''' <summary>
    ''' Allocates the next item ID by incrementing the number in the document's LASTID element and
    ''' writing it back. For example, LASTID 41 returns "42" and leaves 42 stored. It needs a LASTID
    ''' element with numeric text.
    ''' </summary>
    Private Function GetTreeItemID() As String
        Dim lTemp As Long = CLng(xmlDoc.GetElementsByTagName("LASTID")(0).InnerText)
        lTemp = lTemp + 1
        xmlDoc.GetElementsByTagName("LASTID")(0).InnerText = lTemp.ToString

        GetTreeItemID = lTemp.ToString
    End Function

#Region "Add to Tree and Xml (Transit Methods)"

    ''' <summary>
    ''' Adds a new folder or record named Name beside or under the selected row, in both the XML and
    ''' the grid. Its icon comes from the chosen template or from the resource named by TypeName. A
    ''' selected record gets a sibling placed first under that record's parent; a selected folder,
    ''' bin or root gets a first child.
    ''' </summary>
    Private Sub Add(ByVal TypeName As String, ByVal Name As String, ByVal xmlType As XmlElement)
        Dim img As Image

        If FGTree.Row < 0 Then Exit Sub
        If xmlType Is Nothing Then
            img = GetResImage(TypeName)
        Else
            img = GetIconFromFile(xmlType.GetElementsByTagName("ICON")(0).InnerText, TypeName)
        End If

        Dim TopKey As String = FGTree.Rows(FGTree.Row).UserData
        ' The ID is taken from LASTID before the target is checked, so LASTID advances on every
        ' call that passes the row check.
        Dim NewKey As String = GetTreeItemID()
        Dim Row As Integer = FGTree.Row
        Dim Level As Integer = FGTree.Rows(Row).Node.Level + 1
        Dim IsRec As Boolean
        Dim TopElem As XmlElement

        ' "PASSDOC" resolves to ROOT with IsRec False, so the root row takes the folder branch and
        ' the new item goes right after LASTID.
        If IsItemKeyOk(TopKey, IsRec, TopElem) Then 'If item is not root-folder
            If IsRec Then 'If the item is record
                ' For a record, level and row both come from its parent. Parent row + 1 is the
                ' parent's first-child position, matching the XML insert at the front of the
                ' parent's items.
                Level = FGTree.Rows(Row).Node.GetNode(C1.Win.C1FlexGrid.NodeTypeEnum.Parent).Level + 1
                Row = FGTree.Rows(Row).Node.GetNode(C1.Win.C1FlexGrid.NodeTypeEnum.Parent).Row.Index + 1
                AddXmlItem(NewKey, TopElem.ParentNode, TypeName, Name, xmlType)
            Else
                Row = Row + 1
                AddXmlItem(NewKey, TopElem, TypeName, Name, xmlType)
            End If
        Else 'If the item is root-folder
            Row = Row + 1
            AddXmlItem(NewKey, xmlDoc.GetElementsByTagName("ROOT")(0), TypeName, Name, xmlType)
        End If

        AddTreeItem(NewKey, Name, img, Row, Level, UCase(TypeName))
        ' Column 1 is resized only over the rows from the top visible row down to the new row.
        FGTree.AutoSizeCols(FGTree.TopRow, 1, Row, 1, 20, C1.Win.C1FlexGrid.AutoSizeFlags.None)
        FGTree.Refresh()
        modFuncs.TreeChanged = True
    End Sub

    ''' <summary>
    ''' Creates a FOLDER or RECORD element with IID, NAME and ICON, and inserts it as the first item
    ''' of toNode. For ROOT that is just after LASTID; otherwise it is just after toNode's own ICON,
    ''' so folder items always follow IID, NAME and ICON.
    ''' </summary>
    Private Sub AddXmlItem(ByVal ID As String, ByVal toNode As XmlElement, ByVal NodeType As String, ByVal Name As String, ByVal xType As XmlElement)
        Dim xElem As XmlElement
        If StrComp(toNode.Name, "ROOT") = 0 Then
            xElem = toNode.InsertAfter(xmlDoc.CreateNode(XmlNodeType.Element, "", UCase(NodeType), ""), toNode.FirstChild)
        Else
            xElem = toNode.InsertAfter(xmlDoc.CreateNode(XmlNodeType.Element, "", UCase(NodeType), ""), toNode.GetElementsByTagName("ICON")(0))
        End If

        With xElem
            .AppendChild(xmlDoc.CreateElement("IID")).InnerText = ID
            .AppendChild(xmlDoc.CreateElement("NAME")).InnerText = Name
            ' Without a template the ICON text is the upper-cased type name, "FOLDER" or "RECORD".
            If xType Is Nothing Then
                .AppendChild(xmlDoc.CreateElement("ICON")).InnerText = UCase(NodeType)
            Else
                .AppendChild(xmlDoc.CreateElement("ICON")).InnerText = xType.GetElementsByTagName("ICON")(0).InnerText
            End If
            ' Only records get FIELDS. A folder made from a template takes just the template's
            ' icon.
            If StrComp(UCase(NodeType), "RECORD") = 0 Then
                ' A record without a template gets two empty fields: ID 1, a TEXT field named
                ' "User Name", and ID 2, a PASSWORD field named "Password".
                If xType Is Nothing Then
                    Dim xFields As XmlElement = .AppendChild(xmlDoc.CreateElement("FIELDS"))
                    Dim xField As XmlElement = xFields.AppendChild(xmlDoc.CreateElement("FIELD"))
                    xField.AppendChild(xmlDoc.CreateElement("ID")).InnerText = 1
                    xField.AppendChild(xmlDoc.CreateElement("TYPE")).InnerText = "TEXT"
                    xField.AppendChild(xmlDoc.CreateElement("NAME")).InnerText = "User Name"
                    xField.AppendChild(xmlDoc.CreateElement("VALUE")).InnerText = ""
                    xField = Nothing
                    xField = xFields.AppendChild(xmlDoc.CreateElement("FIELD"))
                    xField.AppendChild(xmlDoc.CreateElement("ID")).InnerText = 2
                    xField.AppendChild(xmlDoc.CreateElement("TYPE")).InnerText = "PASSWORD"
                    xField.AppendChild(xmlDoc.CreateElement("NAME")).InnerText = "Password"
                    xField.AppendChild(xmlDoc.CreateElement("VALUE")).InnerText = ""
                    xField = Nothing
                    xFields = Nothing
                Else
                    ' The template's FIELDS is deep-cloned and imported into xmlDoc so it can be
                    ' appended there. Each FIELD then gets an empty VALUE, since template fields
                    ' carry only their definitions.
                    Dim x As XmlElement = xmlDoc.ImportNode(xType.GetElementsByTagName("FIELDS")(0).CloneNode(True), True)
                    Dim xField As XmlElement
                    For Each xField In x.GetElementsByTagName("FIELD")
                        xField.AppendChild(xmlDoc.CreateElement("VALUE")).InnerText = ""
                    Next xField
                    .AppendChild(x)
                End If


            End If
        End With

    End Sub


#End Region

    ''' <summary>
    ''' Sets the New and Edit menus, the grid's context menu, the Details items and the export
    ''' caption from the selected row. The root allows New only, the bin gets the bin menu, binned
    ''' items get the restore/delete menu, and other items get the full popup.
    ''' </summary>
    Sub RefreshMenu()
        If FGTree.Row < 0 Then Exit Sub
        Dim val As String = FGTree.Rows(FGTree.Row).UserData
        Dim type As String = FGTree.Item(FGTree.Row, 0)
        Select Case val
            Case "PASSDOC"
                mnuNew.Enabled = True
                mnEdit.Enabled = False
                FGTree.ContextMenu = Nothing
            Case "GARBAGE"
                mnuNew.Enabled = False
                mnEdit.Enabled = False
                FGTree.ContextMenu = cmBinPopup
            Case Else
                ' Rows past the bin row are inside the bin, because the bin is the root's last
                ' child.
                If FGTree.Row > FGTree.Rows(0).Node.GetNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild).Row.Index Then
                    FGTree.ContextMenu = cmBinItemPopup
                    mnuNew.Enabled = False
                    mnEdit.Enabled = False
                Else
                    FGTree.ContextMenu = cmPopup
                    mnuNew.Enabled = True
                    mnEdit.Enabled = True
                End If
        End Select

        ' Root and bin rows have an empty type, so neither case matches and the Details items keep
        ' whatever state the previous row left.
        Select Case UCase(type)
            Case "RECORD"
                mnuDetails.Enabled = True
                cmDetails.Enabled = True
                cmExport.Text = "Export Record"
            Case "FOLDER"
                mnuDetails.Enabled = False
                cmDetails.Enabled = False
                cmExport.Text = "Export Folder"
        End Select

    End Sub
    ''' <summary>
    ''' Resets the grid to an empty, hidden, non-redrawing two-column tree that fills the screen's
    ''' working area. OpenProcess turns drawing and visibility back on after the rows are added. The
    ''' font size comes from the FontSize setting, 9 by default.
    ''' </summary>
    Private Sub InitializeTree()
        With FGTree
            .Font = New Font("Tahoma", g_cSettings("FontSize", 9.0!).Value, FontStyle.Regular)
            .Redraw = False
            .Visible = False
            .Width = Screen.PrimaryScreen.WorkingArea.Width - .Left * 2
            .Height = Screen.PrimaryScreen.WorkingArea.Height - .Top
            .Rows.Count = 0
            .Cols.Count = 2
            ' Column 0 is fixed and zero-width but still holds each row's type; column 1 is the
            ' tree column with the captions and images.
            .Cols.Fixed = 1
            .Cols(0).Width = 0
            .ExtendLastCol = True
            .Tree.Column = 1
            .Tree.Style = C1.Win.C1FlexGrid.TreeStyleFlags.SimpleLeaf
            ' Captions can't be edited by simply typing; renaming goes through mnuRename_Click,
            ' which calls StartEditing.
            .Cols(1).AllowEditing = False
            .Styles.Normal.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
            .Styles.Normal.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter
            .Styles.Normal.WordWrap = False
            .SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row
            .FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None
            .ScrollBars = System.Windows.Forms.ScrollBars.Both
        End With
    End Sub


#Region "Tree Events"

    ''' <summary>
    ''' After a collapse, the collapsed node's own row is selected, so the selection doesn't stay on
    ''' a hidden child row. Column 1 is refitted to the rows now shown.
    ''' </summary>
    Private Sub FGTree_AfterCollapse(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles FGTree.AfterCollapse
        With FGTree.Rows(e.Row).Node
            If .Collapsed Then
                FGTree.Select(e.Row, 1)
            End If
        End With
        FGTree.AutoSizeCol(1)
    End Sub

#Region "Drag-Drop"

    ''' <summary>
    ''' Arms a possible drag on a left press over the row that PreFilterMessage just recorded. The
    ''' root and bin rows can't be dragged. The press point is saved so MouseMove can measure the
    ''' distance against DRAGTOL.
    ''' </summary>
    Private Sub FGTree_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles FGTree.MouseDown
        If (FGTree.Row < 0) Or (curRow <> FGTree.Row) Then Exit Sub
        If ((FGTree.Rows(FGTree.Row).UserData = "GARBAGE") Or (FGTree.Rows(FGTree.Row).UserData = "PASSDOC")) Then
            Exit Sub
        End If
        '--------------------------------------------------------------
        ' Store the potential drag source row
        '--------------------------------------------------------------
        If Not g_DragInfo.bDragging Then
            g_DragInfo.lSrc = FGTree.Row
            'then store where the mouse went down
            g_DragInfo.xDown = e.X
            g_DragInfo.yDown = e.Y
            'finally...indicate that we haven't started the drag operation yet
            'but we will want to check for the mouse moving threshold in the Mouse Move event
            g_DragInfo.bCheckDrag = True
        End If
    End Sub
    ''' <summary>
    ''' Decides whether the row under the mouse must refuse the dragged row. It refuses the source
    ''' row itself, any record row, and any row whose ancestor chain up to the root contains the
    ''' source. Rows at or below 0 are not refused here; DoDrop ignores -1, and 0 is the root.
    ''' </summary>
    Private Function NoDropHere() As Boolean

        Dim rDest As Integer = FGTree.MouseRow
        If rDest > 0 Then 'the dest row is valid
            If rDest = g_DragInfo.lSrc Then
                NoDropHere = True
                Exit Function
            End If
            ' Only the bin row can be a drop target among non-folder rows; the bin's type column
            ' is empty, so it passes this test.
            If (FGTree.Rows(rDest).UserData <> "GARBAGE") AndAlso (FGTree.Item(rDest, 0) = "RECORD") Then
                NoDropHere = True
                Exit Function
            End If
            ' Climbs from the destination toward the root, comparing keys with the source. For
            ' example, if folder row 3 contains folder row 4, dropping row 3 on row 4 fails at the
            ' first parent, because row 4's parent has row 3's key.
            Dim nod As Node = FGTree.Rows(rDest).Node
            Do
                If nod.Row.UserData = FGTree.Rows(g_DragInfo.lSrc).UserData Then
                    NoDropHere = True
                    Exit Function
                Else
                    nod = nod.GetNode(NodeTypeEnum.Parent)
                    If nod.Row.UserData = "PASSDOC" Then Exit Do
                End If
            Loop
        End If
    End Function

    ''' <summary>
    ''' Ends the drag on release: the flag is cleared and the source row's yellow highlight is
    ''' removed before the target is checked, so a refused drop still ends the drag cleanly.
    ''' </summary>
    Private Sub FGTree_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles FGTree.MouseUp
        'If the user is currently dragging a node...do all this crazy move stuff
        If (g_DragInfo.bDragging) Then
            'Set dragging flag to false so that enter events will be ignored
            'from now on until the next mouse down.
            g_DragInfo.bDragging = False
            FGTree.Rows(g_DragInfo.lSrc).StyleNew.BackColor = Color.White
            If Me.NoDropHere() Then Exit Sub
            DoDrop()
        End If
    End Sub

    ''' <summary>
    ''' Moves the dragged node under the row under the mouse, then moves its XML element to match.
    ''' The element goes first among the target's items: first child of GARBAGE, after LASTID under
    ''' ROOT, or after a folder's ICON.
    ''' </summary>
    Private Sub DoDrop()
        Dim rTarget As Integer = FGTree.MouseRow
        If rTarget > -1 Then
            Dim nSrc As Node = FGTree.Rows(g_DragInfo.lSrc).Node
            Dim nDest As Node = FGTree.Rows(rTarget).Node
            Dim key, Tkey As String
            ' Both keys are read before any node moves, because moving shifts row indices while
            ' keys stay the same.
            key = FGTree.Rows(nSrc.Row.Index).UserData
            Tkey = FGTree.Rows(rTarget).UserData
            ' When the source is on the row just below a same-level target, the source is first
            ' moved under the root. The code then takes row 1 as the moved node before making the
            ' real move under the target.
            If (nSrc.Level = nDest.Level) And (g_DragInfo.lSrc = rTarget + 1) Then
                nSrc.Move(NodeMoveEnum.ChildOf, FGTree.Rows(0).Node)
                nSrc = FGTree.Rows(1).Node
            End If

            ' Only a move the grid accepts changes the XML, marks the tree changed and refreshes
            ' the bin image.
            If nSrc.Move(NodeMoveEnum.ChildOf, nDest) Then

                Dim xSrc As XmlElement
                Dim xDest As XmlElement

                If Me.IsItemKeyOk(key, , xSrc) Then
                    If Me.IsItemKeyOk(Tkey, , xDest) Then
                        ' The element is detached first, so it is re-inserted rather than copied.
                        xSrc = xSrc.ParentNode.RemoveChild(xSrc)
                        If StrComp(xDest.Name, "GARBAGE") = 0 Then
                            xDest.PrependChild(xSrc)
                        ElseIf StrComp(xDest.Name, "ROOT") = 0 Then
                            xDest.InsertAfter(xSrc, xDest.FirstChild)
                        Else
                            xDest.InsertAfter(xSrc, xDest.GetElementsByTagName("ICON")(0))

                        End If
                    End If
                End If
                nSrc.Select()

                FGTree.Rows(g_DragInfo.lSrc).StyleNew.BackColor = Color.White
                FGTree.AutoSizeCol(1)
                FGTree.Refresh()
                modFuncs.TreeChanged = True
                CheckGarbageImage()
            End If
        End If
    End Sub
    ''' <summary>
    ''' While a drag is armed and the left button is held, movement past DRAGTOL starts the drag and
    ''' highlights the source row. For example, pressing at (10, 10) and moving to (15, 14) gives 5
    ''' + 4 = 9, which is over 8.
    ''' </summary>
    Private Sub FGTree_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles FGTree.MouseMove

        If (g_DragInfo.bCheckDrag And e.Button = MouseButtons.Left) Then

            If ((Math.Abs(e.X - g_DragInfo.xDown) + Math.Abs(e.Y - g_DragInfo.yDown)) > DRAGTOL) Then

                g_DragInfo.bDragging = True
                g_DragInfo.bCheckDrag = False
                FGTree.Rows(g_DragInfo.lSrc).StyleNew.BackColor = Color.Yellow
            End If
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Runs the close checks and returns True when the form may close. Unsaved changes are saved
    ''' automatically, saved after asking, or dropped when access isn't granted. The clipboard is
    ''' cleared by setting or on request. Then settings are saved, the lock flag is cleared and the
    ''' grid is emptied.
    ''' </summary>
    Private Function PreClose() As Boolean

        If modFuncs.TreeChanged Then
            ' Without access, the form closes without saving and skips the clipboard and settings
            ' steps below.
            If Not modReg.AccessGranted() Then
                MsgBox("Trial period has expired." & vbCrLf & _
                    "File Saving - Disabled." & vbCrLf & _
                    "Data Exporting - Disabled." & vbCrLf & _
                    "Password Generating - Disabled." & vbCrLf & _
                    "Templates Managing - Disabled." & vbCrLf & _
                    "Select Help->Registration item for registration information.", MsgBoxStyle.Information)
                Return True
            ElseIf g_cSettings("AutoSave", Nothing).Value Then
                SaveTree()
                ' A cancelled file dialog leaves TreeChanged set: nothing was saved, so the close stops.
                If TreeChanged Then Return False
            ElseIf Not AskAndSaveTree() Then
                Return False
            End If
        End If

        ' ClipboardPuted marks that this program put data on the clipboard; the ClearClip setting
        ' clears it without asking.
        If ClipboardPuted Then
            If g_cSettings("ClearClip", Nothing).Value Then
                ClipBrd.EmptyClipBoard()
            Else
                Select Case MsgBox("Clear Clipboard?", vbYesNo + vbQuestion)
                    Case vbYes
                        ClipBrd.EmptyClipBoard()
                End Select
            End If
        End If
        g_cSettings.Save()
        PSLocked = False
        ' Emptying the grid drops every row and key, so the form needs PreLoad again before it can
        ' be used.
        FGTree.Rows.Count = 0

        Return True
    End Function

    ''' <summary>
    ''' A close that arrives while the form isn't active only tells the parent Cancel and lets the
    ''' close proceed. Otherwise the close is always cancelled, and on a successful PreClose the
    ''' form is hidden and the parent gets OK, so this instance survives to be shown again.
    ''' </summary>
    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Not FormActivated Then
            myParent.DialogResultCallback(Windows.Forms.DialogResult.Cancel, Me)
            Exit Sub
        End If
        e.Cancel = True
        If PreClose() Then
            myParent.DialogResultCallback(Windows.Forms.DialogResult.OK, Me)
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Asks whether to save and returns False when the close must stop. Cancel stops it. Yes stops
    ''' it when the file is locked or when the save dialog was cancelled, which leaves TreeChanged
    ''' set. No returns True and drops the changes.
    ''' </summary>
    Private Function AskAndSaveTree() As Boolean

        AskAndSaveTree = True
        Select Case MsgBox("Do you want to save changes?", vbYesNoCancel + vbExclamation)
            Case MsgBoxResult.Yes
                ' While locked, CheckUnlocked shows the login form and nothing is saved.
                If CheckUnlocked(Me) Then
                    SaveTree()
                Else
                    AskAndSaveTree = False
                End If
                If TreeChanged Then AskAndSaveTree = False
            Case MsgBoxResult.Cancel
                AskAndSaveTree = False
        End Select
        FGTree.Focus()
    End Function
#End Region
#Region " File Events "

    ''' <summary>
    ''' Writes the whole document, encrypted, to the opened file, or to a file picked in the dialog
    ''' when there is none or Save As is active. On success it updates the opened file, the recent
    ''' list and the root caption, and clears TreeChanged, which callers test to see whether the
    ''' save happened.
    ''' </summary>
    Private Sub SaveTree()

        Dim FN As String
        With SFD
            .Filter = "Password Saver Files (*.pss)|*.pss"
            ' With no opened file the dialog is always shown, starting from "Untitled.pss".
            If OpenedFile = "" Then
                .FileName = "Untitled.pss"
                If .ShowDialog() = Windows.Forms.DialogResult.Cancel Then Exit Sub
            Else
                .FileName = OpenedFile
                If SaveAs Then
                    If .ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                        SaveAs = False
                        Exit Sub
                    End If
                End If
            End If

            FN = .FileName
        End With

        OpenedFile = FN
        ' GetCryptInfo(False) runs before EncryptData writes xmlDoc.OuterXml to OpenedFile.
        GetCryptInfo(False)
        EncryptData(OpenedFile, xmlDoc.OuterXml)
        AddRecent(OpenedFile)
        FGTree.Item(0, 1) = modFuncs.ShortFileName(OpenedFile)
        SaveAs = False
        TreeChanged = False

    End Sub
#End Region
#Region "FGTree"
    ''' <summary>
    ''' A click on a record row opens its details, but only when it lands on the row recorded at
    ''' press time. Clicks after a popup menu (curRow -1) and clicks on row 0 are ignored.
    ''' </summary>
    Private Sub FGTree_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FGTree.Click

        If (FGTree.Row > 0) And (curRow = FGTree.Row) Then
            If FGTree.Item(curRow, 0) = "RECORD" Then
                ShowDetails()
            End If
        End If
    End Sub

    ''' <summary>
    ''' While dragging, the selection can't move onto a record row (other than the root or bin
    ''' rows), so the moving selection only rests on possible drop targets.
    ''' </summary>
    Private Sub FGTree_BeforeSelChange(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles FGTree.BeforeSelChange
        If g_DragInfo.bDragging Then
            With e.NewRange
                If .TopRow > 0 Then
                    If (FGTree.Rows(.TopRow).UserData <> "PASSDOC") And (FGTree.Rows(.TopRow).UserData <> "GARBAGE") Then

                        With FGTree
                            If .Item(e.NewRange.TopRow, 0) = "RECORD" Then
                                e.Cancel = True
                            End If
                        End With

                    End If
                End If
            End With
        End If
    End Sub

#End Region

#Region " New Tree Item (Folder, Record) "
    Private Sub mnuNewFld_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNewFld.Click
        GetNewItem("FOLDER")
    End Sub

    ''' <summary>
    ''' Opens the new-item dialog in FOLDER or RECORD mode, creating it once and reusing it. The
    ''' name and template are collected in DialogResultCallback, which calls Add.
    ''' </summary>
    Private Function GetNewItem(ByVal iType As String) As Boolean
        If fSelectNew Is Nothing Then fSelectNew = New frmSelectNew(Me)
        With fSelectNew
            .Mode = iType
            ShowForm(fSelectNew, Me)
            .PreLoad()
        End With
    End Function
    Private Sub mnuNewRec_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNewRec.Click
        GetNewItem("RECORD")
    End Sub
#End Region

#Region "Tree Events"
    ''' <summary>
    ''' Menu refresh errors, for example while rows are being rebuilt, are ignored so a selection
    ''' change never raises.
    ''' </summary>
    Private Sub FGTree_AfterSelChange(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles FGTree.AfterSelChange
        On Error Resume Next
        Me.RefreshMenu()
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' The F23 key on a record row opens its details, the same as clicking it.
    ''' </summary>
    Private Sub FGTree_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FGTree.KeyDown
        If (e.KeyData = Keys.F23) And (FGTree.Item(FGTree.Row, 0) = "RECORD") Then
            ShowDetails()
        End If
    End Sub

#Region " Details"
    ''' <summary>
    ''' Opens the details form for the selected record with its FIELDS element. The record element
    ''' is stored in the xNode field so DialogResultCallback can put the edited fields back. The bin
    ''' row and everything after it are skipped, and so are folders and the root.
    ''' </summary>
    Private Sub ShowDetails()
        Dim Rec As Boolean
        If FGTree.Row >= FGTree.Rows(0).Node.GetNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild).Row.Index Then Exit Sub
        Dim Key As String = FGTree.Rows(FGTree.Row).UserData


        ' xNode here is the class field, filled by reference with the record's element.
        If IsItemKeyOk(Key, Rec, xNode) Then
            If Rec Then
                If fDetails Is Nothing Then
                    fDetails = New frmDetails(Me)
                ElseIf fDetails.ExecNo = 20 Then
                    fDetails = New frmDetails(Me)
                End If
                With fDetails
                    .RecItem = xNode.Item("FIELDS")
                    .lblDescr.Text = "Details of " & """" & FGTree.Item(FGTree.Row, 1) & """"
                    ShowForm(fDetails, Me)
                    .PreLoad()
                End With
            End If
        End If
    End Sub
    ''' <summary>
    ''' The element currently being edited through a dialog. ShowDetails, EditFolder and EditRecord
    ''' set it before showing their form, and DialogResultCallback writes the dialog's result into
    ''' it. It is not reset after use.
    ''' </summary>
    Private xNode As XmlElement

    ''' <summary>
    ''' Maps a row key to its XML element: "PASSDOC" gives ROOT, "GARBAGE" gives ROOT's last child,
    ''' and any other key gives the parent of the first IID element with that text. It returns False
    ''' for an unknown key and leaves the ByRef arguments untouched. IsRec is only ever set to True,
    ''' so callers must start it at False.
    ''' </summary>
    Private Function IsItemKeyOk(ByVal Key As String, Optional ByRef IsRec As Boolean = False, Optional ByRef xNode As XmlElement = Nothing) As Boolean
        If Key = "PASSDOC" Then
            xNode = xmlDoc.GetElementsByTagName("ROOT")(0)
            Return True
        ElseIf Key = "GARBAGE" Then
            xNode = xmlDoc.GetElementsByTagName("ROOT")(0).LastChild
            Return True
        End If
        ' A linear scan over every IID in the document, bin included, in document order.
        For Each Obj As XmlElement In xmlDoc.GetElementsByTagName("IID")
            If StrComp(Obj.InnerText, Key) = 0 Then
                If StrComp(Obj.ParentNode.Name, "RECORD") = 0 Then
                    IsRec = True

                End If
                xNode = Obj.ParentNode

                Return True
            End If
        Next
    End Function

#End Region

#End Region

#Region " Form Events  "

    ''' <summary>
    ''' The grid gets focus whenever the form is activated, so key and mouse handling go to the
    ''' tree.
    ''' </summary>
    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        FormActivated = True
        FGTree.Focus()
    End Sub
    Private Sub frmMain_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        FormActivated = False
    End Sub

    ''' <summary>
    ''' Keeps the current cell in view after a resize and moves an active cell editor to the cell's
    ''' new position, with drawing suspended in between.
    ''' </summary>
    Private Sub FGTree_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles FGTree.Resize
        With Me.FGTree
            .Redraw = False
            .ShowCell(.Row, .Col)
            If Not .Editor Is Nothing Then
                If .Editor.Focused Then
                    .Editor.Location = New Point(.GetCellRect(.Row, .Col, True).X, .GetCellRect(.Row, .Col, True).Y)
                End If
            End If
            .Redraw = True
        End With
    End Sub
#End Region
#Region " Menu Events  "


    Private Sub mnuDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDetails.Click
        ShowDetails()
    End Sub

    Private Sub mnuRename_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRename.Click
        If (FGTree.Row >= FGTree.Rows(0).Node.GetNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild).Row.Index) And (FGTree.Row < 1) Then Exit Sub
        FGTree.StartEditing()
    End Sub

    ''' <summary>
    ''' Starting an edit marks the tree changed even if the edit is later cancelled. IP is enabled
    ''' if needed, with errors ignored. The focus style switches to black on white while editing;
    ''' AfterEdit restores it.
    ''' </summary>
    Private Sub FGTree_StartEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles FGTree.StartEdit
        modFuncs.TreeChanged = True
        On Error Resume Next
        If Not IP.Enabled Then IP.Enabled = True
        FGTree.Styles.Focus.BackColor = Color.White
        FGTree.Styles.Focus.ForeColor = Color.Black
    End Sub


    ''' <summary>
    ''' Rejects an empty or all-blank name by cancelling the edit; otherwise it copies the new
    ''' caption into the item's NAME element. For example, "  " trims to "" and is cancelled, while
    ''' "Bank" becomes the NAME text. The focus colours are restored in either case.
    ''' </summary>
    Private Sub FGTree_AfterEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles FGTree.AfterEdit
        If FGTree.Item(e.Row, 1) = "" Or FGTree.Item(e.Row, 1) Is Nothing Or (Trim(FGTree.Item(e.Row, 1)) = "") Then
            e.Cancel = True
        End If

        Dim xElem As XmlElement

        If Not e.Cancel AndAlso IsItemKeyOk(FGTree.Rows(e.Row).UserData, , xElem) Then
            xElem.GetElementsByTagName("NAME")(0).InnerText = FGTree.Item(e.Row, 1)
        End If

        FGTree.Styles.Focus.BackColor = SystemColors.ActiveCaption
        FGTree.Styles.Focus.ForeColor = Color.White
        FGTree.AutoSizeCol(1)
    End Sub

    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        AskTreeItemDel(FGTree.Row)
    End Sub
    ''' <summary>
    ''' Confirms and deletes row R. Items already in the bin are deleted for good; other items are
    ''' moved to the bin, and a folder takes its contents with it. Focus returns to the grid either
    ''' way.
    ''' </summary>
    Private Sub AskTreeItemDel(ByVal R As Integer)
        Dim iType As String = FGTree.Item(R, 0)
        If NodeInGarbage(R) Then
            If UCase(iType) = "FOLDER" Then
                If MsgBox("Are you sure you want to delete '" & FGTree.Item(R, 1) & "' and all its contents?", vbYesNo + vbExclamation) = MsgBoxResult.Yes Then
                    DelProcess(R, False)
                End If
            Else
                If MsgBox("Are you sure you want to delete '" & FGTree.Item(R, 1) & "' ?", vbYesNo + vbExclamation) = MsgBoxResult.Yes Then
                    DelProcess(R, False)
                End If
            End If
        Else
            If UCase(iType) = "FOLDER" Then
                If MsgBox("Are you sure you want to remove the folder '" & FGTree.Item(R, 1) & "' and move all its contents to the Recycle Bin?", vbYesNo + vbExclamation) = MsgBoxResult.Yes Then
                    DelProcess(R, True)
                End If
            Else
                If MsgBox("Are you sure you want to send '" & FGTree.Item(R, 1) & "' to the Recycle Bin?", vbYesNo + vbExclamation) = MsgBoxResult.Yes Then
                    DelProcess(R, True)
                End If
            End If
        End If
        FGTree.Focus()
    End Sub

    ''' <summary>
    ''' True only for rows strictly after the bin row. For example, with the bin at row 7, rows 8
    ''' and later are binned and row 7 itself is not.
    ''' </summary>
    Private Function NodeInGarbage(ByVal R As Integer) As Boolean
        If R > FGTree.Rows(0).Node.GetNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild).Row.Index Then
            NodeInGarbage = True
        Else
            NodeInGarbage = False
        End If
    End Function

    ''' <summary>
    ''' Moves row R and its element into the bin, or removes both for good. Either way, when the key
    ''' can't be resolved nothing moves, yet the tree is still marked changed and the bin image is
    ''' rechecked.
    ''' </summary>
    Private Sub DelProcess(ByVal R As Integer, ByVal toBin As Boolean)
        Dim key As String = FGTree.Rows(R).UserData
        Dim xNode, xItem As XmlElement
        If toBin Then
            If IsItemKeyOk(key, , xItem) Then
                xNode = xItem.ParentNode.RemoveChild(xItem)
                ' The element becomes the first child of GARBAGE, which is ROOT's last child.
                xmlDoc.GetElementsByTagName("ROOT")(0).LastChild.PrependChild(xNode)
                FGTree.Rows(R).Node.Move(NodeMoveEnum.ChildOf, FGTree.Rows(0).Node.GetNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild))
                R = FGTree.Rows(0).Node.GetNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild).Row.Index
                FGTree.Rows.Item(R).Node.Expanded = True
                ' The bin is expanded and the row just after it, the bin's first position, is
                ' selected.
                FGTree.Rows.Item(R + 1).Node.Select()
            End If
        Else
            If IsItemKeyOk(key, , xItem) Then
                xItem.ParentNode.RemoveChild(xItem)
                ' Removing the node also removes the rows of its contents, just as removing the
                ' element drops its children.
                FGTree.Rows(R).Node.RemoveNode()
            End If
        End If
        modFuncs.TreeChanged = True
        CheckGarbageImage()
    End Sub
    ''' <summary>
    ''' Removes every row below R that is deeper than R, which empties a node's contents while
    ''' keeping its own row. Row R + 1 is always the one checked, because each removal shifts the
    ''' next row up. For example, with the bin at row 5 and items in rows 6 to 9, row 6 is removed
    ''' four times.
    ''' </summary>
    Private Sub DelChildRows(ByVal R As Integer)
        If FGTree.Rows(R).Node.Children = 0 Then Exit Sub
        Dim x As Integer
        For x = R + 1 To FGTree.Rows.Count - 1
            If FGTree.Rows(R + 1).Node.Level > FGTree.Rows(R).Node.Level Then
                FGTree.Rows.Remove(R + 1)
            Else
                Exit Sub
            End If
        Next x
    End Sub


    Private Sub cmDelete1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmDelete1.Click
        mnuDelete_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Moves the selected binned item back to the top level. Its element goes right after LASTID
    ''' under ROOT, and its node becomes a child of the root, which the code then takes to be row 1.
    ''' The tree node is moved even when its key can't be resolved.
    ''' </summary>
    Private Sub cmRestore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmRestore.Click
        Dim xNode, xSrc As XmlElement
        Dim Key As String = FGTree.Rows(FGTree.Row).UserData
        If IsItemKeyOk(Key, , xSrc) Then
            xNode = xSrc.ParentNode.RemoveChild(xSrc)
            xmlDoc.GetElementsByTagName("ROOT")(0).InsertAfter(xNode, xmlDoc.GetElementsByTagName("ROOT")(0).FirstChild)
        End If

        FGTree.Rows(FGTree.Row).Node.Move(NodeMoveEnum.ChildOf, FGTree.Rows(0).Node)
        FGTree.Rows(1).Node.Select()
        FGTree.Rows(1).Node.EnsureVisible()
        modFuncs.TreeChanged = True
        CheckGarbageImage()

    End Sub

    ''' <summary>
    ''' Asks for confirmation, then deletes every bin row and every child of the GARBAGE element,
    ''' leaving the empty bin in place. Nothing happens when the bin has no children.
    ''' </summary>
    Private Sub cmEmpty_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmEmpty.Click


        Dim children As Integer = FGTree.Rows(0).Node.GetNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild).Children
        If children = 0 Then Exit Sub
        If MsgBox("Are you sure you want to delete these items?", vbYesNo + vbExclamation) = vbNo Then Exit Sub

        FGTree.Redraw = False
        DelChildRows(FGTree.Rows(0).Node.GetNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild).Row.Index)
        ' RemoveAll clears GARBAGE's children, and its attributes too, but keeps the element
        ' itself.
        xmlDoc.GetElementsByTagName("ROOT")(0).LastChild.RemoveAll()
        CheckGarbageImage()
        modFuncs.TreeChanged = True
        FGTree.Redraw = True

    End Sub

    Private Sub cmDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmDetails.Click
        mnuDetails_Click(sender, e)
    End Sub

    Private Sub cmAddFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmAddFolder.Click
        mnuNewFld_Click(sender, e)
    End Sub

    Private Sub cmAddRecord_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmAddRecord.Click
        mnuNewRec_Click(sender, e)
    End Sub

    Private Sub cmRename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        mnuRename_Click(sender, e)
    End Sub

    Private Sub cmDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        mnuDelete_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Duplicates the selected item, selects the copy, collapses it and marks the tree changed. Its
    ''' parent is collapsed and then expanded.
    ''' </summary>
    Private Sub mnuDuplicate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDuplicate.Click
        With FGTree
            Dim iRow As Integer = DuplicateTreeItem(.Row)
            .Rows.Item(iRow).Node.GetNode(C1.Win.C1FlexGrid.NodeTypeEnum.Parent).Collapsed = True
            .Rows.Item(iRow).Node.GetNode(C1.Win.C1FlexGrid.NodeTypeEnum.Parent).Expanded = True
            .Rows.Item(iRow).Node.Collapsed = True
            .Redraw = True
            .Refresh()
            .Select(iRow, 1, True)
            .Focus()
            modFuncs.TreeChanged = True
        End With
    End Sub
    ''' <summary>
    ''' Copies row R, with its contents, as "Copy of" plus the name, placed right after the
    ''' original's subtree. Example: an original at row 4 with children at rows 5 and 6. The copy is
    ''' inserted at 4, pushing the original to 5; moving it down puts the original back at 4 and the
    ''' copy at 7. CopyNodes then adds rows 8 and 9, and the function returns 7.
    ''' </summary>
    Private Function DuplicateTreeItem(ByVal R As Integer) As Integer

        Dim NewKey As String = GetTreeItemID()
        Dim iKey As String = FGTree.Rows(R).UserData
        Dim Caption As String = "Copy of " & FGTree.Item(R, 1)
        Dim y, x As Integer
        FGTree.Redraw = False
        ' AddTreeItem selects the new row, so FGTree.Row refers to the copy from here on.
        AddTreeItem(NewKey, Caption, FGTree.Rows(FGTree.Row).Node.Image, FGTree.Row, FGTree.Rows(FGTree.Row).Node.Level, FGTree.Item(FGTree.Row, 0))
        FGTree.Rows(FGTree.Row).Node.Move(NodeMoveEnum.Down)
        y = FGTree.Row
        ' Rows(R) is the original again, and its next sibling is the copy that receives the child
        ' rows.
        CopyNodes(FGTree.Rows(R).Node, FGTree.Rows(R).Node.GetNode(NodeTypeEnum.NextSibling))
        FGTree.Redraw = True

        'Fill Xml
        Dim xNode, xNew As XmlElement
        ' The cloned element keeps the original's fields and nested items but gets the new IID and
        ' NAME. It is inserted right after the original.
        If IsItemKeyOk(iKey, , xNode) Then
            xNew = xNode.CloneNode(True)
            xNew.GetElementsByTagName("IID")(0).InnerText = NewKey
            xNew.GetElementsByTagName("NAME")(0).InnerText = Caption
            xNode.ParentNode.InsertAfter(xNew, xNode)
            ' Nested IIDs in the clone are renumbered from the copy's rows, assuming document
            ' order matches row order. In the example, the clone's IID 1 takes row 8's key and IID
            ' 2 takes row 9's key.
            For x = 1 To xNew.GetElementsByTagName("IID").Count - 1
                xNew.GetElementsByTagName("IID")(x).InnerText = FGTree.Rows(y + x).UserData
            Next
        End If
        DuplicateTreeItem = y
    End Function

    ''' <summary>
    ''' Copies every row below FromNode that is deeper than it to the same offset below ToNode, with
    ''' a new key, caption, image, level and type. For example, FromNode 4 and ToNode 7 send row 5
    ''' to 8 and row 6 to 9. ToNode lies below the source rows, so the inserts don't shift them.
    ''' </summary>
    Private Sub CopyNodes(ByVal FromNode As C1.Win.C1FlexGrid.Node, ByVal ToNode As C1.Win.C1FlexGrid.Node)
        Dim x As Integer
        For x = FromNode.Row.Index + 1 To FGTree.Rows.Count
            If FGTree.Rows(x).Node.Level > FromNode.Level Then
                Dim Key As String = GetTreeItemID()
                AddTreeItem(Key, FGTree.Item(x, 1), FGTree.GetCellImage(x, 1), ToNode.Row.Index + (x - FromNode.Row.Index), FGTree.Rows(x).Node.Level, FGTree.Item(x, 0))
            Else
                Exit For
            End If
        Next x

    End Sub


    Private Sub mnuFMngr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFMngr.Click
        ShowManager(True)
    End Sub
    ''' <summary>
    ''' Opens the template manager in folder or record mode after checking access. It creates the
    ''' form once and resets its mode on each call.
    ''' </summary>
    Private Sub ShowManager(Optional ByVal folder As Boolean = True)
        If Not modReg.AccessGranted() Then
            MsgBox("Trial period has expired." & vbCrLf & _
                "File Saving - Disabled." & vbCrLf & _
                "Data Exporting - Disabled." & vbCrLf & _
                "Password Generating - Disabled." & vbCrLf & _
                "Templates Managing - Disabled." & vbCrLf & _
                "Select Help->Registration item for registration information.", MsgBoxStyle.Information)
            Exit Sub
        End If
        If fManager Is Nothing Then fManager = New frmManager(Me)
        If folder = True Then
            fManager.FolderMngr = True
        Else
            fManager.FolderMngr = False
        End If
        ShowForm(fManager, Me)
        fManager.PreLoad()
    End Sub

    Private Sub mnuRMngr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRMngr.Click
        ShowManager(False)
    End Sub

    ''' <summary>
    ''' A reused instance is pointed back at this form, so its result reaches this
    ''' DialogResultCallback.
    ''' </summary>
    Private Sub mnuReg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuReg.Click
        If fReg Is Nothing Then
            fReg = New frmReg(Me)
        Else
            fReg.myParent = Me
        End If

        ShowForm(fReg, Me)
    End Sub

    Private Sub mnuHomePage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuHomePage.Click
        modFuncs.OpenUrl("www.vaultapp.example")
        FGTree.Focus()
    End Sub

    Private Sub mnuHelpT_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuHelpT.Click
        OpenUrl(AppPath & "\help.htm")
        FGTree.Focus()
    End Sub

    Private Sub mnuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbout.Click
        If fAbout Is Nothing Then fAbout = New frmAbout(Me)
        ShowForm(fAbout, Me)
        fAbout.PreLoad()
    End Sub
    ''' <summary>
    ''' Opens the password form in Change mode. Its callback does nothing more here, because
    ''' ExportPending stays False.
    ''' </summary>
    Private Sub mnuChgPwd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChgPwd.Click
        If fNewPwd Is Nothing Then
            fNewPwd = New frmNewPwd(Me)
        Else
            fNewPwd.myParent = Me
        End If

        fNewPwd.Mode = "Change"
        ShowForm(fNewPwd, Me)
        fNewPwd.PreLoad()
    End Sub

    Private Sub mnuPwdGen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPwdGen.Click
        If Not modReg.AccessGranted() Then
            MsgBox("Trial period has expired." & vbCrLf & _
                "File Saving - Disabled." & vbCrLf & _
                "Data Exporting - Disabled." & vbCrLf & _
                "Password Generating - Disabled." & vbCrLf & _
                "Templates Managing - Disabled." & vbCrLf & _
                "Select Help->Registration item for registration information.", MsgBoxStyle.Information)
            Exit Sub
        End If
        If fPwdGen Is Nothing Then
            fPwdGen = New frmPwdGen(Me)
        Else
            fPwdGen.myParent = Me
        End If
        fPwdGen.cmdPaste.Visible = False
        ShowForm(fPwdGen, Me)
        fPwdGen.PreLoad()
    End Sub

    Private Sub mnuExportAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExportAll.Click
        ExportData(True)
    End Sub

    ''' <summary>
    ''' Asks for the password of an encrypted export by showing the password form in NEW mode.
    ''' DialogResultCallback finishes the export on success.
    ''' </summary>
    Private Sub GetExportPwd()
        If fNewPwd Is Nothing Then
            fNewPwd = New frmNewPwd(Me)
        Else
            fNewPwd.myParent = Me
        End If

        With fNewPwd
            .Mode = "NEW"
            ShowForm(fNewPwd, Me)
            .PreLoad()
        End With
    End Sub

    Private Sub ExportData(ByVal ExportAll As Boolean)

        If Not modReg.AccessGranted() Then
            MsgBox("Trial period has expired." & vbCrLf & _
                "File Saving - Disabled." & vbCrLf & _
                "Data Exporting - Disabled." & vbCrLf & _
                "Password Generating - Disabled." & vbCrLf & _
                "Templates Managing - Disabled." & vbCrLf & _
                "Select Help->Registration item for registration information.", MsgBoxStyle.Information)
            Exit Sub
        End If

        With SFD
            .FileName = ""
            .Filter = "Password Saver Files (*.pss)|*.pss|Text (*.txt)|*.txt"
            ' The dialog starts with both the .pss and text filters offered.
            .FilterIndex = 0

            If .ShowDialog = Windows.Forms.DialogResult.Cancel Then Exit Sub

            ' FilterIndex is one-based: 1 is the .pss filter and 2 is text. An encrypted export
            ' needs a new password first, so the choice is held in ExportPending and ExpAll and
            ' finished in DialogResultCallback.
            If .FilterIndex = 1 Then

                ExportPending = True
                ExpAll = ExportAll
                GetExportPwd()
            Else
                ExportProcess(True, ExportAll)
            End If

        End With

    End Sub

    ''' <summary>
    ''' Whether the pending encrypted export covers the whole document; it carries the choice from
    ''' ExportData to DialogResultCallback.
    ''' </summary>
    Dim ExpAll As Boolean

    ''' <summary>
    ''' Builds the export data and writes it to the file chosen in SFD, as text or encrypted. The
    ''' file name is read from SFD here, so for an encrypted export the dialog must not be reused
    ''' before the password callback runs.
    ''' </summary>
    Private Sub ExportProcess(ByVal ToTxt As Boolean, ByVal AllData As Boolean)

        ExportPending = False

        Dim xData, RecID As String
        Dim xNode As XmlElement
        If AllData Then
            xData = xmlDoc.OuterXml
        Else
            RecID = FGTree.Rows(FGTree.Row).UserData
            If IsItemKeyOk(RecID, , xNode) Then
                ' A single item is wrapped in ROOT, with LASTID and an empty bin, as a file is.
                xData = "<ROOT>" & xmlDoc.GetElementsByTagName("LASTID")(0).OuterXml & xNode.OuterXml & "<GARBAGE /></ROOT>"
            End If
        End If

        ' When the selected key can't be resolved, xData is still Nothing when it is written.
        If ToTxt Then
            FormatAndWriteFile(SFD.FileName, xData)
        Else
            EncryptData(SFD.FileName, xData)
        End If
    End Sub

    ''' <summary>
    ''' Turns the exported XML into plain text. It removes the IID, ICON, ID, TYPE and LASTID
    ''' elements from a copy, strips the remaining tags, and turns opening tags into line breaks and
    ''' separators. For example,
    ''' &lt;FIELD&gt;&lt;NAME&gt;Password&lt;/NAME&gt;&lt;VALUE&gt;abc&lt;/VALUE&gt;&lt;/FIELD&gt;
    ''' becomes a new line reading "Password: abc", and each folder starts after a dashed line.
    ''' </summary>
    Private Sub FormatAndWriteFile(ByVal FileName As String, ByVal xData As String)
        Dim xNode As XmlElement

        ' Works on a copy of the exported data, so stripping elements leaves the live document
        ' untouched.
        Dim xmlDoc2 As New XmlDocument
        xmlDoc2.LoadXml(xData)

        Dim txt As String
        With xmlDoc2
            ' Each loop always removes the first remaining match, because the list changes as
            ' nodes are removed.
            Do While .GetElementsByTagName("IID").Count > 0
                xNode = .GetElementsByTagName("IID")(0)
                xNode.ParentNode.RemoveChild(xNode)
            Loop
            Do While .GetElementsByTagName("ICON").Count > 0
                xNode = .GetElementsByTagName("ICON")(0)
                xNode.ParentNode.RemoveChild(xNode)
            Loop
            Do While .GetElementsByTagName("ID").Count > 0
                xNode = .GetElementsByTagName("ID")(0)
                xNode.ParentNode.RemoveChild(xNode)
            Loop
            Do While .GetElementsByTagName("TYPE").Count > 0
                xNode = .GetElementsByTagName("TYPE")(0)
                xNode.ParentNode.RemoveChild(xNode)
            Loop
            Do While .GetElementsByTagName("LASTID").Count > 0
                xNode = .GetElementsByTagName("LASTID")(0)
                xNode.ParentNode.RemoveChild(xNode)
            Loop

            ' The closing and NAME tags vanish, so each name is directly followed by its value
            ' marker or its next line.
            txt = Replace(.OuterXml, "<ROOT>", "")
            txt = Replace(txt, "</ROOT>", "")
            txt = Replace(txt, "<RECORDS>", "")
            txt = Replace(txt, "</RECORDS>", "")
            txt = Replace(txt, "<RECORDS/>", "")
            txt = Replace(txt, "</FOLDER>", "")
            txt = Replace(txt, "</RECORD>", "")
            txt = Replace(txt, "<NAME>", "")
            txt = Replace(txt, "</NAME>", "")
            txt = Replace(txt, "<ID>", "")
            txt = Replace(txt, "</ID>", "")
            txt = Replace(txt, "<FIELDS>", "")
            txt = Replace(txt, "</FIELDS>", "")
            txt = Replace(txt, "</FIELD>", "")
            txt = Replace(txt, "</VALUE>", "")
            txt = Replace(txt, "<TYPE>", "")
            txt = Replace(txt, "</TYPE>", "")
            txt = Replace(txt, "<GARBAGE></GARBAGE>", "")
            txt = Replace(txt, "</GARBAGE>", "")
            txt = Replace(txt, "<GARBAGE/>", "")
            txt = Replace(txt, "<GARBAGE />", "")


            ' An empty bin, self-closed or emptied, is removed above, so only a non-empty bin adds
            ' the "Recycle Bin:" heading.
            txt = Replace(txt, "<GARBAGE>", vbCrLf & "---------------" & vbCrLf & "Recycle Bin:")
            txt = Replace(txt, "<FOLDER>", vbCrLf & "---------------" & vbCrLf)
            txt = Replace(txt, "<RECORD>", vbCrLf)
            txt = Replace(txt, "<FIELD>", vbCrLf)
            txt = Replace(txt, "<VALUE>", ": ")
            ' Names and values are written as typed, not as the XML escapes them.
            txt = System.Net.WebUtility.HtmlDecode(txt)
        End With
        WriteTextFile(FileName, txt, False)
    End Sub
    ''' <summary>
    ''' Saves under a new name after checking access. The ShowCryptoSaveAs setting (1 by default)
    ''' routes through the encryption choice form, whose callback calls SaveTree; otherwise it saves
    ''' at once. SaveAs stays set until SaveTree runs.
    ''' </summary>
    Private Sub mnuSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSaveAs.Click
        If Not modReg.AccessGranted() Then
            MsgBox("Trial period has expired." & vbCrLf & _
                "File Saving - Disabled." & vbCrLf & _
                "Data Exporting - Disabled." & vbCrLf & _
                "Password Generating - Disabled." & vbCrLf & _
                "Templates Managing - Disabled." & vbCrLf & _
                "Select Help->Registration item for registration information.", MsgBoxStyle.Information)
            Exit Sub
        End If
        SaveAs = True
        If g_cSettings("ShowCryptoSaveAs", 1).Value Then
            If fSelectCrypt Is Nothing Then
                fSelectCrypt = New frmSelectCrypt(Me)
            Else
                fSelectCrypt.myParent = Me
            End If
            ShowForm(fSelectCrypt, Me)
            fSelectCrypt.PreLoad()
        Else
            SaveTree()
            On Error Resume Next
            IP.CheckCtrlBounds(True)
        End If
    End Sub

    Private Sub mnuOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOptions.Click
        If fOptions Is Nothing Then fOptions = New frmOptions(Me)
        ShowForm(fOptions, Me)
        fOptions.PreLoad()
    End Sub

    Private Sub cmExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmExport.Click
        ExportData(False)
    End Sub

    Private Sub cmDuplicate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        mnuDuplicate_Click(sender, e)
    End Sub

    Private Sub cmEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        mnuEdit_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Opens the record editor for record rows and the folder editor for every other row.
    ''' </summary>
    Private Sub mnuEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEdit.Click
        Dim Key As String = FGTree.Rows(FGTree.Row).UserData
        If FGTree.Item(FGTree.Row, 0) = "RECORD" Then
            EditRecord(Key)
        Else
            EditFolder(Key)
        End If
    End Sub

    ''' <summary>
    ''' Stores the folder's element in xNode and opens the folder template form in EDITFOLDER mode
    ''' with the current icon and name. The callback applies the shared ItemName and IconFile
    ''' values.
    ''' </summary>
    Private Sub EditFolder(ByVal ID As String)
        If IsItemKeyOk(ID, , xNode) Then

            If fAddFolderTemplate Is Nothing Then
                fAddFolderTemplate = New frmAddFolderTemplate(Me)
            Else
                fAddFolderTemplate.myParent = Me
            End If
            With fAddFolderTemplate
                .Mode = "EDITFOLDER"
                .CurrIcon = xNode.GetElementsByTagName("ICON")(0).InnerText
                .DefIcon = "Folder"
                .txtFolderName.Text = FGTree.Item(FGTree.Row, 1)
                ShowForm(fAddFolderTemplate, Me)
                .PreLoad()
            End With
        End If
    End Sub

    ''' <summary>
    ''' Stores the record's element in xNode and hands its direct FIELDS and ICON children to the
    ''' record template form in EDITRECORD mode. The callback replaces FIELDS with the edited copy.
    ''' </summary>
    Private Sub EditRecord(ByVal ID As String)
        If IsItemKeyOk(ID, , xNode) Then

            If fAddRecordTemplate Is Nothing Then
                fAddRecordTemplate = New frmAddRecordTemplate(Me)
            Else
                fAddRecordTemplate.myParent = Me
            End If

            With fAddRecordTemplate
                .CurrFields = xNode.Item("FIELDS")
                .Mode = "EDITRECORD"
                .CurrIcon = xNode.Item("ICON").InnerText
                .txtRecName.Text = FGTree.Item(FGTree.Row, 1)
                ShowForm(fAddRecordTemplate, Me)
                .PreLoad()
            End With
        End If
    End Sub

    Private Sub mnuFileInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileInfo.Click
        If fFileInfo Is Nothing Then fFileInfo = New frmFileInfo(Me)
        ShowForm(fFileInfo, Me)
        fFileInfo.PreLoad()
    End Sub

    Private Sub mnuFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFind.Click
        If fFind Is Nothing Then fFind = New frmFind(Me)
        ShowForm(fFind, Me)
        fFind.PreLoad()
    End Sub
#End Region

    ''' <summary>
    ''' Handles left-button presses before they reach the grid. When locked, it shows the login form
    ''' and returns False. Otherwise it cancels any drag state and records either the editor's text
    ''' selection or the pressed row. Other messages are left alone and return True.
    ''' </summary>
    Private Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean Implements IMessageFilter.PreFilterMessage
        Dim txtEditor As TextBox = FGTree.Editor
        If Not txtEditor Is Nothing Then
            If txtEditor.Focused Then
                ' The editor's selection is saved to the shared SelStart and SelLength values
                ' before the press can change it; an empty selection saves a length of 0.
                If m.Msg = WM_LBUTTONDOWN Then
                    If PSLocked Then
                        If Not CheckUnlocked(Me) Then Return False
                    Else
                        CheckUnlocked(Me)
                        g_DragInfo.bDragging = False
                        g_DragInfo.bCheckDrag = False
                        If txtEditor.SelectedText <> "" Then
                            SelStart = txtEditor.SelectionStart
                            SelLength = txtEditor.SelectionLength
                        Else
                            SelLength = 0
                        End If
                    End If
                End If
            End If
        Else
            If m.Msg = WM_LBUTTONDOWN Then
                If PSLocked Then
                    If Not CheckUnlocked(Me) Then Return False
                Else
                    CheckUnlocked(Me)
                    g_DragInfo.bDragging = False
                    g_DragInfo.bCheckDrag = False
                    ' curRow takes the row that modFuncs.ForceSelRow returns for the press point
                    ' Y, X, which MouseDown and Click then compare against FGTree.Row.
                    curRow = modFuncs.ForceSelRow(Me, FGTree, Y, X)
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Each new cell editor gets the shared text context menu, which is pointed at that editor.
    ''' </summary>
    Private Sub FGTree_SetupEditor(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles FGTree.SetupEditor
        Dim txtEditor As TextBox = FGTree.Editor
        If Not txtEditor Is Nothing Then
            cmTextPopup.Textbox = txtEditor
            txtEditor.ContextMenu = cmTextPopup
        End If

    End Sub

    ''' <summary>
    ''' Setting curRow to -1 stops the press that opened this menu from also counting as a repeat
    ''' click or drag start.
    ''' </summary>
    Private Sub cmBinItemPopup_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmBinItemPopup.Popup
        curRow = -1
    End Sub

    Private Sub cmPopup_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmPopup.Popup
        curRow = -1

    End Sub

    ''' <summary>
    ''' While locked, no node may collapse.
    ''' </summary>
    Private Sub FGTree_BeforeCollapse(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles FGTree.BeforeCollapse
        If PSLocked Then e.Cancel = True
    End Sub

#Region "Lock PS Button"

    ''' <summary>
    ''' The lock button at index 0 saves the selected row, collapses the root to hide every item,
    ''' adds " - Locked" to the root caption and disables itself until UnlockPS.
    ''' </summary>
    Private Sub Tb_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles Tb.ButtonClick
        Dim t As Integer = Tb.Buttons.IndexOf(e.Button)
        If t = 0 Then
            LastSelectedRow = FGTree.Row
            ' The collapse happens before PSLocked is set, because BeforeCollapse would cancel it
            ' once the lock flag is on.
            FGTree.Rows(0).Node.Collapsed = True
            FGTree.Item(0, 1) &= " - Locked"
            tbLock.Enabled = False
            PSLocked = True
        End If

    End Sub
#End Region

#Region "Modeless Dialogs Callback"
    ''' <summary>
    ''' Receives this form's own OK or Cancel result when it closes or hides.
    ''' </summary>
    Private myParent As IModelessDialogCallback


    ''' <summary>
    ''' Finishes whatever action the returning modeless form started, chosen by which form it is,
    ''' then shows this form again and refits the tree. A Cancel from any of these forms closes this
    ''' form instead.
    ''' </summary>
    Public Sub DialogResultCallback(ByVal result As System.Windows.Forms.DialogResult, ByVal frm As System.Windows.Forms.Form) Implements IModelessDialogCallback.DialogResultCallback
        If result = Windows.Forms.DialogResult.Cancel Then Me.Close() : Exit Sub

        Select Case True
            Case frm Is fDetails
                ' The edited FIELDS replaces the record's FIELDS element in xNode, which
                ' ShowDetails set. RecItem is cleared so a stale copy isn't reused.
                xNode.ReplaceChild(fDetails.RecItem, xNode.Item("FIELDS"))
                fDetails.RecItem = Nothing
                ReloadXmlDoc()
            Case frm Is fSelectNew
                Dim Nm As String = fSelectNew.txtNew.Text
                If Nm <> "" Then
                    ' A new record goes straight to its details form, using the row that Add
                    ' selected; Exit Sub skips the show and refit below.
                    Add(fSelectNew.Mode, Nm, fSelectNew.xmlType)
                    ReloadXmlDoc()
                    If StrComp(fSelectNew.Mode, "RECORD") = 0 Then
                        ShowDetails()
                        Exit Sub
                    End If

                End If

            Case frm Is fNewPwd
                If fNewPwd.LoginSucceeded Then
                    ' ExportPending is set only by ExportData's encrypted branch, so a Change
                    ' Password dialog does not trigger an export.
                    If ExportPending Then
                        ExportProcess(False, ExpAll)
                    End If
                End If
                ' An export whose password dialog did not succeed is dropped.
                ExportPending = False
            Case frm Is fSelectCrypt

                SaveTree()
            Case frm Is fLogin
                If fLogin.LoginSucceeded Then
                    UnlockPS()
                End If
            ' The found key is searched from the bottom row up; the first matching row is selected
            ' and scrolled into view.
            Case frm Is fFind
                If fFind.FoundedItemKey <> "" Then
                    Dim x As Integer
                    For x = FGTree.Rows.Count - 1 To 1 Step -1
                        If FGTree.Rows(x).UserData = fFind.FoundedItemKey Then
                            FGTree.Rows(x).Node.Select()
                            FGTree.Rows(x).Node.EnsureVisible()
                            Exit For
                        End If
                    Next
                End If
            Case frm Is fAddFolderTemplate
                ' ItemName and IconFile are cleared after use, so a later callback with empty
                ' values changes nothing.
                If ItemName <> "" And IconFile <> "" Then
                    FGTree.Item(FGTree.Row, 1) = ItemName
                    FGTree.SetCellImage(FGTree.Row, 1, modFuncs.GetIconFromFile(IconFile, "folder"))
                    xNode.GetElementsByTagName("ICON")(0).InnerText = IconFile
                    xNode.GetElementsByTagName("NAME")(0).InnerText = ItemName
                    ReloadXmlDoc()
                    TreeChanged = True
                    ItemName = ""
                    IconFile = ""
                End If


            Case frm Is fAddRecordTemplate
                ' Only applied when the editor returned a FIELDS element, which replaces the
                ' record's own FIELDS before being cleared from the form.
                If ItemName <> "" And IconFile <> "" And (fAddRecordTemplate.CurrFields Is Nothing = False) Then
                    FGTree.Item(FGTree.Row, 1) = ItemName
                    FGTree.SetCellImage(FGTree.Row, 1, modFuncs.GetIconFromFile(IconFile, "record"))
                    xNode.Item("ICON").InnerText = IconFile
                    xNode.Item("NAME").InnerText = ItemName
                    xNode.ReplaceChild(fAddRecordTemplate.CurrFields, xNode.Item("FIELDS"))
                    fAddRecordTemplate.CurrFields = Nothing
                    ReloadXmlDoc()
                    ItemName = ""
                    IconFile = ""
                    TreeChanged = True
                End If
        End Select

        ' Shows this form again, with errors from the bounds check ignored.
        Me.Show()
        FGTree.AutoSizeCol(1)

        On Error Resume Next
        IP.CheckCtrlBounds(True)

    End Sub
    ''' <summary>
    ''' Re-parses the document from its own XML into a new XmlDocument. Element references taken
    ''' earlier still point into the old document, so they must be looked up again through
    ''' IsItemKeyOk.
    ''' </summary>
    Private Sub ReloadXmlDoc()
        Dim s As String = xmlDoc.OuterXml
        xmlDoc = New XmlDocument
        xmlDoc.LoadXml(s)

    End Sub

    ''' <summary>
    ''' Returns True when not locked. When locked it shows the login form with the file's short name
    ''' and returns False; a successful login later unlocks through DialogResultCallback and
    ''' UnlockPS.
    ''' </summary>
    Private Function CheckUnlocked(ByVal frm As Form) As Boolean
        If PSLocked = True Then
            If fLogin Is Nothing Then
                fLogin = New frmLogin(Me)
            Else
                fLogin.myParent = Me
            End If
            With fLogin
                .FileName = modFuncs.ShortFileName(OpenedFile)
                ShowForm(fLogin, Me)
                .PreLoad()
            End With
            Return False
        Else
            Return True
        End If


    End Function

#End Region

    ''' <summary>
    ''' Keeps the progress bar as wide as the screen less its left margin on both sides.
    ''' </summary>
    Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        With PB
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With

    End Sub
End Class
