<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Startup
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.butEnd = New System.Windows.Forms.Button
        Me.tmrStartup = New System.Windows.Forms.Timer
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.LblStatus = New System.Windows.Forms.Label
        Me.LblVer = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'butEnd
        '
        Me.butEnd.Location = New System.Drawing.Point(44, 157)
        Me.butEnd.Name = "butEnd"
        Me.butEnd.Size = New System.Drawing.Size(100, 20)
        Me.butEnd.TabIndex = 0
        Me.butEnd.Text = "End Program"
        '
        'tmrStartup
        '
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(180, 201)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'LblStatus
        '
        Me.LblStatus.Location = New System.Drawing.Point(0, 204)
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.Size = New System.Drawing.Size(180, 66)
        '
        'LblVer
        '
        Me.LblVer.BackColor = System.Drawing.Color.Silver
        Me.LblVer.ForeColor = System.Drawing.Color.Black
        Me.LblVer.Location = New System.Drawing.Point(0, 255)
        Me.LblVer.Name = "LblVer"
        Me.LblVer.Size = New System.Drawing.Size(100, 20)
        Me.LblVer.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Startup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(180, 275)
        Me.ControlBox = False
        Me.Controls.Add(Me.LblVer)
        Me.Controls.Add(Me.LblStatus)
        Me.Controls.Add(Me.butEnd)
        Me.Controls.Add(Me.PictureBox1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Startup"
        Me.Text = "QuaveRel Starting..."
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents butEnd As System.Windows.Forms.Button
    Friend WithEvents tmrStartup As System.Windows.Forms.Timer
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents LblStatus As System.Windows.Forms.Label
    Friend WithEvents LblVer As System.Windows.Forms.Label
End Class
