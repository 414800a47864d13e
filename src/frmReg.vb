Partial Public Class frmReg
    Implements IMessageFilter
    Implements IModelessDialogCallback
    ''' <summary>
    ''' Receives the result of this form through DialogResultCallback when it closes: OK if it was
    ''' the active form at that moment, Cancel otherwise.
    ''' </summary>
    Public myParent As IModelessDialogCallback
#Region "Specific Form Functions"

    ''' <summary>
    ''' True between the Activated and Deactivate events. Closing uses it to tell a close of the
    ''' foreground form (hidden and kept for reuse) from a close while another form is in front
    ''' (allowed to finish).
    ''' </summary>
    Private FormActivated As Boolean

    ''' <summary>
    ''' Builds every control in code for a 240 px wide layout; the Resize handler later stretches
    ''' the widths to the actual screen.
    ''' </summary>
    Public Sub New(ByVal parent As IModelessDialogCallback)
        myParent = parent

        'lblDescr()
        lblDescr = New System.Windows.Forms.Label
        With lblDescr
            .Parent = Me
            .Font = New Drawing.Font("Tahoma", 9, Drawing.FontStyle.Bold)
            .Bounds = New Rectangle(8, 8, 224, 16)
            .Text = "Registration"
        End With

        'pnlDescr
        pnlDescr = New System.Windows.Forms.Panel
        ' A 1 px high black panel just under the title acts as a separator rule.
        With pnlDescr
            .Parent = Me
            .BackColor = Drawing.Color.Black
            .Bounds = New Rectangle(0, 24, 240, 1)
        End With

        'cmdOrder (22 px high, as Mono draws no text in a 20 px button)
        cmdOrder = New System.Windows.Forms.Button
        With cmdOrder
            .Parent = Me
            .Bounds = New Rectangle(8, 32, 224, 22)
            .Text = "Online Order"
        End With

        'cmdRegister
        cmdRegister = New System.Windows.Forms.Button
        With cmdRegister
            .Parent = Me
            .Bounds = New Rectangle(8, 58, 224, 22)
            .Text = "Enter Registration Code ..."
        End With

        'lblInform1
        lblInform1 = New System.Windows.Forms.Label
        With lblInform1
            .Parent = Me
            .Bounds = New Rectangle(8, 82, 224, 168)
            .Text = "Password Saver is not free. It is an evaluation version of copyrighted software. If you use it beyond the evaluation period, you are expected to register it with the author." & _
                vbCrLf & vbCrLf & "To register (purchase) online, just click the Online Order button below for instant email delivery of a registration key for activating your copy of the software."
        End With

        MinimizeBox = False
        Text = "Password Saver"
    End Sub

    Private Sub frmReg_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        With lblDescr
            ' The width is the screen width minus the left margin on both sides. For example, a
            ' 240 px screen with Left 8 gives 224, which matches the constructor's layout. The
            ' rule spans the full screen width.
            .Width = Screen.PrimaryScreen.Bounds.Width - .Left * 2
            pnlDescr.Width = Screen.PrimaryScreen.Bounds.Width
            cmdOrder.Width = .Width
            cmdRegister.Width = .Width
            lblInform1.Width = .Width
        End With
    End Sub

    Private Sub frmReg_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If FormActivated Then
            myParent.DialogResultCallback(DialogResult.OK, Me)
        Else
            myParent.DialogResultCallback(DialogResult.Cancel, Me)
            ' Leaving e.Cancel False lets the close go ahead, so this instance does not survive.
            Exit Sub
        End If

        ' Cancelling the close and hiding keeps this instance alive so it can be shown again.
        e.Cancel = True
        Me.Hide()
    End Sub

    Private Sub cmdOrder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOrder.Click
        OpenUrl("http://www.order-site.example/index.htm?1")
    End Sub

    Private Sub cmdRegister_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRegister.Click
        ' Created only once and reused on later clicks. Passing Me as the parent routes its result
        ' back through DialogResultCallback.
        If fEnterRegCode Is Nothing Then fEnterRegCode = New frmEnterRegCode(Me)
        ShowForm(fEnterRegCode, Me)
        fEnterRegCode.PreLoad()
    End Sub

    Private Sub frmReg_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        FormActivated = False
    End Sub

    Private Sub frmReg_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        FormActivated = True
    End Sub

    ''' <summary>
    ''' Returns True for every message, whatever m, Y and X hold.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean Implements IMessageFilter.PreFilterMessage
        Return True
    End Function

    ''' <summary>
    ''' Called by the registration-code form. Cancel closes this form as well, which runs Closing
    ''' and reports to myParent. Any other result shows this form again.
    ''' </summary>
    Public Sub DialogResultCallback(ByVal result As System.Windows.Forms.DialogResult, ByVal frm As System.Windows.Forms.Form) Implements IModelessDialogCallback.DialogResultCallback
        If result = DialogResult.Cancel Then
            Me.Close()
        Else
            Me.Show()
        End If
    End Sub

#End Region
End Class
