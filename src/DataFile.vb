''' <summary>
''' Loads one antenna pattern measurement file into a list of points (phi, theta, a drawing value,
''' and optional co- and cross-polar metric values), then derives pattern figures and per-region
''' power ratios from those points. Load picks a reader by extension: plain text tables (including a
''' far-field table that is resampled onto a regular grid), .3drp text, or a line-based JSON layout.
''' A legacy text file can have its co or cross values overwritten from a companion file.
''' CalculateMetrics then fills the Calculated* properties and the angular region dictionary, and
''' FinalizeValues rescales only Value for drawing. Region metrics need CalculatedVbw, so they must
''' run after the beamwidths; RecalculateAngularRegionMetrics reruns them alone under a lock on the
''' instance.
''' </summary>
<System.ComponentModel.DesignerCategory("Code")> Public Class DataFile

    Public Property FilePath As String
    Public Property Description As String
    Public Property Gain As String
    ''' <summary>
    ''' Peak of Value as read, recorded by FinalizeValues just before it rescales Value; it stays 0
    ''' when finalizing is skipped or no points were loaded.
    ''' </summary>
    Public Property OriginalMaximumValue As Double
    ''' <summary>
    ''' Each Calculated* value stays Nothing when its calculation finds too little data, for example
    ''' CalculatedCpd0 needs a point at phi 0 that carries both co and cross values.
    ''' </summary>
    Public Property CalculatedGain As Double?
    Public Property CalculatedDirectivity As Double?
    Public Property CalculatedRfEfficiency As Double?
    Public Property CalculatedLoss As Double?
    Public Property CalculatedHbw As Double?
    Public Property CalculatedVbw As Double?
    Public Property CalculatedEd As Double?
    Public Property CalculatedFsu As Double?
    Public Property CalculatedCpd0 As Double?
    Public Property CalculatedFbr As Double?
    ''' <summary>
    ''' Half of this angle becomes the phi half width of regions typeA, typeB and typeE. Load and
    ''' RecalculateAngularRegionMetrics clamp it to 0..360, so 400 is stored as 360.
    ''' </summary>
    Public Property AngularRegionNominalSectorPhi As Double = 120.0
    ''' <summary>
    ''' Set by the .3drp and JSON readers; the far-field table reader sets the flag below instead,
    ''' and legacy text sets neither.
    ''' </summary>
    Public Property UseSparseGridRendering As Boolean
    Public Property UseFullThetaHalfPhiRendering As Boolean
    ''' <summary>
    ''' Keys are typeA to typeE and match without regard to case. The dictionary is cleared before
    ''' each calculation, so it stays empty when the peak cuts give no beamwidths.
    ''' </summary>
    Public ReadOnly Property AngularRegionMetricsByType As New Dictionary(Of String, AngularRegionMetrics)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Counts non-blank lines or JSON rows that could not be turned into a point; rows in a
    ''' companion file are never counted.
    ''' </summary>
    Public Property InvalidLineCount As Integer
    ''' <summary>
    ''' Loaders append to this list, the metric routines only read it, and FinalizeValues rewrites
    ''' each point's Value in place.
    ''' </summary>
    Public ReadOnly Property Points As New List(Of MeasurementPoint)

    Public ReadOnly Property FileName As String
        Get
            Return IO.Path.GetFileName(FilePath)
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' The count is formatted with group separators for the current culture, e.g. 65160 points
        ' shows as 65,160.
        Return $"{FileName} ({Points.Count:N0} 条)"
    End Function

    Public Shared Function Load(filePath As String,
                                Optional companionFilePath As String = Nothing,
                                Optional finalizeForDrawing As Boolean = True,
                                Optional nominalSectorPhi As Double = 120.0) As DataFile
        ' The nominal sector is clamped before any metric runs, e.g. -10 becomes 0 and 400 becomes
        ' 360.
        Dim result As DataFile = New DataFile With {
            .FilePath = filePath,
            .AngularRegionNominalSectorPhi = Clamp(nominalSectorPhi, 0.0, 360.0)
        }
        ' 65160 is 181 phi rows (-90 to 90) times 360 theta columns, the grid the far-field
        ' interpolation always produces; other formats grow the list beyond it when needed.
        result.Points.Capacity = 65160
        ' The extension is compared in lower case, so ".JSON" and ".3DRP" match too; any other
        ' extension, or none, goes to the legacy text reader.
        Select Case IO.Path.GetExtension(filePath).ToLowerInvariant()
            Case ".3drp"
                Load3drp(result)
            Case ".json"
                LoadJson(result)
            Case Else
                LoadLegacyTxt(result)
                ' Only the legacy text branch merges a companion file; the parameter is ignored
                ' for .3drp and JSON.
                If Not String.IsNullOrEmpty(companionFilePath) Then LoadLegacyCompanion(result, companionFilePath)
        End Select
        ' The metric routines read only MetricValueCo and MetricValueCr, which FinalizeValues
        ' leaves untouched, so the metrics do not depend on finalizeForDrawing.
        CalculateMetrics(result)
        ' With finalizeForDrawing False, Value keeps the file's own numbers and
        ' OriginalMaximumValue stays 0.
        If finalizeForDrawing Then FinalizeValues(result)
        Return result
    End Function

    Public Sub RecalculateAngularRegionMetrics(nominalSectorPhi As Double)
        ' The export workers recalculate the files shown in the UI too, so each file is its own lock.
        SyncLock Me
            AngularRegionNominalSectorPhi = Clamp(nominalSectorPhi, 0.0, 360.0)
            CalculateAngularRegionMetrics(Me)
        End SyncLock
    End Sub

    Private Shared Sub LoadLegacyTxt(ByVal result As DataFile)
        Using reader As IO.StreamReader = New IO.StreamReader(result.FilePath)
            ' An empty file yields an empty Description, no points and no invalid lines.
            result.Description = If(reader.ReadLine(), String.Empty)

            ' A header holding "Theta", "Phi" and "Abs(Dir" switches to the far-field table
            ' reader, which consumes the rest of the stream.
            If IsFarFieldTableHeader(result.Description) Then
                LoadFarFieldTable(result, reader)
            Else
                ' The second line is kept as text only; nothing numeric is read from it.
                result.Gain = If(reader.ReadLine(), String.Empty)
                reader.ReadLine() 'おそらくnormalizeされた値だと思われる

                Dim line As String = reader.ReadLine()
                Do Until line Is Nothing
                    Dim fields As String() = SplitFields(line)

                    Dim phi As Double, theta As Double, value As Double
                    ' A row needs at least three numeric fields (phi, theta, value); further
                    ' fields are ignored.
                    If fields.Length >= 3 AndAlso TryNumber(fields(0), phi) AndAlso TryNumber(fields(1), theta) AndAlso TryNumber(fields(2), value) Then
                        ' A file whose name ends in "_CR" fills only MetricValueCr and leaves
                        ' MetricValueCo Nothing, so its points are skipped by every metric unless
                        ' a companion file supplies co values.
                        result.Points.Add(New MeasurementPoint With {
                            .Phi = TransformLegacyPhi(phi),
                            .Theta = theta,
                            .Value = value,
                            .MetricValueCo = If(IsCrFile(result.FilePath), CType(Nothing, Double?), value),
                            .MetricValueCr = If(IsCrFile(result.FilePath), value, CType(Nothing, Double?))
                        })
                    ElseIf Not String.IsNullOrWhiteSpace(line) Then
                        ' Blank or whitespace-only lines are skipped without being counted.
                        result.InvalidLineCount += 1
                    End If

                    line = reader.ReadLine()
                Loop
            End If
        End Using
    End Sub

    Private Shared Function IsFarFieldTableHeader(header As String) As Boolean
        Return header IsNot Nothing AndAlso
            header.IndexOf("Theta", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            header.IndexOf("Phi", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            header.IndexOf("Abs(Dir", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Shared Sub LoadFarFieldTable(ByVal result As DataFile, ByVal reader As IO.StreamReader)
        ' The gain text is a fixed label here; the table carries no separate gain line.
        result.Gain = "Abs(Dir.)"
        result.UseFullThetaHalfPhiRendering = True
        reader.ReadLine() 'important ascii character note... don't want to deal with it and ignore...

        ' Values are keyed by FarFieldKey on whole degrees; a repeated coordinate overwrites the
        ' earlier value, while the sets record which theta and phi columns exist.
        Dim sourceValues As New Dictionary(Of Integer, Double)
        Dim thetaSamples As New HashSet(Of Integer)
        Dim phiSamples As New HashSet(Of Integer)
        Dim line As String = reader.ReadLine()
        Do Until line Is Nothing
            Dim fields As String() = SplitFields(line)
            Dim thetaFullRaw As Double, phiHalfRaw As Double, gain As Double
            If fields.Length >= 3 AndAlso
               TryNumber(fields(0), thetaFullRaw) AndAlso
               TryNumber(fields(1), phiHalfRaw) AndAlso
               TryNumber(fields(2), gain) Then
                ' Theta is shifted by 180 and wrapped into 0..360 before rounding, e.g. -180
                ' becomes 0, 0 becomes 180 and 90 becomes 270.
                Dim thetaFullDeg As Integer = CInt(NormalizePhi(thetaFullRaw + 180.0))
                ' Phi is clamped to ±90 before rounding, so a value such as 95 is stored as 90.
                Dim phiHalfDeg As Integer = CInt(Math.Max(-90.0, Math.Min(90.0, phiHalfRaw)))
                sourceValues(FarFieldKey(thetaFullDeg, phiHalfDeg)) = gain
                thetaSamples.Add(thetaFullDeg)
                phiSamples.Add(phiHalfDeg)
            ElseIf Not String.IsNullOrWhiteSpace(line) Then
                result.InvalidLineCount += 1
            End If
            line = reader.ReadLine()
        Loop

        ' Both sample lists are sorted ascending because the bound searches walk them in order and
        ' rely on neighbouring entries.
        AddInterpolatedFullThetaHalfPhiPoints(result, sourceValues, thetaSamples.OrderBy(Function(sample) sample).ToArray(), phiSamples.OrderBy(Function(sample) sample).ToArray())
    End Sub

    '先面向azimuth=0的range create
    Private Shared Sub AddInterpolatedFullThetaHalfPhiPoints(ByVal result As DataFile,
                                                             ByVal sourceValues As Dictionary(Of Integer, Double),
                                                             ByVal thetaSamples As Integer(),
                                                             ByVal phiSamples As Integer())
        ' With no parsed rows no grid is built, leaving the file with zero points.
        If sourceValues.Count = 0 OrElse thetaSamples.Length = 0 OrElse phiSamples.Length = 0 Then
            Exit Sub
        End If

        Dim phiHalf As Integer
        ' The output grid is fixed at 181 phi rows by 360 theta columns, whatever the spacing of
        ' the source samples.
        For phiHalf = -90 To 90
            Dim thetaRaw As Integer
            For thetaRaw = 0 To 359
                Dim sourceThetaFull As Double, sourcePhiHalf As Double
                ' Each output cell, at theta -180..179, is rotated to the source direction it
                ' should show before any lookup.
                MapForwardFacingFarFieldCoordinate(thetaRaw - 180.0, phiHalf, sourceThetaFull, sourcePhiHalf)

                Dim lowerPhiHalf As Integer, upperPhiHalf As Integer, phiFraction As Double
                ' Phi is bounded linearly because it does not wrap; theta below uses circular
                ' bounds because 0 and 359 are neighbours.
                LinearInterpolationBounds(phiSamples, sourcePhiHalf, lowerPhiHalf, upperPhiHalf, phiFraction)
                Dim lowerThetaFull As Integer, upperThetaFull As Integer, thetaFraction As Double
                CircularInterpolationBounds(thetaSamples, sourceThetaFull, lowerThetaFull, upperThetaFull, thetaFraction)
                Dim gain As Double = InterpolateFarFieldValue(sourceValues, lowerPhiHalf, upperPhiHalf, lowerThetaFull, upperThetaFull, phiFraction, thetaFraction)
                ' MetricValueCr is left Nothing, so the metrics for this format use the co value
                ' alone and CalculatedCpd0 stays Nothing.
                result.Points.Add(New MeasurementPoint With {
                    .Phi = phiHalf,
                    .Theta = thetaRaw - 180,
                    .Value = gain,
                    .MetricValueCo = gain
                })
            Next
        Next
    End Sub
    '中心をTHETA 90 PHI 0にする時のTHETA PHIのペア
    Private Shared Sub MapForwardFacingFarFieldCoordinate(ByVal targetThetaDegrees As Double,
                                                          ByVal targetPhiHalfDegrees As Double,
                                                          ByRef sourceThetaFull As Double,
                                                          ByRef sourcePhiHalf As Double)
        ' The target angles are turned into a unit vector with azimuth measured from phi -90, so
        ' phi half 0 points along the z axis.
        Dim thetaRadians As Double = targetThetaDegrees * Math.PI / 180.0
        Dim azimuthRadians As Double = (targetPhiHalfDegrees + 90.0) * Math.PI / 180.0
        Dim sinTheta As Double = Math.Sin(thetaRadians)
        Dim targetX As Double = sinTheta * Math.Cos(azimuthRadians)
        Dim targetY As Double = Math.Cos(thetaRadians)
        Dim targetZ As Double = sinTheta * Math.Sin(azimuthRadians)
        ' The source axes are a fixed rotation of the target axes; e.g. target theta 0, phi 0
        ' gives (0, 1, 0), which becomes source (-1, 0, 0).
        Dim sourceX As Double = -targetY
        Dim sourceY As Double = targetZ
        Dim sourceZ As Double = -targetX
        ' Continuing the example, source (-1, 0, 0) comes back as theta full 270 and phi half 90.
        Call DirectionToFullThetaHalfPhi(sourceX, sourceY, sourceZ, sourceThetaFull, sourcePhiHalf)
    End Sub
    '元データへ問い合わせのためTHETA FULL PHI HALFを計算
    Private Shared Sub DirectionToFullThetaHalfPhi(ByVal x As Double,
                                                   ByVal y As Double,
                                                   ByVal z As Double,
                                                   ByRef thetaFull As Double,
                                                   ByRef phiHalf As Double)
        ' Length in the x-z plane, later used as the signed sine side of the polar angle.
        Dim horizontalLength As Double = Math.Sqrt(x * x + z * z)
        Dim azimuth As Double = Math.Atan2(z, x) * 180.0 / Math.PI
        Dim theta As Double
        ' Azimuths below zero are folded into 0..180 and the polar side is flipped, keeping phi in
        ' the half range; e.g. (0, 0, 1) maps to theta 270, phi 0, while (0, 0, -1) maps to theta
        ' 90, phi 0.
        If azimuth < 0.0 Then
            azimuth += 180.0
            theta = -horizontalLength
        Else
            theta = horizontalLength
        End If
        ' Atan2 of the signed horizontal length against y gives a polar angle in -180..180 that
        ' distinguishes the two sides.
        Dim thetaFullFromZero As Double = Math.Atan2(theta, y) * 180.0 / Math.PI

        ' The same 180 shift as when reading the table is applied, so the result lands in the key
        ' space of the source values.
        thetaFull = NormalizePhi(thetaFullFromZero + 180.0)
        phiHalf = Math.Max(-90.0, Math.Min(90.0, azimuth - 90.0))
    End Sub
    '色計算方法
    Private Shared Function InterpolateFarFieldValue(ByVal sourceValues As Dictionary(Of Integer, Double),
                                                     ByVal lowerPhiHalf As Integer,
                                                     ByVal upperPhiHalf As Integer,
                                                     ByVal lowerThetaFull As Integer,
                                                     ByVal upperThetaFull As Integer,
                                                     ByVal phiFraction As Double,
                                                     ByVal thetaFraction As Double) As Double
        Dim value00 As Double = FarFieldValue(sourceValues, lowerThetaFull, lowerPhiHalf)
        Dim value01 As Double = FarFieldValue(sourceValues, lowerThetaFull, upperPhiHalf)
        Dim value10 As Double = FarFieldValue(sourceValues, upperThetaFull, lowerPhiHalf)
        Dim value11 As Double = FarFieldValue(sourceValues, upperThetaFull, upperPhiHalf)
        ' Bilinear mix, first along phi at each theta bound, then along theta; e.g. corners 10,
        ' 20, 30, 40 with phi fraction 0.25 and theta fraction 0.5 give 12.5, 32.5 and finally
        ' 22.5.
        Dim lowerThetaValue As Double = value00 + (value01 - value00) * phiFraction
        Dim upperThetaValue As Double = value10 + (value11 - value10) * phiFraction

        Return lowerThetaValue + (upperThetaValue - lowerThetaValue) * thetaFraction
    End Function
    '360 splitting case
    Private Shared Sub CircularInterpolationBounds(ByVal samples As Integer(),
                                                  ByVal angle As Double,
                                                  ByRef lower As Integer,
                                                  ByRef upper As Integer,
                                                  ByRef fraction As Double)
        Dim index As Integer
        For index = 0 To samples.Length - 1
            Dim rangeStart As Integer = samples(index)
            ' Each sorted sample is paired with the next one, and the last wraps to the first so
            ' the span across 0 degrees is covered.
            Dim rangeEnd As Integer = samples((index + 1) Mod samples.Length)
            Dim rangeLength As Integer = (rangeEnd - rangeStart + 360) Mod 360
            ' A zero length happens with a single sample, which then spans the whole circle and
            ' returns itself as both bounds.
            If rangeLength = 0 Then rangeLength = 360
            ' Offset of the angle from the span start, wrapped into 0..360; e.g. samples 0, 5,
            ' ..., 355 and angle 357 match the span 355→0 of length 5 with fraction 0.4.
            Dim relativeAngle As Double = (angle - rangeStart + 360.0) Mod 360.0

            If relativeAngle <= rangeLength Then
                lower = rangeStart
                upper = rangeEnd
                fraction = relativeAngle / rangeLength
                Exit Sub
            End If
        Next

        ' Reached only when no span contains the angle; the first sample is then used with no
        ' blending.
        lower = samples(0)
        upper = samples(0)
        fraction = 0.0
    End Sub

    Private Shared Sub LinearInterpolationBounds(ByVal samples As Integer(),
                                                 ByVal angle As Double,
                                                 ByRef lower As Integer,
                                                 ByRef upper As Integer,
                                                 ByRef fraction As Double)
        ' Angles at or below the first sample clamp to it with fraction 0; angles above the last
        ' clamp at the end below.
        If angle <= samples(0) Then
            lower = samples(0)
            upper = samples(0)
            fraction = 0.0
            Exit Sub
        End If

        Dim index As Integer
        For index = 0 To samples.Length - 2
            ' First sample at or above the angle closes the span; e.g. samples -90, -85, ... and
            ' angle -87 give -90 and -85 with fraction 0.6.
            If angle <= samples(index + 1) Then
                lower = samples(index)
                upper = samples(index + 1)
                fraction = If(upper = lower, 0.0, (angle - lower) / (upper - lower))
                Exit Sub
            End If
        Next

        lower = samples(samples.Length - 1)
        upper = lower
        fraction = 0.0
    End Sub
    '存在しない場所を0として返す
    Private Shared Function FarFieldValue(ByVal sourceValues As Dictionary(Of Integer, Double),
                                          ByVal thetaFull As Integer,
                                          ByVal phiHalf As Integer) As Double
        Dim value As Double
        If sourceValues.TryGetValue(FarFieldKey(thetaFull, phiHalf), value) Then Return value

        ' On a miss the coordinate is rounded to the nearest multiple of 5 and tried again, e.g.
        ' theta 123, phi 47 becomes 125, 45; a theta that rounds to 360 wraps to 0.
        Dim sourceThetaFull As Integer = (CInt(thetaFull / 5.0) * 5) Mod 360
        Dim sourcePhiHalf As Integer = Math.Max(-90, Math.Min(90, CInt(phiHalf / 5.0) * 5))
        If sourceValues.TryGetValue(FarFieldKey(sourceThetaFull, sourcePhiHalf), value) Then Return value
        Return 0.0
    End Function

    Private Shared Function FarFieldKey(ByVal thetaFull As Integer, ByVal phiHalf As Integer) As Integer
        ' Theta is wrapped into 0..359 and phi clamped to ±90, then packed as theta × 1000 + phi +
        ' 90; e.g. theta 45, phi -30 gives 45060. The phi part stays below 1000, so keys never
        ' collide.
        Return ((thetaFull Mod 360 + 360) Mod 360) * 1000 + Math.Max(-90, Math.Min(90, phiHalf)) + 90
    End Function

    Private Shared Sub Load3drp(ByVal result As DataFile)
        ' Rows are read until end of file; each one needs the gain already read from an earlier
        ' "Gain:" line, and the gain is 0 until such a line appears.
        result.UseSparseGridRendering = True
        Using reader As IO.StreamReader = New IO.StreamReader(result.FilePath)
            Dim line As String = reader.ReadLine()
            Dim dataStarted As Boolean
            Dim gain As Double
            Do Until line Is Nothing

                If line.StartsWith("Antenna Model:", System.StringComparison.OrdinalIgnoreCase) Then
                    ' Everything after the first colon, trimmed, becomes the description.
                    result.Description = ValueAfterColon(line)

                ElseIf line.StartsWith("Gain:", System.StringComparison.OrdinalIgnoreCase) Then
                    Dim fields As String() = SplitFields(ValueAfterColon(line))
                    ' Only the first field after the colon is parsed, so trailing units are
                    ' ignored; a field that does not parse sets the gain to 0.
                    If fields.Length > 0 Then Call TryNumber(fields(0), gain)
                    result.Gain = gain.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ElseIf line.StartsWith("Theta(deg)", System.StringComparison.OrdinalIgnoreCase) Then
                    ' Lines before this column header are never read as data, even if they look
                    ' numeric.
                    dataStarted = True

                ElseIf dataStarted AndAlso Not String.IsNullOrWhiteSpace(line) Then
                    Dim fields As String() = SplitFields(line)
                    Dim theta As Double, phi As Double, attenuation As Double, crossAttenuation As Double

                    If fields.Length >= 3 AndAlso
                       TryNumber(fields(0), theta) AndAlso
                       TryNumber(fields(1), phi) AndAlso
                       TryNumber(fields(2), attenuation) Then
                        ' A fourth numeric field is taken as the cross attenuation; without it the
                        ' point has no cross value.
                        Dim hasCross As Boolean = fields.Length >= 4 AndAlso TryNumber(fields(3), crossAttenuation)
                        Call AddBastaPoint(result, theta, phi, attenuation, gain, If(hasCross, crossAttenuation, CType(Nothing, Double?)))

                    Else
                        ' Data rows with fewer than three numeric fields are counted here.
                        result.InvalidLineCount += 1
                    End If
                End If

                line = reader.ReadLine()
            Loop
        End Using
    End Sub

    Private Shared Sub LoadJson(ByVal result As DataFile)
        ' The reader scans line by line instead of parsing JSON, so it relies on each key, each
        ' row-structure name and each number sitting on a line of its own.
        result.UseSparseGridRendering = True
        Using reader As IO.StreamReader = New IO.StreamReader(result.FilePath)
            Dim gain As Double
            Dim gainSectionStarted As Boolean
            Dim rowStructureSectionStarted As Boolean
            Dim dataSetStarted As Boolean
            Dim thetaSampling As Double() = Nothing
            Dim phiSampling As Double() = Nothing
            Dim rowStructure As New List(Of String)
            Dim currentRow As New List(Of Double)(4)
            Dim rowIndex As Integer
            Dim number As Double
            Dim line As String = reader.ReadLine()
            Do Until line Is Nothing
                Dim trimmedLine As String = line.Trim()

                ' Before "Data_Set" the lines are matched as header keys; after it every line is
                ' either a number, a row end or ignored.
                If Not dataSetStarted Then
                    If rowStructureSectionStarted Then
                        ' A line starting with "]" ends the row-structure list; each line before
                        ' it is one column name.
                        If trimmedLine.StartsWith("]", System.StringComparison.Ordinal) Then
                            rowStructureSectionStarted = False
                        Else
                            Dim value As String = JsonArrayStringValue(trimmedLine)
                            If Not String.IsNullOrEmpty(value) Then rowStructure.Add(value)
                        End If
                    ElseIf trimmedLine.StartsWith("""Antenna_Model""", System.StringComparison.Ordinal) Then
                        result.Description = JsonStringValue(trimmedLine)
                    ElseIf trimmedLine.StartsWith("""Gain""", System.StringComparison.Ordinal) Then
                        gainSectionStarted = True
                    ElseIf gainSectionStarted AndAlso trimmedLine.StartsWith("""value""", System.StringComparison.Ordinal) Then
                        gain = FirstNumber(trimmedLine)
                        result.Gain = gain.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        gainSectionStarted = False
                    ElseIf trimmedLine.StartsWith("""Theta_Sampling""", System.StringComparison.Ordinal) Then
                        ' The sampling arrays are read as start, step and end when rows carry no
                        ' coordinates.
                        thetaSampling = NumbersInLine(trimmedLine)
                    ElseIf trimmedLine.StartsWith("""Phi_Sampling""", System.StringComparison.Ordinal) Then
                        phiSampling = NumbersInLine(trimmedLine)
                    ElseIf trimmedLine.StartsWith("""Data_Set_Row_Structure""", System.StringComparison.Ordinal) Then
                        rowStructureSectionStarted = True
                    ElseIf trimmedLine.StartsWith("""Data_Set""", System.StringComparison.Ordinal) Then
                        dataSetStarted = True
                    End If

                ElseIf TryJsonNumberLine(trimmedLine, number) Then
                    currentRow.Add(number)

                ElseIf trimmedLine.StartsWith("]", System.StringComparison.Ordinal) AndAlso currentRow.Count > 0 Then
                    Call AddJsonRow(result, currentRow, rowIndex, thetaSampling, phiSampling, rowStructure, gain)
                    currentRow.Clear()
                    ' The row index advances even for rows AddJsonRow rejects, so later rows keep
                    ' their grid position.
                    rowIndex += 1
                End If

                line = reader.ReadLine()
            Loop
        End Using
    End Sub

    Private Shared Sub AddJsonRow(ByVal result As DataFile,
                                  ByVal row As List(Of Double),
                                  ByVal rowIndex As Integer,
                                  ByVal thetaSampling As Double(),
                                  ByVal phiSampling As Double(),
                                  ByVal rowStructure As List(Of String),
                                  ByVal gainValue As Double)
        ' Column names are matched without regard to case; a missing name gives -1.
        Dim thetaIndex As Integer = RowFieldIndex(rowStructure, "Theta")
        Dim phiIndex As Integer = RowFieldIndex(rowStructure, "Phi")
        ' Alternative names are tried in order, so "MagAttenuationCo" wins over "MagAttenuation"
        ' when both are listed.
        Dim coIndex As Integer = RowFieldIndex(rowStructure, "MagAttenuationCo", "MagAttenuation")
        Dim crIndex As Integer = RowFieldIndex(rowStructure, "MagAttenuationCr", "CrossMagAttenuation", "CrossMagAttenuation(dB)")

        ' Without a row structure the columns are assumed by position: theta, phi, co, cross when
        ' the sampling arrays are missing, or else co then cross with positions taken from the
        ' sampling.
        If rowStructure.Count = 0 Then
            If row.Count >= 4 AndAlso (thetaSampling Is Nothing OrElse phiSampling Is Nothing) Then
                thetaIndex = 0
                phiIndex = 1
                coIndex = 2
                crIndex = 3
            ElseIf row.Count >= 2 Then
                coIndex = 0
                crIndex = 1
            End If
        End If

        ' Rows with no co column cannot yield a point and are counted as invalid.
        If coIndex < 0 OrElse coIndex >= row.Count Then
            result.InvalidLineCount += 1

            Exit Sub
        End If

        Dim theta As Double, phi As Double
        ' Coordinates found in the row itself take priority over the sampling arrays.
        If thetaIndex >= 0 AndAlso thetaIndex < row.Count AndAlso
           phiIndex >= 0 AndAlso phiIndex < row.Count Then
            theta = row(thetaIndex)
            phi = row(phiIndex)
        ElseIf thetaSampling IsNot Nothing AndAlso phiSampling IsNot Nothing AndAlso
               thetaSampling.Length >= 3 AndAlso phiSampling.Length >= 3 Then
            ' Phi varies fastest; e.g. phi sampling 0, 5, 355 gives 72 phi values, so row 150 has
            ' theta index 2 and phi index 6, i.e. phi 30.
            Dim phiCount As Integer = CInt((phiSampling(2) - phiSampling(0)) / phiSampling(1)) + 1
            Dim thetaIndexForRow As Integer = rowIndex \ phiCount
            Dim phiIndexForRow As Integer = rowIndex Mod phiCount

            theta = thetaSampling(0) + thetaIndexForRow * thetaSampling(1)
            phi = phiSampling(0) + phiIndexForRow * phiSampling(1)
        Else
            ' Rows with neither coordinate columns nor start, step and end for both angles are
            ' counted as invalid.
            result.InvalidLineCount += 1
            Exit Sub
        End If

        Dim crossAttenuation As Double?
        If crIndex >= 0 AndAlso crIndex < row.Count Then
            crossAttenuation = row(crIndex)
        End If

        ' A missing cross column leaves crossAttenuation Nothing, so the point has no cross value.
        Call AddBastaPoint(result, theta, phi, row(coIndex), gainValue, crossAttenuation)
    End Sub

    Private Shared Sub AddBastaPoint(ByVal result As DataFile,
                                     theta As Double,
                                     phi As Double,
                                     ByVal attenuation As Double,
                                     ByVal gainValue As Double,
                                     Optional ByVal crossAttenuation As Double? = Nothing)
        ' Values are attenuations below the gain, e.g. gain 17 and attenuation 3 give 14; theta is
        ' stored 90 higher, so file theta 0 becomes 90.
        Dim coValue As Double = gainValue - attenuation
        result.Points.Add(New MeasurementPoint With {
            .Phi = phi,
            .Theta = theta + 90,
            .Value = coValue,
            .MetricValueCo = coValue,
            .MetricValueCr = If(Not crossAttenuation.HasValue, CType(Nothing, Double?), gainValue - crossAttenuation.Value)
        })
    End Sub

    Private Shared Sub LoadLegacyCompanion(result As DataFile, companionFilePath As String)
        ' The companion's own name decides whether it fills the cross or the co slot; a co
        ' companion overwrites the co values read from the main file.
        Dim isCr As Boolean = IsCrFile(companionFilePath)

        ' Points are indexed by their text coordinate key; ToDictionary throws if the main file
        ' holds the same phi and theta twice.
        Dim points As Dictionary(Of String, MeasurementPoint) = result.Points.ToDictionary(Function(point As MeasurementPoint) CoordinateKey(point.Phi, point.Theta))
        Using reader As New IO.StreamReader(companionFilePath)
            ' The three header lines are skipped unread, the same layout as the main legacy file.
            Call reader.ReadLine()
            Call reader.ReadLine()
            Call reader.ReadLine()
            Dim line As String = reader.ReadLine()
            Do Until line Is Nothing
                Dim parts As String() = SplitFields(line)
                Dim phi As Double, theta As Double, attenuation As Double
                If parts.Length >= 3 AndAlso TryNumber(parts(0), phi) AndAlso TryNumber(parts(1), theta) AndAlso TryNumber(parts(2), attenuation) Then
                    Dim point As MeasurementPoint = Nothing
                    ' Companion phi goes through the same transform as the main file so the keys
                    ' match; rows with no matching point are dropped without counting.
                    If points.TryGetValue(CoordinateKey(TransformLegacyPhi(phi), theta), point) Then
                        If isCr Then
                            point.MetricValueCr = attenuation
                        Else
                            point.MetricValueCo = attenuation
                        End If
                    End If
                End If
                line = reader.ReadLine()
            Loop
        End Using
    End Sub

    Private Shared Sub CalculateMetrics(result As DataFile)
        Dim calculatedGain As Double? = Nothing
        Dim maximumPower As Double = 0.0
        Dim integratedPhysicalPower As Double = 0.0
        ' Each point is treated as one 1° by 1° cell of the sphere for the integration below.
        Dim angularIntervalRadians As Double = Math.PI / 180.0

        For Each point In result.Points
            If Not point.MetricValueCo.HasValue Then Continue For

            ' Co and cross dB values are converted to linear power and summed, so a point with co
            ' 0 dB and cross 0 dB totals 2.
            Dim totalPower As Double = 10.0 ^ (point.MetricValueCo.Value / 10.0)
            If point.MetricValueCr.HasValue Then totalPower += 10.0 ^ (point.MetricValueCr.Value / 10.0)
            maximumPower = Math.Max(maximumPower, totalPower)

            Dim thetaRadians As Double = point.Theta * Math.PI / 180.0
            ' Solid-angle weight sin θ·dθ·dφ; Abs keeps the weight positive for the negative
            ' thetas of the far-field grid.
            integratedPhysicalPower += Math.Abs(Math.Sin(thetaRadians) * angularIntervalRadians * angularIntervalRadians) * totalPower

            Dim normalizedGainDb As Double = 10.0 * Math.Log10(totalPower)

            ' The gain is the highest total power in dB, the same as 10·log10 of maximumPower.
            If Not calculatedGain.HasValue OrElse normalizedGainDb > calculatedGain.Value Then
                calculatedGain = normalizedGainDb
            End If
        Next

        result.CalculatedGain = calculatedGain
        ' These two use only the points, not the gain or directivity computed around them.
        CalculateCpdAtMechanicalBoresight(result)
        CalculateFrontToBackRatio(result)

        If calculatedGain.HasValue AndAlso maximumPower > 0.0 AndAlso integratedPhysicalPower > 0.0 Then
            ' Directivity is peak power times 4π over the integrated power; a uniform pattern over
            ' a full 1° sphere integrates to about 4π and gives about 0 dB.
            Dim directivityDb As Double = 10.0 * Math.Log10(maximumPower * 4.0 * Math.PI / integratedPhysicalPower)
            result.CalculatedDirectivity = directivityDb
            result.CalculatedLoss = directivityDb - calculatedGain.Value
            ' Efficiency is gain over directivity in linear terms; e.g. gain 15 dB and directivity
            ' 16 dB give 1 dB loss and about 79.4 %.
            result.CalculatedRfEfficiency = 10.0 ^ (calculatedGain.Value / 10.0) / 10.0 ^ (directivityDb / 10.0) * 100.0
        End If

        ' Beamwidths must come before the region metrics, which stop when CalculatedVbw is
        ' Nothing.
        CalculateBeamwidths(result)
        CalculateAngularRegionMetrics(result)
    End Sub

    Private Shared Sub CalculateCpdAtMechanicalBoresight(result As DataFile)
        ' The strongest co point only fixes the theta; the ratio itself is taken at phi 0.
        Dim boresightPoint As MeasurementPoint = result.Points.Where(Function(point) point.MetricValueCo.HasValue).OrderByDescending(Function(point) point.MetricValueCo.Value).FirstOrDefault()
        ' The comparison point needs phi 0 after wrapping (so 360 also matches), the same theta as
        ' the strongest point, and both co and cross values.
        Dim boresightPhysicalPoint As MeasurementPoint = If(boresightPoint Is Nothing, Nothing, result.Points.FirstOrDefault(Function(point) NearlyEqual(NormalizePhi(point.Phi), 0.0) AndAlso NearlyEqual(point.Theta, boresightPoint.Theta) AndAlso point.MetricValueCo.HasValue AndAlso point.MetricValueCr.HasValue))
        If boresightPhysicalPoint IsNot Nothing Then
            ' Co minus cross in dB, e.g. 15 and -10 give 25.
            result.CalculatedCpd0 = boresightPhysicalPoint.MetricValueCo.Value - boresightPhysicalPoint.MetricValueCr.Value
        End If
    End Sub

    Private Shared Sub CalculateFrontToBackRatio(result As DataFile)
        Dim poweredPoints = result.Points.
            Where(Function(point) point.MetricValueCo.HasValue).
            Select(Function(point) New With {.Point = point, .Power = TotalMetricPower(point)}).
            Where(Function(point) point.Power > 0.0).
            ToArray()
        If poweredPoints.Length = 0 Then Exit Sub

        ' The main lobe is the point with the highest linear co-plus-cross power over all points.
        Dim mainLobeMaximum = poweredPoints.OrderByDescending(Function(point) point.Power).First()
        Dim mainLobeTheta As Double = mainLobeMaximum.Point.Theta
        ' The back lobe is searched only on the cut at the main lobe's theta.
        Dim mainLobeCutPoints As IEnumerable(Of MeasurementPoint) = result.Points.
            Where(Function(point) NearlyEqual(point.Theta, mainLobeTheta) AndAlso point.MetricValueCo.HasValue)

        Dim mainLobeCutPowers = mainLobeCutPoints.
            Select(Function(point) New With {.Phi = NormalizePhi(point.Phi), .Power = TotalMetricPower(point)}).
            Where(Function(point) point.Power > 0.0).
            ToArray()
        If mainLobeCutPowers.Length = 0 Then Exit Sub

        Dim backLobePhi As Double = NormalizePhi(180.0)
        ' The back lobe is the strongest point within 30° of phi 180 on that cut; with none, the
        ' ratio stays Nothing.
        Dim backLobePower As Double = mainLobeCutPowers.Where(Function(point) CircularDistance(point.Phi, backLobePhi) <= 30.0).Select(Function(point) point.Power).DefaultIfEmpty(0.0).Max()

        If backLobePower > 0.0 Then
            ' Ratio of linear powers in dB, e.g. 100 against 0.1 gives 30.
            result.CalculatedFbr = 10.0 * Math.Log10(mainLobeMaximum.Power / backLobePower)
        End If
    End Sub

    Private Shared Function TotalMetricPower(point As MeasurementPoint) As Double
        If Not point.MetricValueCo.HasValue Then Return 0.0

        Dim power As Double = 10.0 ^ (point.MetricValueCo.Value / 10.0)
        ' The cross value is added only when present, so co-only points give just the co power.
        If point.MetricValueCr.HasValue Then power += 10.0 ^ (point.MetricValueCr.Value / 10.0)
        Return power
    End Function

    Private Shared Function CircularDistance(firstAngle As Double, secondAngle As Double) As Double
        ' Both angles are wrapped first, and the shorter way round is taken, e.g. 350 and 10 are
        ' 20 apart.
        Dim delta As Double = Math.Abs(NormalizePhi(firstAngle) - NormalizePhi(secondAngle))
        Return Math.Min(delta, 360.0 - delta)
    End Function

    Private Shared Sub CalculateBeamwidths(result As DataFile)
        Dim allpoints As MeasurementPoint() = result.Points.Where(Function(point) point.MetricValueCo.HasValue).ToArray()
        If allpoints.Length = 0 Then Exit Sub
        ' The beam peak is chosen by co value alone, unlike the front-to-back ratio, which uses co
        ' plus cross.
        Dim maximumPoint As MeasurementPoint = allpoints.OrderByDescending(Function(point) point.MetricValueCo.Value).First()
        Dim threshold As Double = maximumPoint.MetricValueCo.Value - 3.0

        ' Azimuth cut: points at the peak theta, one value per wrapped phi (the highest when
        ' several share it), sorted by angle.
        Dim azimuthCutPoints As CurvePoint() = allpoints.Where(Function(point) NearlyEqual(point.Theta, maximumPoint.Theta)).GroupBy(Function(point) NormalizePhi(point.Phi)).Select(Function(group) New CurvePoint(group.Key, group.Max(Function(point) point.MetricValueCo.Value))).OrderBy(Function(point) point.Angle).ToArray()
        ' The -3 dB width around the peak in phi, found by walking the circular cut both ways.
        result.CalculatedHbw = CalculateCircularBeamwidth(azimuthCutPoints, NormalizePhi(maximumPoint.Phi), threshold)

        ' Elevation cut: points whose phi equals the peak's phi without wrapping, one value per
        ' theta, sorted by theta.
        Dim elevationCutPoints As CurvePoint() = allpoints.Where(Function(point) NearlyEqual(point.Phi, maximumPoint.Phi)).GroupBy(Function(point) point.Theta).Select(Function(group) New CurvePoint(group.Key, group.Max(Function(point) point.MetricValueCo.Value))).OrderBy(Function(point) point.Angle).ToArray()
        Dim verticalBeamResult As LinearBeamResult = CalculateLinearBeamwidth(elevationCutPoints, maximumPoint.Theta, threshold)
        If verticalBeamResult IsNot Nothing Then
            result.CalculatedVbw = verticalBeamResult.Beamwidth
            ' Elevation offset of the beam centre from theta 90; e.g. crossings at 92.3 and 100.1
            ' give width 7.8 and centre 96.2, so 6.2.
            result.CalculatedEd = verticalBeamResult.CenterAngle - 90.0
        End If

        ' Sidelobe suppression is searched on the same elevation cut from the peak toward smaller
        ' theta.
        result.CalculatedFsu = CalculateFirstUpperSidelobeSuppression(elevationCutPoints, maximumPoint.Theta)
    End Sub

    Private Shared Sub CalculateAngularRegionMetrics(result As DataFile)
        ' Clearing first means a failed calculation leaves no stale values from an earlier sector
        ' angle.
        result.AngularRegionMetricsByType.Clear()
        Dim allpoints As MeasurementPoint() = result.Points.Where(Function(point) point.MetricValueCo.HasValue).ToArray()
        If allpoints.Length = 0 Then Exit Sub
        Dim maximumPoint As MeasurementPoint = allpoints.OrderByDescending(Function(point) point.MetricValueCo.Value).First()
        Dim peakAzimuthCutPoints As CurvePoint() = allpoints.Where(Function(point) NearlyEqual(point.Theta, maximumPoint.Theta)).GroupBy(Function(point) NormalizePhi(point.Phi)).Select(Function(group) New CurvePoint(group.Key, group.Max(Function(point) point.MetricValueCo.Value))).OrderBy(Function(point) point.Angle).ToArray()
        Dim peakElevationCutPoints As CurvePoint() = allpoints.Where(Function(point) NearlyEqual(point.Phi, maximumPoint.Phi)).GroupBy(Function(point) point.Theta).Select(Function(group) New CurvePoint(group.Key, group.Max(Function(point) point.MetricValueCo.Value))).OrderBy(Function(point) point.Angle).ToArray()
        ' The regions use a -10 dB threshold for their widths, while verticalBeamwidth below is
        ' the -3 dB width stored earlier.
        Dim threshold As Double = maximumPoint.MetricValueCo.Value - 10.0
        Dim horizontalBeamwidth As Double? = CalculateCircularBeamwidth(peakAzimuthCutPoints, NormalizePhi(maximumPoint.Phi), threshold)
        Dim verticalBeamResult As LinearBeamResult = CalculateLinearBeamwidth(peakElevationCutPoints, maximumPoint.Theta, threshold)
        ' Every region needs the -3 dB vertical width and both -10 dB widths; if any is missing
        ' the dictionary stays empty.
        If Not (result.CalculatedVbw.HasValue AndAlso horizontalBeamwidth.HasValue AndAlso verticalBeamResult IsNot Nothing) Then Exit Sub
        Dim nominalSectorPhi As Double = result.AngularRegionNominalSectorPhi
        Dim verticalBeamwidth As Double = result.CalculatedVbw.Value
        Dim regionVerticalBeamwidth As Double = verticalBeamResult.Beamwidth

        ' Example with peak theta 96, -3 dB width 8 and sector 120: typeA gets theta1 88, service
        ' theta 92 to 165, and phi ±60.
        CalculateAngularRegionForType(result,
                                      "typeA",
                                      Math.Min(90.0, maximumPoint.Theta - verticalBeamwidth),
                                      maximumPoint.Theta - verticalBeamwidth / 2.0,
                                      165.0,
                                      0.0,
                                      nominalSectorPhi / 2.0)

        CalculateAngularRegionForType(result,
                                      "typeB",
                                      Math.Min(90.0, maximumPoint.Theta - verticalBeamwidth),
                                      maximumPoint.Theta - verticalBeamwidth / 2.0,
                                      maximumPoint.Theta + verticalBeamwidth / 2.0,
                                      0.0,
                                      nominalSectorPhi / 2.0)

        ' typeC spans the peak theta ± the -3 dB width in theta and uses the full -10 dB
        ' horizontal width as its phi half width.
        CalculateAngularRegionForType(result,
                                      "typeC",
                                      0.0,
                                      maximumPoint.Theta - verticalBeamwidth,
                                      maximumPoint.Theta + verticalBeamwidth,
                                      0.0,
                                      horizontalBeamwidth.Value)

        ' typeD is typeC with the -10 dB vertical width in place of the -3 dB one.
        CalculateAngularRegionForType(result,
                                      "typeD",
                                      0.0,
                                      maximumPoint.Theta - regionVerticalBeamwidth,
                                      maximumPoint.Theta + regionVerticalBeamwidth,
                                      0.0,
                                      horizontalBeamwidth.Value)

        CalculateAngularRegionForType(result,
                                      "typeE",
                                      Math.Min(90.0, maximumPoint.Theta - verticalBeamwidth),
                                      maximumPoint.Theta - verticalBeamwidth / 2.0,
                                      maximumPoint.Theta + verticalBeamwidth / 2.0,
                                      0.0,
                                      nominalSectorPhi / 2.0)
    End Sub

    Private Shared Sub CalculateAngularRegionForType(ByVal result As DataFile,
                                                     ByVal typeName As String,
                                                     ByVal theta1 As Double,
                                                     ByVal theta2 As Double,
                                                     ByVal theta3 As Double,
                                                     ByVal servicePhiCenter As Double,
                                                     ByVal servicePhiHalfWidth As Double)
        ' All theta bounds are clamped to 0..180 and the phi half width to 0..180, so bounds
        ' computed past the poles still work.
        theta1 = Clamp(theta1, 0.0, 180.0)
        theta2 = Clamp(theta2, 0.0, 180.0)
        theta3 = Clamp(theta3, 0.0, 180.0)
        servicePhiHalfWidth = Clamp(servicePhiHalfWidth, 0.0, 180.0)

        Dim totalPower As Double, serviceAreaPower As Double, upperAreaPower As Double
        Dim interferencePower As Double, lowerAreaPower As Double
        Dim angularIntervalRadians As Double = Math.PI / 180.0

        Dim point As MeasurementPoint
        For Each point In result.Points
            If Not point.MetricValueCo.HasValue Then Continue For

            ' Same linear-power and sin θ cell weighting as the directivity integral; points with
            ' theta outside 0..180 add to the total but overlap no region.
            Dim weightedPower As Double = TotalMetricPower(point) * Math.Abs(Math.Sin(point.Theta * angularIntervalRadians)) * angularIntervalRadians * angularIntervalRadians
            totalPower += weightedPower

            '1degree cell data, split...
            Dim upperThetaOverlap As Double = LinearCellOverlapFraction(point.Theta, 0.0, theta1, 0.0, 180.0)
            ' Theta bands: upper is 0..theta1, middle theta1..theta3, service theta2..theta3 and
            ' lower theta3..180; a cell may be split across bands by fraction.
            Dim middleThetaOverlap As Double = LinearCellOverlapFraction(point.Theta, theta1, theta3, 0.0, 180.0)
            Dim serviceThetaOverlap As Double = LinearCellOverlapFraction(point.Theta, theta2, theta3, 0.0, 180.0)
            Dim lowerThetaOverlap As Double = LinearCellOverlapFraction(point.Theta, theta3, 180.0, 0.0, 180.0)
            Dim servicePhiOverlap As Double = CircularCellOverlapFraction(point.Phi, servicePhiCenter, servicePhiHalfWidth)

            ' Service is the service theta band intersected with the phi window around the service
            ' centre.
            Dim serviceOverlap As Double = serviceThetaOverlap * servicePhiOverlap

            upperAreaPower += weightedPower * upperThetaOverlap
            serviceAreaPower += weightedPower * serviceOverlap
            ' Interference is the middle band outside the service area, including theta1..theta2;
            ' e.g. a point at theta 90 with theta1 88 and theta2 92 counts wholly as interference.
            interferencePower += weightedPower * Math.Max(0.0, middleThetaOverlap - serviceOverlap)
            lowerAreaPower += weightedPower * lowerThetaOverlap

        Next

        ' With no power no entry is written, so that type is missing from the dictionary.
        If totalPower <= 0.0 Then Exit Sub
        Dim physicalSectorPower As Double = serviceAreaPower + interferencePower
        result.AngularRegionMetricsByType(typeName) = New AngularRegionMetrics With {
            .SectorEfficiency = serviceAreaPower / totalPower * 100.0,
            .SpatialEfficiency = If(Not (physicalSectorPower > 0.0), CType(Nothing, Double?), serviceAreaPower / physicalSectorPower * 100.0),
            .UpperRatio = upperAreaPower / totalPower * 100.0,
            .InterferenceRatio = interferencePower / totalPower * 100.0,
            .LowerRatio = lowerAreaPower / totalPower * 100.0
        }
    End Sub

    Private Shared Function LinearCellOverlapFraction(ByVal center As Double,
                                                      ByVal regionStart As Double,
                                                      ByVal regionEnd As Double,
                                                      ByVal domainStart As Double,
                                                      ByVal domainEnd As Double) As Double
        ' A cell spans ±0.5° around its centre, clipped to the domain, so a point at theta 0
        ' covers only 0..0.5.
        Dim cellStart As Double = Math.Max(domainStart, center - 0.5)
        Dim cellEnd As Double = Math.Min(domainEnd, center + 0.5)
        If cellEnd <= cellStart Then Return 0.0
        ' Overlap divided by the clipped cell width; e.g. a cell at 92 against a region starting
        ' at 92 gives 0.5.
        Return Math.Max(0.0, Math.Min(cellEnd, regionEnd) - Math.Max(cellStart, regionStart)) / (cellEnd - cellStart)
    End Function

    Private Shared Function CircularCellOverlapFraction(ByVal center As Double,
                                                        ByVal regionCenter As Double,
                                                        ByVal regionHalfWidth As Double) As Double
        ' A half width of 180 or more covers the whole circle.
        If regionHalfWidth >= 180.0 Then Return 1.0

        ' The cell centre is expressed relative to the region centre in -180..180.
        Dim relativeCenter As Double = NormalizeSignedAngle(center - regionCenter)
        Dim cellStart As Double = relativeCenter - 0.5
        Dim cellEnd As Double = relativeCenter + 0.5
        Dim overlap As Double

        ' The region is also tested shifted by ±360 so a cell straddling ±180 still counts; e.g.
        ' half width 179.9 and centre 180 give 0.4 + 0.4 = 0.8.
        For wrapOffset As Integer = -360 To 360 Step 360
            overlap += Math.Max(0.0, Math.Min(cellEnd, regionHalfWidth + wrapOffset) - Math.Max(cellStart, -regionHalfWidth + wrapOffset))
        Next

        ' The cell is 1° wide, so the summed overlap is already a fraction; clamping keeps it at
        ' most 1.
        Return Clamp(overlap, 0.0, 1.0)
    End Function

    Private Shared Function NormalizeSignedAngle(ByVal angle As Double) As Double
        Dim normalizedAngle As Double = NormalizePhi(angle)
        ' Angles above 180 become negative, e.g. 270 becomes -90; 180 itself stays 180.
        Return If(normalizedAngle > 180.0, normalizedAngle - 360.0, normalizedAngle)
    End Function

    Private Shared Function Clamp(ByVal value As Double,
                                  ByVal minimum As Double,
                                  ByVal maximum As Double) As Double
        Return Math.Max(minimum, Math.Min(maximum, value))
    End Function

    Private Shared Function CalculateFirstUpperSidelobeSuppression(ByVal curve As CurvePoint(),
                                                                   ByVal peakAngle As Double) As Double?
        ' At least five points and two points before the peak are needed to find a dip followed by
        ' a rise.
        If curve.Length < 5 Then Return Nothing

        Dim peakIndex As Integer = Array.FindIndex(curve, Function(point) NearlyEqual(point.Angle, peakAngle))

        '必要周辺領域かく保できてない
        If peakIndex < 2 Then Return Nothing

        Dim peakValue As Double = curve(peakIndex).Value
        Dim foundFirstSidelobeDip As Boolean = False
        Dim valleyIndex As Integer

        ' The walk runs from the peak toward index 1, so index 0 serves only as a neighbour and is
        ' never chosen itself.
        For valleyIndex = peakIndex - 1 To 1 Step -1
            Dim point As CurvePoint = curve(valleyIndex)
            Dim nextPoint As CurvePoint = curve(valleyIndex + 1)
            Dim previousPoint As CurvePoint = curve(valleyIndex - 1)

            If Not foundFirstSidelobeDip Then
                ' The first local minimum (no higher than both neighbours) marks the null after
                ' the main beam.
                If point.Value <= nextPoint.Value AndAlso point.Value <= previousPoint.Value Then
                    foundFirstSidelobeDip = True
                End If
            ElseIf point.Value >= nextPoint.Value AndAlso point.Value >= previousPoint.Value Then
                Return peakValue - point.Value
            End If
        Next

        Return Nothing
    End Function

    Private Shared Function CalculateCircularBeamwidth(ByVal curve As CurvePoint(),
                                                       ByVal peakAngle As Double,
                                                       ByVal threshold As Double) As Double?
        ' Fewer than three points cannot bound the beam on both sides.
        If curve.Length < 3 Then Return Nothing

        ' Keys are whole degrees. Where steps finer than a degree round several angles to one
        ' key, the angle nearest to it is kept.
        Dim values As Dictionary(Of Integer, Double) = curve.GroupBy(Function(point) CInt(point.Angle)).ToDictionary(Function(group) group.Key, Function(group) group.OrderBy(Function(point) Math.Abs(point.Angle - group.Key)).First().Value)
        ' The peak is rounded to a whole degree and wrapped, e.g. 359.6 becomes 0.
        Dim peakIndex As Integer = CInt(peakAngle) Mod 360
        Dim lowerCrossing As Double? = FindCircularCrossing(values, peakIndex, -1, threshold)
        Dim upperCrossing As Double? = FindCircularCrossing(values, peakIndex, 1, threshold)
        If Not lowerCrossing.HasValue OrElse Not upperCrossing.HasValue Then Return Nothing

        ' The width is the sum of the distances to the crossings on each side, e.g. 1.67 on each
        ' side gives 3.33°.
        Return lowerCrossing.Value + upperCrossing.Value
    End Function

    Private Shared Function FindCircularCrossing(ByVal values As Dictionary(Of Integer, Double),
                                                 ByVal peakIndex As Integer,
                                                 ByVal direction As Integer,
                                                 ByVal threshold As Double) As Double?
        Dim previousValue As Double
        ' Without a value at the peak degree no crossing can be measured.
        If Not values.TryGetValue(peakIndex, previousValue) Then Return Nothing

        Dim stepCount As Integer, previousStep As Integer
        For stepCount = 1 To 360
            ' Adding 3600 keeps the index non-negative before Mod, because Visual Basic's Mod
            ' keeps the sign of the left operand.
            Dim index As Integer = (peakIndex + direction * stepCount + 3600) Mod 360
            Dim value As Double
            ' Missing degrees are skipped, so gaps in the cut are bridged by interpolating between
            ' the last and next present values.
            If Not values.TryGetValue(index, value) Then Continue For
            If value <= threshold Then
                ' E.g. value 9 at step 1 and 6 at step 2 with threshold 7 give 1 + 2/3 ≈ 1.67.
                Return previousStep + (stepCount - previousStep) * InterpolationFraction(previousValue, value, threshold)
            End If
            previousValue = value
            previousStep = stepCount
        Next

        Return Nothing
    End Function

    Private Shared Function CalculateLinearBeamwidth(ByVal curve As CurvePoint(),
                                                     ByVal peakAngle As Double,
                                                     ByVal threshold As Double) As LinearBeamResult

        If curve.Length < 3 Then Return Nothing

        ' The peak theta must appear in the cut within the NearlyEqual tolerance; otherwise no
        ' width is reported.
        Dim peakIndex As Integer = Array.FindIndex(curve, Function(point) NearlyEqual(point.Angle, peakAngle))
        If peakIndex < 0 Then Return Nothing

        Dim lower As Double? = FindLinearCrossing(curve, peakIndex, -1, threshold)
        Dim upper As Double? = FindLinearCrossing(curve, peakIndex, 1, threshold)
        If Not lower.HasValue OrElse Not upper.HasValue Then Return Nothing

        ' Width is the distance between the two crossings and the centre their midpoint.
        Return New LinearBeamResult(upper.Value - lower.Value, (lower.Value + upper.Value) / 2.0)
    End Function

    Private Shared Function FindLinearCrossing(ByVal curve As CurvePoint(),
                                               ByVal peakIndex As Integer,
                                               ByVal direction As Integer,
                                               ByVal threshold As Double) As Double?
        Dim previous As CurvePoint = curve(peakIndex)
        Dim index As Integer = peakIndex + direction

        Do While index >= 0 AndAlso index < curve.Length
            Dim point As CurvePoint = curve(index)
            ' The crossing is interpolated between the last point above the threshold and the
            ' first at or below it; reaching the end of the cut first gives Nothing.
            If point.Value <= threshold Then
                Dim fraction As Double = InterpolationFraction(previous.Value, point.Value, threshold)
                Return previous.Angle + (point.Angle - previous.Angle) * fraction
            End If
            previous = point
            index += direction
        Loop

        Return Nothing
    End Function

    Private Shared Function InterpolationFraction(ByVal fromValue As Double,
                                                  ByVal toValue As Double,
                                                  ByVal threshold As Double) As Double
        Dim valueDelta As Double = toValue - fromValue
        ' Nearly flat steps return 0 instead of dividing by almost zero; otherwise the result is
        ' clamped to 0..1.
        If Math.Abs(valueDelta) < 0.000000001 Then Return 0.0
        Return Math.Max(0.0, Math.Min(1.0, (threshold - fromValue) / valueDelta))
    End Function

    Private Shared Function NearlyEqual(ByVal left As Double, ByVal right As Double) As Boolean
        ' Coordinates computed by arithmetic are matched within one millionth of a degree instead
        ' of exactly.
        Return Math.Abs(left - right) < 0.000001
    End Function

    ''' <summary>
    ''' One sample of a cut: an angle in degrees and a value in dB.
    ''' </summary>
    Private Class CurvePoint

        Public ReadOnly Property Angle As Double
        Public ReadOnly Property Value As Double

        Public Sub New(ByVal angle As Double, ByVal value As Double)
            Me.Angle = angle
            Me.Value = value
        End Sub

    End Class

    ''' <summary>
    ''' Result of a linear cut: width between crossings and their midpoint angle.
    ''' </summary>
    Private Class LinearBeamResult

        Public ReadOnly Property Beamwidth As Double
        Public ReadOnly Property CenterAngle As Double

        Public Sub New(ByVal beamwidth As Double, ByVal centerAngle As Double)
            Me.Beamwidth = beamwidth
            Me.CenterAngle = centerAngle
        End Sub

    End Class

    Private Shared Function NormalizePhi(phi As Double) As Double
        ' Visual Basic's Mod keeps the sign, so 360 is added and Mod applied again; e.g. -30
        ' becomes 330 and 720 becomes 0.
        Return ((phi Mod 360.0) + 360.0) Mod 360.0
    End Function

    Private Shared Function CoordinateKey(phi As Double, theta As Double) As String
        ' Invariant text with up to eight decimals, so 90 and 90.0 give the same key, e.g.
        ' "330|12.5".
        Return phi.ToString("0.########", System.Globalization.CultureInfo.InvariantCulture) & "|" & theta.ToString("0.########", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function IsCrFile(filePath As String) As Boolean
        ' Only the name is checked, without regard to case, e.g. "ant_cr.txt" counts as cross.
        Return IO.Path.GetFileNameWithoutExtension(filePath).EndsWith("_CR", System.StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Sub FinalizeValues(result As DataFile)
        ' Nothing is rescaled for an empty point list, and OriginalMaximumValue then stays 0.
        If result.Points.Count <= 0 Then Exit Sub
        Dim maximumValue As Double = result.Points.Max(Function(point) point.Value)
        result.OriginalMaximumValue = maximumValue
        For Each point As MeasurementPoint In result.Points
            ' The peak is moved to 50 and anything more than 50 below it is clipped to 0; e.g.
            ' with peak 12, 0 becomes 38 and -45 becomes 0.
            point.Value = Math.Max(0.0, point.Value - maximumValue + 50.0)
        Next
    End Sub

    Private Shared Function TransformLegacyPhi(phi As Double) As Double
        ' Phi is mirrored around 90 and wrapped, e.g. 0 becomes 90 and 120 becomes 330.
        Return (90.0 - phi + 360.0) Mod 360.0
    End Function

    Private Shared Function SplitFields(line As String) As String()
        ' Runs of spaces and tabs count as one separator; commas are not separators.
        Return line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Shared Function TryNumber(text As String, ByRef value As Double) As Boolean
        ' Invariant culture makes "." the decimal point on any machine; exponent forms such as
        ' 1e-3 are accepted.
        Return Double.TryParse(text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, value)
    End Function

    Private Shared Function ValueAfterColon(line As String) As String
        Dim index As Integer = line.IndexOf(":"c)
        ' Only the first colon splits, so later colons stay in the value; without a colon the
        ' value is empty.
        If index >= 0 Then Return line.Substring(index + 1).Trim()
        Return String.Empty
    End Function

    Private Shared Function JsonStringValue(line As String) As String
        Dim index As Integer = line.IndexOf(":"c)
        If index < 0 Then Return String.Empty
        ' Text after the first colon with the trailing comma and surrounding quotes removed, e.g.
        ' "Antenna_Model": "X1", gives X1; escape sequences are not decoded.
        Return line.Substring(index + 1).Trim().TrimEnd(","c).Trim(""""c)
    End Function

    Private Shared Function JsonArrayStringValue(line As String) As String
        Dim value As String = line.Trim().TrimEnd(","c)
        ' Entries shorter than two characters, such as a lone bracket, are dropped.
        If value.Length < 2 Then Return String.Empty
        Return value.Trim(""""c)
    End Function

    Private Shared Function RowFieldIndex(rowStructure As List(Of String), ParamArray names As String()) As Integer
        ' Names are tried in the order given, so an earlier name wins even if a later one sits in
        ' an earlier column.
        For Each name In names
            For index = 0 To rowStructure.Count - 1
                If String.Equals(rowStructure(index), name, StringComparison.OrdinalIgnoreCase) Then Return index
            Next
        Next
        Return -1
    End Function

    Private Shared Function NumbersInLine(line As String) As Double()
        ' Only plain decimals with an optional minus sign are matched, so a line with [0, 1, 180]
        ' gives 0, 1 and 180.
        Return Text.RegularExpressions.Regex.Matches(line.Substring(line.IndexOf(":"c) + 1), "-?\d+(?:\.\d+)?").Cast(Of Text.RegularExpressions.Match)().Select(Function(match) Double.Parse(match.Value, System.Globalization.CultureInfo.InvariantCulture)).ToArray()
    End Function

    Private Shared Function FirstNumber(line As String) As Double
        Dim match As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(line.Substring(line.IndexOf(":"c) + 1), "-?\d+(?:\.\d+)?")
        ' A missing gain number throws, and the exception leaves Load without a result.
        If Not match.Success Then Throw New IO.InvalidDataException("JSON 数值格式无效。")
        Return Double.Parse(match.Value, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function TryJsonNumberLine(line As String, ByRef value As Double) As Boolean
        ' The whole line, minus a trailing comma, must be one number, so brackets and keys never
        ' match.
        Return Double.TryParse(line.TrimEnd(","c), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, value)
    End Function

End Class
