''' <summary>
''' Runs a native message loop: Run blocks in Pump, which gets each message, offers it to the first
''' visible registered filter, and translates and dispatches it unless that filter returns False.
''' GetMessage returns False on the quit message that appExit or the main form's Closed handler
''' posts, and that ends the loop. ExitThread then raises ThreadExit, disposes the main form and
''' raises ApplicationExit. DoEvents drains waiting messages through the same Pump and shares its
''' msg buffer.
''' </summary>
Public Class clsAppEx
    Public Shared Event ThreadExit As EventHandler
    Public Sub New()
    End Sub
    Public Shared Event ApplicationExit As EventHandler
    ''' <summary>
    ''' Filters are checked in the order they were added; Add accepts duplicates and Remove drops
    ''' only the first match.
    ''' </summary>
    Private messageFilters As New ArrayList()
    Private mmessageLoop As Boolean = False
    Private mainForm As Form = Nothing
    Private msg As New modFuncs.MSG

    Private Declare Function GetCapture Lib "coredll.dll" Alias "GetCapture" () As IntPtr
    Private Declare Function PeekMessage Lib "coredll.dll" (<System.Runtime.InteropServices.Out()> ByRef lpMsg As modFuncs.MSG, _
                                                           ByVal hWnd As IntPtr, _
                                                           ByVal wMsgFilterMin As Int32, _
                                                           ByVal wMsgFilterMax As Int32, _
                                                           ByVal wRemoveMsg As Int32) As Boolean
    Private Declare Function GetMessage Lib "coredll.dll" Alias "GetMessageW" (<System.Runtime.InteropServices.Out()> ByRef lpMsg As modFuncs.MSG, _
                                                                               ByVal hWnd As IntPtr, _
                                                                               ByVal wMsgFilterMin As Int32, _
                                                                               ByVal wMsgFilterMax As Int32) As Boolean
    Private Declare Function TranslateMessage Lib "coredll.dll" (<System.Runtime.InteropServices.Out()> ByRef lpMsg As modFuncs.MSG) As Boolean
    Private Declare Function DispatchMessage Lib "coredll.dll" (ByRef lpMsg As modFuncs.MSG) As Boolean
    Private Declare Sub PostQuitMessage Lib "coredll.dll" (ByVal nExitCode As Int32)

    Private process As Boolean
    ''' <summary>
    ''' Left at zero, so GetMessage and PeekMessage take messages for every window of the calling
    ''' thread.
    ''' </summary>
    Private ActiveHwnd As IntPtr = IntPtr.Zero

    Public Sub ClearFilters()
        messageFilters.Clear()
    End Sub
    Private Function Pump() As Boolean
        If GetMessage(msg, ActiveHwnd, 0, 0) Then
            process = True
            ' Only the first non-null filter whose form is visible sees the message, and its
            ' result decides dispatch; with no visible filter, process stays True.
            For Each f As IMessageFilter In messageFilters
                If Not f Is Nothing Then
                    ' Each filter is converted to a Form, so registering a filter that is not a
                    ' Form makes this line throw.
                    Dim F2 As Form = f
                    If F2.Visible Then
                        Dim message As Microsoft.WindowsCE.Forms.Message = _
                        Microsoft.WindowsCE.Forms.Message.Create(msg.hwnd, _
                            msg.message, _
                            msg.wParam, _
                            msg.lParam)
                        process = f.PreFilterMessage(message, msg.pt_y, msg.pt_x)
                        Exit For
                    End If
                End If
            Next
            If (process) Then
                TranslateMessage(msg)
                DispatchMessage(msg)
            End If
        Else
            Return False
        End If
        Return True
    End Function
    Private Function RunMessageLoop() As Boolean
        If Not mainForm Is Nothing Then
            mainForm.Visible = True
        End If

        mmessageLoop = True
        While Pump()
        End While
        mmessageLoop = False
        ExitThread()
        Return True
    End Function

    Public ReadOnly Property MessageLoop() As Boolean
        Get
            Return mmessageLoop
        End Get
    End Property
    Private Sub ExitThread()
        RaiseEvent ThreadExit(mainForm, Nothing)
        If Not mainForm Is Nothing Then
            mainForm.Dispose()
        End If
        RaiseEvent ApplicationExit(Nothing, Nothing)
        ' Passing True forces a collection before returning; the byte count itself is discarded.
        System.GC.GetTotalMemory(True)

    End Sub
    Public Sub Run()
        RunMessageLoop()
    End Sub
    Public Sub Run(ByVal mainForm As Form)
        ' Closing the main form posts a quit message, which ends the loop started below.
        AddHandler mainForm.Closed, AddressOf Me.MainFormExit
        Me.mainForm = mainForm
        RunMessageLoop()
    End Sub
    Public Sub appExit()
        PostQuitMessage(0)
    End Sub

    Public Sub DoEvents()

        ' wRemoveMsg 0 peeks without removing, so Pump's blocking GetMessage finds a message
        ' waiting, and DoEvents returns once the queue is empty.
        While PeekMessage(msg, ActiveHwnd, 0, 0, 0)
            Pump()
        End While

    End Sub
    Public Sub AddMessageFilter(ByVal value As IMessageFilter)
        messageFilters.Add(value)
    End Sub
    Public Sub RemoveMessageFilter(ByVal value As IMessageFilter)
        messageFilters.Remove(value)
    End Sub
    Public ReadOnly Property StartupPath() As String
        Get
            ' Uses the CodeBase of the calling assembly, so the directory returned depends on
            ' which assembly reads the property.
            Return System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetCallingAssembly().GetName().CodeBase).LocalPath)
        End Get
    End Property
    Private Sub MainFormExit(ByVal sender As Object, ByVal e As EventArgs)
        PostQuitMessage(0)
    End Sub
End Class
