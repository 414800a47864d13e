Imports System.IO
Imports System.Xml

''' <summary>The rules the jobs rest on (file format, keys, trial, IDs, bin, Find, text export,
''' templates), each checked where it can break: its branches and error paths.</summary>
Public Class RuleTests

#Region "Helpers"
    ''' <summary>Writes the XML as the program saves an open file: with its password and hint.</summary>
    Private Shared Sub Write(ByVal FileName As String, ByVal Pwd As String, ByVal Hint As String, ByVal Xml As String)
        ' The globals are set first because EncryptData takes only the name and the text, so the
        ' password and hint must already be in place; EncryptData must report success.
        OpenedFile = FileName : UserPwd = Pwd : UserHint = Hint
        GetCryptInfo(False)
        Assert.True(EncryptData(FileName, Xml))
    End Sub

    ''' <summary>An item's XML; Id 0 leaves its IID out.</summary>
    Private Shared Function Item(ByVal Type As String, ByVal Id As Integer, ByVal Name As String, ByVal Inner As String) As String
        ' With Id 5, Item("FOLDER", 5, "F", "") gives
        ' <FOLDER><IID>5</IID><NAME>F</NAME><ICON>FOLDER</ICON></FOLDER>; with Id 0 the IID
        ' element is left out. The type doubles as the ICON text, and names and inner text go in
        ' unescaped, so they must already be valid XML.
        Return "<" & Type & ">" & If(Id > 0, "<IID>" & Id & "</IID>", "") & "<NAME>" & Name & "</NAME><ICON>" & Type & "</ICON>" & Inner & "</" & Type & ">"
    End Function

    Private Shared Function Fld(ByVal Id As Integer, ByVal Name As String, ByVal Inner As String) As String
        Return Item("FOLDER", Id, Name, Inner)
    End Function

    ''' <summary>A record with fields given as name, value, name, value...</summary>
    Private Shared Function Rec(ByVal Id As Integer, ByVal Name As String, ByVal ParamArray NameValues() As String) As String
        ' Fields are numbered from 1 in pair order: Rec(2, "R", "User Name", "u", "Password", "p")
        ' gives field 1, User Name = u, and field 2, Password = p, both of TYPE TEXT. With no
        ' pairs, FIELDS is empty.
        Dim f As String = ""
        For i As Integer = 0 To NameValues.Length - 1 Step 2
            f &= "<FIELD><ID>" & (i \ 2 + 1) & "</ID><TYPE>TEXT</TYPE><NAME>" & NameValues(i) & "</NAME><VALUE>" & NameValues(i + 1) & "</VALUE></FIELD>"
        Next
        Return Item("RECORD", Id, Name, "<FIELDS>" & f & "</FIELDS>")
    End Function

    Private Shared Function Doc(ByVal LastId As Integer, ByVal Items As String, Optional ByVal Bin As String = "") As String
        ' LASTID, present only when LastId is above 0, is the first child of ROOT, ahead of the
        ' items; Bin goes inside GARBAGE, which is always written, even empty. Doc(0, "") gives
        ' <ROOT><GARBAGE></GARBAGE></ROOT>.
        Return "<ROOT>" & If(LastId > 0, "<LASTID>" & LastId & "</LASTID>", "") & Items & "<GARBAGE>" & Bin & "</GARBAGE></ROOT>"
    End Function

    ''' <summary>Makes the file and opens it through the Open screen.</summary>
    Private Shared Sub Opened(ByVal Xml As String)
        ' Each call takes a fresh folder, so files from other tests never clash; the password is
        ' pw1 and the hint empty.
        Dim FileName As String = Path.Combine(NewDir(), "t.pss")
        Write(FileName, "pw1", "", Xml)
        OpenFile(FileName, "pw1")
    End Sub

    ''' <summary>The open document's IIDs in document order.</summary>
    Private Shared Function Ids() As List(Of String)
        Dim l As New List(Of String)
        ' GetElementsByTagName walks the whole document in order, so nested items and items in the
        ' bin all appear.
        For Each e As XmlElement In xmlDoc.GetElementsByTagName("IID")
            l.Add(e.InnerText)
        Next
        Return l
    End Function

    ''' <summary>The NAME of the document's item with that IID.</summary>
    Private Shared Function Named(ByVal Id As String) As String
        For Each e As XmlElement In xmlDoc.GetElementsByTagName("IID")
            ' The default indexer of the parent node gives its child element named NAME. The
            ' result is Nothing when no element has the IID.
            If e.InnerText = Id Then Return e.ParentNode("NAME").InnerText
        Next
        Return Nothing
    End Function

    Private Shared Function LastId() As String
        ' Joins the name of the root's first child with the LASTID text, so "LASTID=9" checks both
        ' that LASTID leads the root and its value. It throws if the document has no LASTID.
        Return xmlDoc.DocumentElement.FirstChild.Name & "=" & xmlDoc.GetElementsByTagName("LASTID")(0).InnerText
    End Function

    Private Shared Function Key(ByVal Caption As String) As String
        ' The tree keeps each item's IID in the row's UserData; the row is looked up by caption,
        ' so captions passed to Key must be unique in the tree.
        Return CStr(fMain.FGTree.Rows(RowOf(Caption)).UserData)
    End Function

    Private Shared Function BinFull() As Boolean
        ' The pictures are compared through their PNG encodings rather than as Image objects. A
        ' picture that is neither the full nor the empty bin fails the test instead of giving
        ' False.
        Dim Pic As Image = fMain.FGTree.Rows(RowOf("Recycle Bin")).Node.Image
        If Png(Pic) = Png(GetResImage("bin(full)")) Then Return True
        Assert.Equal(Png(GetResImage("bin(empty)")), Png(Pic))
        Return False
    End Function

    Private Shared Function Png(ByVal Pic As Image) As String
        Dim s As New MemoryStream
        Pic.Save(s, Imaging.ImageFormat.Png)
        Return Convert.ToBase64String(s.ToArray())
    End Function

    Private Shared Sub DragOnto(ByVal Src As String, ByVal Dest As String)
        Dim g As C1.Win.C1FlexGrid.C1FlexGrid = fMain.FGTree
        ' Drags from the caption cell of the source row to the caption cell of the target row.
        Drag(g, CellPoint(g, RowOf(Src), 1), CellPoint(g, RowOf(Dest), 1))
    End Sub

    Private Shared Function ExportText(ByVal Menu As String) As String
        Dim FileName As String = Path.Combine(NewDir(), "e.txt")
        ' The file name is supplied before the click, and the file is read as soon as Click
        ' returns, so the export must be finished by then.
        GiveFile(FileName, 2)
        Click(WaitActive(Of frmMain)(), Menu)
        Return File.ReadAllText(FileName)
    End Function

    ''' <summary>Find with the check boxes set; the result rows as type|caption|key.</summary>
    Private Shared Function Find(ByVal f As frmFind, ByVal Text As String, ByVal Folders As Boolean, ByVal Records As Boolean, ByVal Fields As Boolean) As String()
        ' All three boxes are set on every call, so the settings of an earlier search never carry
        ' over.
        DirectCast(Ctl(f, "chkFolder"), CheckBox).Checked = Folders
        DirectCast(Ctl(f, "chkRecord"), CheckBox).Checked = Records
        DirectCast(Ctl(f, "chkField"), CheckBox).Checked = Fields
        TypeInto(f, "txtFind", Text)
        Click(f, "cmdFind")
        Dim g As C1.Win.C1FlexGrid.C1FlexGrid = Ctl(f, "fgList")
        Dim Rows As New List(Of String)
        ' Row 0 is the grid's header and is skipped; each result row gives type, caption and the
        ' key kept in UserData.
        For r As Integer = 1 To g.Rows.Count - 1
            Rows.Add(g(r, 0) & "|" & g(r, 1) & "|" & g.Rows(r).UserData)
        Next
        Return Rows.ToArray()
    End Function
#End Region

#Region ".pss format"
    ''' <summary>
    ''' For each hint, the hint is read back without the password, the text with non-ASCII letters
    ''' comes back whole with pw1, and pw2 makes DecryptData fail and leave Data Nothing. Each round
    ''' writes over the same file.
    ''' </summary>
    <Fact>
    Public Sub PssFileGivesBackItsTextAndHintAndRefusesAWrongPassword()
        Dim FileName As String = Path.Combine(NewDir(), "r.pss")
        RunProgram(Sub()
                       ' The first hint leaves the header two bytes short of a multiple of four, so it is padded.
                       For Each Hint As String In New String() {"my hint2", "my hint"}
                           Write(FileName, "pw1", Hint, "<ROOT>Grüße</ROOT>")
                           Assert.True(GetRestoreHint(FileName))
                           Assert.Equal(Hint, RestoreUserHint)
                           Dim Data As String = Nothing
                           RestoreUserPwd = "pw1"
                           Assert.True(DecryptData(FileName, Data))
                           Assert.Equal("<ROOT>Grüße</ROOT>", Data)
                           Data = Nothing
                           RestoreUserPwd = "pw2"
                           Assert.False(DecryptData(FileName, Data))
                           Assert.Null(Data)
                       Next
                   End Sub)
    End Sub

    ''' <summary>
    ''' Each name damages a freshly written file in its own way; GetRestoreHint and DecryptData must
    ''' both refuse it, and Browse on the Open screen must show no login for it.
    ''' </summary>
    <Fact>
    Public Sub AFileNotTheProgramsOrWithADamagedHeaderIsRefused()
        Dim d As String = NewDir()
        For Each Name As String In New String() {"toolong", "garbled", "text", "short"}
            Dim f As String = Path.Combine(d, Name & ".pss")
            RunProgram(Sub()
                           Write(f, "pw1", "h", Doc(0, ""))
                           ' The first four bytes, read as an Int32, give the header length, and
                           ' the header follows from offset 4.
                           Dim b() As Byte = File.ReadAllBytes(f)
                           Select Case Name
                               Case "toolong" : BitConverter.GetBytes(b.Length).CopyTo(b, 0)   ' header said to be longer than the file
                               Case "garbled" : Array.Clear(b, 4, BitConverter.ToInt32(b, 0))   ' header bytes wiped
                               Case "text" : b = Text.Encoding.ASCII.GetBytes("Just a text file, not a password file.")
                               ' Two bytes are fewer than the four that the length needs.
                               Case "short" : b = New Byte() {1, 0}
                           End Select
                           File.WriteAllBytes(f, b)
                           Dim Data As String = Nothing
                           RestoreUserPwd = "pw1"
                           Assert.False(GetRestoreHint(f), Name)
                           Assert.False(DecryptData(f, Data), Name)
                           ' Browse on the Open screen leads to no login for it.
                           GiveFile(f)
                           Click(WaitActive(Of frmOpenRecent)(), "cmdBrowse")
                           ' Either no login form was ever made or it is hidden; both count as a
                           ' refusal.
                           Assert.True(fLogin Is Nothing OrElse Not fLogin.Visible, Name)
                       End Sub)
        Next
    End Sub
