' A stand-in for the Pocket PC's coredll.dll: its CryptoAPI functions, handed on to .NET's
' System.Security.Cryptography. There is one provider, "Microsoft Enhanced Cryptographic Provider
' v1.0" (PROV_RSA_FULL), with the hashes MD5 and SHA-1 and the ciphers RC2, DES and 3DES.
'
' Keys are made as CryptDeriveKey makes them: the first bytes of the hash value or, when the hash
' is shorter than the key, of Hash(0x36-pad XOR hash) || Hash(0x5C-pad XOR hash); RC2 keys are 128
' bits (effective length 128). Ciphers run in CBC mode with a zero IV and PKCS#5 padding, chained
' across calls until the Final one. Strings are UTF-16, as on the device.

Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text

Partial Friend NotInheritable Class CoreDll
    Private Const ProviderName As String = "Microsoft Enhanced Cryptographic Provider v1.0"
    Private Const PROV_RSA_FULL As Integer = 1

    Private Const CALG_MD5 As Integer = &H8003
    Private Const CALG_SHA1 As Integer = &H8004
    Private Const CALG_DES As Integer = &H6601
    Private Const CALG_RC2 As Integer = &H6602
    Private Const CALG_3DES As Integer = &H6603

    Private Const PP_ENUMALGS As Integer = 1
    Private Const CRYPT_FIRST As Integer = 1
    Private Const CRYPT_NEWKEYSET As Integer = &H8
    Private Const CRYPT_MACHINE_KEYSET As Integer = &H20
    Private Const CRYPT_SILENT As Integer = &H40
    Private Const CRYPT_VERIFYCONTEXT As Integer = &HF0000000

    ''' <summary>PROV_ENUMALGS: aiAlgid, dwBitLen, dwNameLen, then szName as 20 UTF-16 characters.</summary>
    Private Const EnumAlgsSize As Integer = 12 + 20 * 2

    Private Const ERROR_INVALID_PARAMETER As Integer = 87
    Private Const ERROR_MORE_DATA As Integer = 234
    Private Const ERROR_NO_MORE_ITEMS As Integer = 259
    Private Const NTE_BAD_UID As Integer = &H80090001
    Private Const NTE_BAD_HASH As Integer = &H80090002
    Private Const NTE_BAD_KEY As Integer = &H80090003
    Private Const NTE_BAD_DATA As Integer = &H80090005
    Private Const NTE_BAD_ALGID As Integer = &H80090008
    Private Const NTE_BAD_FLAGS As Integer = &H80090009
    Private Const NTE_BAD_TYPE As Integer = &H8009000A
    Private Const NTE_BAD_HASH_STATE As Integer = &H8009000C
    Private Const NTE_PROV_TYPE_NOT_DEF As Integer = &H80090017
    Private Const NTE_KEYSET_NOT_DEF As Integer = &H80090019
    Private Const NTE_PROV_TYPE_NO_MATCH As Integer = &H8009001B
    Private Const NTE_FAIL As Integer = &H80090020

    Private NotInheritable Class Algorithm
        Public ReadOnly Id As Integer
        Public ReadOnly Bits As Integer
        Public ReadOnly Name As String

        Public Sub New(ByVal id As Integer, ByVal bits As Integer, ByVal name As String)
            Me.Id = id
            Me.Bits = bits
            Me.Name = name
        End Sub
    End Class

    ''' <summary>The provider's algorithms, in the order PP_ENUMALGS lists them.</summary>
    Private Shared ReadOnly Algorithms As Algorithm() = {
        New Algorithm(CALG_RC2, 128, "RC2"),
        New Algorithm(CALG_DES, 56, "DES"),
        New Algorithm(CALG_3DES, 168, "3DES"),
        New Algorithm(CALG_SHA1, 160, "SHA-1"),
        New Algorithm(CALG_MD5, 128, "MD5")}

    Private NotInheritable Class ProviderContext
        Public NextAlgorithm As Integer
    End Class

    Private NotInheritable Class HashObject
        Public ReadOnly AlgId As Integer
        Public ReadOnly Hasher As HashAlgorithm
        Private mValue As Byte()

        Public Sub New(ByVal algId As Integer)
            Me.AlgId = algId
            Hasher = NewHasher(algId)
        End Sub

        Public ReadOnly Property Finished() As Boolean
            Get
                Return mValue IsNot Nothing
            End Get
        End Property

        ''' <summary>The hash value; no more data can be added once it is taken.</summary>
        Public Function Value() As Byte()
            If mValue Is Nothing Then
                Hasher.TransformFinalBlock(New Byte() {}, 0, 0)
                mValue = Hasher.Hash
            End If
            Return mValue
        End Function
    End Class

    Private NotInheritable Class KeyObject
        Public ReadOnly Cipher As SymmetricAlgorithm
        Public Chain As Byte()      ' the CBC chaining value carried from one call to the next

        Public Sub New(ByVal cipher As SymmetricAlgorithm)
            Me.Cipher = cipher
            Reset()
        End Sub

        Public ReadOnly Property BlockBytes() As Integer
            Get
                Return Cipher.BlockSize \ 8
            End Get
        End Property

        Public Sub Reset()
            Chain = New Byte(BlockBytes - 1) {}
        End Sub

        ''' <summary>Runs whole blocks through the cipher, carrying the chain on.</summary>
        Public Function Run(ByVal data As Byte(), ByVal encrypt As Boolean) As Byte()
            If data.Length = 0 Then Return data
            Dim result As Byte()
            Using t As ICryptoTransform = If(encrypt, Cipher.CreateEncryptor(Cipher.Key, Chain), Cipher.CreateDecryptor(Cipher.Key, Chain))
                result = t.TransformFinalBlock(data, 0, data.Length)
            End Using
            Chain = New Byte(BlockBytes - 1) {}
            Array.Copy(If(encrypt, result, data), data.Length - BlockBytes, Chain, 0, BlockBytes)
            Return result
        End Function
    End Class

    ' Handles of providers, hashes and keys.
    Private Shared ReadOnly cryptoHandles As New Dictionary(Of Long, Object)
    Private Shared lastHandle As Long = &H10000

    Private Shared Function NewHandle(ByVal o As Object) As IntPtr
        SyncLock cryptoHandles
            lastHandle += 8
            cryptoHandles(lastHandle) = o
            Return New IntPtr(lastHandle)
        End SyncLock
    End Function

    Private Shared Function Find(Of T As Class)(ByVal handle As IntPtr) As T
        SyncLock cryptoHandles
            Dim o As Object = Nothing
            cryptoHandles.TryGetValue(handle.ToInt64(), o)
            Return TryCast(o, T)
        End SyncLock
    End Function

    Private Shared Function Remove(Of T As Class)(ByVal handle As IntPtr) As T
        SyncLock cryptoHandles
            Dim found As T = Find(Of T)(handle)
            If found IsNot Nothing Then cryptoHandles.Remove(handle.ToInt64())
            Return found
        End SyncLock
    End Function

    Private Shared Function NewHasher(ByVal algId As Integer) As HashAlgorithm
        Select Case algId
            Case CALG_MD5
                Return MD5.Create()
            Case CALG_SHA1
                Return SHA1.Create()
            Case Else
                Return Nothing
        End Select
    End Function

    Private Shared Function CryptEnumProviders(ByVal dwIndex As Integer, ByVal pdwReserved As Integer, ByVal dwFlags As Integer, ByVal pdwProvType As IntPtr, ByVal pszProvName As IntPtr, ByVal pcbProvName As IntPtr) As Boolean
        Try
            If pdwReserved <> 0 OrElse dwFlags <> 0 OrElse pcbProvName = IntPtr.Zero Then Return Fail(ERROR_INVALID_PARAMETER)
            If dwIndex <> 0 Then Return Fail(ERROR_NO_MORE_ITEMS)
            Dim name As Byte() = Encoding.Unicode.GetBytes(ProviderName & ChrW(0))
            If pdwProvType <> IntPtr.Zero Then Marshal.WriteInt32(pdwProvType, PROV_RSA_FULL)
            If pszProvName <> IntPtr.Zero Then
                If Marshal.ReadInt32(pcbProvName) < name.Length Then
                    Marshal.WriteInt32(pcbProvName, name.Length)
                    Return Fail(ERROR_MORE_DATA)
                End If
                Marshal.Copy(name, 0, pszProvName, name.Length)
            End If
            Marshal.WriteInt32(pcbProvName, name.Length)
            Return True
        Catch ex As Exception
            Return Fault("CryptEnumProviders", ex, NTE_FAIL)
        End Try
    End Function

    ''' <summary>
    ''' Succeeds for the one provider (or no name) and type PROV_RSA_FULL, with any container.
    ''' </summary>
    Private Shared Function CryptAcquireContext(ByVal phProv As IntPtr, ByVal pszContainer As IntPtr, ByVal pszProvider As IntPtr, ByVal dwProvType As Integer, ByVal dwFlags As Integer) As Boolean
        Try
            If phProv = IntPtr.Zero Then Return Fail(ERROR_INVALID_PARAMETER)
            If (dwFlags And Not (CRYPT_VERIFYCONTEXT Or CRYPT_NEWKEYSET Or CRYPT_MACHINE_KEYSET Or CRYPT_SILENT)) <> 0 Then Return Fail(NTE_BAD_FLAGS)
            ' The container name is never read and CRYPT_NEWKEYSET creates nothing, so every
            ' container name succeeds in this stub, unlike CryptoAPI, which fails with
            ' NTE_BAD_KEYSET when the named container does not exist and CRYPT_NEWKEYSET is not
            ' given.
            Dim name As String = Marshal.PtrToStringUni(pszProvider)
            If String.IsNullOrEmpty(name) Then
                If dwProvType <> PROV_RSA_FULL Then Return Fail(NTE_PROV_TYPE_NOT_DEF)
            Else
                If Not String.Equals(name, ProviderName, StringComparison.OrdinalIgnoreCase) Then Return Fail(NTE_KEYSET_NOT_DEF)
                If dwProvType <> PROV_RSA_FULL Then Return Fail(NTE_PROV_TYPE_NO_MATCH)
            End If
            Marshal.WriteIntPtr(phProv, NewHandle(New ProviderContext()))
            Return True
        Catch ex As Exception
            Return Fault("CryptAcquireContext", ex, NTE_FAIL)
        End Try
    End Function

    Private Shared Function CryptReleaseContext(ByVal hProv As IntPtr, ByVal dwFlags As Integer) As Boolean
        If dwFlags <> 0 Then Return Fail(NTE_BAD_FLAGS)
        If Remove(Of ProviderContext)(hProv) Is Nothing Then Return Fail(NTE_BAD_UID)
        Return True
    End Function

    ''' <summary>
    ''' PP_ENUMALGS only: one PROV_ENUMALGS per call, CRYPT_FIRST starting the list over.
    ''' </summary>
    Private Shared Function CryptGetProvParam(ByVal hProv As IntPtr, ByVal dwParam As Integer, ByVal pbData As IntPtr, ByVal pdwDataLen As IntPtr, ByVal dwFlags As Integer) As Boolean
        Try
            Dim prov As ProviderContext = Find(Of ProviderContext)(hProv)
            If prov Is Nothing Then Return Fail(NTE_BAD_UID)
            If pdwDataLen = IntPtr.Zero Then Return Fail(ERROR_INVALID_PARAMETER)
            ' Any parameter other than PP_ENUMALGS fails with NTE_BAD_TYPE in this stub, while
            ' CryptoAPI also answers others such as PP_NAME and PP_CONTAINER.
            If dwParam <> PP_ENUMALGS Then Return Fail(NTE_BAD_TYPE)
            If (dwFlags And CRYPT_FIRST) <> 0 Then prov.NextAlgorithm = 0
            ' The list ends after the five entries of Algorithms, where CryptoAPI's Enhanced
            ' provider also lists others such as RC4 and its RSA key algorithms.
            If prov.NextAlgorithm >= Algorithms.Length Then Return Fail(ERROR_NO_MORE_ITEMS)
            If pbData <> IntPtr.Zero Then
                If Marshal.ReadInt32(pdwDataLen) < EnumAlgsSize Then
                    Marshal.WriteInt32(pdwDataLen, EnumAlgsSize)
                    Return Fail(ERROR_MORE_DATA)
                End If
                Dim alg As Algorithm = Algorithms(prov.NextAlgorithm)
                prov.NextAlgorithm += 1
                Dim record(EnumAlgsSize - 1) As Byte
                BitConverter.GetBytes(alg.Id).CopyTo(record, 0)
                BitConverter.GetBytes(alg.Bits).CopyTo(record, 4)
                BitConverter.GetBytes(alg.Name.Length + 1).CopyTo(record, 8)
                Encoding.Unicode.GetBytes(alg.Name).CopyTo(record, 12)
                Marshal.Copy(record, 0, pbData, EnumAlgsSize)
            End If
            Marshal.WriteInt32(pdwDataLen, EnumAlgsSize)
            Return True
        Catch ex As Exception
            Return Fault("CryptGetProvParam", ex, NTE_FAIL)
        End Try
    End Function

    Private Shared Function CryptCreateHash(ByVal hProv As IntPtr, ByVal algid As Integer, ByVal hKey As IntPtr, ByVal dwFlags As Integer, ByVal phHash As IntPtr) As Boolean
        Try
            If Find(Of ProviderContext)(hProv) Is Nothing Then Return Fail(NTE_BAD_UID)
            If hKey <> IntPtr.Zero Then Return Fail(NTE_BAD_KEY)
            If dwFlags <> 0 Then Return Fail(NTE_BAD_FLAGS)
            If phHash = IntPtr.Zero Then Return Fail(ERROR_INVALID_PARAMETER)
            ' Only MD5 and SHA-1 get past this check; CryptoAPI's Enhanced provider also makes MD2
            ' and MD4 hashes, which fail here with NTE_BAD_ALGID.
            If NewHasher(algid) Is Nothing Then Return Fail(NTE_BAD_ALGID)
            Marshal.WriteIntPtr(phHash, NewHandle(New HashObject(algid)))
            Return True
        Catch ex As Exception
            Return Fault("CryptCreateHash", ex, NTE_FAIL)
        End Try
    End Function

    Private Shared Function CryptHashData(ByVal hHash As IntPtr, ByVal pbData As IntPtr, ByVal dwDataLen As Integer, ByVal dwFlags As Integer) As Boolean
        Try
            Dim h As HashObject = Find(Of HashObject)(hHash)
            If h Is Nothing Then Return Fail(NTE_BAD_HASH)
            If h.Finished Then Return Fail(NTE_BAD_HASH_STATE)
            If dwFlags <> 0 Then Return Fail(NTE_BAD_FLAGS)
            If dwDataLen < 0 OrElse (pbData = IntPtr.Zero AndAlso dwDataLen > 0) Then Return Fail(ERROR_INVALID_PARAMETER)
            Dim data(dwDataLen - 1) As Byte
            If dwDataLen > 0 Then Marshal.Copy(pbData, data, 0, dwDataLen)
            h.Hasher.TransformBlock(data, 0, dwDataLen, Nothing, 0)
            Return True
        Catch ex As Exception
            Return Fault("CryptHashData", ex, NTE_FAIL)
        End Try
    End Function

    ''' <summary>
    ''' A session key from a hash value. The key-length bits of dwFlags are not looked at: every
    ''' cipher gets its default length (DES 56, 3DES 168, RC2 128 bits).
    ''' </summary>
    Private Shared Function CryptDeriveKey(ByVal hProv As IntPtr, ByVal algid As Integer, ByVal hBaseData As IntPtr, ByVal dwFlags As Integer, ByVal phKey As IntPtr) As Boolean
        Try
            If Find(Of ProviderContext)(hProv) Is Nothing Then Return Fail(NTE_BAD_UID)
            Dim h As HashObject = Find(Of HashObject)(hBaseData)
            If h Is Nothing Then Return Fail(NTE_BAD_HASH)
            If phKey = IntPtr.Zero Then Return Fail(ERROR_INVALID_PARAMETER)
            Dim cipher As SymmetricAlgorithm
            Dim keyBytes As Integer
            Select Case algid
                Case CALG_DES
                    cipher = DES.Create()
                    keyBytes = 8
                Case CALG_3DES
                    cipher = TripleDES.Create()
                    keyBytes = 24
                Case CALG_RC2
                    cipher = RC2.Create()
                    keyBytes = 16
                Case Else
                    Return Fail(NTE_BAD_ALGID)
            End Select

            Dim hashValue As Byte() = h.Value()
            Dim material As Byte() = hashValue
            If hashValue.Length < keyBytes Then
                ' CryptDeriveKey's way for a key longer than the hash.
                Dim inner As Byte() = PadWith(&H36, hashValue)
                Dim outer As Byte() = PadWith(&H5C, hashValue)
                Using hasher As HashAlgorithm = NewHasher(h.AlgId)
                    inner = hasher.ComputeHash(inner)
                End Using
                Using hasher As HashAlgorithm = NewHasher(h.AlgId)
                    outer = hasher.ComputeHash(outer)
                End Using
                material = New Byte(inner.Length + outer.Length - 1) {}
                inner.CopyTo(material, 0)
                outer.CopyTo(material, inner.Length)
            End If
            Dim key(keyBytes - 1) As Byte
            Array.Copy(material, key, keyBytes)

            cipher.Mode = CipherMode.CBC
            cipher.Padding = PaddingMode.None   ' padding is done here, as CryptoAPI does it
            cipher.KeySize = keyBytes * 8
            cipher.Key = key
            Marshal.WriteIntPtr(phKey, NewHandle(New KeyObject(cipher)))
            Return True
        Catch ex As Exception
            Return Fault("CryptDeriveKey", ex, NTE_FAIL)
        End Try
    End Function

    ''' <summary>64 bytes of pad, the first of them XORed with the hash value.</summary>
    Private Shared Function PadWith(ByVal pad As Byte, ByVal hashValue As Byte()) As Byte()
        Dim buffer(63) As Byte
        For i As Integer = 0 To 63
            buffer(i) = pad
        Next
        For i As Integer = 0 To hashValue.Length - 1
            buffer(i) = buffer(i) Xor hashValue(i)
        Next
        Return buffer
    End Function

    ''' <summary>
    ''' Encrypts *pdwDataLen bytes in place. With no buffer it only says, in *pdwDataLen, how many
    ''' bytes the result needs. Final pads to a whole block (PKCS#5).
    ''' </summary>
    Private Shared Function CryptEncrypt(ByVal hKey As IntPtr, ByVal hHash As IntPtr, ByVal final As Integer, ByVal dwFlags As Integer, ByVal pbData As IntPtr, ByVal pdwDataLen As IntPtr, ByVal dwBufLen As Integer) As Boolean
        Try
            Dim k As KeyObject = Find(Of KeyObject)(hKey)
            If k Is Nothing Then Return Fail(NTE_BAD_KEY)
            ' A hash handle fails with NTE_BAD_HASH in this stub, whereas CryptoAPI's CryptEncrypt
            ' accepts one and hashes the plaintext while it encrypts.
            If hHash <> IntPtr.Zero Then Return Fail(NTE_BAD_HASH)
            If dwFlags <> 0 Then Return Fail(NTE_BAD_FLAGS)
            If pdwDataLen = IntPtr.Zero Then Return Fail(ERROR_INVALID_PARAMETER)
            Dim block As Integer = k.BlockBytes
            Dim dataLen As Integer = Marshal.ReadInt32(pdwDataLen)
            If dataLen < 0 Then Return Fail(ERROR_INVALID_PARAMETER)
            If final = 0 AndAlso dataLen Mod block <> 0 Then Return Fail(NTE_BAD_DATA)
            Dim outLen As Integer = If(final <> 0, (dataLen \ block + 1) * block, dataLen)
            If pbData = IntPtr.Zero Then
                Marshal.WriteInt32(pdwDataLen, outLen)
                Return True
            End If
            If dwBufLen < outLen Then
                Marshal.WriteInt32(pdwDataLen, outLen)
                Return Fail(ERROR_MORE_DATA)
            End If
            Dim buffer(outLen - 1) As Byte
            Marshal.Copy(pbData, buffer, 0, dataLen)
            For i As Integer = dataLen To outLen - 1
                buffer(i) = CByte(outLen - dataLen)
            Next
            Dim result As Byte() = k.Run(buffer, True)
            If final <> 0 Then k.Reset()
            Marshal.Copy(result, 0, pbData, outLen)
            Marshal.WriteInt32(pdwDataLen, outLen)
            Return True
        Catch ex As Exception
            Return Fault("CryptEncrypt", ex, NTE_FAIL)
        End Try
    End Function

    ''' <summary>
    ''' Decrypts *pdwDataLen bytes in place and sets *pdwDataLen to the plaintext's length. Final
    ''' takes the padding off; padding that is not right (a wrong password) fails with NTE_BAD_DATA
    ''' and leaves the buffer as it was.
    ''' </summary>
    Private Shared Function CryptDecrypt(ByVal hKey As IntPtr, ByVal hHash As IntPtr, ByVal final As Integer, ByVal dwFlags As Integer, ByVal pbData As IntPtr, ByVal pdwDataLen As IntPtr) As Boolean
        Try
            Dim k As KeyObject = Find(Of KeyObject)(hKey)
            If k Is Nothing Then Return Fail(NTE_BAD_KEY)
            ' A hash handle fails with NTE_BAD_HASH in this stub, whereas CryptoAPI's CryptDecrypt
            ' accepts one and hashes the decrypted plaintext.
            If hHash <> IntPtr.Zero Then Return Fail(NTE_BAD_HASH)
            If dwFlags <> 0 Then Return Fail(NTE_BAD_FLAGS)
            If pdwDataLen = IntPtr.Zero Then Return Fail(ERROR_INVALID_PARAMETER)
            Dim block As Integer = k.BlockBytes
            Dim dataLen As Integer = Marshal.ReadInt32(pdwDataLen)
            If dataLen < 0 OrElse dataLen Mod block <> 0 OrElse (final <> 0 AndAlso dataLen = 0) Then Return Fail(NTE_BAD_DATA)
            If pbData = IntPtr.Zero AndAlso dataLen > 0 Then Return Fail(ERROR_INVALID_PARAMETER)
            Dim buffer(dataLen - 1) As Byte
            If dataLen > 0 Then Marshal.Copy(pbData, buffer, 0, dataLen)
            Dim plain As Byte() = k.Run(buffer, False)
            Dim plainLen As Integer = dataLen
            If final <> 0 Then
                k.Reset()
                Dim pad As Integer = plain(dataLen - 1)
                If pad < 1 OrElse pad > block Then Return Fail(NTE_BAD_DATA)
                For i As Integer = dataLen - pad To dataLen - 1
                    If plain(i) <> pad Then Return Fail(NTE_BAD_DATA)
                Next
                plainLen = dataLen - pad
            End If
            If plainLen > 0 Then Marshal.Copy(plain, 0, pbData, plainLen)
            Marshal.WriteInt32(pdwDataLen, plainLen)
            Return True
        Catch ex As Exception
            Return Fault("CryptDecrypt", ex, NTE_FAIL)
        End Try
    End Function

    Private Shared Function CryptDestroyHash(ByVal hHash As IntPtr) As Boolean
        Dim h As HashObject = Remove(Of HashObject)(hHash)
        If h Is Nothing Then Return Fail(NTE_BAD_HASH)
        h.Hasher.Clear()
        Return True
    End Function

    Private Shared Function CryptDestroyKey(ByVal hKey As IntPtr) As Boolean
        Dim k As KeyObject = Remove(Of KeyObject)(hKey)
        If k Is Nothing Then Return Fail(NTE_BAD_KEY)
        k.Cipher.Clear()
        Return True
    End Function
End Class
