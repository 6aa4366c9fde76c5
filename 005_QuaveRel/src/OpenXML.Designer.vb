<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OpenXML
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
        Me.mainMenu1 = New System.Windows.Forms.MainMenu()
        Me.OpenButton = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.butCancel = New System.Windows.Forms.Button()
        Me.butEnd = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'OpenButton
        '
        Me.OpenButton.Location = New System.Drawing.Point(17, 31)
        Me.OpenButton.Name = "OpenButton"
        Me.OpenButton.Size = New System.Drawing.Size(207, 24)
        Me.OpenButton.TabIndex = 2
        Me.OpenButton.Text = "Open Screen Configuration..."
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'butCancel
        '
        Me.butCancel.Location = New System.Drawing.Point(17, 124)
        Me.butCancel.Name = "butCancel"
        Me.butCancel.Size = New System.Drawing.Size(72, 20)
        Me.butCancel.TabIndex = 35
        Me.butCancel.Text = "Cancel"
        '
        'butEnd
        '
        Me.butEnd.Location = New System.Drawing.Point(124, 124)
        Me.butEnd.Name = "butEnd"
        Me.butEnd.Size = New System.Drawing.Size(100, 20)
        Me.butEnd.TabIndex = 34
        Me.butEnd.Text = "End Program"
        '
        'OpenXML
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.butCancel)
        Me.Controls.Add(Me.butEnd)
        Me.Controls.Add(Me.OpenButton)
        Me.Menu = Me.mainMenu1
        Me.Name = "OpenXML"
        Me.Text = "OpenXML"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents OpenButton As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents butCancel As System.Windows.Forms.Button
    Friend WithEvents butEnd As System.Windows.Forms.Button
End Class
