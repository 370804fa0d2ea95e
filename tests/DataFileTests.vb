Public Class DataFileTests

    <Fact>
    Public Sub LegacyTextLoadsRowsAndCountsInvalidLines()
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim filePath = Path.Combine(folder, "legacy.txt")
        File.WriteAllLines(filePath, {"Antenna", "17 dBi", "skipped", "0 90 17", "90 90 14", "", "not a row", "180 90 -3"})

        Dim data = DataFile.Load(filePath)

        Assert.Equal(3, data.Points.Count)
        Assert.Equal(1, data.InvalidLineCount)
    End Sub

End Class
