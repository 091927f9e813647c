Imports ESRI.ArcGIS.ArcMapUI

Public Class frmExportData

    ''' <summary>
    ''' Appends a line to the log in the given font size (16 for the FINISHED lines, 8 for the rest).
    ''' </summary>
    Public Sub Status_AddToLog(ByVal message As String, ByVal newLine As Boolean, ByVal fontSize As Single)
        rtbStatus.SelectionStart = rtbStatus.TextLength
        rtbStatus.SelectionFont = New Font(rtbStatus.Font.FontFamily, fontSize)
        rtbStatus.AppendText(message & IIf(newLine, vbLf, ""))
        rtbStatus.ScrollToCaret()
    End Sub

    Private Sub btnExport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExport.Click
        btnCancel.Tag = ""
        ExportActiveView_ToResolution(CType(My.ArcMap.Application.Document, IMxDocument).ActiveView)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        btnCancel.Tag = "STOP"
    End Sub
End Class
