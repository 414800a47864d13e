Imports System.IO
Imports System.Linq
Imports C1.Win.C1FlexGrid

''' <summary>Jobs 1 to 10 (shared/JOBS.md): the Open screen, and New, Details, Rename, Edit, Duplicate.</summary>
Public Class JobTests1
    ' 1. The files saved are listed after a restart, newest first; Ok opens the one chosen.
    <Fact>
    Public Sub RecentFilesListedAndOkOpensTheChosenOne()
        Dim d As String = NewDir()
        For Each Name As String In New String() {"a", "b"}
            RunProgram(Sub()
                           NewFile(Path.Combine(d, Name & ".pss"), "pw") : AddItem("mnuNewFld", "In " & Name) : SaveAndClose()
                       End Sub, Name = "b")
        Next
        RunProgram(Sub()
                       Dim o As frmOpenRecent = WaitActive(Of frmOpenRecent)()
                       Dim g As C1FlexGrid = Grid(o, "fgFiles")
                       Assert.Equal(New String() {"Recent Files", "b.pss", "a.pss"}, Rows(g))
                       Tap(g, CellPoint(g, 2, 0))
                       Click(o, "cmdOK")
                       Login("pw")
                       WaitActive(Of frmMain)()
                       Assert.Equal(New String() {"a.pss", " In a", " Recycle Bin"}, Tree())
                   End Sub, True)
    End Sub

    ' 1. Ok on a listed file that is gone says "No such file.".
    <Fact>
    Public Sub RecentFileGoneSaysNoSuchFile()
        Dim f As String = Path.Combine(NewDir(), "gone.pss")
        RunProgram(Sub()
                       NewFile(f, "pw") : AddItem("mnuNewFld", "X") : SaveAndClose()
                       File.Delete(f)
                       Click(WaitActive(Of frmOpenRecent)(), "cmdOK")
                       Assert.Equal("No such file.", Messages.Last())
                       WaitActive(Of frmOpenRecent)()
                   End Sub)
    End Sub

    ' 2. An empty or a mismatched password is refused (Yes to "Try again?" stays); Select
    ' Cryptography comes only while "Show on creating New file" is checked (kept after a restart).
    <Fact>
    Public Sub NewFileRefusesBadPasswordsAndSkipsCryptoWhenUnchecked()
        Dim d As String = NewDir()
        RunProgram(Sub()
                       GiveFile(Path.Combine(d, "c.pss"))
                       Click(WaitActive(Of frmOpenRecent)(), "cmdNew")
                       Answer("Yes", "Yes")
                       CloseForm(WaitActive(Of frmNewPwd)())
                       Dim p As frmNewPwd = WaitActive(Of frmNewPwd)()
                       TypeInto(p, "txtPassword1", "pw1") : TypeInto(p, "txtPassword2", "pw2")
                       CloseForm(p)
                       Assert.Equal(New String() {"Wrong password! Try again?", "Wrong password! Try again?"}, Messages.ToArray())
                       TypeInto(WaitActive(Of frmNewPwd)(), "txtPassword2", "pw1")
                       CloseForm(p)
                       Dim c As frmSelectCrypt = WaitActive(Of frmSelectCrypt)()
                       Dim Show As CheckBox = DirectCast(Ctl(c, "chkShowNew"), CheckBox)
                       Tap(Show, New Point(6, Show.Height \ 2))
                       Choose(c, "cmbHash", "MD5 (128 bits)") : Choose(c, "cmbData", "3DES (168 bits)")
                       CloseForm(c)
                       WaitActive(Of frmMain)()
                       Assert.Equal(New String() {"c.pss", " Recycle Bin"}, Tree())
                       CloseForm(fMain)
                   End Sub)
        RunProgram(Sub()
                       GiveFile(Path.Combine(d, "e.pss"))
                       Click(WaitActive(Of frmOpenRecent)(), "cmdNew")
                       Dim p As frmNewPwd = WaitActive(Of frmNewPwd)()
                       TypeInto(p, "txtPassword1", "pw") : TypeInto(p, "txtPassword2", "pw")
                       CloseForm(p)
                       WaitActive(Of frmMain)()
                       Assert.Null(fSelectCrypt)
                       Assert.Equal(New String() {"e.pss", " Recycle Bin"}, Tree())
                   End Sub, True)
    End Sub

    ' 3. Login: Hint shows the file's hint; Hide Typing shows and masks; a wrong password asks
    ' "Wrong Password. Try again?" and Yes stays for the right one.
    <Fact>
    Public Sub LoginHintHideTypingAndWrongPassword()
        Dim f As String = Path.Combine(NewDir(), "h.pss")
        RunProgram(Sub()
                       NewFile(f, "pw", "the hint") : AddItem("mnuNewFld", "Banks") : SaveAndClose()
                       GiveFile(f)
                       Click(WaitActive(Of frmOpenRecent)(), "cmdBrowse")
                       Dim l As frmLogin = WaitActive(Of frmLogin)()
                       Messages.Clear()
                       Click(l, "cmdHint")
                       Dim Hide As CheckBox = DirectCast(Ctl(l, "chbHide"), CheckBox)
                       Dim Box As TextBox = DirectCast(Ctl(l, "txtPassword"), TextBox)
                       Tap(Hide, New Point(6, Hide.Height \ 2))
                       Assert.Equal(Chr(0), Box.PasswordChar)
                       TypeInto(l, "txtPassword", "bad")
                       Answer("Yes")
                       Click(l, "cmdOK")
                       ' Yes keeps the login; No goes back to the Open screen.
                       TypeInto(WaitActive(Of frmLogin)(), "txtPassword", "bad")
                       Answer("No")
                       Click(l, "cmdOK")
                       Assert.Equal(New String() {"the hint", "Wrong Password. Try again?", "Wrong Password. Try again?"}, Messages.ToArray())
                       ' The next login hides the typing again.
                       GiveFile(f)
                       Click(WaitActive(Of frmOpenRecent)(), "cmdBrowse")
                       WaitActive(Of frmLogin)()
                       Assert.Equal("*"c, Box.PasswordChar)
                       Login("pw")
                       WaitActive(Of frmMain)()
                       Assert.Equal(New String() {"h.pss", " Banks", " Recycle Bin"}, Tree())
                   End Sub)
    End Sub

    ' 4. Clear Recent Files List empties the list and turns Ok off, also after a restart.
    <Fact>
    Public Sub ClearRecentFilesList()
        RunProgram(Sub()
                       NewFile(Path.Combine(NewDir(), "r.pss"), "pw") : AddItem("mnuNewFld", "X") : SaveAndClose()
                       Dim o As frmOpenRecent = WaitActive(Of frmOpenRecent)()
                       Assert.Equal(New String() {"Recent Files", "r.pss"}, Rows(Grid(o, "fgFiles")))
                       Click(o, "mnuClearRecent")
                       Assert.Equal(New String() {"Recent Files"}, Rows(Grid(o, "fgFiles")))
                   End Sub)
        RunProgram(Sub()
                       Dim o As frmOpenRecent = WaitActive(Of frmOpenRecent)()
                       Assert.Equal(New String() {"Recent Files"}, Rows(Grid(o, "fgFiles")))
                       Assert.False(DirectCast(Ctl(o, "cmdOK"), Button).Enabled)
                   End Sub, True)
    End Sub

    ' 5. Help opens help.htm of the program's folder in the browser.
    <Fact>
    Public Sub HelpOpensHelpPageInBrowser()
        RunProgram(Sub() WaitBrowsed(Sub() Click(WaitActive(Of frmOpenRecent)(), "mnuHelp"), Path.Combine(AppDir, "help.htm")))
    End Sub

    ' 6. New Folder, then New Record from a record template and a plain one beside it (a record
    ' selected: into its folder); each new record opens its details with its fields.
    <Fact>
    Public Sub NewFolderAndRecordsPlainAndFromTemplate()
        RunProgram(Sub()
                       NewFile(Path.Combine(NewDir(), "n.pss"), "pw")
                       MakeRecordTemplate("Card", "Number:TEXT", "PIN:PASSWORD")
                       AddItem("mnuNewFld", "Banks")
                       AddItem("mnuNewRec", "Visa", 2)
                       Dim d As frmDetails = WaitActive(Of frmDetails)()
                       Assert.Equal(New String() {"Number=", "PIN="}, Fields(d))
                       CloseForm(d)
                       AddItem("mnuNewRec", "Mail")
                       d = WaitActive(Of frmDetails)()
                       Assert.Equal(New String() {"User Name=", "Password="}, Fields(d))
                       CloseForm(d)
                       WaitActive(Of frmMain)()
                       Assert.Equal(New String() {"n.pss", " Banks", "  Mail", "  Visa", " Recycle Bin"}, Tree())
                   End Sub)
    End Sub

    ' 6. A blank name adds nothing.
    <Fact>
    Public Sub BlankNewItemNameAddsNothing()
        RunProgram(Sub()
                       NewFile(Path.Combine(NewDir(), "b.pss"), "pw")
                       AddItem("mnuNewFld", "")
                       WaitActive(Of frmMain)()
                       Assert.Equal("Item Name is blank. New item will not be added", Messages.Last())
                       Assert.Equal(New String() {"b.pss", " Recycle Bin"}, Tree())
                   End Sub)
    End Sub

    ' 7. A tap on a record shows its details, the password masked; the toolbar shows and hides it
    ' and copies the password itself; a value edited in place is kept when the details close.
    <Fact>
    Public Sub RecordDetailsMaskShowCopyAndWriteBack()
        RunProgram(Sub()
                       NewFile(Path.Combine(NewDir(), "d.pss"), "pw")
                       AddRecord("Mail", "user1", "secret")
                       Tap(fMain.FGTree, CellPoint(fMain.FGTree, RowOf("Mail"), 1))
                       Dim d As frmDetails = WaitActive(Of frmDetails)()
                       Assert.Equal(New String() {"User Name=user1", "Password=******"}, Fields(d))
                       d.Refresh()
                       Assert.Equal("Details of ""Mail""", d.lblDescr.Text)
                       ToolTap(d.TB, 0)
                       Assert.Equal("Password=secret", Fields(d)(1))
                       ToolTap(d.TB, 0)
                       Assert.Equal("Password=******", Fields(d)(1))
                       Tap(d.FG, CellPoint(d.FG, 2, 2))
                       ToolTap(d.TB, 2)
                       Assert.Equal("secret", Windows.Forms.Clipboard.GetText())
                       EditCell(d.FG, 1, "user2")
                       CloseForm(d)
                       Click(WaitActive(Of frmMain)(), "mnuDetails")
                       Assert.Equal(New String() {"User Name=user2", "Password=******"}, Fields(WaitActive(Of frmDetails)()))
                   End Sub)
    End Sub

    ' 7. A URL field goes to the browser, a multi-line one is typed in the pop-up box of its cell
    ' button (which shows it again with the focus, and hides on another cell's tap), the generator
    ' pastes a new password; all are kept.
    <Fact>
    Public Sub DetailsUrlMultilineAndGeneratedPassword()
        RunProgram(Sub()
                       NewFile(Path.Combine(NewDir(), "u.pss"), "pw")
                       MakeRecordTemplate("Site", "Address:URL", "Note:MULTILINE", "Key:PASSWORD")
                       AddItem("mnuNewRec", "Shop", 2)
                       Dim d As frmDetails = WaitActive(Of frmDetails)()
                       EditCell(d.FG, 1, "shop.example.com")
                       WaitBrowsed(Sub() ToolTap(d.TB, 4), "http://shop.example.com")
                       CellButton(d.FG, 2)
                       TypeInto(d, "PopupTB", "line1" & vbCrLf & "line2")
                       Tap(d.FG, CellPoint(d.FG, 3, 2))
                       ToolTap(d.TB, 5)
                       Dim g As frmPwdGen = WaitActive(Of frmPwdGen)()
                       Click(g, "cmdGenerate")
                       Dim Pwd As String = DirectCast(Ctl(g, "txtPassword"), TextBox).Text
                       Assert.Equal(8, Pwd.Length)
                       Click(g, "cmdPaste")
                       CloseForm(WaitActive(Of frmDetails)())
                       Tap(WaitActive(Of frmMain)().FGTree, CellPoint(fMain.FGTree, RowOf("Shop"), 1))
                       d = WaitActive(Of frmDetails)()
                       ToolTap(d.TB, 0)
                       Assert.Equal(New String() {"Address=shop.example.com", "Note=line1" & vbCrLf & "line2", "Key=" & Pwd}, Fields(d))
                       CellButton(d.FG, 2)
                       Dim Box As TextBox = DirectCast(Ctl(d, "PopupTB"), TextBox)
                       Assert.True(Box.Visible And Box.Focused)
                       Assert.Equal("line1" & vbCrLf & "line2", Box.Text)
                       Tap(d.FG, CellPoint(d.FG, 1, 2))
                       Assert.False(Box.Visible)
                       ' A right click (the tap-and-hold) on the record selected opens only its menu.
                       CloseForm(d)
                       RightClick(fMain.FGTree, CellPoint(fMain.FGTree, RowOf("Shop"), 1), "Details")
                       Assert.Equal(3, Fields(WaitActive(Of frmDetails)()).Length)
                   End Sub)
    End Sub

    ' 8. Edit > Rename changes the name in place, and the saved file keeps it.
    <Fact>
    Public Sub RenameIsShownAndSaved()
        Dim f As String = Path.Combine(NewDir(), "r.pss")
        RunProgram(Sub()
                       NewFile(f, "pw") : AddItem("mnuNewFld", "Banks")
                       Rename(RowOf("Banks"), "Money")
                       Assert.Equal(New String() {"r.pss", " Money", " Recycle Bin"}, Tree())
                       SaveAndClose()
                       OpenFile(f, "pw")
                       Assert.Equal(New String() {"r.pss", " Money", " Recycle Bin"}, Tree())
                   End Sub)
    End Sub

    ' 8. A blank name is refused: the old one stays.
    <Fact>
    Public Sub BlankRenameIsRefused()
        RunProgram(Sub()
                       NewFile(Path.Combine(NewDir(), "r.pss"), "pw") : AddItem("mnuNewFld", "Banks")
                       Rename(RowOf("Banks"), "  ")
                       Assert.Equal(New String() {"r.pss", " Banks", " Recycle Bin"}, Tree())
                   End Sub)
    End Sub

    ' 9. Edit > Edit on a folder: a new name and icon, shown in the tree and kept in the saved file.
    <Fact>
    Public Sub EditFolderNameAndIcon()
        Dim f As String = Path.Combine(NewDir(), "e.pss")
        RunProgram(Sub()
                       NewFile(f, "pw") : AddItem("mnuNewFld", "Banks")
                       SelectRow("Banks")
                       Click(WaitActive(Of frmMain)(), "mnuEdit")
                       Dim e As frmAddFolderTemplate = WaitActive(Of frmAddFolderTemplate)()
                       Assert.Equal("Banks", e.txtFolderName.Text)
                       TypeInto(e, "txtFolderName", "Money")
                       PickIcon(e, "bank.png")
                       CloseForm(e)
                       Dim Shown As Action = Sub()
                                                 Assert.Equal(New String() {"e.pss", " Money", " Recycle Bin"}, Tree())
                                                 Assert.Equal(Pixels(GetIconFromFile("bank.png", "folder")), Pixels(fMain.FGTree.GetCellImage(1, 1)))
                                             End Sub
                       Shown() : SaveAndClose() : OpenFile(f, "pw") : Shown()
                   End Sub)
    End Sub

    ' 9. Edit > Edit on a record: name, icon (Change) and fields (New, Delete, Move Up, a type
    ' changed), kept in the saved file with the values of the fields that stay.
    <Fact>
    Public Sub EditRecordNameIconAndFields()
        Dim f As String = Path.Combine(NewDir(), "e.pss")
        RunProgram(Sub()
                       NewFile(f, "pw")
                       AddRecord("Mail", "user1", "secret")
                       Click(WaitActive(Of frmMain)(), "mnuEdit")
                       Dim t As frmAddRecordTemplate = WaitActive(Of frmAddRecordTemplate)()
                       Assert.Equal("Mail", t.txtRecName.Text)
                       TypeInto(t, "txtRecName", "Webmail")
                       AddFields(t, "Site:URL", "Old:TEXT")
                       Click(t, "mnuDelete")
                       Grid(t, "fgList").Select(3, 0)
                       Click(t, "mnuMoveUp")
                       SetField(t, 1, 1, "PASSWORD")
                       Click(t, "cmdIcon")
                       Dim i As frmAddFolderTemplate = WaitActive(Of frmAddFolderTemplate)()
                       PickIcon(i, "mail.png")
                       CloseForm(i)
                       CloseForm(WaitActive(Of frmAddRecordTemplate)())
                       Dim Shown As Action = Sub()
                                                 Assert.Equal(New String() {"e.pss", " Webmail", " Recycle Bin"}, Tree())
                                                 Assert.Equal(Pixels(GetIconFromFile("mail.png", "record")), Pixels(fMain.FGTree.GetCellImage(1, 1)))
                                             End Sub
                       Shown() : SaveAndClose() : OpenFile(f, "pw") : Shown()
                       SelectRow("Webmail")
                       Click(fMain, "mnuDetails")
                       Assert.Equal(New String() {"User Name=*****", "Site=", "Password=******"}, Fields(WaitActive(Of frmDetails)()))
                   End Sub)
    End Sub

    ' 10. Edit > Duplicate copies a folder with its records and their fields, under new ids: a
    ' rename in the copy leaves the original alone, in the saved file too.
    <Fact>
    Public Sub DuplicateCopiesSubtreeWithNewIds()
        Dim f As String = Path.Combine(NewDir(), "c.pss")
        RunProgram(Sub()
                       NewFile(f, "pw") : AddItem("mnuNewFld", "Banks")
                       AddRecord("Visa", "user1", "1234")
                       SelectRow("Banks")
                       Click(WaitActive(Of frmMain)(), "mnuDuplicate")
                       Assert.Equal(New String() {"c.pss", " Banks", "  Visa", " Copy of Banks", "  Visa", " Recycle Bin"}, Tree())
                       fMain.FGTree.Rows(3).Node.Expanded = True
                       fMain.FGTree.Select(4, 1)
                       Click(fMain, "mnuDetails")
                       Dim d As frmDetails = WaitActive(Of frmDetails)()
                       Assert.Equal(New String() {"User Name=user1", "Password=****"}, Fields(d))
                       CloseForm(d)
                       Rename(4, "Visa2")
                       SaveAndClose()
                       OpenFile(f, "pw")
                       Assert.Equal(New String() {"c.pss", " Banks", "  Visa", " Copy of Banks", "  Visa2", " Recycle Bin"}, Tree())
                   End Sub)
    End Sub

    Private Function Grid(ByVal f As Form, ByVal Name As String) As C1FlexGrid
        Return DirectCast(Ctl(f, Name), C1FlexGrid)
    End Function

    ''' <summary>The texts of a grid's first column.</summary>
    Private Function Rows(ByVal g As C1FlexGrid) As String()
        Return Enumerable.Range(0, g.Rows.Count).Select(Function(r) CStr(g(r, 0))).ToArray()
    End Function

    ''' <summary>The fields of the details form, each as name=value shown.</summary>
    Private Function Fields(ByVal d As frmDetails) As String()
        Return Enumerable.Range(1, d.FG.Rows.Count - 1).Select(Function(r) CStr(d.FG(r, 1)) & "=" & CStr(d.FG(r, 2))).ToArray()
    End Function

    ''' <summary>Taps the value cell of a details row, then its cell button.</summary>
    Private Sub CellButton(ByVal g As C1FlexGrid, ByVal Row As Integer)
        Tap(g, CellPoint(g, Row, 2))
        Dim r As Rectangle = g.GetCellRect(Row, 2, True)
        Tap(g, New Point(r.Right - 6, r.Y + r.Height \ 2))
    End Sub

    Private Sub ToolTap(ByVal Bar As ToolBar, ByVal Button As Integer)
        Dim r As Rectangle = Bar.Buttons(Button).Rectangle
        Tap(Bar, New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
    End Sub

    ''' <summary>Edit > Rename on a tree row, the new name typed in place.</summary>
    Private Sub Rename(ByVal Row As Integer, ByVal NewName As String)
        fMain.FGTree.Select(Row, 1)
        Click(WaitActive(Of frmMain)(), "mnuRename")
        fMain.FGTree.Editor.Text = NewName
        fMain.FGTree.FinishEditing(False)
    End Sub

    Private Sub PickIcon(ByVal f As frmAddFolderTemplate, ByVal Icon As String)
        Dim g As C1FlexGrid = Grid(f, "fgList")
        g.Select(Rows(g).ToList().IndexOf(Icon), 0)
    End Sub

    ''' <summary>The colours of a picture, to compare two.</summary>
    Private Function Pixels(ByVal Img As Image) As String
        Dim b As New Bitmap(Img)
        Return String.Join(",", Enumerable.Range(0, b.Width * b.Height).Select(Function(i) b.GetPixel(i Mod b.Width, i \ b.Width).ToArgb()))
    End Function

    ''' <summary>Tools > Manage Record Templates > New: a template of the fields ("Name:TYPE"), saved.</summary>
    Private Sub MakeRecordTemplate(ByVal Name As String, ByVal ParamArray Fields() As String)
        Click(WaitActive(Of frmMain)(), "mnuRMngr")
        Click(WaitActive(Of frmManager)(), "mnuNew")
        Dim t As frmAddRecordTemplate = WaitActive(Of frmAddRecordTemplate)()
        TypeInto(t, "txtRecName", Name)
        AddFields(t, Fields)
        CloseForm(t)
        Answer("Yes")
        CloseForm(WaitActive(Of frmManager)())
        WaitActive(Of frmMain)()
    End Sub

    ''' <summary>Fields > New for each "Name:TYPE", then its name and type entered.</summary>
    Private Sub AddFields(ByVal t As frmAddRecordTemplate, ByVal ParamArray Fields() As String)
        For Each f As String In Fields
            Click(t, "mnuNew")
            Dim r As Integer = Grid(t, "fgList").Rows.Count - 1
            SetField(t, r, 0, f.Split(":"c)(0))
            SetField(t, r, 1, f.Split(":"c)(1))
        Next
    End Sub

    ''' <summary>Fields > Edit on a cell of the field list: a name typed, or a type picked.</summary>
    Private Sub SetField(ByVal t As frmAddRecordTemplate, ByVal Row As Integer, ByVal Col As Integer, ByVal Text As String)
        Dim g As C1FlexGrid = Grid(t, "fgList")
        g.Select(Row, Col)
        Click(t, "mnuEdit")
        Dim c As ComboBox = TryCast(g.Editor, ComboBox)
        If c Is Nothing Then g.Editor.Text = Text Else c.SelectedIndex = c.Items.IndexOf(Text)
        g.FinishEditing(False)
    End Sub

    ''' <summary>Does the act and waits for the browser stand-in to log the address (a path in full).</summary>
    Private Sub WaitBrowsed(ByVal Act As Action, ByVal Address As String)
        Dim Log As String = Path.Combine(Path.GetTempPath(), "xdg-open.log")
        File.AppendAllText(Log, "")
        Dim Start As Integer = File.ReadAllText(Log).Length
        Act()
        WaitFor(Function() File.ReadAllText(Log).Substring(Start).Split(ChrW(10)).Any(Function(l) l <> "" AndAlso If(l.StartsWith("/"), Path.GetFullPath(l), l) = Address), "the browser to get " & Address)
    End Sub
End Class
