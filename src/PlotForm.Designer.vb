<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PlotForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PlotForm))
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.tbText1 = New System.Windows.Forms.TextBox
        Me.tbText2 = New System.Windows.Forms.TextBox
        Me.tbText3 = New System.Windows.Forms.TextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.cbLoadTemplate = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Task Name:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 40)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(74, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Task Number:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 64)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(119, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Sequential File Number:"
        '
        'tbText1
        '
        Me.tbText1.Location = New System.Drawing.Point(136, 16)
        Me.tbText1.Name = "tbText1"
        Me.tbText1.Size = New System.Drawing.Size(168, 20)
        Me.tbText1.TabIndex = 3
        '
        'tbText2
        '
        Me.tbText2.Location = New System.Drawing.Point(136, 40)
        Me.tbText2.Name = "tbText2"
        Me.tbText2.Size = New System.Drawing.Size(168, 20)
        Me.tbText2.TabIndex = 4
        '
        'tbText3
        '
        Me.tbText3.Location = New System.Drawing.Point(136, 64)
        Me.tbText3.Name = "tbText3"
        Me.tbText3.Size = New System.Drawing.Size(168, 20)
        Me.tbText3.TabIndex = 5
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(8, 96)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'cbLoadTemplate
        '
        Me.cbLoadTemplate.AutoSize = True
        Me.cbLoadTemplate.Location = New System.Drawing.Point(96, 96)
        Me.cbLoadTemplate.Name = "cbLoadTemplate"
        Me.cbLoadTemplate.Size = New System.Drawing.Size(130, 17)
        Me.cbLoadTemplate.TabIndex = 7
        Me.cbLoadTemplate.Text = "Use As-Built Template"
        Me.cbLoadTemplate.UseVisualStyleBackColor = True
        '
        'PlotForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(314, 127)
        Me.Controls.Add(Me.cbLoadTemplate)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.tbText3)
        Me.Controls.Add(Me.tbText2)
        Me.Controls.Add(Me.tbText1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "PlotForm"
        Me.Text = "Test Plot"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tbText1 As System.Windows.Forms.TextBox
    Friend WithEvents tbText2 As System.Windows.Forms.TextBox
    Friend WithEvents tbText3 As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents cbLoadTemplate As System.Windows.Forms.CheckBox
End Class
