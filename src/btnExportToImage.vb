''' <summary>
''' The add-in's toolbar button: opens frmExportData, modeless and owned by the ArcMap window.
''' </summary>
Public Class btnExportToImage
    Inherits ESRI.ArcGIS.Desktop.AddIns.Button

    Protected Overrides Sub OnClick()
        ' The module logs through its frmExportData field, so it must point at the open form.
        modArcMapCode.frmExportData = New frmExportData
        modArcMapCode.frmExportData.Show(New ModelessDialog(My.ArcMap.Application.hWnd))
    End Sub
End Class
