' Shows the about screen: a picture with the assembly version and the registration state drawn
' over it, with every control built in code. The constructor lays out the controls once, and
' PreLoad fills in their text from current state. The Activated, Deactivate and Closing handlers
' share FormActivated, which decides whether a close request hides the form or lets it close, and
' the outcome goes to the parent passed in at construction.
Imports C1.Win.C1FlexGrid
Imports Microsoft.WindowsCE.Forms

Partial Public Class frmAbout
    Implements IMessageFilter
    
    ''' <summary>
    ''' Set once in the constructor; Closing calls it on every close request.
    ''' </summary>
    Private myParent As IModelessDialogCallback
    
    Public Sub New(ByVal parent As IModelessDialogCallback)
        MyBase.New()

        myParent = parent

        'This code simulates the design time creation of the form.

        ' Instantiate Objects
        PictureBox1 = New System.Windows.Forms.PictureBox
        Me.lblProduct = New System.Windows.Forms.Label
        Me.lblReg = New System.Windows.Forms.Label
        
        Me.PictureBox1.Image = GetResImage("about")
        Me.PictureBox1.Size = New System.Drawing.Size(240, 256)
        ' 
        ' lblProduct
        '
        Me.lblProduct.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        Me.lblProduct.ForeColor = System.Drawing.Color.SlateGray
        Me.lblProduct.Location = New System.Drawing.Point(48, 112)
        Me.lblProduct.Size = New System.Drawing.Size(144, 16)
        Me.lblProduct.TextAlign = System.Drawing.ContentAlignment.TopCenter
        ' 
        ' lblReg
        '
        Me.lblReg.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        Me.lblReg.ForeColor = System.Drawing.Color.SlateGray
        Me.lblReg.Location = New System.Drawing.Point(8, 133)
        Me.lblReg.Size = New System.Drawing.Size(224, 30)
        Me.lblReg.Text = "Registered to: None / Trial period"
        Me.lblReg.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '  
        ' Me
        '
        Me.Controls.Add(Me.lblReg)
        Me.Controls.Add(Me.lblProduct)
        Me.Controls.Add(Me.PictureBox1)
        Me.MinimizeBox = False
        Me.Text = "Password Saver"
    End Sub

    Public Sub PreLoad()
        ' The version is read from the executing assembly each time PreLoad runs.
        Me.lblProduct.Text = "version: " + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        Dim str As String
        
        ' When registered, the name comes from the RegName setting, with None as its fallback;
        ' otherwise a fixed trial text is shown. Either way the constructor's text in lblReg is
        ' replaced.
        If IsRegistered() Then
            str = str & "Registered to:" & vbCrLf & g_cSettings("RegName", "None").Value
        Else
            str += "Registered to:" + vbCrLf + "None / Trial Period"
        End If
        Me.lblReg.Text = str
    End Sub
    
    ''' <summary>
    ''' True between Activated and Deactivate; Closing uses it to tell a close while the form is in
    ''' front from one while it is not.
    ''' </summary>
    Private FormActivated As Boolean

    Private Sub frmAbout_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        FormActivated = True
    End Sub

    Private Sub frmAbout_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        FormActivated = False
    End Sub

    Private Sub frmAbout_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' An inactive close reports Cancel and lets the form close. An active one reports OK, then
        ' cancels the close and hides instead, so the instance is kept.
        If Not FormActivated Then
            myParent.DialogResultCallback(DialogResult.Cancel, Me)
        Else
            myParent.DialogResultCallback(DialogResult.OK, Me)
            e.Cancel = True
            Me.Hide()
        End If
    End Sub
    
    ''' <summary>
    ''' Returns True for every message without looking at it.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean Implements IMessageFilter.PreFilterMessage
        Return True
    End Function
    
    Private Sub frmAbout_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
    End Sub
End Class
