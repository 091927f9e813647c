<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmExportData
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblResolutionCell = New System.Windows.Forms.Label()
        Me.tbxResolutionCell = New System.Windows.Forms.TextBox()
        Me.lblOutputPath = New System.Windows.Forms.Label()
        Me.tbxOutputPath = New System.Windows.Forms.TextBox()
        Me.rtbStatus = New System.Windows.Forms.RichTextBox()
        Me.pBar = New System.Windows.Forms.ProgressBar()
        Me.btnExport = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblResolutionCell
        '
        Me.lblResolutionCell.AutoSize = True
        Me.lblResolutionCell.Location = New System.Drawing.Point(12, 15)
        Me.lblResolutionCell.Name = "lblResolutionCell"
        Me.lblResolutionCell.Text = "Output cell size (meters):"
        '
        'tbxResolutionCell
        '
        Me.tbxResolutionCell.Location = New System.Drawing.Point(160, 12)
        Me.tbxResolutionCell.Name = "tbxResolutionCell"
        Me.tbxResolutionCell.Size = New System.Drawing.Size(100, 20)
        Me.tbxResolutionCell.TabIndex = 0
        '
        'lblOutputPath
        '
        Me.lblOutputPath.AutoSize = True
        Me.lblOutputPath.Location = New System.Drawing.Point(12, 41)
        Me.lblOutputPath.Name = "lblOutputPath"
        Me.lblOutputPath.Text = "Output file (image or .kmz):"
        '
        'tbxOutputPath
        '
        Me.tbxOutputPath.Location = New System.Drawing.Point(160, 38)
        Me.tbxOutputPath.Name = "tbxOutputPath"
        Me.tbxOutputPath.Size = New System.Drawing.Size(312, 20)
        Me.tbxOutputPath.TabIndex = 1
        '
        'rtbStatus
        '
        Me.rtbStatus.Location = New System.Drawing.Point(12, 67)
        Me.rtbStatus.Name = "rtbStatus"
        Me.rtbStatus.ReadOnly = True
        Me.rtbStatus.Size = New System.Drawing.Size(460, 220)
        Me.rtbStatus.TabIndex = 4
        Me.rtbStatus.Text = ""
        '
        'pBar
        '
        Me.pBar.Location = New System.Drawing.Point(12, 295)
        Me.pBar.Name = "pBar"
        Me.pBar.Size = New System.Drawing.Size(460, 20)
        '
        'btnExport
        '
        Me.btnExport.Location = New System.Drawing.Point(316, 325)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(75, 23)
        Me.btnExport.TabIndex = 2
        Me.btnExport.Text = "Export"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(397, 325)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        '
        'frmExportData
        '
        Me.ClientSize = New System.Drawing.Size(484, 360)
        Me.Controls.Add(Me.lblResolutionCell)
        Me.Controls.Add(Me.tbxResolutionCell)
        Me.Controls.Add(Me.lblOutputPath)
        Me.Controls.Add(Me.tbxOutputPath)
        Me.Controls.Add(Me.rtbStatus)
        Me.Controls.Add(Me.pBar)
        Me.Controls.Add(Me.btnExport)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmExportData"
        Me.Text = "Export to Image"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblResolutionCell As System.Windows.Forms.Label
    Friend WithEvents tbxResolutionCell As System.Windows.Forms.TextBox
    Friend WithEvents lblOutputPath As System.Windows.Forms.Label
    Friend WithEvents tbxOutputPath As System.Windows.Forms.TextBox
    Friend WithEvents rtbStatus As System.Windows.Forms.RichTextBox
    Friend WithEvents pBar As System.Windows.Forms.ProgressBar
    Friend WithEvents btnExport As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
