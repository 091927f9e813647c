' Stand-in for the ArcMap program: `ArcMap.exe <image> [spatial reference code]` opens a map whose
' one raster layer is the image, placed by its world file (4326, the default, is WGS84 in degrees;
' any other code is taken as metres). The window has a button for each Button in the add-in
' manifests (Config.esriaddinx) beside it, and a view that draws the map.
Imports System.Reflection
Imports System.Xml
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry

Public Module ArcMapProgram
    <STAThread>
    Public Sub Main(args As String())
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: ArcMap.exe <image> [spatial reference code]")
            Environment.Exit(2)
        End If
        Application.Run(New ArcMapWindow(args(0), If(args.Length > 1, CInt(args(1)), 4326)))
    End Sub
End Module

Public Class ArcMapWindow
    Inherits Form
    Public ReadOnly Map As New Map
    Public ReadOnly Toolbar As New ToolStrip
    Private ReadOnly view As New MapView

    Public Sub New(image As String, code As Integer)
        Dim references As New SpatialReferenceEnvironment
        Map.SpatialReference = If(code = 4326, references.CreateGeographicCoordinateSystem(code), references.CreateProjectedCoordinateSystem(code))
        Dim layer As New RasterLayer
        layer.CreateFromFilePath(Path.GetFullPath(image))
        Map.AddLayer(layer)
        Text = Path.GetFileName(image) & " - ArcMap"
        ClientSize = New Size(640, 505)
        view.Dock = DockStyle.Fill
        Controls.Add(view)
        Controls.Add(Toolbar)
        AddHandler view.Paint, Sub(sender, e) Map.Draw(e.Graphics, view.ClientRectangle, Map.Extent)
        AddHandler view.Resize, Sub() FitDeviceFrame()
        AddHandler Map.Refreshed, Sub() view.Invalidate()
        FitDeviceFrame()
        ESRI.ArcGIS.Desktop.AddIns.AddIn.Hook = New ArcMapApplication(Handle.ToInt32(), New MxDocument(Map, Path.GetFileNameWithoutExtension(image) & ".mxd"))
        LoadAddIns()
    End Sub

    ''' <summary>The map's device frame is the view's pixel size.</summary>
    Private Sub FitDeviceFrame()
        Map.ScreenDisplay.DisplayTransformation.DeviceFrame = New tagRECT With {.right = view.ClientSize.Width, .bottom = view.ClientSize.Height}
    End Sub

    ''' <summary>Creates each Button of each manifest from the library it names, with its caption.</summary>
    Private Sub LoadAddIns()
        For Each manifest In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.esriaddinx")
            Dim xml As New XmlDocument
            xml.Load(manifest)
            Dim addIn = xml.SelectSingleNode("//*[local-name()='AddIn']")
            Dim library = Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(manifest), addIn.Attributes("library").Value))
            For Each node As XmlNode In addIn.SelectNodes(".//*[local-name()='Button']")
                Dim command As ESRI.ArcGIS.Desktop.AddIns.Button = library.CreateInstance(addIn.Attributes("namespace").Value & "." & node.Attributes("class").Value, True)
                Toolbar.Items.Add(New ToolStripButton(node.Attributes("caption").Value, Nothing, Sub() command.Click()))
            Next
        Next
    End Sub

    Private Class MapView
        Inherits Panel

        Public Sub New()
            DoubleBuffered = True
            BackColor = Color.White
        End Sub
    End Class
End Class
