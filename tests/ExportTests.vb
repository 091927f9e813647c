Imports Ionic.Zip

Public Class ExportTests
    ''' <summary>
    ''' With 500 m cells the export writes a tile named for column 1, row 1, and doc.kml must link
    ''' to it by the same relative path; the Yes goes to the first message box the export shows.
    ''' </summary>
    <Fact>
    Public Sub KmzHoldsTheMapInBaseTiles()
        Dim folder = NewFolder()
        Dim dialog = OpenDialog(StartArcMap(folder))
        Export(dialog, "500", Path.Combine(folder, "out", "map.kmz"), "Yes")

        Using kmz = ZipFile.Read(Path.Combine(folder, "out", "map.kmz"))
            Assert.Contains("files/map_c1_r1.jpg", kmz.EntryFileNames)
            Assert.Contains("<href>files/map_c1_r1.jpg</href>", New StreamReader(kmz("doc.kml").OpenReader()).ReadToEnd())
            kmz.ExtractAll(Path.Combine(folder, "kmz"))
        End Using
        ' Longitude 11 is in the western half of 10 to 14 and latitude 48 in the southern half of
        ' 47 to 50, so the tile must show the south-west quarter's blue at that point.
        AssertColour(Quarters(2), ColourAtWorld(Path.Combine(folder, "kmz", "files", "map_c1_r1.jpg"), 11, 48))
        Assert.Contains("FINISHED PROCESSING", dialog.rtbStatus.Text)
        ' TEMP points at this folder's temp, so an empty listing shows that the export removed
        ' every intermediate file it made there.
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(folder, "temp")))
    End Sub

    <Fact>
    Public Sub ExportChecksLeaveNothingMade()
        Dim folder = NewFolder()
        Dim dialog = OpenDialog(StartArcMap(folder))
        Dim output = Path.Combine(folder, "map.kmz")
        Export(dialog, "abc", output)
        ' A cell size that is not a number is reported in the status box.
        Assert.Contains("Invalid Output Cell Size", dialog.rtbStatus.Text)
        ' 10 m cells make 70 by 70 tiles, over the limit of 1500.
        Export(dialog, "10", output, "OK")
        ' After the OK the status box is still empty and no output file exists, so the tile count
        ' check ends the export before anything is logged or written.
        Assert.Equal("", dialog.rtbStatus.Text)
        Assert.False(System.IO.File.Exists(output))
        System.IO.File.WriteAllText(output, "old")
        Export(dialog, "500", output, "No")
        ' The file written beforehand still reads old, so answering No keeps an existing output
        ' untouched.
        Assert.Equal("old", System.IO.File.ReadAllText(output))
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(folder, "temp")))
        ' A KMZ turns a map in metres to WGS84; declining gives the map its own back.
        Dim window = StartArcMap(folder, 32633)
        Export(OpenDialog(window), "2", output, "No")
        Assert.Equal(32633, window.Map.SpatialReference.FactoryCode)
    End Sub

    <Fact>
    Public Sub CancelStopsTheTileLoop()
        Dim folder = NewFolder()
        Dim dialog = OpenDialog(StartArcMap(folder))
        ' The timer ticks every 50 ms: Yes answers the first box, then STOP presses Cancel on the
        ' next tick. The missing Zipping line shows the export ended before it reached the archive
        ' step.
        Export(dialog, "100", Path.Combine(folder, "map.kmz"), "Yes", "STOP")
        Assert.DoesNotContain("Zipping", dialog.rtbStatus.Text)
        Assert.False(System.IO.File.Exists(Path.Combine(folder, "map.kmz")))
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(folder, "temp")))
    End Sub

    <Fact>
    Public Sub MosaicCoversTheMapAtTheCellSize()
        Dim folder = NewFolder()
        Dim window = StartArcMap(folder, 32633)
        Dim dialog = OpenDialog(window)
        Dim output = Path.Combine(folder, "out", "map.tif")
        Export(dialog, "2", output, "Yes", "Yes")

        Dim world = System.IO.File.ReadAllLines(Path.Combine(folder, "out", "map.tfw")).Select(Function(l) CDbl(l)).ToArray()
        Assert.Equal(2.0, world(0))
        ' world(4) and world(5) give the centre of the upper-left cell, so half a 2 m cell (1 m)
        ' west and north gives its corner. The point (500100, 5000200) lies in the map's
        ' north-west quarter, which spans 500000 to 500400 east and 5000000 to 5000300 north.
        AssertColour(Quarters(0), ColourAt(output, world(4) - 1, world(5) + 1, 2, 500100, 5000200))
        ' The 800 x 600 m map fits in one tile of the view's pixel size at 2 m.
        Dim frame = window.Map.ScreenDisplay.DisplayTransformation.DeviceFrame
        Using image As New Bitmap(output)
            Assert.Equal(New Size(frame.right, frame.bottom), image.Size)
        End Using
        Assert.Contains("Executing: MosaicToNewRaster", dialog.rtbStatus.Text)
        ' No folders remain under out, only files.
        Assert.Empty(Directory.GetDirectories(Path.Combine(folder, "out")))
        Dim layers = window.Map.Layers(Nothing, True)
        ' The recursive enumeration yields at least two layers, so the map holds at least two
        ' after the export.
        Assert.NotNull(layers.Next())
        Assert.NotNull(layers.Next())
    End Sub

    <Fact>
    Public Sub FailingToolIsLoggedAndTheMosaicGoesOn()
        Dim folder = NewFolder()
        ' MosaicRasters writes its log into the module's form, so a form must exist before the
        ' call.
        ExportToImage.modArcMapCode.frmExportData = New ExportToImage.frmExportData
        ' The temp folder exists but holds nothing, so the tool logs that it has no input rasters.
        ' The routine still returns the path of its temporary geodatabase and writes no map.tif.
        Dim gdb = ExportToImage.modArcMapCode.MosaicRasters(Path.Combine(folder, "temp"), folder, "map.tif", 1)
        Assert.EndsWith("_mosaictemp.gdb", gdb)
        Assert.Contains("ERROR: No input rasters.", ExportToImage.modArcMapCode.frmExportData.rtbStatus.Text)
        Assert.False(System.IO.File.Exists(Path.Combine(folder, "map.tif")))
    End Sub
End Class
