''' <summary>
''' The Cut, Copy and Paste menu of the text boxes. It works on the box it was opened on: Popup
''' takes that box's selection (a right click leaves it standing); without a Popup, the selection
''' that PreFilterMessage saved in SelStart and SelLength at the last tap stands.
''' </summary>
Public Class cTextPopup
    Inherits ContextMenu

    Public Textbox As TextBox
    Private WithEvents mnuCut As New MenuItem
    Private WithEvents mnuCopy As New MenuItem
    Private WithEvents mnuPaste As New MenuItem

    Public Sub New()
        mnuCut.Text = "Cut"
        mnuCopy.Text = "Copy"
        mnuPaste.Text = "Paste"
        MenuItems.Add(mnuCut)
        MenuItems.Add(mnuCopy)
        MenuItems.Add(mnuPaste)
    End Sub

    Private Sub cTextPopup_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Popup
        If TypeOf SourceControl Is TextBox Then Textbox = SourceControl
        SelStart = Textbox.SelectionStart
        SelLength = Textbox.SelectionLength
    End Sub

    Private Sub mnuCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCopy.Click, mnuCut.Click
        If SelLength = 0 Then Exit Sub
        ClipBrd.SetClipboardText(Mid(Textbox.Text, SelStart + 1, SelLength))
        If sender Is mnuCut Then
            Textbox.Text = Left(Textbox.Text, SelStart) & Mid(Textbox.Text, SelStart + SelLength + 1)
            Textbox.SelectionStart = SelStart
            SelLength = 0
        End If
    End Sub

    Private Sub mnuPaste_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPaste.Click
        Dim Clip As String = ClipBrd.GetClipboardText()
        If Clip = "" Then Exit Sub
        If SelLength = 0 Then SelStart = Textbox.SelectionStart
        Textbox.Text = Left(Textbox.Text, SelStart) & Clip & Mid(Textbox.Text, SelStart + SelLength + 1)
        Textbox.SelectionStart = SelStart + Clip.Length
        SelLength = 0
    End Sub
End Class