#End Region

#Region "Registration and trial"
    ''' <summary>
    ''' The cases are an empty code; 24 and 26 characters, with and without dashes between
    ''' five-character groups; 25 characters, with and without dashes; and two codes of one repeated
    ''' letter. Each must make RegMeNow return False for this name and mail.
    ''' </summary>
    <Fact>
    Public Sub RegistrationCodesOfTheWrongLengthOrContentAreRefused()
        RunProgram(Sub()
                       For Each Code As String In New String() {"", "E7F6JKV89ALGH5MP0N1UB2DQ", "E7F6JKV89ALGH5MP0N1UB2DQ3X",
                                                                "E7F6J-KV89A-LGH5M-P0N1U-B2DQ", "E7F6J-KV89A-LGH5M-P0N1U-B2DQ3X",
                                                                "E7F6JKV89ALGH5MP0N1UB2DQ3", "E7F6J-KV89A-LGH5M-P0N1U-B2DQ3",
                                                                "IIIIIIIIIIIIIIIIIIIIIIIII", "EEEEE-EEEEE-EEEEE-EEEEE-EEEEE"}
                           Assert.False(RegMeNow(Code, "John Smith", "john@example.com"), Code)
                       Next
                   End Sub)
    End Sub

    <Fact>
    Public Sub TheTrialLasts30DaysAndAStartInTheFutureEndsIt()
        RunProgram(Sub()
                       ' A first start begins the trial today.
                       Assert.True(AccessGranted())
                       ' Stored as yyyy-MM-dd, the same form the loop below writes back.
                       Assert.Equal(Today.ToString("yyyy-MM-dd"), g_cSettings("TrialStart", Nothing).Value)
                       ' A start 29 days back or today is granted; 30 or 365 days back and one day
                       ' ahead are refused, so the trial covers day 0 through day 29 and a future
                       ' start ends it. Invariant culture keeps the written date independent of
                       ' the machine's calendar.
                       For Each Days As Integer In New Integer() {-29, -30, -365, 1, 0}
                           g_cSettings("TrialStart", Nothing).Value = Today.AddDays(Days).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                           Assert.True(AccessGranted() = (Days = 0 Or Days = -29), "start " & Days & " days from today")
                       Next
                       ' A value that does not parse as a date is refused too.
                       g_cSettings("TrialStart", Nothing).Value = "some day"
                       Assert.False(AccessGranted())
                   End Sub)
    End Sub
#End Region

#Region "IDs"
    ''' <summary>
    ''' Doc(7, ...) holds IIDs 3 and 7 with LASTID 7; two new folders take 8 and 9, and LASTID
    ''' follows to 9. The IID order 8, 9, 3, 7 shows the new folders go in ahead of the existing
    ''' items.
    ''' </summary>
    <Fact>
    Public Sub EachNewItemTakesTheNextIdFromLastId()
        RunProgram(Sub()
                       Opened(Doc(7, Fld(3, "F", "") & Rec(7, "R")))
                       AddItem("mnuNewFld", "G")
                       AddItem("mnuNewFld", "H")
                       Assert.Equal("8", Key("G"))
                       Assert.Equal("9", Key("H"))
                       Assert.Equal("LASTID=9", LastId())
                       Assert.Equal(New String() {"8", "9", "3", "7"}, Ids().ToArray())
                   End Sub)
    End Sub

    ''' <summary>
    ''' With no IIDs and no LASTID, opening numbers the items in document order, bin included: F 1,
    ''' R1 inside it 2, R2 3, R3 in the bin 4, and sets LASTID to 4. The tree keys match, and the
    ''' next new folder takes 5.
    ''' </summary>
    <Fact>
    Public Sub AFileWithoutIdsIsNumberedInDocumentOrderOnOpening()
        RunProgram(Sub()
                       Opened(Doc(0, Fld(0, "F", Rec(0, "R1", "User Name", "u")) & Rec(0, "R2"), Rec(0, "R3")))
                       Assert.Equal(New String() {"1", "2", "3", "4"}, Ids().ToArray())
                       Assert.Equal(New String() {"F", "R1", "R2", "R3"}, New String() {Named("1"), Named("2"), Named("3"), Named("4")})
                       Assert.Equal(New String() {"1", "2", "3", "4"}, New String() {Key("F"), Key("R1"), Key("R2"), Key("R3")})
                       Assert.Equal("LASTID=4", LastId())
                       SelectRow("R2")
                       AddItem("mnuNewFld", "G")
                       Assert.Equal("5", Key("G"))
                   End Sub)
    End Sub

    ''' <summary>
    ''' Duplicating F copies G and R under "Copy of F", and the three copies take IIDs 5, 6 and 7
    ''' after LASTID 4, giving seven distinct IIDs. Rows 1 to 7 are F, G, R, the copy's three rows
    ''' and S.
    ''' </summary>
    <Fact>
    Public Sub DuplicateGivesTheCopyAndItsWholeSubtreeNewIds()
        RunProgram(Sub()
                       Opened(Doc(4, Fld(1, "F", Fld(2, "G", Rec(3, "R"))) & Rec(4, "S")))
                       SelectRow("F")
                       Click(fMain, "mnuDuplicate")
                       Assert.Equal(New String() {"t.pss", " F", "  G", "   R", " Copy of F", "  G", "   R", " S", " Recycle Bin"}, Tree())
                       Dim All As List(Of String) = Ids()
                       Assert.Equal(7, All.Count)
                       Assert.Equal(7, New HashSet(Of String)(All).Count)
                       Assert.Equal("LASTID=7", LastId())
                       ' Each row of the copy has its own element under its key, and the original keeps its keys.
                       For r As Integer = 1 To 7
                           Assert.Equal(CStr(fMain.FGTree(r, 1)), Named(CStr(fMain.FGTree.Rows(r).UserData)))
                       Next
                       ' Rows 2 and 3 are read by index because "G" and "R" now appear twice, and
                       ' a lookup by caption could not tell them apart.
                       Assert.Equal(New String() {"1", "2", "3"}, New String() {Key("F"), CStr(fMain.FGTree.Rows(2).UserData), CStr(fMain.FGTree.Rows(3).UserData)})
                   End Sub)
    End Sub
