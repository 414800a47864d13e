' A stand-in for the Pocket PC's coredll.dll: its clipboard and LocalAlloc functions. The text
' (CF_UNICODETEXT) is handed on to System.Windows.Forms.Clipboard, which on Mono is the desktop's
' X11 CLIPBOARD selection, served while the program's message loop runs. What the program sets or
' empties reaches the desktop when it closes the clipboard.

Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class CoreDll
    Private Const CF_UNICODETEXT As Integer = 13
    Private Const LMEM_ZEROINIT As Integer = &H40

    Private Const ERROR_ACCESS_DENIED As Integer = 5
    Private Const ERROR_NOT_ENOUGH_MEMORY As Integer = 8
    Private Const ERROR_CLIPBOARD_NOT_OPEN As Integer = 1418

    Private Shared ReadOnly clipboardLock As New Object()
    Private Shared clipboardOpen As Boolean
    Private Shared clipboardEmptied As Boolean
    Private Shared clipboardText As String              ' set while open, handed on at CloseClipboard
    Private Shared ReadOnly clipboardBlocks As New List(Of IntPtr)   ' memory the clipboard owns
    Private Shared readBlock As IntPtr                  ' what GetClipboardData handed out

    Private Shared Function OpenClipboard(ByVal hWndNewOwner As IntPtr) As Boolean
        SyncLock clipboardLock
            If clipboardOpen Then Return Fail(ERROR_ACCESS_DENIED)
            clipboardOpen = True
            clipboardEmptied = False
            clipboardText = Nothing
            Return True
        End SyncLock
    End Function

    Private Shared Function EmptyClipboard() As Boolean
        SyncLock clipboardLock
            If Not clipboardOpen Then Return Fail(ERROR_CLIPBOARD_NOT_OPEN)
            clipboardEmptied = True
            clipboardText = Nothing
            For Each block As IntPtr In clipboardBlocks
                Marshal.FreeHGlobal(block)
            Next
            clipboardBlocks.Clear()
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Takes UTF-16 text (format 13) in memory from LocalAlloc; the clipboard owns that memory
    ''' from then on, as on the device.
    ''' </summary>
    Private Shared Function SetClipboardData(ByVal uFormat As Integer, ByVal hMem As IntPtr) As IntPtr
        SyncLock clipboardLock
            If Not clipboardOpen Then
                SetError(ERROR_CLIPBOARD_NOT_OPEN)
                Return IntPtr.Zero
            End If
            If uFormat <> CF_UNICODETEXT OrElse hMem = IntPtr.Zero Then
                SetError(ERROR_INVALID_PARAMETER)
                Return IntPtr.Zero
            End If
            clipboardText = Marshal.PtrToStringUni(hMem)
            clipboardBlocks.Add(hMem)
            Return hMem
        End SyncLock
    End Function

    ''' <summary>
    ''' The clipboard's text (format 13) as UTF-16, valid until the clipboard is closed; zero when
    ''' it holds no text.
    ''' </summary>
    Private Shared Function GetClipboardData(ByVal uFormat As Integer) As IntPtr
        SyncLock clipboardLock
            If Not clipboardOpen Then
                SetError(ERROR_CLIPBOARD_NOT_OPEN)
                Return IntPtr.Zero
            End If
            If uFormat <> CF_UNICODETEXT Then Return IntPtr.Zero
            Dim text As String = clipboardText
            Try
                If text Is Nothing AndAlso Not clipboardEmptied AndAlso Clipboard.ContainsText() Then
                    text = Clipboard.GetText()
                End If
            Catch ex As Exception
                Fault("GetClipboardData", ex, ERROR_ACCESS_DENIED)
                Return IntPtr.Zero
            End Try
            If text Is Nothing Then Return IntPtr.Zero
            FreeReadBlock()
            readBlock = Marshal.StringToHGlobalUni(text)
            Return readBlock
        End SyncLock
    End Function

    ''' <summary>
    ''' Hands what was set (or emptied) since OpenClipboard on to the desktop's clipboard.
    ''' </summary>
    Private Shared Function CloseClipboard() As Boolean
        SyncLock clipboardLock
            If Not clipboardOpen Then Return Fail(ERROR_CLIPBOARD_NOT_OPEN)
            clipboardOpen = False
            FreeReadBlock()
            Try
                If Not String.IsNullOrEmpty(clipboardText) Then
                    Clipboard.SetText(clipboardText)
                ElseIf clipboardEmptied Then
                    Clipboard.Clear()
                End If
            Catch ex As Exception
                Return Fault("CloseClipboard", ex, ERROR_ACCESS_DENIED)
            Finally
                clipboardText = Nothing
            End Try
            Return True
        End SyncLock
    End Function

    Private Shared Sub FreeReadBlock()
        If readBlock <> IntPtr.Zero Then
            Marshal.FreeHGlobal(readBlock)
            readBlock = IntPtr.Zero
        End If
    End Sub

    ''' <summary>
    ''' Fixed memory (every block is; LMEM_MOVEABLE is not told apart), zero-filled with
    ''' LMEM_ZEROINIT (LPTR).
    ''' </summary>
    Private Shared Function LocalAlloc(ByVal uFlags As Integer, ByVal uBytes As Integer) As IntPtr
        If uBytes < 0 Then
            SetError(ERROR_NOT_ENOUGH_MEMORY)
            Return IntPtr.Zero
        End If
        Try
            Dim size As Integer = Math.Max(uBytes, 1)
            Dim block As IntPtr = Marshal.AllocHGlobal(size)
            If (uFlags And LMEM_ZEROINIT) <> 0 Then Marshal.Copy(New Byte(size - 1) {}, 0, block, size)
            Return block
        Catch ex As Exception
            SetError(ERROR_NOT_ENOUGH_MEMORY)
            Return IntPtr.Zero
        End Try
    End Function
End Class
