Partial Public Class frmSelectCrypt
    Implements IMessageFilter
    ''' <summary>
    ''' Told of the outcome on close: OK after a checked selection is saved, Cancel when the form
    ''' closes while not active.
    ''' </summary>
    Public myParent As IModelessDialogCallback
    ''' <summary>
    ''' Holds the algorithm IDs for cmbHash, in the same order as its items, under keys "1", "2" and
    ''' so on. The list is rebuilt whenever the provider changes.
    ''' </summary>
    Dim HashAlgs As Collection
    ''' <summary>
    ''' The same mapping as HashAlgs, but for the cmbData items.
    ''' </summary>
    Dim DataAlgs As Collection
#Region "Specific Form Functions"

    ''' <summary>
    ''' Set by Activated and cleared by Deactivate. Closing uses it to choose between validating and
    ''' saving, or simply reporting Cancel.
    ''' </summary>
    Private FormActivated As Boolean

    Public Sub New(ByVal parent As IModelessDialogCallback)
        myParent = parent

        'lblDescr()
        lblDescr = New System.Windows.Forms.Label
        With lblDescr
            .Parent = Me
            .Font = New Drawing.Font("Tahoma", 9, Drawing.FontStyle.Bold)
            .Bounds = New Rectangle(8, 8, 224, 16)
            .Text = "Select Cryptography"
        End With

        'pnlDescr
        pnlDescr = New System.Windows.Forms.Panel
        With pnlDescr
            .Parent = Me
            .BackColor = Drawing.Color.Black
            .Bounds = New Rectangle(0, 24, 240, 1)
        End With

        'lblProv
        lblProv = New System.Windows.Forms.Label
        With lblProv
            .Parent = Me
            .Bounds = New Rectangle(8, 32, 224, 16)
            .Text = "Select provider:"
        End With

        'cmbProv
        cmbProv = New System.Windows.Forms.ComboBox
        With cmbProv
            .Parent = Me
            .Bounds = New Rectangle(8, 48, 224, 22)
            ' A list, as the device's combo boxes are: a setting that is no item leaves it empty.
            .DropDownStyle = ComboBoxStyle.DropDownList
        End With

        'lblAlgs()
        lblAlgs = New System.Windows.Forms.Label
        With lblAlgs
            .Parent = Me
            .Bounds = New Rectangle(8, 72, 224, 16)
            .Text = "Select Algorithms:"
        End With

        'lblHash
        lblHash = New System.Windows.Forms.Label
        With lblHash
            .Parent = Me
            .Bounds = New Rectangle(16, 96, 40, 16)
            .Text = "Hash:"
        End With

        'cmbHash
        cmbHash = New System.Windows.Forms.ComboBox
        With cmbHash
            .Parent = Me
            .Bounds = New Rectangle(56, 96, 176, 22)
            .DropDownStyle = ComboBoxStyle.DropDownList
        End With

        'lblData
        lblData = New System.Windows.Forms.Label
        With lblData
            .Parent = Me
            .Bounds = New Rectangle(16, 120, 40, 16)
            .Text = "Data:"
        End With

        'cmbData
        cmbData = New System.Windows.Forms.ComboBox
        With cmbData
            .Parent = Me
            .Bounds = New Rectangle(56, 120, 176, 22)
            .DropDownStyle = ComboBoxStyle.DropDownList
        End With

        'chkShowNew
        chkShowNew = New System.Windows.Forms.CheckBox
        With chkShowNew
            .Parent = Me
            .Bounds = New Rectangle(8, 152, 224, 16)
            .Text = "Show on creating ""New"" file"
        End With

        'chkShowSaveAs
        chkShowSaveAs = New System.Windows.Forms.CheckBox
        With chkShowSaveAs
            .Parent = Me
            .Bounds = New Rectangle(8, 176, 224, 16)
            .Text = "Show on ""Save As..."""
        End With

        MinimizeBox = False
        Text = "Password Saver"
    End Sub

    ''' <summary>
    ''' Fills the provider list only when Provs has entries. Both checkboxes default to checked,
    ''' because a missing setting yields 1.
    ''' </summary>
    Public Sub PreLoad()
        If Provs.Count > 0 Then GetProvs()
        chkShowNew.Checked = CBool(g_cSettings("ShowCryptoNew", 1).Value)
        chkShowSaveAs.Checked = CBool(g_cSettings("ShowCryptoSaveAs", 1).Value)
    End Sub

    Private Sub GetProvs()
        Dim i As Integer

        ' Combo position i - 1 holds Provs item i. Other code relies on this when it looks up a
        ' provider with SelectedIndex + 1.
        cmbProv.Items.Clear()
        For i = 1 To Provs.Count
            cmbProv.Items.Add(Provs.Item(i).ProvName)
        Next 'i

        If Provs.Count <> 0 Then
            ' The provider is set first. On a DropDownList, a matching Text selects the item and
            ' raises SelectedIndexChanged, which fills the hash and data lists before their saved
            ' text is matched against them.
            cmbProv.Text = g_cSettings("CRYPTO_Prov", "Microsoft Enhanced Cryptographic Provider v1.0").Value
            cmbHash.Text = g_cSettings("CRYPTO_Hash", "MD5").Value
            cmbData.Text = g_cSettings("CRYPTO_Data", "3DES").Value
        End If
    End Sub

    Private Sub cmbProv_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbProv.SelectedIndexChanged
        ' The key is the provider's 1-based position as a string. For example, the third item
        ' (index 2) gives "3".
        FillAlgsCombo(CStr(cmbProv.SelectedIndex + 1))
    End Sub

    ''' <summary>
    ''' Rebuilds both algorithm lists and their ID collections for one provider. Only algorithms
    ''' with a positive bit count and a type of "Hash" or "Encrypt" are listed; all others are
    ''' skipped.
    ''' </summary>
    Private Sub FillAlgsCombo(ByVal ProvKey As String)
        cmbHash.Items.Clear()
        cmbData.Items.Clear()
        HashAlgs = New Collection
        DataAlgs = New Collection
        With Provs(ProvKey)
            Dim i As Integer
            Dim algType As String
            Dim bits As Long
            For i = 1 To .mAlgs.Count
                algType = .Algs(i).aType
                bits = .Algs(i).Bits
                If bits > 0 Then
                    If algType = "Hash" Then
                        ' The shown text is the name followed by the bit count, and this full text
                        ' is what Closing stores as the setting.
                        cmbHash.Items.Add(.Algs(i).aName & " (" & bits & " bits)")
                        ' The key is the item count just after adding, so the first hash listed
                        ' gets key "1". This keeps the key equal to SelectedIndex + 1.
                        HashAlgs.Add(.Algs(i).ID, CStr(cmbHash.Items.Count))
                    ElseIf algType = "Encrypt" Then
                        cmbData.Items.Add(.Algs(i).aName & " (" & bits & " bits)")
                        DataAlgs.Add(.Algs(i).ID, CStr(cmbData.Items.Count))
                    End If
                End If
            Next 'i
        End With 'Provs(ProvKey)
    End Sub

    ''' <summary>
    ''' Tests the selection with a round trip: it encrypts a fixed short UTF-16 string under a fixed
    ''' password using the chosen provider, provider type, hash ID and data ID, then decrypts the
    ''' result. It returns True only if both steps succeed. The silent flag suppresses only the
    ''' success message; failure messages always appear.
    ''' </summary>
    Private Function CheckProvider(Optional ByVal silent As Boolean = True) As Boolean
        Dim sProv As String
        Dim iType As Long
        Dim Hash As Long
        Dim Data As Long
        Dim btStr() As Byte
        Dim btRet() As Byte
        Dim sPwd As String

        sProv = cmbProv.Text
        iType = Provs(CStr(cmbProv.SelectedIndex + 1)).ProvType
        Hash = HashAlgs.Item(cmbHash.SelectedIndex + 1)
        Data = DataAlgs.Item(cmbData.SelectedIndex + 1)

        btStr = System.Text.Encoding.Unicode.GetBytes("test")
        sPwd = "12345"

        If Crypt.Encrypt(btStr, sPwd, "", sProv, iType, Hash, Data, btRet) Then
            ReDim btStr(0)
            If Crypt.Decrypt(btRet, sPwd, btStr) Then
                CheckProvider = True
                If Not silent Then MsgBox("Encryption and Decryption are successful", MsgBoxStyle.Information)
            Else
                MsgBox("Can not decrypt. Choose different provider or algorithm", MsgBoxStyle.Exclamation)
            End If
        Else
            MsgBox("Can not encrypt. Choose different provider or algorithm", MsgBoxStyle.Exclamation)
        End If
    End Function

    Private Sub frmSelectCrypt_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If FormActivated Then
            ' While the form is active, the close is always cancelled. The form either stays open
            ' for correction or is hidden after saving.
            e.Cancel = True

            If Not cmbProv.Text = "" And Not cmbHash.Text = "" And Not cmbData.Text = "" Then
                ' Uses the silent check. On failure the form stays open with its message shown.
                If Not CheckProvider() Then Exit Sub
                g_cSettings("CRYPTO_Prov", Nothing).Value = cmbProv.Text
                ' The provider type and numeric algorithm IDs are stored alongside the display
                ' texts, so later code can use them without a lookup.
                g_cSettings("CRYPTO_ProvType", Nothing).Value = Provs(CStr(cmbProv.SelectedIndex + 1)).ProvType
                g_cSettings("CRYPTO_Hash", Nothing).Value = cmbHash.Text
                g_cSettings("CRYPTO_HashAlg", Nothing).Value = HashAlgs.Item(cmbHash.SelectedIndex + 1)
                g_cSettings("CRYPTO_Data", Nothing).Value = cmbData.Text
                g_cSettings("CRYPTO_DataAlg", Nothing).Value = DataAlgs.Item(cmbData.SelectedIndex + 1)
                ' Stored as 1 or 0, which PreLoad turns back into a Boolean with CBool.
                g_cSettings("ShowCryptoNew", Nothing).Value = IIf(chkShowNew.Checked, 1, 0)
                g_cSettings("ShowCryptoSaveAs", Nothing).Value = IIf(chkShowSaveAs.Checked, 1, 0)
            Else
                MsgBox("Choose algorithms", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            myParent.DialogResultCallback(DialogResult.OK, Me)
            Me.Hide()
        Else
            ' When the form is not active, the close proceeds without validating or saving
            ' anything.
            myParent.DialogResultCallback(DialogResult.Cancel, Me)
        End If
    End Sub

    Private Sub frmSelectCrypt_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        FormActivated = True
    End Sub

    Private Sub frmSelectCrypt_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        FormActivated = False
    End Sub

    ''' <summary>
    ''' Returns True for every message, whatever m, Y and X hold.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean Implements IMessageFilter.PreFilterMessage
        Return True
    End Function

    ''' <summary>
    ''' Only the title and separator follow the screen width; the other controls keep their
    ''' constructor widths.
    ''' </summary>
    Private Sub frmSelectCrypt_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        With lblDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
            pnlDescr.Width = Screen.PrimaryScreen.Bounds.Width
        End With
    End Sub

#End Region
End Class