#End Region

#Region "Recycle bin"
    ''' <summary>
    ''' mnuDelete moves F with R into the bin; there, new items and edits are disabled, and
    ''' cmDelete1 removes F and R from the document after a confirmation naming F. Only S's IID 3 is
    ''' left and the bin picture turns empty.
    ''' </summary>
    <Fact>
    Public Sub AFolderDeletedInsideTheBinGoesForGoodWithItsContents()
        RunProgram(Sub()
                       Opened(Doc(3, Fld(1, "F", Rec(2, "R")) & Rec(3, "S")))
                       SelectRow("F")
                       ' Set before the first delete, which asks for confirmation.
                       Answer("Yes")
                       Click(fMain, "mnuDelete")
                       Assert.Equal(New String() {"t.pss", " S", " Recycle Bin", "  F", "   R"}, Tree())
                       Assert.True(BinFull())
                       ' Inside the bin an item can not take new items nor be edited.
                       SelectRow("F")
                       Assert.False(DirectCast(Ctl(fMain, "mnuNew"), MenuItem).Enabled Or DirectCast(Ctl(fMain, "mnEdit"), MenuItem).Enabled)
                       Answer("Yes")
                       Click(fMain, "cmDelete1")
                       ' The last message is checked, so the confirmation of the first delete does
                       ' not count.
                       Assert.Equal("Are you sure you want to delete 'F' and all its contents?", Messages(Messages.Count - 1))
                       Assert.Equal(New String() {"t.pss", " S", " Recycle Bin"}, Tree())
                       Assert.Equal(New String() {"3"}, Ids().ToArray())
                       Assert.False(BinFull())
                   End Sub)
    End Sub

    ''' <summary>
    ''' Doc's third argument places "Old" in the bin, so the bin shows full on opening; restoring it
    ''' puts Old back at the top, above S, and the bin shows empty.
    ''' </summary>
    <Fact>
    Public Sub TheBinPictureShowsWhetherItHoldsAnything()
        RunProgram(Sub()
                       Opened(Doc(2, Rec(1, "S"), Rec(2, "Old")))
                       Assert.True(BinFull())
                       SelectRow("Old")
                       Click(fMain, "cmRestore")
                       Assert.Equal(New String() {"t.pss", " Old", " S", " Recycle Bin"}, Tree())
                       Assert.False(BinFull())
                   End Sub)
    End Sub

#End Region

#Region "Find"
    ''' <summary>
    ''' Matching ignores case, as "MAIL", "mail" and "mAIl" show. Folders and records match on their
    ''' name, fields on their name and on their value, and a field row carries its record's key, 3
    ''' for Bank. "bob" and "bob@x" do not contain the text and give no row.
    ''' </summary>
    <Fact>
    Public Sub FindMatchesNamesAndValuesWithoutCaseAsTheCheckBoxesAllow()
        RunProgram(Sub()
                       Opened(Doc(3, Fld(1, "Mail Box", Rec(2, "Gmail", "User Name", "bob")) & Rec(3, "Bank", "E-Mail", "bob@x", "Password", "MAILMAN")))
                       Click(fMain, "mnuFind")
                       Dim f As frmFind = WaitActive(Of frmFind)()
                       Assert.Equal(New String() {"Folder|Mail Box|1", "Record|Gmail|2", "Field|E-Mail|3", "Field Value|MAILMAN|3"}, Find(f, "MAIL", True, True, True))
                       ' With only records allowed, Gmail is the one hit; the folder and the two
                       ' field hits are left out.
                       Assert.Equal(New String() {"Record|Gmail|2"}, Find(f, "mail", False, True, False))
                       Assert.Equal(New String() {"Folder|Mail Box|1", "Field|E-Mail|3", "Field Value|MAILMAN|3"}, Find(f, "mAIl", True, False, True))
                       CloseForm(f)
                   End Sub)
    End Sub
