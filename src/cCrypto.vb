Option Explicit On 
Imports System
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' PocketPC compatible advapi32 functions used in this program
''' </summary>
''' <remarks></remarks>
Public Class cCrypto

    'ErrorCode for CryptEnumProviders
    Private Const ERROR_NO_MORE_ITEMS As Long = 259

    ''' <summary>
    ''' Name of the key container that AcquireProv creates or opens in the chosen provider; it
    ''' carries an explicit trailing null character.
    ''' </summary>
    Private Const KEY_CONTAINER As String = "PasswordSaver" & vbNullChar

    Private Const CRYPT_NEWKEYSET As Long = &H8
    Private Const KP_SALT As Long = 2
    Private Const HP_HASHVAL As Long = &H2
    Private Const CRYPT_EXPORTABLE As Long = &H1   '  cannot be used on a cryptographically random session key

    Private Const CRYPT_FIRST As Long = &H1
    ''' <summary>
    ''' Flag that GetProvider passes so a provider opens without any key container, which is enough
    ''' for listing its algorithms.
    ''' </summary>
    Private Const CRYPT_VERIFYCONTEXT As Long = &HF0000000

    ''' <summary>
    ''' Algorithm class values occupy bits 13 to 15 of an algorithm ID. GetAlgs masks an ID with
    ''' &amp;HE000 and matches the result against these; for example, 4 &lt;&lt; 13 = &amp;H8000
    ''' marks a hash algorithm.
    ''' </summary>
    Private Enum ALG_CLASS As Integer
        ALG_CLASS_ANY = (0)
        ALG_CLASS_SIGNATURE = (1 << 13)
        ALG_CLASS_MSG_ENCRYPT = (2 << 13)
        ALG_CLASS_DATA_ENCRYPT = (3 << 13)
        ALG_CLASS_HASH = (4 << 13)
        ALG_CLASS_KEY_EXCHANGE = (5 << 13)
    End Enum

    ''' <summary>
    ''' Algorithm type values occupy the bits starting at bit 9 of an algorithm ID, as the 9-bit
    ''' shifts show.
    ''' </summary>
    Private Enum ALG_TYPE As Integer
        ALG_TYPE_ANY = (0)
        ALG_TYPE_BLOCK = (3 << 9)
        ALG_TYPE_STREAM = (4 << 9)
    End Enum

    ''' <summary>
    ''' Parameter codes for the dwParam argument of CryptGetProvParam; GetAlgs passes PP_ENUMALGS to
    ''' walk the provider's algorithm list.
    ''' </summary>
    Private Enum GET_PROV_PARAM As Integer
        PP_ENUMALGS = 1
        PP_ENUMCONTAINERS = 2
        PP_IMPTYPE = 3
        PP_NAME = 4
        PP_VERSION = 5
        PP_CONTAINER = 6
        PP_CHANGE_PASSWORD = 7
        PP_KEYSET_SEC_DESCR = 8
        PP_CERTCHAIN = 9
        PP_KEY_TYPE_SUBTYPE = 10
        PP_PROVTYPE = 16
        PP_KEYSTORAGE = 17
        PP_APPLI_CERT = 18
        PP_SYM_KEYSIZE = 19
        PP_SESSION_KEYSIZE = 20
        PP_UI_PROMPT = 21
        PP_ENUMALGS_EX = 22
    End Enum

    ''' <summary>
    ''' Handle of the key that SessionKeyFromPassword derives and that Encrypt or Decrypt uses right
    ''' after. It is zero when no key is held, and both callers destroy it and reset it to zero once
    ''' they are done with it.
    ''' </summary>
    Private hSessionKey As IntPtr = IntPtr.Zero

    Private strSALT As String

    ''' <summary>
    ''' Each import binds to coredll.dll, the library through which Windows CE exposes the CryptoAPI
    ''' functions.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="CryptGetProvParam", SetLastError:=True)> _
    Private Shared Function CryptGetProvParam(ByVal phProv As IntPtr, ByVal dwParam As Integer, ByVal pbData() As Byte, ByRef pdwDataLen As Integer, ByVal dwFlags As Integer) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="CryptEnumProviders", CharSet:=CharSet.Unicode)> _
    Private Shared Function CryptEnumProviders(ByVal dwIndex As Integer, ByVal pdwReserved As Integer, ByVal dwFlags As Integer, ByRef pdwProvType As Integer, ByVal pszProvName As String, ByRef pcbProvName As Integer) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="CryptAcquireContext", CharSet:=CharSet.Unicode)> _
    Private Shared Function CryptAcquireContext(ByRef phProv As IntPtr, ByVal pszContainer As String, ByVal pszProvider As String, _
                    ByVal dwProvType As Integer, ByVal dwFlags As Integer) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="CryptReleaseContext")> _
    Private Shared Function CryptReleaseContext(ByVal hProv As IntPtr, ByVal dwFlags As Integer) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="CryptDeriveKey")> _
    Private Shared Function CryptDeriveKey(ByVal hProv As IntPtr, ByVal Algid As Integer, ByVal hBaseData As IntPtr, ByVal dwFlags As Integer, ByRef phKey As IntPtr) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="CryptDestroyKey", SetLastError:=True)> _
    Private Shared Function CryptDestroyKeyCe(ByVal hKey As IntPtr) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="CryptGetKeyParam", SetLastError:=True)> _
    Private Shared Function CryptGetKeyParamCe(ByVal hKey As IntPtr, ByVal dwParam As Integer, ByVal pbData() As Byte, ByRef pdwDataLen As Integer, ByVal dwFlags As Integer) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="CryptSetKeyParam", SetLastError:=True)> _
    Private Shared Function CryptSetKeyParamCe(ByVal hKey As IntPtr, ByVal dwParam As Integer, ByVal pbData() As Byte, ByVal dwFlags As Integer) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="CryptCreateHash")> _
    Private Shared Function CryptCreateHash(ByVal hProv As IntPtr, ByVal Algid As Integer, ByVal hKey As IntPtr, ByVal dwFlags As Integer, ByRef phHash As IntPtr) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="CryptHashData")> _
    Private Shared Function CryptHashData(ByVal hHash As IntPtr, ByVal pbData() As Byte, ByVal dwDataLen As Integer, ByVal dwFlags As Integer) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="CryptEncrypt")> _
    Private Shared Function CryptEncrypt(ByVal hKey As IntPtr, ByVal hHash As IntPtr, ByVal Final As Boolean, ByVal dwFlags As Integer, ByVal pbData() As Byte, ByRef pdwDataLen As Integer, ByVal dwBufLen As Integer) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="CryptDecrypt")> _
    Private Shared Function CryptDecrypt(ByVal hKey As IntPtr, ByVal hHash As IntPtr, ByVal Final As Boolean, ByVal dwFlags As Integer, ByVal pbData() As Byte, ByRef pdwDataLen As Integer) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="CryptDestroyHash")> _
    Private Shared Function CryptDestroyHash(ByVal hHash As IntPtr) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="CryptDestroyKey")> _
    Private Shared Function CryptDestroyKey(ByVal hKey As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' First tries to create the named key container and, when that fails, opens the existing one.
    ''' hProv receives the handle, and the result is False only when both attempts fail.
    ''' </summary>
    Private Function AcquireProv(ByRef hProv As IntPtr, ByVal provname As String, ByVal provtype As Integer) As Boolean
        Dim ret As Boolean
        ' Attempt to get crypto provider handle.
        ret = True
        If Not CryptAcquireContext(hProv, KEY_CONTAINER, provname, provtype, CRYPT_NEWKEYSET) Then
            If Not CryptAcquireContext(hProv, KEY_CONTAINER, provname, provtype, 0) Then
                ret = False
            End If
        End If
        AcquireProv = ret
    End Function

    ''' <summary>
    ''' Hashes the password with HashAlgID and derives a key for DataAlgID from that hash into
    ''' hSessionKey, replacing any key still held. The hash object is destroyed on every path after
    ''' it is created, and the result tells whether a key was derived.
    ''' </summary>
    Private Function SessionKeyFromPassword(ByVal pwd As String, ByVal hProv As IntPtr, ByVal HashAlgID As Integer, ByVal DataAlgID As Integer) As Boolean
        ' This local constant, with value 1, shadows the class-level Long constant of the same
        ' name and value.
        Const CRYPT_EXPORTABLE As Integer = 1
        Dim pwdBytes() As Byte
        Dim hHash As IntPtr
        Dim ret As Integer
        Dim flags As Integer
        ' The Boolean result is turned into an Integer, so 0 means failure and any other value
        ' means success.
        ret = CInt(CryptCreateHash(hProv, HashAlgID, IntPtr.Zero, 0, hHash))
        If ret = 0 Then
            SessionKeyFromPassword = False
            Exit Function
        End If
        ' ASCII gives one byte per character, so Len(pwd) below equals the byte count. Characters
        ' outside ASCII are replaced by '?' before hashing.
        pwdBytes = System.Text.Encoding.ASCII.GetBytes(pwd)
        ret = CInt(CryptHashData(hHash, pwdBytes, Len(pwd), 0))
        If ret = 0 Then
            If Not hHash.Equals(IntPtr.Zero) Then
                CryptDestroyHash(hHash)
            End If
            SessionKeyFromPassword = False
            Exit Function
        End If
        flags = CRYPT_EXPORTABLE
        ' Any earlier key is destroyed and the field is zeroed first, so a failed derivation
        ' leaves no stale handle behind.
        If Not hSessionKey.Equals(IntPtr.Zero) Then
            CryptDestroyKey(hSessionKey)
        End If
        hSessionKey = IntPtr.Zero
        ret = CInt(CryptDeriveKey(hProv, DataAlgID, hHash, flags, hSessionKey))
        If ret = 0 Then
            If Not hHash.Equals(IntPtr.Zero) Then
                CryptDestroyHash(hHash)
            End If
            SessionKeyFromPassword = False
            Exit Function
        End If

        ' SUCCESS! ... Clean up and return
        SessionKeyFromPassword = True
        If Not hHash.Equals(IntPtr.Zero) Then
            CryptDestroyHash(hHash)
        End If
    End Function

    'XOR header data, to do it not readable in encrypted Files with a text Editor
    Private Sub XORHeader(ByRef h() As Byte)
        'Complete the header bytes (Length must be dividable by 4) with zero bytes
        ReDim Preserve h(h.Length() + IIf(h.Length Mod 4 <> 0, 4 - h.Length Mod 4 - 1, -1)) 'complete bytes until length%4=0
        ' The ReDim above pads the array with zero bytes to a multiple of 4. For length 10, 10 Mod
        ' 4 = 2, so the new upper bound is 10 + (4 - 2 - 1) = 11 and the length is 12. For length
        ' 8 the upper bound stays 7. The buffer therefore splits into whole 32-bit words.
        Dim i() As Integer
        ReDim i(h.Length() / 4 - 1)
        Dim b() As Byte
        For cnt As Integer = 0 To UBound(i)
            i(cnt) = BitConverter.ToInt32(h, cnt * 4)
            ' Each 32-bit word is XORed with the same constant. Because XOR is its own inverse,
            ' running XORHeader again on the padded bytes restores them, which is how Decrypt and
            ' GetHint read the header back.
            i(cnt) = i(cnt) Xor 714620
            b = BitConverter.GetBytes(i(cnt))
            Array.Copy(b, 0, h, cnt * 4, 4)
        Next
    End Sub

    ''' <summary>
    ''' Builds the layout that Decrypt and GetHint parse: a 4-byte header length, the XOR-masked
    ''' Unicode header (provider, provider type, hash ID, data ID, hint), then the ciphertext of a
    ''' 4-byte plaintext length followed by Text. The result is True only when the provider, key and
    ''' both encryption calls succeed. Otherwise it is False and bytOut is left untouched, with
    ''' ErrMsg set when the provider cannot be opened.
    ''' </summary>
    Public Function Encrypt(ByVal Text() As Byte, ByVal Password As String, ByVal Hint As String, ByVal provname As String, ByVal provtype As Integer, ByVal HashA As Integer, ByVal DataA As Integer, ByRef bytOut() As Byte) As Boolean
        'Encrypt Text or Header to bytOut, espec. Header shouldn't be very long because strings in VB are stored with Unicode

        Dim lEnc As Integer  ' byte size / bytes to encrypt
        Dim tEnc() As Byte   ' bytes For Encryption
        Dim lEncLeng As Integer  ' length will be stored in the beginning of ciphertext
        Dim lEncOut As Integer   ' length of bytes that will be encrypted
        Dim status As Integer
        Dim hProv As IntPtr

        ' The provider and key container must be open before a key can be derived, and the key is
        ' built before the header, so a bad provider stops everything early.
        If AcquireProv(hProv, provname, provtype) Then
            If SessionKeyFromPassword(Password, hProv, HashA, DataA) Then
                ' Fields are joined with "%#%", the separator that Decrypt and GetHint split on;
                ' the numbers become decimal text.
                Dim Hdata As String = provname & "%#%" & provtype & "%#%" & HashA & "%#%" & DataA & "%#%" & Hint
                Dim HeaderData() As Byte

                HeaderData = System.Text.Encoding.Unicode.GetBytes(Hdata)
                ' The header is masked before its length is taken, so the prefix records the
                ' padded size. For example, a 58-byte header becomes 60 bytes and the prefix holds
                ' 60, exactly what Decrypt must read back.
                XORHeader(HeaderData)
                lEnc = HeaderData.Length
                ' Grows the array by 4 bytes and shifts the data right by 4 (Array.Copy handles
                ' the overlap as if it copied through a temporary). It then writes the length into
                ' the first 4 bytes.
                ReDim Preserve HeaderData(lEnc + 3)
                Array.Copy(HeaderData, 0, HeaderData, 4, lEnc)
                Array.Copy(BitConverter.GetBytes(lEnc), 0, HeaderData, 0, 4)

                ' Clone keeps the caller's array unchanged while the copy is extended and
                ' encrypted in place.
                tEnc = CType(Text.Clone(), Byte())
                lEnc = tEnc.Length
                ReDim Preserve tEnc(lEnc + 3)
                Array.Copy(tEnc, 0, tEnc, 4, lEnc)
                ' The plaintext length prefix lets Decrypt recover the exact original size after
                ' block padding is removed. lEnc then counts the prefix plus the data, so 10 bytes
                ' of text give 14.
                Array.Copy(BitConverter.GetBytes(lEnc), 0, tEnc, 0, 4)
                lEnc = lEnc + 4

                'Encrypt data
                lEncLeng = lEnc
                ' With no buffer, CryptEncrypt only reports in lEnc the size the final ciphertext
                ' needs. With a block cipher this can exceed the input; for example, 14 bytes
                ' become 16 with 8-byte blocks.
                status = CInt(CryptEncrypt(hSessionKey, IntPtr.Zero, True, 0, Nothing, lEnc, lEnc))
                ReDim Preserve tEnc(lEnc - 1)
                ' The second call encrypts tEnc in place, with lEncLeng passing the real data
                ' length and lEnc the enlarged buffer size.
                status = CInt(CryptEncrypt(hSessionKey, IntPtr.Zero, True, 0, tEnc, lEncLeng, lEnc))

                If status <> 0 Then
                    ' lEncOut is the header's upper bound, so lEncOut + 1 header bytes are copied
                    ' and the ciphertext starts right after them.
                    lEncOut = UBound(HeaderData)
                    ReDim bytOut(lEncOut + lEnc)
                    Array.Copy(HeaderData, 0, bytOut, 0, lEncOut + 1)
                    Array.Copy(tEnc, 0, bytOut, lEncOut + 1, lEnc)
                    Encrypt = True
                End If

                If Not hSessionKey.Equals(IntPtr.Zero) Then
                    CryptDestroyKey(hSessionKey)
                    hSessionKey = IntPtr.Zero
                End If
            End If
            CryptReleaseContext(hProv, 0)
        Else
            ErrMsg = "It is not possible to get the specified provider. If you copied a file from Desktop PC, be sure that you saved it with the Pocket PC compatible cryptographic provider."
        End If
    End Function


    ''' <summary>
    ''' Stores the provider and algorithm IDs from a file header in LastCrInfo. It then looks the
    ''' provider up by name in Provs (1-based) and writes each matching algorithm as "name (bits
    ''' bits)". Only the first provider with that name is searched. When nothing matches, Hash and
    ''' Data keep their earlier values, and because the hash ID is tested first, an ID equal to both
    ''' fills only Hash.
    ''' </summary>
    Private Sub SaveLastCryptInfo(ByVal provname As String, ByVal provtype As Long, ByVal hashalg As Long, ByVal dataalg As Long)
        LastCrInfo.Prov = provname
        LastCrInfo.Type = provtype
        LastCrInfo.hashalg = hashalg
        LastCrInfo.dataalg = dataalg
        For x As Integer = 1 To CInt(Provs.Count)
            If Provs(x).ProvName = provname Then
                For i As Integer = 1 To CInt(Provs(x).mAlgs.Count)
                    If Provs(x).Algs(i).ID = hashalg Then
                        LastCrInfo.Hash = Provs(x).Algs(i).aName & " (" & Provs(x).Algs(i).Bits & " bits)"
                    ElseIf Provs(x).Algs(i).ID = dataalg Then
                        LastCrInfo.Data = Provs(x).Algs(i).aName & " (" & Provs(x).Algs(i).Bits & " bits)"
                    End If
                Next
                Exit For
            End If
        Next
    End Sub


    ''' <summary>
    ''' Reverses Encrypt: it reads and unmasks the header, takes the provider, type and algorithm
    ''' IDs from it, rebuilds the key from Password and decrypts the rest. The result is True only
    ''' when decryption succeeds and the stored plaintext length is positive and fits; otherwise it
    ''' is False and bOut is untouched.
    ''' </summary>
    Public Function Decrypt(ByVal Text() As Byte, ByVal Password As String, ByRef bOut() As Byte) As Boolean
        'Decrypt bytes from Text() to bOut()
        'Text: One String full of Bytes
        '  0-3: Header, no encryption, Integer with Length of HeaderData
        '  4-Header- Header, contains provider, algorithms and hint

        Dim lEnc As Integer  ' byte size / bytes to encrypt
        Dim tEnc() As Byte   ' bytes For Encryption
        Dim ret As Integer
        Dim ProvName As String
        Dim provtype As Integer
        Dim hashalg As Integer
        Dim dataalg As Integer
        Dim HeaderData() As Byte

        lEnc = BitConverter.ToInt32(Text, 0)
        ' A header length that is negative or longer than the bytes after the prefix means the
        ' data is not in Encrypt's layout.
        If lEnc < 0 OrElse lEnc > Text.Length - 4 Then
            Return False
        End If
        ReDim HeaderData(lEnc - 1)
        Array.Copy(Text, 4, HeaderData, 0, lEnc)
        ' Undoes the mask. The stored length is already a multiple of 4, so XORHeader adds no
        ' padding here.
        XORHeader(HeaderData)

        Dim hProv As IntPtr

        Dim Hdat() As String
        Hdat = Split(System.Text.Encoding.Unicode.GetString(HeaderData, 0, HeaderData.Length()), "%#%")
        ProvName = Hdat(0)
        ' Val yields 0 for text that does not start with a number.
        provtype = CInt(Val(Hdat(1)))
        hashalg = CInt(Val(Hdat(2)))
        dataalg = CInt(Val(Hdat(3)))

        ' The info is recorded before decryption is attempted, so it describes the file even when
        ' the password turns out wrong.
        SaveLastCryptInfo(ProvName, provtype, hashalg, dataalg)

        ' The ciphertext begins after the 4-byte prefix and the header; for example, a 60-byte
        ' header puts it at offset 64.
        lEnc = lEnc + 4
        ReDim tEnc(UBound(Text) - lEnc)
        Array.Copy(Text, lEnc, tEnc, 0, UBound(tEnc) + 1)

        If AcquireProv(hProv, ProvName, provtype) Then
            If SessionKeyFromPassword(Password, hProv, hashalg, dataalg) Then

                ' Decrypt data
                lEnc = UBound(tEnc) + 1
                ' Decrypts in place; on success lEnc is set to the plaintext length with padding
                ' removed.
                ret = CInt(CryptDecrypt(hSessionKey, IntPtr.Zero, True, 0, tEnc, lEnc))
                If ret Then
                    Dim lDec As Integer = lEnc
                    lEnc = 0
                    ' The first 4 decrypted bytes hold the original length that Encrypt wrote.
                    lEnc = BitConverter.ToInt32(tEnc, 0)
                    ' The stored length must be positive and fit within the decrypted bytes after
                    ' the prefix, which keeps the copy below inside tEnc.
                    If (lEnc > 0) AndAlso lEnc <= lDec - 4 AndAlso lEnc <= tEnc.Length - 4 Then
                        ReDim bOut(lEnc - 1)
                        Array.Copy(tEnc, 4, bOut, 0, lEnc)
                        Decrypt = True
                    End If
                End If

                If Not hSessionKey.Equals(IntPtr.Zero) Then
                    CryptDestroyKey(hSessionKey)
                    hSessionKey = IntPtr.Zero
                End If
            End If
            CryptReleaseContext(hProv, 0)
        Else
            ErrMsg = "It is not possible to get the specified provider. If you copied a file from Desktop PC, be sure that you saved it with the Pocket PC compatible cryptographic provider."
        End If
    End Function

    ''' <summary>
    ''' Enumerates providers by index from 0, opens each without a key container, collects its
    ''' algorithms with GetAlgs and appends the result to Provs, which is not cleared first. The
    ''' loop ends at the first failed enumeration and reports an error unless the failure is
    ''' ERROR_NO_MORE_ITEMS. Providers that cannot be opened are skipped, but the index still
    ''' advances past them.
    ''' </summary>
    Public Sub GetAvailableProviders()
        Dim hProv As IntPtr
        Dim ret As Integer
        Dim index As Integer = 0
        Dim pszProvName As String
        Dim cbProvName As Long
        Dim dwProvType As Integer
        Dim Prov As cProvdr
        Do
            cbProvName = 0
            pszProvName = Nothing
            ' The first call passes no name buffer and only reports the name size in cbProvName.
            ret = CInt(CryptEnumProviders(index, 0, 0, dwProvType, pszProvName, cbProvName))
            If CBool(ret) Then
                ' get provider string of right size
                pszProvName = New String(Microsoft.VisualBasic.Chr(0), CInt(cbProvName))
                ret = CInt(CryptEnumProviders(index, 0, 0, dwProvType, pszProvName, cbProvName))

                ' get provider
                hProv = GetProvider(pszProvName, dwProvType)

                ' enumerate provider parameters
                If Not hProv.Equals(IntPtr.Zero) Then
                    ' get algorithms for provider
                    Prov = New cProvdr
                    With Prov
                        .ProvName = Replace(pszProvName, Microsoft.VisualBasic.Chr(0), "")
                        .ProvType = dwProvType
                        GetAlgs(hProv, .mAlgs)
                    End With

                    Provs.Add(Prov)

                    ' release temp. provider
                    CryptReleaseContext(hProv, 0)
                End If
                index = index + 1
            Else
                If Err.LastDllError <> ERROR_NO_MORE_ITEMS Then
                    MsgBox("Can not enum providers")
                End If
                Exit Do
            End If

        Loop While ret
    End Sub


    ''' <summary>
    ''' Opens ProvName with CRYPT_VERIFYCONTEXT, so no key container is created or opened. It shows
    ''' a message when the call fails with an error code set. GetAvailableProviders treats a zero
    ''' handle as failure and releases any other with CryptReleaseContext.
    ''' </summary>
    Private Function GetProvider(ByVal ProvName As String, ByVal ProvType As Long) As IntPtr
        Dim hProv As IntPtr
        hProv = IntPtr.Zero

        Dim lngRet As Integer

        ' get provider
        lngRet = CInt(CryptAcquireContext(hProv, Microsoft.VisualBasic.Chr(0), ProvName, CInt(ProvType), CRYPT_VERIFYCONTEXT))
        If lngRet = 0 Then
            lngRet = Err.LastDllError
            If lngRet Then
                MsgBox("can not get provider:" & ProvName)
            End If
        End If

        GetProvider = hProv
    End Function

    ''' <summary>
    ''' Walks the provider's algorithm list with PP_ENUMALGS, using CRYPT_FIRST on the first call
    ''' and 0 afterwards. It appends one cProvAlg per entry to Algs until the call fails. Each entry
    ''' is read as the ID at offset 0, key length in bits at 4, name length at 8 and the Unicode
    ''' name from offset 12.
    ''' </summary>
    Private Sub GetAlgs(ByVal hProv As IntPtr, ByVal Algs As cProvAlgs)

        'Get algorhytms from PocketPC CSP and write to Algs
        Dim buffer() As Byte
        Dim buflen As Long
        Dim ret As Long
        Dim flag As Long
        Dim aID As Long
        Dim aLenBits As Long
        Dim aNameLen As Integer
        Dim aName As String
        Dim aType As String
        Dim tmp As Long
        Dim Algo As cProvAlg

        flag = CRYPT_FIRST
        ReDim buffer(512)
        Do
            ' buflen is reset each pass because the call overwrites it with the byte count
            ' returned, and the buffer is refilled with 512 zero bytes.
            buflen = 512
            buffer = System.Text.Encoding.ASCII.GetBytes(New String(Microsoft.VisualBasic.Chr(0), CInt(buflen)))
            ret = CInt(CryptGetProvParam(hProv, GET_PROV_PARAM.PP_ENUMALGS, buffer, buflen, CInt(flag)))
            If ret Then
                flag = 0
                aID = BitConverter.ToInt32(buffer, 0)
                aLenBits = BitConverter.ToInt32(buffer, 4)
                aNameLen = BitConverter.ToInt32(buffer, 8)

                ' The count is taken as characters including a terminator and turned into bytes
                ' without it, so a count of 5 gives 8 bytes, or 4 characters.
                aNameLen = (aNameLen - 1) * 2
                If aNameLen > 0 Then
                    aName = System.Text.Encoding.Unicode.GetString(buffer, 12, aNameLen)
                End If

                ' &HE000 keeps bits 13 to 15, the class field. A message-encrypt ID or any other
                ' class ends up as "Unknown".
                tmp = aID And &HE000
                Select Case tmp
                    Case ALG_CLASS.ALG_CLASS_DATA_ENCRYPT
                        aType = "Encrypt"
                    Case ALG_CLASS.ALG_CLASS_HASH
                        aType = "Hash"
                    Case ALG_CLASS.ALG_CLASS_KEY_EXCHANGE
                        aType = "Exchange"
                    Case ALG_CLASS.ALG_CLASS_SIGNATURE
                        aType = "Signature"
                    Case Else
                        aType = "Unknown"
                End Select

                Algo = New cProvAlg
                With Algo
                    .ID = aID
                    .aName = aName
                    .aType = aType
                    .Bits = aLenBits
                End With
                Algs.Add(Algo)

            Else
                ' A failed call means the list is exhausted, and ret = 0 ends the loop.
                ret = 0
            End If
        Loop While ret

    End Sub

    ''' <summary>
    ''' Returns the hint, the fifth "%#%"-separated header field, without needing a password,
    ''' because the header is only masked, not encrypted. Any runtime error, such as data shorter
    ''' than 4 bytes or a header with fewer than five fields, jumps to err_out and the function
    ''' returns False. A hint that itself contains "%#%" comes back cut at the first separator.
    ''' </summary>
    Public Function GetHint(ByVal Data() As Byte, ByRef sOut As String) As Boolean
        Dim lEnc As Long  ' byte size / bytes to encrypt
        Dim hd() As Byte
        On Error GoTo err_out

        lEnc = BitConverter.ToInt32(Data, 0)
        If lEnc < 0 OrElse lEnc > Data.Length - 4 Then
            Return False
        End If
        ReDim hd(lEnc - 1)
        Array.Copy(Data, 4, hd, 0, CInt(lEnc))
        XORHeader(hd)
        Dim Hdat() As String
        Hdat = Split(System.Text.Encoding.Unicode.GetString(hd, 0, hd.Length()), "%#%")
        sOut = Hdat(4)
        Return True
err_out:
    End Function
End Class
