''' <summary>
''' A button drawn as its BackgroundImage, and as PressedImage while it is held down.
''' </summary>
Public Class PictureButton
    Inherits Control

    Public PressedImage As Image
    Private Pressed As Boolean

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        Pressed = True
        Invalidate()
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        Pressed = False
        Invalidate()
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If Pressed And Not PressedImage Is Nothing Then e.Graphics.DrawImage(PressedImage, ClientRectangle)
        MyBase.OnPaint(e)
    End Sub
End Class
