' Displays properties of the currently opened file: its short name, last write time, cryptographic
' provider and the hash and data algorithms. The constructor lays out pairs of caption and bold
' value labels. PreLoad fills the value labels from the shared OpenedFile and CurCrInfo, so it
' must run before each showing. Closing follows the same scheme as the registration form: while
' the form is active, the close becomes a hide with OK sent to the parent; otherwise Cancel is
' sent. The message filter accepts every message without looking at it.
Option Explicit On 

Imports Microsoft.WindowsCE.Forms
Imports System.Runtime.InteropServices
Imports System.Data.SqlTypes
Imports System.ComponentModel

Public Class frmFileInfo
    Implements IMessageFilter

    ''' <summary>
    ''' Receives OK or Cancel from Closing.
    ''' </summary>
    Dim myParent As IModelessDialogCallback

    ''' <summary>
    ''' Set by Activated and cleared by Deactivate. Closing relies on it to choose between OK and
    ''' Cancel.
    ''' </summary>
    Dim FormActivated As Boolean
    Public Sub New(ByVal parent As IModelessDialogCallback)
        MyBase.New()

        myParent = parent

        lblFileName = New System.Windows.Forms.Label()
        lblFileName.Parent = Me
        lblFileName.Bounds = New Rectangle(8, 32, 64, 16)
        lblFileName.Text = "File Name:"

        lblFFileName = New System.Windows.Forms.Label()
        lblFFileName.Parent = Me
        lblFFileName.Font = New Font("Tahoma", 9, FontStyle.Bold)
        lblFFileName.Bounds = New Rectangle(24, 48, 176, 16)

        lblModif = New System.Windows.Forms.Label()
        lblModif.Parent = Me
        lblModif.Bounds = New Rectangle(8, 64, 88, 16)
        lblModif.Text = "Last modified:"

        lblFModif = New System.Windows.Forms.Label()
        lblFModif.Parent = Me
        lblFModif.Font = New Font("Tahoma", 9, FontStyle.Bold)
        lblFModif.Bounds = New Rectangle(24, 80, 176, 16)

        lblCrypt = New System.Windows.Forms.Label()
        lblCrypt.Parent = Me
        lblCrypt.Bounds = New Rectangle(8, 96, 88, 16)
        lblCrypt.Text = "Cryptography:"

        lblFCrypt = New System.Windows.Forms.Label()
        lblFCrypt.Parent = Me
        lblFCrypt.Font = New Font("Tahoma", 9, FontStyle.Bold)
        ' Two lines high, so a long provider name can wrap. PreLoad replaces this text with
        ' CurCrInfo.Prov.
        lblFCrypt.Bounds = New Rectangle(24, 112, 184, 32)
        lblFCrypt.Text = "Microsoft Enhanced Criptographic Provider v1/0"

        lblAlgs = New System.Windows.Forms.Label()
        lblAlgs.Parent = Me
        lblAlgs.Bounds = New Rectangle(8, 144, 72, 16)
        lblAlgs.Text = "Algorithms:"

        lblFAlgs = New System.Windows.Forms.Label()
        lblFAlgs.Parent = Me
        lblFAlgs.Font = New Font("Tahoma", 9, FontStyle.Bold)
        lblFAlgs.Bounds = New Rectangle(24, 160, 160, 16)
        lblFAlgs.Text = "SHA (256) + 3 DES 256"

        pnlDescr = New System.Windows.Forms.Panel()
        pnlDescr.Parent = Me
        pnlDescr.BackColor = SystemColors.ControlText
        pnlDescr.Bounds = New Rectangle(0, 24, 240, 1)

        lblDescr = New System.Windows.Forms.Label()
        lblDescr.Parent = Me
        lblDescr.Font = New Font("Tahoma", 9, FontStyle.Bold)
        lblDescr.Bounds = New Rectangle(8, 8, 224, 16)
        lblDescr.Text = "File Properties"

        Me.MinimizeBox = False
        Me.Text = "Password Saver"
    End Sub

    Public Sub PreLoad()
        lblFFileName.Text = ShortFileName(OpenedFile)
        ' A path with no file on disk, such as a file not yet saved, has no write time, so "Not
        ' saved" is shown instead.
        If IO.File.Exists(OpenedFile) Then
            lblFModif.Text = IO.File.GetLastWriteTime(OpenedFile).ToString
        Else
            lblFModif.Text = "Not saved"
        End If
        lblFCrypt.Text = CurCrInfo.Prov
        ' The hash and data algorithm names are joined by " + " on one line.
        lblFAlgs.Text = CurCrInfo.Hash & " + " & CurCrInfo.Data
    End Sub

    Private Sub frmFileInfo_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        FormActivated = True
    End Sub

    Private Sub frmFileInfo_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        FormActivated = False
    End Sub

    ''' <summary>
    ''' No checking happens here. OK is sent first, then the close is cancelled and the form hidden,
    ''' keeping the instance for the next PreLoad.
    ''' </summary>
    Private Sub frmFileInfo_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Not FormActivated Then
            myParent.DialogResultCallback(DialogResult.Cancel, Me)
        Else
            myParent.DialogResultCallback(DialogResult.OK, Me)
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean Implements IMessageFilter.PreFilterMessage
        ' Every message is passed on, and Y and X are not used.
        Return True
    End Function

    Private Sub frmFileInfo_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        With lblDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With
        With pnlDescr
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
        End With

        With lblFFileName
            ' Value labels subtract Left only once, so they reach the screen's right edge. At Left
            ' 24 on a 240-pixel screen the width is 216, and the other three value labels copy it.
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left
            lblFModif.Width = .Width
            lblFCrypt.Width = .Width
            lblFAlgs.Width = .Width
        End With
    End Sub
End Class
