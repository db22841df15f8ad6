<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucPMA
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
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.butRefresh = New System.Windows.Forms.Button()
        Me.butRename = New System.Windows.Forms.Button()
        Me.butDelete = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ListBox1
        '
        Me.ListBox1.AllowDrop = True
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.Location = New System.Drawing.Point(3, 31)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(180, 589)
        Me.ListBox1.TabIndex = 0
        '
        'butRefresh
        '
        Me.butRefresh.Location = New System.Drawing.Point(3, 3)
        Me.butRefresh.Name = "butRefresh"
        Me.butRefresh.Size = New System.Drawing.Size(56, 22)
        Me.butRefresh.TabIndex = 1
        Me.butRefresh.Text = "Refresh"
        Me.butRefresh.UseVisualStyleBackColor = True
        '
        'butRename
        '
        Me.butRename.Location = New System.Drawing.Point(65, 3)
        Me.butRename.Name = "butRename"
        Me.butRename.Size = New System.Drawing.Size(56, 22)
        Me.butRename.TabIndex = 2
        Me.butRename.Text = "Rename"
        Me.butRename.UseVisualStyleBackColor = True
        '
        'butDelete
        '
        Me.butDelete.Location = New System.Drawing.Point(127, 3)
        Me.butDelete.Name = "butDelete"
        Me.butDelete.Size = New System.Drawing.Size(56, 22)
        Me.butDelete.TabIndex = 3
        Me.butDelete.Text = "Delete"
        Me.butDelete.UseVisualStyleBackColor = True
        '
        'ucPMA
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.butDelete)
        Me.Controls.Add(Me.butRename)
        Me.Controls.Add(Me.butRefresh)
        Me.Controls.Add(Me.ListBox1)
        Me.Name = "ucPMA"
        Me.Size = New System.Drawing.Size(186, 624)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents butRefresh As System.Windows.Forms.Button
    Friend WithEvents butRename As System.Windows.Forms.Button
    Friend WithEvents butDelete As System.Windows.Forms.Button

End Class
