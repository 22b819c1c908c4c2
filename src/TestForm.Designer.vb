<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TestForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TestForm))
        Me.btnGPS = New System.Windows.Forms.ToolStripButton
        Me.btnLocateIntersection = New System.Windows.Forms.ToolStripButton
        Me.btnAddPoint = New System.Windows.Forms.ToolStripButton
        Me.btnAddLine = New System.Windows.Forms.ToolStripButton
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.btnNetworkTrace = New System.Windows.Forms.ToolStripButton
        Me.btnLayout = New System.Windows.Forms.ToolStripButton
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnGPS
        '
        Me.btnGPS.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnGPS.Image = CType(resources.GetObject("btnGPS.Image"), System.Drawing.Image)
        Me.btnGPS.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnGPS.Name = "btnGPS"
        Me.btnGPS.Size = New System.Drawing.Size(23, 22)
        Me.btnGPS.Text = "ToolStripButton1"
        Me.btnGPS.ToolTipText = "GPS Display"
        '
        'btnLocateIntersection
        '
        Me.btnLocateIntersection.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnLocateIntersection.Image = CType(resources.GetObject("btnLocateIntersection.Image"), System.Drawing.Image)
        Me.btnLocateIntersection.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnLocateIntersection.Name = "btnLocateIntersection"
        Me.btnLocateIntersection.Size = New System.Drawing.Size(23, 22)
        Me.btnLocateIntersection.Text = "ToolStripButton1"
        Me.btnLocateIntersection.ToolTipText = "Locate Street Intersection"
        '
        'btnAddPoint
        '
        Me.btnAddPoint.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnAddPoint.Image = CType(resources.GetObject("btnAddPoint.Image"), System.Drawing.Image)
        Me.btnAddPoint.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnAddPoint.Name = "btnAddPoint"
        Me.btnAddPoint.Size = New System.Drawing.Size(23, 22)
        Me.btnAddPoint.Text = "ToolStripButton1"
        Me.btnAddPoint.ToolTipText = "Add Point Feature"
        '
        'btnAddLine
        '
        Me.btnAddLine.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnAddLine.Image = CType(resources.GetObject("btnAddLine.Image"), System.Drawing.Image)
        Me.btnAddLine.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnAddLine.Name = "btnAddLine"
        Me.btnAddLine.Size = New System.Drawing.Size(23, 22)
        Me.btnAddLine.Text = "ToolStripButton1"
        Me.btnAddLine.ToolTipText = "Add Line Feature"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnGPS, Me.btnLocateIntersection, Me.btnAddPoint, Me.btnAddLine, Me.btnNetworkTrace, Me.btnLayout})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(159, 25)
        Me.ToolStrip1.TabIndex = 0
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'btnNetworkTrace
        '
        Me.btnNetworkTrace.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnNetworkTrace.Image = CType(resources.GetObject("btnNetworkTrace.Image"), System.Drawing.Image)
        Me.btnNetworkTrace.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnNetworkTrace.Name = "btnNetworkTrace"
        Me.btnNetworkTrace.Size = New System.Drawing.Size(23, 22)
        Me.btnNetworkTrace.Text = "ToolStripButton1"
        Me.btnNetworkTrace.ToolTipText = "Trace Network"
        '
        'btnLayout
        '
        Me.btnLayout.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnLayout.Image = CType(resources.GetObject("btnLayout.Image"), System.Drawing.Image)
        Me.btnLayout.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnLayout.Name = "btnLayout"
        Me.btnLayout.Size = New System.Drawing.Size(23, 22)
        Me.btnLayout.Text = "ToolStripButton1"
        Me.btnLayout.ToolTipText = "Set up Custom Layout"
        '
        'TestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(159, 25)
        Me.ControlBox = False
        Me.Controls.Add(Me.ToolStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "TestForm"
        Me.ShowIcon = False
        Me.Text = "Test"
        Me.TopMost = True
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnGPS As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnLocateIntersection As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnAddPoint As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnAddLine As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents btnNetworkTrace As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnLayout As System.Windows.Forms.ToolStripButton
End Class
