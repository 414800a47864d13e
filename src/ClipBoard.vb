' Wraps the native clipboard and a few other coredll.dll and Caret.dll entry points through
' P/Invoke declarations. Their empty bodies are supplied by the DllImport attribute.
' SetClipboardText, GetClipboardText and EmptyClipBoard each open the clipboard with no owner
' window, do one operation and close it again. They turn a failed native call into a
' Win32Exception carrying the error recorded through SetLastError. SetClipboardText gets its
' unmanaged text block from MarshalEx.StringToHGlobalUni, and the clipboard takes that block only
' when SetClipboardData succeeds.
Option Strict Off
Option Explicit On

Public Class ClipBoard
    'ClipBoard Formats
    Public Enum ClipboardFormats As Integer
        [int]
        Text
        Bitmap
        ''' <summary>
        ''' [int] takes 0 and each member counts up by one, except that SymbolicLink is pinned at 4,
        ''' which leaves 3 unassigned; the members after it follow from 4, so UnicodeText is 13, the
        ''' value the text methods pass to the native calls.
        ''' </summary>
        SymbolicLink = 4
        Dif
        Tiff
        OemText
        Dib
        Palette
        PenData
        Riff
        WaveAudio
        UnicodeText
    End Enum

    ''' <summary>
    ''' Opens the clipboard.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("coredll.dll", EntryPoint:="OpenClipboard", SetLastError:=True)> _
Private Shared Function OpenClipboard(ByVal hWndNewOwner As IntPtr) As Boolean

    End Function

    ''' <summary>
    ''' Closes the clipboard.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("coredll.dll", EntryPoint:="CloseClipboard", SetLastError:=True)> _
        Private Shared Function CloseClipboard() As Boolean

    End Function

    ''' <summary>
    ''' Empties the clipboard.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("coredll.dll", EntryPoint:="EmptyClipboard", SetLastError:=True)> _
        Private Shared Function EmptyClipbrd() As Boolean

    End Function

    ''' <summary>
    ''' Sets the clipboard data.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("coredll.dll", EntryPoint:="SetClipboardData", SetLastError:=True)> _
        Private Shared Function SetClipboardData( _
                ByVal uFormat As ClipboardFormats, _
                ByVal hMem As IntPtr) As IntPtr

    End Function

    ''' <summary>
    ''' Gets the clipboard data
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("coredll.dll", EntryPoint:="GetClipboardData", SetLastError:=True)> _
        Private Shared Function GetClipboardData(ByVal uFormat As ClipboardFormats) _
                    As IntPtr

    End Function

    Private Const KeyStateToggledFlag As Integer = &H1
    Private Const KeyShiftLeftShiftFlag As Integer = &HD


    ''' <summary>
    ''' Declared Public Shared, unlike the clipboard imports, so other classes can call it directly;
    ''' lprc is ByRef so the Rectangle is passed by address.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("coredll.dll", EntryPoint:="ExtTextOut", SetLastError:=True)> _
Public Shared Function ExtTextOut(ByVal hdc As IntPtr, _
                                  ByVal X As Integer, _
                                  ByVal Y As Integer, _
                                  ByVal fuOptions As Integer, _
                                  ByRef lprc As Rectangle, _
                                  ByVal lpString As String, _
                                  ByVal cbCount As Integer, _
                                  ByVal lpDx() As Integer) As Integer

    End Function

    ' Return current cursor position
    <System.Runtime.InteropServices.DllImport("coredll.dll", EntryPoint:="GetCursorPos", SetLastError:=True)> _
Public Shared Function GetCursorPos(<System.Runtime.InteropServices.Out()> ByRef lpPoint As Point) As Integer

    End Function

    ' Return current caret position
    <System.Runtime.InteropServices.DllImport("Caret.dll", EntryPoint:="GetCaretPos", SetLastError:=True)> _
Public Shared Function GetCaretPos(<System.Runtime.InteropServices.Out()> ByRef lpPoint As Point) As Integer

    End Function

    ' Return handle of the window with the keyboard focus
    <System.Runtime.InteropServices.DllImport("Caret.dll", EntryPoint:="GetFocus", SetLastError:=True)> _
