' A stand-in for the Pocket PC's Microsoft.WindowsCE.Forms.InputPanel: the soft keyboard (SIP).
' Nothing is drawn. Like the device's, the keyboard is one for the whole program: every
' InputPanel reads the same Enabled, and turning it on or off raises EnabledChanged on each of
' them. While it is on it covers the bottom KeyboardHeight pixels of the screen's working area.

''' <summary>
''' The soft keyboard.
''' </summary>
Public Class InputPanel
    ''' <summary>The height of the keyboard, in pixels.</summary>
    Private Const KeyboardHeight As Integer = 80

    Private Shared keyboardOn As Boolean
    Private Shared ReadOnly panels As New List(Of WeakReference)

    ''' <summary>Raised when the keyboard is turned on or off, whichever InputPanel did it.</summary>
    Public Event EnabledChanged As EventHandler

    Public Sub New()
        panels.RemoveAll(Function(p) Not p.IsAlive)
        panels.Add(New WeakReference(Me))
    End Sub

    ''' <summary>
    ''' Whether the keyboard is on. Setting a new value raises EnabledChanged.
    ''' </summary>
    Public Property Enabled() As Boolean
        Get
            Return keyboardOn
        End Get
        Set(ByVal value As Boolean)
            If value = keyboardOn Then Return
            keyboardOn = value
            panels.RemoveAll(Function(p) Not p.IsAlive)
            For Each p As WeakReference In panels.ToArray()
                Dim panel As InputPanel = TryCast(p.Target, InputPanel)
                If panel IsNot Nothing Then panel.OnEnabledChanged()
            Next
        End Set
    End Property

    Private Sub OnEnabledChanged()
        RaiseEvent EnabledChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Where the keyboard is (or would be) on the screen: the full width of the working area,
    ''' KeyboardHeight pixels high, at its bottom.
    ''' </summary>
    Public ReadOnly Property Bounds() As Rectangle
        Get
            Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
            Return New Rectangle(area.Left, area.Bottom - KeyboardHeight, area.Width, KeyboardHeight)
        End Get
    End Property

    ''' <summary>
    ''' The part of the screen that forms can use: the working area, less the keyboard while it is on.
    ''' </summary>
    Public ReadOnly Property VisibleDesktop() As Rectangle
        Get
            Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
            If keyboardOn Then area.Height -= KeyboardHeight
            Return area
        End Get
    End Property
End Class
