' Draws a radiation pattern as a shaded 3D surface from (phi, theta, value) samples, using a
' software rasterizer, and lets the user rotate it by dragging and zoom it with the wheel. SetData
' resets the view and picks one of three mesh builders: a dense 2° grid, a sparse grid coloured by
' a far-field palette, or a double-sided full-theta/half-phi surface. Each builder fills
' modelPoints and two triangle lists: a full one and a coarser one used while the view is moving.
' OnPaint rotates and projects every point, and RasterizeSurface depth-tests the triangles into a
' pixel array that is copied into a reused bitmap. The mouse handlers switch to the coarse mesh
' and throttle repaints; releasing the button or the wheel timer going off brings back full
' detail.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

<System.ComponentModel.DesignerCategory("Code")>
Public Class RadiationPattern3DControl
    Inherits Control

    ''' <summary>
    ''' Degree spacing of the dense path: 180 phi columns (0..358) by 91 theta rows (0..180).
    ''' </summary>
    Private Const PhiStep As Integer = 2
    Private Const ThetaStep As Integer = 2
    ''' <summary>
    ''' SetData restores these values for each new file; the pitch is in radians and gives a slight
    ''' downward tilt.
    ''' </summary>
    Private Const DefaultYaw As Double = 0.0
    Private Const DefaultPitch As Double = 0.35
    Private Const DefaultZoom As Double = 1.0

    ''' <summary>
    ''' Points are stored phi-major, so the point at (phiIndex, thetaIndex) is at phiIndex *
    ''' thetaCount + thetaIndex; faces refer to points by these indices.
    ''' </summary>
    Private ReadOnly modelPoints As New List(Of ModelPoint)()
    Private ReadOnly faces As New List(Of Face)()
    ''' <summary>
    ''' A coarser mesh that joins every third point in each direction; it is drawn instead of faces
    ''' while interactionMode is set.
    ''' </summary>
    Private ReadOnly interactiveFaces As New List(Of Face)()
    ''' <summary>
    ''' Two 256-entry ARGB tables: the loaded palette and an HSV blue-to-red ramp. The rasterizer
    ''' reads its colours from whichever table activeColorPixels points to.
    ''' </summary>
    Private ReadOnly colorPixels(255) As Integer
    Private ReadOnly farFieldColorPixels(255) As Integer
    Private activeColorPixels() As Integer
    ''' <summary>
    ''' Lower clamp for interpolated colour indices: 50 matches the floor of ValueToColorIndex, and
    ''' the sparse path sets it to 0 for the far-field ramp.
    ''' </summary>
    Private activeMinimumColorIndex As Integer = 50
    Private ReadOnly interactionTimer As New Timer()
    ''' <summary>
    ''' Measures the time since the last paint; RequestInteractionFrame uses it to throttle redraws
    ''' while dragging.
    ''' </summary>
    Private ReadOnly frameTimer As New Stopwatch()
    Private yaw As Double = DefaultYaw
    Private pitch As Double = DefaultPitch
    Private zoom As Double = DefaultZoom
    Private dragging As Boolean
    Private lastMouse As Point
    Private patternName As String = String.Empty
    Private minimumValue As Double
    Private maximumValue As Double
    Private interactionMode As Boolean
    Private pendingInteractionFrame As Boolean
    Private renderBitmap As Bitmap
    ''' <summary>
    ''' Flat width * height buffers. emptyPixels and emptyDepthBuffer are templates copied over the
    ''' working buffers at the start of each frame.
    ''' </summary>
    Private renderPixels() As Integer
    Private depthBuffer() As Single
    Private emptyPixels() As Integer
    Private emptyDepthBuffer() As Single
    Private bufferWidth As Integer
    Private bufferHeight As Integer
    ''' <summary>
    ''' Set only for the full-theta model. The rasterizer then draws triangles of both windings
    ''' instead of culling one.
    ''' </summary>
    Private doubleSidedSurface As Boolean

    Public Property EmptyPromptText As String = "请选择数据文件以显示 3D 图形"
    Public Property InteractionHintText As String = "拖动：旋转   滚轮：缩放"
    ''' <summary>
    ''' Pixels kept free at the right edge; the surface is centred in the remaining width, then
    ''' shifted by HorizontalCenterOffset.
    ''' </summary>
    Public Property RightReservedWidth As Integer
    Public Property HorizontalCenterOffset As Integer

    Public Sub New()
        DoubleBuffered = True
        BackColor = Color.FromArgb(7, 14, 24)
        ForeColor = Color.White
        SetStyle(ControlStyles.ResizeRedraw, True)

        ' Entries 0..255 are read, so the loaded palette needs at least 256 colours.
        Dim colors = ColorPalette.LoadColors()

        For index = 0 To colorPixels.Length - 1
            colorPixels(index) = colors(index).ToArgb()
            farFieldColorPixels(index) = FarFieldPaletteColor(index).ToArgb()
        Next
        ' Each table is converted to ARGB once, so the per-pixel loop only does an array lookup.
        activeColorPixels = colorPixels

        ' One-shot delay after the last wheel event before full detail returns; see
        ' InteractionTimer_Tick.
        interactionTimer.Interval = 180
        AddHandler interactionTimer.Tick, AddressOf InteractionTimer_Tick
        frameTimer.Start()
    End Sub

    ''' <summary>
    ''' Resets view, palette and meshes before any early return, so a null or empty file leaves
    ''' modelPoints empty and OnPaint shows the prompt.
    ''' </summary>
    Public Sub SetData(dataFile As DataFile)
        yaw = DefaultYaw
        pitch = DefaultPitch
        zoom = DefaultZoom
        activeColorPixels = colorPixels
        activeMinimumColorIndex = 50
        doubleSidedSurface = False
        modelPoints.Clear()
        faces.Clear()
        interactiveFaces.Clear()

        patternName = If(dataFile Is Nothing, String.Empty, dataFile.FileName)

        If dataFile Is Nothing OrElse dataFile.Points.Count = 0 Then
            Invalidate()
            Return
        End If

        ' The range over all samples sets every radius, and minimumValue also fills grid cells
        ' with no sample.
        minimumValue = dataFile.Points.Min(Function(point) point.Value)
        maximumValue = dataFile.Points.Max(Function(point) point.Value)

        ' The full-theta surface starts from a straight-on view with yaw and pitch at zero.
        If dataFile.UseFullThetaHalfPhiRendering Then
            doubleSidedSurface = True
            yaw = 0.0
            pitch = 0.0
            BuildFullThetaHalfPhiModel(dataFile)
            Invalidate()
            Return
        End If

        If dataFile.UseSparseGridRendering Then
            activeColorPixels = farFieldColorPixels
            activeMinimumColorIndex = 0
            BuildSparseGridModel(dataFile)
            Invalidate()
            Return
        End If

        ' Dense grid indexed by whole degrees; NaN marks cells that no sample reached.
        Dim grid(359, 180) As Double

        For phiIndex = 0 To 359
            For thetaIndex = 0 To 180
                grid(phiIndex, thetaIndex) = Double.NaN
            Next
        Next

        For Each point In dataFile.Points
            ' CInt rounds half to even, so phi 12.5 lands in column 12. Out-of-range samples are
            ' skipped, and a later duplicate overwrites an earlier one.
            Dim phiIndex = CInt(point.Phi)
            Dim thetaIndex = CInt(point.Theta)

            If phiIndex < 0 OrElse phiIndex > 359 OrElse thetaIndex < 0 OrElse thetaIndex > 180 Then
                Continue For
            End If

            grid(phiIndex, thetaIndex) = point.Value
        Next

        Dim phiCount = 180
        Dim thetaCount = 91

        For phiIndex = 0 To phiCount - 1
            Dim phi = phiIndex * PhiStep

            For thetaIndex = 0 To thetaCount - 1
                ' thetaIndex tops out at 90, so theta reaches exactly 180; Math.Min holds it
                ' inside the grid.
                Dim theta = Math.Min(thetaIndex * ThetaStep, 180)
                Dim value = grid(phi, theta)

                If Double.IsNaN(value) Then
                    ' Missing cells take the minimum value, which shrinks them to the smallest
                    ' radius of 0.22 rather than leaving a hole.
                    value = minimumValue
                End If

                modelPoints.Add(CreateModelPoint(phi, theta, value))
            Next
        Next

        For phiIndex = 0 To phiCount - 1
            ' Wraps the last column (358°) back to column 0, so the surface closes around phi.
            ' Theta stops one row early and does not wrap.
            Dim nextPhi = (phiIndex + 1) Mod phiCount

            For thetaIndex = 0 To thetaCount - 2
                ' Quad corners for phiIndex 1, thetaIndex 0: a=91, b=182, c=183, d=92. Each quad
                ' is split along a–c into two triangles with the same winding.
                Dim a = phiIndex * thetaCount + thetaIndex
                Dim b = nextPhi * thetaCount + thetaIndex
                Dim c = nextPhi * thetaCount + thetaIndex + 1
                Dim d = phiIndex * thetaCount + thetaIndex + 1

                faces.Add(CreateFace(a, b, c))
                faces.Add(CreateFace(a, c, d))
            Next
        Next

        BuildInteractiveFaces(phiCount, thetaCount)

        Invalidate()
    End Sub

    ''' <summary>
    ''' Expects theta over a full circle (negative values allowed) and phi over a half range. With
    ''' fewer than two phi or three theta values no mesh is built and the prompt stays.
    ''' </summary>
    Private Sub BuildFullThetaHalfPhiModel(dataFile As DataFile)
        Dim phiValues = dataFile.Points.
            Select(Function(point) CInt(point.Phi)).
            Distinct().
            OrderBy(Function(value) value).
            ToArray()
        Dim thetaValues = dataFile.Points.
            Select(Function(point) CInt(point.Theta)).
            Distinct().
            OrderBy(Function(value) value).
            ToArray()

        If phiValues.Length < 2 OrElse thetaValues.Length < 3 Then
            Return
        End If

        ' Samples that round to the same coordinate collapse to their largest value.
        Dim valuesByCoordinate = dataFile.Points.
            GroupBy(Function(point) FullThetaHalfPhiKey(CInt(point.Phi), CInt(point.Theta))).
            ToDictionary(Function(group) group.Key, Function(group) group.Max(Function(point) point.Value))
        ' Keeps only even phi and theta values, halving density in each direction. The +90 and
        ' +180 offsets make typical negative angles non-negative before Mod.
        Dim evenPhiValues = phiValues.
            Where(Function(value) (value + 90) Mod 2 = 0).
            ToArray()
        Dim evenThetaValues = thetaValues.
            Where(Function(value) (value + 180) Mod 2 = 0).
            ToArray()
        Dim thetaCount = evenThetaValues.Length

        For Each phiHalf In evenPhiValues
            For Each theta In evenThetaValues
                Dim value As Double

                If Not valuesByCoordinate.TryGetValue(FullThetaHalfPhiKey(phiHalf, theta), value) Then
                    value = minimumValue
                End If
                modelPoints.Add(CreateFullThetaHalfPhiModelPoint(theta, phiHalf, value))
            Next
        Next

        For phiIndex = 0 To evenPhiValues.Length - 2
            For thetaIndex = 0 To thetaCount - 1
                ' Here theta wraps and phi does not: the last theta row joins back to the first,
                ' closing each phi slice into a ring.
                Dim nextThetaIndex = (thetaIndex + 1) Mod thetaCount
                Dim a = phiIndex * thetaCount + thetaIndex
                Dim b = (phiIndex + 1) * thetaCount + thetaIndex
                Dim c = (phiIndex + 1) * thetaCount + nextThetaIndex
                Dim d = phiIndex * thetaCount + nextThetaIndex

                faces.Add(CreateFace(a, b, c))
                faces.Add(CreateFace(a, c, d))
            Next
        Next

        ' Both helpers need the points added above: they index the same phi-major layout.
        CloseFullThetaHalfPhiSeam(evenPhiValues.Length, evenThetaValues, thetaCount)
        BuildFullThetaHalfPhiInteractiveFaces(evenPhiValues.Length, evenThetaValues, thetaCount)
    End Sub

    ''' <summary>
    ''' Maps any angle into [-180, 180). For example, 180 becomes -180, 190 becomes -170 and -200
    ''' becomes 160. The negative branch is there because VB Mod keeps the sign of the dividend.
    ''' </summary>
    Private Shared Function NormalizeFullTheta(angle As Integer) As Integer
        Dim normalized = (angle + 180) Mod 360

        If normalized < 0 Then
            normalized += 360
        End If

        Return normalized - 180
    End Function

    ''' <summary>
    ''' Theta is measured from +Y. A negative theta gives a negative sine, which puts the point on
    ''' the far side of the ring. Phi is shifted by 90° so the half range -90..90 sweeps 0..180° in
    ''' the XZ plane. Radius runs from 0.22 at the minimum value to 1 at the maximum; a flat data
    ''' set maps to 1.
    ''' </summary>
    Private Function CreateFullThetaHalfPhiModelPoint(thetaFullDegrees As Double, phiHalfDegrees As Double, value As Double) As ModelPoint
        Dim range = maximumValue - minimumValue
        Dim normalized = If(range <= 0.0, 1.0, (value - minimumValue) / range)
        Dim radius = 0.22 + normalized * 0.78
        Dim thetaRadians = thetaFullDegrees * Math.PI / 180.0
        Dim phiRadians = (phiHalfDegrees + 90.0) * Math.PI / 180.0
        Dim ringRadius = radius * Math.Sin(thetaRadians)

        Return New ModelPoint(
            ringRadius * Math.Cos(phiRadians),
            radius * Math.Cos(thetaRadians),
            ringRadius * Math.Sin(phiRadians),
            normalized,
            ValueToColorIndex(value))
    End Function

    ''' <summary>
    ''' Packs both angles into one integer. Phi 0 and theta -180 give 90000. Keys stay distinct
    ''' while thetaFull + 180 stays within 0..999.
    ''' </summary>
    Private Shared Function FullThetaHalfPhiKey(phiHalf As Integer, thetaFull As Integer) As Integer
        Return ((phiHalf + 90) * 1000) + (thetaFull + 180)
    End Function

    ''' <summary>
    ''' Joins the last phi column to column 0. The corners there are found at the negated theta,
    ''' since b and c are plain indices into row block 0. With the phi offset, theta t at phi 90 and
    ''' theta -t at phi -90 both land at (-r·sin t, r·cos t, 0). A quad is skipped when either
    ''' mirrored theta is absent.
    ''' </summary>
    Private Sub CloseFullThetaHalfPhiSeam(phiCount As Integer, thetaValues() As Integer, thetaCount As Integer)
        Dim lastPhi = phiCount - 1

        For thetaIndex = 0 To thetaCount - 1
            Dim nextThetaIndex = (thetaIndex + 1) Mod thetaCount
            Dim oppositeThetaIndex = FindThetaIndex(thetaValues, NormalizeFullTheta(-thetaValues(thetaIndex)))
            Dim nextOppositeThetaIndex = FindThetaIndex(thetaValues, NormalizeFullTheta(-thetaValues(nextThetaIndex)))

            If oppositeThetaIndex >= 0 AndAlso nextOppositeThetaIndex >= 0 Then
                Dim a = lastPhi * thetaCount + thetaIndex
                Dim b = oppositeThetaIndex
                Dim c = nextOppositeThetaIndex
                Dim d = lastPhi * thetaCount + nextThetaIndex

                faces.Add(CreateFace(a, b, c))
                faces.Add(CreateFace(a, c, d))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns -1 when the value is absent; the seam code checks for this.
    ''' </summary>
    Private Shared Function FindThetaIndex(thetaValues() As Integer, theta As Integer) As Integer
        Return Array.FindIndex(thetaValues, Function(value) value = theta)
    End Function

    Private Sub BuildFullThetaHalfPhiInteractiveFaces(phiCount As Integer, thetaValues() As Integer, thetaCount As Integer)
        ' Phi stops where phiIndex + 3 is still a valid column. Theta wraps modulo thetaCount, so
        ' with 181 rows index 180 pairs with (183 Mod 181) = 2.
        For phiIndex = 0 To phiCount - 1 - 3 Step 3
            For thetaIndex = 0 To thetaCount - 1 Step 3
                Dim nextThetaIndex = (thetaIndex + 3) Mod thetaCount
                Dim a = phiIndex * thetaCount + thetaIndex
                Dim b = (phiIndex + 3) * thetaCount + thetaIndex
                Dim c = (phiIndex + 3) * thetaCount + nextThetaIndex
                Dim d = phiIndex * thetaCount + nextThetaIndex

                interactiveFaces.Add(CreateFace(a, b, c))
                interactiveFaces.Add(CreateFace(a, c, d))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Uses the sample angles as they are, so the grid spacing can be uneven. Fewer than two
    ''' distinct phi or theta values leaves the mesh empty.
    ''' </summary>
    Private Sub BuildSparseGridModel(dataFile As DataFile)
        Dim phiValues = dataFile.Points.
            Select(Function(point) CInt(point.Phi)).
            Distinct().
            OrderBy(Function(value) value).
            ToArray()
        Dim thetaValues = dataFile.Points.
            Select(Function(point) CInt(point.Theta)).
            Distinct().
            OrderBy(Function(value) value).
            ToArray()

        If phiValues.Length < 2 OrElse thetaValues.Length < 2 Then
            Return
        End If

        Dim valuesByCoordinate = dataFile.Points.
            GroupBy(Function(point) CoordinateKey(CInt(point.Phi), CInt(point.Theta))).
            ToDictionary(Function(group) group.Key, Function(group) group.Max(Function(point) point.Value))
        ' Colour comes from MetricValueCo, scaled against its own range, while the radius still
        ' comes from Value.
        Dim coPointsByCoordinate = dataFile.Points.
            Where(Function(point) point.MetricValueCo.HasValue).
            GroupBy(Function(point) CoordinateKey(CInt(point.Phi), CInt(point.Theta))).
            ToDictionary(Function(group) group.Key, Function(group) group.Max(Function(point) point.MetricValueCo.Value))
        ' With no MetricValueCo at all, the range falls back to the value range. Every lookup then
        ' misses and every vertex gets colour index 0.
        Dim coMinimum = If(coPointsByCoordinate.Count > 0, coPointsByCoordinate.Values.Min(), minimumValue)
        Dim coMaximum = If(coPointsByCoordinate.Count > 0, coPointsByCoordinate.Values.Max(), maximumValue)
        Dim thetaCount = thetaValues.Length

        For Each phi In phiValues
            For Each theta In thetaValues
                Dim value As Double

                If Not valuesByCoordinate.TryGetValue(CoordinateKey(phi, theta), value) Then
                    value = minimumValue
                End If

                Dim coValue As Double

                If Not coPointsByCoordinate.TryGetValue(CoordinateKey(phi, theta), coValue) Then
                    ' A cell without a co sample gets coMinimum, so it takes the low (blue) end of
                    ' the ramp.
                    coValue = coMinimum
                End If

                modelPoints.Add(CreateModelPoint(
                    phi,
                    theta,
                    value,
                    FarFieldValueToColorIndex(coValue, coMinimum, coMaximum)))
            Next
        Next

        For phiIndex = 0 To phiValues.Length - 1
            ' Phi wraps, so the last distinct phi value joins back to the first. Theta stops one
            ' short and does not wrap.
            Dim nextPhiIndex = (phiIndex + 1) Mod phiValues.Length

            For thetaIndex = 0 To thetaCount - 2
                Dim a = phiIndex * thetaCount + thetaIndex
                Dim b = nextPhiIndex * thetaCount + thetaIndex
                Dim c = nextPhiIndex * thetaCount + thetaIndex + 1
                Dim d = phiIndex * thetaCount + thetaIndex + 1

                faces.Add(CreateFace(a, b, c))
                faces.Add(CreateFace(a, c, d))
            Next
        Next

        BuildInteractiveFaces(phiValues.Length, thetaCount)
    End Sub

    ''' <summary>
    ''' Phi is folded into 0..359 and theta is clamped to 0..180. Phi -90 with theta 190 becomes
    ''' 270000 + 180 = 270180, so phi 360 and phi 0 share a key.
    ''' </summary>
    Private Shared Function CoordinateKey(phi As Integer, theta As Integer) As Integer
        Return ((phi Mod 360 + 360) Mod 360) * 1000 + Math.Max(0, Math.Min(180, theta))
    End Function

    ''' <summary>
    ''' With the dense sizes, 180 columns give 60 wrapping strips ((177 + 3) Mod 180 = 0). Theta
    ''' runs 0, 3, … 87 so the last quad ends exactly on row 90.
    ''' </summary>
    Private Sub BuildInteractiveFaces(phiCount As Integer, thetaCount As Integer)
        For phiIndex = 0 To phiCount - 1 Step 3
            Dim nextPhiIndex = (phiIndex + 3) Mod phiCount

            For thetaIndex = 0 To thetaCount - 1 - 3 Step 3
                Dim a = phiIndex * thetaCount + thetaIndex
                Dim b = nextPhiIndex * thetaCount + thetaIndex
                Dim c = nextPhiIndex * thetaCount + thetaIndex + 3
                Dim d = phiIndex * thetaCount + thetaIndex + 3

                interactiveFaces.Add(CreateFace(a, b, c))
                interactiveFaces.Add(CreateFace(a, c, d))
            Next
        Next
    End Sub

    Private Function CreateFace(a As Integer, b As Integer, c As Integer) As Face
        ' The average normalized value of the three corners is scaled to 0..255 and clamped in
        ' Face. Every referenced point must already be in modelPoints, which is why each builder
        ' adds its points before its faces.
        Dim averageValue = (modelPoints(a).NormalizedValue + modelPoints(b).NormalizedValue + modelPoints(c).NormalizedValue) / 3.0

        Return New Face(a, b, c, CInt(averageValue * 255))
    End Function

    ''' <summary>
    ''' Spherical to Cartesian with theta from +Y: theta 0 gives (0, r, 0) and phi turns in the XZ
    ''' plane. A value halfway through the range gives radius 0.22 + 0.5 × 0.78 = 0.61. A supplied
    ''' colorIndex overrides the value-based one.
    ''' </summary>
    Private Function CreateModelPoint(phiDegrees As Double, thetaDegrees As Double, value As Double, Optional colorIndex As Integer? = Nothing) As ModelPoint
        Dim range = maximumValue - minimumValue
        Dim normalized = If(range <= 0.0, 1.0, (value - minimumValue) / range)
        Dim radius = 0.22 + normalized * 0.78

        Dim phiRadians = phiDegrees * Math.PI / 180.0
        Dim thetaRadians = thetaDegrees * Math.PI / 180.0
        Dim ringRadius = Math.Sin(thetaRadians)

        Return New ModelPoint(
            radius * ringRadius * Math.Cos(phiRadians),
            radius * Math.Cos(thetaRadians),
            radius * ringRadius * Math.Sin(phiRadians),
            normalized,
            If(colorIndex, ValueToColorIndex(value)))
    End Function

    Private Shared Function ValueToColorIndex(value As Double) As Integer
        ' Scales the distance from 5 by 256/50 and truncates. Value -20 gives 25 × 5.12 = 128.
        ' Value 5 gives 0, raised to the floor of 50. Value 55 gives 256, capped at 255.
        Dim index = CInt(Fix(Math.Abs((value - 5) * 256 / 50)))
        Return Math.Max(50, Math.Min(255, index))
    End Function

    Private Shared Function FarFieldValueToColorIndex(value As Double, minimum As Double, maximum As Double) As Integer
        Dim range = maximum - minimum

        ' A near-zero range returns the top index instead of dividing by it.
        If range <= 0.000000001 Then
            Return 255
        End If

        Dim normalized = (value - minimum) / range
        ' Minimum -10, maximum 10, value 0 gives 0.5 × 255 = 127.5, which CInt rounds to 128.
        Return Math.Max(0, Math.Min(255, CInt(normalized * 255)))
    End Function

    Private Shared Function FarFieldPaletteColor(index As Integer) As Color
        Dim normalized = Math.Max(0.0, Math.Min(1.0, index / 255.0))
        ' Index 0 is hue 240 (blue) and index 255 is hue 0 (red), passing through cyan, green and
        ' yellow.
        Dim hue = (1.0 - normalized) * 240.0
        Return ColorFromHsv(hue, 1.0, 1.0)
    End Function

    ''' <summary>
    ''' Standard HSV to RGB with hue in degrees. segment picks which 60° sector sets the largest and
    ''' second-largest channels. Hue 120 gives segment 2 and secondLargest 0, so the result is pure
    ''' green. At full saturation and value, match is 0.
    ''' </summary>
    Private Shared Function ColorFromHsv(hue As Double, saturation As Double, value As Double) As Color
        Dim chroma = value * saturation
        Dim segment = hue / 60.0
        Dim secondLargest = chroma * (1.0 - Math.Abs((segment Mod 2.0) - 1.0))
        Dim red As Double
        Dim green As Double
        Dim blue As Double

        If segment < 1.0 Then
            red = chroma
            green = secondLargest
        ElseIf segment < 2.0 Then
            red = secondLargest
            green = chroma
        ElseIf segment < 3.0 Then
            green = chroma
            blue = secondLargest
        ElseIf segment < 4.0 Then
            green = secondLargest
            blue = chroma
        ElseIf segment < 5.0 Then
            red = secondLargest
            blue = chroma
        Else
            red = chroma
            blue = secondLargest
        End If

        Dim match = value - chroma

        Return Color.FromArgb(
            255,
            CInt((red + match) * 255.0),
            CInt((green + match) * 255.0),
            CInt((blue + match) * 255.0))
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.CompositingQuality = CompositingQuality.HighQuality
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
        e.Graphics.Clear(BackColor)

        ' With no mesh, only the centred prompt is drawn.
        If modelPoints.Count = 0 Then
            Using promptFont = New Font(Me.Font.FontFamily, 12)
                Dim prompt = Me.EmptyPromptText
                Dim promptSize = e.Graphics.MeasureString(prompt, promptFont)
                e.Graphics.DrawString(
                    prompt,
                    promptFont,
                    Brushes.LightGray,
                    (Me.Width - promptSize.Width) / 2,
                    (Me.Height - promptSize.Height) / 2)
            End Using
            Return
        End If

        ' Clamped to at least 1 so the bitmap and buffers can always be allocated.
        Dim width = Math.Max(1, Me.Width)
        Dim height = Math.Max(1, Me.Height)
        Dim drawingWidth = Math.Max(1, width - Math.Max(0, Me.RightReservedWidth))
        Dim projected(modelPoints.Count - 1) As ProjectedPoint
        ' For a 600×400 area at zoom 1 the scale is 552. A point at depth 0 then projects at 552 /
        ' 3.2 ≈ 172 px per unit, and the nearest possible point (depth 1) at 552 / 2.2 ≈ 251.
        ' Radii never exceed 1, so the divisor stays at 2.2 or more.
        Dim modelScale = Math.Min(drawingWidth, height) * 1.38 * zoom
        Dim centerX = drawingWidth / 2.0 + Me.HorizontalCenterOffset
        Dim centerY = height / 2.0 + 8.0
        Dim cosYaw = Math.Cos(yaw)
        Dim sinYaw = Math.Sin(yaw)
        Dim cosPitch = Math.Cos(pitch)
        Dim sinPitch = Math.Sin(pitch)

        ' Yaw turns about the vertical axis, then pitch turns about the horizontal axis. A larger
        ' rotatedZ is nearer the viewer, matching the greater-wins depth test. Screen Y is flipped
        ' so model +Y points up.
        For index = 0 To modelPoints.Count - 1
            Dim modelPoint = modelPoints(index)
            Dim x = modelPoint.X * cosYaw + modelPoint.Z * sinYaw
            Dim z = -modelPoint.X * sinYaw + modelPoint.Z * cosYaw
            Dim y = modelPoint.Y * cosPitch - z * sinPitch
            Dim rotatedZ = modelPoint.Y * sinPitch + z * cosPitch
            Dim perspective = modelScale / (3.2 - rotatedZ)

            projected(index) = New ProjectedPoint(
                CSng(centerX + x * perspective),
                CSng(centerY - y * perspective),
                rotatedZ,
                modelPoint.NormalizedValue,
                modelPoint.ColorIndex)
        Next

        ' The coarse mesh is drawn while the view is changing, to keep frames cheap.
        Dim surface = RasterizeSurface(projected, If(interactionMode, interactiveFaces, faces), width, height)
        e.Graphics.DrawImageUnscaled(surface, 0, 0)

        DrawOverlay(e.Graphics)
        ' Restarting here makes the 16 ms throttle measure from the last finished frame. Clearing
        ' the pending flag allows the next request through.
        frameTimer.Restart()
        pendingInteractionFrame = False
    End Sub

    ''' <summary>
    ''' Returns the same bitmap each frame, so callers draw it and must not dispose it.
    ''' </summary>
    Private Function RasterizeSurface(projected() As ProjectedPoint, sourceFaces As List(Of Face), width As Integer, height As Integer) As Bitmap
        EnsureRenderBuffers(width, height)
        Array.Copy(emptyPixels, renderPixels, renderPixels.Length)
        Array.Copy(emptyDepthBuffer, depthBuffer, depthBuffer.Length)

        Dim pixelCount = width * height

        ' Large frames are split into horizontal bands. Each band rasterizes every face but clips
        ' to its own rows, so no two threads write the same pixel. For 1000×600 on 8 cores that is
        ' min(8, max(2, 3)) = 3 bands: rows 0–199, 200–399 and 400–599.
        If pixelCount >= 500000 AndAlso Environment.ProcessorCount > 1 Then
            Dim bandCount = Math.Min(Environment.ProcessorCount, Math.Max(2, height \ 160))
            Parallel.For(0, bandCount, Sub(band)
                                           Dim clipTop = band * height \ bandCount
                                           Dim clipBottom = (band + 1) * height \ bandCount - 1

                                           For Each face In sourceFaces
                                               RasterizeTriangle(
                                                   projected(face.A),
                                                   projected(face.B),
                                                   projected(face.C),
                                                   renderPixels,
                                                   depthBuffer,
                                                   width,
                                                   height,
                                                   clipTop,
                                                   clipBottom)
                                           Next
                                       End Sub)
        Else
            For Each face In sourceFaces
                RasterizeTriangle(
                    projected(face.A),
                    projected(face.B),
                    projected(face.C),
                    renderPixels,
                    depthBuffer,
                    width,
                    height,
                    0,
                    height - 1)
            Next
        End If

        ' The integer array holds Color.ToArgb values, which match the 32bpp ARGB layout, so one
        ' block copy fills the bitmap.
        Dim data = renderBitmap.LockBits(
            New Rectangle(0, 0, width, height),
            ImageLockMode.WriteOnly,
            PixelFormat.Format32bppArgb)

        Marshal.Copy(renderPixels, 0, data.Scan0, renderPixels.Length)
        renderBitmap.UnlockBits(data)

        Return renderBitmap
    End Function

    ''' <summary>
    ''' Buffers are reallocated only when the size changes. The background colour is captured in
    ''' emptyPixels at that point.
    ''' </summary>
    Private Sub EnsureRenderBuffers(width As Integer, height As Integer)
        If renderBitmap IsNot Nothing AndAlso bufferWidth = width AndAlso bufferHeight = height Then
            Return
        End If

        If renderBitmap IsNot Nothing Then
            renderBitmap.Dispose()
        End If

        bufferWidth = width
        bufferHeight = height
        renderBitmap = New Bitmap(width, height, PixelFormat.Format32bppArgb)
        ReDim renderPixels(width * height - 1)
        ReDim depthBuffer(width * height - 1)
        ReDim emptyPixels(width * height - 1)
        ReDim emptyDepthBuffer(width * height - 1)

        Dim backgroundArgb = BackColor.ToArgb()

        For index = 0 To emptyPixels.Length - 1
            emptyPixels(index) = backgroundArgb
            ' Negative infinity lets the first triangle drawn at any pixel pass the depth test.
            emptyDepthBuffer(index) = Single.NegativeInfinity
        Next
    End Sub

    ''' <summary>
    ''' Edge-function rasterizer. It tests each pixel centre in the bounding box, clipped to the
    ''' band, against barycentric weights, and steps weight, depth and colour index by constant
    ''' per-pixel and per-row increments instead of recomputing them.
    ''' </summary>
    Private Sub RasterizeTriangle(
        a As ProjectedPoint,
        b As ProjectedPoint,
        c As ProjectedPoint,
        pixels() As Integer,
        depthBuffer() As Single,
        width As Integer,
        height As Integer,
        clipTop As Integer,
        clipBottom As Integer)

        Dim area = Cross(a.Location, b.Location, c.Location)

        ' One-sided mode draws only negative-area triangles and drops the rest, including
        ' degenerate ones. Double-sided mode swaps b and c on positive ones so the same
        ' negative-area math covers both windings.
        If doubleSidedSurface Then
            If Math.Abs(area) <= 0.0001F Then
                Return
            End If

            If area > 0.0001F Then
                Dim swap = b
                b = c
                c = swap
                area = -area
            End If
        ElseIf area >= -0.0001F Then
            Return
        End If
        Dim areaInverse = 1.0F / area
        Dim minX = Math.Max(0, CInt(Math.Floor(Math.Min(a.Location.X, Math.Min(b.Location.X, c.Location.X)))))
        Dim maxX = Math.Min(width - 1, CInt(Math.Ceiling(Math.Max(a.Location.X, Math.Max(b.Location.X, c.Location.X)))))
        Dim minY = Math.Max(clipTop, CInt(Math.Floor(Math.Min(a.Location.Y, Math.Min(b.Location.Y, c.Location.Y)))))
        Dim maxY = Math.Min(clipBottom, CInt(Math.Ceiling(Math.Max(a.Location.Y, Math.Max(b.Location.Y, c.Location.Y)))))

        If minX > maxX OrElse minY > maxY Then
            Return
        End If

        Dim sampleX = minX + 0.5F
        Dim sampleY = minY + 0.5F
        ' Edge function of b→c at the first sample. Divided by the area, it is a's weight: 1 at a,
        ' 0 along edge bc. w1Row does the same for b, and c's weight is the remainder.
        Dim w0Row = (c.Location.X - b.Location.X) * (sampleY - b.Location.Y) -
                    (c.Location.Y - b.Location.Y) * (sampleX - b.Location.X)
        Dim w1Row = (a.Location.X - c.Location.X) * (sampleY - c.Location.Y) -
                    (a.Location.Y - c.Location.Y) * (sampleX - c.Location.X)
        Dim w0DxUnit = -(c.Location.Y - b.Location.Y)
        Dim w1DxUnit = -(a.Location.Y - c.Location.Y)
        Dim w0DyUnit = c.Location.X - b.Location.X
        Dim w1DyUnit = a.Location.X - c.Location.X
        Dim w0Dx = w0DxUnit * areaInverse
        Dim w1Dx = w1DxUnit * areaInverse
        Dim w0Dy = w0DyUnit * areaInverse
        Dim w1Dy = w1DyUnit * areaInverse
        ' Depth and colour index are linear in the weights, c + w0(a − c) + w1(b − c), so their
        ' steps are built from the weight steps.
        Dim depthDx = w0Dx * (a.Depth - c.Depth) + w1Dx * (b.Depth - c.Depth)
        Dim depthDy = w0Dy * (a.Depth - c.Depth) + w1Dy * (b.Depth - c.Depth)
        Dim colorDx = w0Dx * (a.ColorIndex - c.ColorIndex) + w1Dx * (b.ColorIndex - c.ColorIndex)
        Dim colorDy = w0Dy * (a.ColorIndex - c.ColorIndex) + w1Dy * (b.ColorIndex - c.ColorIndex)
        Dim w0Start = w0Row * areaInverse
        Dim w1Start = w1Row * areaInverse
        Dim depthRowStart = c.Depth + w0Start * (a.Depth - c.Depth) + w1Start * (b.Depth - c.Depth)
        Dim colorRowStart = c.ColorIndex + w0Start * (a.ColorIndex - c.ColorIndex) + w1Start * (b.ColorIndex - c.ColorIndex)

        For y = minY To maxY
            Dim w0Normalized = w0Start
            Dim w1Normalized = w1Start
            Dim depth = depthRowStart
            Dim colorIndex = colorRowStart

            For x = minX To maxX
                Dim w2Normalized = 1.0F - w0Normalized - w1Normalized

                ' A pixel is inside when all three weights are non-negative; it is written only if
                ' it is nearer than what is already stored.
                If w0Normalized >= 0.0F AndAlso w1Normalized >= 0.0F AndAlso w2Normalized >= 0.0F AndAlso
                   depth > depthBuffer(y * width + x) Then
                    depthBuffer(y * width + x) = CSng(depth)

                    ' The interpolated index is rounded and clamped to the active floor, then
                    ' looked up in the active palette.
                    Dim shadedIndex = Math.Max(activeMinimumColorIndex, Math.Min(255, CInt(colorIndex)))
                    pixels(y * width + x) = activeColorPixels(shadedIndex)
                End If

                w0Normalized += w0Dx
                w1Normalized += w1Dx
                depth += depthDx
                colorIndex += colorDx
            Next

            w0Start += w0Dy
            w1Start += w1Dy
            depthRowStart += depthDy
            colorRowStart += colorDy
        Next
    End Sub

    ''' <summary>
    ''' Lambert diffuse against a fixed light direction plus a specular term raised to the 24th
    ''' power against a fixed view vector. The channel multiplier runs from 0.38 to 1.10, up to 75
    ''' is added as highlight, and each channel is capped at 255. A zero normal is left
    ''' unnormalized.
    ''' </summary>
    Private Shared Function ShadeColor(baseArgb As Integer, normalX As Double, normalY As Double, normalZ As Double) As Integer
        Dim length = Math.Sqrt(normalX * normalX + normalY * normalY + normalZ * normalZ)

        If length > 0.0 Then
            normalX /= length
            normalY /= length
            normalZ /= length
        End If

        Dim lightX = -0.42
        Dim lightY = 0.62
        Dim lightZ = 0.66
        Dim viewX = -0.225
        Dim viewY = 0.332
        Dim viewZ = 0.916
        Dim diffuse = Math.Max(0.0, normalX * lightX + normalY * lightY + normalZ * lightZ)
        Dim specular = Math.Pow(Math.Max(0.0, normalX * viewX + normalY * viewY + normalZ * viewZ), 24.0)
        Dim multiplier = 0.38 + diffuse * 0.72
        Dim highlight = specular * 75.0
        Dim red = Math.Min(255, CInt(((baseArgb >> 16 And 255) * multiplier) + highlight))
        Dim green = Math.Min(255, CInt(((baseArgb >> 8 And 255) * multiplier) + highlight))
        Dim blue = Math.Min(255, CInt(((baseArgb And 255) * multiplier) + highlight))

        Return Color.FromArgb(255, red, green, blue).ToArgb()
    End Function

    ''' <summary>
    ''' Twice the signed area of abc. Its sign gives the winding in screen space, where Y points
    ''' down.
    ''' </summary>
    Private Shared Function Cross(a As PointF, b As PointF, c As PointF) As Single
        Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
    End Function

    Private Sub DrawOverlay(graphics As Graphics)
        Using titleFont = New Font(Me.Font.FontFamily, 10, FontStyle.Bold)
            graphics.DrawString(patternName, titleFont, Brushes.White, 12, 10)
        End Using

        graphics.DrawString(InteractionHintText, Font, Brushes.LightGray, 12, 32)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        ' Only the left button starts a drag; it also switches to the coarse mesh.
        If e.Button = MouseButtons.Left Then
            dragging = True
            interactionMode = True
            lastMouse = e.Location
            Cursor = Cursors.SizeAll
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        If dragging Then
            ' 0.012 rad per pixel, so a 100 px drag turns about 1.2 rad. Yaw is unbounded; pitch
            ' is clamped to ±90° so the view does not flip over.
            yaw += (e.X - lastMouse.X) * 0.012
            pitch += (e.Y - lastMouse.Y) * 0.012
            pitch = Math.Max(-Math.PI / 2, Math.Min(Math.PI / 2, pitch))
            lastMouse = e.Location
            RequestInteractionFrame()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Any button release ends the drag and repaints at full detail.
        dragging = False
        interactionMode = False
        Cursor = Cursors.Default
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Each notch multiplies or divides the zoom by 1.12, clamped to 0.45..2.5. From 1.0, eight
        ' notches in give about 2.48 and a ninth hits the 2.5 cap.
        zoom *= If(e.Delta > 0, 1.12, 1.0 / 1.12)
        zoom = Math.Max(0.45, Math.Min(2.5, zoom))
        interactionMode = True
        ' Restarting the timer holds the coarse mesh until 180 ms after the last wheel event.
        interactionTimer.Stop()
        interactionTimer.Start()
        RequestInteractionFrame()
    End Sub

    ''' <summary>
    ''' Merges bursts of requests: while a frame is pending, further requests are dropped until
    ''' OnPaint clears the flag. If at least 16 ms have passed since the last paint it invalidates
    ''' now. Otherwise it posts the invalidate through the message queue, where it runs only if the
    ''' frame is still pending.
    ''' </summary>
    Private Sub RequestInteractionFrame()
        If pendingInteractionFrame Then
            Return
        End If

        pendingInteractionFrame = True

        If frameTimer.ElapsedMilliseconds >= 16 Then
            Invalidate()
            Return
        End If

        BeginInvoke(New MethodInvoker(Sub()
                                          If pendingInteractionFrame Then
                                              Invalidate()
                                          End If
                                      End Sub))
    End Sub

    Private Sub InteractionTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping inside the handler makes the timer fire once per wheel burst.
        interactionTimer.Stop()
        interactionMode = False
        Invalidate()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            interactionTimer.Dispose()

            If renderBitmap IsNot Nothing Then
                renderBitmap.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Model-space vertex with radius at most 1. The colour index is already resolved for the
    ''' active palette.
    ''' </summary>
    Private Structure ModelPoint
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public ReadOnly NormalizedValue As Double
        Public ReadOnly ColorIndex As Integer

        Public Sub New(x As Double, y As Double, z As Double, normalizedValue As Double, colorIndex As Integer)
            Me.X = x
            Me.Y = y
            Me.Z = z
            Me.NormalizedValue = normalizedValue
            Me.ColorIndex = colorIndex
        End Sub
    End Structure

    ''' <summary>
    ''' Screen position plus the rotated Z used as depth, where larger is nearer.
    ''' </summary>
    Private Structure ProjectedPoint
        Public ReadOnly Location As PointF
        Public ReadOnly Depth As Double
        Public ReadOnly NormalizedValue As Double
        Public ReadOnly ColorIndex As Integer

        Public Sub New(x As Single, y As Single, depth As Double, normalizedValue As Double, colorIndex As Integer)
            Me.Location = New PointF(x, y)
            Me.Depth = depth
            Me.NormalizedValue = normalizedValue
            Me.ColorIndex = colorIndex
        End Sub
    End Structure

    ''' <summary>
    ''' Three indices into modelPoints, which match the projected array index for index. The colour
    ''' index is clamped to 0..255.
    ''' </summary>
    Private Structure Face
        Public ReadOnly A As Integer
        Public ReadOnly B As Integer
        Public ReadOnly C As Integer
        Public ReadOnly ColorIndex As Integer

        Public Sub New(a As Integer, b As Integer, c As Integer, colorIndex As Integer)
            Me.A = a
            Me.B = b
            Me.C = c
            Me.ColorIndex = Math.Max(0, Math.Min(255, colorIndex))
        End Sub
    End Structure

    ''' <summary>
    ''' Pairs a face with a depth value.
    ''' </summary>
    Private Structure RenderFace
        Public ReadOnly Face As Face
        Public ReadOnly Depth As Double

        Public Sub New(face As Face, depth As Double)
            Me.Face = face
            Me.Depth = depth
        End Sub
    End Structure
End Class
