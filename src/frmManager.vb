' Shows and edits either the folder templates in XmlFT or the record templates in XmlRT, as chosen
' by FolderMngr, in a one-column grid where each row carries its XML element in UserData. Delete
' and move commands change the XML and the grid together. New and edit commands open a shared
' add-template dialog, which reports back through DialogResultCallback using the shared ItemName
' and IconFile values. PreLoad must run before each use to fill the grid. Closing offers to save,
' which renumbers IIDs and encrypts the document to a file, then hides the form for reuse and
' notifies the parent.
Imports System.Xml
Imports Microsoft.WindowsCE.Forms
Partial Public Class frmManager
    Implements IMessageFilter
    Implements IModelessDialogCallback
    ''' <summary>
    ''' Receives DialogResultCallback when this form is closed: Cancel if it closes while inactive,
    ''' otherwise OK after it hides.
    ''' </summary>
    Private myParent As IModelessDialogCallback
    Private IP As IP
    ''' <summary>
    ''' True makes every command, the fill and the save work on folder templates; False makes them
    ''' work on record templates. It must be set before PreLoad.
    ''' </summary>
    Public FolderMngr As Boolean
    ''' <summary>
    ''' Set by every delete, move, add or edit; when True on closing, the user is asked whether to
    ''' save.
    ''' </summary>
    Private ManagerChanged As Boolean
    ''' <summary>
    ''' Tracked by Activated and Deactivate so Closing can tell which closing path to take.
    ''' </summary>
    Private FormActivated As Boolean
    ''' <summary>
    ''' IIDs already in use, as Collection keys; the stored value is always 1 and only the key
    ''' matters. GetUniqueID reads and extends these collections.
    ''' </summary>
    Private fldIDs As New Collection
    Private recIDs As New Collection
    ''' <summary>
    ''' The template element being edited. EditFolder and EditRecord set it, and
    ''' DialogResultCallback writes the edited name, icon and fields back into it.
    ''' </summary>
    Private xNode As XmlElement

    Public Sub New(ByVal parent As IModelessDialogCallback)
        MyBase.New()
        ' Kept so the Closing handler can report its result to the form that opened this one.
        myParent = parent
        Me.cmPopup = New System.Windows.Forms.ContextMenu
        Me.cmNew = New System.Windows.Forms.MenuItem
        Me.cmEdit = New System.Windows.Forms.MenuItem
        Me.cmDelete = New System.Windows.Forms.MenuItem
        Me.cmMoveUp = New System.Windows.Forms.MenuItem
        Me.cmMoveDown = New System.Windows.Forms.MenuItem
        Me.lblDescr = New System.Windows.Forms.Label
        Me.mnMain = New System.Windows.Forms.MainMenu
        Me.mnEdit = New System.Windows.Forms.MenuItem
        Me.mnuNew = New System.Windows.Forms.MenuItem
        Me.mnuEdit = New System.Windows.Forms.MenuItem
        Me.mnuDelete = New System.Windows.Forms.MenuItem
        Me.mnuSep = New System.Windows.Forms.MenuItem
        Me.mnuMoveUp = New System.Windows.Forms.MenuItem
        Me.mnuMoveDown = New System.Windows.Forms.MenuItem
        Me.fgList = New C1.Win.C1FlexGrid.C1FlexGrid
        Me.pnlDescr = New System.Windows.Forms.Panel

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub mnuNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNew.Click
        If FolderMngr = True Then
            AddFolder()
        Else
            AddRecord()
        End If
    End Sub

    ''' <summary>
    ''' Uses the same FolderMngr switch as mnuNew_Click, so one menu serves both kinds of template.
    ''' </summary>
    Private Sub mnuEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEdit.Click
        If FolderMngr = True Then
            EditFolder()
        Else
            EditRecord()
        End If
    End Sub

    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        ' Row -1 means no row is selected.
        If fgList.Row < 0 Then Exit Sub
        Dim node As XmlElement
        node = fgList.Rows(fgList.Row).UserData
        ' Removes the element from the XML first, so the grid row and the document stay in step;
        ' nothing is written to disk until SaveManager runs.
        node.ParentNode.RemoveChild(node)
        fgList.Rows.Remove(fgList.Row)
        ManagerChanged = True
    End Sub

    Private Sub mnuMoveUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMoveUp.Click
        ' Row 0 has nothing above it, and -1 means no selection.
        If fgList.Row <= 0 Then Exit Sub
        Dim nd0, nd1 As XmlElement
        nd0 = fgList.Rows(fgList.Row).UserData
        ' Takes the element's previous sibling as the one to swap with. With rows A, B, C and B
        ' selected (row 1), the XML becomes B, A, C and grid row 1 moves to row 0.
        nd1 = nd0.PreviousSibling
        nd0 = nd0.ParentNode.RemoveChild(nd0)
        nd1.ParentNode.InsertBefore(nd0, nd1)
        ' Mirrors the XML swap in the grid so row order keeps matching document order.
        fgList.Rows.Move(fgList.Row, fgList.Row - 1)
        ManagerChanged = True
    End Sub

    Private Sub mnuMoveDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMoveDown.Click
        ' The last row can't move down, and -1 means no selection.
        If fgList.Row < 0 Or fgList.Row >= fgList.Rows.Count - 1 Then Exit Sub
        Dim nd0, nd1 As XmlElement
        nd0 = fgList.Rows(fgList.Row).UserData
        ' The XML swap is the mirror of move up. With A, B, C and A selected, A is reinserted
        ' after B, giving B, A, C.
        nd1 = nd0.NextSibling
        nd0 = nd0.ParentNode.RemoveChild(nd0)
        nd1.ParentNode.InsertAfter(nd0, nd1)
        fgList.Rows.Move(fgList.Row, fgList.Row + 1)
        ManagerChanged = True
    End Sub

    Private Sub cmNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmNew.Click
        ' Each context-menu item only forwards to its main-menu counterpart, so both menus behave
        ' the same.
        mnuNew_Click(sender, e)
    End Sub

    Private Sub cmEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmEdit.Click
        mnuEdit_Click(sender, e)
    End Sub

    Private Sub cmDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmDelete.Click
        mnuDelete_Click(sender, e)
    End Sub

    Private Sub cmMoveUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmMoveUp.Click
        mnuMoveUp_Click(sender, e)
    End Sub

    Private Sub cmMoveDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmMoveDown.Click
        mnuMoveDown_Click(sender, e)
    End Sub

    Public Sub PreLoad()
        ' Any error during setup is skipped and execution continues with the next step.
        On Error Resume Next
        ' IP wraps the grid; CheckCtrlBounds is called on it at the end of this method and after
        ' each dialog returns.
        IP = New IP(Me.fgList)
        fgList.Visible = False
        ' Gives the grid equal left and right margins. On a 240-pixel-wide screen with Left = 4,
        ' the width is 232, and the single column is made as wide as the grid.
        Me.fgList.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - (Me.fgList.Left * 2)
        Me.fgList.Cols.DefaultSize = Me.fgList.Width

        If FolderMngr = True Then
            lblDescr.Text = "Folder Templates Manager"
            ' Lets the new caption paint before the slower fill runs while the grid is hidden.
            mApp.DoEvents()
            FillList(True)
        Else
            lblDescr.Text = "Record Templates Manager"
            mApp.DoEvents()
            FillList(False)
        End If
        fgList.Visible = True
        If fgList.Rows.Count > 0 Then fgList.Select(0, 0)
        ' Filling only adds existing templates, so the changed flag is cleared afterwards to avoid
        ' a save prompt with no edits.
        ManagerChanged = False
        IP.CheckCtrlBounds(True)
    End Sub

    Private Sub FillList(ByVal Folders As Boolean)
        Dim node As XmlElement
        If Folders = True Then
            For Each node In XmlFT.GetElementsByTagName("FOLDERTEMPLATE")
                ' Records each loaded IID as a collection key so GetUniqueID can avoid it. Adding
                ' a key that already exists raises an error, which is why Closing clears these
                ' collections.
                fldIDs.Add(1, node.GetElementsByTagName("IID")(0).InnerText, Nothing, Nothing)
                ' Reads the first NAME and ICON child of each template; "folder" is passed to
                ' GetIconFromFile along with the ICON text.
                AddListItem(node, node.GetElementsByTagName("NAME")(0).InnerText, GetIconFromFile(node.GetElementsByTagName("ICON")(0).InnerText, "folder"))
            Next
        Else
            For Each node In XmlRT.GetElementsByTagName("RECORDTEMPLATE")
                recIDs.Add(1, node.GetElementsByTagName("IID")(0).InnerText, Nothing, Nothing)
                AddListItem(node, node.GetElementsByTagName("NAME")(0).InnerText, GetIconFromFile(node.GetElementsByTagName("ICON")(0).InnerText, "record"))
            Next
        End If
    End Sub

    Private Sub AddListItem(ByVal ItemNode As XmlElement, ByVal Caption As String, ByVal img As Image)
        ' The row count before the add is the new row's index, so R addresses the row just added.
        Dim R As Integer = fgList.Rows.Count
        fgList.Rows.Add()
        fgList(R, 0) = Caption
        ' Links the row to its XML element; delete, move and edit all reach the XML through this
        ' link.
        fgList.Rows(R).UserData = ItemNode
        fgList.SetCellImage(R, 0, img)
    End Sub

    Private Sub EditFolder()
        If fgList.Row < 0 Then Exit Sub
        If fAddFolderTemplate Is Nothing Then
            ' The dialog is a single shared instance; when it already exists, only its parent is
            ' reset so it calls back to this form.
            fAddFolderTemplate = New frmAddFolderTemplate(Me)
        Else
            fAddFolderTemplate.myParent = Me
        End If
        ' Saved in xNode because the dialog answers later through DialogResultCallback, which
        ' writes into this element.
        xNode = fgList.Rows(fgList.Row).UserData
        With fAddFolderTemplate
            .Mode = "EDIT"
            .CurrIcon = xNode.GetElementsByTagName("ICON")(0).InnerText
            .txtFolderName.Text = fgList(fgList.Row, 0)
            .DefIcon = "Folder"
        End With
        ' PreLoad is called on the dialog after ShowForm has shown it, once Mode and the current
        ' values are set.
        ShowForm(fAddFolderTemplate, Me)
        fAddFolderTemplate.PreLoad()
    End Sub

    Private Sub AddFolder()
        If fAddFolderTemplate Is Nothing Then
            fAddFolderTemplate = New frmAddFolderTemplate(Me)
        Else
            fAddFolderTemplate.myParent = Me
        End If
        With fAddFolderTemplate
            .Mode = "NEW"
            ' New folders start with "Folder" as both the current and the default icon; editing
            ' keeps the element's ICON text.
            .CurrIcon = "Folder"
            .DefIcon = "Folder"
        End With
        ShowForm(fAddFolderTemplate, Me)
        fAddFolderTemplate.PreLoad()
    End Sub

    Private Sub EditRecord()
        If fgList.Row < 0 Then Exit Sub
        If fAddRecordTemplate Is Nothing Then
            fAddRecordTemplate = New frmAddRecordTemplate(Me)
        Else
            fAddRecordTemplate.myParent = Me
        End If
        xNode = fgList.Rows(fgList.Row).UserData
        With fAddRecordTemplate
            .Mode = "EDIT"
            .CurrIcon = xNode.GetElementsByTagName("ICON")(0).InnerText
            .txtRecName.Text = fgList(fgList.Row, 0)
            ' Passes the existing FIELDS element. DialogResultCallback later copies the dialog's
            ' CurrFields InnerXml back into this element's FIELDS.
            .CurrFields = xNode.GetElementsByTagName("FIELDS")(0)
        End With
        ShowForm(fAddRecordTemplate, Me)
        fAddRecordTemplate.PreLoad()
    End Sub

    Private Sub AddRecord()
        If fAddRecordTemplate Is Nothing Then
            fAddRecordTemplate = New frmAddRecordTemplate(Me)
        Else
            fAddRecordTemplate.myParent = Me
        End If
        With fAddRecordTemplate
            .Mode = "NEW"
            ' Unlike AddFolder, DefIcon is not set here.
            .CurrIcon = "RECORD"
        End With
        ShowForm(fAddRecordTemplate, Me)
        fAddRecordTemplate.PreLoad()
    End Sub

    ''' <summary>
    ''' Finds the smallest positive integer not yet used as a key in the active ID collection, adds
    ''' it as a key and returns it. Reading a missing key raises an error, and with On Error Resume
    ''' Next that error marks a free number. With loaded IIDs 1, 2 and 4, counts 1 and 2 are found,
    ''' 3 fails, and "3" is added and returned.
    ''' </summary>
    Private Function GetUniqueID() As String
        Dim dmy As Integer
        Dim cnt As Integer = 1
        Do
            If FolderMngr = True Then
                On Error Resume Next
                dmy = fldIDs.Item(cnt.ToString)
                If Err.Number Then
                    fldIDs.Add(1, cnt.ToString, Nothing, Nothing)
                    GetUniqueID = cnt.ToString
                    Exit Function
                End If
                ' Turns error trapping back off before the next count is tried.
                On Error GoTo 0
            Else
                On Error Resume Next
                dmy = recIDs.Item(cnt.ToString)
                If Err.Number Then
                    recIDs.Add(1, cnt.ToString, Nothing, Nothing)
                    GetUniqueID = cnt.ToString
                    Exit Function
                End If
                On Error GoTo 0
            End If
            cnt += 1
        Loop
    End Function

    Private Sub frmManager_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        FormActivated = True
    End Sub

    Private Sub frmManager_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        FormActivated = False
    End Sub

    Private Sub frmManager_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' If the form closes while inactive, the parent gets Cancel and the close is not
        ' cancelled, so no save prompt is shown.
        If FormActivated = False Then
            myParent.DialogResultCallback(DialogResult.Cancel, Me)
        Else

            If ManagerChanged = True Then
                If MsgBox("Save Changes?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    ' Saving happens only when AccessGranted returns True; otherwise NotRegistered
                    ' is called and SaveManager is skipped.
                    If AccessGranted() = False Then
                        NotRegistered(Me)
                    Else
                        SaveManager()
                    End If
                Else
                    If FolderMngr = True Then
                        ' On No, the file is not written and LoadTemplates is called for the kind
                        ' being managed.
                        LoadTemplates(True)
                    Else
                        LoadTemplates(False)
                    End If
                End If
            End If

            ' Cancels the close and hides instead, so the instance can be reused. The ID
            ' collections and grid rows are cleared first, so the next PreLoad refills from empty
            ' without duplicate-key errors.
            e.Cancel = True
            fldIDs = New Collection
            recIDs = New Collection
            fgList.Rows.Count = 0
            myParent.DialogResultCallback(DialogResult.OK, Me)

            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Renumbers every IID element from 1 in document order before writing, so numbering follows
    ''' the current row order. For example, templates with IIDs 3, 1 and 5 become 1, 2 and 3. The
    ''' whole document's OuterXml is then passed to EncryptData with the file under AppPath.
    ''' </summary>
    Private Sub SaveManager()
        Dim Data As String
        Dim IID As Long
        Dim node As XmlElement

        If FolderMngr = True Then
            For Each node In XmlFT.GetElementsByTagName("IID")
                IID += 1
                node.InnerText = IID.ToString
            Next
            Data = XmlFT.OuterXml
            EncryptData(AppPath & "Foldertemplates.dat", Data)
        Else
            For Each node In XmlRT.GetElementsByTagName("IID")
                IID += 1
                node.InnerText = IID.ToString
            Next
            Data = XmlRT.OuterXml
            EncryptData(AppPath & "Recordtemplates.dat", Data)
        End If
    End Sub

    Public Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean Implements IMessageFilter.PreFilterMessage
        ' Returns True for every message without inspecting it or the optional coordinates.
        Return True
    End Function

    Public Sub DialogResultCallback(ByVal result As System.Windows.Forms.DialogResult, ByVal frm As System.Windows.Forms.Form) Implements IModelessDialogCallback.DialogResultCallback
        ' A Cancel from the dialog closes this form, which runs the Closing handler.
        If result = DialogResult.Cancel Then
            Me.Close()
            Exit Sub
        End If
        Select Case True
            Case frm Is fAddFolderTemplate
                If fAddFolderTemplate.Mode = "EDIT" Then
                    ' An empty ItemName or IconFile is taken as no usable input, and the template
                    ' is left unchanged.
                    If ItemName <> "" And IconFile <> "" Then
                        fgList(fgList.Row, 0) = ItemName
                        fgList.SetCellImage(fgList.Row, 0, GetIconFromFile(IconFile, "folder"))
                        ' Updates the grid cell and the XML element together; xNode is the element
                        ' EditFolder stored, and fgList.Row is taken as its row.
                        xNode.GetElementsByTagName("NAME")(0).InnerText = ItemName
                        xNode.GetElementsByTagName("ICON")(0).InnerText = IconFile
                        ManagerChanged = True
                    End If
                ElseIf fAddFolderTemplate.Mode = "NEW" Then
                    If ItemName <> "" And IconFile <> "" Then
                        Dim n0 As XmlElement
                        ' Adds the new ID to fldIDs before it is used, so a second add in the same
                        ' session gets the next free number.
                        Dim NewID As String = GetUniqueID()
                        ' The new FOLDERTEMPLATE is appended under the first FOLDERTEMPLATES
                        ' element, with IID, NAME and ICON children in the order FillList reads
                        ' them.
                        With XmlFT.GetElementsByTagName("FOLDERTEMPLATES")(0)
                            n0 = .AppendChild(XmlFT.CreateElement("FOLDERTEMPLATE"))
                            With n0
                                .AppendChild(XmlFT.CreateElement("IID")).InnerText = NewID
                                .AppendChild(XmlFT.CreateElement("NAME")).InnerText = ItemName
                                .AppendChild(XmlFT.CreateElement("ICON")).InnerText = IconFile
                            End With
                        End With
                        AddListItem(n0, ItemName, GetIconFromFile(IconFile, "folder"))
                        ManagerChanged = True
                        ' Selects the newly appended last row.
                        fgList.Select(fgList.Rows.Count - 1, 0, True)
                    End If
                    ' In folder NEW mode the shared values are cleared whether or not a template
                    ' was added.
                    ItemName = ""
                    IconFile = ""
                End If
            Case frm Is fAddRecordTemplate
                If fAddRecordTemplate.Mode = "EDIT" Then
                    ' Record templates also need the dialog's CurrFields before anything is
                    ' changed.
                    If ItemName <> "" And IconFile <> "" And Not fAddRecordTemplate.CurrFields Is Nothing Then
                        fgList(fgList.Row, 0) = ItemName
                        fgList.SetCellImage(fgList.Row, 0, GetIconFromFile(IconFile, "record"))
                        xNode.GetElementsByTagName("NAME")(0).InnerText = ItemName
                        xNode.GetElementsByTagName("ICON")(0).InnerText = IconFile
                        ' Copies the field markup as InnerXml, so the existing FIELDS element
                        ' keeps its place and only its contents change.
                        xNode.GetElementsByTagName("FIELDS")(0).InnerXml = fAddRecordTemplate.CurrFields.InnerXml
                        ItemName = ""
                        IconFile = ""
                        ' Clears the shared values and the dialog's fields only after a successful
                        ' edit.
                        fAddRecordTemplate.CurrFields = Nothing
                        ManagerChanged = True
                    End If
                ElseIf fAddRecordTemplate.Mode = "NEW" Then
                    If IconFile <> "" And ItemName <> "" And Not fAddRecordTemplate.CurrFields Is Nothing Then
                        Dim n0 As XmlElement
                        Dim NewID As String = GetUniqueID()
                        With XmlRT.GetElementsByTagName("RECORDTEMPLATES")(0)
                            n0 = .AppendChild(XmlRT.CreateElement("RECORDTEMPLATE"))
                            With n0
                                .AppendChild(XmlRT.CreateElement("IID")).InnerText = NewID
                                .AppendChild(XmlRT.CreateElement("NAME")).InnerText = ItemName
                                .AppendChild(XmlRT.CreateElement("ICON")).InnerText = IconFile
                                ' FIELDS gets a copy of the dialog's field markup through
                                ' InnerXml, not the dialog's own element.
                                .AppendChild(XmlRT.CreateElement("FIELDS")).InnerXml = fAddRecordTemplate.CurrFields.InnerXml
                            End With
                        End With
                        AddListItem(n0, ItemName, GetIconFromFile(IconFile, "record"))
                        IconFile = ""
                        ItemName = ""
                        fAddRecordTemplate.CurrFields = Nothing
                        ManagerChanged = True
                    End If
                End If
        End Select
        ' Shows this form again after the dialog has returned; errors from the bounds check are
        ' skipped.
        Me.Show()
        On Error Resume Next
        IP.CheckCtrlBounds(True)
    End Sub

    Private Sub fgList_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgList.Resize
        ' Keeps the selected cell scrolled into view after the grid is resized; row 0 and no
        ' selection are skipped.
        If fgList.Row > 0 Then fgList.ShowCell(fgList.Row, fgList.Col)
    End Sub

    Private Sub frmManager_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Each control spans the screen width minus twice its own Left, so its right margin equals
        ' its left one.
        With lblDescr
            .Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - (.Left * 2)
        End With
        With pnlDescr
            .Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - (.Left * 2)
        End With
        With fgList
            .Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - (.Left * 2)
        End With
    End Sub

End Class
