<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CyteTia
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CyteTia))
        Me.AxLicenseControl1 = New ESRI.ArcGIS.Controls.AxLicenseControl()
        Me.ESRIMAP = New ESRI.ArcGIS.Controls.AxMapControl()
        CType(Me.AxLicenseControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ESRIMAP, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxLicenseControl1
        '
        Me.AxLicenseControl1.Enabled = True
        Me.AxLicenseControl1.Location = New System.Drawing.Point(3, 37)
        Me.AxLicenseControl1.Margin = New System.Windows.Forms.Padding(4)
        Me.AxLicenseControl1.Name = "AxLicenseControl1"
        Me.AxLicenseControl1.OcxState = CType(resources.GetObject("AxLicenseControl1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxLicenseControl1.Size = New System.Drawing.Size(32, 32)
        Me.AxLicenseControl1.TabIndex = 2
        '
        'ESRIMAP
        '
        Me.ESRIMAP.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ESRIMAP.Location = New System.Drawing.Point(0, 0)
        Me.ESRIMAP.Name = "ESRIMAP"
        Me.ESRIMAP.OcxState = CType(resources.GetObject("ESRIMAP.OcxState"), System.Windows.Forms.AxHost.State)
        Me.ESRIMAP.Size = New System.Drawing.Size(200, 185)
        Me.ESRIMAP.TabIndex = 3
        '
        'CyteTia
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ESRIMAP)
        Me.Controls.Add(Me.AxLicenseControl1)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "CyteTia"
        Me.Size = New System.Drawing.Size(200, 185)
        CType(Me.AxLicenseControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ESRIMAP, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AxLicenseControl1 As ESRI.ArcGIS.Controls.AxLicenseControl
    Friend WithEvents ESRIMAP As ESRI.ArcGIS.Controls.AxMapControl

End Class
