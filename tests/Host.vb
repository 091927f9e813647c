Imports System.Windows.Forms
Imports ArcMap

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-in ArcMap on a generated image, opens the add-in's dialog as a user does, and
''' answers message boxes.
''' </summary>
Friend Module Host
    Private ReadOnly timers As New List(Of Timer)

    ''' <summary>Colours of the generated map's quarters: north-west, north-east, south-west, south-east.</summary>
    Friend ReadOnly Quarters As Color() = {Color.FromArgb(255, 0, 0), Color.FromArgb(0, 160, 0), Color.FromArgb(0, 0, 255), Color.FromArgb(230, 200, 0)}

    ''' <summary>A new empty folder, which is also TEMP for the module.</summary>
    Friend Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "ExportToImage.Tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "temp"))
        Environment.SetEnvironmentVariable("TEMP", Path.Combine(folder, "temp"))
        Return folder
    End Function

    ''' <summary>A 400 x 300 image of four coloured quarters at cell size cell, upper-left corner (x, y), with its world file.</summary>
    Friend Function MakeImage(file As String, x As Double, y As Double, cell As Double) As String
        Using image As New Bitmap(400, 300), g = Graphics.FromImage(image)
            For q = 0 To 3
                Using brush As New SolidBrush(Quarters(q))
                    g.FillRectangle(brush, (q Mod 2) * 200, (q \ 2) * 150, 200, 150)
                End Using
            Next
            image.Save(file, If(file.EndsWith(".jpg"), Imaging.ImageFormat.Jpeg, Imaging.ImageFormat.Png))
        End Using
        System.IO.File.WriteAllLines(Path.ChangeExtension(file, ".pgw"), {cell, 0, 0, -cell, x + cell / 2, y - cell / 2}.Select(Function(v) v.ToString(Globalization.CultureInfo.InvariantCulture)))
        Return file
    End Function

    ''' <summary>
    ''' The stand-in ArcMap with a map from 10 to 14 east and 47 to 50 north (code 4326), or
    ''' 800 x 600 m from (500000, 5000300) down (any other code), shown.
    ''' </summary>
    Friend Function StartArcMap(folder As String, Optional code As Integer = 4326) As ArcMapWindow
        For Each t In timers : t.Dispose() : Next
        timers.Clear()
        For Each open In Application.OpenForms.Cast(Of Form)().ToList() : open.Dispose() : Next
        Dim image = Path.Combine(folder, "map.png")
        If code = 4326 Then MakeImage(image, 10, 50, 0.01) Else MakeImage(image, 500000, 5000300, 2)
        Dim window As New ArcMapWindow(image, code)
        window.Show()
        Application.DoEvents()
        Return window
    End Function

    ''' <summary>Clicks the add-in's toolbar button, as a user does, and returns the dialog it opens.</summary>
    Friend Function OpenDialog(window As ArcMapWindow) As ExportToImage.frmExportData
        window.Toolbar.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "Export to Image").PerformClick()
        Application.DoEvents()
        Return ExportToImage.modArcMapCode.frmExportData
    End Function

    ''' <summary>Fills the dialog and clicks Export; answers holds the buttons to click in the message boxes, in turn.</summary>
    Friend Sub Export(dialog As ExportToImage.frmExportData, cellSize As String, output As String, ParamArray answers As String())
        dialog.tbxResolutionCell.Text = cellSize
        dialog.tbxOutputPath.Text = output
        Answer(answers)
        dialog.btnExport.PerformClick()
    End Sub

    ''' <summary>
    ''' Clicks, in turn, the button of each answer in the next open message box (OK where the box
    ''' has no such button, so that an error box fails the test rather than hangs it); "STOP" clicks
    ''' the dialog's Cancel button instead.
    ''' </summary>
    Friend Sub Answer(ParamArray answers As String())
        Dim pending As New Queue(Of String)(answers)
        Dim timer As New Timer With {.Interval = 50}
        timers.Add(timer)
        AddHandler timer.Tick,
            Sub()
                If pending.Count = 0 Then timer.Stop() : Return
                If pending.Peek() = "STOP" Then
                    ExportToImage.modArcMapCode.frmExportData.btnCancel.PerformClick()
                    pending.Dequeue()
                    Return
                End If
                For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                    box.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = pending.Peek() OrElse b.Text.Replace("&", "") = "OK").PerformClick()
                    pending.Dequeue()
                    Return
                Next
            End Sub
        timer.Start()
    End Sub

    ''' <summary>The colour at a map point of an image whose upper-left corner is (west, north) at cell size cell.</summary>
    Friend Function ColourAt(file As String, west As Double, north As Double, cell As Double, x As Double, y As Double) As Color
        Using image As New Bitmap(file)
            Return image.GetPixel(CInt(Math.Floor((x - west) / cell)), CInt(Math.Floor((north - y) / cell)))
        End Using
    End Function

    ''' <summary>The colour at a map point of a JPEG placed by the .jgw beside it (dx, 0, 0, -dy, west, north).</summary>
    Friend Function ColourAtWorld(file As String, x As Double, y As Double) As Color
        Dim world = System.IO.File.ReadAllLines(Path.ChangeExtension(file, ".jgw")).Select(Function(l) CDbl(l)).ToArray()
        Return ColourAt(file, world(4), world(5), world(0), x, y)
    End Function

    Friend Sub AssertColour(expected As Color, actual As Color)
        Assert.True(Math.Abs(CInt(expected.R) - actual.R) + Math.Abs(CInt(expected.G) - actual.G) + Math.Abs(CInt(expected.B) - actual.B) < 60, "expected " & expected.ToString() & ", got " & actual.ToString())
    End Sub
End Module
