<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HSColor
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
        Me.butColor = New System.Windows.Forms.Button
        Me.butTrans = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'butColor
        '
        Me.butColor.Location = New System.Drawing.Point(0, 0)
        Me.butColor.Name = "butColor"
        Me.butColor.Size = New System.Drawing.Size(84, 26)
        Me.butColor.TabIndex = 0
        Me.butColor.Text = "Color"
        Me.butColor.UseVisualStyleBackColor = True
        '
        'butTrans
        '
        Me.butTrans.BackColor = System.Drawing.Color.White
        Me.butTrans.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.butTrans.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Yellow
        Me.butTrans.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.butTrans.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.butTrans.Location = New System.Drawing.Point(0, 0)
        Me.butTrans.Name = "butTrans"
        Me.butTrans.Size = New System.Drawing.Size(14, 14)
        Me.butTrans.TabIndex = 1
        Me.butTrans.UseVisualStyleBackColor = False
        '
        'HSColor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.butTrans)
        Me.Controls.Add(Me.butColor)
        Me.Name = "HSColor"
        Me.Size = New System.Drawing.Size(84, 26)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents butColor As System.Windows.Forms.Button
    Friend WithEvents butTrans As System.Windows.Forms.Button

End Class
