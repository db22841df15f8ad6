<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucToolbar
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucToolbar))
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "01-Process.bmp")
        Me.ImageList1.Images.SetKeyName(1, "02-Pre-defined Process.bmp")
        Me.ImageList1.Images.SetKeyName(2, "03-Decision.bmp")
        Me.ImageList1.Images.SetKeyName(3, "04-Delay.bmp")
        Me.ImageList1.Images.SetKeyName(4, "05-Document.bmp")
        Me.ImageList1.Images.SetKeyName(5, "06-Database.bmp")
        Me.ImageList1.Images.SetKeyName(6, "07-Data.bmp")
        Me.ImageList1.Images.SetKeyName(7, "08-Terminator.bmp")
        Me.ImageList1.Images.SetKeyName(8, "09-Connector.bmp")
        Me.ImageList1.Images.SetKeyName(9, "10-Off-Page Connector.bmp")
        Me.ImageList1.Images.SetKeyName(10, "11-Alternate Process.bmp")
        Me.ImageList1.Images.SetKeyName(11, "12-Preparation.bmp")
        Me.ImageList1.Images.SetKeyName(12, "13-Manual Input.bmp")
        Me.ImageList1.Images.SetKeyName(13, "14-Manual Loop.bmp")
        Me.ImageList1.Images.SetKeyName(14, "15-Multi-document.bmp")
        Me.ImageList1.Images.SetKeyName(15, "16-Data Storage.bmp")
        Me.ImageList1.Images.SetKeyName(16, "17-Punched Tape.bmp")
        Me.ImageList1.Images.SetKeyName(17, "18-Card.bmp")
        Me.ImageList1.Images.SetKeyName(18, "19-Display.bmp")
        Me.ImageList1.Images.SetKeyName(19, "20-Internal Storage.bmp")
        Me.ImageList1.Images.SetKeyName(20, "21-Direct Access Storage.bmp")
        Me.ImageList1.Images.SetKeyName(21, "22-Seq Access Storage.bmp")
        Me.ImageList1.Images.SetKeyName(22, "23-Extract.bmp")
        Me.ImageList1.Images.SetKeyName(23, "24-Merge.bmp")
        Me.ImageList1.Images.SetKeyName(24, "25-Summing Junction.bmp")
        Me.ImageList1.Images.SetKeyName(25, "26-Or.bmp")
        Me.ImageList1.Images.SetKeyName(26, "27-Collate.bmp")
        Me.ImageList1.Images.SetKeyName(27, "28-Sort.bmp")
        Me.ImageList1.Images.SetKeyName(28, "29-VSM Process.bmp")
        Me.ImageList1.Images.SetKeyName(29, "30-VSM External Source.bmp")
        Me.ImageList1.Images.SetKeyName(30, "31-VSM Shipment.bmp")
        Me.ImageList1.Images.SetKeyName(31, "32-VSM Data Box.bmp")
        Me.ImageList1.Images.SetKeyName(32, "33-VSM Inventory.bmp")
        Me.ImageList1.Images.SetKeyName(33, "34-VSM Operator.bmp")
        Me.ImageList1.Images.SetKeyName(34, "35-VSM Push Arrow.bmp")
        Me.ImageList1.Images.SetKeyName(35, "36-VSM FG to Customer.bmp")
        Me.ImageList1.Images.SetKeyName(36, "37-VSM Electronic Information Flow.bmp")
        Me.ImageList1.Images.SetKeyName(37, "38-VSM Manual Information Flow.bmp")
        Me.ImageList1.Images.SetKeyName(38, "39-VSM Withdrawal.bmp")
        Me.ImageList1.Images.SetKeyName(39, "40-VSM FIFO.bmp")
        Me.ImageList1.Images.SetKeyName(40, "41-VSM Withdrawal Kanban.bmp")
        Me.ImageList1.Images.SetKeyName(41, "42-VSM Production Kanban.bmp")
        Me.ImageList1.Images.SetKeyName(42, "43-VSM Kanban in Batches.bmp")
        Me.ImageList1.Images.SetKeyName(43, "44-VSM Kanban Post.bmp")
        Me.ImageList1.Images.SetKeyName(44, "45-VSM Signal Kanban.bmp")
        Me.ImageList1.Images.SetKeyName(45, "46-VSM Sequence Pull Ball.bmp")
        Me.ImageList1.Images.SetKeyName(46, "47-VSM Supermarket.bmp")
        Me.ImageList1.Images.SetKeyName(47, "48-VSM Buffer.bmp")
        Me.ImageList1.Images.SetKeyName(48, "49-VSM Load Levelling.bmp")
        Me.ImageList1.Images.SetKeyName(49, "50-VSM Weekly Schedule.bmp")
        Me.ImageList1.Images.SetKeyName(50, "51-VSM Go See.bmp")
        Me.ImageList1.Images.SetKeyName(51, "52-VSM Kaizen.bmp")
        Me.ImageList1.Images.SetKeyName(52, "53-VSM Non-VA.bmp")
        Me.ImageList1.Images.SetKeyName(53, "54-VSM VA.bmp")
        Me.ImageList1.Images.SetKeyName(54, "55-Plain.bmp")
        Me.ImageList1.Images.SetKeyName(55, "56-Blue.bmp")
        Me.ImageList1.Images.SetKeyName(56, "57-Red.bmp")
        Me.ImageList1.Images.SetKeyName(57, "58-Green.bmp")
        Me.ImageList1.Images.SetKeyName(58, "59-Orange.bmp")
        Me.ImageList1.Images.SetKeyName(59, "60-Purple.bmp")
        Me.ImageList1.Images.SetKeyName(60, "61-Grey.bmp")
        Me.ImageList1.Images.SetKeyName(61, "62-Yellow.bmp")
        Me.ImageList1.Images.SetKeyName(62, "63-Straight.bmp")
        Me.ImageList1.Images.SetKeyName(63, "64-Elbow.bmp")
        Me.ImageList1.Images.SetKeyName(64, "65-Curve.bmp")
        Me.ImageList1.Images.SetKeyName(65, "66-Snap to Grid.bmp")
        '
        'ucToolbar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.Name = "ucToolbar"
        Me.Size = New System.Drawing.Size(186, 890)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

End Class
