' Builds a modeless chooser for a new item's name and template, creating all its controls in code.
' The caller sets Mode, then calls PreLoad, which fills the grid with a plain entry plus the
' templates from one of two XML documents. Picking a row copies its caption into the name box.
' Closing the form while it is active cancels the close, stores the chosen row's XmlElement in
' xmlType, empties the grid, reports OK to the parent and hides the form so it can be shown again.
' Closing it while it is inactive reports Cancel instead.
Imports System.ComponentModel
Imports System.Xml

Public Class frmSelectNew
    Implements IMessageFilter

    ''' <summary>
    ''' Receives both the Cancel and the OK results through DialogResultCallback, with this form
    ''' passed as the sender.
    ''' </summary>
    Private myParent As IModelessDialogCallback

    Public Sub New(ByVal parent As IModelessDialogCallback)
        MyBase.New()

        myParent = parent
        Me.lblDescr = New System.Windows.Forms.Label()
        Me.lblDescr.Parent = Me : Me.lblDescr.Font = New System.Drawing.Font("Tahoma", 9, System.Drawing.FontStyle.Bold)
        ' Layout assumes a 240-pixel-wide form with 8-pixel margins; frmSelectNew_Resize later
        ' recomputes every width from the screen width.
        Me.lblDescr.Bounds = New Rectangle(8, 8, 224, 16)
        Me.pnlDescr = New System.Windows.Forms.Panel()
        Me.pnlDescr.Parent = Me : Me.pnlDescr.BackColor = SystemColors.ControlText
        Me.pnlDescr.Bounds = New Rectangle(0, 24, 240, 1)
        Me.lblNew = New System.Windows.Forms.Label()
        Me.lblNew.Parent = Me
        Me.lblNew.Bounds = New Rectangle(8, 32, 224, 16)
        Me.lblNew.Text = "New item name:"
        txtNew = New System.Windows.Forms.TextBox()
        Me.txtNew.Parent = Me
        Me.txtNew.Bounds = New Rectangle(8, 48, 224, 22)
        ' The menu is attached here, but PreLoad binds it to this text box each time the form is
        ' prepared.
        Me.txtNew.ContextMenu = cmTextPopup
        fgList = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me.fgList.Parent = Me
        Me.fgList.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.fgList.AllowEditing = False
        Me.fgList.AllowResizing = C1.Win.C1FlexGrid.AllowResizingEnum.None
        Me.fgList.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.fgList.AutoResize = False : Me.fgList.BackColor = SystemColors.Window
        Me.fgList.Cols.Count = 2 : Me.fgList.Cols.Fixed = 0 : Me.fgList.Font = New Font("Tahoma", 9, FontStyle.Regular)
        Me.fgList.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Never
        Me.fgList.KeyActionEnter = C1.Win.C1FlexGrid.KeyActionEnum.None
        Me.fgList.Location = New System.Drawing.Point(8, 80)
        ' Row 0 is kept as the "Templates:" heading, so list items always start at row 1.
        Me.fgList.Rows.Count = 1
        Me.fgList.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.fgList.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row
        Me.fgList.ShowSort = False
        Me.fgList.Size = New System.Drawing.Size(224, 176) : Me.fgList.Styles.Alternate.BackColor = SystemColors.ActiveCaptionText
        Me.fgList.Styles.Alternate.Border.Color = SystemColors.ActiveCaption
        Me.fgList.Styles.EmptyArea.BackColor = Color.Transparent : Me.fgList.Styles.EmptyArea.Border.Color = Color.Black
        Me.fgList.Styles.EmptyArea.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
        Me.fgList.Styles.Fixed.BackColor = SystemColors.Control : Me.fgList.Styles.Fixed.Border.Color = SystemColors.ControlDark
        Me.fgList.Styles.Fixed.ForeColor = SystemColors.ControlText
        Me.fgList.Styles.Focus.BackColor = SystemColors.ActiveCaption
        Me.fgList.Styles.Focus.Border.Color = Color.Black
        Me.fgList.Styles.Focus.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        Me.fgList.Styles.Focus.ForeColor = SystemColors.Info
        Me.fgList.Styles.Frozen.BackColor = Color.Beige
        Me.fgList.Styles.Frozen.Border.Color = Color.Black
        Me.fgList.Styles.Frozen.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        Me.fgList.Styles.Highlight.BackColor = SystemColors.Highlight
        Me.fgList.Styles.Highlight.Border.Color = SystemColors.ActiveCaption
        Me.fgList.Styles.Highlight.ForeColor = SystemColors.HighlightText
        Me.fgList.Styles.Normal.Border.Color = Color.Black
        Me.fgList.Styles.Normal.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        Me.fgList.Styles.Normal.Font = New System.Drawing.Font("Tahoma", 9, FontStyle.Regular)
        Me.fgList.Styles.Search.BackColor = SystemColors.Highlight
        Me.fgList.Styles.Search.Border.Color = Color.Black
        Me.fgList.Styles.Search.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        Me.fgList.Styles.Search.ForeColor = SystemColors.HighlightText
        Me.fgList.SupportInfo = "+wDWDnsEmgsSAbwOoAW4C+YAbg48BcgLnADqDhQEmwtfAd8OBgVgC1sB1g6NBQ=="
        ' Column 0 spans the whole grid and shows caption plus icon; column 1 is collapsed to zero
        ' width.
        fgList.Cols.DefaultSize = fgList.Width : fgList.Cols(1).Width = 0
        fgList.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Always
        fgList(0, 0) = "Templates:"
        MM = New MainMenu
        Me.Menu = MM
        ' Covers the rest of the constructor, so if creating IP fails, IP stays Nothing and the
        ' remaining setup still runs.
        On Error Resume Next
        IP = New IP(fgList)
        Me.MinimizeBox = False
        Me.Text = "Password Saver"
    End Sub

    ''' <summary>
    ''' Must run after Mode is set and while the grid holds only its heading row; Closing restores
    ''' that state, so repeated uses do not duplicate entries.
    ''' </summary>
    Public Sub PreLoad()
        cmTextPopup.Textbox = txtNew : txtNew.Text = ""
        ' Drawing is suspended while rows are added. Selecting row 1 afterwards picks the plain
        ' Folder or Record entry, and AfterSelChange copies its caption into txtNew.
        fgList.Redraw = False
        ' The comparison is exact, so any other value, including Nothing, produces the record
        ' list.
        If Mode = "FOLDER" Then
            lblDescr.Text = "New Folder"
            mApp.DoEvents()
            FillList(True)
        Else
            lblDescr.Text = "New Record"
            mApp.DoEvents()
            FillList(False)
        End If
        fgList.Redraw = True : fgList.Select(1, 0)
        On Error Resume Next
        txtNew.Focus()
    End Sub
    Public Mode As String
    Public xmlType As System.Xml.XmlElement
    ''' <summary>
    ''' The first row carries Nothing as UserData, marking the plain item. Each template element
    ''' needs NAME and ICON descendants, because Item(0) of an empty list is Nothing and reading its
    ''' InnerText would throw.
    ''' </summary>
    Private Sub FillList(ByVal Folders As Boolean)
        Dim _elem As System.Xml.XmlElement
        If Folders Then
            AddListItem(Nothing, "Folder", GetResImage("folder"))
            For Each _elem In XmlFT.GetElementsByTagName("FOLDERTEMPLATE")
                AddListItem(_elem, _elem.GetElementsByTagName("NAME").Item(0).InnerText, GetIconFromFile(_elem.GetElementsByTagName("ICON").Item(0).InnerText, "folder"))
            Next
        Else
            AddListItem(Nothing, "Record", GetResImage("record"))
            For Each _elem In XmlRT.GetElementsByTagName("RECORDTEMPLATE")
                AddListItem(_elem, _elem.GetElementsByTagName("NAME").Item(0).InnerText, GetIconFromFile(_elem.GetElementsByTagName("ICON").Item(0).InnerText, "record"))
            Next
        End If
    End Sub
    Private Sub AddListItem(ByVal xmlElem As XmlElement, ByVal Caption As String, ByVal img As Image)
        ' The row count is read before Add, so it becomes the new row's index; with only the
        ' heading present, Count 1 makes the new row 1.
        Dim _row As Integer = fgList.Rows.Count : fgList.Rows.Add()
        fgList(_row, 0) = Caption
        fgList.Rows(_row).UserData = xmlElem
        fgList.SetCellImage(_row, 0, img)
    End Sub

    ''' <summary>
    ''' FormActivated separates two cases. A close arriving while the form is not active is treated
    ''' as a cancel. A close while it is active is turned into the OK path and a hide.
    ''' </summary>
    Private Sub frmSelectNew_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Not FormActivated Then
            myParent.DialogResultCallback(DialogResult.Cancel, Me)
        Else
            e.Cancel = True
            If Me.txtNew.Text <> "" Then
                ' xmlType is the selected template element, or Nothing when the plain Folder or
                ' Record row is chosen. It is left unchanged when the name is blank.
                xmlType = fgList.Rows(fgList.Row).UserData
            Else
                MsgBox("Item Name is blank. New item will not be added", MsgBoxStyle.Information)
            End If
            ' Cutting the grid back to its heading row is what PreLoad relies on before refilling.
            fgList.Rows.Count = 1 : myParent.DialogResultCallback(DialogResult.OK, Me) : Me.Hide()
        End If
    End Sub
    ''' <summary>
    ''' Kept current by the Activated and Deactivate handlers below.
    ''' </summary>
    Private FormActivated As Boolean
    Private Sub frmSelectNew_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        FormActivated = False
    End Sub
    Private Sub frmSelectNew_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        FormActivated = True
        On Error Resume Next
        txtNew.Focus()
    End Sub
    Private IP As IP
    Private Sub txtNew_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNew.GotFocus
        ' Guards the case where IP was never created in the constructor.
        On Error Resume Next
        If Not IP.Enabled Then IP.Enabled = True
    End Sub

    Private Sub fgList_AfterSelChange(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles fgList.AfterSelChange
        ' Ignores selections on the heading row or with no column, and leaves the unselected style
        ' off when the previous row was the heading. The whole caption is selected so that typing
        ' replaces it.
        If e.NewRange.TopRow > 0 And e.NewRange.LeftCol > -1 Then
            txtNew.Text = fgList(e.NewRange.TopRow, e.NewRange.LeftCol) : txtNew.Select(0, txtNew.Text.Length)
            fgList.Rows(e.NewRange.TopRow).Style = fgList.Styles("Selected")
            If e.OldRange.TopRow > 0 Then fgList.Rows(e.OldRange.TopRow).Style = fgList.Styles("UnSelected")
        End If
    End Sub

    Private Sub fgList_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgList.Resize
        ' Keeps the current cell scrolled into view after a size change.
        With fgList : .Redraw = False : .ShowCell(.Row, .Col) : .Redraw = True : End With
    End Sub

    ''' <summary>
    ''' Acts only on left-button-down messages while txtNew has focus; all other messages pass
    ''' through without changing SelStart or SelLength.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean Implements IMessageFilter.PreFilterMessage
        With txtNew
            ' Tapping the focused box records any existing selection; SelLength 0 marks none.
            If .Focused AndAlso m.Msg = WM_LBUTTONDOWN Then
                If .SelectedText <> "" Then
                    SelStart = .SelectionStart : SelLength = .SelectionLength
                Else
                    SelLength = 0
                End If
            End If
        End With
        Return True
    End Function

    Private Sub frmSelectNew_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' Each width is the screen width minus twice the control's left margin. For example, a
        ' 240-pixel screen with Left 8 gives 224, while pnlDescr, at Left 0, spans the full 240.
        With lblDescr : .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2 : End With
        With pnlDescr : .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2 : End With
        With lblNew : .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2 : End With
        With txtNew : .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2 : End With
        With fgList : .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
            ' Column 0 is widened again so it still fills the resized grid.
            .Cols.DefaultSize = fgList.Width
        End With
    End Sub
End Class
