' A stand-in for the Pocket PC's coredll.dll: its message loop functions (GetMessageW,
' PeekMessage, TranslateMessage, DispatchMessage, PostQuitMessage), handed on to Mono's own
' Windows Forms queue (the internal System.Windows.Forms.XplatUI, reached by reflection).
'
' The program's MSG is the Win32 one. Mono's internal MSG also carries an object reference, so it
' never goes through native memory: the message last taken stays here, and TranslateMessage and
' DispatchMessage use it as long as the program hands back the same message.
'
' As Mono's Application.Run does, a message is first offered to Application.FilterMessage and a
' key message to its control's PreProcessControlMessage (Tab, Enter, dialog keys, menu shortcuts);
' a message either of them takes is neither translated nor dispatched.

Imports System.Reflection
Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class CoreDll
    Private Const WM_QUIT As Integer = &H12
    Private Const PM_REMOVE As Integer = 1

    ''' <summary>The Win32 MSG, laid out as the program's modFuncs.MSG.</summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure WinMsg
        Public hwnd As IntPtr
        Public message As Integer
        Public wParam As IntPtr
        Public lParam As IntPtr
        Public time As Integer
        Public pt_x As Integer
        Public pt_y As Integer
    End Structure

    ''' <summary>A message taken from Mono's queue and handed to the program.</summary>
    Private NotInheritable Class Taken
        Public ReadOnly Mono As Object          ' the boxed System.Windows.Forms.MSG
        Public ReadOnly Win As WinMsg
        Public Checked As Boolean               ' offered to the filters and the control yet
        Public Eaten As Boolean                 ' one of them took it

        Public Sub New(ByVal mono As Object, ByVal win As WinMsg)
            Me.Mono = mono
            Me.Win = win
        End Sub

        Public Function Matches(ByVal w As WinMsg) As Boolean
            Return w.hwnd = Win.hwnd AndAlso w.message = Win.message AndAlso w.wParam = Win.wParam AndAlso w.lParam = Win.lParam
        End Function
    End Class

    ' Per thread, as Mono keeps one queue per thread.
    <ThreadStatic> Private Shared queueId As Object
    <ThreadStatic> Private Shared peeked As Object      ' taken by PeekMessage without PM_REMOVE, for the next call
    <ThreadStatic> Private Shared current As Taken      ' the message last handed out

    Private Shared Function GetMessageW(ByVal lpMsg As IntPtr, ByVal hWnd As IntPtr, ByVal wMsgFilterMin As Integer, ByVal wMsgFilterMax As Integer) As Boolean
        Try
            Dim m As Object = peeked
            peeked = Nothing
            Do
                If m Is Nothing Then
                    Dim args As Object() = {Queue(), Xplat.NewMsg(), hWnd, wMsgFilterMin, wMsgFilterMax}
                    Dim got As Boolean = CBool(Xplat.GetMessage.Invoke(Nothing, args))
                    m = args(1)
                    If Not got Then Xplat.SetMessage(m, WM_QUIT)
                End If
                If Not MenuMessage(m) Then Exit Do
                m = Nothing
            Loop
            current = HandOut(m, lpMsg)
            Return current.Win.message <> WM_QUIT
        Catch ex As Exception
            ' A fault here must not end the program's loop: report it and hand out WM_NULL.
            Report(ex)
            current = Nothing
            If lpMsg <> IntPtr.Zero Then Marshal.StructureToPtr(New WinMsg(), lpMsg, False)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Without PM_REMOVE this only peeks: a pending message is taken from Mono's queue and kept
    ''' for the next GetMessageW or PeekMessage, so the call never blocks; False when none is pending.
    ''' </summary>
    Private Shared Function PeekMessage(ByVal lpMsg As IntPtr, ByVal hWnd As IntPtr, ByVal wMsgFilterMin As Integer, ByVal wMsgFilterMax As Integer, ByVal wRemoveMsg As Integer) As Boolean
        Try
            Do While peeked Is Nothing
                Dim args As Object() = {Queue(), Xplat.NewMsg(), hWnd, wMsgFilterMin, wMsgFilterMax, CUInt(PM_REMOVE)}
                Dim got As Boolean = CBool(Xplat.PeekMessage.Invoke(Nothing, args))
                ' Mono's PeekMessage says False for WM_QUIT too; Windows says True.
                If Not got AndAlso Xplat.MessageOf(args(1)) <> WM_QUIT Then Exit Do
                If Not MenuMessage(args(1)) Then peeked = args(1)
            Loop
            If peeked Is Nothing Then Return False
            Dim m As Object = peeked
            If (wRemoveMsg And PM_REMOVE) <> 0 Then
                peeked = Nothing
                current = HandOut(m, lpMsg)
            Else
                HandOut(m, lpMsg)
            End If
            Return True
        Catch ex As Exception
            Report(ex)
            Return False
        End Try
    End Function

    Private Shared Function TranslateMessage(ByVal lpMsg As IntPtr) As Boolean
        Try
            Dim t As Taken = Resolve(lpMsg)
            If t.Win.message = WM_QUIT OrElse Preprocess(t) Then Return False
            Return CBool(Xplat.TranslateMessage.Invoke(Nothing, New Object() {t.Mono}))
        Catch ex As Exception
            Report(ex)
            Return False
        End Try
    End Function

    Private Shared Function DispatchMessage(ByVal lpMsg As IntPtr) As IntPtr
        Try
            Dim t As Taken = Resolve(lpMsg)
            If t.Win.message = WM_QUIT OrElse Preprocess(t) Then Return IntPtr.Zero
            Return CType(Xplat.DispatchMessage.Invoke(Nothing, New Object() {t.Mono}), IntPtr)
        Catch ex As Exception
            Report(ex)
            Return IntPtr.Zero
        End Try
    End Function

    Private Shared Sub PostQuitMessage(ByVal nExitCode As Integer)
        Try
            Xplat.PostQuitMessage.Invoke(Nothing, New Object() {nExitCode})
        Catch ex As Exception
            Report(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A Pocket PC menu runs a loop of its own, so the program's loop never sees the messages of an
    ''' open menu: those of Mono's menu windows are dispatched here. True for such a message.
    ''' </summary>
    Private Shared Function MenuMessage(ByVal m As Object) As Boolean
        Dim c As Control = Control.FromHandle(CType(Xplat.FHwnd.GetValue(m), IntPtr))
        If c Is Nothing Then Return False
        ' Mono sends the mouse messages of an open menu to the control that shows it.
        Dim Mouse As Boolean = Xplat.MessageOf(m) >= &H200 AndAlso Xplat.MessageOf(m) <= &H20D
        If c.GetType().Name <> "PopUpWindow" AndAlso Not (Mouse AndAlso Xplat.ActiveTracker.GetValue(c, Nothing) IsNot Nothing) Then Return False
        Xplat.TranslateMessage.Invoke(Nothing, New Object() {m})
        Xplat.DispatchMessage.Invoke(Nothing, New Object() {m})
        Return True
    End Function

    Private Shared Function Queue() As Object
        If queueId Is Nothing Then
            queueId = Xplat.StartLoop.Invoke(Nothing, New Object() {Threading.Thread.CurrentThread})
            ' As in Application.Run, the thread runs a loop of an application context: Mono fires
            ' timers (the caret's too) only then, and waits for messages instead of spinning.
            Dim Thread As Object = Xplat.CurrentThread.GetValue(Nothing, Nothing)
            If Xplat.ThreadContext.GetValue(Thread, Nothing) Is Nothing Then Xplat.ThreadContext.SetValue(Thread, New ApplicationContext(), Nothing)
        End If
        Return queueId
    End Function

    ''' <summary>
    ''' Writes Mono's message into the program's MSG, with pt in screen coordinates.
    ''' </summary>
    Private Shared Function HandOut(ByVal m As Object, ByVal lpMsg As IntPtr) As Taken
        Dim w As New WinMsg()
        w.hwnd = CType(Xplat.FHwnd.GetValue(m), IntPtr)
        w.message = Xplat.MessageOf(m)
        w.wParam = CType(Xplat.FWParam.GetValue(m), IntPtr)
        w.lParam = CType(Xplat.FLParam.GetValue(m), IntPtr)
        w.time = CInt(CUInt(Xplat.FTime.GetValue(m)) And &H7FFFFFFFUI)
        Dim pt As Point = Xplat.PointOf(m)
        If pt.IsEmpty Then pt = ScreenPoint(w)
        w.pt_x = pt.X
        w.pt_y = pt.Y
        ' The device's menu bar is a window of its own: a tap on it is a WM_LBUTTONDOWN, where Mono
        ' has a WM_NCLBUTTONDOWN on the form's menu (HTMENU). Mono's message is still the one dispatched.
        If w.message = &HA1 AndAlso w.wParam = New IntPtr(5) Then w.message = &H201
        If lpMsg <> IntPtr.Zero Then Marshal.StructureToPtr(w, lpMsg, False)
        Return New Taken(m, w)
    End Function

    ''' <summary>
    ''' Where a mouse message happened, in screen coordinates (Mono leaves MSG.pt empty).
    ''' Other messages keep an empty point.
    ''' </summary>
    Private Shared Function ScreenPoint(ByVal w As WinMsg) As Point
        Select Case w.message
            Case &H200 To &H209, &H20B To &H20D
                ' Client-area mouse messages: lParam holds the point in the window's client area.
                Dim v As Long = w.lParam.ToInt64()
                Dim x As Integer = CInt(v And &HFFFFL)
                Dim y As Integer = CInt((v >> 16) And &HFFFFL)
                If x >= &H8000 Then x -= &H10000
                If y >= &H8000 Then y -= &H10000
                Try
                    Dim args As Object() = {w.hwnd, x, y}
                    Xplat.ClientToScreen.Invoke(Nothing, args)
                    Return New Point(CInt(args(1)), CInt(args(2)))
                Catch ex As TargetInvocationException
                    ' The window is gone already; the pointer is where the message happened.
                    Return Control.MousePosition
                End Try
            Case &HA0 To &HAD, &H20A, &H20E
                ' Non-client mouse messages and the wheel: Mono's lParam is not always the point.
                Return Control.MousePosition
            Case Else
                Return Point.Empty
        End Select
    End Function

    ''' <summary>
    ''' The message the program hands back: the one last taken when it is the same, else a new one
    ''' made from what the program says.
    ''' </summary>
    Private Shared Function Resolve(ByVal lpMsg As IntPtr) As Taken
        Dim w As WinMsg = CType(Marshal.PtrToStructure(lpMsg, GetType(WinMsg)), WinMsg)
        Dim t As Taken = current
        If t IsNot Nothing AndAlso t.Matches(w) Then Return t
        t = New Taken(Xplat.NewMsg(w.hwnd, w.message, w.wParam, w.lParam), w)
        current = t
        Return t
    End Function

    ''' <summary>
    ''' Offers the message, once, to Application.FilterMessage and, for a key message, to its
    ''' control's PreProcessControlMessage. True when one of them took it.
    ''' </summary>
    Private Shared Function Preprocess(ByVal t As Taken) As Boolean
        If t.Checked Then Return t.Eaten
        t.Checked = True
        Dim m As System.Windows.Forms.Message = System.Windows.Forms.Message.Create(t.Win.hwnd, t.Win.message, t.Win.wParam, t.Win.lParam)
        If Application.FilterMessage(m) Then
            t.Eaten = True
        Else
            Select Case t.Win.message
                Case &H100, &H101, &H102, &H104, &H105, &H106  ' WM_(SYS)KEYDOWN, KEYUP, CHAR
                    Dim c As Control = Control.FromHandle(t.Win.hwnd)
                    t.Eaten = c IsNot Nothing AndAlso c.PreProcessControlMessage(m) = PreProcessControlState.MessageProcessed
            End Select
        End If
        Return t.Eaten
    End Function

    ''' <summary>
    ''' An exception from a handler (or from this stand-in): shown as Application.Run would show it.
    ''' </summary>
    Private Shared Sub Report(ByVal ex As Exception)
        While TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing
            ex = ex.InnerException
        End While
        Try
            Application.OnThreadException(ex)
        Catch ex2 As Exception
            Console.Error.WriteLine("coredll stand-in: " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Mono's internal System.Windows.Forms.XplatUI and MSG.
    ''' </summary>
    Private NotInheritable Class Xplat
        Private Const Statics As BindingFlags = BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
        Private Const Fields As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

        Private Shared ReadOnly Swf As Assembly = GetType(Control).Assembly
        Private Shared ReadOnly XplatUI As Type = Swf.GetType("System.Windows.Forms.XplatUI", True)
        Private Shared ReadOnly MsgType As Type = Swf.GetType("System.Windows.Forms.MSG", True)

        Public Shared ReadOnly StartLoop As MethodInfo = XplatUI.GetMethod("StartLoop", Statics)
        Public Shared ReadOnly GetMessage As MethodInfo = XplatUI.GetMethod("GetMessage", Statics)
        Public Shared ReadOnly PeekMessage As MethodInfo = XplatUI.GetMethod("PeekMessage", Statics)
        Public Shared ReadOnly TranslateMessage As MethodInfo = XplatUI.GetMethod("TranslateMessage", Statics)
        Public Shared ReadOnly DispatchMessage As MethodInfo = XplatUI.GetMethod("DispatchMessage", Statics)
        Public Shared ReadOnly PostQuitMessage As MethodInfo = XplatUI.GetMethod("PostQuitMessage", Statics)
        Public Shared ReadOnly ClientToScreen As MethodInfo = XplatUI.GetMethod("ClientToScreen", Statics)
        Public Shared ReadOnly ActiveTracker As PropertyInfo = GetType(Control).GetProperty("ActiveTracker", Fields)
        Private Shared ReadOnly MWFThread As Type = Swf.GetType("System.Windows.Forms.Application+MWFThread", True)
        Public Shared ReadOnly CurrentThread As PropertyInfo = MWFThread.GetProperty("Current", Statics)
        Public Shared ReadOnly ThreadContext As PropertyInfo = MWFThread.GetProperty("Context", Fields)

        Public Shared ReadOnly FHwnd As FieldInfo = MsgType.GetField("hwnd", Fields)
        Public Shared ReadOnly FMessage As FieldInfo = MsgType.GetField("message", Fields)
        Public Shared ReadOnly FWParam As FieldInfo = MsgType.GetField("wParam", Fields)
        Public Shared ReadOnly FLParam As FieldInfo = MsgType.GetField("lParam", Fields)
        Public Shared ReadOnly FTime As FieldInfo = MsgType.GetField("time", Fields)
        Private Shared ReadOnly FPt As FieldInfo = MsgType.GetField("pt", Fields)
        Private Shared ReadOnly FX As FieldInfo = FPt.FieldType.GetField("x", Fields)
        Private Shared ReadOnly FY As FieldInfo = FPt.FieldType.GetField("y", Fields)

        ''' <summary>A new, empty MSG (boxed, so reflection can fill it in place).</summary>
        Public Shared Function NewMsg() As Object
            Return Activator.CreateInstance(MsgType)
        End Function

        Public Shared Function NewMsg(ByVal hwnd As IntPtr, ByVal message As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Object
            Dim m As Object = NewMsg()
            FHwnd.SetValue(m, hwnd)
            SetMessage(m, message)
            FWParam.SetValue(m, wParam)
            FLParam.SetValue(m, lParam)
            Return m
        End Function

        Public Shared Function MessageOf(ByVal m As Object) As Integer
            Return Convert.ToInt32(FMessage.GetValue(m))
        End Function

        Public Shared Sub SetMessage(ByVal m As Object, ByVal message As Integer)
            FMessage.SetValue(m, [Enum].ToObject(FMessage.FieldType, message))
        End Sub

        Public Shared Function PointOf(ByVal m As Object) As Point
            Dim pt As Object = FPt.GetValue(m)
            Return New Point(CInt(FX.GetValue(pt)), CInt(FY.GetValue(pt)))
        End Function
    End Class
End Class
