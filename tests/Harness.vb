Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

''' <summary>
''' Starts the program through its own Sub Main, as its user does, on a thread of its own; runs a
''' test's script inside the program's own message loop once the Open screen is up; answers the
''' message boxes and file dialogs the way the test asked; then closes the program.
''' The display must have a window manager, as the forms rely on Activated and Deactivate.
''' </summary>
Public Module Harness
    Private Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly
    Private Const WM_MOUSEMOVE As Integer = &H200, WM_LBUTTONDOWN As Integer = &H201, WM_LBUTTONUP As Integer = &H202
    Private Const WM_RBUTTONDOWN As Integer = &H204, WM_RBUTTONUP As Integer = &H205

    ''' <summary>The text of each message box the program showed, in order.</summary>
    Public Messages As New List(Of String)
    Private Answers As New Queue(Of String)
    Private FileAnswers As New Queue(Of String)
    Private Answered As New List(Of Form)
    Private Initial As Dictionary(Of FieldInfo, Object)
    Private Failure As Exception

    ''' <summary>The program's folder, where it keeps its settings and template files.</summary>
    Public ReadOnly Property AppDir() As String
        Get
            Return Path.GetDirectoryName(New Uri(GetType(modFuncs).Assembly.CodeBase).LocalPath)
        End Get
    End Property

    ''' <summary>A new empty folder for a test's files.</summary>
    Public Function NewDir() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "pwdsaver-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Runs the program with a fresh install (no settings or templates) unless KeepFiles, then the
    ''' script inside its loop once a window of the program is active; fails with what failed in there.
    ''' </summary>
    Public Sub RunProgram(ByVal Script As Action, Optional ByVal KeepFiles As Boolean = False, Optional ByVal Args() As String = Nothing)
        If Not KeepFiles Then
            For Each f As String In New String() {"PwdSaver.ini", "Foldertemplates.dat", "Recordtemplates.dat"}
                File.Delete(Path.Combine(AppDir, f))
            Next
        End If
        ' The program's shared state starts as it does in a new process.
        If Initial Is Nothing Then
            Initial = New Dictionary(Of FieldInfo, Object)
            For Each f As FieldInfo In GetType(modFuncs).GetFields(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
                If Not f.IsLiteral And Not f.IsInitOnly Then Initial(f) = f.GetValue(Nothing)
            Next
        End If
        For Each p As KeyValuePair(Of FieldInfo, Object) In Initial
            p.Key.SetValue(Nothing, p.Value)
        Next
        ' The desktop's browser is the stand-in, which logs each address it gets.
        Dim Stub As String = Path.GetFullPath(Path.Combine(AppDir, "..", "..", "..", "..", "stubs", "XdgOpen", "bin"))
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(Stub) Then
            Environment.SetEnvironmentVariable("PATH", Stub & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        End If
        Messages.Clear() : Answers.Clear() : FileAnswers.Clear() : Answered.Clear()
        MenuAnswer = Nothing
        Failure = Nothing
        ' One thread runs every start of the program, as Mono's windows belong to the first one.
        If UiThread Is Nothing Then
            UiThread = New Thread(Sub()
                                      Do
                                          Runs.Take()()
                                      Loop
                                  End Sub)
            UiThread.IsBackground = True
            UiThread.SetApartmentState(ApartmentState.STA)
            UiThread.Start()
        End If
        Dim Done As New ManualResetEvent(False)
        Runs.Add(Sub()
                     RunOnUi(Script, If(Args, New String() {}))
                     Done.Set()
                 End Sub)
        If Not Done.WaitOne(TimeSpan.FromMinutes(2)) Then Throw New TimeoutException("The program did not end.")
        If Failure IsNot Nothing Then ExceptionDispatchInfo.Capture(Failure).Throw()
    End Sub

    Private UiThread As Thread
    Private Runs As New Concurrent.BlockingCollection(Of Action)

    Private Sub RunOnUi(ByVal Script As Action, ByVal Args() As String)
        Dim OnError As New ThreadExceptionEventHandler(Sub(s, e) Fail(e.Exception))
        AddHandler Application.ThreadException, OnError
        Try
            Dim Dialogs As New Windows.Forms.Timer With {.Interval = 40}
            AddHandler Dialogs.Tick, AddressOf AnswerDialogs
            Dim Driver As New Windows.Forms.Timer With {.Interval = 40}
            AddHandler Driver.Tick, Sub()
                                        ' The script runs from the program's own loop, not from a handler or a dialog's loop.
                                        If New StackTrace().GetFrames().Any(Function(f) f.GetMethod().Name = "DispatchMessage" Or f.GetMethod().Name = "RunLoop") Then Exit Sub
                                        Driver.Stop()
                                        Try
                                            WaitFor(Function() ActiveForm() IsNot Nothing, "a window of the program")
                                            Script()
                                        Catch ex As Exception
                                            Fail(ex)
                                        End Try
                                        CloseProgram()
                                    End Sub
            ' Mono starts a timer only on a thread that has a message queue, which a first window makes.
            Using First As New Control
                First.CreateControl()
                Dialogs.Start()
                Driver.Start()
            End Using
            modFuncs.Main(Args)
            Dialogs.Dispose()
            Driver.Dispose()
            For Each f As Form In OpenForms()
                f.Dispose()
            Next
        Catch ex As Exception
            Fail(ex)
        End Try
        RemoveHandler Application.ThreadException, OnError
    End Sub

    Private Sub Fail(ByVal ex As Exception)
        If Failure Is Nothing Then Failure = ex
    End Sub

    ''' <summary>Ends the program: its forms go, and closing the Open screen ends its loop.</summary>
    Public Sub CloseProgram()
        For Each f As Form In OpenForms()
            If TypeOf f Is frmOpenRecent Then f.Close() Else If f.Modal Then f.DialogResult = DialogResult.Cancel Else f.Dispose()
        Next
    End Sub

    Public Function OpenForms() As List(Of Form)
        Return Application.OpenForms.Cast(Of Form)().ToList()
    End Function

    ''' <summary>The button to press in the next message box.</summary>
    Public Sub Answer(ByVal ParamArray Buttons() As String)
        For Each b As String In Buttons
            Answers.Enqueue(b)
        Next
    End Sub

    ''' <summary>The file name to give the next file dialog, and which of its filters (1 = first).</summary>
    Public Sub GiveFile(ByVal FileName As String, Optional ByVal FilterIndex As Integer = 1)
        FileAnswers.Enqueue(FilterIndex & "|" & FileName)
    End Sub

    ''' <summary>
    ''' Presses the asked button of a message box (else OK or No), and fills in a file dialog
    ''' (cancelled when no file was given).
    ''' </summary>
    Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        If MenuAnswer IsNot Nothing Then ChooseInMenu()
        ' Mono shows a file dialog's form again the next time.
        Answered.RemoveAll(Function(f) Not f.Visible)
        For Each f As Form In OpenForms()
            If Not f.Visible Or Answered.Contains(f) Then Continue For
            If f.GetType().Name = "MessageBoxForm" Then
                Answered.Add(f)
                Messages.Add(CStr(f.GetType().GetField("msgbox_text", Members).GetValue(f)))
                Dim Buttons As List(Of Button) = f.Controls.OfType(Of Button)().ToList()
                Dim Wanted As String = If(Answers.Count > 0, Answers.Dequeue(), Nothing)
                Dim b As Button = If(Buttons.FirstOrDefault(Function(x) x.Text = Wanted), If(Buttons.FirstOrDefault(Function(x) x.Text = "OK"), Buttons.First(Function(x) x.Text = "No")))
                b.PerformClick()
            ElseIf f.GetType().Name = "DialogForm" Then
                Dim Owner As Object = f.GetType().GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
                If Not TypeOf Owner Is FileDialog Then Continue For
                Answered.Add(f)
                If FileAnswers.Count = 0 Then
                    DirectCast(Ctl(Owner, "cancelButton"), Button).PerformClick()
                Else
                    Dim Given() As String = FileAnswers.Dequeue().Split("|"c)
                    DirectCast(Ctl(Owner, "fileTypeComboBox"), ComboBox).SelectedIndex = CInt(Given(0)) - 1
                    DirectCast(Ctl(Owner, "fileNameComboBox"), Control).Text = Given(1)
                    DirectCast(Ctl(Owner, "openSaveButton"), Button).PerformClick()
                End If
            End If
        Next
    End Sub

    ''' <summary>Lets the program's own loop run until the condition holds (10 s at most).</summary>
    Public Sub WaitFor(ByVal Condition As Func(Of Boolean), ByVal What As String)
        Dim Until As Date = Now.AddSeconds(10)
        Do Until Condition()
            If Now > Until Then Throw New TimeoutException("Waited in vain for " & What & "; active: " & If(ActiveForm() Is Nothing, "none", ActiveForm().GetType().Name))
            Pump()
        Loop
    End Sub

    Public Sub Pump()
        mApp.DoEvents()
        Thread.Sleep(10)
        mApp.DoEvents()
    End Sub

    ''' <summary>
    ''' Waits until a form of that type is the active window and, where the form keeps it, its own
    ''' FormActivated flag is set; gives the form.
    ''' </summary>
    Public Function WaitActive(Of T As Form)() As T
        Dim f As T = Nothing
        WaitFor(Function()
                    f = TryCast(ActiveForm(), T)
                    Return f IsNot Nothing AndAlso (GetType(T).GetField("FormActivated", Members) Is Nothing OrElse CBool(Ctl(f, "FormActivated")))
                End Function, GetType(T).Name & " to be active")
        Return f
    End Function

    ''' <summary>The active window (not Form.ActiveForm: Mono leaves out a form whose Close was
    ''' cancelled).</summary>
    Public Function ActiveForm() As Form
        Return TryCast(Control.FromHandle(CType(GetActive.Invoke(Nothing, Nothing), IntPtr)), Form)
    End Function

    Private ReadOnly GetActive As MethodInfo = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("GetActive", BindingFlags.Static Or BindingFlags.NonPublic)

    ''' <summary>A control, menu item or field of the form, private ones too.</summary>
    Public Function Ctl(ByVal Owner As Object, ByVal Name As String) As Object
        Dim t As Type = Owner.GetType()
        Do While t IsNot Nothing
            Dim p As PropertyInfo = t.GetProperty(Name, Members)
            If p IsNot Nothing Then Return p.GetValue(Owner, Nothing)
            Dim f As FieldInfo = t.GetField(Name, Members)
            If f IsNot Nothing Then Return f.GetValue(Owner)
            t = t.BaseType
        Loop
        Throw New MissingMemberException(Owner.GetType().Name, Name)
    End Function

    ''' <summary>Clicks a button or an enabled menu item of the form, as the user would.</summary>
    Public Sub Click(ByVal Owner As Object, ByVal Name As String)
        Dim c As Object = Ctl(Owner, Name)
        If TypeOf c Is MenuItem Then
            Dim m As MenuItem = DirectCast(c, MenuItem)
            Assert.True(m.Enabled And (TypeOf m.Parent IsNot MenuItem OrElse DirectCast(m.Parent, MenuItem).Enabled), Name & " is disabled")
            m.PerformClick()
        Else
            Dim b As Button = DirectCast(c, Button)
            Assert.True(b.Enabled And b.Visible, Name & " can not be clicked")
            b.PerformClick()
        End If
        Pump()
    End Sub

    ''' <summary>Types the text into a text box (or combo box) of the form.</summary>
    Public Sub TypeInto(ByVal Owner As Object, ByVal Name As String, ByVal Text As String)
        Dim c As Control = DirectCast(Ctl(Owner, Name), Control)
        c.Focus()
        c.Text = Text
    End Sub

    ''' <summary>Closes the form with its title bar button, as the user finishes a dialog.</summary>
    Public Sub CloseForm(ByVal f As Form)
        f.Close()
        Pump()
    End Sub

    ''' <summary>A tap on the control at a point of its client area, through the program's loop.</summary>
    Public Sub Tap(ByVal c As Control, ByVal p As Point)
        Post(c, WM_LBUTTONDOWN, 1, p)
        Post(c, WM_LBUTTONUP, 0, p)
        Pump() : Pump()
    End Sub

    Private MenuAnswer As String
    Private MenuSource As Control

    ''' <summary>A right click (the stand-in's tap-and-hold) on the control at a point of its
    ''' client area, through the program's loop; the item of that text is chosen in the context
    ''' menu that opens.</summary>
    Public Sub RightClick(ByVal c As Control, ByVal p As Point, ByVal Item As String)
        MenuAnswer = Item
        MenuSource = c
        Post(c, WM_RBUTTONDOWN, 2, p)
        Post(c, WM_RBUTTONUP, 0, p)
        WaitFor(Function() MenuAnswer Is Nothing, "the context menu")
        Pump()
    End Sub

    ''' <summary>Once the control's context menu is open, moves the pointer onto the asked item
    ''' and, at the next call, taps it (the menu takes where the pointer is, and its taps go to the
    ''' form that shows it).</summary>
    Private Sub ChooseInMenu()
        Dim Wnd As Control = DirectCast(Ctl(MenuSource.ContextMenu, "Wnd"), Control)
        If Wnd Is Nothing OrElse Not Wnd.Visible Then Exit Sub
        Dim Item As MenuItem = MenuSource.ContextMenu.MenuItems.Cast(Of MenuItem)().First(Function(i) i.Text = MenuAnswer)
        Dim r As Rectangle = DirectCast(Ctl(Item, "bounds"), Rectangle)
        Dim At As Point = Wnd.PointToScreen(New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
        If Control.MousePosition <> At Then
            Cursor.Position = At
            Exit Sub
        End If
        MenuAnswer = Nothing
        Dim f As Form = MenuSource.FindForm()
        Post(f, WM_LBUTTONDOWN, 1, f.PointToClient(At))
        Post(f, WM_LBUTTONUP, 0, f.PointToClient(At))
    End Sub

    ''' <summary>A drag with the left button from one point of the control to another.</summary>
    Public Sub Drag(ByVal c As Control, ByVal Start As Point, ByVal Finish As Point)
        Post(c, WM_LBUTTONDOWN, 1, Start)
        For i As Integer = 1 To 4
            Post(c, WM_MOUSEMOVE, 1, New Point(Start.X + (Finish.X - Start.X) * i \ 4, Start.Y + (Finish.Y - Start.Y) * i \ 4))
        Next
        Post(c, WM_LBUTTONUP, 0, Finish)
        Pump() : Pump()
    End Sub

    ''' <summary>A tap on the left of the form's menu bar, which Mono draws above its client area.</summary>
    Public Sub TapMenuBar(ByVal f As Form)
        Dim c As Rectangle = f.RectangleToScreen(f.ClientRectangle)
        Dim p As New Point(c.Left + 10, c.Top - SystemInformation.MenuHeight \ 2)
        Post(f, &HA1, 5, p) ' WM_NCLBUTTONDOWN on HTMENU, in screen coordinates
        Post(f, &HA2, 5, p)
        Pump() : Pump()
    End Sub

    Private Sub Post(ByVal c As Control, ByVal Msg As Integer, ByVal wParam As Integer, ByVal p As Point)
        Dim Xplat As Type = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI")
        Dim MsgType As Type = GetType(Control).Assembly.GetType("System.Windows.Forms.Msg")
        Dim PostMessage As MethodInfo = Xplat.GetMethod("PostMessage", BindingFlags.Static Or BindingFlags.NonPublic, Nothing, New Type() {GetType(IntPtr), MsgType, GetType(IntPtr), GetType(IntPtr)}, Nothing)
        PostMessage.Invoke(Nothing, New Object() {c.Handle, [Enum].ToObject(MsgType, Msg), New IntPtr(wParam), New IntPtr((p.Y << 16) Or (p.X And &HFFFF))})
    End Sub

    ''' <summary>The middle of a grid cell, for a tap on it.</summary>
    Public Function CellPoint(ByVal Grid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal Row As Integer, ByVal Col As Integer) As Point
        Dim r As Rectangle = Grid.GetCellRect(Row, Col, True)
        Return New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
    End Function

    ''' <summary>The rows of the main window's tree, each as its level in spaces and its caption.</summary>
    Public Function Tree() As String()
        Dim g As C1.Win.C1FlexGrid.C1FlexGrid = fMain.FGTree
        Dim Rows As New List(Of String)
        For r As Integer = 0 To g.Rows.Count - 1
            Rows.Add(New String(" "c, g.Rows(r).Node.Level) & CStr(g(r, 1)))
        Next
        Return Rows.ToArray()
    End Function

    ''' <summary>The row of the tree whose caption is that text.</summary>
    Public Function RowOf(ByVal Caption As String) As Integer
        For r As Integer = 0 To fMain.FGTree.Rows.Count - 1
            If CStr(fMain.FGTree(r, 1)) = Caption Then Return r
        Next
        Throw New ArgumentException("No row " & Caption)
    End Function
End Module
