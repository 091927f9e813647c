' Stand-in for ArcGIS Desktop's add-in framework: the button base class and the application that the
' host (stubs/ArcMap) hands the add-ins it loads.
Namespace ESRI.ArcGIS.Desktop.AddIns

    ''' <summary>What the host hands the add-ins it loads: its IApplication.</summary>
    Public Module AddIn
        Public Property Hook As Object
    End Module

    ''' <summary>A toolbar button of an add-in; the host calls Click.</summary>
    Public MustInherit Class Button
        Protected MustOverride Sub OnClick()

        Public Sub Click()
            OnClick()
        End Sub
    End Class
End Namespace
