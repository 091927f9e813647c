' Stand-in for ArcGIS Desktop's mapping libraries (Carto, Display, Framework, ArcMapUI): one data
' view whose map draws its raster layers, each placed by its world file. Page layouts, WMS layers
' and graphics are interfaces only.
Imports System.Drawing.Drawing2D
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display

Namespace ESRI.ArcGIS.Carto

    Public Interface ILayer
    End Interface

    Public Interface IRasterLayer
        Inherits ILayer
        Sub CreateFromFilePath(path As String)
    End Interface

    Public Class RasterLayer
        Implements IRasterLayer
        Friend Image As Bitmap
        Friend Extent As IEnvelope

        ''' <summary>
        ''' This needs a world file beside the image and throws when there is none, and it reads
        ''' only the cell sizes and the origin, never the rotation terms. ArcGIS opens a raster
        ''' without a world file and applies the rotation.
        ''' </summary>
        Public Sub CreateFromFilePath(path As String) Implements IRasterLayer.CreateFromFilePath
            Extent = RasterFile.Read(path, Image)
        End Sub
    End Class

    Public Interface IWMSMapLayer
        Inherits ILayer
        Sub ClearDrawCache()
    End Interface

    Public Interface IEnumLayer
        Function [Next]() As ILayer
    End Interface

    Friend Class EnumLayer
        Implements IEnumLayer
        Private ReadOnly items As IEnumerator(Of ILayer)

        Friend Sub New(layers As List(Of ILayer))
            items = layers.ToList().GetEnumerator()
        End Sub

        Public Function [Next]() As ILayer Implements IEnumLayer.Next
            Return If(items.MoveNext(), items.Current, Nothing)
        End Function
    End Class

    Public Interface IMap
        Property SpatialReference As ISpatialReference
        Function Layers(uid As Object, recursive As Boolean) As IEnumLayer
        Sub AddLayer(layer As ILayer)
    End Interface

    Public Interface IActiveView
        ReadOnly Property ScreenDisplay As IScreenDisplay
        Property Extent As IEnvelope
        ReadOnly Property FocusMap As IMap
        ReadOnly Property ExportFrame As tagRECT
        Sub Output(hDC As Integer, dpi As Integer, ByRef pixelBounds As tagRECT, visibleBounds As IEnvelope, trackCancel As ITrackCancel)
        Sub Refresh()
    End Interface

    Public Interface IPage
        ReadOnly Property Units As esriUnits
    End Interface

    Public Interface IPageLayout
        ReadOnly Property Page As IPage
    End Interface

    Public Interface IElement
        Sub QueryBounds(display As IDisplay, bounds As IEnvelope)
    End Interface

    Public Interface IGraphicsContainer
        Sub Reset()
        Function [Next]() As IElement
    End Interface

    Public Interface IMapFrame
        ReadOnly Property Map As IMap
    End Interface

    ''' <summary>The map, which is also the data view that shows it.</summary>
    Public Class Map
        Implements IMap, IActiveView
        Private ReadOnly layerList As New List(Of ILayer)
        Private ReadOnly screen As New ScreenDisplay(Me)
        Private reference As ISpatialReference = New SpatialReferenceEnvironment().CreateGeographicCoordinateSystem(esriSRGeoCSType.esriSRGeoCS_WGS1984)

        ''' <summary>Raised by Refresh so that the window showing the view redraws it.</summary>
        Public Event Refreshed As EventHandler

        ''' <summary>The visible extent; the first layer added sets it when it is empty.</summary>
        Public Property Extent As IEnvelope = New Envelope Implements IActiveView.Extent

        Public Property SpatialReference As ISpatialReference Implements IMap.SpatialReference
            Get
                Return reference
            End Get
            Set(value As ISpatialReference)
                reference = value
            End Set
        End Property

        ''' <summary>
        ''' uid and recursive are ignored and every layer is returned. ArcObjects returns only the
        ''' layers that implement the interface a given UID names, or all layers when it is Nothing,
        ''' and descends into group layers only when recursive is True.
        ''' </summary>
        Public Function Layers(uid As Object, recursive As Boolean) As IEnumLayer Implements IMap.Layers
            Return New EnumLayer(layerList)
        End Function

        Public Sub AddLayer(layer As ILayer) Implements IMap.AddLayer
            layerList.Add(layer)
            Dim raster = TryCast(layer, RasterLayer)
            If Extent.IsEmpty AndAlso raster IsNot Nothing Then Extent.Union(raster.Extent)
        End Sub

        Public ReadOnly Property ScreenDisplay As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return screen
            End Get
        End Property

        Public ReadOnly Property FocusMap As IMap Implements IActiveView.FocusMap
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property ExportFrame As tagRECT Implements IActiveView.ExportFrame
            Get
                Return screen.DisplayTransformation.DeviceFrame
            End Get
        End Property

        ''' <summary>
        ''' Unlike ArcObjects, which draws into the Windows device context hDC at the given dpi and
        ''' polls trackCancel, this stub uses hDC only as a key into DeviceContexts (a handle not
        ''' added there throws) and draws into that bitmap with GDI+. It ignores dpi and
        ''' trackCancel, so the result depends only on pixelBounds and visibleBounds.
        ''' </summary>
        Public Sub Output(hDC As Integer, dpi As Integer, ByRef pixelBounds As tagRECT, visibleBounds As IEnvelope, trackCancel As ITrackCancel) Implements IActiveView.Output
            Using g = Graphics.FromImage(DeviceContexts.Item(hDC))
                Draw(g, Rectangle.FromLTRB(pixelBounds.left, pixelBounds.top, pixelBounds.right, pixelBounds.bottom), visibleBounds)
            End Using
        End Sub

        ''' <summary>Draws each raster layer's part inside bounds into the pixel rectangle, north up.</summary>
        Public Sub Draw(g As Graphics, rect As Rectangle, bounds As IEnvelope)
            g.InterpolationMode = InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = PixelOffsetMode.Half
            For Each raster In layerList.OfType(Of RasterLayer)()
                Dim part As New Envelope
                part.Union(raster.Extent)
                part.Intersect(bounds)
                If part.IsEmpty Then Continue For
                Dim source = Place(part, raster.Extent, New Rectangle(Drawing.Point.Empty, raster.Image.Size))
                g.DrawImage(raster.Image, Place(part, bounds, rect), source, GraphicsUnit.Pixel)
            Next
        End Sub

        ''' <summary>Where part lies in pixels when bounds fills rect.</summary>
        Private Shared Function Place(part As IEnvelope, bounds As IEnvelope, rect As Rectangle) As RectangleF
            Dim sx = rect.Width / bounds.Width, sy = rect.Height / bounds.Height
            Return New RectangleF(CSng(rect.Left + (part.XMin - bounds.XMin) * sx), CSng(rect.Top + (bounds.YMax - part.YMax) * sy), CSng(part.Width * sx), CSng(part.Height * sy))
        End Function

        Public Sub Refresh() Implements IActiveView.Refresh
            RaiseEvent Refreshed(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>Reads and writes images with their world files (centre of the upper-left pixel).</summary>
    Friend Module RasterFile
        Friend Function WorldFileName(path As String) As String
            Dim ext = IO.Path.GetExtension(path)
            If ext.Length <> 4 Then Return path & ".wld"
            Return IO.Path.ChangeExtension(path, ext.Substring(1, 1) & ext.Substring(3, 1) & "w")
        End Function

        Friend Function Read(path As String, ByRef image As Bitmap) As IEnvelope
            Using file = Drawing.Image.FromFile(path)
                image = New Bitmap(file)
            End Using
            Dim w = IO.File.ReadAllLines(WorldFileName(path)).Select(Function(l) Double.Parse(l, Globalization.CultureInfo.InvariantCulture)).ToArray()
            Dim cellX = w(0), cellY = Math.Abs(w(3))
            Dim env As New Envelope
            env.PutCoords(w(4) - cellX / 2, w(5) + cellY / 2 - image.Height * cellY, w(4) - cellX / 2 + image.Width * cellX, w(5) + cellY / 2)
            Return env
        End Function

        Friend Sub Write(path As String, image As Bitmap, extent As IEnvelope)
            Dim format As Imaging.ImageFormat
            Select Case IO.Path.GetExtension(path).ToLowerInvariant()
                Case ".jpg", ".jpeg" : format = Imaging.ImageFormat.Jpeg
                Case ".tif", ".tiff" : format = Imaging.ImageFormat.Tiff
                Case ".bmp" : format = Imaging.ImageFormat.Bmp
                Case Else : format = Imaging.ImageFormat.Png
            End Select
            image.Save(path, format)
            Dim cellX = extent.Width / image.Width, cellY = extent.Height / image.Height
            IO.File.WriteAllLines(WorldFileName(path), {cellX, 0, 0, -cellY, extent.XMin + cellX / 2, extent.YMax - cellY / 2}.Select(Function(v) v.ToString("R", Globalization.CultureInfo.InvariantCulture)))
        End Sub
    End Module

    ''' <summary>Device handles: the bitmaps that exporters hand out as hDC.</summary>
    Friend Module DeviceContexts
        Private ReadOnly devices As New Dictionary(Of Integer, Bitmap)
        Private lastHandle As Integer

        Friend Function Add(image As Bitmap) As Integer
            lastHandle += 1
            devices(lastHandle) = image
            Return lastHandle
        End Function

        Friend Function Item(hDC As Integer) As Bitmap
            Return devices(hDC)
        End Function

        Friend Sub Remove(hDC As Integer)
            devices.Remove(hDC)
        End Sub
    End Module
End Namespace

Namespace ESRI.ArcGIS.Display

    Public Interface IOutputRasterSettings
        Property ResampleRatio As Integer
    End Interface

    Public Interface IDisplayTransformation
        Property DeviceFrame As tagRECT
        ReadOnly Property Units As esriUnits
        ReadOnly Property FittedBounds As IEnvelope
    End Interface

    Public Interface IDisplay
        ReadOnly Property DisplayTransformation As IDisplayTransformation
    End Interface

    Public Interface IScreenDisplay
        Inherits IDisplay
    End Interface

    ''' <summary>The view's pixel size (DeviceFrame) and its map's units and extent.</summary>
    Public Class DisplayTransformation
        Implements IDisplayTransformation, IOutputRasterSettings
        Private ReadOnly map As Carto.Map

        Friend Sub New(map As Carto.Map)
            Me.map = map
        End Sub

        Public Property DeviceFrame As tagRECT Implements IDisplayTransformation.DeviceFrame
        Public Property ResampleRatio As Integer = 1 Implements IOutputRasterSettings.ResampleRatio

        Public ReadOnly Property Units As esriUnits Implements IDisplayTransformation.Units
            Get
                Return CType(map.SpatialReference, SpatialReference).Units
            End Get
        End Property

        ''' <summary>
        ''' This is the map's Extent as stored, not fitted to the device frame's shape as ArcObjects
        ''' fits it.
        ''' </summary>
        Public ReadOnly Property FittedBounds As IEnvelope Implements IDisplayTransformation.FittedBounds
            Get
                Return map.Extent
            End Get
        End Property
    End Class

    Public Class ScreenDisplay
        Implements IScreenDisplay
        Private ReadOnly transformation As DisplayTransformation

        Friend Sub New(map As Carto.Map)
            transformation = New DisplayTransformation(map)
        End Sub

        Public ReadOnly Property DisplayTransformation As IDisplayTransformation Implements IDisplay.DisplayTransformation
            Get
                Return transformation
            End Get
        End Property
    End Class

    ''' <summary>The stand-in has no keyboard or mouse hook, so nothing cancels an export.</summary>
    Public Class CancelTracker
        Implements ITrackCancel
        Public Property CancelOnClick As Boolean Implements ITrackCancel.CancelOnClick
        Public Property CancelOnKeyPress As Boolean Implements ITrackCancel.CancelOnKeyPress

        Public Sub Reset() Implements ITrackCancel.Reset
        End Sub

        Public Function [Continue]() As Boolean Implements ITrackCancel.Continue
            Return True
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxDocument
        ReadOnly Property FocusMap As Carto.IMap
        ReadOnly Property ActiveView As Carto.IActiveView
    End Interface

    Public Class MxDocument
        Implements IMxDocument, Framework.IDocument
        Private ReadOnly map As Carto.Map

        Public Sub New(map As Carto.Map, title As String)
            Me.map = map
            Me.Title = title
        End Sub

        Public ReadOnly Property Title As String Implements Framework.IDocument.Title

        Public ReadOnly Property FocusMap As Carto.IMap Implements IMxDocument.FocusMap
            Get
                Return map
            End Get
        End Property

        Public ReadOnly Property ActiveView As Carto.IActiveView Implements IMxDocument.ActiveView
            Get
                Return map
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Framework

    Public Interface IDocument
        ReadOnly Property Title As String
    End Interface

    Public Interface IStatusBar
        Property Message(index As Integer) As String
        ReadOnly Property ProgressBar As IStepProgressor
    End Interface

    Public Class StatusBar
        Implements IStatusBar, IStepProgressor
        Private ReadOnly messages As New Dictionary(Of Integer, String)

        ''' <summary>
        ''' Messages are only kept in a dictionary and appear nowhere, whereas ArcMap shows them in
        ''' its status bar panes.
        ''' </summary>
        Public Property Message(index As Integer) As String Implements IStatusBar.Message
            Get
                Dim text As String = Nothing
                messages.TryGetValue(index, text)
                Return text
            End Get
            Set(value As String)
                messages(index) = value
            End Set
        End Property

        Public ReadOnly Property ProgressBar As IStepProgressor Implements IStatusBar.ProgressBar
            Get
                Return Me
            End Get
        End Property
    End Class

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        ReadOnly Property StatusBar As IStatusBar
        ReadOnly Property hWnd As Integer
    End Interface

    ''' <summary>The ArcMap application as the add-in sees it: its document, status bar and window.</summary>
    Public Class ArcMapApplication
        Implements IApplication

        Public Sub New(hWnd As Integer, document As IDocument)
            Me.hWnd = hWnd
            Me.Document = document
        End Sub

        Public ReadOnly Property Document As IDocument Implements IApplication.Document
        Public ReadOnly Property StatusBar As IStatusBar = New StatusBar Implements IApplication.StatusBar
        Public ReadOnly Property hWnd As Integer Implements IApplication.hWnd
    End Class
End Namespace
