Imports System.Globalization

''' <summary>Writes the small pattern files the tests load.</summary>
Friend Module TestFiles
    Public Function TempFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A 17 dB beam at theta 95 and stored phi 0 (file phi 90): -3 dB 5 degrees off in theta, an
    ''' upper sidelobe 15 dB down at theta 75, and a fall of azimuthSlope dB per degree of phi.
    ''' </summary>
    Public Function PatternDb(theta As Integer, storedPhi As Double, azimuthSlope As Double) As Double
        Dim elevation As New Dictionary(Of Integer, Double) From {{0, 0}, {-5, -3}, {5, -3}, {-10, -12}, {10, -12}, {-15, -25}, {-20, -15}, {-25, -25}}
        Dim elevationDb As Double
        If Not elevation.TryGetValue(theta - 95, elevationDb) Then elevationDb = -30
        Return 17 + elevationDb - azimuthSlope * Math.Abs((storedPhi Mod 360 + 540) Mod 360 - 180)
    End Function

    ''' <summary>That pattern as a legacy .txt on a 5-degree grid (phi in phiStep), shifted by shiftDb and turned by boresightPhi.</summary>
    Public Function WriteLegacy(filePath As String, Optional shiftDb As Double = 0, Optional boresightPhi As Integer = 0, Optional azimuthSlope As Double = 0.1, Optional phiStep As Double = 5) As String
        Dim lines As New List(Of String) From {"Test antenna", "17 dBi", "normalized"}
        For filePhi As Double = 0 To 360 - phiStep Step phiStep
            For theta = 0 To 180 Step 5
                Dim value = PatternDb(theta, 90 - filePhi - boresightPhi, azimuthSlope) + shiftDb
                lines.Add(String.Format(CultureInfo.InvariantCulture, "{0} {1} {2}", filePhi, theta, value))
            Next
        Next
        File.WriteAllLines(filePath, lines)
        Return filePath
    End Function

    ''' <summary>A .json whose Gain value holds no number, which the reader rejects.</summary>
    Public Sub WriteBrokenJson(filePath As String)
        File.WriteAllLines(filePath, {"{", "  ""Gain"": {", "    ""value"": ""n/a""", "  }", "}"})
    End Sub
End Module
