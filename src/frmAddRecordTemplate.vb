' Windows CE dialog that builds the field list of a record template, or edits the fields of a
' record, in a two-column grid of name and type. The caller sets Mode, CurrIcon and CurrFields,
' shows the form, then calls PreLoad, which fills the grid from the FIELD elements. Closing while
' active writes the grid back into CurrFields through StoreData, reports to myParent through
' DialogResultCallback and hides the form instead of disposing it. The icon button reuses the
' shared frmAddFolderTemplate in ICON mode, and that dialog reports back through this form's own
' DialogResultCallback.
Option Explicit On

Imports System.Windows.Forms
Imports Microsoft.WindowsCE.Forms
Imports System.ComponentModel
Imports C1.Win.C1FlexGrid
Imports System.Xml

Public Class frmAddRecordTemplate
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter, IModelessDialogCallback
    Public myParent As IModelessDialogCallback
    ''' <summary>
    ''' Checked against "NEW", "EDIT" and "EDITRECORD"; any other value gets no captions and no
    ''' loaded fields.
    ''' </summary>
    Public Mode As String
    Public CurrIcon As String
    ''' <summary>
    ''' FIELDS element read in the edit modes and rebuilt by StoreData; when it is Nothing,
    ''' StoreData creates a new one.
    ''' </summary>
    Public CurrFields As XmlElement
    ''' <summary>
    ''' Set by Activated and cleared by Deactivate; the Closing handler uses it to tell a user close
    ''' from any other close.
    ''' </summary>
    Dim FormActivated As Boolean
    Dim IP As IP
    Public Sub New(ByVal parent As IModelessDialogCallback)
        myParent = parent
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Mode, CurrIcon and CurrFields must be set before this call, because PrepareFields and the
    ''' icon lookup read them. On Error Resume Next skips any failing step and runs the rest.
    ''' </summary>
    Public Sub PreLoad()
        On Error Resume Next
        IP = New IP(fgList)
        cmTextPopup.Textbox = txtRecName
        PrepareFields()
        If Mode = "NEW" Then
            txtRecName.Text = ""
            lblDescr.Text = "New Record Template"
            lblRecName.Text = "Template Name:"
        ElseIf Mode = "EDIT" Then
            lblDescr.Text = "Edit Record Template"
            lblRecName.Text = "Template Name:"
        ElseIf Mode = "EDITRECORD" Then
            lblDescr.Text = "Edit Record"
            lblRecName.Text = "Record Name:"
        End If
        PB.Image = GetIconFromFile(CurrIcon, "RECORD")
        txtRecName.Focus()
    End Sub

    ''' <summary>
    ''' Keeps equal margins on both sides; for example, a 240-pixel-wide screen and a Left of 4 give
    ''' a width of 232.
    ''' </summary>
    Private Sub frmAddRecordTemplate_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        With lblDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
        With pnlDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
        With fgList
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
    End Sub

    ''' <summary>
    ''' The new row's index is the row count taken before Rows.Add, so with only the header present
    ''' it lands at row 1. Key goes into the row's UserData, which StoreData saves as the VALUE in
    ''' EDITRECORD mode.
    ''' </summary>
    Private Sub AddListItem(ByVal Key As String, ByVal Caption As String, ByVal Type As String)
        Dim CurrRow As Integer

        CurrRow = fgList.Rows.Count
        With fgList
            .Rows.Add()
            .Item(CurrRow, 0) = Caption
            .Item(CurrRow, 1) = Type
            .Rows(CurrRow).UserData = Key
            .Select(CurrRow, 0, True)
        End With
    End Sub

    ''' <summary>
    ''' Resets the grid to the header row alone before loading, so repeated PreLoad calls never
    ''' stack rows. Column 1 edits through a drop-down list of the four field types.
    ''' </summary>
    Private Sub PrepareFields()
        Dim cField As XmlElement

        With fgList
            .Redraw = False
            .Rows.Count = 1
            .Cols.Count = 2
            .Cols(0).Width = .Width / 2
            .Cols(1).ComboList = "TEXT|PASSWORD|URL|MULTILINE"
            .ExtendLastCol = True
            .Styles.Fixed.TextAlign = TextAlignEnum.CenterCenter
            fgList.Item(0, 0) = "Field Name"
            fgList.Item(0, 1) = "Field Type"
        End With
        ' NEW mode starts with an empty grid and never reads CurrFields.
        If Mode = "EDITRECORD" Or Mode = "EDIT" Then
            For Each cField In CurrFields.GetElementsByTagName("FIELD")
                ' A template field has no VALUE element, so its row keeps an empty key.
                If cField.GetElementsByTagName("VALUE").Count = 0 Then
                    AddListItem("", cField("NAME").InnerText, cField("TYPE").InnerText)
                Else
                    AddListItem(cField("VALUE").InnerText, cField("NAME").InnerText, cField("TYPE").InnerText)
                End If
            Next
        End If
        fgList.Redraw = True
        If fgList.Rows.Count > 1 Then
            fgList.Select(1, 0)
        End If
    End Sub

    Private Sub AddField()
        AddListItem("", "Field", "TEXT")
        fgList.Focus()
    End Sub

    Private Sub EditField()
        ' Row 0 is the header and -1 means nothing is selected, so only a field row opens the
        ' editor.
        If fgList.Row > 0 Then fgList.StartEditing()
    End Sub

    ''' <summary>
    ''' When the form is not active, the close is reported as Cancel and allowed to go ahead.
    ''' Otherwise the close is cancelled and the form only hides, so the same instance can be shown
    ''' again.
    ''' </summary>
    Private Sub frmAddRecordTemplate_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Not FormActivated Then
            myParent.DialogResultCallback(DialogResult.Cancel, Me)
            Exit Sub
        End If
        e.Cancel = True
        ' Saving needs both a name and at least one field row.
        If txtRecName.Text <> "" And fgList.Rows.Count > 1 Then
            If Not fgList.Editor Is Nothing Then
                ' Commits the open cell editor so its text is in the grid before StoreData reads
                ' it.
                fgList.FinishEditing(False)
            End If
            StoreData()
        Else
            Dim Msg As String
            If Mode = "NEW" Then
                Msg = "Record name is empty or no fields. New template will not be added. Exit anyway?"
            ElseIf Mode = "EDITRECORD" Then
                Msg = "Record name is empty or no fields. Record will not be updated. Exit anyway?"
            Else
                Msg = "Record name is empty or no fields. Record Template will not be updated. Exit anyway?"
            End If
            ' Answering No leaves the form open because e.Cancel is already True; Yes reports OK
            ' without calling StoreData.
            If MsgBox(Msg, MsgBoxStyle.Information Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                txtRecName.Focus()
                Exit Sub
            End If
        End If
        fgList.Rows.Count = 1
        myParent.DialogResultCallback(DialogResult.OK, Me)
        Hide()
    End Sub

    ''' <summary>
    ''' Copies the name and icon into ItemName and IconFile, then rebuilds CurrFields row by row in
    ''' grid order. IDs follow row position, so three rows give IDs 1, 2 and 3. EDITRECORD builds
    ''' nodes from xmlDoc and adds VALUE from UserData; the template modes build from XmlRT and
    ''' write no VALUE.
    ''' </summary>
    Private Sub StoreData()
        Dim CurrField As XmlNode
        Dim i As Integer

        ItemName = txtRecName.Text
        IconFile = CurrIcon
        If Not CurrFields Is Nothing Then
            ' Clears the existing element in place, so any code holding this same CurrFields
            ' reference sees the rebuilt content.
            CurrFields.RemoveAll()
        Else
            CurrFields = XmlRT.CreateElement("FIELDS")
        End If
        CurrFields.Normalize()
        For i = 1 To fgList.Rows.Count - 1
            If Mode = "EDITRECORD" Then
                CurrField = CurrFields.AppendChild(xmlDoc.CreateElement("FIELD"))
                CurrField.AppendChild(xmlDoc.CreateElement("ID")).InnerText = i
                CurrField.AppendChild(xmlDoc.CreateElement("NAME")).InnerText = fgList.Item(i, 0)
                CurrField.AppendChild(xmlDoc.CreateElement("TYPE")).InnerText = fgList.Item(i, 1)
                CurrField.AppendChild(xmlDoc.CreateElement("VALUE")).InnerText = fgList.Rows(i).UserData
            Else
                CurrField = CurrFields.AppendChild(XmlRT.CreateElement("FIELD"))
                CurrField.AppendChild(XmlRT.CreateElement("ID")).InnerText = i
                CurrField.AppendChild(XmlRT.CreateElement("NAME")).InnerText = fgList.Item(i, 0)
                CurrField.AppendChild(XmlRT.CreateElement("TYPE")).InnerText = fgList.Item(i, 1)
            End If
        Next
    End Sub

    Private Sub txtRecName_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRecName.GotFocus
        On Error Resume Next
        ' IP is only created in PreLoad; On Error Resume Next lets focus events that come earlier
        ' pass without an error.
        If Not IP.Enabled Then
            IP.Enabled = True
        End If
    End Sub

    Private Sub mnuNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNew.Click
        AddField()
    End Sub

    Private Sub mnuEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEdit.Click
        EditField()
    End Sub

    Private Sub mnuDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        If fgList.Row > 0 Then
            fgList.Rows.Remove(fgList.Row)
        End If
    End Sub

    Private Sub mnuMoveUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMoveUp.Click
        ' Row 1 is the first field row, so it cannot move above the header.
        If fgList.Row > 1 Then
            fgList.Rows.Move(fgList.Row, fgList.Row - 1)
        End If
    End Sub

    Private Sub mnuMoveDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMoveDown.Click
        ' Row 0 is the header, and -1 means no field is selected.
        If fgList.Row > 0 And fgList.Row < fgList.Rows.Count - 1 Then
            fgList.Rows.Move(fgList.Row, fgList.Row + 1)
        End If
    End Sub

    ''' <summary>
    ''' Each context-menu item forwards to its main-menu handler, so both menus act the same way.
    ''' </summary>
    Private Sub cmNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmNew.Click
        mnuNew_Click(sender, e)
    End Sub

    Private Sub cmEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmEdit.Click
        mnuEdit_Click(sender, e)
    End Sub

    Private Sub cmDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmDelete.Click
        mnuDelete_Click(sender, e)
    End Sub

    Private Sub cmMoveUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmMoveUp.Click
        mnuMoveUp_Click(sender, e)
    End Sub

    Private Sub cmMoveDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmMoveDown.Click
        mnuMoveDown_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Keeps the current cell in view and moves a focused editor onto that cell's new rectangle.
    ''' Redraw is off during the change so the grid repaints only once.
    ''' </summary>
    Private Sub fgList_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgList.Resize
        With fgList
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

    ''' <summary>
    ''' Restores the focus-cell highlight colours once editing ends.
    ''' </summary>
    Private Sub fgList_AfterEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles fgList.AfterEdit
        With fgList
            .Styles.Focus.BackColor = SystemColors.ActiveCaption
            .Styles.Focus.ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' Shows the cell being edited in black on white, then turns IP on as the name box does.
    ''' </summary>
    Private Sub fgList_StartEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles fgList.StartEdit
        With fgList
            .Styles.Focus.BackColor = Color.White
            .Styles.Focus.ForeColor = Color.Black
        End With
        On Error Resume Next
        If Not IP.Enabled Then
            IP.Enabled = True
        End If
    End Sub

    Private Sub frmAddRecordTemplate_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        FormActivated = True
    End Sub

    Private Sub frmAddRecordTemplate_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        FormActivated = False
    End Sub

    ''' <summary>
    ''' The shared dialog is created once and then reused; setting myParent to this form makes its
    ''' result come back to DialogResultCallback below. It is shown before its PreLoad runs.
    ''' </summary>
    Private Sub cmdIcon_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdIcon.Click
        If fAddFolderTemplate Is Nothing Then
            fAddFolderTemplate = New frmAddFolderTemplate(Me)
        Else
            fAddFolderTemplate.myParent = Me
        End If
        With fAddFolderTemplate
            .Mode = "ICON"
            .CurrIcon = CurrIcon
            .DefIcon = "Record"
            ShowForm(fAddFolderTemplate, Me)
            fAddFolderTemplate.PreLoad()
        End With
    End Sub

    ''' <summary>
    ''' Whatever the message, the function returns True. An empty selection resets only SelLength
    ''' and leaves SelStart unchanged.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean Implements IMessageFilter.PreFilterMessage
        With txtRecName
            If .Focused Then
                ' The text box selection is recorded when the box is tapped.
                If m.Msg = WM_LBUTTONDOWN Then
                    If .SelectedText <> vbNullString Then
                        SelStart = .SelectionStart
                        SelLength = .SelectionLength
                    Else
                        SelLength = 0
                    End If
                End If
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' A Cancel result from the icon dialog closes this form through the Closing handler above. Any
    ''' other result takes the chosen icon, redraws the picture and shows this form again.
    ''' </summary>
    Public Sub DialogResultCallback(ByVal result As System.Windows.Forms.DialogResult, ByVal frm As System.Windows.Forms.Form) Implements IModelessDialogCallback.DialogResultCallback
        If result = DialogResult.Cancel Then
            Close()
            Return
        End If
        CurrIcon = fAddFolderTemplate.CurrIcon
        PB.Image = GetIconFromFile(CurrIcon, "record")
        Show()
        On Error Resume Next
        IP.CheckCtrlBounds(True)
    End Sub
End Class
