' A stand-in for the Pocket PC's Microsoft.WindowsCE.Forms.Message: a window message as the
' program's message filters see it. Only the message number is read, so only that is kept.

''' <summary>
''' A window message handed to the program's message filters.
''' </summary>
Public Structure Message
    Private mMsg As Integer

    ''' <summary>
    ''' Makes a message. Only <paramref name="msg"/> is kept: nothing reads the other parts.
    ''' </summary>
    Public Shared Function Create(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wparam As IntPtr, ByVal lparam As IntPtr) As Message
        Dim m As New Message()
        m.mMsg = msg
        Return m
    End Function

    ''' <summary>
    ''' The message number, WM_LBUTTONDOWN (&amp;H201) for example.
    ''' </summary>
    Public ReadOnly Property Msg() As Integer
        Get
            Return mMsg
        End Get
    End Property
End Structure
