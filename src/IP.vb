''' <summary>
''' The soft keyboard of the device. While it is shown, the given control is fitted above it.
''' </summary>
Public Class IP
    ' The device has one keyboard, whichever form asks for it.
    Private Shared Panel As New Microsoft.WindowsCE.Forms.InputPanel
    Private Ctrl As Control
    Private FullHeight As Integer

    Public Sub New(ByVal ctrl As Control)
        Me.Ctrl = ctrl
        AddHandler Panel.EnabledChanged, AddressOf Panel_EnabledChanged
    End Sub

    Public Property Enabled() As Boolean
        Get
            Return Panel.Enabled
        End Get
        Set(ByVal Value As Boolean)
            Panel.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Fits the control above the keyboard while the keyboard and the control are shown, and gives
    ''' the control its height back otherwise.
    ''' </summary>
    Public Sub CheckCtrlBounds(ByVal Shown As Boolean)
        If Ctrl Is Nothing OrElse Ctrl.Parent Is Nothing Then Exit Sub
        If Shown And Panel.Enabled Then
            If FullHeight = 0 Then FullHeight = Ctrl.Height
            Dim Bottom As Integer = Ctrl.Parent.PointToClient(New Point(0, Panel.VisibleDesktop.Bottom)).Y
            Ctrl.Height = Math.Max(0, Math.Min(FullHeight, Bottom - Ctrl.Top))
        ElseIf FullHeight > 0 Then
            Ctrl.Height = FullHeight
            FullHeight = 0
        End If
    End Sub

    Private Sub Panel_EnabledChanged(ByVal sender As Object, ByVal e As EventArgs)
        CheckCtrlBounds(Ctrl IsNot Nothing AndAlso Ctrl.Visible)
    End Sub
End Class
