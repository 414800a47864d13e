''' <summary>
''' The Cut, Copy and Paste menu of the text boxes. A tap clears a selection before the menu opens,
''' so the menu works on the selection that PreFilterMessage saved in SelStart and SelLength.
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
        ' A selection still standing (a right click leaves it) is the one to work on.
        If Textbox.SelectionLength > 0 Then
            SelStart = Textbox.SelectionStart
            SelLength = Textbox.SelectionLength
        End If
    End Sub

    Private Sub mnuCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCopy.Click, mnuCut.Click
        If SelLength = 0 Then Exit Sub
        ClipBrd.SetClipboardText(Textbox.Text.Substring(SelStart, SelLength))
        If sender Is mnuCut Then
            Textbox.Text = Textbox.Text.Remove(SelStart, SelLength)
            Textbox.SelectionStart = SelStart
            SelLength = 0
        End If
    End Sub

    Private Sub mnuPaste_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPaste.Click
        Dim Clip As String = ClipBrd.GetClipboardText()
        If SelLength = 0 Then SelStart = Textbox.SelectionStart
        Textbox.Text = Textbox.Text.Remove(SelStart, SelLength).Insert(SelStart, Clip)
        Textbox.SelectionStart = SelStart + Clip.Length
        SelLength = 0
    End Sub
End Class
