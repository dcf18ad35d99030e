' Gives a panel flicker-free painting and wheel scrolling without focus: while its handle exists
' it filters every application message, and when a wheel message arrives with the pointer inside
' its client area on the active form, it decodes the delta and scrolls itself.
Public Class BufferedScrollPanel
    Inherits Panel
    Implements IMessageFilter

    Public Sub New()
        DoubleBuffered = True
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Application.AddMessageFilter(Me)
    End Sub

    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        Application.RemoveMessageFilter(Me)
        MyBase.OnHandleDestroyed(e)
    End Sub

    Public Function PreFilterMessage(ByRef message As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        Const WM_MOUSEWHEEL As Integer = &H20A

        If message.Msg <> WM_MOUSEWHEEL OrElse Not Visible OrElse Not Enabled OrElse Not IsHandleCreated Then
            Return False
        End If

        If Form.ActiveForm IsNot FindForm() Then
            Return False
        End If

        Dim localPoint As Point = PointToClient(Control.MousePosition)
        If Not ClientRectangle.Contains(localPoint) Then
            Return False
        End If

        ' The signed delta sits in the high 16 bits of WParam; a raw 0xFF88 (65416) becomes -120
        ' below.
        Dim wheelDelta As Integer = CInt(((message.WParam.ToInt64() >> 16) And &HFFFFL))
        If wheelDelta >= 32768 Then
            wheelDelta -= 65536
        End If

        MyBase.OnMouseWheel(New MouseEventArgs(MouseButtons.None, 0, localPoint.X, localPoint.Y, wheelDelta))
        ' Consuming the message keeps the focused control from scrolling too.
        Return True
    End Function
End Class
