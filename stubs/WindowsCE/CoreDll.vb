' A stand-in for the Pocket PC's coredll.dll: the managed half. The native half, libcoredll.so
' (coredll.c), is what Mono loads for DllImport("coredll.dll"); on its first call it runs
' Register below, which hands it a function pointer for each Visual Basic implementation in the
' CoreDll.*.vb files. The device's per-thread "last error" is kept by the native half: SetError
' stores it there, and it reaches the program as Err.LastDllError / Marshal.GetLastWin32Error.

Imports System.Runtime.InteropServices

''' <summary>
''' The functions of coredll.dll that the program calls.
''' </summary>
Partial Friend NotInheritable Class CoreDll
    Private Sub New()
    End Sub

    ' The native half's own entry points.
    <DllImport("coredll.dll", EntryPoint:="coredll_stub_set_function", CharSet:=CharSet.Ansi)>
    Private Shared Function SetFunction(ByVal name As String, ByVal fn As IntPtr) As Integer
    End Function

    <DllImport("coredll.dll", EntryPoint:="coredll_stub_set_last_error")>
    Private Shared Sub SetLastErrorCode(ByVal code As Integer)
    End Sub

    ' Every delegate handed out stays here, so the collector never frees one the native side holds.
    Private Shared ReadOnly handedOut As New List(Of [Delegate])

    ''' <summary>
    ''' Called once by libcoredll.so, through Mono's embedding API, before its first function runs.
    ''' </summary>
    Friend Shared Sub Register()
        Try
            SyncLock handedOut
                If handedOut.Count > 0 Then Return
                ' Message loop (CoreDll.MessageLoop.vb)
                Hand("GetMessageW", New GetMessageProc(AddressOf GetMessageW))
                Hand("PeekMessage", New PeekMessageProc(AddressOf PeekMessage))
                Hand("TranslateMessage", New MsgProc(AddressOf TranslateMessage))
                Hand("DispatchMessage", New DispatchMessageProc(AddressOf DispatchMessage))
                Hand("PostQuitMessage", New PostQuitMessageProc(AddressOf PostQuitMessage))
                ' CryptoAPI (CoreDll.Crypto.vb)
                Hand("CryptEnumProviders", New CryptEnumProvidersProc(AddressOf CryptEnumProviders))
                Hand("CryptAcquireContext", New CryptAcquireContextProc(AddressOf CryptAcquireContext))
                Hand("CryptReleaseContext", New CryptReleaseContextProc(AddressOf CryptReleaseContext))
                Hand("CryptGetProvParam", New CryptGetProvParamProc(AddressOf CryptGetProvParam))
                Hand("CryptCreateHash", New CryptCreateHashProc(AddressOf CryptCreateHash))
                Hand("CryptHashData", New CryptHashDataProc(AddressOf CryptHashData))
                Hand("CryptDeriveKey", New CryptDeriveKeyProc(AddressOf CryptDeriveKey))
                Hand("CryptEncrypt", New CryptEncryptProc(AddressOf CryptEncrypt))
                Hand("CryptDecrypt", New CryptDecryptProc(AddressOf CryptDecrypt))
                Hand("CryptDestroyHash", New HandleProc(AddressOf CryptDestroyHash))
                Hand("CryptDestroyKey", New HandleProc(AddressOf CryptDestroyKey))
                ' Clipboard and memory (CoreDll.Clipboard.vb)
                Hand("OpenClipboard", New OpenClipboardProc(AddressOf OpenClipboard))
                Hand("CloseClipboard", New NoArgProc(AddressOf CloseClipboard))
                Hand("EmptyClipboard", New NoArgProc(AddressOf EmptyClipboard))
                Hand("SetClipboardData", New SetClipboardDataProc(AddressOf SetClipboardData))
                Hand("GetClipboardData", New GetClipboardDataProc(AddressOf GetClipboardData))
                Hand("LocalAlloc", New LocalAllocProc(AddressOf LocalAlloc))
            End SyncLock
        Catch ex As Exception
            Console.Error.WriteLine("coredll stand-in: " & ex.ToString())
            Throw
        End Try
    End Sub

    Private Shared Sub Hand(ByVal name As String, ByVal fn As [Delegate])
        handedOut.Add(fn)
        If SetFunction(name, Marshal.GetFunctionPointerForDelegate(fn)) = 0 Then
            Throw New InvalidOperationException("libcoredll.so has no export " & name)
        End If
    End Sub

    ''' <summary>
    ''' Sets the calling thread's last error, as the device's SetLastError does.
    ''' </summary>
    Private Shared Sub SetError(ByVal code As Integer)
        SetLastErrorCode(code)
    End Sub

    ''' <summary>
    ''' Sets the last error and returns False, for a function that failed.
    ''' </summary>
    Private Shared Function Fail(ByVal code As Integer) As Boolean
        SetError(code)
        Return False
    End Function

    ''' <summary>
    ''' A fault in this stand-in itself: told on standard error, and the call fails with code.
    ''' </summary>
    Private Shared Function Fault(ByVal name As String, ByVal ex As Exception, ByVal code As Integer) As Boolean
        Console.Error.WriteLine("coredll stand-in: " & name & ": " & ex.ToString())
        Return Fail(code)
    End Function

    ' The signatures the native half calls, matching coredll.c.
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function GetMessageProc(ByVal lpMsg As IntPtr, ByVal hWnd As IntPtr, ByVal wMsgFilterMin As Integer, ByVal wMsgFilterMax As Integer) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function PeekMessageProc(ByVal lpMsg As IntPtr, ByVal hWnd As IntPtr, ByVal wMsgFilterMin As Integer, ByVal wMsgFilterMax As Integer, ByVal wRemoveMsg As Integer) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function MsgProc(ByVal lpMsg As IntPtr) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function DispatchMessageProc(ByVal lpMsg As IntPtr) As IntPtr
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Sub PostQuitMessageProc(ByVal nExitCode As Integer)
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function CryptEnumProvidersProc(ByVal dwIndex As Integer, ByVal pdwReserved As Integer, ByVal dwFlags As Integer, ByVal pdwProvType As IntPtr, ByVal pszProvName As IntPtr, ByVal pcbProvName As IntPtr) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function CryptAcquireContextProc(ByVal phProv As IntPtr, ByVal pszContainer As IntPtr, ByVal pszProvider As IntPtr, ByVal dwProvType As Integer, ByVal dwFlags As Integer) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function CryptReleaseContextProc(ByVal hProv As IntPtr, ByVal dwFlags As Integer) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function CryptGetProvParamProc(ByVal hProv As IntPtr, ByVal dwParam As Integer, ByVal pbData As IntPtr, ByVal pdwDataLen As IntPtr, ByVal dwFlags As Integer) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function CryptCreateHashProc(ByVal hProv As IntPtr, ByVal algid As Integer, ByVal hKey As IntPtr, ByVal dwFlags As Integer, ByVal phHash As IntPtr) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function CryptHashDataProc(ByVal hHash As IntPtr, ByVal pbData As IntPtr, ByVal dwDataLen As Integer, ByVal dwFlags As Integer) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function CryptDeriveKeyProc(ByVal hProv As IntPtr, ByVal algid As Integer, ByVal hBaseData As IntPtr, ByVal dwFlags As Integer, ByVal phKey As IntPtr) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function CryptEncryptProc(ByVal hKey As IntPtr, ByVal hHash As IntPtr, ByVal final As Integer, ByVal dwFlags As Integer, ByVal pbData As IntPtr, ByVal pdwDataLen As IntPtr, ByVal dwBufLen As Integer) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function CryptDecryptProc(ByVal hKey As IntPtr, ByVal hHash As IntPtr, ByVal final As Integer, ByVal dwFlags As Integer, ByVal pbData As IntPtr, ByVal pdwDataLen As IntPtr) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function HandleProc(ByVal handle As IntPtr) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function OpenClipboardProc(ByVal hWndNewOwner As IntPtr) As Boolean
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function NoArgProc() As Boolean
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function SetClipboardDataProc(ByVal uFormat As Integer, ByVal hMem As IntPtr) As IntPtr
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function GetClipboardDataProc(ByVal uFormat As Integer) As IntPtr
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function LocalAllocProc(ByVal uFlags As Integer, ByVal uBytes As Integer) As IntPtr
End Class