#End Region

#Region "Text export"
    ''' <summary>
    ''' Body traces the export: a dashed line before folder Banks, then its record Mail with "User
    ''' Name: user1" and "Password: secret", then the top-level record Web, whose empty URL still
    ''' gives "URL: " and ends the text with no final line break. The run is repeated with the bin
    ''' emptied first.
    ''' </summary>
    <Fact>
    Public Sub TextExportWritesALineForEachFolderRecordAndFieldAndTheBin()
        Const Line As String = vbCrLf & "---------------" & vbCrLf
        Dim Body As String = Line & "Banks" & vbCrLf & "Mail" & vbCrLf & "User Name: user1" & vbCrLf & "Password: secret" & vbCrLf & "Web" & vbCrLf & "URL: "
        For Each EmptyBin As Boolean In New Boolean() {False, True}
            RunProgram(Sub()
                           ' Rec(4, "Old", ...) is the bin content, passed as Doc's third
                           ' argument.
                           Opened(Doc(4, Fld(1, "Banks", Rec(2, "Mail", "User Name", "user1", "Password", "secret")) & Rec(3, "Web", "URL", ""), Rec(4, "Old", "Pin", "12")))
                           If EmptyBin Then
                               SelectRow("Recycle Bin")
                               Answer("Yes")
                               Click(fMain, "cmEmpty")
                           End If
                           ' Only a bin that holds something has a heading.
                           Assert.Equal(Body & If(EmptyBin, "", Line & "Recycle Bin:" & vbCrLf & "Old" & vbCrLf & "Pin: 12"), ExportText("mnuExportAll"))
                       End Sub)
        Next
    End Sub

    ''' <summary>
    ''' Ampersands, angle brackets and a double quote come out as typed, with no XML escaping. A
    ''' lone top-level record starts the text with a bare line break and no dashed line.
    ''' </summary>
    <Fact>
    Public Sub TextExportWritesNamesAndValuesAsTyped()
        RunProgram(Sub()
                       NewFile(Path.Combine(NewDir(), "a.pss"), "pw1")
                       AddRecord("AT&T <home>", "u&1", "p<2>""")
                       Assert.Equal(vbCrLf & "AT&T <home>" & vbCrLf & "User Name: u&1" & vbCrLf & "Password: p<2>""", ExportText("mnuExportAll"))
                   End Sub)
    End Sub
