''' <summary>
''' The 256-colour palette of RadiationPattern3DControl's regular surface. A higher index is a
''' stronger value: the ramp runs from dark blue through cyan, green and yellow to red.
''' </summary>
Public NotInheritable Class ColorPalette
    Private Sub New()
    End Sub

    Public Shared Function LoadColors() As Color()
        Dim colors(255) As Color
        For index = 0 To 255
            Dim position = index / 255.0
            colors(index) = Color.FromArgb(
                CInt(255 * Clamp01(1.5 - Math.Abs(4.0 * position - 3.0))),
                CInt(255 * Clamp01(1.5 - Math.Abs(4.0 * position - 2.0))),
                CInt(255 * Clamp01(1.5 - Math.Abs(4.0 * position - 1.0))))
        Next
        Return colors
    End Function

    Private Shared Function Clamp01(value As Double) As Double
        Return Math.Max(0.0, Math.Min(1.0, value))
    End Function
End Class
