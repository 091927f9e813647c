' Stand-in for ArcGIS Desktop's output library: a JPEG exporter that draws into a bitmap and writes
' it, with a world file when asked.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Output

    Public Interface IExport
        Property ExportFileName As String
        ReadOnly Property Filter As String
        Property Resolution As Integer
        Property PixelBounds As IEnvelope
        Property TrackCancel As ITrackCancel
        Property StepProgressor As IStepProgressor
        Function StartExporting() As Integer
        Sub FinishExporting()
        Sub Cleanup()
    End Interface

    Public Interface IExportImage
    End Interface

    Public Interface IWorldFileSettings
        Property MapExtent As IEnvelope
        Property OutputWorldFile As Boolean
    End Interface

    Public Class ExportJPEG
        Implements IExport, IExportImage, IWorldFileSettings
        Private hDC As Integer

        Public Property ExportFileName As String Implements IExport.ExportFileName
        Public Property Resolution As Integer Implements IExport.Resolution
        Public Property PixelBounds As IEnvelope Implements IExport.PixelBounds
        Public Property TrackCancel As ITrackCancel Implements IExport.TrackCancel
        Public Property StepProgressor As IStepProgressor Implements IExport.StepProgressor
        Public Property MapExtent As IEnvelope Implements IWorldFileSettings.MapExtent
        Public Property OutputWorldFile As Boolean Implements IWorldFileSettings.OutputWorldFile

        Public ReadOnly Property Filter As String Implements IExport.Filter
            Get
                Return "JPEG (*.jpg)|*.jpg"
            End Get
        End Property

        ''' <summary>A handle to a white bitmap of PixelBounds' size, for IActiveView.Output.</summary>
        Public Function StartExporting() As Integer Implements IExport.StartExporting
            ' In ArcGIS, StartExporting returns a Windows device context handle. This stub instead
            ' returns a key under which DeviceContexts keeps the white bitmap, and FinishExporting
            ' and Cleanup look the bitmap up again by that key.
            Dim image As New Bitmap(CInt(PixelBounds.Width), CInt(PixelBounds.Height))
            Using g = Graphics.FromImage(image)
                g.Clear(Color.White)
            End Using
            hDC = Carto.DeviceContexts.Add(image)
            Return hDC
        End Function

        Public Sub FinishExporting() Implements IExport.FinishExporting
            Dim image = Carto.DeviceContexts.Item(hDC)
            If OutputWorldFile Then
                Carto.RasterFile.Write(ExportFileName, image, MapExtent)
            Else
                image.Save(ExportFileName, Imaging.ImageFormat.Jpeg)
            End If
        End Sub

        Public Sub Cleanup() Implements IExport.Cleanup
            Carto.DeviceContexts.Item(hDC).Dispose()
            Carto.DeviceContexts.Remove(hDC)
        End Sub
    End Class
End Namespace
