''' <summary>
''' Draws a custom vertical scroll bar whose Value stays between 0 and Maximum and whose thumb
''' height grows with LargeChange. Dragging the thumb maps its top edge back to a value, a press on
''' the track above or below the thumb pages by LargeChange, and each wheel notch moves by 3. Every
''' change goes through the Value setter, which clamps the value, repaints and raises ValueChanged
''' only when the value actually differs.
''' </summary>
Public Class TechScrollBar
    Inherits Control

    ''' <summary>
    ''' This value always stays within 0 and maximumValue, because only the Value setter assigns it.
    ''' </summary>
    Private currentValue As Integer
    Private maximumValue As Integer
    Private largeChangeValue As Integer = 1
    Private dragging As Boolean
    ''' <summary>
    ''' The distance from the top of the thumb to the press point, so the thumb does not jump when a
    ''' drag starts.
    ''' </summary>
    Private dragOffset As Integer

    Public Event ValueChanged As EventHandler

    Public Sub New()
        DoubleBuffered = True
        SetStyle(ControlStyles.ResizeRedraw, True)
        Width = 10
        BackColor = Color.FromArgb(10, 19, 32)
        Cursor = Cursors.Hand
    End Sub

    Public Property Maximum As Integer
        Get
            Return maximumValue
        End Get
        Set(value As Integer)
            maximumValue = Math.Max(0, value)
            ' Reassigning the current value clamps it to the new limit. If Maximum shrinks below
            ' the current value, ValueChanged fires.
            Me.Value = currentValue
            Invalidate()
        End Set
    End Property

    Public Property LargeChange As Integer
        Get
            Return largeChangeValue
        End Get
        Set(value As Integer)
            ' Kept at 1 or more so the thumb-size ratio in GetThumbRectangle always has a positive
            ' denominator.
            largeChangeValue = Math.Max(1, value)
            Invalidate()
        End Set
    End Property

    Public Property Value As Integer
        Get
            Return currentValue
        End Get
        Set(value As Integer)
            Dim nextValue = Math.Max(0, Math.Min(maximumValue, value))
            ' Setting the same value, or a value that clamps to the current one, raises no event.
            If nextValue = currentValue Then
                Return
            End If

            currentValue = nextValue
            Invalidate()
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.Clear(BackColor)

        Using trackBrush As New SolidBrush(Color.FromArgb(12, 43, 59))
            ' The track is inset 2 pixels from each side. The halo spans from 2 to Width - 2, and
            ' the thumb is inset 3 pixels.
            e.Graphics.FillRectangle(trackBrush, 2, 0, Math.Max(1, Width - 4), Height)
        End Using

        Dim thumbBounds = GetThumbRectangle()
        Using haloBrush As New SolidBrush(Color.FromArgb(0, 79, 108))
            e.Graphics.FillRectangle(haloBrush, thumbBounds.X - 1, thumbBounds.Y, thumbBounds.Width + 2, thumbBounds.Height)
        End Using

        Using thumbBrush As New SolidBrush(Color.FromArgb(0, 205, 240))
            e.Graphics.FillRectangle(thumbBrush, thumbBounds)
        End Using
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        If e.Button <> MouseButtons.Left Then
            Return
        End If

        Dim thumbBounds = GetThumbRectangle()
        If thumbBounds.Contains(e.Location) Then
            dragging = True
            dragOffset = e.Y - thumbBounds.Y
            ' Capture keeps MouseMove arriving while the pointer leaves the control during a drag.
            Capture = True
        Else
            ' A press above the thumb subtracts LargeChange and a press below adds it. The setter
            ' then clamps the result.
            Value += If(e.Y < thumbBounds.Y, -LargeChange, LargeChange)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        If Not dragging Then
            Return
        End If

        Dim thumbBounds = GetThumbRectangle()
        ' This inverts the mapping in GetThumbRectangle. With a height of 200 and a thumb of 50,
        ' trackMax is 150; a thumb top of 75 with Maximum 90 gives a Value of 45.
        Dim trackMax = Math.Max(1, Height - thumbBounds.Height)
        Dim thumbY = Math.Max(0, Math.Min(trackMax, e.Y - dragOffset))
        Value = CInt(thumbY * maximumValue / trackMax)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        dragging = False
        Capture = False
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' A positive delta means scrolling up, so the value falls by 3 for each event, whatever
        ' its magnitude.
        Value -= Math.Sign(e.Delta) * 3
    End Sub

    Private Function GetThumbRectangle() As Rectangle
        Dim trackHeight = Math.Max(1, Height)
        ' With a height of 200, LargeChange 10 and Maximum 90, the ratio gives 200 * 10 / 100 =
        ' 20, which is raised to the 34-pixel minimum. When Maximum is 0, the thumb fills the
        ' whole track.
        Dim thumbHeight = If(maximumValue = 0, trackHeight, Math.Max(34, CInt(trackHeight * largeChangeValue / (maximumValue + largeChangeValue))))
        thumbHeight = Math.Min(trackHeight, thumbHeight)
        Dim trackMax = Math.Max(0, trackHeight - thumbHeight)
        ' For example, with a height of 200 and a thumb of 34, trackMax is 166, so a Value of 45
        ' out of a Maximum of 90 puts the thumb top at 83.
        Dim thumbY = If(maximumValue = 0, 0, CInt(trackMax * currentValue / maximumValue))
        Return New Rectangle(3, thumbY, Math.Max(1, Width - 6), thumbHeight)
    End Function
End Class
