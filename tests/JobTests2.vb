Imports System.IO
Imports C1.Win.C1FlexGrid

''' <summary>Jobs 11 to 20 of shared/JOBS.md, driven through the program's forms.</summary>
Public Class JobTests2
    ' A new file (password pw1): the folder Work, then the folder Banks holding the record Mail (user1 / secret).
    Private Sub Sample(ByVal FileName As String)
        NewFile(FileName, "pw1")
        AddItem("mnuNewFld", "Banks")
        AddRecord("Mail", "user1", "secret")
        ' Selecting the root row first makes Work a sibling of Banks instead of a child of it, so
        ' every test built on this file starts from the tree "a.pss", " Work", " Banks", "  Mail",
        ' " Recycle Bin", where leading spaces give the depth.
        SelectRow(Path.GetFileName(FileName))
        AddItem("mnuNewFld", "Work")
    End Sub

    ' Browse... to a file that was written (a file dialog given a missing file would stay open).
    Private Sub OpenSaved(ByVal FileName As String, ByVal Pwd As String)
        ' The assertion message carries the full path, so a run that never wrote the file fails
        ' here with that path instead of at the later open.
        Assert.True(File.Exists(FileName), FileName & " was not written")
        OpenFile(FileName, Pwd)
    End Sub

    ' The tree of the file opened after a restart.
    Private Function TreeOf(ByVal FileName As String, ByVal Pwd As String) As String()
        ' Rows is filled only inside the lambda, so the function returns whatever Tree() gave
        ' while the program ran; it stays Nothing if the lambda never reached that line.
        Dim Rows() As String = Nothing
        RunProgram(Sub()
                       OpenSaved(FileName, Pwd)
                       Rows = Tree()
                   End Sub, True)
        Return Rows
    End Function

    ' A context menu item of the tree row selected, as the tree offers it.
    Private Sub Context(ByVal Item As String)
        ' Checking that the item's parent is the tree's own context menu proves the command is
        ' offered by right-clicking the tree, not only from another menu that happens to hold an
        ' item of the same name.
        Assert.Same(fMain.FGTree.ContextMenu, DirectCast(Ctl(fMain, Item), MenuItem).Parent)
        Click(fMain, Item)
    End Sub

    ' Which picture the Recycle Bin row shows.
    Private Function BinPicture() As String
        ' Row images carry no name, so the picture is identified by comparing its pixels with the
        ' two resource images; "other" keeps a failed assertion readable when neither matches.
        Dim img As Image = fMain.FGTree.Rows(RowOf("Recycle Bin")).Node.Image
        Return If(SamePixels(img, GetResImage("bin(full)")), "bin(full)", If(SamePixels(img, GetResImage("bin(empty)")), "bin(empty)", "other"))
    End Function

    Private Function SamePixels(ByVal a As Image, ByVal b As Image) As Boolean
        ' DirectCast throws InvalidCastException if either image is not a Bitmap, so only bitmap
        ' images can be compared.
        Dim x As Bitmap = DirectCast(a, Bitmap), y As Bitmap = DirectCast(b, Bitmap)
        ' AndAlso stops on a size mismatch before GetPixel could read outside y; index i walks row
        ' by row, e.g. with width 16, i = 17 gives the pixel (1, 1); an image of zero pixels gives
        ' an empty range, for which All is True.
        Return x.Size = y.Size AndAlso Enumerable.Range(0, x.Width * x.Height).All(Function(i) x.GetPixel(i Mod x.Width, i \ x.Width) = y.GetPixel(i Mod x.Width, i \ x.Width))
    End Function

    Private Function Box(ByVal f As Form, ByVal Name As String) As CheckBox
        ' DirectCast throws if the named control is not a CheckBox, which fails the test at once
        ' rather than later.
        Return DirectCast(Ctl(f, Name), CheckBox)
    End Function

    Private Function Combo(ByVal f As Form, ByVal Name As String) As ComboBox
        Return DirectCast(Ctl(f, Name), ComboBox)
    End Function

    ' A tap on each of those check boxes of the form.
    Private Sub Toggle(ByVal f As Form, ByVal ParamArray Names() As String)
        For Each Name As String In Names
            ' The control is looked up again on each use, and the state before the tap is kept so
            ' the tap's effect can be checked.
            Dim Was As Boolean = Box(f, Name).Checked
            ' The tap lands 6 pixels from the left edge, at half the box's height (e.g. 8 for a
            ' height of 17), where a default CheckBox draws its box.
            Tap(Box(f, Name), New Point(6, Box(f, Name).Height \ 2))
            ' A tap that missed the box leaves Checked unchanged, so it fails here rather than in
            ' a later, less clear assertion.
            Assert.NotEqual(Was, Box(f, Name).Checked)
        Next
    End Sub

    Private Function Grid(ByVal f As Form) As C1FlexGrid
        ' Every form these tests read a list from keeps it in a grid named fgList, so one lookup
        ' serves the main, find, manager and template forms.
        Return DirectCast(Ctl(f, "fgList"), C1FlexGrid)
    End Function

    Private Function Column(ByVal g As C1FlexGrid, ByVal Col As Integer, Optional ByVal From As Integer = 0) As String()
        ' From skips leading rows, e.g. From = 1 with 5 rows reads rows 1 to 4, leaving out a
        ' header row; a From larger than the row count gives a negative count, and
        ' Enumerable.Range throws.
        Return Enumerable.Range(From, g.Rows.Count - From).Select(Function(r) CStr(g(r, Col))).ToArray()
    End Function

    ' Help > File Info: the algorithms of the open file.
    Private Function FileAlgorithms() As String
        Click(fMain, "mnuFileInfo")
        Dim i As frmFileInfo = WaitActive(Of frmFileInfo)()
        ' The label is read before the form is closed, since its text is needed after the dialog
        ' is gone.
        Dim s As String = DirectCast(Ctl(i, "lblFAlgs"), Label).Text
        CloseForm(i)
        ' Waiting for the main form again makes sure later clicks go to it and not to the closing
        ' dialog.
        WaitActive(Of frmMain)()
        Return s
    End Function

    ' Job 11
    <Fact>
    Public Sub DeleteSendsToBinAndRestoreBringsBack()
        Dim FileName As String = Path.Combine(NewDir(), "a.pss")
        RunProgram(Sub()
                       Sample(FileName)
                       Assert.Equal("bin(empty)", BinPicture())
                       SelectRow("Banks")
                       ' No answer is queued for this first Delete, and the next assertion shows
                       ' the tree left as it was.
                       Click(fMain, "mnuDelete")
                       Assert.Equal(New String() {"a.pss", " Work", " Banks", "  Mail", " Recycle Bin"}, Tree())
                       ' The answer is queued before the click, because the confirmation box opens
                       ' during the click.
                       Answer("Yes")
                       Click(fMain, "mnuDelete")
                       Assert.Equal("Are you sure you want to remove the folder 'Banks' and move all its contents to the Recycle Bin?", Messages.Last())
                       Assert.Equal(New String() {"a.pss", " Work", " Recycle Bin", "  Banks", "   Mail"}, Tree())
                       Assert.Equal("bin(full)", BinPicture())
                       SelectRow("Banks")
                       Context("cmRestore")
                       ' The restored folder comes back with its record and ahead of Work, so the
                       ' asserted order differs from the order before the delete.
                       Assert.Equal(New String() {"a.pss", " Banks", "  Mail", " Work", " Recycle Bin"}, Tree())
                       Assert.Equal("bin(empty)", BinPicture())
                       SaveAndClose()
                       ' Reopening the saved file checks that the restore was written, not only
                       ' shown.
                       OpenSaved(FileName, "pw1")
                       Assert.Equal(New String() {"a.pss", " Banks", "  Mail", " Work", " Recycle Bin"}, Tree())
                   End Sub)
    End Sub

    <Fact>
    Public Sub DeleteInBinAndEmptyBinRemoveForGood()
        Dim FileName As String = Path.Combine(NewDir(), "a.pss")
        RunProgram(Sub()
                       Sample(FileName)
                       ' Mail is deleted out of Banks before Banks itself, so it reaches the bin
                       ' as its own item, and the now empty Banks follows; the bin then lists
                       ' Banks, Mail, Work, not the order of deletion.
                       For Each Item As String In New String() {"Work", "Mail", "Banks"}
                           SelectRow(Item)
                           Answer("Yes")
                           Click(fMain, "mnuDelete")
                       Next
                       Assert.Equal(New String() {"a.pss", " Recycle Bin", "  Banks", "  Mail", "  Work"}, Tree())
                       SelectRow("Mail")
                       Answer("Yes")
                       ' Deleting an item that is already in the bin asks a different question
                       ' from a delete outside it and removes only that item.
                       Context("cmDelete1")
                       Assert.Equal("Are you sure you want to delete 'Mail' ?", Messages.Last())
                       Assert.Equal(New String() {"a.pss", " Recycle Bin", "  Banks", "  Work"}, Tree())
                       SelectRow("Recycle Bin")
                       Answer("Yes")
                       ' Empty Bin is run on the bin row itself and removes every item left in it.
                       Context("cmEmpty")
                       Assert.Equal("Are you sure you want to delete these items?", Messages.Last())
                       Assert.Equal(New String() {"a.pss", " Recycle Bin"}, Tree())
                       Assert.Equal("bin(empty)", BinPicture())
                       SaveAndClose()
                       OpenSaved(FileName, "pw1")
                       Assert.Equal(New String() {"a.pss", " Recycle Bin"}, Tree())
                   End Sub)
    End Sub

    ' Job 12
    Private Sub DragRow(ByVal Source As String, ByVal Target As String)
        ' Both points are taken in column 1 of the source and target rows, the column the row
        ' names are read from elsewhere in these tests.
        Drag(fMain.FGTree, CellPoint(fMain.FGTree, RowOf(Source), 1), CellPoint(fMain.FGTree, RowOf(Target), 1))
        ' Waiting for the main form after the drop makes sure the drop has been handled before the
        ' tree is read.
        WaitActive(Of frmMain)()
    End Sub

    <Fact>
    Public Sub DragMovesOntoFolderAndIntoBin()
        Dim FileName As String = Path.Combine(NewDir(), "a.pss")
        RunProgram(Sub()
                       Sample(FileName)
                       ' Dropping onto a folder makes the dragged folder its child, placed ahead
                       ' of the record Mail already in it.
                       DragRow("Work", "Banks")
                       Assert.Equal(New String() {"a.pss", " Banks", "  Work", "  Mail", " Recycle Bin"}, Tree())
                       DragRow("Mail", "Recycle Bin")
                       Assert.Equal(New String() {"a.pss", " Banks", "  Work", " Recycle Bin", "  Mail"}, Tree())
                       Assert.Equal("bin(full)", BinPicture())
                       SaveAndClose()
                       OpenSaved(FileName, "pw1")
                       Assert.Equal(New String() {"a.pss", " Banks", "  Work", " Recycle Bin", "  Mail"}, Tree())
                   End Sub)
    End Sub

    <Fact>
    Public Sub DropOnRecordOrIntoItselfIsRefused()
        RunProgram(Sub()
                       Sample(Path.Combine(NewDir(), "a.pss"))
                       SelectRow("Banks")
                       ' Banks is selected, so Inner is made inside it, giving a descendant to
                       ' drop Banks onto.
                       AddItem("mnuNewFld", "Inner")
                       ' The snapshot is taken once and every refused drop below must leave the
                       ' tree equal to it.
                       Dim Before() As String = Tree()
                       ' The three drops try a record as the target, a folder's own descendant,
                       ' and the folder itself.
                       DragRow("Work", "Mail")
                       Assert.Equal(Before, Tree())
                       DragRow("Banks", "Inner")
                       Assert.Equal(Before, Tree())
                       DragRow("Banks", "Banks")
                       Assert.Equal(Before, Tree())
                   End Sub)
    End Sub

    ' Job 13
    <Fact>
    Public Sub CloseAsksToSaveCancelStaysNoDrops()
        Dim FileName As String = Path.Combine(NewDir(), "a.pss")
        RunProgram(Sub()
                       NewFile(FileName, "pw1")
                       AddItem("mnuNewFld", "Banks")
                       ' Cancel to the save question must keep the program open and write nothing,
                       ' as the next three lines check.
                       Answer("Cancel")
                       CloseForm(fMain)
                       ' Comparing the whole list proves closing asked exactly one question.
                       Assert.Equal(New String() {"Do you want to save changes?"}, Messages)
                       WaitActive(Of frmMain)()
                       Assert.False(File.Exists(FileName))
                       SaveAndClose()
                   End Sub)
        RunProgram(Sub()
                       OpenSaved(FileName, "pw1")
                       AddItem("mnuNewFld", "Temp")
                       ' No to the save question closes without writing, so the folder Temp is
                       ' absent when the file is read again below.
                       Answer("No")
                       CloseForm(fMain)
                       ' The Open Recent form appears once the main form has closed.
                       WaitActive(Of frmOpenRecent)()
                   End Sub, True)
        Assert.Equal(New String() {"a.pss", " Banks", " Recycle Bin"}, TreeOf(FileName, "pw1"))
    End Sub

    <Fact>
    Public Sub SaveAsWritesNewNameWithChosenCryptography()
        Dim Dir As String = NewDir()
        RunProgram(Sub()
                       NewFile(Path.Combine(Dir, "a.pss"), "pw1")
                       AddItem("mnuNewFld", "Banks")
                       Click(fMain, "mnuSaveAs")
                       ' Save As shows the cryptography choice first; the new file name is queued
                       ' before that form is closed, since the file dialog comes after it.
                       Dim c As frmSelectCrypt = WaitActive(Of frmSelectCrypt)()
                       Choose(c, "cmbHash", "SHA-1 (160 bits)")
                       Choose(c, "cmbData", "DES (56 bits)")
                       GiveFile(Path.Combine(Dir, "b.pss"))
                       CloseForm(c)
                       WaitActive(Of frmMain)()
                       ' The root row takes the new file's name once Save As has written it.
                       Assert.Equal("b.pss", Tree()(0))
                       CloseForm(fMain)
                       ' Closing right after Save As raises no question, so nothing was left
                       ' unsaved.
                       Assert.Empty(Messages)
                   End Sub)
        RunProgram(Sub()
                       OpenSaved(Path.Combine(Dir, "b.pss"), "pw1")
                       Assert.Equal(New String() {"b.pss", " Banks", " Recycle Bin"}, Tree())
                       ' File Info on the reopened file shows the hash and data algorithms chosen
                       ' in the Save As dialog.
                       Assert.Equal("SHA-1 (160 bits) + DES (56 bits)", FileAlgorithms())
                   End Sub, True)
    End Sub

    ' Job 19, and its Auto save on closing (job 13)
    <Fact>
    Public Sub OptionsAreKeptAfterRestartAndAutoSaveSaves()
        Dim FileName As String = Path.Combine(NewDir(), "a.pss")
        RunProgram(Sub()
                       NewFile(FileName, "pw1")
                       Click(fMain, "mnuOptions")
                       Dim o As frmOptions = WaitActive(Of frmOptions)()
                       ' Toggle checks that each tap changed its box; after the restart the boxes
                       ' must read True, True, False, which holds only if the three new states
                       ' were kept.
                       Toggle(o, "chkShowPwds", "chkAutoSave", "chkClearClip")
                       Choose(o, "cmbFontSize", "Large")
                       CloseForm(o)
                       WaitActive(Of frmMain)()
                       ' The font size choice "Large" shows as a 12 point tree font.
                       Assert.Equal(12.0!, fMain.FGTree.Font.Size)
                       AddItem("mnuNewFld", "Banks")
                       ' With Auto save on, closing asks nothing, and the next run can open the
                       ' file with Banks in it, so the close saved it.
                       CloseForm(fMain)
                       WaitActive(Of frmOpenRecent)()
                       Assert.Empty(Messages)
                   End Sub)
        RunProgram(Sub()
                       OpenSaved(FileName, "pw1")
                       Assert.Equal(New String() {"a.pss", " Banks", " Recycle Bin"}, Tree())
                       Assert.Equal(12.0!, fMain.FGTree.Font.Size)
                       Click(fMain, "mnuOptions")
                       Dim o As frmOptions = WaitActive(Of frmOptions)()
                       ' The three check boxes are compared as one array, so a failure shows all
                       ' of their states together.
                       Assert.Equal(New Boolean() {True, True, False}, {Box(o, "chkShowPwds").Checked, Box(o, "chkAutoSave").Checked, Box(o, "chkClearClip").Checked})
                       Assert.Equal("Large", Combo(o, "cmbFontSize").Text)
                       CloseForm(o)
                   End Sub, True)
    End Sub

    ' Job 14
    <Fact>
    Public Sub ChangedPasswordOpensTheSavedFile()
        Dim FileName As String = Path.Combine(NewDir(), "a.pss")
        RunProgram(Sub()
                       NewFile(FileName, "pw1")
                       AddItem("mnuNewFld", "Banks")
                       ' The current password comes first, then the new one twice, in the order
                       ' the dialog's three boxes are filled.
                       ChangePassword("pw1", "pw2", "pw2")
                       Assert.Equal("The Password has been changed successfully", Messages.Last())
                       SaveAndClose()
                   End Sub)
        ' Only the new password is used to reopen the file, so the change has to have been saved
        ' with the file.
        Assert.Equal(New String() {"a.pss", " Banks", " Recycle Bin"}, TreeOf(FileName, "pw2"))
    End Sub

    Private Sub ChangePassword(ByVal Cur As String, ByVal New1 As String, ByVal New2 As String)
        Click(fMain, "mnuChgPwd")
        Dim f As frmNewPwd = WaitActive(Of frmNewPwd)()
        TypeInto(f, "txtCurPwd", Cur)
        TypeInto(f, "txtPassword1", New1)
        TypeInto(f, "txtPassword2", New2)
        ' Closing the dialog submits it; the helper does not wait for the main form, so callers
        ' read Messages right after it.
        CloseForm(f)
    End Sub

    <Fact>
    Public Sub WrongCurrentOrMismatchedPasswordIsRefused()
        Dim FileName As String = Path.Combine(NewDir(), "a.pss")
        RunProgram(Sub()
                       NewFile(FileName, "pw1")
                       AddItem("mnuNewFld", "Banks")
                       ' Yes to "Try again?" keeps the password dialog open, so the same form is
                       ' found again below.
                       Answer("Yes")
                       ChangePassword("bad", "pw2", "pw2")
                       Assert.Equal("Wrong password! Try again?", Messages.Last())
                       Dim f As frmNewPwd = WaitActive(Of frmNewPwd)()
                       TypeInto(f, "txtCurPwd", "pw1")
                       ' The first new password box still holds pw2 from the first try, so pw3
                       ' makes the two new passwords differ, and this is refused with the same
                       ' message as a wrong current password.
                       TypeInto(f, "txtPassword2", "pw3")
                       Answer("No")
                       CloseForm(f)
                       ' Both refusals show the same text, and the whole list proves no other
                       ' message appeared.
                       Assert.Equal(New String() {"Wrong password! Try again?", "Wrong password! Try again?"}, Messages)
                       SaveAndClose()
                   End Sub)
        ' The file still opens with pw1, so neither refused change took effect.
        Assert.Equal(New String() {"a.pss", " Banks", " Recycle Bin"}, TreeOf(FileName, "pw1"))
    End Sub

    ' An export whose password dialog did not succeed is dropped: the next Change Password is the file's.
    <Fact>
    Public Sub DeclinedExportPasswordLeavesChangePasswordToTheFile()
        Dim Dir As String = NewDir()
        RunProgram(Sub()
                       NewFile(Path.Combine(Dir, "a.pss"), "pw1")
                       AddItem("mnuNewFld", "Banks")
                       ' The target file is queued before the export starts, because the file
                       ' dialog is shown during the export.
                       GiveFile(Path.Combine(Dir, "x.pss"))
                       Click(fMain, "mnuExportAll")
                       Dim f As frmNewPwd = WaitActive(Of frmNewPwd)()
                       TypeInto(f, "txtPassword1", "e1")
                       ' Different passwords in the two boxes fail the export's password dialog,
                       ' and No declines a retry.
                       TypeInto(f, "txtPassword2", "e2")
                       Answer("No")
                       CloseForm(f)
                       WaitActive(Of frmMain)()
                       ' This change uses the file's password pw1 as the current one, and the file
                       ' then opens only with zz, so it changed the file's password and not the
                       ' dropped export's.
                       ChangePassword("pw1", "zz", "zz")
                       SaveAndClose()
                   End Sub)
        Assert.False(File.Exists(Path.Combine(Dir, "x.pss")))
        Assert.Equal(New String() {"a.pss", " Banks", " Recycle Bin"}, TreeOf(Path.Combine(Dir, "a.pss"), "zz"))
    End Sub

    ' Job 15
    <Fact>
    Public Sub PasswordGeneratorMakesCopiesAndKeepsChoices()
        RunProgram(Sub()
                       NewFile(Path.Combine(NewDir(), "a.pss"), "pw1")
                       Click(fMain, "mnuPwdGen")
                       Dim g As frmPwdGen = WaitActive(Of frmPwdGen)()
                       ' Given the states asserted after the restart, Numbers, Small and Capital
                       ' letters start on and Special symbols starts off, so after this toggle no
                       ' character set is chosen and Generate is disabled.
                       Toggle(g, "chbNumbers", "chbSmallL", "chbCaptlL")
                       Assert.False(DirectCast(Ctl(g, "cmdGenerate"), Button).Enabled)
                       ' Numbers is turned back on with Special symbols, leaving exactly those two
                       ' sets for the password.
                       Toggle(g, "chbSpecSmbls", "chbNumbers")
                       ' The length is set through Value directly, not by typing into the control.
                       DirectCast(Ctl(g, "NumUpDown"), NumericUpDown).Value = 40
                       Click(g, "cmdGenerate")
                       Dim Pwd As String = DirectCast(Ctl(g, "txtPassword"), TextBox).Text
                       ' The look-aheads need at least one digit and one symbol, and the character
                       ' class with {40} allows only those two sets, at exactly the length set
                       ' above.
                       Assert.Matches("^(?=.*[0-9])(?=.*[!@#$%^])[0-9!@#$%^]{40}$", Pwd)
                       ' The last PictureButton on the form is the one that copies, and the
                       ' clipboard must then hold the generated text.
                       Tap(g.Controls.OfType(Of PictureButton)().Last(), New Point(8, 8))
                       Assert.Equal(Pwd, Windows.Forms.Clipboard.GetText())
                       CloseForm(g)
                       CloseForm(WaitActive(Of frmMain)())
                   End Sub)
        RunProgram(Sub()
                       NewFile(Path.Combine(NewDir(), "b.pss"), "pw1")
                       Click(fMain, "mnuPwdGen")
                       Dim g As frmPwdGen = WaitActive(Of frmPwdGen)()
                       ' A second program run with another file still shows the set choices and
                       ' the length, so they are kept outside the file.
                       Assert.Equal(New Boolean() {True, False, False, True}, {Box(g, "chbNumbers").Checked, Box(g, "chbSmallL").Checked, Box(g, "chbCaptlL").Checked, Box(g, "chbSpecSmbls").Checked})
                       Assert.Equal(40D, DirectCast(Ctl(g, "NumUpDown"), NumericUpDown).Value)
                       CloseForm(g)
                   End Sub, True)
    End Sub

    ' Job 16
    <Fact>
    Public Sub FindListsNamesFieldsAndValuesOrSaysNoneAndGoesToTheItem()
        RunProgram(Sub()
                       NewFile(Path.Combine(NewDir(), "a.pss"), "pw1")
                       AddItem("mnuNewFld", "Server")
                       AddRecord("Printer", "peter", "x")
                       ' Selecting the root row before Find searches from the top of the tree.
                       SelectRow("a.pss")
                       Click(fMain, "mnuFind")
                       Dim f As frmFind = WaitActive(Of frmFind)()
                       TypeInto(f, "txtFind", "zz")
                       Click(f, "cmdFind")
                       ' A search with no hits shows one message and leaves Go disabled, as there
                       ' is nothing to go to.
                       Assert.Equal(New String() {"No items were found"}, Messages)
                       Assert.False(DirectCast(Ctl(f, "cmdGo"), Button).Enabled)
                       ' "ER" in capitals still finds "Server", "Printer", the field name "User
                       ' Name" and the value "peter", so matching ignores case and covers names,
                       ' field names and values.
                       TypeInto(f, "txtFind", "ER")
                       Click(f, "cmdFind")
                       Dim g As C1FlexGrid = Grid(f)
                       ' Column 0 holds the kind of each hit and column 1 its text, both read from
                       ' row 1 to skip the header.
                       Assert.Equal(New String() {"Folder", "Record", "Field", "Field Value"}, Column(g, 0, 1))
                       Assert.Equal(New String() {"Server", "Printer", "User Name", "peter"}, Column(g, 1, 1))
                       ' Row 4 is the hit on the value "peter", and Go selects the record holding
                       ' it, Printer.
                       Tap(g, CellPoint(g, 4, 1))
                       Click(f, "cmdGo")
                       WaitActive(Of frmMain)()
                       Assert.Equal("Printer", CStr(fMain.FGTree(fMain.FGTree.Row, 1)))
                   End Sub)
    End Sub

    ' Job 17
    Private Sub ExportPassword(ByVal Pwd As String)
        ' Both boxes get the same password, so the dialog's check that they match passes and the
        ' export goes ahead.
        Dim f As frmNewPwd = WaitActive(Of frmNewPwd)()
        TypeInto(f, "txtPassword1", Pwd)
        TypeInto(f, "txtPassword2", Pwd)
        CloseForm(f)
        WaitActive(Of frmMain)()
    End Sub

    <Fact>
    Public Sub ExportAllToPssOpensWithExportPassword()
        Dim Dir As String = NewDir()
        RunProgram(Sub()
                       Sample(Path.Combine(Dir, "a.pss"))
                       GiveFile(Path.Combine(Dir, "e.pss"))
                       Click(fMain, "mnuExportAll")
                       ExportPassword("ex")
                       SaveAndClose()
                   End Sub)
        ' The exported file keeps the whole tree under its own name and opens only with the export
        ' password.
        Assert.Equal(New String() {"e.pss", " Work", " Banks", "  Mail", " Recycle Bin"}, TreeOf(Path.Combine(Dir, "e.pss"), "ex"))
        ' The source file still opens with its own password, so the export did not change it.
        Assert.Equal(New String() {"a.pss", " Work", " Banks", "  Mail", " Recycle Bin"}, TreeOf(Path.Combine(Dir, "a.pss"), "pw1"))
    End Sub

    <Fact>
    Public Sub ExportFolderToPssOpensWithExportPassword()
        Dim FileName As String = Path.Combine(NewDir(), "f.pss")
        RunProgram(Sub()
                       Sample(Path.Combine(NewDir(), "a.pss"))
                       SelectRow("Banks")
                       GiveFile(FileName)
                       ' Exporting a folder writes a file holding that folder with its records,
                       ' plus a Recycle Bin of its own.
                       Context("cmExport")
                       ExportPassword("ex")
                   End Sub)
        Assert.Equal(New String() {"f.pss", " Banks", "  Mail", " Recycle Bin"}, TreeOf(FileName, "ex"))
    End Sub

    <Fact>
    Public Sub ExportRecordToTxtWritesTheRecord()
        Dim FileName As String = Path.Combine(NewDir(), "r.txt")
        RunProgram(Sub()
                       Sample(Path.Combine(NewDir(), "a.pss"))
                       SelectRow("Mail")
                       ' With a record selected, the same context item reads "Export Record".
                       Assert.Equal("Export Record", DirectCast(Ctl(fMain, "cmExport"), MenuItem).Text)
                       GiveFile(FileName, 2)
                       Context("cmExport")
                   End Sub)
        ' The text export is an empty line, the record name, then one "Field: value" line per
        ' field.
        Assert.Equal(New String() {"", "Mail", "User Name: user1", "Password: secret"}, File.ReadAllLines(FileName))
    End Sub

    ' Job 18
    Private Sub NewFolderTemplate(ByVal m As frmManager, ByVal Name As String, Optional ByVal Icon As String = "Folder")
        Click(m, "mnuNew")
        Dim t As frmAddFolderTemplate = WaitActive(Of frmAddFolderTemplate)()
        TypeInto(t, "txtFolderName", Name)
        ' The icon is chosen by finding its name in column 0 of the icon grid; a name that is not
        ' listed gives IndexOf -1.
        Tap(Grid(t), CellPoint(Grid(t), Array.IndexOf(Column(Grid(t), 0), Icon), 0))
        CloseForm(t)
        WaitActive(Of frmManager)()
    End Sub

    <Fact>
    Public Sub FolderTemplatesAreSavedAndOfferedAfterRestart()
        RunProgram(Sub()
                       NewFile(Path.Combine(NewDir(), "a.pss"), "pw1")
                       Click(fMain, "mnuFMngr")
                       Dim m As frmManager = WaitActive(Of frmManager)()
                       NewFolderTemplate(m, "Bank", "bank.png")
                       NewFolderTemplate(m, "Shop")
                       NewFolderTemplate(m, "Tmp")
                       ' Delete removes Tmp, the last one added, and Move Up then puts Shop ahead
                       ' of Bank; tapping row 1 selects Bank for the rename to Banks.
                       Click(m, "mnuDelete")
                       Click(m, "mnuMoveUp")
                       Tap(Grid(m), CellPoint(Grid(m), 1, 0))
                       Click(m, "mnuEdit")
                       Dim t As frmAddFolderTemplate = WaitActive(Of frmAddFolderTemplate)()
                       TypeInto(t, "txtFolderName", "Banks")
                       CloseForm(t)
                       Assert.Equal(New String() {"Shop", "Banks"}, Column(Grid(WaitActive(Of frmManager)()), 0))
                       ' Yes is queued for the "Save Changes?" question the manager asks as it
                       ' closes.
                       Answer("Yes")
                       CloseForm(m)
                       Assert.Equal("Save Changes?", Messages.Last())
                   End Sub)
        RunProgram(Sub()
                       NewFile(Path.Combine(NewDir(), "a.pss"), "pw1")
                       Click(fMain, "mnuNewFld")
                       Dim s As frmSelectNew = WaitActive(Of frmSelectNew)()
                       ' Rows from 1 on list the plain Folder entry followed by the saved
                       ' templates in their saved order, so row 3 is Banks.
                       Assert.Equal(New String() {"Folder", "Shop", "Banks"}, Column(Grid(s), 0, 1))
                       Grid(s).Select(3, 0)
                       TypeInto(s, "txtNew", "My bank")
                       CloseForm(s)
                       WaitActive(Of frmMain)()
                       Assert.Equal(New String() {"a.pss", " My bank", " Recycle Bin"}, Tree())
                       ' The new folder shows the icon the template was given, compared pixel by
                       ' pixel.
                       Assert.True(SamePixels(fMain.FGTree.Rows(1).Node.Image, GetIconFromFile("bank.png", "folder")))
                   End Sub, True)
    End Sub

    ' Types into a cell of the record template's fields, by Edit.
    Private Sub EditField(ByVal t As frmAddRecordTemplate, ByVal Row As Integer, ByVal Col As Integer, ByVal Text As String)
        Dim g As C1FlexGrid = Grid(t)
        Tap(g, CellPoint(g, Row, Col))
        Click(t, "mnuEdit")
        ' Cells in the type column edit through a ComboBox, so the value is chosen as an item;
        ' other cells take plain text.
        If TypeOf g.Editor Is ComboBox Then DirectCast(g.Editor, ComboBox).SelectedItem = Text Else g.Editor.Text = Text
        ' FinishEditing(False) commits the edit instead of cancelling it.
        g.FinishEditing(False)
    End Sub

    <Fact>
    Public Sub RecordTemplateFieldsAreOfferedAfterRestart()
        RunProgram(Sub()
                       NewFile(Path.Combine(NewDir(), "a.pss"), "pw1")
                       Click(fMain, "mnuRMngr")
                       Dim m As frmManager = WaitActive(Of frmManager)()
                       Click(m, "mnuNew")
                       Dim t As frmAddRecordTemplate = WaitActive(Of frmAddRecordTemplate)()
                       TypeInto(t, "txtRecName", "Web")
                       ' Move Down with no field selected, in the template and in the list, does nothing.
                       Click(t, "mnuMoveDown")
                       ' Three new fields less the one removed by Delete leave two rows, which the
                       ' two names below fill.
                       For i As Integer = 1 To 3
                           Click(t, "mnuNew")
                       Next
                       Click(t, "mnuDelete")
                       EditField(t, 1, 0, "Login")
                       EditField(t, 2, 0, "Secret")
                       EditField(t, 2, 1, "PASSWORD")
                       ' Move Up lifts the selected field Secret above Login, the order the record
                       ' later shows.
                       Click(t, "mnuMoveUp")
                       CloseForm(t)
                       Assert.Equal(New String() {"Web"}, Column(Grid(WaitActive(Of frmManager)()), 0))
                       Click(m, "mnuMoveDown")
                       Answer("Yes")
                       CloseForm(m)
                   End Sub)
        RunProgram(Sub()
                       NewFile(Path.Combine(NewDir(), "a.pss"), "pw1")
                       AddItem("mnuNewRec", "Site", 2)
                       Dim d As frmDetails = WaitActive(Of frmDetails)()
                       ' A record made from the template lists its fields in the template's order,
                       ' Secret then Login.
                       Assert.Equal(New String() {"Secret", "Login"}, Column(d.FG, 1, 1))
                       ' The type chosen in the template reaches each row's UserData; Login was
                       ' never given a type and shows TEXT.
                       Assert.Equal(New Object() {"PASSWORD", "TEXT"}, New Object() {d.FG.Rows(1).UserData, d.FG.Rows(2).UserData})
                   End Sub, True)
    End Sub

    ' Job 20
    Private Function Items(ByVal f As Form, ByVal Name As String) As String()
        ' Cast(Of String) throws if any combo item is not a String.
        Return Combo(f, Name).Items.Cast(Of String)().ToArray()
    End Function

    <Fact>
    Public Sub SelectCryptographyListsAlgorithmsAndStoresTheChoice()
        Dim FileName As String = Path.Combine(NewDir(), "a.pss")
        RunProgram(Sub()
                       NewFile(FileName, "pw1")
                       Click(fMain, "mnuOptions")
                       Click(WaitActive(Of frmOptions)(), "cmdCrypto")
                       Dim c As frmSelectCrypt = WaitActive(Of frmSelectCrypt)()
                       ' Each list is compared whole, so an extra or missing entry fails.
                       Assert.Equal(New String() {"Microsoft Enhanced Cryptographic Provider v1.0"}, Items(c, "cmbProv"))
                       Assert.Equal(New String() {"SHA-1 (160 bits)", "MD5 (128 bits)"}, Items(c, "cmbHash"))
                       Assert.Equal(New String() {"RC2 (128 bits)", "DES (56 bits)", "3DES (168 bits)"}, Items(c, "cmbData"))
                       Choose(c, "cmbHash", "SHA-1 (160 bits)")
                       Choose(c, "cmbData", "RC2 (128 bits)")
                       CloseForm(c)
                       CloseForm(WaitActive(Of frmOptions)())
                       AddItem("mnuNewFld", "Banks")
                       SaveAndClose()
                   End Sub)
        RunProgram(Sub()
                       OpenSaved(FileName, "pw1")
                       Assert.Equal("SHA-1 (160 bits) + RC2 (128 bits)", FileAlgorithms())
                       Click(fMain, "mnuOptions")
                       Click(WaitActive(Of frmOptions)(), "cmdCrypto")
                       Dim c As frmSelectCrypt = WaitActive(Of frmSelectCrypt)()
                       ' The dialog reopened after a restart shows the stored choice, joined here
                       ' the same way File Info shows it.
                       Assert.Equal("SHA-1 (160 bits) + RC2 (128 bits)", Combo(c, "cmbHash").Text & " + " & Combo(c, "cmbData").Text)
                   End Sub, True)
    End Sub
End Class
