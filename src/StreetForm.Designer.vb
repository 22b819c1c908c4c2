<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StreetForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(StreetForm))
        Me.btnSubmit = New System.Windows.Forms.Button
        Me.btnNext = New System.Windows.Forms.Button
        Me.cbSuffix2 = New System.Windows.Forms.ComboBox
        Me.cbType2 = New System.Windows.Forms.ComboBox
        Me.tbName2 = New System.Windows.Forms.TextBox
        Me.cbPrefix2 = New System.Windows.Forms.ComboBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.cbSuffix1 = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.cbType1 = New System.Windows.Forms.ComboBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.cbPrefix1 = New System.Windows.Forms.ComboBox
        Me.tbName1 = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'btnSubmit
        '
        Me.btnSubmit.Location = New System.Drawing.Point(152, 72)
        Me.btnSubmit.Name = "btnSubmit"
        Me.btnSubmit.Size = New System.Drawing.Size(64, 24)
        Me.btnSubmit.TabIndex = 4
        Me.btnSubmit.Text = "Submit"
        Me.btnSubmit.UseVisualStyleBackColor = True
        '
        'btnNext
        '
        Me.btnNext.Enabled = False
        Me.btnNext.Location = New System.Drawing.Point(224, 72)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(64, 24)
        Me.btnNext.TabIndex = 5
        Me.btnNext.Text = "Next"
        Me.btnNext.UseVisualStyleBackColor = True
        '
        'cbSuffix2
        '
        Me.cbSuffix2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSuffix2.Location = New System.Drawing.Point(336, 40)
        Me.cbSuffix2.Name = "cbSuffix2"
        Me.cbSuffix2.Size = New System.Drawing.Size(56, 21)
        Me.cbSuffix2.TabIndex = 46
        '
        'cbType2
        '
        Me.cbType2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbType2.Location = New System.Drawing.Point(256, 40)
        Me.cbType2.Name = "cbType2"
        Me.cbType2.Size = New System.Drawing.Size(72, 21)
        Me.cbType2.TabIndex = 45
        '
        'tbName2
        '
        Me.tbName2.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.tbName2.Location = New System.Drawing.Point(136, 40)
        Me.tbName2.Name = "tbName2"
        Me.tbName2.Size = New System.Drawing.Size(112, 20)
        Me.tbName2.TabIndex = 44
        '
        'cbPrefix2
        '
        Me.cbPrefix2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbPrefix2.Location = New System.Drawing.Point(72, 40)
        Me.cbPrefix2.Name = "cbPrefix2"
        Me.cbPrefix2.Size = New System.Drawing.Size(56, 21)
        Me.cbPrefix2.TabIndex = 43
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(8, 40)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(64, 16)
        Me.Label8.TabIndex = 42
        Me.Label8.Text = "Street Two:"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 16)
        Me.Label1.TabIndex = 41
        Me.Label1.Text = "Street One:"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(8, 72)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(136, 16)
        Me.Label7.TabIndex = 40
        Me.Label7.Text = "* denotes mandatory field"
        '
        'cbSuffix1
        '
        Me.cbSuffix1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSuffix1.Location = New System.Drawing.Point(336, 16)
        Me.cbSuffix1.Name = "cbSuffix1"
        Me.cbSuffix1.Size = New System.Drawing.Size(56, 21)
        Me.cbSuffix1.TabIndex = 37
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(336, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(40, 16)
        Me.Label5.TabIndex = 36
        Me.Label5.Text = "Suffix:"
        '
        'cbType1
        '
        Me.cbType1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbType1.Location = New System.Drawing.Point(256, 16)
        Me.cbType1.Name = "cbType1"
        Me.cbType1.Size = New System.Drawing.Size(72, 21)
        Me.cbType1.TabIndex = 35
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(256, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(40, 16)
        Me.Label4.TabIndex = 34
        Me.Label4.Text = "Type:"
        '
        'Label3
        '
        Me.Label3.ForeColor = System.Drawing.Color.Red
        Me.Label3.Location = New System.Drawing.Point(136, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(80, 16)
        Me.Label3.TabIndex = 33
        Me.Label3.Text = "Street Name*:"
        '
        'cbPrefix1
        '
        Me.cbPrefix1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbPrefix1.Location = New System.Drawing.Point(72, 16)
        Me.cbPrefix1.Name = "cbPrefix1"
        Me.cbPrefix1.Size = New System.Drawing.Size(56, 21)
        Me.cbPrefix1.TabIndex = 32
        '
        'tbName1
        '
        Me.tbName1.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.tbName1.Location = New System.Drawing.Point(136, 16)
        Me.tbName1.Name = "tbName1"
        Me.tbName1.Size = New System.Drawing.Size(112, 20)
        Me.tbName1.TabIndex = 31
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(72, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(40, 16)
        Me.Label2.TabIndex = 30
        Me.Label2.Text = "Prefix:"
        '
        'StreetForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 110)
        Me.Controls.Add(Me.cbSuffix2)
        Me.Controls.Add(Me.cbType2)
        Me.Controls.Add(Me.tbName2)
        Me.Controls.Add(Me.cbPrefix2)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.cbSuffix1)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cbType1)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cbPrefix1)
        Me.Controls.Add(Me.tbName1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.btnSubmit)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "StreetForm"
        Me.Text = "Locate Street Intersection"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnSubmit As System.Windows.Forms.Button
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents cbSuffix2 As System.Windows.Forms.ComboBox
    Friend WithEvents cbType2 As System.Windows.Forms.ComboBox
    Friend WithEvents tbName2 As System.Windows.Forms.TextBox
    Friend WithEvents cbPrefix2 As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cbSuffix1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cbType1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cbPrefix1 As System.Windows.Forms.ComboBox
    Friend WithEvents tbName1 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
End Class
