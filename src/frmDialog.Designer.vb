Partial Class frmDialog
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDialog))
        Me.ListBox1 = New System.Windows.Forms.ListBox
        Me.txtFactor = New System.Windows.Forms.TextBox
        Me.txtType = New System.Windows.Forms.TextBox
        Me.txtName = New System.Windows.Forms.TextBox
        Me.txtLow = New System.Windows.Forms.TextBox
        Me.txtHigh = New System.Windows.Forms.TextBox
        Me.FeTable = New System.Windows.Forms.GroupBox
        Me.txtHigh4 = New System.Windows.Forms.TextBox
        Me.txtLow4 = New System.Windows.Forms.TextBox
        Me.txtName4 = New System.Windows.Forms.TextBox
        Me.txtFactor4 = New System.Windows.Forms.TextBox
        Me.cbType4 = New System.Windows.Forms.ComboBox
        Me.txtHigh3 = New System.Windows.Forms.TextBox
        Me.txtLow3 = New System.Windows.Forms.TextBox
        Me.txtName3 = New System.Windows.Forms.TextBox
        Me.txtFactor3 = New System.Windows.Forms.TextBox
        Me.cbType3 = New System.Windows.Forms.ComboBox
        Me.txtHigh2 = New System.Windows.Forms.TextBox
        Me.txtLow2 = New System.Windows.Forms.TextBox
        Me.txtName2 = New System.Windows.Forms.TextBox
        Me.txtFactor2 = New System.Windows.Forms.TextBox
        Me.cbType2 = New System.Windows.Forms.ComboBox
        Me.txtHigh1 = New System.Windows.Forms.TextBox
        Me.txtLow1 = New System.Windows.Forms.TextBox
        Me.txtName1 = New System.Windows.Forms.TextBox
        Me.txtFactor1 = New System.Windows.Forms.TextBox
        Me.cbType1 = New System.Windows.Forms.ComboBox
        Me.vsTable = New System.Windows.Forms.VScrollBar
        Me.feTerms = New System.Windows.Forms.GroupBox
        Me.TextBox4 = New System.Windows.Forms.TextBox
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.lbSelected = New System.Windows.Forms.ListBox
        Me.lbAvailable = New System.Windows.Forms.ListBox
        Me.pbIcon = New System.Windows.Forms.PictureBox
        Me.FeTable.SuspendLayout()
        Me.feTerms.SuspendLayout()
        CType(Me.pbIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ListBox1
        '
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.Location = New System.Drawing.Point(5, 10)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(165, 238)
        Me.ListBox1.TabIndex = 0
        Me.ListBox1.Visible = False
        '
        'txtFactor
        '
        Me.txtFactor.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtFactor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtFactor.Location = New System.Drawing.Point(3, 10)
        Me.txtFactor.Margin = New System.Windows.Forms.Padding(1)
        Me.txtFactor.Name = "txtFactor"
        Me.txtFactor.Size = New System.Drawing.Size(80, 20)
        Me.txtFactor.TabIndex = 0
        Me.txtFactor.TabStop = False
        Me.txtFactor.Text = "Factor"
        Me.txtFactor.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtType
        '
        Me.txtType.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtType.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtType.Location = New System.Drawing.Point(85, 10)
        Me.txtType.Margin = New System.Windows.Forms.Padding(1)
        Me.txtType.Name = "txtType"
        Me.txtType.Size = New System.Drawing.Size(100, 20)
        Me.txtType.TabIndex = 1
        Me.txtType.TabStop = False
        Me.txtType.Text = "Type"
        Me.txtType.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtName
        '
        Me.txtName.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtName.Location = New System.Drawing.Point(187, 10)
        Me.txtName.Margin = New System.Windows.Forms.Padding(1)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(144, 20)
        Me.txtName.TabIndex = 2
        Me.txtName.TabStop = False
        Me.txtName.Text = "Name"
        Me.txtName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtLow
        '
        Me.txtLow.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtLow.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtLow.Location = New System.Drawing.Point(333, 10)
        Me.txtLow.Margin = New System.Windows.Forms.Padding(1)
        Me.txtLow.Name = "txtLow"
        Me.txtLow.Size = New System.Drawing.Size(80, 20)
        Me.txtLow.TabIndex = 3
        Me.txtLow.TabStop = False
        Me.txtLow.Text = "Low"
        Me.txtLow.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtHigh
        '
        Me.txtHigh.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtHigh.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtHigh.Location = New System.Drawing.Point(415, 10)
        Me.txtHigh.Margin = New System.Windows.Forms.Padding(1)
        Me.txtHigh.Name = "txtHigh"
        Me.txtHigh.Size = New System.Drawing.Size(80, 20)
        Me.txtHigh.TabIndex = 4
        Me.txtHigh.TabStop = False
        Me.txtHigh.Text = "High"
        Me.txtHigh.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'FeTable
        '
        Me.FeTable.Controls.Add(Me.txtHigh4)
        Me.FeTable.Controls.Add(Me.txtLow4)
        Me.FeTable.Controls.Add(Me.txtName4)
        Me.FeTable.Controls.Add(Me.txtFactor4)
        Me.FeTable.Controls.Add(Me.cbType4)
        Me.FeTable.Controls.Add(Me.txtHigh3)
        Me.FeTable.Controls.Add(Me.txtLow3)
        Me.FeTable.Controls.Add(Me.txtName3)
        Me.FeTable.Controls.Add(Me.txtFactor3)
        Me.FeTable.Controls.Add(Me.cbType3)
        Me.FeTable.Controls.Add(Me.txtHigh2)
        Me.FeTable.Controls.Add(Me.txtLow2)
        Me.FeTable.Controls.Add(Me.txtName2)
        Me.FeTable.Controls.Add(Me.txtFactor2)
        Me.FeTable.Controls.Add(Me.cbType2)
        Me.FeTable.Controls.Add(Me.txtHigh1)
        Me.FeTable.Controls.Add(Me.txtLow1)
        Me.FeTable.Controls.Add(Me.txtName1)
        Me.FeTable.Controls.Add(Me.txtFactor1)
        Me.FeTable.Controls.Add(Me.cbType1)
        Me.FeTable.Controls.Add(Me.vsTable)
        Me.FeTable.Controls.Add(Me.txtHigh)
        Me.FeTable.Controls.Add(Me.txtLow)
        Me.FeTable.Controls.Add(Me.txtName)
        Me.FeTable.Controls.Add(Me.txtType)
        Me.FeTable.Controls.Add(Me.txtFactor)
        Me.FeTable.ForeColor = System.Drawing.Color.White
        Me.FeTable.Location = New System.Drawing.Point(10, 337)
        Me.FeTable.Name = "FeTable"
        Me.FeTable.Padding = New System.Windows.Forms.Padding(1)
        Me.FeTable.Size = New System.Drawing.Size(521, 125)
        Me.FeTable.TabIndex = 14
        Me.FeTable.TabStop = False
        Me.FeTable.Visible = False
        '
        'txtHigh4
        '
        Me.txtHigh4.BackColor = System.Drawing.Color.White
        Me.txtHigh4.Location = New System.Drawing.Point(415, 100)
        Me.txtHigh4.Margin = New System.Windows.Forms.Padding(1)
        Me.txtHigh4.Name = "txtHigh4"
        Me.txtHigh4.Size = New System.Drawing.Size(80, 20)
        Me.txtHigh4.TabIndex = 30
        Me.txtHigh4.Text = "1"
        Me.txtHigh4.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtLow4
        '
        Me.txtLow4.BackColor = System.Drawing.Color.White
        Me.txtLow4.Location = New System.Drawing.Point(333, 100)
        Me.txtLow4.Margin = New System.Windows.Forms.Padding(1)
        Me.txtLow4.Name = "txtLow4"
        Me.txtLow4.Size = New System.Drawing.Size(80, 20)
        Me.txtLow4.TabIndex = 29
        Me.txtLow4.Text = "-1"
        Me.txtLow4.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtName4
        '
        Me.txtName4.BackColor = System.Drawing.Color.White
        Me.txtName4.Location = New System.Drawing.Point(187, 100)
        Me.txtName4.Margin = New System.Windows.Forms.Padding(1)
        Me.txtName4.Name = "txtName4"
        Me.txtName4.Size = New System.Drawing.Size(144, 20)
        Me.txtName4.TabIndex = 28
        Me.txtName4.Text = "D"
        Me.txtName4.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtFactor4
        '
        Me.txtFactor4.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtFactor4.Location = New System.Drawing.Point(3, 100)
        Me.txtFactor4.Margin = New System.Windows.Forms.Padding(1)
        Me.txtFactor4.Name = "txtFactor4"
        Me.txtFactor4.Size = New System.Drawing.Size(80, 20)
        Me.txtFactor4.TabIndex = 27
        Me.txtFactor4.Text = "D"
        Me.txtFactor4.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'cbType4
        '
        Me.cbType4.FormattingEnabled = True
        Me.cbType4.Location = New System.Drawing.Point(85, 100)
        Me.cbType4.Margin = New System.Windows.Forms.Padding(1)
        Me.cbType4.Name = "cbType4"
        Me.cbType4.Size = New System.Drawing.Size(100, 21)
        Me.cbType4.TabIndex = 26
        Me.cbType4.Text = "Numeric"
        '
        'txtHigh3
        '
        Me.txtHigh3.BackColor = System.Drawing.Color.White
        Me.txtHigh3.Location = New System.Drawing.Point(415, 78)
        Me.txtHigh3.Margin = New System.Windows.Forms.Padding(1)
        Me.txtHigh3.Name = "txtHigh3"
        Me.txtHigh3.Size = New System.Drawing.Size(80, 20)
        Me.txtHigh3.TabIndex = 25
        Me.txtHigh3.Text = "1"
        Me.txtHigh3.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtLow3
        '
        Me.txtLow3.BackColor = System.Drawing.Color.White
        Me.txtLow3.Location = New System.Drawing.Point(333, 78)
        Me.txtLow3.Margin = New System.Windows.Forms.Padding(1)
        Me.txtLow3.Name = "txtLow3"
        Me.txtLow3.Size = New System.Drawing.Size(80, 20)
        Me.txtLow3.TabIndex = 24
        Me.txtLow3.Text = "-1"
        Me.txtLow3.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtName3
        '
        Me.txtName3.BackColor = System.Drawing.Color.White
        Me.txtName3.Location = New System.Drawing.Point(187, 78)
        Me.txtName3.Margin = New System.Windows.Forms.Padding(1)
        Me.txtName3.Name = "txtName3"
        Me.txtName3.Size = New System.Drawing.Size(144, 20)
        Me.txtName3.TabIndex = 23
        Me.txtName3.Text = "C"
        Me.txtName3.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtFactor3
        '
        Me.txtFactor3.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtFactor3.Location = New System.Drawing.Point(3, 78)
        Me.txtFactor3.Margin = New System.Windows.Forms.Padding(1)
        Me.txtFactor3.Name = "txtFactor3"
        Me.txtFactor3.Size = New System.Drawing.Size(80, 20)
        Me.txtFactor3.TabIndex = 22
        Me.txtFactor3.Text = "C"
        Me.txtFactor3.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'cbType3
        '
        Me.cbType3.FormattingEnabled = True
        Me.cbType3.Location = New System.Drawing.Point(85, 78)
        Me.cbType3.Margin = New System.Windows.Forms.Padding(1)
        Me.cbType3.Name = "cbType3"
        Me.cbType3.Size = New System.Drawing.Size(100, 21)
        Me.cbType3.TabIndex = 21
        Me.cbType3.Text = "Numeric"
        '
        'txtHigh2
        '
        Me.txtHigh2.BackColor = System.Drawing.Color.White
        Me.txtHigh2.Location = New System.Drawing.Point(415, 56)
        Me.txtHigh2.Margin = New System.Windows.Forms.Padding(1)
        Me.txtHigh2.Name = "txtHigh2"
        Me.txtHigh2.Size = New System.Drawing.Size(80, 20)
        Me.txtHigh2.TabIndex = 20
        Me.txtHigh2.Text = "1"
        Me.txtHigh2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtLow2
        '
        Me.txtLow2.BackColor = System.Drawing.Color.White
        Me.txtLow2.Location = New System.Drawing.Point(333, 56)
        Me.txtLow2.Margin = New System.Windows.Forms.Padding(1)
        Me.txtLow2.Name = "txtLow2"
        Me.txtLow2.Size = New System.Drawing.Size(80, 20)
        Me.txtLow2.TabIndex = 19
        Me.txtLow2.Text = "-1"
        Me.txtLow2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtName2
        '
        Me.txtName2.BackColor = System.Drawing.Color.White
        Me.txtName2.Location = New System.Drawing.Point(187, 56)
        Me.txtName2.Margin = New System.Windows.Forms.Padding(1)
        Me.txtName2.Name = "txtName2"
        Me.txtName2.Size = New System.Drawing.Size(144, 20)
        Me.txtName2.TabIndex = 18
        Me.txtName2.Text = "B"
        Me.txtName2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtFactor2
        '
        Me.txtFactor2.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtFactor2.Location = New System.Drawing.Point(3, 56)
        Me.txtFactor2.Margin = New System.Windows.Forms.Padding(1)
        Me.txtFactor2.Name = "txtFactor2"
        Me.txtFactor2.Size = New System.Drawing.Size(80, 20)
        Me.txtFactor2.TabIndex = 17
        Me.txtFactor2.Text = "B"
        Me.txtFactor2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'cbType2
        '
        Me.cbType2.FormattingEnabled = True
        Me.cbType2.Location = New System.Drawing.Point(85, 56)
        Me.cbType2.Margin = New System.Windows.Forms.Padding(1)
        Me.cbType2.Name = "cbType2"
        Me.cbType2.Size = New System.Drawing.Size(100, 21)
        Me.cbType2.TabIndex = 16
        Me.cbType2.Text = "Numeric"
        '
        'txtHigh1
        '
        Me.txtHigh1.BackColor = System.Drawing.Color.White
        Me.txtHigh1.Location = New System.Drawing.Point(415, 33)
        Me.txtHigh1.Margin = New System.Windows.Forms.Padding(1)
        Me.txtHigh1.Name = "txtHigh1"
        Me.txtHigh1.Size = New System.Drawing.Size(80, 20)
        Me.txtHigh1.TabIndex = 15
        Me.txtHigh1.Text = "1"
        Me.txtHigh1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtLow1
        '
        Me.txtLow1.BackColor = System.Drawing.Color.White
        Me.txtLow1.Location = New System.Drawing.Point(333, 33)
        Me.txtLow1.Margin = New System.Windows.Forms.Padding(1)
        Me.txtLow1.Name = "txtLow1"
        Me.txtLow1.Size = New System.Drawing.Size(80, 20)
        Me.txtLow1.TabIndex = 14
        Me.txtLow1.Text = "-1"
        Me.txtLow1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtName1
        '
        Me.txtName1.BackColor = System.Drawing.Color.White
        Me.txtName1.Location = New System.Drawing.Point(187, 33)
        Me.txtName1.Margin = New System.Windows.Forms.Padding(1)
        Me.txtName1.Name = "txtName1"
        Me.txtName1.Size = New System.Drawing.Size(144, 20)
        Me.txtName1.TabIndex = 13
        Me.txtName1.Text = "A"
        Me.txtName1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtFactor1
        '
        Me.txtFactor1.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.txtFactor1.Location = New System.Drawing.Point(3, 33)
        Me.txtFactor1.Margin = New System.Windows.Forms.Padding(1)
        Me.txtFactor1.Name = "txtFactor1"
        Me.txtFactor1.Size = New System.Drawing.Size(80, 20)
        Me.txtFactor1.TabIndex = 12
        Me.txtFactor1.Text = "A"
        Me.txtFactor1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'cbType1
        '
        Me.cbType1.FormattingEnabled = True
        Me.cbType1.Location = New System.Drawing.Point(85, 33)
        Me.cbType1.Margin = New System.Windows.Forms.Padding(1)
        Me.cbType1.Name = "cbType1"
        Me.cbType1.Size = New System.Drawing.Size(100, 21)
        Me.cbType1.TabIndex = 11
        Me.cbType1.Text = "Numeric"
        '
        'vsTable
        '
        Me.vsTable.Location = New System.Drawing.Point(496, 33)
        Me.vsTable.Name = "vsTable"
        Me.vsTable.Size = New System.Drawing.Size(22, 88)
        Me.vsTable.TabIndex = 5
        '
        'feTerms
        '
        Me.feTerms.Controls.Add(Me.TextBox4)
        Me.feTerms.Controls.Add(Me.TextBox2)
        Me.feTerms.Controls.Add(Me.lbSelected)
        Me.feTerms.Controls.Add(Me.lbAvailable)
        Me.feTerms.Location = New System.Drawing.Point(187, 114)
        Me.feTerms.Name = "feTerms"
        Me.feTerms.Padding = New System.Windows.Forms.Padding(1)
        Me.feTerms.Size = New System.Drawing.Size(342, 171)
        Me.feTerms.TabIndex = 17
        Me.feTerms.TabStop = False
        Me.feTerms.Visible = False
        '
        'TextBox4
        '
        Me.TextBox4.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TextBox4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox4.Location = New System.Drawing.Point(169, 10)
        Me.TextBox4.Margin = New System.Windows.Forms.Padding(1)
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New System.Drawing.Size(166, 20)
        Me.TextBox4.TabIndex = 20
        Me.TextBox4.TabStop = False
        Me.TextBox4.Text = "Selected Terms"
        Me.TextBox4.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'TextBox2
        '
        Me.TextBox2.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TextBox2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox2.Location = New System.Drawing.Point(2, 10)
        Me.TextBox2.Margin = New System.Windows.Forms.Padding(1)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(166, 20)
        Me.TextBox2.TabIndex = 19
        Me.TextBox2.TabStop = False
        Me.TextBox2.Text = "Available Terms"
        Me.TextBox2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lbSelected
        '
        Me.lbSelected.FormattingEnabled = True
        Me.lbSelected.Location = New System.Drawing.Point(169, 32)
        Me.lbSelected.Margin = New System.Windows.Forms.Padding(1)
        Me.lbSelected.Name = "lbSelected"
        Me.lbSelected.Size = New System.Drawing.Size(165, 134)
        Me.lbSelected.TabIndex = 17
        '
        'lbAvailable
        '
        Me.lbAvailable.FormattingEnabled = True
        Me.lbAvailable.Location = New System.Drawing.Point(2, 32)
        Me.lbAvailable.Margin = New System.Windows.Forms.Padding(1)
        Me.lbAvailable.Name = "lbAvailable"
        Me.lbAvailable.Size = New System.Drawing.Size(166, 134)
        Me.lbAvailable.TabIndex = 16
        '
        'pbIcon
        '
        Me.pbIcon.BackColor = System.Drawing.SystemColors.Control
        Me.pbIcon.Location = New System.Drawing.Point(187, 10)
        Me.pbIcon.Name = "pbIcon"
        Me.pbIcon.Size = New System.Drawing.Size(36, 34)
        Me.pbIcon.TabIndex = 18
        Me.pbIcon.TabStop = False
        Me.pbIcon.Visible = False
        '
        'frmDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(543, 474)
        Me.Controls.Add(Me.pbIcon)
        Me.Controls.Add(Me.feTerms)
        Me.Controls.Add(Me.FeTable)
        Me.Controls.Add(Me.ListBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmDialog"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "AldeRio"
        Me.FeTable.ResumeLayout(False)
        Me.FeTable.PerformLayout()
        Me.feTerms.ResumeLayout(False)
        Me.feTerms.PerformLayout()
        CType(Me.pbIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents txtHigh As System.Windows.Forms.TextBox
    Friend WithEvents txtLow As System.Windows.Forms.TextBox
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents txtType As System.Windows.Forms.TextBox
    Friend WithEvents txtFactor As System.Windows.Forms.TextBox
    Friend WithEvents FeTable As System.Windows.Forms.GroupBox
    Friend WithEvents txtHigh4 As System.Windows.Forms.TextBox
End Class
