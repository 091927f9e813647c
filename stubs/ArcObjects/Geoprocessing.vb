' Stand-in for ArcGIS Desktop's geoprocessing and file geodatabases: a geoprocessor that runs tools
' on plain files (a file geodatabase is a folder, a raster catalog a list of raster paths) and
' reports through events, and the factory that opens such a geodatabase.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing

Namespace ESRI.ArcGIS.Geoprocessor

    Public Interface IGPProcess
        ReadOnly Property ToolName As String
    End Interface

    ''' <summary>A tool: Run does its work, reports through gp.AddMessage and returns its output.</summary>
    Public MustInherit Class GPTool
        Implements IGPProcess

        Public ReadOnly Property ToolName As String Implements IGPProcess.ToolName
            Get
                Return Me.GetType().Name
            End Get
        End Property

        Friend MustOverride Function Run(gp As Geoprocessor) As String
    End Class

    Public Class Geoprocessor
        Private ReadOnly environment As New Dictionary(Of String, Object)
        Private ReadOnly handlers As New List(Of GPMessageEventHandler)
        Private ReadOnly messages As New List(Of String)

        ''' <summary>
        ''' No tool here reads this, OverwriteOutput or the values from SetEnvironmentValue. ArcGIS
        ''' honours them, and with OverwriteOutput False a tool fails when its output already
        ''' exists.
        ''' </summary>
        Public Property AddOutputsToMap As Boolean
        Public Property OverwriteOutput As Boolean

        Public Sub SetEnvironmentValue(name As String, value As Object)
            environment(name) = value
        End Sub

        Public Sub RegisterGeoProcessorEvents(handler As GPMessageEventHandler)
            handlers.Add(handler)
        End Sub

        Public Sub UnRegisterGeoProcessorEvents(handler As GPMessageEventHandler)
            handlers.Remove(handler)
        End Sub

        Public ReadOnly Property MessageCount As Integer
            Get
                Return messages.Count
            End Get
        End Property

        Public Function GetMessage(index As Integer) As String
            Return messages(index)
        End Function

        Friend Sub AddMessage(message As String)
            messages.Add(message)
            Notify(New GPMessageEventArgs(message))
        End Sub

        ''' <summary>Raises the event of e on every registered handler.</summary>
        Private Sub Notify(e As EventArgs)
            For Each h In handlers.ToList() : h.Raise(Me, e) : Next
        End Sub

        ''' <summary>Runs the tool; a failing tool adds an error message and throws.</summary>
        Public Function Execute(process As IGPProcess, trackCancel As ITrackCancel) As Object
            messages.Clear()
            Notify(New GPPreToolExecuteEventArgs("Executing: " & process.ToolName))
            Dim result As String
            Try
                ' The result is the tool's output path as a string and trackCancel is ignored,
                ' whereas ArcGIS returns an IGeoProcessorResult.
                result = CType(process, GPTool).Run(Me)
            Catch ex As Exception
                AddMessage("ERROR: " & ex.Message)
                Throw New Exception("Failed to execute (" & process.ToolName & ").", ex)
            End Try
            AddMessage("Succeeded " & process.ToolName)
            Notify(New GPPostToolExecuteEventArgs(result))
            Return result
        End Function

        ''' <summary>Runs the tool of that name with the parameters in order.</summary>
        Public Function Execute(toolName As String, parameters As IVariantArray, trackCancel As ITrackCancel) As Object
            Dim args = Enumerable.Range(0, parameters.Count).Select(Function(i) parameters.Element(i)).ToArray()
            ' Only the classes below can be found, and Activator needs one whose constructor takes
            ' exactly the given parameters, whereas ArcGIS runs any toolbox tool by name.
            Dim tool = Type.GetType("ESRI.ArcGIS.DataManagementTools." & toolName, True, True)
            Return Execute(CType(Activator.CreateInstance(tool, args), IGPProcess), trackCancel)
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geoprocessing

    Public Class GPMessageEventArgs
        Inherits EventArgs
        Public ReadOnly Property Message As String

        Friend Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class GPPreToolExecuteEventArgs
        Inherits EventArgs
        Public ReadOnly Property Description As String

        Friend Sub New(description As String)
            Me.Description = description
        End Sub
    End Class

    Public Class GPPostToolExecuteEventArgs
        Inherits EventArgs
        Public ReadOnly Property Result As Object

        Friend Sub New(result As Object)
            Me.Result = result
        End Sub
    End Class

    Public Class GPMessageEventHandler
        Public Event GPMessage As EventHandler(Of GPMessageEventArgs)
        Public Event GPPreToolExecute As EventHandler(Of GPPreToolExecuteEventArgs)
        Public Event GPToolboxChanged As EventHandler
        Public Event GPPostToolExecute As EventHandler(Of GPPostToolExecuteEventArgs)

        Friend Sub Raise(sender As Object, e As EventArgs)
            If TypeOf e Is GPMessageEventArgs Then RaiseEvent GPMessage(sender, e)
            If TypeOf e Is GPPreToolExecuteEventArgs Then RaiseEvent GPPreToolExecute(sender, e)
            If TypeOf e Is GPPostToolExecuteEventArgs Then RaiseEvent GPPostToolExecute(sender, e)
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataManagementTools

    Public Class CreateFileGDB
        Inherits Geoprocessor.GPTool
        Public Property out_folder_path As Object
        Public Property out_name As Object

        Friend Overrides Function Run(gp As Geoprocessor.Geoprocessor) As String
            If Not Directory.Exists(out_folder_path) Then Throw New DirectoryNotFoundException("Folder " & out_folder_path & " does not exist.")
            Return Directory.CreateDirectory(Path.Combine(out_folder_path, out_name)).FullName
        End Function
    End Class

    Public Class CreateRasterCatalog
        Inherits Geoprocessor.GPTool
        Public Property out_path As Object
        Public Property out_name As Object
        Public Property raster_management_type As Object

        Friend Overrides Function Run(gp As Geoprocessor.Geoprocessor) As String
            If Not Directory.Exists(out_path) Then Throw New DirectoryNotFoundException("Workspace " & out_path & " does not exist.")
            Dim catalog = Path.Combine(out_path, out_name)
            File.WriteAllText(catalog, "")
            Return catalog
        End Function
    End Class

    ''' <summary>Records each raster of the folder, by its path, in the catalog.</summary>
    Public Class WorkspaceToRasterCatalog
        Inherits Geoprocessor.GPTool
        Private ReadOnly in_workspace As String, in_raster_catalog As String

        Public Sub New(in_workspace As Object, in_raster_catalog As Object)
            Me.in_workspace = in_workspace
            Me.in_raster_catalog = in_raster_catalog
        End Sub

        Friend Overrides Function Run(gp As Geoprocessor.Geoprocessor) As String
            If Not File.Exists(in_raster_catalog) Then Throw New FileNotFoundException("Raster catalog " & in_raster_catalog & " does not exist.")
            ' Only files directly in the folder with these five extensions are recorded, whereas
            ' ArcGIS loads any raster format it supports.
            For Each raster In Directory.GetFiles(in_workspace).Where(Function(f) {".jpg", ".jp2", ".tif", ".png", ".bmp"}.Contains(Path.GetExtension(f).ToLowerInvariant()))
                File.AppendAllText(in_raster_catalog, raster & Environment.NewLine)
                gp.AddMessage("Loaded " & raster)
            Next
            Return in_raster_catalog
        End Function
    End Class

    ''' <summary>Places each input by its world file on one canvas at the first input's cell size.</summary>
    Public Class MosaicToNewRaster
        Inherits Geoprocessor.GPTool
        Private ReadOnly input_rasters As String, output_location As String, raster_dataset_name_with_extension As String

        ''' <summary>
        ''' number_of_bands is ignored and the output is always 24-bit RGB, whereas ArcGIS creates
        ''' the band count it is given.
        ''' </summary>
        Public Sub New(input_rasters As Object, output_location As Object, raster_dataset_name_with_extension As Object, number_of_bands As Object)
            Me.input_rasters = input_rasters
            Me.output_location = output_location
            Me.raster_dataset_name_with_extension = raster_dataset_name_with_extension
        End Sub

        Friend Overrides Function Run(gp As Geoprocessor.Geoprocessor) As String
            Dim inputs = input_rasters.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            If inputs.Length = 0 Then Throw New ArgumentException("No input rasters.")
            If Not Directory.Exists(output_location) Then Throw New DirectoryNotFoundException("Workspace " & output_location & " does not exist.")
            Dim images(inputs.Length - 1) As Bitmap, extents(inputs.Length - 1) As Geometry.IEnvelope
            Dim all As New Geometry.Envelope
            For i = 0 To inputs.Length - 1
                extents(i) = Carto.RasterFile.Read(inputs(i), images(i))
                all.Union(extents(i))
            Next
            Dim cellX = extents(0).Width / images(0).Width, cellY = extents(0).Height / images(0).Height
            Using canvas As New Bitmap(CInt(Math.Round(all.Width / cellX)), CInt(Math.Round(all.Height / cellY)), Imaging.PixelFormat.Format24bppRgb), g = Graphics.FromImage(canvas)
                For i = 0 To inputs.Length - 1
                    g.DrawImageUnscaled(images(i), CInt(Math.Round((extents(i).XMin - all.XMin) / cellX)), CInt(Math.Round((all.YMax - extents(i).YMax) / cellY)))
                    images(i).Dispose()
                    gp.AddMessage("Successfully mosaicked " & Path.GetFileName(inputs(i)))
                Next
                Dim output = Path.Combine(output_location, raster_dataset_name_with_extension)
                Carto.RasterFile.Write(output, canvas, all)
                Return output
            End Using
        End Function
    End Class

    ''' <summary>Writes the raster in the format of the output's extension, with its world file.</summary>
    Public Class CopyRaster
        Inherits Geoprocessor.GPTool
        Private ReadOnly in_raster As String, out_rasterdataset As String

        Public Sub New(in_raster As Object, out_rasterdataset As Object)
            Me.in_raster = in_raster
            Me.out_rasterdataset = out_rasterdataset
        End Sub

        ''' <summary>
        ''' Pixels pass through a Bitmap and the format follows the extension alone, with PNG for
        ''' any other, so the pixel type is not kept as ArcGIS keeps it.
        ''' </summary>
        Friend Overrides Function Run(gp As Geoprocessor.Geoprocessor) As String
            Dim image As Bitmap = Nothing
            Dim extent = Carto.RasterFile.Read(in_raster, image)
            Using image
                Carto.RasterFile.Write(out_rasterdataset, image, extent)
            End Using
            Return out_rasterdataset
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase

    Public Interface IWorkspace
        ReadOnly Property PathName As String
    End Interface

    Public Interface IWorkspaceFactory2
        Function OpenFromFile(path As String, hWnd As Integer) As IWorkspace
    End Interface

    Public Class Workspace
        Implements IWorkspace

        Friend Sub New(path As String)
            PathName = path
        End Sub

        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB

    ''' <summary>Opens a file geodatabase, a folder here; throws when it is missing.</summary>
    Public Class FileGDBWorkspaceFactoryClass
        Implements Geodatabase.IWorkspaceFactory2

        ''' <summary>
        ''' Any existing folder opens here, whereas ArcGIS throws when the folder is not a file
        ''' geodatabase.
        ''' </summary>
        Public Function OpenFromFile(path As String, hWnd As Integer) As Geodatabase.IWorkspace Implements Geodatabase.IWorkspaceFactory2.OpenFromFile
            If Not Directory.Exists(path) Then Throw New DirectoryNotFoundException("Geodatabase " & path & " does not exist.")
            Return New Geodatabase.Workspace(path)
        End Function
    End Class
End Namespace
