' Runs a modeless search dialog over the loaded XML document. It matches the typed text, ignoring
' case, against NAME elements and, when Fields is checked, VALUE elements, and lists each hit in a
' two-column grid. The constructor builds every control in code, and PreLoad resets the grid
' header and highlights the old search text before each showing. Closing while the form is active
' is turned into a hide: the selected row's IID goes into FoundedItemKey and OK is reported to the
' parent. Closing while inactive reports Cancel. PreFilterMessage saves the text box selection
' into modFuncs while txtFind has focus.
Option Strict Off
Option Explicit On
Imports System.Windows.Forms
Partial Public Class frmFind
    Implements IMessageFilter

	''' <summary>
	''' Receives OK or Cancel from Closing, along with this form, so it can read FoundedItemKey
	''' afterwards.
	''' </summary>
	Dim myParent As IModelessDialogCallback
    Dim IP As IP
	''' <summary>
	''' Updated only when a data row is selected at close; otherwise it keeps its previous value.
	''' </summary>
	Public FoundedItemKey As String = ""
	''' <summary>
	''' Set by Activated and cleared by Deactivate; Closing uses it to choose between reporting OK
	''' and hiding, or reporting Cancel.
	''' </summary>
	Dim FormActivated As Boolean
	''' <summary>
	''' Controls get fixed pixel bounds here; Resize later recomputes the widths of the label,
	''' divider and grid.
	''' </summary>
	Public Sub New(ByVal parent As IModelessDialogCallback)
        MyBase.New()
		myParent = parent

        lblDescr = New System.Windows.Forms.Label
        lblDescr.Parent = Me
        lblDescr.Font = New Font("Tahoma", 9, FontStyle.Bold)
        With lblDescr
            .Bounds = New System.Drawing.Rectangle(8, 8, 224, 16)
            .Text = "Find"
        End With

        ' A one-pixel-high panel under the caption serves as a divider line.
        pnlDescr = New System.Windows.Forms.Panel
        With pnlDescr
            .Parent = Me
            .BackColor = SystemColors.ControlText
            .Bounds = New Rectangle(0, 24, 240, 1)
        End With

        txtFind = New System.Windows.Forms.TextBox
        With txtFind
            .Parent = Me
            .Bounds = New System.Drawing.Rectangle(8, 32, 112, 22)
            .Text = ""
            .ContextMenu = cmTextPopup
        End With
        ' Find and Go start disabled. CheckButton enables Find, and cmdFind_Click enables Go only
        ' when the search found results.
        cmdFind = New System.Windows.Forms.Button
        With cmdFind
            .Parent = Me
            .Enabled = False
            .Bounds = New System.Drawing.Rectangle(128, 32, 48, 22)
            .Text = "Find"
        End With
        cmdGo = New System.Windows.Forms.Button
        With cmdGo
            .Parent = Me
            .Enabled = False
            .Bounds = New System.Drawing.Rectangle(184, 32, 48, 22)
            .Text = "Go to"
        End With
        ' All three type filters start checked, so the first search covers folders, records and
        ' fields.
        chkFolder = New System.Windows.Forms.CheckBox
        With chkFolder
            .Parent = Me
            .Checked = True
            .Bounds = New System.Drawing.Rectangle(8, 60, 64, 16)
            .Text = "Folders"
        End With
        chkRecord = New System.Windows.Forms.CheckBox
        With chkRecord
            .Parent = Me
            .Checked = True
            .Bounds = New System.Drawing.Rectangle(88, 60, 64, 16)
            .Text = "Records"
        End With
        chkField = New System.Windows.Forms.CheckBox
        With chkField
            .Parent = Me
            .Checked = True
            .Bounds = New System.Drawing.Rectangle(168, 60, 64, 16)
            .Text = "Fields"
        End With
        ' Column 0 holds the match type and column 1 the matched text. Row 0 is the header that
        ' PreLoad fills, so a Rows.Count of 1 means the result list is empty.
        fgList = New C1.Win.C1FlexGrid.C1FlexGrid
        fgList.Parent = Me
        fgList.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        fgList.AllowEditing = False
        fgList.AllowResizing = C1.Win.C1FlexGrid.AllowResizingEnum.None
        fgList.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        fgList.BackColor = System.Drawing.SystemColors.Window
        fgList.Cols.Count = 2
        fgList.Cols.Fixed = 0
        fgList.ExtendLastCol = True
        fgList.Font = New Font("Tahoma", 9.0!, FontStyle.Regular)
        fgList.KeyActionEnter = C1.Win.C1FlexGrid.KeyActionEnum.None
        fgList.Location = New System.Drawing.Point(8, 80)
        fgList.Rows.Count = 1
        fgList.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        fgList.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.ListBox
        fgList.ShowSort = False
        fgList.Size = New System.Drawing.Size(224, 176)
        fgList.Styles.Alternate.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        fgList.Styles.Alternate.Border.Color = System.Drawing.SystemColors.ActiveCaption
        fgList.Styles.EmptyArea.BackColor = System.Drawing.Color.Transparent
        fgList.Styles.EmptyArea.Border.Color = System.Drawing.Color.Black
        fgList.Styles.EmptyArea.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
        fgList.Styles.Fixed.BackColor = System.Drawing.SystemColors.Control
        fgList.Styles.Fixed.Border.Color = System.Drawing.SystemColors.ControlDark
        fgList.Styles.Fixed.ForeColor = System.Drawing.SystemColors.ControlText
        fgList.Styles.Focus.BackColor = System.Drawing.SystemColors.ActiveCaption
        fgList.Styles.Focus.Border.Color = System.Drawing.Color.Black
        fgList.Styles.Focus.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        fgList.Styles.Focus.ForeColor = System.Drawing.SystemColors.Info
        fgList.Styles.Frozen.BackColor = System.Drawing.Color.Beige
        fgList.Styles.Frozen.Border.Color = System.Drawing.Color.Black
        fgList.Styles.Frozen.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        fgList.Styles.Highlight.BackColor = System.Drawing.SystemColors.Highlight
        fgList.Styles.Highlight.Border.Color = System.Drawing.SystemColors.ActiveCaption
        fgList.Styles.Highlight.ForeColor = System.Drawing.SystemColors.HighlightText
        fgList.Styles.Normal.Border.Color = System.Drawing.Color.Black
        fgList.Styles.Normal.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        fgList.Styles.Normal.Font = New Font("Tahoma", 9.0!, FontStyle.Regular)
        fgList.Styles.Search.BackColor = System.Drawing.SystemColors.Highlight
        fgList.Styles.Search.Border.Color = System.Drawing.Color.Black
        fgList.Styles.Search.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Raised
        fgList.Styles.Search.ForeColor = System.Drawing.SystemColors.HighlightText
        fgList.SupportInfo = "+wDWDnsEmgsSAbwOoAW4C+YAbg48BcgLnADqDhQEmwtfAd8OBgVgC1sB1g6NBQ=="

        MM = New System.Windows.Forms.MainMenu
        Me.MinimizeBox = False
        Me.Menu = MM
        Me.Text = "Password Saver"
        ' Any error while creating IP is skipped, which leaves IP as Nothing; txtFind_GotFocus
        ' also uses Resume Next around IP.
        On Error Resume Next
        IP = New IP(fgList)

    End Sub

    Private Sub cmdFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFind.Click
        Dim xmlElem As System.Xml.XmlElement
        Dim strData As String

        ' Cutting the grid back to one row keeps the header and drops the previous results.
        fgList.Rows.Count = 1
        cmdGo.Enabled = False

        strData = txtFind.Text
        For Each xmlElem In xmlDoc.GetElementsByTagName("NAME")
            ' InStr returns 0 when there is no match, and Option Strict Off lets If treat that as
            ' False. Both sides are lowercased, so searching "ma" in "Email" gives 3, which counts
            ' as a hit.
            If InStr(LCase(xmlElem.InnerText), LCase(strData)) Then
                If xmlElem.ParentNode.Name = "FOLDER" And chkFolder.Checked = True Then
                    Call AddListItem(xmlElem.ParentNode, xmlElem.InnerText, "Folder")
                ElseIf xmlElem.ParentNode.Name = "RECORD" And chkRecord.Checked = True Then
                    Call AddListItem(xmlElem.ParentNode, xmlElem.InnerText, "Record")
                ElseIf xmlElem.ParentNode.Name = "FIELD" And chkField.Checked = True Then
                    ' A FIELD name hit is listed under the element two levels above the FIELD, so
                    ' that element's IID is stored, not the field's.
                    Call AddListItem(xmlElem.ParentNode.ParentNode.ParentNode, xmlElem.InnerText, "Field")
                End If
            End If
        Next
        If chkField.Checked Then
            ' VALUE hits are not checked for their parent's name; each one is keyed, like a FIELD
            ' name, to its great-grandparent.
            For Each xmlElem In xmlDoc.GetElementsByTagName("VALUE")
                If InStr(LCase(xmlElem.InnerText), LCase(strData)) Then
                    Call AddListItem(xmlElem.ParentNode.ParentNode.ParentNode, xmlElem.InnerText, "Field Value")
                End If
            Next
        End If
        ' For example, two hits leave Rows.Count at 3, so the first data row is selected and Go is
        ' enabled.
        If fgList.Rows.Count = 1 Then
            MsgBox("No items were found", MsgBoxStyle.Information)
            txtFind.Focus()
        Else
            fgList.Select(1, 1)
            cmdGo.Enabled = True
        End If
    End Sub
    Private Sub AddListItem(ByVal xmlElem As System.Xml.XmlElement, ByVal Caption As String, ByVal WhatFound As String)
        Dim IX As Integer
        ' IX is read before Add, so it equals the new row's zero-based index. With only the header
        ' present, IX is 1.
        IX = fgList.Rows.Count()
        fgList.Rows.Add()
        fgList.Item(IX, 0) = WhatFound
        ' LTrim changes only the displayed caption; matching has already been done on the
        ' untrimmed text.
        fgList.Item(IX, 1) = LTrim(Caption)
        ' Stores the text of the first IID descendant of xmlElem, in document order. If there is
        ' no IID descendant, the indexer returns Nothing and reading InnerText throws.
        fgList.Rows(IX).UserData = xmlElem.GetElementsByTagName("IID")(0).InnerText

    End Sub

    ''' <summary>
    ''' Shadows hides the base member of the same name. Selecting the old text lets new typing
    ''' replace it, and the context menu is pointed at txtFind before the grid is rebuilt.
    ''' </summary>
    Public Shadows Sub PreLoad()
        If txtFind.Text.Length <> 0 Then
            txtFind.Select(0, txtFind.Text.Length)
        End If
        cmdGo.Enabled = False
        cmTextPopup.Textbox = txtFind
        With fgList
            ' Redraw is turned off so the grid repaints only once, after the header and column
            ' widths are set.
            .Redraw = False
            .Rows.Count = 1
            .Cols.Count = 2
            .Cols.Item(0).Width = 70
            .ExtendLastCol = True
            fgList.Item(0, 0) = "Type"
            fgList.Item(0, 1) = "Founded Items"
            .Redraw = True
            On Error Resume Next
            txtFind.Focus()
            On Error GoTo 0
        End With
    End Sub

    Private Sub frmFind_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Closing while inactive, for example because another window is focused, reports Cancel
        ' and lets the form close for real.
        If FormActivated = False Then
            myParent.DialogResultCallback(System.Windows.Forms.DialogResult.Cancel, Me)
        Else
            ' The close is cancelled and the form is hidden, so the same instance can be shown
            ' again after PreLoad.
            e.Cancel = True
            ' Row 0 is the header and -1 means no selection, so only data rows give a key.
            If fgList.Row > 0 Then
                Me.FoundedItemKey = fgList.Rows.Item(fgList.Row).UserData
            End If
            myParent.DialogResultCallback(System.Windows.Forms.DialogResult.OK, Me)
            Me.Hide()
        End If
    End Sub

    Private Sub frmFind_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        FormActivated = True
        ' Focusing here raises GotFocus, which enables IP.
        txtFind.Focus()
    End Sub

    Private Sub frmFind_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        FormActivated = False
    End Sub

    Private Sub txtFind_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFind.GotFocus
        On Error Resume Next
        ' Resume Next also skips this check when IP was never created.
        If IP.Enabled = False Then
            IP.Enabled = True
        End If
    End Sub

    Private Sub txtFind_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtFind.TextChanged
        Call CheckButton()
    End Sub
    Private Sub chkFolder_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkFolder.CheckStateChanged
        Call CheckButton()

    End Sub
    ''' <summary>
    ''' Find is enabled only when there is text and at least one type is checked; for example, "abc"
    ''' with all three boxes cleared keeps it disabled.
    ''' </summary>
    Private Sub CheckButton()
        If txtFind.Text = "" Then
            cmdFind.Enabled = False
        Else
            If (chkField.Checked = False) And (chkFolder.Checked = False) And (chkRecord.Checked = False) Then
                cmdFind.Enabled = False
            Else
                cmdFind.Enabled = True
            End If
        End If
    End Sub

    Private Sub chkRecord_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkRecord.CheckStateChanged
        Call CheckButton()
    End Sub

    Private Sub chkField_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkField.CheckStateChanged
        Call CheckButton()
    End Sub

    Private Sub cmdGo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdGo.Click
        ' Because the form is active when Go is clicked, Closing turns this into OK, stores the
        ' key and hides the form.
        Me.Close()
    End Sub

    ''' <summary>
    ''' On a tap while txtFind has focus, its selection is copied to modFuncs before the tap can
    ''' clear it, and a tap with no selection resets the stored length to 0.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean Implements IMessageFilter.PreFilterMessage
        With txtFind
            If .Focused Then
                If m.Msg = WM_LBUTTONDOWN Then
                    If .SelectedText <> "" Then
                        modFuncs.SelStart = .SelectionStart
                        modFuncs.SelLength = .SelectionLength
                    Else
                        SelLength = 0
                    End If
                End If
            End If
        End With

        Return True
    End Function

    Private Sub frmFind_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        With lblDescr
            ' Each control gets the screen width minus equal margins on both sides. With Left at 8
            ' and a 240-pixel screen, the width is 224; the divider's Left of 0 makes it full
            ' width.
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
        With pnlDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
        With fgList
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With

    End Sub
End Class
