<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NetConfig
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
        Me.butSave = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtPort = New System.Windows.Forms.TextBox
        Me.txtName = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtLocation = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.txtUserName = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.butCancel = New System.Windows.Forms.Button
        Me.ButKeyboard = New System.Windows.Forms.Button
        Me.ChkHideMouse = New System.Windows.Forms.CheckBox
        Me.TrackDimLevel = New System.Windows.Forms.TrackBar
        Me.TrackDimTimer = New System.Windows.Forms.TrackBar
        Me.LblDimTimer = New System.Windows.Forms.Label
        Me.LblDimLevel = New System.Windows.Forms.Label
        Me.TrackBar3 = New System.Windows.Forms.TrackBar
        Me.Label6 = New System.Windows.Forms.Label
        Me.ChkAddTitleBar = New System.Windows.Forms.CheckBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'butSave
        '
        Me.butSave.Location = New System.Drawing.Point(161, 268)
        Me.butSave.Name = "butSave"
        Me.butSave.Size = New System.Drawing.Size(72, 31)
        Me.butSave.TabIndex = 12
        Me.butSave.Text = "OK"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(176, 13)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(57, 15)
        Me.Label3.Text = "Port:"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(175, 31)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(49, 23)
        Me.txtPort.TabIndex = 2
        Me.txtPort.Text = "TextBox1"
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(17, 118)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(207, 23)
        Me.txtName.TabIndex = 5
        Me.txtName.Text = "TextBox1"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(17, 100)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(207, 20)
        Me.Label2.Text = "Name This Client:"
        '
        'txtLocation
        '
        Me.txtLocation.Location = New System.Drawing.Point(17, 31)
        Me.txtLocation.Name = "txtLocation"
        Me.txtLocation.Size = New System.Drawing.Size(152, 23)
        Me.txtLocation.TabIndex = 1
        Me.txtLocation.Text = "TextBox1"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(17, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(117, 33)
        Me.Label1.Text = "BravoBex Name or IP Address:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(124, 73)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(100, 23)
        Me.txtPassword.TabIndex = 4
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(17, 73)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(99, 23)
        Me.txtUserName.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(17, 57)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(207, 13)
        Me.Label4.Text = "BravoBex Username && Password:"
        '
        'butCancel
        '
        Me.butCancel.Location = New System.Drawing.Point(83, 268)
        Me.butCancel.Name = "butCancel"
        Me.butCancel.Size = New System.Drawing.Size(72, 31)
        Me.butCancel.TabIndex = 11
        Me.butCancel.Text = "Cancel"
        '
        'ButKeyboard
        '
        Me.ButKeyboard.Location = New System.Drawing.Point(5, 268)
        Me.ButKeyboard.Name = "ButKeyboard"
        Me.ButKeyboard.Size = New System.Drawing.Size(72, 31)
        Me.ButKeyboard.TabIndex = 10
        Me.ButKeyboard.Text = "Keyboard"
        '
        'ChkHideMouse
        '
        Me.ChkHideMouse.Location = New System.Drawing.Point(15, 145)
        Me.ChkHideMouse.Name = "ChkHideMouse"
        Me.ChkHideMouse.Size = New System.Drawing.Size(156, 17)
        Me.ChkHideMouse.TabIndex = 6
        Me.ChkHideMouse.Text = "Hide Mouse Pointer"
        '
        'TrackDimLevel
        '
        Me.TrackDimLevel.Location = New System.Drawing.Point(131, 228)
        Me.TrackDimLevel.Maximum = 100
        Me.TrackDimLevel.Name = "TrackDimLevel"
        Me.TrackDimLevel.Size = New System.Drawing.Size(93, 35)
        Me.TrackDimLevel.TabIndex = 9
        Me.TrackDimLevel.TickFrequency = 10
        '
        'TrackDimTimer
        '
        Me.TrackDimTimer.Location = New System.Drawing.Point(11, 228)
        Me.TrackDimTimer.Maximum = 60
        Me.TrackDimTimer.Name = "TrackDimTimer"
        Me.TrackDimTimer.Size = New System.Drawing.Size(93, 34)
        Me.TrackDimTimer.TabIndex = 8
        Me.TrackDimTimer.TickFrequency = 5
        '
        'LblDimTimer
        '
        Me.LblDimTimer.Location = New System.Drawing.Point(17, 210)
        Me.LblDimTimer.Name = "LblDimTimer"
        Me.LblDimTimer.Size = New System.Drawing.Size(114, 20)
        Me.LblDimTimer.Text = "Dim Timer (min):"
        '
        'LblDimLevel
        '
        Me.LblDimLevel.Location = New System.Drawing.Point(137, 211)
        Me.LblDimLevel.Name = "LblDimLevel"
        Me.LblDimLevel.Size = New System.Drawing.Size(96, 20)
        Me.LblDimLevel.Text = "Dim Amount:"
        '
        'TrackBar3
        '
        Me.TrackBar3.Location = New System.Drawing.Point(131, 180)
        Me.TrackBar3.Maximum = 100
        Me.TrackBar3.Name = "TrackBar3"
        Me.TrackBar3.Size = New System.Drawing.Size(93, 31)
        Me.TrackBar3.TabIndex = 7
        Me.TrackBar3.TickFrequency = 10
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(17, 188)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(118, 20)
        Me.Label6.Text = "Screen Brightness:"
        '
        'ChkAddTitleBar
        '
        Me.ChkAddTitleBar.Location = New System.Drawing.Point(15, 165)
        Me.ChkAddTitleBar.Name = "ChkAddTitleBar"
        Me.ChkAddTitleBar.Size = New System.Drawing.Size(191, 17)
        Me.ChkAddTitleBar.TabIndex = 16
        Me.ChkAddTitleBar.Text = "Add Titlebar to screens"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(98, 234)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(37, 19)
        Me.Label5.Text = "..."
        '
        'NetConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 311)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.ChkAddTitleBar)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.TrackBar3)
        Me.Controls.Add(Me.TrackDimTimer)
        Me.Controls.Add(Me.TrackDimLevel)
        Me.Controls.Add(Me.LblDimLevel)
        Me.Controls.Add(Me.LblDimTimer)
        Me.Controls.Add(Me.ChkHideMouse)
        Me.Controls.Add(Me.ButKeyboard)
        Me.Controls.Add(Me.butCancel)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.butSave)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtLocation)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "NetConfig"
        Me.Text = "Connection"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents butSave As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtLocation As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents butCancel As System.Windows.Forms.Button
    Friend WithEvents LblDimTimer As System.Windows.Forms.Label
    Friend WithEvents LblDimLevel As System.Windows.Forms.Label
    Friend WithEvents TrackDimTimer As System.Windows.Forms.TrackBar
    Friend WithEvents TrackDimLevel As System.Windows.Forms.TrackBar
    Friend WithEvents ButKeyboard As System.Windows.Forms.Button
    Friend WithEvents ChkHideMouse As System.Windows.Forms.CheckBox
    Friend WithEvents TrackBar1 As System.Windows.Forms.TrackBar
    Friend WithEvents TrackBar2 As System.Windows.Forms.TrackBar
    Friend WithEvents TrackBar3 As System.Windows.Forms.TrackBar
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents ChkAddTitleBar As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
End Class
