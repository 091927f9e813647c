Imports System.Drawing.Printing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataManagementTools

Imports System.Runtime.InteropServices
Imports System.IO
Imports Ionic.Zip

Module modArcMapCode
    Public m_papp As IApplication

    ''' <summary>
    ''' Must be set before ExportActiveView_ToResolution, MosaicRasters or any geoprocessing event
    ''' handler runs, because they all log through it.
    ''' </summary>
    Public frmExportData As frmExportData

    Private Declare Function GetDeviceCaps Lib "gdi32" (ByVal hdc As IntPtr, ByVal nIndex As Integer) As Integer
    Private Declare Function GetDC Lib "user32" (ByVal hwnd As IntPtr) As IntPtr
    Private Declare Function ReleaseDC Lib "user32" (ByVal hwnd As IntPtr, ByVal hdc As IntPtr) As Integer

    ' Instantiate the GP object
    Private gpProcessor As New ESRI.ArcGIS.Geoprocessor.Geoprocessor
    Public numTiles As Integer = 0
    ''' <summary>
    ''' Filled by KMZ_CreateBaseImages and read by Raster_InsertIntoTiles. Rows are {path, north,
    ''' south, east, west}.
    ''' </summary>
    Public imgList As New ArrayList

    ' Sub to convert timer (seconds) to formatted time
    Public Function TimeString(ByVal Seconds As Long, Optional ByVal Verbose As Boolean = False) As String
        Dim Hour As Long
        Dim Min As Long

        Dim SecondsLeft As Long
        Dim MinLeft As Long

        'Get the values for hour and min to do the calculation with
        SecondsLeft = Seconds
        ' Example: 3725 seconds gives Hour 1, Min 62 - 60 = 2 and 5 seconds, formatted as
        ' "1:02.05".
        Hour = Int(SecondsLeft / 3600)
        Min = Int(SecondsLeft / 60) - Hour * 60

        Dim dTime As String
        'Create output
        SecondsLeft = Int(SecondsLeft Mod 60)
        If SecondsLeft = 60 Then
            Min = Min + 1
            SecondsLeft = 0
        End If
        If Min = 60 Then
            Min = 0
            Hour = Hour + 1
        End If
        Debug.Print(Format(Hour, "#####0"))
        ' The layout is hours:minutes.seconds with unpadded hours. TimeStringtoEnglish depends on
        ' exactly this: a ':' followed by two minute digits, with the last two characters as
        ' seconds.
        dTime = Format(Hour, "#####0") & ":" & Format(Min, "00") & "." & Format(SecondsLeft, "00")

        If Verbose Then dTime = TimeStringtoEnglish(dTime)

        Return dTime
    End Function

    ''' <summary>
    ''' Expects the text from TimeString. "1:02.05" becomes "1 hour, 2 minutes, and 5 seconds",
    ''' "0:02.05" becomes "2 minutes and 5 seconds", and "0:00.05" becomes "5 seconds".
    ''' </summary>
    Private Function TimeStringtoEnglish(ByVal sTimeString As String) As String
        Dim ColPosition As Integer
        Dim Hrs As Integer
        Dim Mins As Integer
        Dim secs As Integer

        Dim sOutString As String
        Dim sMinString As String
        Dim sSecString As String

        sOutString = ""
        'Find the : and then the hour value
        ColPosition = InStr(sTimeString, ":") - 1
        sMinString = Left(sTimeString, ColPosition)
        'Append the hour text
        If CLng(sMinString) <> 0 Then
            sOutString = CLng(sMinString) & " hour"
            If CLng(sMinString) > 1 Then sOutString = sOutString & "s"
            sOutString = sOutString & ", "
        End If

        'Find the minutes
        sMinString = Mid(sTimeString, ColPosition + 2, 2)
        Mins = CInt(sMinString)

        ' When hours are present, zero minutes are still spelled out ("1 hour, 0 minutes, and 5
        ' seconds"). Without hours they are dropped.
        If sMinString = "00" Then
            sOutString = IIf(Len(sOutString) <> 0, sOutString & "0 minutes, and ", "")
        Else
            sMinString = IIf(Mins = 1, " minute", " minutes")
            sMinString = IIf(Len(sOutString) <> 0, sMinString & ", and ", sMinString & " and ")
            sOutString = sOutString & Format(Mins, "##") & sMinString
        End If

        'Find the seconds
        secs = Val(Right(sTimeString, 2))
        sSecString = Format(secs, "#0")
        sOutString = sOutString & sSecString & " second"
        If secs <> 1 Then sOutString = sOutString & "s"

        Return sOutString
    End Function

    ''' <summary>
    ''' Paints the part of one exported tile into every KMZ base tile it overlaps, in place on disk.
    ''' It must run after KMZ_CreateBaseImages has filled imgList with blank tiles. n, s, e, w and
    ''' pSizeMU use the same map units as those base tiles.
    ''' </summary>
    Public Sub Raster_InsertIntoTiles(ByVal imageFileName, ByVal n, ByVal s, ByVal e, ByVal w, ByVal pSizeMU)

        '** PROCEDURE: InsertRasterIntoTiles
        '** Description:  Copy overlapping raster data into the files contained in the accompanying KMZ folder Structure
        '** Parameters:  imageFileName - path and filename of currently extracted tile
        '                    n,s,e,w - north, south, east, west coordinates of the extracted tile
        '                    pSizeMU - the output pixel size in map units

        Dim pEnv As Envelope
        Dim pPt As ESRI.ArcGIS.Geometry.Point
        pEnv = New Envelope
        pPt = New ESRI.ArcGIS.Geometry.Point
        pPt.PutCoords(CDbl(w), CDbl(s))
        pEnv.LowerLeft = pPt
        pPt = New ESRI.ArcGIS.Geometry.Point
        pPt.PutCoords(CDbl(e), CDbl(n))
        pEnv.UpperRight = pPt

        Dim pOverlap As Envelope
        pOverlap = New Envelope

        Dim yTileOut As Object
        Dim xTileOut As Object
        Dim xImageOut As Object
        Dim yImageOut As Object

        Dim srcTile As Bitmap
        Dim gTile As Graphics
        Dim tileOut As Bitmap
        Dim bmExport As Bitmap
        ' The exported image stays open, with its file locked, until the loop over all KMZ tiles
        ' ends.
        bmExport = Bitmap.FromFile(imageFileName)

        ' Extract image names for this Tile
        For Each row As Object In imgList

            ' Define the Image Boundaries
            pPt = New ESRI.ArcGIS.Geometry.Point
            ' Row layout from KMZ_CreateBaseImages is 0 path, 1 north, 2 south, 3 east, 4 west.
            ' Lower-left is (west, south) and upper-right is (east, north).
            pPt.PutCoords(CDbl(row(4)), CDbl(row(2)))
            pOverlap.LowerLeft = pPt
            pPt = New ESRI.ArcGIS.Geometry.Point
            pPt.PutCoords(CDbl(row(3)), CDbl(row(1)))
            pOverlap.UpperRight = pPt
            ' Intersect replaces pOverlap with the area common to both envelopes. All four sides
            ' are set anew at the top of each pass, so one row's result does not carry into the
            ' next.
            pOverlap.Intersect(pEnv)
            With pOverlap
                ' Tiles that only touch along an edge give a zero-width or zero-height overlap and
                ' are skipped too.
                If .IsEmpty Then Continue For
                If .Height = 0 Or .Width = 0 Then Continue For
                Debug.Print("w=" & pOverlap.Width & "h=" & pOverlap.Height)
                ' make a new temporary output image resized with only the source imported into it
                '    ** NOTE THE DATAFRAME IS ALWAYS IN NORTH UP (SOUTH AT BOTTOM) ORIENTATION
                xTileOut = Math.Abs(((pOverlap.UpperLeft.X)) - row(4)) / pSizeMU
                yTileOut = Math.Abs(((pOverlap.UpperLeft.Y)) - row(1)) / pSizeMU
                ' xImageOut and yImageOut locate the same overlap inside the exported image,
                ' measured from its west (w) and north (n) edges.
                xImageOut = Math.Abs(((w) - pOverlap.UpperLeft.X)) / pSizeMU
                yImageOut = Math.Abs(((n) - pOverlap.UpperLeft.Y)) / pSizeMU

                Dim imgH As Object
                Dim imgW As Object
                ' Overlap size in whole pixels. Example: a 2,564 m wide overlap at 10 m per pixel
                ' rounds 256.4 to 256.
                imgW = CInt(Math.Round(pOverlap.Width / pSizeMU))
                imgH = CInt(Math.Round(pOverlap.Height / pSizeMU))

                srcTile = Bitmap.FromFile(row(0))
                tileOut = New Bitmap(srcTile.Width, srcTile.Height)
                gTile = Graphics.FromImage(tileOut)
                ' Copies the KMZ tile into a new bitmap of the same size so the file can be
                ' released and overwritten. The exported pixels are then painted on top of this
                ' copy.
                gTile.DrawImage(srcTile, New Rectangle(0, 0, tileOut.Width, tileOut.Height), 0, 0, srcTile.Width, srcTile.Height, GraphicsUnit.Pixel)

                ' draw the exported image into the existing KMZ tile image
                gTile.DrawImage(bmExport, New Rectangle(Math.Round(xTileOut), Math.Round(yTileOut), imgW, imgH), CSng(xImageOut), CSng(Math.Round(yImageOut)), CSng(imgW), CSng(imgH), GraphicsUnit.Pixel)

                ' srcTile must be disposed before tileOut is saved to the same path. A GDI+ image
                ' loaded with FromFile keeps its file locked, and saving over it while it is open
                ' fails.
                srcTile.Dispose()
                ' Every KMZ tile that overlaps this export is saved again as JPEG. A tile covered
                ' by several exports is therefore recompressed once per export.
                tileOut.Save(row(0), System.Drawing.Imaging.ImageFormat.Jpeg)
                tileOut.Dispose()
                gTile.Dispose()
            End With
        Next

        bmExport.Dispose()
    End Sub

    Public Function KMZ_CreateBaseImages(ByVal x As Double, ByVal y As Double, ByVal dx As Decimal, ByVal dy As Decimal, ByVal totalWidthP As Double, ByVal totalHeightP As Double, ByVal outputLoc As String, ByVal outputFileName As String, frmStatus As frmExportData) As Long

        '** PROCEDURE: KMZ_CreateBaseImages
        '** Description:  Create Images and Worldfiles for all of the tiles to be used in the KMZ file 
        '** Parameters:  x, y - Base x and y of the unrotated data frame at the lower left of the data frame
        '                     dx, dy - rotated pixel size in ex, north
        '                     totalWidthP, totalHeightP - total pixel size of the exported image
        '                     outputLoc - output Directory, outputFileName - Output file name

        Dim pixelsPerTile As Integer = 1024
        Dim currentDir As String

        FileIO.FileSystem.CreateDirectory((outputLoc + System.IO.Path.DirectorySeparatorChar + "files"))
        currentDir = (outputLoc + System.IO.Path.DirectorySeparatorChar + "files")
        imgList.Clear()

        Dim totalH As Integer = 0 : Dim totalW As Integer = 0
        Dim curX As Double = x : Dim curY As Double = y
        Dim tileH As Integer = pixelsPerTile : Dim tileW As Integer = pixelsPerTile
        Dim col As Integer = 0 : Dim row As Integer = 0
        Dim pString As String = ""
        Dim tempStr As String

        ' Rows run south to north from (x, y), so row 1 is the southernmost, and each row is
        ' filled west to east. Tiles are at most 1024 pixels a side, and the last column and row
        ' take the remainder. Example: a width of 2500 pixels gives columns of 1024, 1024 and 452.
        While tileH <> 0
            totalW = 0 : curX = x : tileW = pixelsPerTile
            row += 1
            If (totalH + tileH) > totalHeightP Then tileH = totalHeightP - totalH
            While tileW <> 0
                col += 1
                frmStatus.Status_AddToLog("    Splitting to KMZ tiles column " & col & ", row " & row, True, 8)
                tempStr = outputFileName & "_c" & col & "_r" & row

                If (totalW + tileW) > totalWidthP Then tileW = totalWidthP - totalW

                Dim img As Bitmap = New Bitmap(tileW, tileH)
                img.Save((currentDir + System.IO.Path.DirectorySeparatorChar + tempStr + ".jpg"), System.Drawing.Imaging.ImageFormat.Jpeg)
                img.Dispose()

                ' A world file anchors the top-left pixel, so y is the tile's north edge: curY
                ' plus the tile height in map units.
                WorldFile_Write((currentDir + System.IO.Path.DirectorySeparatorChar + tempStr + ".jgw"), curX, (curY + (tileH * dy)), dx, dy)
                pString = pString & KML_GetEntry((tempStr + ".jpg"), (curY + (tileH * dy)), curY, (curX + (tileW * dx)), curX) & vbCrLf

                ' Holds the same extents as the KML entry, stored as {path, north, south, east,
                ' west} for Raster_InsertIntoTiles.
                imgList.Add(New Object() {(currentDir + System.IO.Path.DirectorySeparatorChar + tempStr + ".jpg"), (curY + (tileH * dy)), curY, (curX + (tileW * dx)), curX})

                curX += (tileW * dx)
                totalW += tileW
                If totalW >= totalWidthP Then Exit While
            End While
            curY += (tileH * dy)
            totalH += tileH
            If totalH >= totalHeightP Then Exit While
            ' col is reset only when another row follows. After the loop it still holds the last
            ' row's column count, which every row shares.
            col = 0
        End While
        'KML files are standard text files, can be created with a text editor.
        KML_Write((outputLoc + System.IO.Path.DirectorySeparatorChar + "doc.kml"), outputFileName, pString)

        ' Relies on col keeping the last row's column count; for example, 3 columns by 2 rows
        ' returns 6.
        Return (col * row)
    End Function

    Public Sub ExportActiveView_ToResolution(ByVal pActiveView As IActiveView)
        On Error GoTo ErrHandler

        Dim pMxDoc As IMxDocument = CType(My.ArcMap.Application.Document, IMxDocument)

        Dim outFilename As String
        Dim outTempFolder As String
        ' Each run works in its own timestamped folder under TEMP, and both finishing paths delete
        ' it.
        outTempFolder = Environ("TEMP") & System.IO.Path.DirectorySeparatorChar & Format(Now(), "yyyyMMdd_hhmmss")

        ' This local list hides the module-level imgList inside this routine, so the rows added
        ' below never reach Raster_InsertIntoTiles. That routine reads the module list, which
        ' KMZ_CreateBaseImages fills.
        Dim imgList As New ArrayList

        Dim tempRcName As String = "temp.gdb"
        Dim tempRasterName As String = "temprc"

        ' Set Environment
        Dim activeSR As ISpatialReference = pMxDoc.FocusMap.SpatialReference
        Dim srEnvironment As SpatialReferenceEnvironment = New SpatialReferenceEnvironment
        Dim wgsSR As ISpatialReference = CType(srEnvironment, ISpatialReferenceFactory).CreateGeographicCoordinateSystem(esriSRGeoCSType.esriSRGeoCS_WGS1984)

        Dim dpi As Double
        Dim cSize As Double
        Dim path As String, fileName As String, fileExt As String
        With frmExportData
            If IsNumeric(.tbxResolutionCell.Text) = False Then
                frmExportData.Status_AddToLog("Invalid Output Cell Size.  Expected a number and got " & .tbxResolutionCell.Text, True, 8)
                Exit Sub
            End If
            cSize = CDbl(.tbxResolutionCell.Text)

            ' Requires the path separator ("\" on Windows) and a dot in the text, and the extension is
            ' always the last three characters. Example: "C:\out\map.tif" gives path "C:\out", fileName
            ' "map" and fileExt "tif".
            path = Microsoft.VisualBasic.Left(.tbxOutputPath.Text, InStrRev(.tbxOutputPath.Text, System.IO.Path.DirectorySeparatorChar) - 1)
            fileExt = Microsoft.VisualBasic.Right(.tbxOutputPath.Text, 3)
            fileName = Microsoft.VisualBasic.Mid(.tbxOutputPath.Text, InStrRev(.tbxOutputPath.Text, System.IO.Path.DirectorySeparatorChar) + 1, InStrRev(.tbxOutputPath.Text, ".") - InStrRev(.tbxOutputPath.Text, System.IO.Path.DirectorySeparatorChar) - 1)
            If LCase(fileExt) = "kmz" Then
                outFilename = fileName + ".jpg"
                ' check to see if the map is in WGS84.. we will be processing in WGS84 so we will reproject if needed
                If (pMxDoc.FocusMap.SpatialReference.FactoryCode <> 4326) Then pMxDoc.FocusMap.SpatialReference = wgsSR
                Debug.Print(pMxDoc.FocusMap.SpatialReference.FactoryCode)
            Else : outFilename = fileName + "." + fileExt
            End If
        End With

        ' Overwriting deletes every file in path named fileName.*, so the old world file and aux
        ' files go along with the image.
        If System.IO.File.Exists(path & System.IO.Path.DirectorySeparatorChar & fileName & "." & fileExt) Then
            If MsgBox("File """ + fileName + """ already exists at """ + path + """ Would you like to overwrite?", MsgBoxStyle.YesNo, "File Already Exists") = MsgBoxResult.No Then
                frmExportData.rtbStatus.Clear()
                GoTo ErrHandler
            Else
                For Each delFile As String In System.IO.Directory.GetFiles(path, (fileName & ".*"))
                    System.IO.File.Delete(delFile)
                Next
            End If
        End If

        frmExportData.Status_AddToLog("STARTING PROCESS: " & Now(), True, 8)
        frmExportData.Status_AddToLog("  Calculating tile size ...", True, 8)

        Dim pDT As IDisplayTransformation = pActiveView.ScreenDisplay.DisplayTransformation

        Dim screenX, screenY As Integer
        ' This is the view's pixel size. Every tile is exported at exactly this many pixels, which
        ' the tile grid and the mosaic offsets assume.
        screenY = pDT.DeviceFrame.bottom
        screenX = pDT.DeviceFrame.right
        Dim dfExtent As IEnvelope2 = pActiveView.Extent
        Dim unitConverter As IUnitConverter = New UnitConverterClass

        ' Lots of stuff to compute out the changes
        Dim totalWidthMU As Double
        Dim totalHeightMU As Double
        totalWidthMU = dfExtent.Width
        totalHeightMU = dfExtent.Height
        Dim tileWidthMU, tileHeightMU As Double

        ' A tile's width and height in map units: the view's pixel count times the cell size, with
        ' the cell size taken as meters and converted to the display units. Example: 1000 pixels at
        ' 0.5 m per cell is a 500 m wide tile on a map in meters.
        tileWidthMU = (screenX * cSize)
        tileHeightMU = (screenY * cSize)
        tileWidthMU = unitConverter.ConvertUnits(tileWidthMU, esriUnits.esriMeters, pDT.Units)
        tileHeightMU = unitConverter.ConvertUnits(tileHeightMU, esriUnits.esriMeters, pDT.Units)

        Dim totalXTiles, totalYTiles As Integer

        Debug.Print(totalWidthMU / tileWidthMU)
        totalXTiles = Int(totalWidthMU / tileWidthMU)
        If totalWidthMU Mod tileWidthMU > 0 Then totalXTiles = totalXTiles + 1
        totalYTiles = Int(totalHeightMU / tileHeightMU)
        If totalHeightMU Mod tileHeightMU > 0 Then totalYTiles = totalYTiles + 1

        ' Kept at module level because MosaicRasters uses it as the progress bar maximum.
        numTiles = totalXTiles * totalYTiles

        Dim outputWidth As Double
        Dim outputHeight As Double
        ' The last column and row overrun the extent, so these values cover more than the view.
        ' Example: 3 tiles of 1000 pixels give 3000 even when the extent needs only 2500.
        outputWidth = screenX * totalXTiles
        outputHeight = screenY * totalYTiles

        Dim timeEstimate As String
        If LCase(fileExt) = "kmz" Then
            ' The estimate allows about 2 seconds per tile for KMZ and 6 for a mosaic. Example:
            ' 100 KMZ tiles give TimeString(200, True), "3 minutes and 20 seconds".
            timeEstimate = TimeString(numTiles * 2, True)
        Else
            timeEstimate = TimeString(numTiles * 6, True)
        End If

        ' Checked before any folder is created, so stopping here leaves nothing on disk.
        If numTiles > 1500 Then
            MsgBox("The parameters you've specified would generate " & totalXTiles * totalYTiles & " tiles.  Anything over 1500 tiles will completely cripple ArcMap.  Please choose a lower resolution or a smaller extent and try again.", vbOKOnly, "Too much data to process")
            frmExportData.rtbStatus.Clear()
            GoTo ErrHandler
        End If
        If MsgBox("This process will create " & numTiles & " individual tiles.  Estimated time to complete is " & timeEstimate & ".  Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
            frmExportData.rtbStatus.Clear()
            GoTo ErrHandler
        End If

        Dim timeA As Double
        timeA = Timer

        frmExportData.Status_AddToLog("  Creating temporary process directory: " & outTempFolder, True, 8)
        System.IO.Directory.CreateDirectory(outTempFolder)
        frmExportData.Status_AddToLog("  Creating output directory: " & path, True, 8)
        System.IO.Directory.CreateDirectory(path)
        Dim iTileCount As Long = 0
        'Setup KMZ processing if needed
        If LCase(fileExt) = "kmz" Then
            ' This runs before the export loop because the blank base tiles and their extents in
            ' imgList must exist before Raster_InsertIntoTiles paints each export into them. dx
            ' and dy are map units per pixel. outputWidth and outputHeight cover the whole tile
            ' grid, not just the view.
            iTileCount = KMZ_CreateBaseImages(dfExtent.LowerLeft.X, dfExtent.LowerLeft.Y, (tileWidthMU / screenX), (tileHeightMU / screenY), outputWidth, outputHeight, outTempFolder & System.IO.Path.DirectorySeparatorChar & "kmzproc", fileName, frmExportData)
        End If

        ' Now process each tile
        Dim gridTopY As Double
        Dim envSubset As IEnvelope
        envSubset = New Envelope
        ' The grid starts at the extent's lower-left corner and uses full-size tiles, so the top
        ' row and east column can reach past the extent.
        envSubset.XMin = dfExtent.XMin
        envSubset.XMax = envSubset.XMin + tileWidthMU
        envSubset.YMin = dfExtent.YMin
        envSubset.YMax = envSubset.YMin + tileHeightMU

        Dim startX As Double
        startX = envSubset.UpperLeft.X
        gridTopY = envSubset.UpperLeft.Y

        frmExportData.Status_AddToLog("  Start processing " & numTiles & " tiles.", True, 8)

        With envSubset
            Dim imageFilenameList As New ArrayList

            Dim xImageOut As Integer, yImageOut As Integer
            Dim imageH As Integer, imageW As Integer
            frmExportData.pBar.Maximum = totalXTiles * totalYTiles

            ' Columns are the outer loop and rows the inner. Rows go south to north, so r1 is the
            ' southernmost tile of each column.
            For xImageCount As Integer = 1 To totalXTiles
                For yImageCount As Integer = 1 To totalYTiles

                    If .YMax > gridTopY Then
                        gridTopY = .YMax
                    End If

                    ' Get next Tile to process
                    'ensure the window update itself; otherwise the progress will malfunction
                    frmExportData.pBar.Increment(1)
                    System.Windows.Forms.Application.DoEvents()
                    If frmExportData.btnCancel.Tag = "STOP" Then GoTo ErrHandler

                    frmExportData.Status_AddToLog("    Processing column " & xImageCount & ", row " & yImageCount, True, 8)
                    ' ExportActiveView also writes a .jgw world file beside each tile, which the
                    ' mosaic tool uses to place it.
                    ExportActiveView(pActiveView, envSubset, (outTempFolder + System.IO.Path.DirectorySeparatorChar + "export_c" & xImageCount & "_r" & yImageCount & ".jpg"))

                    ' If we have to process KMZ file then insert this data into the tiles, otherwise store the list of processed files to 
                    ' later MOSAIC together.
                    If LCase(fileExt) = "kmz" Then
                        ' The pixel size is passed in map units per pixel, the same value handed
                        ' to KMZ_CreateBaseImages as dy.
                        Raster_InsertIntoTiles((outTempFolder & System.IO.Path.DirectorySeparatorChar & "export_c" & xImageCount & "_r" & yImageCount & ".jpg"), envSubset.UpperRight.Y, envSubset.LowerLeft.Y, envSubset.UpperRight.X, envSubset.LowerLeft.X, (tileHeightMU / screenY))
                    Else
                        imageFilenameList.Add(outTempFolder & System.IO.Path.DirectorySeparatorChar & "export_c" & xImageCount & "_r" & yImageCount & ".jpg")

                        ' Pixel offsets on the mosaic canvas. Bitmap y grows downward while rows
                        ' count upward, so row 1 lands at the bottom. Example: 3 rows of 800
                        ' pixels put row 1 at y 1600 and row 3 at y 0.
                        imgList.Add(New Object() {(outTempFolder & System.IO.Path.DirectorySeparatorChar & "export_c" & xImageCount & "_r" & yImageCount & ".jpg"), ((xImageCount - 1) * screenX), ((totalYTiles - yImageCount) * screenY)})
                    End If

                    ' Moves one tile north. The next column starts again from dfExtent.YMin.
                    .YMin = .YMax
                    .YMax = .YMin + tileHeightMU
                Next

                .XMin = .XMax
                .XMax = .XMin + tileWidthMU
                .YMin = dfExtent.YMin
                .YMax = .YMin + tileHeightMU
                Dim pMap As ESRI.ArcGIS.Carto.IMap
                Dim pLayers As IEnumLayer
                Dim pLayer As ILayer
                Dim pWMS As IWMSMapLayer
                pMap = pActiveView.FocusMap
                ' Runs once per column. Layers is called with recursion on, so WMS layers inside
                ' group layers are cleared too.
                pLayers = pMap.Layers(Nothing, True)
                pLayer = pLayers.Next
                Do Until pLayer Is Nothing
                    If TypeOf pLayer Is IWMSMapLayer Then
                        pWMS = pLayer
                        pWMS.ClearDrawCache()
                    End If
                    pLayer = pLayers.Next
                Loop
            Next
            ' Restore the old spatial Reference on the old datasets
            pMxDoc.FocusMap.SpatialReference = activeSR

            ' reset the progrss bar
            frmExportData.pBar.Value = 0

            ' ***************** BEGIN IMAGE MOSAIC ROUTINES ********************

            ' Option 1 - if KMZ than we will test the KMZ results code
            If LCase(fileExt) = "kmz" Then
                frmExportData.Status_AddToLog("  Zipping to KMZ file at " & path & System.IO.Path.DirectorySeparatorChar & fileName & "." & fileExt, True, 8)
                ' doc.kml refers to tiles as files/<name>, matching the files folder
                ' KMZ_CreateBaseImages made under kmzproc.
                Data_Files_Zip(outTempFolder + System.IO.Path.DirectorySeparatorChar + "kmzproc", path & System.IO.Path.DirectorySeparatorChar & fileName & "." & fileExt)

                ' Delete Temporary files from before
                frmExportData.Status_AddToLog("  Deleting temporary files from " & outTempFolder, True, 8)
                System.IO.Directory.Delete(outTempFolder, True)

                frmExportData.Status_AddToLog("Created KMZ file of " & iTileCount & " images.", True, 8)
                frmExportData.Status_AddToLog("FINISHED PROCESSING - " & Now(), True, 16)

                ' The KMZ path ends here; everything below belongs to the mosaic path.
                Exit Sub ' You are done... Can exit this routine
            End If

            ' Option 2 - mosaic the tiles into a single image
            Dim gdbPath As String
            frmExportData.Status_AddToLog("  Mosaicing images together", True, 8)
            ' MosaicRasters takes every file directly in outTempFolder whose name ends in jpg or
            ' jp2, placing each by its world file.
            gdbPath = MosaicRasters(outTempFolder, path, (fileName & "." & fileExt), cSize)

            ' Delete temporary files from before
            frmExportData.Status_AddToLog("  Deleting temporary files from " & outTempFolder, True, 8)
            ' File.Delete does not throw when a file is missing, so these lines run whether or not
            ' the tools wrote the side files.
            System.IO.File.Delete(path & System.IO.Path.DirectorySeparatorChar & fileName & ".aux.xml")
            System.IO.File.Delete(path & System.IO.Path.DirectorySeparatorChar & fileName & "." & fileExt & ".aux.xml")
            System.IO.File.Delete(path & System.IO.Path.DirectorySeparatorChar & fileName & "." & fileExt & ".xml")
            System.IO.File.Delete(path & System.IO.Path.DirectorySeparatorChar & fileName & ".rrd")
            System.IO.Directory.Delete(outTempFolder, True)

            ' Setup some logfile output information
            frmExportData.Status_AddToLog("  Output Resolution: " & cSize, True, 8)
            frmExportData.Status_AddToLog("  Data Frame Dimensions (map units):  X-" & totalWidthMU & ", Y-" & totalHeightMU, True, 8)
            frmExportData.Status_AddToLog("  Data Frame Dimensions (pixels):  X-" & screenX & ", Y-" & screenY, True, 8)
            frmExportData.Status_AddToLog("  Tile Dimensions (map units):  X-" & tileWidthMU & ", Y-" & tileHeightMU, True, 8)
            frmExportData.Status_AddToLog("  Number of Tiles:  X-" & totalXTiles & ", Y-" & totalYTiles, True, 8)
            frmExportData.Status_AddToLog("FINISHED PROCESSING - " & Now(), True, 16)
            ' Add composite image to the Map Document
            If System.IO.File.Exists(path & System.IO.Path.DirectorySeparatorChar & fileName & "." & fileExt) Then
                If MsgBox("Would you like to add the mosaiced image to your map?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Dim pRasterLayer As IRasterLayer
                    pRasterLayer = New RasterLayer
                    pRasterLayer.CreateFromFilePath(path & System.IO.Path.DirectorySeparatorChar & fileName & "." & fileExt)
                    pMxDoc.FocusMap.AddLayer(pRasterLayer)
                    pMxDoc.ActiveView.Refresh()
                End If
            End If
        End With

' Reached on success as well; Err.Number is 0 then and no message is shown. A declined prompt
' and Cancel come here too, so the map gets its spatial reference back and the temporary folder
' goes.
ErrHandler:
        If Err.Number <> 0 Then MsgBox("Error #" & Err.Number & ":  " & Err.Description, MsgBoxStyle.Critical, "ExportActiveView_ToResolution - " & Err.Source)
        If Not activeSR Is Nothing Then pMxDoc.FocusMap.SpatialReference = activeSR
        If System.IO.Directory.Exists(outTempFolder) Then System.IO.Directory.Delete(outTempFolder, True)
    End Sub

    ''' <summary>
    ''' Reads the world file whose extension pairs with the image: tif with tfw, jpg with jgw. dy
    ''' comes back positive, north to south. The ByRef values stay as passed when the world file is
    ''' missing or has fewer than six lines.
    ''' </summary>
    Public Sub WorldFile_Read(ByVal fileName As String, ByRef x As Double, ByRef y As Double, ByRef dx As Decimal, ByRef dy As Decimal)
        Dim fileNameOut As String
        fileNameOut = Microsoft.VisualBasic.Left(fileName, Len(fileName) - 3)
        Select Case LCase(Microsoft.VisualBasic.Right(fileName, 3))
            Case Is = "tif" : fileNameOut = fileNameOut + "tfw"
            Case Is = "jpg" : fileNameOut = fileNameOut + "jgw"
        End Select

        If System.IO.File.Exists(fileNameOut) = False Then Exit Sub

        Dim strArray() As String
        strArray = System.IO.File.ReadAllLines(fileNameOut)

        If strArray.Length < 6 Then Exit Sub

        x = strArray(4)
        y = strArray(5)
        dx = strArray(0)
        dy = -strArray(3)
    End Sub

    ''' <summary>
    ''' Writes six lines in the order dx, 0, 0, -dy, x, y, with dy given positive. File.AppendText
    ''' adds to an existing file rather than replacing it.
    ''' </summary>
    Public Sub WorldFile_Write(ByVal theLoc, ByVal x, ByVal y, ByVal dx, ByVal dy)
        Dim pString As String
        pString = dx & vbCrLf & "0" & vbCrLf & "0" & vbCrLf & -dy & vbCrLf & x & vbCrLf & y
        Using sw As StreamWriter = File.AppendText(theLoc)
            sw.WriteLine(pString)
            sw.Close()
        End Using

        'The worldfile is a standard text file as well.  The worldfile is 
        'linked to the file extension of the corresponding jpeg file.  If 
        'the jpeg file is called export_c1_r1.jpg then the worldfile must be 
        'called export_c1_r1.jgw.  GE will not recognize the worldfile unless 
        'it is named correctly.  
    End Sub

    ''' <summary>
    ''' Also appends rather than replaces. pString holds the GroundOverlay entries built by
    ''' KML_GetEntry.
    ''' </summary>
    Public Sub KML_Write(ByVal theLoc As String, ByVal mapName As String, ByVal pString As String)
        Dim tString As String
        tString = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & _
         "<kml xmlns=""http://www.opengis.net/kml/2.2""" & " xmlns:gx=""http://www.google.com/kml/ext/2.2"" xmlns:kml=""http://www.opengis.net/kml/2.2"" " & _
         "xmlns:atom=""http://www.w3.org/2005/Atom"">" & vbCrLf & _
         "<Folder>" & vbCrLf & _
         "  <name>" + mapName + "</name>" & vbCrLf & _
         pString & vbCrLf & _
         "</Folder>" & vbCrLf & _
         "</kml>"

        Using sw As StreamWriter = File.AppendText(theLoc)
            sw.WriteLine(tString)
            sw.Close()
        End Using
        'The KML file is nothing more than a text file.  The file 
        'starts with standard XML lines, which you will always include. 
        'The lines <Folder></Folder> will enclose your ”root” folder 
        'that has the file’s name</name>.    (this is the file name 
        'that will show in your Google Earth “Places” list.

        'Next, you must enter each JPG file along with its geographic 
        'boundary extents.  This info is making use of the corresponding 
        'worldfile.  

    End Sub

    ''' <summary>
    ''' Unlike KMZ_CreateBaseImages, this cuts from the top-left. curY starts at the world file's y
    ''' and moves south by tileH * dy per row, and tiles are named name_row_col.
    ''' </summary>
    Public Sub KMZ_ConvertImageToKMZ(ByVal inputImage As String, ByVal XYdim As Integer, ByVal outputLoc As String, ByVal outputFileName As String, frmStatus As frmExportData)

        '** PROCEDURE: KMZ_ConvertImageToKMZ
        '** Description:  Split the image to a series of images without overlaps and create the KML files so they can be used for KMZ
        '** Parameters:  inputImage - relative path and filename of input image, XYdim=max dimension in X or Y to split image to
        '                   outputLoc = location to save KMZ output, outputFileName = name of KMZ output file

        ' Zip Process
        ' Create folders
        Dim pDir As String
        pDir = outputLoc + System.IO.Path.DirectorySeparatorChar + Format(Now(), "yyyyMMdd_hhmmss")
        FileIO.FileSystem.CreateDirectory((pDir + System.IO.Path.DirectorySeparatorChar + "files"))
        Dim currentDir As String
        currentDir = (pDir + System.IO.Path.DirectorySeparatorChar + "files")

        ' Begin Processing
        Dim iName As String
        iName = FileIO.FileSystem.GetFileInfo(inputImage).Name
        ' Drops the last four characters, taken to be a dot and a three-letter extension.
        iName = Microsoft.VisualBasic.Left(iName, Len(iName) - 4)

        Dim x As Double = 0 : Dim y As Double = 0
        Dim dx As Decimal = 0 : Dim dy As Decimal = 0
        ' x, y, dx and dy stay 0 if the image has no world file.
        WorldFile_Read(inputImage, x, y, dx, dy)
        Dim img As Bitmap
        img = Bitmap.FromFile(inputImage)

        Dim totalH As Integer = img.Height
        Dim totalW As Integer = img.Width
        Dim totalYRead As Integer = 0
        Dim totalXRead As Integer = 0
        Dim curX As Double = x
        Dim curY As Double = y
        Dim tileH As Integer = XYdim
        Dim tileW As Integer = XYdim
        Dim colCount As Integer = 0
        Dim rowCount As Integer = 0
        Dim pString As String = ""
        While tileH <> 0
            totalXRead = 0
            curX = x
            tileW = XYdim
            rowCount += 1
            If (totalYRead + tileH) > totalH Then tileH = totalH - totalYRead
            While tileW <> 0
                colCount += 1
                frmStatus.Status_AddToLog("    Splitting to KMZ tiles column " & colCount & ", row " & rowCount, True, 8)
                If (totalXRead + tileW) > totalW Then tileW = totalW - totalXRead
                Dim bmTemp As Bitmap
                bmTemp = New Bitmap(tileW, tileH)
                Dim gTemp As Graphics
                gTemp = Graphics.FromImage(bmTemp)

                ' Copies a tileW by tileH block from (totalXRead, totalYRead) of the source, pixel
                ' for pixel.
                gTemp.DrawImage(img, New Rectangle(0, 0, tileW, tileH), totalXRead, totalYRead, tileW, tileH, GraphicsUnit.Pixel)
                gTemp.Dispose()
                bmTemp.Save((currentDir + System.IO.Path.DirectorySeparatorChar + iName + "_" + CStr(rowCount) + "_" + CStr(colCount) + ".jpg"), System.Drawing.Imaging.ImageFormat.Jpeg)
                bmTemp.Dispose()
                WorldFile_Write((currentDir + System.IO.Path.DirectorySeparatorChar + iName + "_" + CStr(rowCount) + "_" + CStr(colCount) + ".jgw"), curX, curY, dx, dy)
                pString = pString & KML_GetEntry((iName + "_" + CStr(rowCount) + "_" + CStr(colCount) + ".jpg"), curY, (curY - (tileH * dy)), (curX + (tileW * dx)), curX) & vbCrLf

                curX += (tileW * dx)
                totalXRead += tileW
                If totalXRead >= totalW Then Exit While
            End While
            curY -= (tileH * dy)
            totalYRead += tileH
            If totalYRead >= totalH Then Exit While
            colCount = 0
        End While
        img.Dispose()

        KML_Write((pDir + System.IO.Path.DirectorySeparatorChar + "doc.kml"), iName, pString)
        Data_Files_Zip(pDir, (outputLoc + System.IO.Path.DirectorySeparatorChar + outputFileName))
        frmStatus.Status_AddToLog("FINISHED PROCESSING KMZ FILE - " & Now(), True, 8)
        frmStatus.Status_AddToLog("  Tile Dimensions (pixels): " & XYdim, True, 8)
        frmStatus.Status_AddToLog("  Number of Tiles:  X-" & colCount & ", Y-" & rowCount, True, 8)

    End Sub

    ''' <summary>
    ''' The href is relative, so the tile must sit in a files folder next to doc.kml inside the KMZ.
    ''' n, s, e and w are the tile's edges in degrees.
    ''' </summary>
    Public Function KML_GetEntry(ByVal fileName, ByVal n, ByVal s, ByVal e, ByVal w) As String
        'The next lines of the KML represent one jpeg tile and its extents.

        KML_GetEntry = ""
        KML_GetEntry = "  <GroundOverlay>" & vbCrLf & _
         "    <name>" & fileName & "</name>" & vbCrLf & _
         "    <drawOrder>49</drawOrder>" & vbCrLf & _
         "    <Icon>" & vbCrLf & _
          "      <href>files/" & fileName & "</href>" & vbCrLf & _
         "    </Icon>" & vbCrLf & _
         "    <LatLonBox>" & vbCrLf & _
         "      <north>" & n & "</north>" & vbCrLf & _
         "      <south>" & s & "</south>" & vbCrLf & _
         "      <east>" & e & "</east>" & vbCrLf & _
         "      <west>" & w & "</west>" & vbCrLf & _
         "    </LatLonBox>" & vbCrLf & _
         "  </GroundOverlay>"

    End Function

    ''' <summary>
    ''' Entries are stored without compression because they are mostly JPEG already. AddDirectory
    ''' keeps the folder layout below inDir, which the files/ hrefs in doc.kml rely on. Always
    ''' returns True; failures surface as exceptions.
    ''' </summary>
    Private Function Data_Files_Zip(ByVal inDir As String, ByVal zipFile As String) As Boolean
        Using zip1 As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile
            zip1.CompressionLevel = Ionic.Zlib.CompressionLevel.None
            zip1.AddDirectory(inDir)
            zip1.Save(zipFile)
        End Using

        System.Windows.Forms.Application.DoEvents()
        Return True
    End Function

    Private Sub CreateZipFile(ByVal Filename As String)
    End Sub

    Private Sub ZipFile(ByVal Input As String, ByVal Filename As String)
    End Sub

    ' ***************************************************************************
    ' *************  END MAP EXPORT AND MOSAICKING ROUTINES  ********************
    ' ***************************************************************************
    Public Sub ExportActiveView(ByVal pActiveView As ESRI.ArcGIS.Carto.IActiveView, _
                                Optional ByVal pEnvelope As ESRI.ArcGIS.Geometry.IEnvelope = Nothing, _
                                Optional ByVal aFileName As String = "")
        'purpose:  export data to image file
        'modified to allow setting of the output resolution (default 72 image), to export a passed ActiveView instead of forcing focusmap.
        'also allows for an optional envelope to be passed to determine the size of the export
        'if no envelope is passed, it uses the activeview.  it also does a checktocontinue and cancelable.
        On Error GoTo ErrorHandler

        Dim bContinue As Boolean

        Dim rect1 As ESRI.ArcGIS.esriSystem.tagRECT
        Dim rect2 As ESRI.ArcGIS.esriSystem.tagRECT
        Dim hdcOld As Long
        Dim lPrevQual As Long
        Dim lDeviceRes As Long
        Dim screenWidth As Long
        Dim lOutResolution As Long
        Dim aExtent As ESRI.ArcGIS.Geometry.IEnvelope
        Dim status As String

        Dim pMxApp As ESRI.ArcGIS.Framework.IApplication = My.ArcMap.Application
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = CType(pMxApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)

        Dim pDispTrans As ESRI.ArcGIS.Display.IDisplayTransformation
        Dim pExporter As ESRI.ArcGIS.Output.IExport
        Dim pOutputRasterSettings As ESRI.ArcGIS.Display.IOutputRasterSettings
        Dim pExtent As IEnvelope
        Dim pOutExtent As IEnvelope

        ' Export in JPEG format
        pExporter = New ESRI.ArcGIS.Output.ExportJPEG
        Dim pPixelBounds As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pCancelTracker As ESRI.ArcGIS.esriSystem.ITrackCancel
        pCancelTracker = New ESRI.ArcGIS.Display.CancelTracker

        pOutputRasterSettings = pActiveView.ScreenDisplay.DisplayTransformation
        Dim lResampleRatio As Long 'restores after export
        ' Saved so the display's ResampleRatio can be put back after the export. Meanwhile
        ' SetOutputQuality sets it to 1, which renders every pixel.
        lResampleRatio = pOutputRasterSettings.ResampleRatio

        If TypeOf pExporter Is ESRI.ArcGIS.Output.IExportImage Then
            SetOutputQuality(pActiveView, 1)
        Else
            If TypeOf pExporter Is ESRI.ArcGIS.Display.IOutputRasterSettings Then
                pOutputRasterSettings = pExporter
                pOutputRasterSettings.ResampleRatio = 1
                pOutputRasterSettings = Nothing
            End If
        End If

        Dim filepath As String
        If aFileName = "" Then
            Dim filename As String
            filepath = "d:\gistemp\"
            filename = Left(CObj(pMxDoc).Title, Len(CObj(pMxDoc).Title) - 4)
            ' The extension is the second field of the exporter's Filter with its first two
            ' characters dropped; for example, a field "*.jpg" gives "jpg".
            pExporter.ExportFileName = filepath & filename & "." & Right(Split(pExporter.Filter, "|")(1), Len(Split(pExporter.Filter, "|")(1)) - 2)
        Else 'use passed filename
            pExporter.ExportFileName = aFileName
        End If
        'Do this to set up all the screen displays correctly
        Dim hDC As IntPtr
        hDC = GetDC(IntPtr.Zero)
        lDeviceRes = GetDeviceCaps(hDC, 88) ' 88 = Logical xpixels/inch in X
        ReleaseDC(IntPtr.Zero, hDC)

        screenWidth = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Size.Width
        ' Output DPI equals the screen DPI, so the scale factor below is 1 and each export has the
        ' view's pixel size. Any other value would resize the tiles the caller's grid assumes.
        lOutResolution = lDeviceRes
        pExporter.Resolution = lOutResolution ' seems like this is needed

        pPixelBounds = New Envelope
        If TypeOf pActiveView Is IPageLayout Then
            'we want to print this entire page layout including the full page size
            rect1 = pActiveView.ExportFrame 'returns pixel units
            'get the graphics bounds from pagelayout - this gets us the bounds of all the grahpics that have been added to the layout
            aExtent = GetGraphicsExtent(pActiveView) 'in pagelayout units

            'convert page units to pixels at the selected resolution (exporter.resolution is in dpi)
            Dim pPageLayout As IPageLayout = pActiveView
            Dim pUnitConverter As IUnitConverter = New UnitConverter
            pPixelBounds.XMin = 0
            pPixelBounds.YMin = 0
            'use the following stuff to set the width and height of the exported image
            pPixelBounds.XMax = ((pUnitConverter.ConvertUnits(aExtent.XMax, pPageLayout.Page.Units, esriUnits.esriInches)) * pExporter.Resolution) - (pUnitConverter.ConvertUnits(aExtent.XMin, pPageLayout.Page.Units, esriUnits.esriInches) * pExporter.Resolution)
            pPixelBounds.YMax = (pUnitConverter.ConvertUnits(aExtent.YMax, pPageLayout.Page.Units, esriUnits.esriInches) * pExporter.Resolution) - (pUnitConverter.ConvertUnits(aExtent.YMin, pPageLayout.Page.Units, esriUnits.esriInches) * pExporter.Resolution)

            ' Fix truncates, so the +1 keeps a trailing part-pixel inside the rectangle.
            rect2.bottom = Fix(pPixelBounds.YMax) + 1
            rect2.left = Fix(pPixelBounds.XMin)
            rect2.top = Fix(pPixelBounds.YMin)
            rect2.right = Fix(pPixelBounds.XMax) + 1

            'somehow this works for pagelayouts.  but seems that pOutExtent needs to be different for maps or layers
            pOutExtent = aExtent
        Else 'Map so export the entire focusmap's extent (this is what gets imaged)
            'get dimensions
            pDispTrans = pActiveView.ScreenDisplay.DisplayTransformation
            rect1.left = 0
            rect1.top = 0
            rect1.right = pDispTrans.DeviceFrame.right
            rect1.bottom = pDispTrans.DeviceFrame.bottom
            If pEnvelope Is Nothing Then 'export the full extent of the dataframe
                pOutExtent = New Envelope
                pOutExtent = pDispTrans.FittedBounds 'this has to be used by IWorldFileSettings 
                'it does not matter what resolution you want to export it is set by setting .ResampleRatio to 1
            Else 'export the passed envelope (for tiling export image)
                ' The passed envelope is drawn into the whole device frame, so map units per pixel
                ' are the envelope width over the frame width. The tiling caller sizes the
                ' envelope so that this equals the cell size.
                pOutExtent = pEnvelope
            End If
            'maps are easier
            rect2.bottom = rect1.bottom * (lOutResolution / lDeviceRes)
            rect2.left = rect1.left * (lOutResolution / lDeviceRes)
            rect2.top = rect1.top * (lOutResolution / lDeviceRes)
            rect2.right = rect1.right * (lOutResolution / lDeviceRes)
            pPixelBounds.PutCoords(rect2.left, rect2.top, rect2.right, rect2.bottom)
        End If

        With pExporter
            'This is used to export the graphics to a world file
            Dim pWorldfileSettings As ESRI.ArcGIS.Output.IWorldFileSettings
            pWorldfileSettings = pExporter
            ' Makes the exporter write a world file for pOutExtent beside the image.
            pWorldfileSettings.MapExtent = pOutExtent
            pWorldfileSettings.OutputWorldFile = True 'else dont export same extent file (*tfw)
            .PixelBounds = pPixelBounds
            .TrackCancel = pCancelTracker
            .StepProgressor = My.ArcMap.Application.StatusBar.ProgressBar
        End With

        pCancelTracker.Reset() 'sets the cancel tracker timer
        ' Only a key press cancels; mouse clicks are ignored.
        pCancelTracker.CancelOnClick = False
        pCancelTracker.CancelOnKeyPress = True
        bContinue = pCancelTracker.Continue
        Dim lHDC2 As Long

        'Start exporting to the output
        lHDC2 = pExporter.StartExporting
        'Export Graphics portion
        pActiveView.Output(lHDC2, pExporter.Resolution, rect2, pOutExtent, pCancelTracker)

        'Export the graphics to a file
        bContinue = pCancelTracker.Continue 'checks for termination request by calling checktocontinue behind the scenes
        ' The file is written only when not cancelled, and Cleanup runs either way.
        If bContinue Then
            status = "Writing export file..."
            My.ArcMap.Application.StatusBar().Message(0) = status
            pExporter.FinishExporting()
            pExporter.Cleanup()
        Else
            pExporter.Cleanup()
        End If
        pCancelTracker.CancelOnClick = False
        pCancelTracker.CancelOnKeyPress = True
        bContinue = pCancelTracker.Continue ' checkTocontinue again to allow termination by the user during the image write to disk
        If bContinue Then
            status = "Finished exporting '" & pExporter.ExportFileName & "'"
            My.ArcMap.Application.StatusBar().Message(0) = status
        End If

        'restore resample and resolution as you found it
        SetOutputQuality(pActiveView, lResampleRatio)

        pCancelTracker = Nothing
        pExporter = Nothing
        pOutputRasterSettings = Nothing
        pPixelBounds = Nothing
        pDispTrans = Nothing
        pMxDoc = Nothing
        rect2.bottom = 0
        rect2.left = 0
        rect2.top = 0
        rect2.right = 0
        rect1.bottom = 0
        rect1.left = 0
        rect1.top = 0
        rect1.right = 0
        pOutExtent = Nothing

' Reached on success too; Err.Number is 0 then.
ErrorHandler:
        If Err.Number <> 0 Then MsgBox("Error #" & Err.Number & ":  " & Err.Description, MsgBoxStyle.Critical, "ExportActiveView - " & Err.Source)
    End Sub

    ''' <summary>
    ''' For a page layout, both the layout's display and the display of every map frame in it get
    ''' the ratio. Errors jump to ExitRoutine, which also runs on success.
    ''' </summary>
    Private Sub SetOutputQuality(ByVal pActiveView As ESRI.ArcGIS.Carto.IActiveView, ByVal iResampleRatio As Long)
        'purpose:  to set the quality of the exported image by changing the dpi.
        On Error GoTo ExitRoutine

        Dim pElement As ESRI.ArcGIS.Carto.IElement
        Dim pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer
        Dim pMap As ESRI.ArcGIS.Carto.IMap
        Dim pMapFrame As ESRI.ArcGIS.Carto.IMapFrame
        Dim pOutputRasterSettings As ESRI.ArcGIS.Display.IOutputRasterSettings
        Dim pAvOriginal As ESRI.ArcGIS.Carto.IActiveView
        'Set the quality of the export to high
        If TypeOf pActiveView Is ESRI.ArcGIS.Carto.IMap Then
            pOutputRasterSettings = pActiveView.ScreenDisplay.DisplayTransformation
            pOutputRasterSettings.ResampleRatio = iResampleRatio
            'Note this changes the screen display dpi which is reset by exportimage
            'Note: If you set this you must use PageLayoutView.Resize which calls this internally
            'and sets the screen display dpi
        ElseIf TypeOf pActiveView Is ESRI.ArcGIS.Carto.IPageLayout Then
            'so we can switch it back
            'set for pagelayout
            pOutputRasterSettings = pActiveView.ScreenDisplay.DisplayTransformation
            pOutputRasterSettings.ResampleRatio = iResampleRatio

            pGraphicsContainer = pActiveView
            pGraphicsContainer.Reset()
            pElement = pGraphicsContainer.Next

            Do Until pElement Is Nothing
                If TypeOf pElement Is ESRI.ArcGIS.Carto.IMapFrame Then
                    pMapFrame = pElement
                    pAvOriginal = pMapFrame.Map
                    pOutputRasterSettings = pAvOriginal.ScreenDisplay.DisplayTransformation
                    pOutputRasterSettings.ResampleRatio = iResampleRatio
                End If
                pElement = pGraphicsContainer.Next
            Loop
        End If
ExitRoutine:
        pMap = Nothing
        pGraphicsContainer = Nothing
        pElement = Nothing
        pOutputRasterSettings = Nothing
        pMapFrame = Nothing
        pAvOriginal = Nothing
        If Err.Number <> 0 Then MsgBox("Error #" & Err.Number & ":  " & Err.Description, MsgBoxStyle.Critical, "SetOutputQuality - " & Err.Source)
    End Sub

    ''' <summary>
    ''' Expects a page layout view. With no elements, the union envelope stays empty.
    ''' </summary>
    Public Function GetGraphicsExtent(ByVal pActiveView As IActiveView) As IEnvelope
        'Get the extent of the graphics on a pagelayout in pagelayout (world units)
        On Error GoTo ExitRoutine
        Dim pEnv As IEnvelope
        Dim pUnionEnv As IEnvelope
        pUnionEnv = New Envelope
        Dim pDisp As IDisplay
        Dim pElement As IElement
        pEnv = New Envelope
        Dim pGraphicsContainer As IGraphicsContainer
        Dim pPageLayout As IPageLayout

        pPageLayout = pActiveView
        pDisp = pActiveView.ScreenDisplay

        pGraphicsContainer = pActiveView
        pGraphicsContainer.Reset()
        pElement = pGraphicsContainer.Next

        Do While Not pElement Is Nothing
            pElement.QueryBounds(pDisp, pEnv)
            pUnionEnv.Union(pEnv)
            pElement = pGraphicsContainer.Next
        Loop

        ' Clearing pUnionEnv below does not affect the reference already returned.
        GetGraphicsExtent = pUnionEnv

ExitRoutine:
        pEnv = Nothing
        pUnionEnv = Nothing
        pGraphicsContainer = Nothing
        pPageLayout = Nothing
        pDisp = Nothing
        pElement = Nothing
        If Err.Number <> 0 Then MsgBox("Error #" & Err.Number & ":  " & Err.Description, MsgBoxStyle.Critical, "GetGraphicsExtent - " & Err.Source)
    End Function

    Public Function CreateUnmanagedRasterCatalog(outputFolder As String, outputGDBName As String, outputRasterName As String) As Boolean

        On Error GoTo ErrHandler

        ' Create a File GeoDatatabase
        Dim createFileGDB1 As New ESRI.ArcGIS.DataManagementTools.CreateFileGDB
        createFileGDB1.out_folder_path = outputFolder
        createFileGDB1.out_name = outputGDBName

        gpProcessor.Execute(createFileGDB1, Nothing)

        ' Create a Raster Catalog within the GDB
        Dim createRasterCatalog1 As New ESRI.ArcGIS.DataManagementTools.CreateRasterCatalog
        createRasterCatalog1.out_path = outputFolder & System.IO.Path.DirectorySeparatorChar & outputGDBName
        createRasterCatalog1.out_name = outputRasterName
        ' An unmanaged catalog references the rasters where they sit instead of copying them into
        ' the geodatabase.
        createRasterCatalog1.raster_management_type = "unmanaged"

        gpProcessor.Execute(createRasterCatalog1, Nothing)

        createFileGDB1 = Nothing
        createRasterCatalog1 = Nothing
        Return True

ErrHandler:
        If Err.Number <> 0 Then MsgBox("Error #" & Err.Number & ":  " & Err.Description, MsgBoxStyle.Critical, "CreateUnmanagedRasterCatalog - " & Err.Source) : Return False
    End Function

    Public Function Workspace_AddToRasterCatalog(ByVal inputFolder As String, ByVal rasterCatalogPath As String) As Boolean

        ' Description:  Add images from a workspace connection to a raster catalog in a GDB
        On Error GoTo ErrHandler

        Dim parameters1 As ESRI.ArcGIS.esriSystem.IVariantArray
        parameters1 = New ESRI.ArcGIS.esriSystem.VarArrayClass()
        parameters1.Add(inputFolder)
        parameters1.Add(rasterCatalogPath)

        gpProcessor.Execute("WorkspaceToRasterCatalog", parameters1, Nothing)

        ' Clear variables
        parameters1 = Nothing
        ' Success leaves here, so the Return False below is reached only after an error.
        Return True

ErrHandler:
        If Err.Number <> 0 Then MsgBox("Error #" & Err.Number & ":  " & Err.Description, MsgBoxStyle.Critical, "Workspace_AddToRasterCatalog - " & Err.Source)
        Return False
    End Function

    Public Function OpenRasterGDBWorkspace(ByVal connStr As String) As ESRI.ArcGIS.Geodatabase.IWorkspace
        ' returns a workspace (used to create a new raster catalog)
        On Error GoTo ErrHandler

        Dim workspaceFact As IWorkspaceFactory2 = New FileGDBWorkspaceFactoryClass()
        Dim workspace1 As IWorkspace = workspaceFact.OpenFromFile(connStr, 0)

        ' The return value is already set, so clearing workspace1 below does not clear it.
        OpenRasterGDBWorkspace = workspace1

        ' Clear Variables
        workspaceFact = Nothing
        workspace1 = Nothing

ErrHandler:
        If Err.Number <> 0 Then MsgBox("Error #" & Err.Number & ":  " & Err.Description, MsgBoxStyle.Critical, "OpenRasterGDBWorkspace - " & Err.Source)
    End Function

    Public Function GetArcGISInstallFolder() As String

        '** PROCEDURE: GetArcGISInstallFolder
        '** Description:  Returns the folder where the ArcGIS software was installed
        '** Parameters:  None
        '** Returns:  String

        Dim esriKey As Microsoft.Win32.RegistryKey
        ' OpenSubKey returns Nothing when the key is absent, and GetValue then throws.
        esriKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\ESRI\ArcGIS", False)

        Return esriKey.GetValue("InstallDir")
    End Function

    ''' <summary>
    ''' Existing outputs are overwritten. Exceptions from Execute are caught and only the
    ''' geoprocessor messages are logged, so callers carry on and receive Nothing. Handlers are
    ''' attached for this one call and removed afterwards.
    ''' </summary>
    Private Function GP_RunTool(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor, ByVal process As ESRI.ArcGIS.Geoprocessor.IGPProcess, ByVal tc As ITrackCancel) As Object
        ' Set the overwrite output option to true
        GP_RunTool = Nothing
        Dim message As GPMessageEventHandler = New GPMessageEventHandler
        gp.RegisterGeoProcessorEvents(message)
        gp.AddOutputsToMap = False
        gp.OverwriteOutput = True

        AddHandler message.GPMessage, AddressOf OnGPMessage
        AddHandler message.GPPreToolExecute, AddressOf OnGPPreToolExecute
        AddHandler message.GPToolboxChanged, AddressOf OnGPToolboxChanged
        AddHandler message.GPPostToolExecute, AddressOf OnGPPostToolExecute
        Try
            GP_RunTool = gp.Execute(process, tc)
        Catch ex As Exception
            GP_ReturnMessages(gp)
        End Try

        RemoveHandler message.GPMessage, AddressOf OnGPMessage
        RemoveHandler message.GPPreToolExecute, AddressOf OnGPPreToolExecute
        RemoveHandler message.GPToolboxChanged, AddressOf OnGPToolboxChanged
        RemoveHandler message.GPPostToolExecute, AddressOf OnGPPostToolExecute

        gp.UnRegisterGeoProcessorEvents(message)

    End Function

    Private Sub OnGPPostToolExecute(ByVal sender As Object, ByVal e As GPPostToolExecuteEventArgs)
        Trace.WriteLine(e.Result.ToString())
        frmExportData.Status_AddToLog(e.Result.ToString(), True, 8)
    End Sub

    Private Sub OnGPToolboxChanged(ByVal sender As Object, ByVal e As EventArgs)
        Trace.WriteLine("OnGPToolboxChanged")
    End Sub

    Private Sub OnGPPreToolExecute(ByVal sender As Object, ByVal e As GPPreToolExecuteEventArgs)
        Trace.WriteLine(e.Description)
        frmExportData.Status_AddToLog(e.Description, True, 8)
    End Sub


    Private Sub OnGPMessage(ByVal sender As Object, ByVal e As GPMessageEventArgs)
        Trace.WriteLine(e.Message)
        frmExportData.Status_AddToLog("  " & e.Message, True, 8)
        ' Advances the bar once for each message whose first 22 characters match the literal
        ' below, ignoring case. MosaicRasters sets the bar's maximum to numTiles for this.
        If Len(e.Message) > 22 Then
            If LCase(Left(e.Message, 22)) = "successfully mosaicked" Then frmExportData.pBar.Increment(1)
        End If
    End Sub


    Private Sub GP_ReturnMessages(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor)
        If gp.MessageCount > 0 Then
            Dim i As Integer
            For i = 0 To gp.MessageCount - 1
                frmExportData.Status_AddToLog(gp.GetMessage(i), True, 8)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Paints tiles onto one canvas at the pixel offsets row(1) and row(2), as built in
    ''' ExportActiveView_ToResolution. The image is saved as JPEG whatever fileName's extension, and
    ''' the world file uses pixelSize for both dx and dy. Always returns "".
    ''' </summary>
    Public Function MosaicRasters_VB(ByVal imgList As ArrayList, ByVal totWidth As Integer, ByVal totHeight As Integer, ByVal upperLeftX As Double, ByVal upperLeftY As Double, ByVal pixelSize As Double, ByVal fileName As String, ByVal frmStatus As frmExportData)
        On Error GoTo ErrHandler

        Dim bm_dest As New Bitmap(totWidth, totHeight)
        Dim g As Graphics = Graphics.FromImage(bm_dest)

        Dim curRow As Object
        Dim src As Bitmap
        Dim retStr As String
        Dim i, totalCount As Integer

        i = 0 : totalCount = imgList.Count
        For Each curRow In imgList
            i += 1
            frmStatus.Status_AddToLog("    Mosaicing image " & i & " of " & totalCount, True, 8)
            src = Bitmap.FromFile(curRow(0))

            ' loop through each row (tile), read the image (Row(0)), and push to Graphics at x (Row(1), y (Row(2))
            Debug.Print(src.Width & " x " & src.Height)
            g.DrawImage(src, CSng(curRow(1)), CSng(curRow(2)), src.Width, src.Height)
            src.Dispose()
        Next
        bm_dest.Save(fileName, System.Drawing.Imaging.ImageFormat.Jpeg)

        retStr = ""
        Select Case LCase(Microsoft.VisualBasic.Right(fileName, 3))
            Case Is = "jpg" : retStr = "jgw"
            Case Is = "tif" : retStr = "tfw"
        End Select

        WorldFile_Write(Microsoft.VisualBasic.Left(fileName, Len(fileName) - 3) + retStr, upperLeftX, upperLeftY, pixelSize, pixelSize)

        src = Nothing : bm_dest.Dispose() : bm_dest = Nothing
        g.Dispose() : g = Nothing
ErrHandler:
        If Err.Number <> 0 Then MsgBox("Error #" & Err.Number & ":  " & Err.Description, MsgBoxStyle.Critical, "MosaicRasters_VB - " & Err.Source)
        Return ""
    End Function

    Public Function MosaicRasters(ByVal inRasters As String, ByVal outWorkspace As String, ByVal outName As String, cellSize As Double) As String
        ' Mosaic the raster data together
        On Error GoTo ErrHandler

        Dim gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor = New ESRI.ArcGIS.Geoprocessor.Geoprocessor()
        ' The intermediate mosaic is built without pyramids; pyramids are built once, on the final
        ' copy.
        gp.SetEnvironmentValue("pyramid", "PYRAMIDS 0")
        gp.SetEnvironmentValue("rasterStatistics", "STATISTICS 1 1")
        gp.AddOutputsToMap = False

        Dim outputTemp As String
        Dim tempFGDB As String
        Dim mosaicProcess As ESRI.ArcGIS.DataManagementTools.MosaicToNewRaster

        ' Create a File geodatabase than create a Raster Dataset
        tempFGDB = Format(DateTime.Now, "yyyyMMdd_hhmmss") & "_mosaictemp.gdb"
        outputTemp = System.IO.Path.Combine(outWorkspace, tempFGDB)
        CreateFileGeodatabase(gp, outWorkspace, tempFGDB)

        ' Mosaic together to a temporary file location
        Dim singleRaster As String
        singleRaster = ""

        ' The tool input is a semicolon-separated path list, and the trailing separator is trimmed
        ' below. EndsWith is case-sensitive, so names ending in ".JPG" are not picked up.
        For Each fileName As String In System.IO.Directory.GetFiles(inRasters)
            If fileName.EndsWith("jpg") Or fileName.EndsWith("jp2") Then
                singleRaster = singleRaster & fileName & ";"
            End If
        Next

        If singleRaster <> "" Then singleRaster = singleRaster.Substring(0, singleRaster.Length - 1)

        ' Output is the raster "mosaic" in the temporary file geodatabase, with three bands.
        mosaicProcess = New ESRI.ArcGIS.DataManagementTools.MosaicToNewRaster(singleRaster, outputTemp, "mosaic", 3)
        GP_RunTool(gp, mosaicProcess, Nothing)
        mosaicProcess = Nothing

        ' Next create a CopyRaster job to create the image pyramids and place into the correct output directory 
        Dim copyRaster As ESRI.ArcGIS.DataManagementTools.CopyRaster
        ' The final copy lands in outWorkspace, and its format follows outName's extension.
        copyRaster = New ESRI.ArcGIS.DataManagementTools.CopyRaster(System.IO.Path.Combine(outputTemp, "mosaic"), System.IO.Path.Combine(outWorkspace, outName))

        ' PYRAMIDS -1 builds all pyramid levels on the final raster.
        gp.SetEnvironmentValue("pyramid", "PYRAMIDS -1")
        gp.SetEnvironmentValue("rasterStatistics", "STATISTICS 1 1")
        gp.AddOutputsToMap = True

        frmExportData.pBar.Maximum = numTiles
        GP_RunTool(gp, copyRaster, Nothing)
        frmExportData.pBar.Value = 0
        gp = Nothing : copyRaster = Nothing
        System.IO.Directory.Delete(outputTemp, True)

        Return outputTemp
ErrHandler:
        If Err.Number <> 0 Then MsgBox("Error #" & Err.Number & ":  " & Err.Description, MsgBoxStyle.Critical, "MosaicRasters - " & Err.Source) : Return ""
    End Function

    Public Sub CreateFileGeodatabase(ByVal gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor, ByVal outputFolder As String, ByVal outFGDB As String)

        Dim createFileGDB1 As New ESRI.ArcGIS.DataManagementTools.CreateFileGDB
        createFileGDB1.out_folder_path = outputFolder
        createFileGDB1.out_name = outFGDB
        GP_RunTool(gp, createFileGDB1, Nothing)

    End Sub

    ''' <summary>
    ''' Wraps a raw window handle as IWin32Window so it can be passed wherever Windows Forms expects
    ''' an owner. The Integer overload converts the handle to IntPtr.
    ''' </summary>
    Public Class ModelessDialog
        Implements System.Windows.Forms.IWin32Window

#Region "Class Implementation"
        ' Local variable for the window handle.
        Private hwnd As IntPtr

        ' Property procedure returns the window handle.
        ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            Get
                Return hwnd
            End Get
        End Property

        Sub New(ByVal windowHandle As IntPtr)
            hwnd = windowHandle
        End Sub
        Sub New(ByVal windowHandle As Integer)
            hwnd = CType(windowHandle, IntPtr)
        End Sub

#End Region

    End Class

End Module
