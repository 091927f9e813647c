Imports Ionic.Zip
Imports ExportToImage.modArcMapCode

''' <summary>The module's public routines that nothing in it calls, called as written.</summary>
Public Class ModuleTests
    <Fact>
    Public Sub ConvertImageToKmzCutsTilesFromTheTopLeft()
        Dim folder = NewFolder()
        Dim image = MakeImage(Path.Combine(folder, "map.jpg"), 10, 50, 0.01)
        ' A standard world file (dx, 0, 0, -dy, x, y) under the name WorldFile_Read looks for.
        System.IO.File.Copy(Path.ChangeExtension(image, ".pgw"), Path.ChangeExtension(image, ".jgw"))
        Dim dialog As New ExportToImage.frmExportData
        ' Tiles of 256 pixels over the 400 x 300 image give 2 columns (400 / 256 rounded up) and 2
        ' rows (300 / 256 rounded up), numbered from 1 each way, as the status line below
        ' confirms.
        KMZ_ConvertImageToKMZ(image, 256, folder, "cut.kmz", dialog)

        Using kmz = ZipFile.Read(Path.Combine(folder, "cut.kmz"))
            Assert.Contains("doc.kml", kmz.EntryFileNames)
            Assert.Equal({"files/map_1_1.jpg", "files/map_1_2.jpg", "files/map_2_1.jpg", "files/map_2_2.jpg"}, kmz.EntryFileNames.Where(Function(n) n.EndsWith(".jpg")).OrderBy(Function(n) n))
            ' The tiles and their .jgw files are extracted so that ColourAtWorld can open them
            ' from disk.
            kmz.ExtractAll(Path.Combine(folder, "kmz"))
        End Using
        ' map_2_2 starts at pixel (256, 256) of the image, in its south-east quarter.
        AssertColour(Quarters(3), ColourAtWorld(Path.Combine(folder, "kmz", "files", "map_2_2.jpg"), 12.6, 47.4))
        Assert.Contains("FINISHED PROCESSING KMZ FILE", dialog.rtbStatus.Text)
        Assert.Contains("Number of Tiles:  X-2, Y-2", dialog.rtbStatus.Text)

        ' An image without a world file is cut all the same (MakeImage's .pgw is not the .jgw read).
        KMZ_ConvertImageToKMZ(MakeImage(Path.Combine(folder, "bare.jpg"), 10, 50, 0.01), 256, Path.Combine(folder, "bare"), "bare.kmz", dialog)
        ' The output folder bare is passed separately from the file name, and the archive appears
        ' inside it.
        Assert.True(System.IO.File.Exists(Path.Combine(folder, "bare", "bare.kmz")))
    End Sub

    <Fact>
    Public Sub MosaicRastersVbPlacesTilesAtTheirOffsets()
        Dim folder = NewFolder()
        Dim rows As New ArrayList
        For q = 0 To 1
            Dim tile = Path.Combine(folder, "tile" & q & ".jpg")
            Using bitmap As New Bitmap(10, 10), g = Graphics.FromImage(bitmap)
                g.Clear(Quarters(q))
                bitmap.Save(tile, Imaging.ImageFormat.Jpeg)
            End Using
            rows.Add(New Object() {tile, q * 10, 0})
        Next
        Dim output = Path.Combine(folder, "out.jpg")
        ' Each row is {file, x offset, y offset} in output pixels. Tile 1 sits at x 10, so the 20
        ' x 10 mosaic is red on its left half and green on its right. The values 100, 200 and 0.5
        ' set the world file's corner and cell size.
        MosaicRasters_VB(rows, 20, 10, 100, 200, 0.5, output, New ExportToImage.frmExportData)

        ' A west and north of 0 with a cell of 1 read raw pixels: the point (15, -5) is pixel (15,
        ' 5), inside the tile placed at x 10.
        AssertColour(Quarters(1), ColourAt(output, 0, 0, 1, 15, -5))
        ' The corner 100, 200 is written unchanged, and the fourth line is the cell size negated.
        Assert.Equal({"0.5", "0", "0", "-0.5", "100", "200"}, System.IO.File.ReadAllLines(Path.Combine(folder, "out.jgw")))
    End Sub

    <Fact>
    Public Sub RasterCatalogIsMadeFilledAndOpened()
        Dim folder = NewFolder()
        Dim image = MakeImage(Path.Combine(folder, "temp", "map.png"), 0, 0, 1)
        Assert.True(CreateUnmanagedRasterCatalog(folder, "cat.gdb", "rc"))
        Assert.True(Workspace_AddToRasterCatalog(Path.Combine(folder, "temp"), Path.Combine(folder, "cat.gdb", "rc")))
        ' The catalog lists exactly the one image found in temp; the .pgw beside it is not added.
        Assert.Equal({image}, System.IO.File.ReadAllLines(Path.Combine(folder, "cat.gdb", "rc")))
        Assert.NotNull(OpenRasterGDBWorkspace(Path.Combine(folder, "cat.gdb")))
    End Sub

    <Fact>
    Public Sub MissingGeodatabaseIsReportedAndNothingOpened()
        ' The answer is queued before the call because the missing database raises a message box
        ' that would otherwise block the test until someone clicks it.
        Answer("OK")
        Assert.Null(OpenRasterGDBWorkspace(Path.Combine(NewFolder(), "missing.gdb")))
    End Sub

    <Fact>
    Public Sub InstallFolderIsReadFromTheRegistry()
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\ESRI\ArcGIS")
            key.SetValue("InstallDir", "/opt/ArcGIS/")
        End Using
        ' The InstallDir value comes back exactly as stored, trailing slash included.
        Assert.Equal("/opt/ArcGIS/", GetArcGISInstallFolder())
    End Sub

    <Fact>
    Public Sub TimeStringFormatsAndSpellsOut()
        ' 3725 s is 1 h, 2 min and 5 s. The short form is hours:minutes.seconds, with minutes and
        ' seconds padded to two digits.
        Assert.Equal("1:02.05", TimeString(3725))
        Assert.Equal("1 hour, 2 minutes, and 5 seconds", TimeString(3725, True))
        ' Once hours are present, zero minutes and zero seconds are still spelled out. 61 s has no
        ' hour part and uses singular unit names.
        Assert.Equal("2 hours, 0 minutes, and 0 seconds", TimeString(7200, True))
        Assert.Equal("1 minute and 1 second", TimeString(61, True))
        Assert.Equal("5 seconds", TimeString(5, True))
    End Sub

    <Fact>
    Public Sub ExportActiveViewAloneWritesTheWholeViewUnderTheDocumentTitle()
        Dim folder = NewFolder()
        Dim window = StartArcMap(folder)
        Dim before = Environment.CurrentDirectory
        Environment.CurrentDirectory = folder
        Try
            ExportActiveView(window.Map)
        Finally
            ' The current folder is restored even if the export throws, so later tests resolve
            ' relative paths as before.
            Environment.CurrentDirectory = before
        End Try
        ' The fixed default folder d:\gistemp\ is one name in the current folder here.
        Dim output = Path.Combine(folder, "d:\gistemp\map.jpg")
        Dim frame = window.Map.ScreenDisplay.DisplayTransformation.DeviceFrame
        Using image As New Bitmap(output)
            Assert.Equal(New Size(frame.right, frame.bottom), image.Size)
        End Using
        ' The view spans the 4 degrees of longitude across frame.right pixels, so 4 / frame.right
        ' is the cell size. The point (13, 49) lies in the north-east quarter.
        AssertColour(Quarters(1), ColourAt(output, 10, 50, 4 / frame.right, 13, 49))
    End Sub
End Class
