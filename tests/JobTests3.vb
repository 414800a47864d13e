Imports System.IO
Imports System.Linq

''' <summary>Jobs 21 to 28 of shared/JOBS.md: lock, Help menu, trial, closing, text pop-up menu.</summary>
Public Class JobTests3
    ''' <summary>
    ''' Matched only as the start of a message in ExpectExpired, so the shown message may carry more
    ''' text after this sentence.
    ''' </summary>
    Private Const Expired As String = "Trial period has expired."
    ''' <summary>
    ''' Compared whole against the Messages list, so it must be the exact text the program shows
    ''' when a changed file is closed.
    ''' </summary>
    Private Const SaveQuestion As String = "Do you want to save changes?"

    ''' <summary>
    ''' Looks the control up by name with Ctl and reads its Text; the cast fails if the name finds
    ''' something that is not a Control.
    ''' </summary>
    Private Shared Function Text(ByVal Owner As Object, ByVal Name As String) As String
        Return DirectCast(Ctl(Owner, Name), Control).Text
    End Function

    ''' <summary>Taps the button of the main window's toolbar.</summary>
    Private Shared Sub TapToolbar(ByVal m As frmMain, ByVal Button As Integer)
        ' The tap lands in the middle of the button's rectangle in toolbar coordinates: a button
        ' at X 0 with width 24 and Y 0 with height 22 is tapped at (12, 11). The tests here pass
        ' index 0, the button that locks the file.
        Dim Tb As ToolBar = DirectCast(Ctl(m, "Tb"), ToolBar)
        Dim r As Rectangle = Tb.Buttons(Button).Rectangle
        Tap(Tb, New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
    End Sub

    ''' <summary>
    ''' Shared by all tests. Browsed reads it line by line, and ExpectBrowser looks only at lines
    ''' added after its own count, so entries left by earlier tests do no harm.
    ''' </summary>
    Private Shared ReadOnly BrowserLog As String = Path.Combine(Path.GetTempPath(), "xdg-open.log")

    Private Shared Function Browsed() As String()
        ' A missing log counts as no addresses, so the first browser check in a run starts from
        ' zero.
        Return If(File.Exists(BrowserLog), File.ReadAllLines(BrowserLog), New String() {})
    End Function

    ''' <summary>Does what the user does and waits for the browser to get the address.</summary>
    Private Shared Sub ExpectBrowser(ByVal Address As String, ByVal UserAction As Action)
        ' Counted before the action so that an address already in the log from another test can
        ' not satisfy the wait.
        Dim Before As Integer = Browsed().Length
        UserAction()
        ' Waits until a line added after the action equals the address exactly; the second
        ' argument names what was awaited for the failure text.
        WaitFor(Function() Browsed().Skip(Before).Contains(Address), Address & " in the browser")
    End Sub

    ''' <summary>
    ''' Locking through toolbar button 0 adds " - Locked" to the root caption, collapses the root
    ''' and disables the lock button. A tap on the root row then asks for the password, and the
    ''' right one brings back the tree, the expansion and the button.
    ''' </summary>
    <Fact>
    Public Sub LockCollapsesTheTreeAndATapWithThePasswordUnlocks()
        RunProgram(Sub()
                       Dim m As frmMain = NewFile(Path.Combine(NewDir(), "a.pss"), "pw1")
                       AddItem("mnuNewFld", "Banks")
                       TapToolbar(m, 0)
                       Assert.Equal("a.pss - Locked", CStr(m.FGTree(0, 1)))
                       Assert.False(m.FGTree.Rows(0).Node.Expanded)
                       Assert.False(DirectCast(Ctl(m, "Tb"), ToolBar).Buttons(0).Enabled)
                       ' Row 0, column 1 holds the root caption, and the tap goes to that cell.
                       Tap(m.FGTree, CellPoint(m.FGTree, 0, 1))
                       Assert.Equal("Enter password to Unlock", Text(WaitActive(Of frmLogin)(), "lblDescr"))
                       Login("pw1")
                       WaitActive(Of frmMain)()
                       ' Tree lists the captions with one leading space per level, so " Banks"
                       ' sits directly under the root beside the bin.
                       Assert.Equal(New String() {"a.pss", " Banks", " Recycle Bin"}, Tree())
                       Assert.True(m.FGTree.Rows(0).Node.Expanded)
                       Assert.True(DirectCast(Ctl(m, "Tb"), ToolBar).Buttons(0).Enabled)
                   End Sub)
    End Sub

    ''' <summary>
    ''' Each wrong password raises "Try again?": No leaves the file locked, Yes asks once more. The
    ''' answers are set before the Login call that leads to the question, and two wrong tries give
    ''' two messages.
    ''' </summary>
    <Fact>
    Public Sub UnlockRefusesAWrongPassword()
        RunProgram(Sub()
                       Dim m As frmMain = NewFile(Path.Combine(NewDir(), "a.pss"), "pw1")
                       TapToolbar(m, 0)
                       Tap(m.FGTree, CellPoint(m.FGTree, 0, 1))
                       ' Set before the wrong login so the refusal question gets No and control
                       ' goes back to frmMain, still locked.
                       Answer("No")
                       Login("wrong")
                       WaitActive(Of frmMain)()
                       Assert.Equal("a.pss - Locked", CStr(m.FGTree(0, 1)))
                       Tap(m.FGTree, CellPoint(m.FGTree, 0, 1))
                       Answer("Yes")
                       Login("wrong")
                       ' After Yes to the second refusal the login screen stays for another try,
                       ' which the right password passes.
                       Login("pw1")
                       WaitActive(Of frmMain)()
                       Assert.Equal("a.pss", CStr(m.FGTree(0, 1)))
                       Assert.Equal(New String() {"Wrong Password. Try again?", "Wrong Password. Try again?"}, Messages)
                   End Sub)
    End Sub

    ''' <summary>
    ''' The menu bar of a locked window also leads to the unlock login.
    ''' </summary>
    <Fact>
    Public Sub LockedMenuBarTapAsksForThePassword()
        RunProgram(Sub()
                       Dim m As frmMain = NewFile(Path.Combine(NewDir(), "a.pss"), "pw1")
                       TapToolbar(m, 0)
                       TapMenuBar(m)
                       Assert.Equal("Enter password to Unlock", Text(WaitActive(Of frmLogin)(), "lblDescr"))
                   End Sub)
    End Sub

    ''' <summary>
    ''' A file that was never written shows "Not saved" as its date. After saving and reopening, the
    ''' date is the file's last write time formatted by DateTime.ToString in the current culture,
    ''' and the provider line is shown as well.
    ''' </summary>
    <Fact>
    Public Sub FileInfoShowsNameDateAndCryptographyOfTheFile()
        Dim FileName As String = Path.Combine(NewDir(), "a.pss")
        Dim Algs As String = "MD5 (128 bits) + 3DES (168 bits)"
        RunProgram(Sub()
                       Click(NewFile(FileName, "pw1"), "mnuFileInfo")
                       Dim f As frmFileInfo = WaitActive(Of frmFileInfo)()
                       Assert.Equal({"a.pss", "Not saved", Algs}, {Text(f, "lblFFileName"), Text(f, "lblFModif"), Text(f, "lblFAlgs")})
                       CloseForm(f)
                       AddItem("mnuNewFld", "Banks")
                       ' The new folder is a change, so SaveAndClose writes the file that the
                       ' second run opens.
                       SaveAndClose()
                   End Sub)
        ' The second run passes True and opens the file the first run left, with the same
        ' password.
        RunProgram(Sub()
                       Click(OpenFile(FileName, "pw1"), "mnuFileInfo")
                       Dim f As frmFileInfo = WaitActive(Of frmFileInfo)()
                       Assert.Equal({"a.pss", File.GetLastWriteTime(FileName).ToString(), "Microsoft Enhanced Cryptographic Provider v1.0", Algs},
                                    {Text(f, "lblFFileName"), Text(f, "lblFModif"), Text(f, "lblFCrypt"), Text(f, "lblFAlgs")})
                       CloseForm(f)
                       WaitActive(Of frmMain)()
                   End Sub, True)
    End Sub

    ''' <summary>
    ''' The expected version comes from the assembly that holds frmAbout, so the test follows any
    ''' version change; with no registration stored the window shows the trial line.
    ''' </summary>
    <Fact>
    Public Sub AboutShowsVersionAndTrialStatus()
        RunProgram(Sub()
                       Click(NewFile(Path.Combine(NewDir(), "a.pss"), "pw1"), "mnuAbout")
                       Dim f As frmAbout = WaitActive(Of frmAbout)()
                       Assert.Equal("version: " & GetType(frmAbout).Assembly.GetName().Version.ToString(), Text(f, "lblProduct"))
                       Assert.Equal("Registered to:" & vbCrLf & "None / Trial Period", Text(f, "lblReg"))
                       CloseForm(f)
                       WaitActive(Of frmMain)()
                   End Sub)
    End Sub

    ''' <summary>
    ''' The order button of the registration window sends this address, query included, to the
    ''' browser.
    ''' </summary>
    <Fact>
    Public Sub OnlineOrderOpensTheOrderPage()
        RunProgram(Sub()
                       Click(NewFile(Path.Combine(NewDir(), "a.pss"), "pw1"), "mnuReg")
                       ExpectBrowser("http://www.order-site.example/index.htm?1", Sub() Click(WaitActive(Of frmReg)(), "cmdOrder"))
                   End Sub)
    End Sub

    ''' <summary>
    ''' Closing the code window with a key the program refuses asks "Try again?". Yes keeps the same
    ''' window open with the whole code selected for retyping; No lets it close. The second run then
    ''' reads the settings and finds none of the three values stored.
    ''' </summary>
    <Fact>
    Public Sub WrongRegistrationCodeIsRefusedAndNothingStored()
        RunProgram(Sub()
                       Click(NewFile(Path.Combine(NewDir(), "a.pss"), "pw1"), "mnuReg")
                       Click(WaitActive(Of frmReg)(), "cmdRegister")
                       Dim f As frmEnterRegCode = WaitActive(Of frmEnterRegCode)()
                       TypeInto(f, "txtUserName", "John Smith")
                       TypeInto(f, "txtUserMail", "john@example.com")
                       TypeInto(f, "txtUserCode", "ABCD-1234")
                       ' Set before CloseForm, since closing is what checks the code and asks the
                       ' question.
                       Answer("Yes")
                       CloseForm(f)
                       ' Assert.Same proves the very same window is still active, not a new one.
                       Assert.Same(f, WaitActive(Of frmEnterRegCode)())
                       Assert.Equal("ABCD-1234", f.txtUserCode.SelectedText)
                       Answer("No")
                       CloseForm(f)
                       CloseForm(WaitActive(Of frmReg)())
                       ' Closing the main window leads back to the Open screen; the two
                       ' registration messages are the only ones, so no save question came for the
                       ' unchanged file.
                       CloseForm(WaitActive(Of frmMain)())
                       WaitActive(Of frmOpenRecent)()
                       Assert.Equal(Enumerable.Repeat("Incorrect registration key or email. Try again?", 2), Messages)
                   End Sub)
        RunProgram(Sub()
                       ' Each value must be Nothing or empty; the key name in the failure text
                       ' tells which one was kept.
                       For Each s As String In {"RegName", "RegMail", "RegCode"}
                           Assert.True(String.IsNullOrEmpty(CStr(g_cSettings(s, Nothing).Value)), s & " was stored")
                       Next
                   End Sub, True)
    End Sub

    <Fact>
    Public Sub HomePageOpensInTheBrowser()
        RunProgram(Sub()
                       Dim m As frmMain = NewFile(Path.Combine(NewDir(), "a.pss"), "pw1")
                       ExpectBrowser("http://www.vaultapp.example", Sub() Click(m, "mnuHomePage"))
                   End Sub)
    End Sub

    ''' <summary>The one message since the last check said the trial has expired.</summary>
    Private Shared Sub ExpectExpired(ByVal What As String)
        ' Exactly one message is allowed; on failure the text lists What and every message joined
        ' with " | ".
        Assert.True(Messages.Count = 1 AndAlso Messages(0).StartsWith(Expired), What & ": " & String.Join(" | ", Messages))
        ' Cleared so the next call sees only the messages raised after it.
        Messages.Clear()
    End Sub

    ''' <summary>
    ''' A trial start 40 days back is past the 30 days allowed, so each menu in the loop leaves
    ''' frmMain active with one expiry message, and closing the changed file gives that message in
    ''' place of the save question. Nothing is written: the folder stays empty and neither template
    ''' file appears in AppDir.
    ''' </summary>
    <Fact>
    Public Sub ExpiredTrialSavesExportsGeneratesAndManagesNothing()
        Dim Dir As String = NewDir()
        RunProgram(Sub()
                       Dim m As frmMain = NewFile(Path.Combine(Dir, "a.pss"), "pw1")
                       ' Set after NewFile, so the file opens during the trial and only the later
                       ' actions meet the expiry.
                       g_cSettings("TrialStart", Nothing).Value = Today.AddDays(-40).ToString("yyyy-MM-dd")
                       AddItem("mnuNewFld", "Banks")
                       ' all.txt is supplied beforehand as the export target; the empty folder
                       ' checked after the run shows the refused export wrote nothing.
                       GiveFile(Path.Combine(Dir, "all.txt"), 2)
                       For Each Item As String In {"mnuExportAll", "mnuSaveAs", "mnuPwdGen", "mnuFMngr", "mnuRMngr"}
                           Click(m, Item)
                           Assert.Same(m, WaitActive(Of frmMain)())
                           ExpectExpired(Item)
                       Next
                       CloseForm(m)
                       WaitActive(Of frmOpenRecent)()
                       ExpectExpired("closing a changed file")
                   End Sub)
        Assert.Empty(Directory.GetFiles(Dir))
        Assert.False(File.Exists(Path.Combine(AppDir, "Foldertemplates.dat")) Or File.Exists(Path.Combine(AppDir, "Recordtemplates.dat")))
    End Sub

    ''' <summary>Tools > Password Generator, Generate and its copy button; gives the password.</summary>
    Private Shared Function CopyGeneratedPassword(ByVal m As frmMain) As String
        ' Opens the generator, makes a password, then taps the last PictureButton of the form at
        ' (8, 8), a point inside it near its corner.
        Click(m, "mnuPwdGen")
        Dim g As frmPwdGen = WaitActive(Of frmPwdGen)()
        Click(g, "cmdGenerate")
        Tap(g.Controls.OfType(Of PictureButton)().Last(), New Point(8, 8))
        ' Read before CloseForm, while the form and its text box still exist.
        CopyGeneratedPassword = Text(g, "txtPassword")
        CloseForm(g)
        WaitActive(Of frmMain)()
    End Function

    ''' <summary>
    ''' Two questions come in order, the save question for the new folder and then "Clear
    ''' Clipboard?", and both answers are set together. Yes to both writes the file and leaves the
    ''' clipboard empty.
    ''' </summary>
    <Fact>
    Public Sub ClosingSavesClearsTheClipboardAndClosingTheOpenScreenEnds()
        Dim FileName As String = Path.Combine(NewDir(), "a.pss")
        RunProgram(Sub()
                       Dim m As frmMain = NewFile(FileName, "pw1")
                       AddItem("mnuNewFld", "Banks")
                       ' The clipboard must hold exactly the text shown in the generator after the
                       ' copy tap.
                       Assert.Equal(CopyGeneratedPassword(m), Windows.Forms.Clipboard.GetText())
                       Answer("Yes", "Yes")
                       CloseForm(m)
                       Dim o As frmOpenRecent = WaitActive(Of frmOpenRecent)()
                       Assert.Equal({SaveQuestion, "Clear Clipboard?"}, Messages)
                       Assert.True(File.Exists(FileName))
                       Assert.Equal("", Windows.Forms.Clipboard.GetText())
                       ' Closed without pumping: the quit message is for the program's own loop, after the script.
                       o.Close()
                       Assert.True(o.IsDisposed)
                   End Sub)
    End Sub

    ''' <summary>
    ''' With no item added the file is unchanged, so the clipboard question is the only one; No
    ''' leaves the generated password on the clipboard after the window closes.
    ''' </summary>
    <Fact>
    Public Sub ClearClipboardNoKeepsTheCopiedText()
        RunProgram(Sub()
                       Dim m As frmMain = NewFile(Path.Combine(NewDir(), "a.pss"), "pw1")
                       Dim Pwd As String = CopyGeneratedPassword(m)
                       Answer("No")
                       CloseForm(m)
                       WaitActive(Of frmOpenRecent)()
                       Assert.Equal({"Clear Clipboard?"}, Messages)
                       Assert.Equal(Pwd, Windows.Forms.Clipboard.GetText())
                   End Sub)
    End Sub

    ''' <summary>
    ''' Cancel to the save question keeps the same window and its new folder; No then closes without
    ''' writing, so the file never exists.
    ''' </summary>
    <Fact>
    Public Sub SaveQuestionCancelKeepsTheWindowAndNoDropsTheChanges()
        Dim FileName As String = Path.Combine(NewDir(), "a.pss")
        RunProgram(Sub()
                       Dim m As frmMain = NewFile(FileName, "pw1")
                       AddItem("mnuNewFld", "Banks")
                       Answer("Cancel")
                       CloseForm(m)
                       Assert.Same(m, WaitActive(Of frmMain)())
                       Assert.Equal(New String() {"a.pss", " Banks", " Recycle Bin"}, Tree())
                       Answer("No")
                       CloseForm(m)
                       WaitActive(Of frmOpenRecent)()
                       Assert.Equal({SaveQuestion, SaveQuestion}, Messages)
                   End Sub)
        Assert.False(File.Exists(FileName))
    End Sub

    ''' <summary>
    ''' Uses the text boxes of the registration-code window; cmTextPopup is the shared pop-up menu
    ''' that the tap on a box opens.
    ''' </summary>
    <Fact>
    Public Sub TextPopupCutsCopiesAndPastesThroughTheClipboard()
        RunProgram(Sub()
                       Click(NewFile(Path.Combine(NewDir(), "a.pss"), "pw1"), "mnuReg")
                       Click(WaitActive(Of frmReg)(), "cmdRegister")
                       Dim f As frmEnterRegCode = WaitActive(Of frmEnterRegCode)()
                       ' Copy: the tap that opens the menu clears the selection, the menu copies it still.
                       TypeInto(f, "txtUserName", "John Smith")
                       ' Select(5, 5) picks characters 5 to 9 of "John Smith", that is "Smith".
                       f.txtUserName.Select(5, 5)
                       Tap(f.txtUserName, New Point(3, 5))
                       Click(cmTextPopup, "mnuCopy")
                       Assert.Equal("Smith", Windows.Forms.Clipboard.GetText())
                       Assert.Equal("John Smith", f.txtUserName.Text)
                       ' Paste at the caret, then over a selection.
                       TypeInto(f, "txtUserMail", "Mr ")
                       ' The tap near the right end puts the caret after "Mr ", so the paste
                       ' appends: "Mr " and "Smith" give "Mr Smith".
                       Tap(f.txtUserMail, New Point(f.txtUserMail.Width - 4, 5))
                       Click(cmTextPopup, "mnuPaste")
                       Assert.Equal("Mr Smith", f.txtUserMail.Text)
                       ' Select(0, 2) covers "Mr"; pasting "Smith" over it leaves "Smith" followed
                       ' by " Smith", that is "Smith Smith".
                       f.txtUserMail.Select(0, 2)
                       Tap(f.txtUserMail, New Point(3, 5))
                       Click(cmTextPopup, "mnuPaste")
                       Assert.Equal("Smith Smith", f.txtUserMail.Text)
                       ' Cut.
                       f.txtUserName.Focus()
                       ' Focus has just moved back from the mail box, where the last paste was.
                       ' "John " is characters 0 to 4; cutting it leaves "Smith" and puts "John "
                       ' on the clipboard.
                       f.txtUserName.Select(0, 5)
                       Tap(f.txtUserName, New Point(3, 5))
                       Click(cmTextPopup, "mnuCut")
                       Assert.Equal("Smith", f.txtUserName.Text)
                       Assert.Equal("John ", Windows.Forms.Clipboard.GetText())
                   End Sub)
    End Sub

    ' 28. The menu of a right click (the tap-and-hold) works on its own box: an empty clipboard
    ' pastes nothing; neither a selection of the box tapped before nor an old one of its own is used.
    <Fact>
    Public Sub TextPopupWorksOnTheBoxItOpensOn()
        ' GiveFile supplies the name before cmdNew, which leads to frmNewPwd for the new file; its
        ' hint and confirm boxes are the two boxes under test.
        RunProgram(Sub()
                       GiveFile(Path.Combine(NewDir(), "a.pss"))
                       Click(WaitActive(Of frmOpenRecent)(), "cmdNew")
                       Dim f As frmNewPwd = WaitActive(Of frmNewPwd)()
                       Dim Hint As TextBox = DirectCast(Ctl(f, "txtUserHint"), TextBox)
                       Dim Confirm As TextBox = DirectCast(Ctl(f, "txtPassword2"), TextBox)
                       ' The clipboard is emptied first, so the first Paste must leave "alpha
                       ' beta" unchanged.
                       Windows.Forms.Clipboard.Clear()
                       TypeInto(f, "txtUserHint", "alpha beta")
                       RightClick(Hint, New Point(3, 5), "Paste")
                       Assert.Equal("alpha beta", Hint.Text)
                       ' Select(6, 4) is "beta", which Copy puts on the clipboard.
                       Hint.Select(6, 4)
                       RightClick(Hint, New Point(3, 5), "Copy")
                       ' The confirm box gets "beta" alone, taken from the clipboard and not from
                       ' the hint box's selection.
                       Tap(Confirm, New Point(3, 5))
                       RightClick(Confirm, New Point(3, 5), "Paste")
                       Assert.Equal("beta", Confirm.Text)
                       Hint.Focus()
                       ' Select(10, 0) is an empty selection at the end of "alpha beta". Cut then
                       ' removes nothing and leaves "beta" on the clipboard, so the box's earlier
                       ' selection of "beta" is not reused; Paste at the end gives "alpha
                       ' betabeta".
                       Hint.Select(10, 0)
                       RightClick(Hint, New Point(3, 5), "Cut")
                       Assert.Equal("alpha beta", Hint.Text)
                       RightClick(Hint, New Point(3, 5), "Paste")
                       Assert.Equal("alpha betabeta", Hint.Text)
                   End Sub)
    End Sub
End Class
