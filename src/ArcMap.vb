Imports ESRI.ArcGIS.Framework

Namespace My
    ''' <summary>
    ''' The ArcMap application that hosts the add-in.
    ''' </summary>
    Friend Module ArcMap
        ''' <summary>
        ''' The IApplication that ArcMap hands the add-in when it loads it.
        ''' </summary>
        Public ReadOnly Property Application As IApplication
            Get
                Return ESRI.ArcGIS.Desktop.AddIns.AddIn.Hook
            End Get
        End Property
    End Module
End Namespace
