Public Class cKeyGen

    ' local constants
    Const RANDOM_LOWER As Long = 1
    Const RANDOM_UPPER As Long = 32
    'XXXXX-XXXXX-XXXXX-XXXXX-XXXXX
    Private m_strAppSecredID As String
    Private m_strAppPubID As String
    Private m_lngAllowedOpts As Long
    Private VALID_CHARS As String
    Private m_strAdditionalKey As String
    Private m_intActivationNumber As Integer
    Public Property AppSecredID() As String
        Get
            Return m_StrAppSecredID
        End Get
        Set(ByVal value As String)
            m_StrAppSecredID = value
        End Set
    End Property
    Public Function IsKeyOK(ByVal sKey As String, _
                            ByVal AddKey As String, _
                            ByVal sUserName As String) As Boolean

        ' This function does the bulk of the work of checking or validating ' a key for correctness. Tests for valid data, length and so on, are
        ' performed, and eachtests correct key data in turn.  For each test, ' the key is regenerated from the key data and the secret ID, using the same method
        ' as in generation, and then compared for match.

        Dim NeedlePos(5) As Integer
        Dim LoopCntr As Long
        Dim DataStr As String
        Dim TempStr As String, tempstr1 As String
        Dim randomkey As String, DataBit As Long
        Dim mystr As String
        Dim Keygeninst As CSHA256
        Dim sNewKey As String

        ' Is key correct length (25, or 29 with dashes)?
        If (Len(sKey) <> 25) And (Len(sKey) <> 29) Then
            ' Any other length fails at once, and AllowedOptions keeps its earlier value.
            IsKeyOK = False
            Exit Function
        End If
        ' Yes, so continue...

        If Len(sKey) = 29 Then
            ' Dashes are not checked. The characters at 6, 12, 18 and 24 are dropped whatever they
            ' are.
            Dim sInsert(4) As String
            sInsert(0) = Mid(sKey, 1, 5)
            sInsert(1) = Mid(sKey, 7, 5)
            sInsert(2) = Mid(sKey, 13, 5)
            sInsert(3) = Mid(sKey, 19, 5)
            sInsert(4) = Mid(sKey, 25, 5)
            sKey = String.Concat(sInsert)
        End If

        ' Extract key data portions
        DataStr = Mid(sKey, 1, 9)

        ' Extract random portion of key - 2 chars taken from positions ' given by the chars offset 3 on in the key.
        For LoopCntr = 1 To 2
            ' A character's place in VALID_CHARS, Mod 16, picks a key position from 10 to 25. For
            ' example, place 20 gives 20 Mod 16 = 4, so position 14. A character not in
            ' VALID_CHARS gives 0, so position 10.
            NeedlePos(LoopCntr - 1) = 9 + (InStr(VALID_CHARS, _
            Mid(sKey, LoopCntr + 3, 1)) Mod 16) + 1
            randomkey = randomkey & Mid(sKey, NeedlePos(LoopCntr - 1), 1)
        Next

        ' Extract options portion, 4 chars, using similar method
        For LoopCntr = 1 To 4
            ' Positions NeedlePos(2) to (5) come from key characters 6 to 9. A key can only match
            ' if all six positions differ, so that exactly 10 of positions 10 to 25 are left to
            ' compare.
            NeedlePos(LoopCntr + 1) = 9 + (InStr(VALID_CHARS, _
            Mid(sKey, LoopCntr + 5, 1)) Mod 16) + 1
            mystr = mystr & Mid(sKey, NeedlePos(LoopCntr + 1), 1)
        Next
        ' The hash covers AddKey, not the AdditionalKey property. Its result is read as hex pairs.
        ' Each pair Mod 32 picks one of the 32 VALID_CHARS, for example "A7" = 167, and 167 Mod 32
        ' = 7 gives the 8th character.
        Keygeninst = New CSHA256()

        'with additional key code change
        sNewKey = Keygeninst.SHA256Str(m_StrAppSecredID & DataStr & randomkey & mystr & AddKey)

        Keygeninst = Nothing

        ' Calculate random key portion for key validation
        For LoopCntr = 1 To 10
            ' generate 0-31 on basis of input byte
            DataBit = (CLng("&H" & Mid(sNewKey, LoopCntr * 2 - 1, CInt(2))) Mod RANDOM_UPPER)
            ' accumulate key portion string
            tempstr1 = tempstr1 + Mid(VALID_CHARS, DataBit + 1, 1)
        Next

        ' Obtain possible key portion
        For LoopCntr = 10 To 25
            ' Skip positions that hold random or option chars
            If (LoopCntr = NeedlePos(0)) Or (LoopCntr = NeedlePos(1)) Or _
               (LoopCntr = NeedlePos(2)) Or (LoopCntr = NeedlePos(3)) Or _
               (LoopCntr = NeedlePos(4)) Or (LoopCntr = NeedlePos(5)) Then
            Else
                ' Accumulate other key portion - discard marker bytes
                TempStr = TempStr + Mid(sKey, LoopCntr, CInt(1))
            End If
        Next

        'return value
        IsKeyOK = (TempStr = tempstr1)
        ' Set options property
        If IsKeyOK Then
            sNewKey = ""
            For LoopCntr = 1 To 4
                If LoopCntr Mod 2 = 0 Then
                    ' Even option characters are counted from place 17 of VALID_CHARS and odd ones
                    ' from place 1. For example, place 20 in an even slot gives 3 and place 11 in
                    ' an odd slot gives "A".
                    sNewKey = sNewKey & Hex(InStr(VALID_CHARS, Mid(mystr, LoopCntr, 1)) - 16 - 1)
                Else
                    sNewKey = sNewKey & Hex(InStr(VALID_CHARS, Mid(mystr, LoopCntr, 1)) - 1)
                End If
            Next
            mystr = "&H" & sNewKey
            ' AllowedOptions changes only when the key matches. Otherwise it keeps its earlier
            ' value, which starts at 0.
            m_lngAllowedOpts = CLng(mystr)

        End If
    End Function

    Public Property AppPubID() As String
        Get
            Return m_strAppPubID
        End Get
        Set(ByVal value As String)
            m_strAppPubID = value
        End Set
    End Property

    Public Property AllowedOptions() As Long
        Get
            Return m_lngAllowedOpts
        End Get
        Set(ByVal Value As Long)
            m_lngAllowedOpts = Value
        End Set
    End Property

    Public Property ActivationNumber() As Integer
        Get
            Return m_intActivationNumber
        End Get
        Set(ByVal Value As Integer)
            m_intActivationNumber = Value
        End Set
    End Property
   
    Public Property AdditionalKey() As String
        Get
            Return m_strAdditionalKey
        End Get
        Set(ByVal value As String)
            m_strAdditionalKey = value
        End Set
    End Property

    Public Sub New()
        m_lngAllowedOpts = 0
        'base32 valid chars
        VALID_CHARS = "E7F6JKV89ALGH5MP0N1UB2DQ3X4CRTWY"
    End Sub
End Class
