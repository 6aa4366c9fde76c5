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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.butEnd = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.tmrStartup = New System.Windows.Forms.Timer(Me.components)
        Me.LblStatus = New System.Windows.Forms.Label()
        Me.LblVer = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'butEnd
        '
        Me.butEnd.Location = New System.Drawing.Point(189, 260)
        Me.butEnd.Name = "butEnd"
        Me.butEnd.Size = New System.Drawing.Size(86, 23)
        Me.butEnd.TabIndex = 0
        Me.butEnd.Text = "End Program"
        Me.butEnd.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'LblStatus
        '
        Me.LblStatus.Location = New System.Drawing.Point(2, 299)
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.Size = New System.Drawing.Size(197, 67)
        Me.LblStatus.TabIndex = 1
        '
        'LblVer
        '
        Me.LblVer.AutoSize = True
        Me.LblVer.BackColor = System.Drawing.Color.Black
        Me.LblVer.ForeColor = System.Drawing.Color.White
        Me.LblVer.Location = New System.Drawing.Point(12, 270)
        Me.LblVer.Name = "LblVer"
        Me.LblVer.Size = New System.Drawing.Size(19, 13)
        Me.LblVer.TabIndex = 2
        Me.LblVer.Text = "----"
        '
        'Startup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(491, 365)
        Me.ControlBox = False
        Me.Controls.Add(Me.LblVer)
        Me.Controls.Add(Me.LblStatus)
        Me.Controls.Add(Me.butEnd)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "Startup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "QuaveRel Starting..."
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents butEnd As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents tmrStartup As System.Windows.Forms.Timer
    Friend WithEvents LblStatus As System.Windows.Forms.Label
    Friend WithEvents LblVer As System.Windows.Forms.Label
End Class
