<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelector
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSelector))
    Me.imgRight = New System.Windows.Forms.PictureBox()
    Me.imgLeft = New System.Windows.Forms.PictureBox()
    CType(Me.imgRight, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.imgLeft, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'imgRight
    '
    Me.imgRight.Location = New System.Drawing.Point(0, 0)
    Me.imgRight.Margin = New System.Windows.Forms.Padding(0)
    Me.imgRight.Name = "imgRight"
    Me.imgRight.Size = New System.Drawing.Size(726, 410)
    Me.imgRight.TabIndex = 0
    Me.imgRight.TabStop = False
    '
    'imgLeft
    '
    Me.imgLeft.Location = New System.Drawing.Point(0, 0)
    Me.imgLeft.Margin = New System.Windows.Forms.Padding(0)
    Me.imgLeft.Name = "imgLeft"
    Me.imgLeft.Size = New System.Drawing.Size(90, 410)
    Me.imgLeft.TabIndex = 1
    Me.imgLeft.TabStop = False
    '
    'frmSelector
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(726, 410)
    Me.Controls.Add(Me.imgLeft)
    Me.Controls.Add(Me.imgRight)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.MaximizeBox = False
    Me.Name = "frmSelector"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "frmSelector"
    CType(Me.imgRight, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.imgLeft, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents imgRight As System.Windows.Forms.PictureBox
  Friend WithEvents imgLeft As System.Windows.Forms.PictureBox
End Class
