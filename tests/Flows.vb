''' <summary>
''' What a user does again and again: make, open, fill and close a file.
''' </summary>
Public Module Flows
    ''' <summary>New on the Open screen: the file name, the password twice and the hint, then
    ''' Select Cryptography (MD5 and 3DES); gives the main window.</summary>
    Public Function NewFile(ByVal FileName As String, ByVal Pwd As String, Optional ByVal Hint As String = "") As frmMain
        GiveFile(FileName)
        Click(WaitActive(Of frmOpenRecent)(), "cmdNew")
        Dim f As frmNewPwd = WaitActive(Of frmNewPwd)()
        TypeInto(f, "txtPassword1", Pwd)
        TypeInto(f, "txtPassword2", Pwd)
        TypeInto(f, "txtUserHint", Hint)
        CloseForm(f)
        Dim c As frmSelectCrypt = WaitActive(Of frmSelectCrypt)()
        Choose(c, "cmbHash", "MD5 (128 bits)")
        Choose(c, "cmbData", "3DES (168 bits)")
        CloseForm(c)
        Return WaitActive(Of frmMain)()
    End Function

    ''' <summary>Picks the item of a combo box that has that text.</summary>
    Public Sub Choose(ByVal f As Form, ByVal Combo As String, ByVal Item As String)
        Dim c As ComboBox = DirectCast(Ctl(f, Combo), ComboBox)
        c.SelectedIndex = c.Items.IndexOf(Item)
        Assert.Equal(Item, c.Text)
    End Sub

    ''' <summary>Browse... on the Open screen and the password at the login.</summary>
    Public Function OpenFile(ByVal FileName As String, ByVal Pwd As String) As frmMain
        GiveFile(FileName)
        Click(WaitActive(Of frmOpenRecent)(), "cmdBrowse")
        Login(Pwd)
        Return WaitActive(Of frmMain)()
    End Function

    Public Sub Login(ByVal Pwd As String)
        Dim l As frmLogin = WaitActive(Of frmLogin)()
        TypeInto(l, "txtPassword", Pwd)
        Click(l, "cmdOK")
    End Sub

    ''' <summary>New Folder or New Record with the selected row as the place: the name and the
    ''' template (row of the list, 1 = plain).</summary>
    Public Sub AddItem(ByVal Menu As String, ByVal Name As String, Optional ByVal Template As Integer = 1)
        Click(WaitActive(Of frmMain)(), Menu)
        Dim s As frmSelectNew = WaitActive(Of frmSelectNew)()
        DirectCast(Ctl(s, "fgList"), C1.Win.C1FlexGrid.C1FlexGrid).Select(Template, 0)
        TypeInto(s, "txtNew", Name)
        CloseForm(s)
    End Sub

    ''' <summary>A new record with its user name and password, by its details form.</summary>
    Public Sub AddRecord(ByVal Name As String, ByVal User As String, ByVal Pwd As String)
        AddItem("mnuNewRec", Name)
        Dim d As frmDetails = WaitActive(Of frmDetails)()
        EditCell(d.FG, 1, User)
        EditCell(d.FG, 2, Pwd)
        CloseForm(d)
        WaitActive(Of frmMain)()
    End Sub

    ''' <summary>Types a value into the value cell of a details row, in place.</summary>
    Public Sub EditCell(ByVal Grid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal Row As Integer, ByVal Text As String)
        Tap(Grid, CellPoint(Grid, Row, 2))
        WaitFor(Function() Grid.Editor IsNot Nothing, "the cell editor")
        Grid.Editor.Text = Text
        Grid.FinishEditing(False)
    End Sub

    ''' <summary>Selects the tree row of that caption.</summary>
    Public Sub SelectRow(ByVal Caption As String)
        fMain.FGTree.Select(RowOf(Caption), 1)
    End Sub

    ''' <summary>Closes the main window, answering Yes to the save question.</summary>
    Public Sub SaveAndClose()
        Answer("Yes")
        CloseForm(WaitActive(Of frmMain)())
        WaitActive(Of frmOpenRecent)()
    End Sub
End Module
