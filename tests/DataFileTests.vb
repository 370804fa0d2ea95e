Imports System.Reflection

''' <summary>
''' Checks DataFile.Load on legacy text, far-field tables, .3drp and JSON inputs, then the beam
''' metrics, companion merging, drawing finalisation and nominal-sector clamping that it derives.
''' Each test writes its own input under TempFolder and reads back points or calculated values, so
''' no test depends on another's files. DataFile's private helpers are reached by reflection,
''' through CallBounds for the interpolation bounds and through CallPrivate for the far-field keys
''' and values. This pins down their wrap and clamp rules directly.
''' </summary>
Public Class DataFileTests

    <Fact>
    Public Sub LegacyTextLoadsRowsAndCountsInvalidLines()
        Dim filePath = Path.Combine(TempFolder(), "legacy.txt")
        ' The first three lines are header text, and the first one becomes Description. Of the
        ' remaining lines, the blank one is passed over silently and "not a row" is the only line
        ' counted as invalid.
        File.WriteAllLines(filePath, {"Antenna", "17 dBi", "skipped", "0 90 17", "90 90 14", "", "not a row", "180 90 -3"})

        Dim data = DataFile.Load(filePath)

        Assert.Equal(3, data.Points.Count)
        Assert.Equal(1, data.InvalidLineCount)
        Assert.Equal("Antenna", data.Description)
        ' The rows hold 0, 90 and 180 in their first column. The stored phis 90, 0 and 270 match
        ' 90 minus that column, wrapped into the circle.
        Assert.Equal({90.0, 0.0, 270.0}, data.Points.Select(Function(point) point.Phi))
    End Sub

    <Fact>
    Public Sub FarFieldTableIsResampledToTheFullGrid()
        Dim lines As New List(Of String) From {"Theta [deg.]  Phi [deg.]  Abs(Dir.)[dBi]", "------"}
        ' Theta takes 73 values and phi takes 37. Each value is theta plus a thousandth of phi, so
        ' any resampled point shows which file direction it was read from.
        For theta = -180 To 180 Step 5
            For phi = -90 To 90 Step 5
                lines.Add($"{theta} {phi} {theta + phi / 1000.0}")
            Next
        Next
        Dim filePath = Path.Combine(TempFolder(), "table.txt")
        File.WriteAllLines(filePath, lines)

        Dim data = DataFile.Load(filePath)

        ' Whatever the file's 5-degree spacing, the result has 181 × 360 points and uses the
        ' full-theta, half-phi rendering mode.
        Assert.Equal(181 * 360, data.Points.Count)
        Assert.True(data.UseFullThetaHalfPhiRendering)
        ' Gain is the name of the header's value column, with its unit bracket dropped.
        Assert.Equal("Abs(Dir.)", data.Gain)
        ' Turned to face forward, stored phi 30, theta 45 reads the file's direction theta 52.24, phi 63.43.
        Assert.Equal(52.30219, data.Points.Single(Function(point) point.Phi = 30 AndAlso point.Theta = 45).MetricValueCo.Value, 4)
    End Sub

    <Fact>
    Public Sub ThreeDrpRowsAreRelativeToTheGainAndDrawnOnTheSparseGrid()
        Dim filePath = Path.Combine(TempFolder(), "model.3drp")
        File.WriteAllLines(filePath, {"Antenna Model: AX-1", "Gain: 17.5 dBi", "Theta(deg) Phi(deg) Att(dB) Cross(dB)", "0 -180 2 20", "5 -175 3", "bad row"})

        ' Setting finalizeForDrawing to False keeps the loaded dB values instead of rescaling them
        ' for the view.
        Dim data = DataFile.Load(filePath, finalizeForDrawing:=False)

        Assert.Equal("AX-1", data.Description)
        Assert.Equal("17.5", data.Gain)
        Assert.Equal(1, data.InvalidLineCount)
        Assert.True(data.UseSparseGridRendering)
        Dim first = data.Points(0)
        ' Each value is the stated gain minus an attenuation: 17.5 - 2 = 15.5 co-polar and 17.5 -
        ' 20 = -2.5 cross-polar. File theta 0 is stored at 90.
        Assert.Equal({90.0, -180.0, 15.5, -2.5}, {first.Theta, first.Phi, first.MetricValueCo.Value, first.MetricValueCr.Value})
        ' A row with only three numbers still loads, just without a cross-polar value. Only "bad
        ' row" counts as invalid.
        Assert.Null(data.Points(1).MetricValueCr)
    End Sub

    ''' <summary>
    ''' Writes a JSON file by hand, with a trailing comma after the last item of every array and
    ''' object. It holds model JX-2, a gain of 16.5, the given header lines and one Data_Set array
    ''' per row, and the tests below expect Load to accept this form.
    ''' </summary>
    Private Shared Function WriteJson(header As String(), rows As Double()()) As String
        Dim lines As New List(Of String) From {"{", "  ""Antenna_Model"": ""JX-2"",", "  ""Gain"": {", "    ""value"": 16.5,", "  },"}
        lines.AddRange(header)
        lines.Add("  ""Data_Set"": [")
        For Each row In rows
            lines.Add("    [")
            ' Invariant culture keeps '.' as the decimal mark whatever the thread's culture is.
            lines.AddRange(row.Select(Function(value) "      " & value.ToString(Globalization.CultureInfo.InvariantCulture) & ","))
            lines.Add("    ],")
        Next
        lines.AddRange({"  ]", "}"})
        Dim filePath = Path.Combine(TempFolder(), "model.json")
        File.WriteAllLines(filePath, lines)
        Return filePath
    End Function

    <Fact>
    Public Sub JsonRowsTakeTheirAnglesFromTheSamplingWithPhiFastest()
        Dim rows = Enumerable.Range(0, 12).Select(Function(index) New Double() {index, 20}).ToArray()
        ' Read as start, stop and step, theta gives -10, 0, 10 and phi gives 0, 90, 180, 270, so
        ' there are 3 × 4 = 12 rows. With phi varying fastest, row 5 has theta index 5 \ 4 = 1 and
        ' phi index 5 Mod 4 = 1.
        Dim filePath = WriteJson({"  ""Theta_Sampling"": [-10, 10, 10],", "  ""Phi_Sampling"": [0, 90, 270],",
                                  "  ""Data_Set_Row_Structure"": [", "    ""MagAttenuationCo"",", "    ""MagAttenuationCr""", "  ],"}, rows)

        Dim data = DataFile.Load(filePath, finalizeForDrawing:=False)

        Assert.Equal("JX-2", data.Description)
        Assert.True(data.UseSparseGridRendering)
        Assert.Equal(12, data.Points.Count)
        ' Row 5 is the second theta (0, stored at 90) and the second phi (90).
        Dim point = data.Points(5)
        ' Co-polar is 16.5 - 5 = 11.5, from the row's first value, and cross-polar is 16.5 - 20 =
        ' -3.5.
        Assert.Equal({90.0, 90.0, 11.5, -3.5}, {point.Theta, point.Phi, point.MetricValueCo.Value, point.MetricValueCr.Value})
    End Sub

    <Fact>
    Public Sub JsonRowsFollowTheRowStructureOrTheFourColumnDefault()
        ' The columns are named out of the default order. The first row reads phi 30, theta -20,
        ' cross attenuation 25 and co attenuation 1.
        Dim named = WriteJson({"  ""Data_Set_Row_Structure"": [", "    ""Phi"",", "    ""Theta"",", "    ""CrossMagAttenuation"",", "    ""MagAttenuation""", "  ],"},
                              {New Double() {30, -20, 25, 1}, New Double() {40, 0, 24}})
        Dim data = DataFile.Load(named, finalizeForDrawing:=False)
        Dim point = data.Points.Single()
        ' Theta -20 is stored at 70, co-polar is 16.5 - 1 = 15.5 and cross-polar is 16.5 - 25 =
        ' -8.5.
        Assert.Equal({70.0, 30.0, 15.5, -8.5}, {point.Theta, point.Phi, point.MetricValueCo.Value, point.MetricValueCr.Value})
        ' The second row has no MagAttenuation column.
        Assert.Equal(1, data.InvalidLineCount)

        ' With no row structure the default order is theta, phi, co attenuation, cross
        ' attenuation, so the reordered row gives the same point.
        Dim unnamed = DataFile.Load(WriteJson({}, {New Double() {-20, 30, 1, 25}}), finalizeForDrawing:=False).Points.Single()
        Assert.Equal({70.0, 30.0, 15.5, -8.5}, {unnamed.Theta, unnamed.Phi, unnamed.MetricValueCo.Value, unnamed.MetricValueCr.Value})
    End Sub

    <Fact>
    Public Sub JsonGainWithoutANumberFailsTheLoad()
        Dim filePath = Path.Combine(TempFolder(), "broken.json")
        WriteBrokenJson(filePath)

        ' A gain without a number stops the whole load with InvalidDataException instead of
        ' returning partial data.
        Assert.Throws(Of InvalidDataException)(Function() DataFile.Load(filePath))
    End Sub

    <Fact>
    Public Sub MetricsOfAPatternWithKnownBeam()
        Dim folder = TempFolder()
        Dim co = WriteLegacy(Path.Combine(folder, "Ant_CO.txt"))
        ' The cross-polar file is written 20 dB lower and carries the _CR suffix that pairs it
        ' with the _CO file.
        Dim cr = WriteLegacy(Path.Combine(folder, "Ant_CR.txt"), shiftDb:=-20)

        Dim data = DataFile.Load(co, cr)

        Assert.Equal(17 + 10 * Math.Log10(1.01), data.CalculatedGain.Value, 6)
        Assert.Equal(60.0, data.CalculatedHbw.Value, 6)
        Assert.Equal(10.0, data.CalculatedVbw.Value, 6)
        Assert.Equal(5.0, data.CalculatedEd.Value, 6)
        Assert.Equal(15.0, data.CalculatedFsu.Value, 6)
        ' Cpd0 of 20 equals the 20 dB shift between the two files.
        Assert.Equal(20.0, data.CalculatedCpd0.Value, 6)
        Assert.Equal(15.0, data.CalculatedFbr.Value, 6)
        ' Loss is directivity minus gain, and RF efficiency is 100 × 10^(-loss/10), so a loss of 0
        ' dB would give 100 %.
        Assert.Equal(data.CalculatedDirectivity.Value - data.CalculatedGain.Value, data.CalculatedLoss.Value, 6)
        Assert.Equal(100 * 10 ^ (-data.CalculatedLoss.Value / 10), data.CalculatedRfEfficiency.Value, 6)
        ' Region metrics are kept for five types under lowercase keys.
        Assert.Equal({"typeA", "typeB", "typeC", "typeD", "typeE"}, data.AngularRegionMetricsByType.Keys.OrderBy(Function(key) key))
    End Sub

    <Fact>
    Public Sub CircularBeamwidthCrossesTheSeamBetweenSamples()
        ' A fall of 3 dB in 27.5 degrees puts both edges between 5-degree samples, and a boresight
        ' at stored phi 350 puts one of them across 0.
        Dim data = DataFile.Load(WriteLegacy(Path.Combine(TempFolder(), "turned.txt"), boresightPhi:=350, azimuthSlope:=3 / 27.5))

        ' Each edge lies 27.5 degrees from the boresight. The result of 2 × 27.5 = 55 needs both
        ' edges interpolated between samples and the edge past 0 measured across the wrap.
        Assert.Equal(55.0, data.CalculatedHbw.Value, 6)

        ' Half-degree phi steps round two angles to some whole degrees.
        Dim fine = DataFile.Load(WriteLegacy(Path.Combine(TempFolder(), "fine.txt"), phiStep:=0.5))
        ' The same pattern on half-degree steps still gives the 60 degrees found on the default
        ' grid in MetricsOfAPatternWithKnownBeam.
        Assert.Equal(60.0, fine.CalculatedHbw.Value, 6)
    End Sub

    <Fact>
    Public Sub LinearBeamwidthNeedsBothEdgesInsideTheCut()
        ' The beam peaks at theta 0, so the elevation cut has no lower edge.
        Dim filePath = Path.Combine(TempFolder(), "edge.txt")
        File.WriteAllLines(filePath, {"Edge", "0", "-", "90 0 10", "90 5 8", "90 10 5", "0 0 5", "270 0 5"})

        Dim data = DataFile.Load(filePath)

        ' The azimuth cut has edges on both sides, so Hbw is found. Without a lower elevation
        ' edge, Vbw, Ed and all region metrics are left unset.
        Assert.NotNull(data.CalculatedHbw)
        Assert.Null(data.CalculatedVbw)
        Assert.Null(data.CalculatedEd)
        Assert.Empty(data.AngularRegionMetricsByType)
    End Sub

    <Fact>
    Public Sub CompanionFillsTheOtherPolarisation()
        Dim folder = TempFolder()
        Dim co = Path.Combine(folder, "Pair_CO.txt")
        Dim cr = Path.Combine(folder, "Pair_CR.txt")
        File.WriteAllLines(co, {"co", "0", "-", "0 90 10", "90 90 4"})
        ' The companion has rows at first columns 0 and 45. Only the row at 0 matches a point of
        ' the co file.
        File.WriteAllLines(cr, {"cr", "0", "-", "0 90 -12", "45 90 -1"})

        Dim crAlone = DataFile.Load(cr)
        ' A _CR file loaded alone fills only cross-polar values, and with no co-polar data no gain
        ' is calculated.
        Assert.True(crAlone.Points.All(Function(point) point.MetricValueCr.HasValue AndAlso Not point.MetricValueCo.HasValue))
        Assert.Null(crAlone.CalculatedGain)

        Dim coWithCr = DataFile.Load(co, cr)
        Assert.Equal(-12.0, coWithCr.Points(0).MetricValueCr.Value)
        ' A companion row with no matching point is ignored.
        Assert.Null(coWithCr.Points(1).MetricValueCr)

        ' Loading in the reverse order puts the co file's values into the cross file's points.
        Dim crWithCo = DataFile.Load(cr, co)
        Assert.Equal(10.0, crWithCo.Points(0).MetricValueCo.Value)
        Assert.Equal(-12.0, crWithCo.Points(0).MetricValueCr.Value)
    End Sub

    <Fact>
    Public Sub FinalizedValuesPutTheMaximumAt50AndClampAtZero()
        Dim filePath = Path.Combine(TempFolder(), "range.txt")
        File.WriteAllLines(filePath, {"range", "0", "-", "0 90 17", "90 90 7", "180 90 -40"})

        Dim drawn = DataFile.Load(filePath)
        ' Finalising moves the maximum to 50 by adding 50 - 17 = 33. So 17 becomes 50, 7 becomes
        ' 40, and -40 would become -7, which is clamped to 0.
        Assert.Equal({50.0, 40.0, 0.0}, drawn.Points.Select(Function(point) point.Value))
        Assert.Equal(17.0, drawn.OriginalMaximumValue)
        ' MetricValueCo and OriginalMaximumValue keep the raw dB values that the drawn Value was
        ' made from.
        Assert.Equal(-40.0, drawn.Points(2).MetricValueCo.Value)

        Assert.Equal({17.0, 7.0, -40.0}, DataFile.Load(filePath, finalizeForDrawing:=False).Points.Select(Function(point) point.Value))
    End Sub

    <Fact>
    Public Sub NominalSectorIsClampedToTheFullCircle()
        Dim filePath = WriteLegacy(Path.Combine(TempFolder(), "sector.txt"))

        ' 500 is clamped to 360 before any region metric is worked out.
        Dim data = DataFile.Load(filePath, nominalSectorPhi:=500)
        Assert.Equal(360.0, data.AngularRegionNominalSectorPhi)
        Dim wide = data.AngularRegionMetricsByType("typeA").SectorEfficiency.Value

        ' Recalculating with -5 clamps the sector to 0. A zero sector gives zero sector
        ' efficiency, while the full circle gave more.
        data.RecalculateAngularRegionMetrics(-5)
        Assert.Equal(0.0, data.AngularRegionNominalSectorPhi)
        Assert.Equal(0.0, data.AngularRegionMetricsByType("typeA").SectorEfficiency.Value)
        Assert.True(wide > 0)
    End Sub

    ''' <summary>
    ''' Calls a private static bounds finder by name. Reflection writes its ByRef outputs back into
    ''' the argument array, so elements 2 to 4 return the lower sample, the upper sample and the
    ''' fraction between them.
    ''' </summary>
    Private Shared Function CallBounds(name As String, samples As Integer(), angle As Double) As Object()
        Dim arguments As Object() = {samples, angle, 0, 0, 0.0}
        GetType(DataFile).GetMethod(name, BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, arguments)
        Return arguments.Skip(2).ToArray()
    End Function

    <Fact>
    Public Sub InterpolationBoundsWrapOrClamp()
        Dim circle = Enumerable.Range(0, 72).Select(Function(index) index * 5).ToArray()
        ' 357.5 lies past the last sample, 355, so the upper bound wraps to 0 with fraction (357.5
        ' - 355) / 5 = 0.5.
        Assert.Equal(New Object() {355, 0, 0.5}, CallBounds("CircularInterpolationBounds", circle, 357.5))

        Dim line = {-90, -85, -80}
        ' -87 lies between -90 and -85 with fraction (-87 + 90) / 5 = 0.6. Outside the line, the
        ' bound clamps to the end sample with fraction 0.
        Assert.Equal(New Object() {-90, -85, 0.6}, CallBounds("LinearInterpolationBounds", line, -87))
        Assert.Equal(New Object() {-90, -90, 0.0}, CallBounds("LinearInterpolationBounds", line, -95))
        Assert.Equal(New Object() {-80, -80, 0.0}, CallBounds("LinearInterpolationBounds", line, -70))
    End Sub

    <Fact>
    Public Sub FarFieldKeysWrapThetaAndFallBackToTheNearestNode()
        ' Keys are checked for an in-range pair and for a pair with negative theta and phi beyond
        ' 90.
        Assert.Equal(45060, CallPrivate(GetType(DataFile), "FarFieldKey", 45, -30))
        Assert.Equal(350180, CallPrivate(GetType(DataFile), "FarFieldKey", -10, 120))

        Dim values As New Dictionary(Of Integer, Double) From {{CInt(CallPrivate(GetType(DataFile), "FarFieldKey", 0, 10)), 7.0}}
        ' The only stored node is at 0, 10. A lookup at 358, 12 falls back to it, while 90, 12
        ' finds no node nearby and yields 0.
        Assert.Equal(7.0, CallPrivate(GetType(DataFile), "FarFieldValue", values, 358, 12))
        Assert.Equal(0.0, CallPrivate(GetType(DataFile), "FarFieldValue", values, 90, 12))
    End Sub

End Class