#End Region

#Region "Templates"
    <Fact>
    Public Sub TemplatesAreSavedEncryptedReadBackAfterARestartAndDeclinedEditsAreThrownAway()
        ' Saved keeps the folder template file as the first run left it, for the byte comparison
        ' in the second run.
        Dim d As String = NewDir(), Saved() As Byte = Nothing
        Dim Folders As String = Path.Combine(AppDir, "Foldertemplates.dat"), Records As String = Path.Combine(AppDir, "Recordtemplates.dat")
        RunProgram(Sub()
                       NewFile(Path.Combine(d, "a.pss"), "pw1")
                       ' The folder template goes through NewTemplate; the record template is made
                       ' step by step below because it uses frmAddRecordTemplate.
                       NewTemplate("mnuFMngr", "Bank", "Yes")
                       Click(fMain, "mnuRMngr")
                       Click(WaitActive(Of frmManager)(), "mnuNew")
                       Dim t As frmAddRecordTemplate = WaitActive(Of frmAddRecordTemplate)()
                       Click(t, "mnuNew")
                       TypeInto(t, "txtRecName", "Login")
                       CloseForm(t)
                       ' Yes to "Save Changes?" as the manager closes writes Recordtemplates.dat.
                       Answer("Yes")
                       CloseForm(WaitActive(Of frmManager)())
                       For Each f As String In New String() {Folders, Records}
                           Dim b() As Byte = File.ReadAllBytes(f)
                           ' None of the names, nor the word TEMPLATE, may be readable in either
                           ' file as UTF-16 or UTF-8 text, so the content is not stored as plain
                           ' text.
                           For Each Plain As String In New String() {"Bank", "Login", "TEMPLATE"}
                               Assert.DoesNotContain(Plain, Text.Encoding.Unicode.GetString(b) & Text.Encoding.UTF8.GetString(b))
                           Next
                       Next
                       Saved = File.ReadAllBytes(Folders)
                   End Sub)
        ' The second run passes True and reads the template files the first run left in AppDir.
        RunProgram(Sub()
                       NewFile(Path.Combine(d, "b.pss"), "pw1")
                       Assert.Equal(New String() {"Bank"}, Templates("mnuFMngr"))
                       Assert.Equal(New String() {"Login"}, Templates("mnuRMngr"))
                       ' Delete one and add another, then answer No to "Save Changes?".
                       Click(fMain, "mnuFMngr")
                       Click(WaitActive(Of frmManager)(), "mnuDelete")
                       ' Menu is Nothing because the manager used for the delete is still showing.
                       NewTemplate(Nothing, "Shop", "No")
                       Assert.Equal("Save Changes?", Messages(Messages.Count - 1))
                       Assert.Equal(New String() {"Bank"}, Templates("mnuFMngr"))
                       ' After No, the list shows Bank again and the file is byte for byte as the
                       ' first run saved it, so both the delete and the new Shop were dropped.
                       Assert.Equal(Saved, File.ReadAllBytes(Folders))
                   End Sub, True)
    End Sub

    ''' <summary>A new folder template in the manager (opened by Menu, unless it is open), then
    ''' the manager closed with that answer to "Save Changes?".</summary>
    Private Shared Sub NewTemplate(ByVal Menu As String, ByVal Name As String, ByVal Save As String)
        ' A Nothing menu means the caller left the manager open; otherwise the menu opens it.
        If Menu IsNot Nothing Then Click(fMain, Menu)
        Click(WaitActive(Of frmManager)(), "mnuNew")
        Dim t As frmAddFolderTemplate = WaitActive(Of frmAddFolderTemplate)()
        TypeInto(t, "txtFolderName", Name)
        CloseForm(t)
        ' The answer is set before the manager closes, since closing asks "Save Changes?".
        Answer(Save)
        CloseForm(WaitActive(Of frmManager)())
        WaitActive(Of frmMain)()
    End Sub

    ''' <summary>The names the manager lists, the manager closed again unchanged.</summary>
    Private Shared Function Templates(ByVal Menu As String) As String()
        Click(fMain, Menu)
        Dim m As frmManager = WaitActive(Of frmManager)()
        Dim g As C1.Win.C1FlexGrid.C1FlexGrid = Ctl(m, "fgList"), Names As New List(Of String)
        ' Unlike Find's grid, rows start at 0 here, so this grid has no header row to skip; column
        ' 0 holds the names.
        For r As Integer = 0 To g.Rows.Count - 1
            Names.Add(CStr(g(r, 0)))
        Next
        CloseForm(m)
        WaitActive(Of frmMain)()
        Return Names.ToArray()
    End Function
#End Region
End Class