Public Shared Function GetFocus() As IntPtr

    End Function

    ' Return handle of mouse capture window
    <System.Runtime.InteropServices.DllImport("coredll.dll", EntryPoint:="GetCapture", SetLastError:=True)> _
Public Shared Function GetCapture() As IntPtr

    End Function

    ' Return last error code
    <System.Runtime.InteropServices.DllImport("coredll.dll", EntryPoint:="GetLastError")> _
Public Shared Function GetLastError() As Integer

    End Function

    ' Send simulated keystrokes to a specified window
    <System.Runtime.InteropServices.DllImport("coredll.dll", EntryPoint:="PostKeybdMessage", SetLastError:=True)> _
Public Shared Function PostKeybdMessage(ByVal hwnd As IntPtr, ByVal VKey As Integer, ByVal KeyStateFlags As Integer, ByVal cCharacters As Integer, ByRef pShiftStateBuffer As Integer, ByVal pCharacterBuffer() As Integer) As Integer

    End Function

    ' Send simulated keystrokes to a specified window (single character buffer)
    <System.Runtime.InteropServices.DllImport("coredll.dll", EntryPoint:="PostKeybdMessage", SetLastError:=True)> _
Public Shared Function PostKeybdMessage(ByVal hwnd As IntPtr, ByVal VKey As Integer, ByVal KeyStateFlags As Integer, ByVal cCharacters As Integer, ByRef pShiftStateBuffer As Integer, ByRef pCharacterBuffer As Integer) As Integer

    End Function

    ''' <summary>
    ''' Sets the clipboard text.
    ''' </summary>
    Public Sub SetClipboardText(ByVal text As String)
        ' A zero owner handle opens the clipboard without tying it to a window; the text block is
        ' allocated only after this succeeds, so the failure branch at the end has nothing to
        ' free.
        If OpenClipboard(System.IntPtr.Zero) Then
            Dim hMem As IntPtr
            ' The block is zero-filled and ends in a UTF-16 null; this method owns it until
            ' SetClipboardData accepts it.
            hMem = MarshalEx.StringToHGlobalUni(text)
            If Not Me.EmptyClipbrd() Then
                ' A failure closes the clipboard and frees the block, which the clipboard did not take.
                Dim err As Integer = System.Runtime.InteropServices.Marshal.GetLastWin32Error
                Me.CloseClipboard() : System.Runtime.InteropServices.Marshal.FreeHGlobal(hMem)
                Throw New ComponentModel.Win32Exception(err, _
                    "Unable to empty Clipboard")
            End If
            ' SetClipboardData returns zero on failure; on success the clipboard takes ownership
            ' of hMem, which is why the success path never frees it.
            If Me.SetClipboardData(ClipboardFormats.UnicodeText, hMem).Equals(System.IntPtr.Zero) Then
                Dim err As Integer = System.Runtime.InteropServices.Marshal.GetLastWin32Error
                Me.CloseClipboard() : System.Runtime.InteropServices.Marshal.FreeHGlobal(hMem)
                Throw New ComponentModel.Win32Exception(err, _
          "Unable to set Clipboard data")
            End If
            ' By now the block belongs to the clipboard, so a close failure throws without freeing
            ' it and leaves ClipboardPuted unchanged.
            If Not Me.CloseClipboard Then
                Throw New ComponentModel.Win32Exception( _
             System.Runtime.InteropServices.Marshal.GetLastWin32Error, _
             "Unable to close Clipboard")
            End If
            ' Set only after the data was stored and the clipboard closed.
            ClipboardPuted = True
        Else
            Throw New ComponentModel.Win32Exception( _
    System.Runtime.InteropServices.Marshal.GetLastWin32Error, _
    "Unable to open Clipboard")
        End If
    End Sub

    ''' <summary>
    ''' Gets the clipboard text.
    ''' </summary>
    Public Function GetClipboardText() As String
        Dim sTemp As String = ""
        If OpenClipboard(System.IntPtr.Zero) Then
            ' The returned handle belongs to the clipboard, so it is read into a managed string
            ' before CloseClipboard and is never freed here.
            Dim d As IntPtr = GetClipboardData(ClipboardFormats.UnicodeText)
            ' Any exception from reading the pointer is swallowed, which leaves sTemp as the empty
            ' string it started with.
            On Error Resume Next
            sTemp = System.Runtime.InteropServices.Marshal. _
             PtrToStringUni(d)
            ' Error handling must be reset here, because under Resume Next the Throw below would
            ' itself be skipped and the close failure lost.
            On Error GoTo 0
            If Not Me.CloseClipboard Then
                Throw New ComponentModel.Win32Exception( _
                 System.Runtime.InteropServices.Marshal.GetLastWin32Error, _
                 "Unable to close Clipboard")
            End If
        Else
            Throw New ComponentModel.Win32Exception( _
                  System.Runtime.InteropServices.Marshal.GetLastWin32Error, _
                 "Unable to open Clipboard")
        End If
        Return sTemp
    End Function

    ''' <summary>
    ''' Empties the clipboard.
    ''' </summary>
    Public Sub EmptyClipBoard()
        ' Follows the same open, operate and close sequence as SetClipboardText, with no memory to
        ' allocate or free.
        If OpenClipboard(System.IntPtr.Zero) Then
            If Not Me.EmptyClipbrd() Then
                Throw New ComponentModel.Win32Exception( _
                    System.Runtime.InteropServices.Marshal.GetLastWin32Error, _
                    "Unable to empty Clipboard")
            End If
            If Not Me.CloseClipboard Then
                Throw New ComponentModel.Win32Exception( _
             System.Runtime.InteropServices.Marshal.GetLastWin32Error, _
             "Unable to close Clipboard")
            End If
            ' Cleared only after both the empty and the close succeeded.
            ClipboardPuted = False
        Else
            Throw New ComponentModel.Win32Exception( _
    System.Runtime.InteropServices.Marshal.GetLastWin32Error, _
    "Unable to open Clipboard")
        End If
    End Sub


End Class
''' <summary>
''' Allocation helpers that back strings with LocalAlloc memory for the clipboard calls above.
''' </summary>
Public Class MarshalEx

    Const GMEM_FIXED As Long = &H0
    Const LMEM_MOVEABLE As Integer = &H2
    Const LMEM_ZEROINIT As Integer = &H40
    ''' <summary>
    ''' GMEM_FIXED is 0, so LPTR equals LMEM_ZEROINIT, &amp;H40: a fixed block whose bytes start at
    ''' zero.
    ''' </summary>
    Const LPTR As Integer = (GMEM_FIXED Or LMEM_ZEROINIT)
    <System.Runtime.InteropServices.DllImport("coredll.dll", EntryPoint:="LocalAlloc", SetLastError:=True)> _
    Public Shared Function LocalAlloc(ByVal uFlags As Integer, ByVal Bytes As Integer) As IntPtr

    End Function
    Shared ReadOnly HIWORDMASK As Integer = -65536
    ''' <summary>
    ''' Returns a fixed, zero-filled block of cb bytes, or IntPtr.Zero when LocalAlloc fails.
    ''' </summary>
    Public Shared Function AllocHLocal(ByVal cb As Integer) As IntPtr
        Return LocalAlloc(LPTR, cb)
    End Function

    Public Shared Function StringToHGlobalUni(ByVal s As String) As IntPtr
        ' Only Nothing returns IntPtr.Zero; an empty string gets a block holding the closing null.
        If s Is Nothing Then
            Return IntPtr.Zero
        Else
            ' Size of WCHAR * Strlen(s) + 1
            Dim cb As Long
            Dim hIntPtr As IntPtr
            Dim Array() As Byte


            ' Allocate HGlobal memory from WCHAR * strlen(s).

            cb = (s.Length + 1) * 2
            ' Two bytes per UTF-16 unit plus two for the terminator: "abc" gives cb = (3 + 1) * 2
            ' = 8 bytes.
            hIntPtr = LocalAlloc(LPTR, cb)


            ' Copy the managed string to the memory buffer

            Array = System.Text.Encoding.Unicode.GetBytes(s)
            ' Copies only the encoded characters, six bytes for "abc"; the last two bytes are
            ' never written and stay zero from LPTR, which forms the null terminator.
            System.Runtime.InteropServices.Marshal.Copy(Array, 0, hIntPtr, Array.Length)
            ' The caller owns the returned block and must free it or pass it to an API that takes
            ' ownership, as SetClipboardData does.
            Return hIntPtr


        End If
    End Function
End Class
