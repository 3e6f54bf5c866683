Namespace xapmcs1Wire
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MissionControl
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents DumpMission As System.Windows.Forms.Button
    Public WithEvents InitMission As System.Windows.Forms.Button
    Public WithEvents HighTempAlarm As System.Windows.Forms.TextBox
    Public WithEvents LowTempAlarm As System.Windows.Forms.TextBox
    Public WithEvents SampleInterval As System.Windows.Forms.TextBox
    Public WithEvents StartDelay As System.Windows.Forms.TextBox
    Public WithEvents _Option1_0 As System.Windows.Forms.RadioButton
    Public WithEvents _Option1_4 As System.Windows.Forms.RadioButton
    Public WithEvents _Option1_3 As System.Windows.Forms.RadioButton
    Public WithEvents _Option1_2 As System.Windows.Forms.RadioButton
    Public WithEvents _Option1_1 As System.Windows.Forms.RadioButton
    Public WithEvents Label7 As System.Windows.Forms.Label
    Public WithEvents Label6 As System.Windows.Forms.Label
    Public WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents Frame1 As System.Windows.Forms.GroupBox
    Public WithEvents SynchronizeTime As System.Windows.Forms.CheckBox
    Public WithEvents EnableClockAlarm As System.Windows.Forms.CheckBox
    Public WithEvents EnableRollover As System.Windows.Forms.CheckBox
    Public WithEvents AlarmSecond As System.Windows.Forms.TextBox
    Public WithEvents AlarmMinute As System.Windows.Forms.TextBox
    Public WithEvents AlarmHour As System.Windows.Forms.TextBox
    Public WithEvents AlarmDay As System.Windows.Forms.TextBox
    Public WithEvents Label15 As System.Windows.Forms.Label
    Public WithEvents Label14 As System.Windows.Forms.Label
    Public WithEvents Label13 As System.Windows.Forms.Label
    Public WithEvents Label12 As System.Windows.Forms.Label
    Public WithEvents Frame3 As System.Windows.Forms.GroupBox
    Public WithEvents Label9 As System.Windows.Forms.Label
    Public WithEvents Frame2 As System.Windows.Forms.GroupBox
    Public WithEvents SensorAddress As System.Windows.Forms.Label
    Public WithEvents Label11 As System.Windows.Forms.Label
    Public WithEvents Label10 As System.Windows.Forms.Label
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents Label8 As System.Windows.Forms.Label
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents SynchCaption As System.Windows.Forms.Label
    Public WithEvents Option1 As Microsoft.VisualBasic.Compatibility.VB6.RadioButtonArray
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(MissionControl))
		Me.components = New System.ComponentModel.Container ()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip (components)
		Me.DumpMission = New System.Windows.Forms.Button
        Me.InitMission = New System.Windows.Forms.Button
        Me.HighTempAlarm = New System.Windows.Forms.TextBox
		Me.LowTempAlarm = New System.Windows.Forms.TextBox
		Me.SampleInterval = New System.Windows.Forms.TextBox
        Me.StartDelay = New System.Windows.Forms.TextBox
        Me._Option1_0 = New System.Windows.Forms.RadioButton
        Me._Option1_4 = New System.Windows.Forms.RadioButton
        Me._Option1_3 = New System.Windows.Forms.RadioButton
        Me._Option1_2 = New System.Windows.Forms.RadioButton
        Me._Option1_1 = New System.Windows.Forms.RadioButton
        Me.Frame1 = New System.Windows.Forms.GroupBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.SynchronizeTime = New System.Windows.Forms.CheckBox
        Me.EnableClockAlarm = New System.Windows.Forms.CheckBox
        Me.EnableRollover = New System.Windows.Forms.CheckBox
        Me.Frame2 = New System.Windows.Forms.GroupBox
        Me.Frame3 = New System.Windows.Forms.GroupBox
        Me.AlarmSecond = New System.Windows.Forms.TextBox
        Me.AlarmMinute = New System.Windows.Forms.TextBox
        Me.AlarmHour = New System.Windows.Forms.TextBox
        Me.AlarmDay = New System.Windows.Forms.TextBox
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.SensorAddress = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.SynchCaption = New System.Windows.Forms.Label
        Me.Option1 = New Microsoft.VisualBasic.Compatibility.VB6.RadioButtonArray(Me.components)
        Me.Frame1.SuspendLayout()
        Me.Frame2.SuspendLayout()
        Me.Frame3.SuspendLayout()
        Me.SuspendLayout()
        Me.ToolTip1.Active = True
        CType(Me.Option1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Text = "InitMission"
        Me.ClientSize = New System.Drawing.Size(308, 385)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.WindowsDefaultLocation
        Me.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.ControlBox = True
        Me.Enabled = True
        Me.KeyPreview = False
        Me.MaximizeBox = True
        Me.MinimizeBox = True
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = True
        Me.HelpButton = False
        Me.WindowState = System.Windows.Forms.FormWindowState.Normal
        Me.Name = "MissionControl"
        Me.DumpMission.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.DumpMission.Text = "Dump Mission"
        Me.DumpMission.Size = New System.Drawing.Size(97, 25)
        Me.DumpMission.Location = New System.Drawing.Point(160, 352)
        Me.DumpMission.TabIndex = 36
        Me.DumpMission.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DumpMission.BackColor = System.Drawing.SystemColors.Control
        Me.DumpMission.CausesValidation = True
        Me.DumpMission.Enabled = True
        Me.DumpMission.ForeColor = System.Drawing.SystemColors.ControlText
        Me.DumpMission.Cursor = System.Windows.Forms.Cursors.Default
        Me.DumpMission.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.DumpMission.TabStop = True
        Me.DumpMission.Name = "DumpMission"
        Me.InitMission.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.InitMission.Text = "Initialize Mission"
        Me.InitMission.Size = New System.Drawing.Size(97, 25)
        Me.InitMission.Location = New System.Drawing.Point(32, 352)
        Me.InitMission.TabIndex = 35
        Me.InitMission.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InitMission.BackColor = System.Drawing.SystemColors.Control
        Me.InitMission.CausesValidation = True
        Me.InitMission.Enabled = True
        Me.InitMission.ForeColor = System.Drawing.SystemColors.ControlText
        Me.InitMission.Cursor = System.Windows.Forms.Cursors.Default
        Me.InitMission.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.InitMission.TabStop = True
        Me.InitMission.Name = "InitMission"
        Me.HighTempAlarm.AutoSize = False
        Me.HighTempAlarm.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.HighTempAlarm.Size = New System.Drawing.Size(41, 19)
        Me.HighTempAlarm.Location = New System.Drawing.Point(264, 96)
        Me.HighTempAlarm.TabIndex = 25
        Me.HighTempAlarm.Text = "28"
        Me.HighTempAlarm.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HighTempAlarm.AcceptsReturn = True
        Me.HighTempAlarm.BackColor = System.Drawing.SystemColors.Window
        Me.HighTempAlarm.CausesValidation = True
        Me.HighTempAlarm.Enabled = True
        Me.HighTempAlarm.ForeColor = System.Drawing.SystemColors.WindowText
        Me.HighTempAlarm.HideSelection = True
        Me.HighTempAlarm.ReadOnly = False
        Me.HighTempAlarm.MaxLength = 0
        Me.HighTempAlarm.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.HighTempAlarm.MultiLine = False
        Me.HighTempAlarm.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.HighTempAlarm.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.HighTempAlarm.TabStop = True
        Me.HighTempAlarm.Visible = True
        Me.HighTempAlarm.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.HighTempAlarm.Name = "HighTempAlarm"
        Me.LowTempAlarm.AutoSize = False
        Me.LowTempAlarm.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.LowTempAlarm.Size = New System.Drawing.Size(41, 19)
        Me.LowTempAlarm.Location = New System.Drawing.Point(112, 96)
        Me.LowTempAlarm.TabIndex = 23
        Me.LowTempAlarm.Text = "23"
        Me.LowTempAlarm.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LowTempAlarm.AcceptsReturn = True
        Me.LowTempAlarm.BackColor = System.Drawing.SystemColors.Window
        Me.LowTempAlarm.CausesValidation = True
        Me.LowTempAlarm.Enabled = True
        Me.LowTempAlarm.ForeColor = System.Drawing.SystemColors.WindowText
        Me.LowTempAlarm.HideSelection = True
        Me.LowTempAlarm.ReadOnly = False
        Me.LowTempAlarm.MaxLength = 0
        Me.LowTempAlarm.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.LowTempAlarm.MultiLine = False
        Me.LowTempAlarm.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LowTempAlarm.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.LowTempAlarm.TabStop = True
        Me.LowTempAlarm.Visible = True
        Me.LowTempAlarm.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.LowTempAlarm.Name = "LowTempAlarm"
        Me.SampleInterval.AutoSize = False
        Me.SampleInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.SampleInterval.Size = New System.Drawing.Size(41, 19)
        Me.SampleInterval.Location = New System.Drawing.Point(112, 16)
        Me.SampleInterval.TabIndex = 21
        Me.SampleInterval.Text = "1"
        Me.SampleInterval.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SampleInterval.AcceptsReturn = True
        Me.SampleInterval.BackColor = System.Drawing.SystemColors.Window
        Me.SampleInterval.CausesValidation = True
        Me.SampleInterval.Enabled = True
        Me.SampleInterval.ForeColor = System.Drawing.SystemColors.WindowText
        Me.SampleInterval.HideSelection = True
        Me.SampleInterval.ReadOnly = False
        Me.SampleInterval.MaxLength = 0
        Me.SampleInterval.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.SampleInterval.MultiLine = False
        Me.SampleInterval.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.SampleInterval.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.SampleInterval.TabStop = True
        Me.SampleInterval.Visible = True
        Me.SampleInterval.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SampleInterval.Name = "SampleInterval"
        Me.StartDelay.AutoSize = False
        Me.StartDelay.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.StartDelay.Size = New System.Drawing.Size(41, 19)
        Me.StartDelay.Location = New System.Drawing.Point(112, 56)
        Me.StartDelay.TabIndex = 17
        Me.StartDelay.Text = "0"
        Me.StartDelay.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StartDelay.AcceptsReturn = True
        Me.StartDelay.BackColor = System.Drawing.SystemColors.Window
        Me.StartDelay.CausesValidation = True
        Me.StartDelay.Enabled = True
        Me.StartDelay.ForeColor = System.Drawing.SystemColors.WindowText
        Me.StartDelay.HideSelection = True
        Me.StartDelay.ReadOnly = False
        Me.StartDelay.MaxLength = 0
        Me.StartDelay.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.StartDelay.MultiLine = False
        Me.StartDelay.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartDelay.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.StartDelay.TabStop = True
        Me.StartDelay.Visible = True
        Me.StartDelay.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.StartDelay.Name = "StartDelay"
        Me._Option1_0.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me._Option1_0.Text = "0"
        Me._Option1_0.Size = New System.Drawing.Size(17, 13)
        Me._Option1_0.Location = New System.Drawing.Point(96, 200)
        Me._Option1_0.TabIndex = 10
        Me._Option1_0.Checked = True
        Me._Option1_0.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._Option1_0.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me._Option1_0.BackColor = System.Drawing.SystemColors.Control
        Me._Option1_0.CausesValidation = True
        Me._Option1_0.Enabled = True
        Me._Option1_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Option1_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._Option1_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Option1_0.Appearance = System.Windows.Forms.Appearance.Normal
        Me._Option1_0.TabStop = True
        Me._Option1_0.Visible = True
        Me._Option1_0.Name = "_Option1_0"
        Me._Option1_4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me._Option1_4.Text = "4"
        Me._Option1_4.Size = New System.Drawing.Size(17, 13)
        Me._Option1_4.Location = New System.Drawing.Point(96, 264)
        Me._Option1_4.TabIndex = 9
        Me._Option1_4.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._Option1_4.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me._Option1_4.BackColor = System.Drawing.SystemColors.Control
        Me._Option1_4.CausesValidation = True
        Me._Option1_4.Enabled = True
        Me._Option1_4.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Option1_4.Cursor = System.Windows.Forms.Cursors.Default
        Me._Option1_4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Option1_4.Appearance = System.Windows.Forms.Appearance.Normal
        Me._Option1_4.TabStop = True
        Me._Option1_4.Checked = False
        Me._Option1_4.Visible = True
        Me._Option1_4.Name = "_Option1_4"
        Me._Option1_3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me._Option1_3.Text = "3"
        Me._Option1_3.Size = New System.Drawing.Size(17, 13)
        Me._Option1_3.Location = New System.Drawing.Point(96, 248)
        Me._Option1_3.TabIndex = 8
        Me._Option1_3.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._Option1_3.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me._Option1_3.BackColor = System.Drawing.SystemColors.Control
        Me._Option1_3.CausesValidation = True
        Me._Option1_3.Enabled = True
        Me._Option1_3.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Option1_3.Cursor = System.Windows.Forms.Cursors.Default
        Me._Option1_3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Option1_3.Appearance = System.Windows.Forms.Appearance.Normal
        Me._Option1_3.TabStop = True
        Me._Option1_3.Checked = False
        Me._Option1_3.Visible = True
        Me._Option1_3.Name = "_Option1_3"
        Me._Option1_2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me._Option1_2.Text = "2"
        Me._Option1_2.Size = New System.Drawing.Size(17, 13)
        Me._Option1_2.Location = New System.Drawing.Point(96, 232)
        Me._Option1_2.TabIndex = 7
        Me._Option1_2.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._Option1_2.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me._Option1_2.BackColor = System.Drawing.SystemColors.Control
        Me._Option1_2.CausesValidation = True
        Me._Option1_2.Enabled = True
        Me._Option1_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Option1_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._Option1_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Option1_2.Appearance = System.Windows.Forms.Appearance.Normal
        Me._Option1_2.TabStop = True
        Me._Option1_2.Checked = False
        Me._Option1_2.Visible = True
        Me._Option1_2.Name = "_Option1_2"
        Me._Option1_1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me._Option1_1.Text = "1"
        Me._Option1_1.Size = New System.Drawing.Size(17, 17)
        Me._Option1_1.Location = New System.Drawing.Point(96, 216)
        Me._Option1_1.TabIndex = 6
        Me._Option1_1.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._Option1_1.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me._Option1_1.BackColor = System.Drawing.SystemColors.Control
        Me._Option1_1.CausesValidation = True
        Me._Option1_1.Enabled = True
        Me._Option1_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Option1_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._Option1_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Option1_1.Appearance = System.Windows.Forms.Appearance.Normal
        Me._Option1_1.TabStop = True
        Me._Option1_1.Checked = False
        Me._Option1_1.Visible = True
        Me._Option1_1.Name = "_Option1_1"
        Me.Frame1.Text = "Frequency"
        Me.Frame1.Size = New System.Drawing.Size(113, 121)
        Me.Frame1.Location = New System.Drawing.Point(8, 176)
        Me.Frame1.TabIndex = 5
        Me.Frame1.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Enabled = True
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Visible = True
        Me.Frame1.Padding = New System.Windows.Forms.Padding(0)
        Me.Frame1.Name = "Frame1"
        Me.Label7.Text = " Every Week"
        Me.Label7.Size = New System.Drawing.Size(65, 17)
        Me.Label7.Location = New System.Drawing.Point(16, 88)
        Me.Label7.TabIndex = 15
        Me.Label7.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label7.BackColor = System.Drawing.SystemColors.Control
        Me.Label7.Enabled = True
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.UseMnemonic = True
        Me.Label7.Visible = True
        Me.Label7.AutoSize = False
        Me.Label7.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label7.Name = "Label7"
        Me.Label6.Text = " Every Day"
        Me.Label6.Size = New System.Drawing.Size(65, 17)
        Me.Label6.Location = New System.Drawing.Point(24, 72)
        Me.Label6.TabIndex = 14
        Me.Label6.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Enabled = True
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.UseMnemonic = True
        Me.Label6.Visible = True
        Me.Label6.AutoSize = False
        Me.Label6.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label6.Name = "Label6"
        Me.Label5.Text = "Every Hour"
        Me.Label5.Size = New System.Drawing.Size(65, 17)
        Me.Label5.Location = New System.Drawing.Point(24, 56)
        Me.Label5.TabIndex = 13
        Me.Label5.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Enabled = True
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.UseMnemonic = True
        Me.Label5.Visible = True
        Me.Label5.AutoSize = False
        Me.Label5.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label5.Name = "Label5"
        Me.Label4.Text = "Every Minute"
        Me.Label4.Size = New System.Drawing.Size(81, 17)
        Me.Label4.Location = New System.Drawing.Point(16, 40)
        Me.Label4.TabIndex = 12
        Me.Label4.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Enabled = True
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.UseMnemonic = True
        Me.Label4.Visible = True
        Me.Label4.AutoSize = False
        Me.Label4.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label4.Name = "Label4"
        Me.Label3.Text = " Every Second"
        Me.Label3.Size = New System.Drawing.Size(81, 17)
        Me.Label3.Location = New System.Drawing.Point(8, 24)
        Me.Label3.TabIndex = 11
        Me.Label3.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Enabled = True
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.UseMnemonic = True
        Me.Label3.Visible = True
        Me.Label3.AutoSize = False
        Me.Label3.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label3.Name = "Label3"
        Me.SynchronizeTime.Text = "Check1"
        Me.SynchronizeTime.Size = New System.Drawing.Size(17, 17)
        Me.SynchronizeTime.Location = New System.Drawing.Point(288, 16)
        Me.SynchronizeTime.TabIndex = 2
        Me.SynchronizeTime.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SynchronizeTime.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.SynchronizeTime.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.SynchronizeTime.BackColor = System.Drawing.SystemColors.Control
        Me.SynchronizeTime.CausesValidation = True
        Me.SynchronizeTime.Enabled = True
        Me.SynchronizeTime.ForeColor = System.Drawing.SystemColors.ControlText
        Me.SynchronizeTime.Cursor = System.Windows.Forms.Cursors.Default
        Me.SynchronizeTime.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.SynchronizeTime.Appearance = System.Windows.Forms.Appearance.Normal
        Me.SynchronizeTime.TabStop = True
        Me.SynchronizeTime.CheckState = System.Windows.Forms.CheckState.Unchecked
        Me.SynchronizeTime.Visible = True
        Me.SynchronizeTime.Name = "SynchronizeTime"
        Me.EnableClockAlarm.Text = "Check1"
        Me.EnableClockAlarm.Size = New System.Drawing.Size(17, 17)
        Me.EnableClockAlarm.Location = New System.Drawing.Point(120, 152)
        Me.EnableClockAlarm.TabIndex = 1
        Me.EnableClockAlarm.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EnableClockAlarm.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.EnableClockAlarm.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.EnableClockAlarm.BackColor = System.Drawing.SystemColors.Control
        Me.EnableClockAlarm.CausesValidation = True
        Me.EnableClockAlarm.Enabled = True
        Me.EnableClockAlarm.ForeColor = System.Drawing.SystemColors.ControlText
        Me.EnableClockAlarm.Cursor = System.Windows.Forms.Cursors.Default
        Me.EnableClockAlarm.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.EnableClockAlarm.Appearance = System.Windows.Forms.Appearance.Normal
        Me.EnableClockAlarm.TabStop = True
        Me.EnableClockAlarm.CheckState = System.Windows.Forms.CheckState.Unchecked
        Me.EnableClockAlarm.Visible = True
        Me.EnableClockAlarm.Name = "EnableClockAlarm"
        Me.EnableRollover.Text = "Check1"
        Me.EnableRollover.Size = New System.Drawing.Size(17, 17)
        Me.EnableRollover.Location = New System.Drawing.Point(288, 56)
        Me.EnableRollover.TabIndex = 0
        Me.EnableRollover.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EnableRollover.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.EnableRollover.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.EnableRollover.BackColor = System.Drawing.SystemColors.Control
        Me.EnableRollover.CausesValidation = True
        Me.EnableRollover.Enabled = True
        Me.EnableRollover.ForeColor = System.Drawing.SystemColors.ControlText
        Me.EnableRollover.Cursor = System.Windows.Forms.Cursors.Default
        Me.EnableRollover.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.EnableRollover.Appearance = System.Windows.Forms.Appearance.Normal
        Me.EnableRollover.TabStop = True
        Me.EnableRollover.CheckState = System.Windows.Forms.CheckState.Unchecked
        Me.EnableRollover.Visible = True
        Me.EnableRollover.Name = "EnableRollover"
        Me.Frame2.Text = "Clock Alarm Configuration"
        Me.Frame2.Size = New System.Drawing.Size(305, 177)
        Me.Frame2.Location = New System.Drawing.Point(0, 128)
        Me.Frame2.TabIndex = 18
        Me.Frame2.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame2.BackColor = System.Drawing.SystemColors.Control
        Me.Frame2.Enabled = True
        Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame2.Visible = True
        Me.Frame2.Padding = New System.Windows.Forms.Padding(0)
        Me.Frame2.Name = "Frame2"
        Me.Frame3.Text = "Alarm On"
        Me.Frame3.Size = New System.Drawing.Size(145, 153)
        Me.Frame3.Location = New System.Drawing.Point(152, 16)
        Me.Frame3.TabIndex = 26
        Me.Frame3.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame3.BackColor = System.Drawing.SystemColors.Control
        Me.Frame3.Enabled = True
        Me.Frame3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame3.Visible = True
        Me.Frame3.Padding = New System.Windows.Forms.Padding(0)
        Me.Frame3.Name = "Frame3"
        Me.AlarmSecond.AutoSize = False
        Me.AlarmSecond.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.AlarmSecond.Size = New System.Drawing.Size(41, 19)
        Me.AlarmSecond.Location = New System.Drawing.Point(80, 120)
        Me.AlarmSecond.TabIndex = 34
        Me.AlarmSecond.Text = "0"
        Me.AlarmSecond.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AlarmSecond.AcceptsReturn = True
        Me.AlarmSecond.BackColor = System.Drawing.SystemColors.Window
        Me.AlarmSecond.CausesValidation = True
        Me.AlarmSecond.Enabled = True
        Me.AlarmSecond.ForeColor = System.Drawing.SystemColors.WindowText
        Me.AlarmSecond.HideSelection = True
        Me.AlarmSecond.ReadOnly = False
        Me.AlarmSecond.MaxLength = 0
        Me.AlarmSecond.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.AlarmSecond.MultiLine = False
        Me.AlarmSecond.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.AlarmSecond.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.AlarmSecond.TabStop = True
        Me.AlarmSecond.Visible = True
        Me.AlarmSecond.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.AlarmSecond.Name = "AlarmSecond"
        Me.AlarmMinute.AutoSize = False
        Me.AlarmMinute.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.AlarmMinute.Size = New System.Drawing.Size(41, 19)
        Me.AlarmMinute.Location = New System.Drawing.Point(80, 88)
        Me.AlarmMinute.TabIndex = 33
        Me.AlarmMinute.Text = "0"
        Me.AlarmMinute.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AlarmMinute.AcceptsReturn = True
        Me.AlarmMinute.BackColor = System.Drawing.SystemColors.Window
        Me.AlarmMinute.CausesValidation = True
        Me.AlarmMinute.Enabled = True
        Me.AlarmMinute.ForeColor = System.Drawing.SystemColors.WindowText
        Me.AlarmMinute.HideSelection = True
        Me.AlarmMinute.ReadOnly = False
        Me.AlarmMinute.MaxLength = 0
        Me.AlarmMinute.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.AlarmMinute.MultiLine = False
        Me.AlarmMinute.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.AlarmMinute.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.AlarmMinute.TabStop = True
        Me.AlarmMinute.Visible = True
        Me.AlarmMinute.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.AlarmMinute.Name = "AlarmMinute"
        Me.AlarmHour.AutoSize = False
        Me.AlarmHour.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.AlarmHour.Size = New System.Drawing.Size(41, 19)
        Me.AlarmHour.Location = New System.Drawing.Point(80, 56)
        Me.AlarmHour.TabIndex = 32
        Me.AlarmHour.Text = "0"
        Me.AlarmHour.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AlarmHour.AcceptsReturn = True
        Me.AlarmHour.BackColor = System.Drawing.SystemColors.Window
        Me.AlarmHour.CausesValidation = True
        Me.AlarmHour.Enabled = True
        Me.AlarmHour.ForeColor = System.Drawing.SystemColors.WindowText
        Me.AlarmHour.HideSelection = True
        Me.AlarmHour.ReadOnly = False
        Me.AlarmHour.MaxLength = 0
        Me.AlarmHour.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.AlarmHour.MultiLine = False
        Me.AlarmHour.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.AlarmHour.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.AlarmHour.TabStop = True
        Me.AlarmHour.Visible = True
        Me.AlarmHour.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.AlarmHour.Name = "AlarmHour"
        Me.AlarmDay.AutoSize = False
        Me.AlarmDay.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.AlarmDay.Size = New System.Drawing.Size(41, 19)
        Me.AlarmDay.Location = New System.Drawing.Point(80, 16)
        Me.AlarmDay.TabIndex = 31
        Me.AlarmDay.Text = "1"
        Me.AlarmDay.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AlarmDay.AcceptsReturn = True
        Me.AlarmDay.BackColor = System.Drawing.SystemColors.Window
        Me.AlarmDay.CausesValidation = True
        Me.AlarmDay.Enabled = True
        Me.AlarmDay.ForeColor = System.Drawing.SystemColors.WindowText
        Me.AlarmDay.HideSelection = True
        Me.AlarmDay.ReadOnly = False
        Me.AlarmDay.MaxLength = 0
        Me.AlarmDay.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.AlarmDay.MultiLine = False
        Me.AlarmDay.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.AlarmDay.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.AlarmDay.TabStop = True
        Me.AlarmDay.Visible = True
        Me.AlarmDay.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.AlarmDay.Name = "AlarmDay"
        Me.Label15.Text = "Second of Minute (0 - 59)"
        Me.Label15.Size = New System.Drawing.Size(73, 33)
        Me.Label15.Location = New System.Drawing.Point(8, 112)
        Me.Label15.TabIndex = 30
        Me.Label15.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label15.BackColor = System.Drawing.SystemColors.Control
        Me.Label15.Enabled = True
        Me.Label15.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label15.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label15.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label15.UseMnemonic = True
        Me.Label15.Visible = True
        Me.Label15.AutoSize = False
        Me.Label15.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label15.Name = "Label15"
        Me.Label14.Text = "Minute of Hour (0 - 59)"
        Me.Label14.Size = New System.Drawing.Size(65, 33)
        Me.Label14.Location = New System.Drawing.Point(8, 80)
        Me.Label14.TabIndex = 29
        Me.Label14.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label14.BackColor = System.Drawing.SystemColors.Control
        Me.Label14.Enabled = True
        Me.Label14.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label14.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label14.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label14.UseMnemonic = True
        Me.Label14.Visible = True
        Me.Label14.AutoSize = False
        Me.Label14.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label14.Name = "Label14"
        Me.Label13.Text = "Hour of Day (0 - 23)"
        Me.Label13.Size = New System.Drawing.Size(65, 25)
        Me.Label13.Location = New System.Drawing.Point(8, 48)
        Me.Label13.TabIndex = 28
        Me.Label13.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label13.BackColor = System.Drawing.SystemColors.Control
        Me.Label13.Enabled = True
        Me.Label13.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label13.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label13.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label13.UseMnemonic = True
        Me.Label13.Visible = True
        Me.Label13.AutoSize = False
        Me.Label13.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label13.Name = "Label13"
        Me.Label12.Text = "Day of Week (1==Sunday)"
        Me.Label12.Size = New System.Drawing.Size(81, 25)
        Me.Label12.Location = New System.Drawing.Point(8, 16)
        Me.Label12.TabIndex = 27
        Me.Label12.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label12.BackColor = System.Drawing.SystemColors.Control
        Me.Label12.Enabled = True
        Me.Label12.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label12.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label12.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label12.UseMnemonic = True
        Me.Label12.Visible = True
        Me.Label12.AutoSize = False
        Me.Label12.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label12.Name = "Label12"
        Me.Label9.Text = "Enable Clock Alarm?"
        Me.Label9.Size = New System.Drawing.Size(105, 17)
        Me.Label9.Location = New System.Drawing.Point(16, 24)
        Me.Label9.TabIndex = 19
        Me.Label9.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label9.BackColor = System.Drawing.SystemColors.Control
        Me.Label9.Enabled = True
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label9.UseMnemonic = True
        Me.Label9.Visible = True
        Me.Label9.AutoSize = False
        Me.Label9.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label9.Name = "Label9"
        Me.SensorAddress.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.SensorAddress.Size = New System.Drawing.Size(225, 17)
        Me.SensorAddress.Location = New System.Drawing.Point(32, 320)
        Me.SensorAddress.TabIndex = 37
        Me.SensorAddress.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SensorAddress.BackColor = System.Drawing.SystemColors.Control
        Me.SensorAddress.Enabled = True
        Me.SensorAddress.ForeColor = System.Drawing.SystemColors.ControlText
        Me.SensorAddress.Cursor = System.Windows.Forms.Cursors.Default
        Me.SensorAddress.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.SensorAddress.UseMnemonic = True
        Me.SensorAddress.Visible = True
        Me.SensorAddress.AutoSize = False
        Me.SensorAddress.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.SensorAddress.Name = "SensorAddress"
        Me.Label11.Text = "High Temp. Alarm"
        Me.Label11.Size = New System.Drawing.Size(97, 17)
        Me.Label11.Location = New System.Drawing.Point(168, 96)
        Me.Label11.TabIndex = 24
        Me.Label11.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label11.BackColor = System.Drawing.SystemColors.Control
        Me.Label11.Enabled = True
        Me.Label11.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label11.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label11.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label11.UseMnemonic = True
        Me.Label11.Visible = True
        Me.Label11.AutoSize = False
        Me.Label11.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label11.Name = "Label11"
        Me.Label10.Text = "Low Temp. Alarm"
        Me.Label10.Size = New System.Drawing.Size(97, 17)
        Me.Label10.Location = New System.Drawing.Point(16, 96)
        Me.Label10.TabIndex = 22
        Me.Label10.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label10.BackColor = System.Drawing.SystemColors.Control
        Me.Label10.Enabled = True
        Me.Label10.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label10.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label10.UseMnemonic = True
        Me.Label10.Visible = True
        Me.Label10.AutoSize = False
        Me.Label10.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label10.Name = "Label10"
        Me.Label2.Text = "Sampling Interval in minutes (1 to 255)?"
        Me.Label2.Size = New System.Drawing.Size(105, 33)
        Me.Label2.Location = New System.Drawing.Point(8, 8)
        Me.Label2.TabIndex = 20
        Me.Label2.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Enabled = True
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.UseMnemonic = True
        Me.Label2.Visible = True
        Me.Label2.AutoSize = False
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label2.Name = "Label2"
        Me.Label8.Text = "Mission Start Delay"
        Me.Label8.Size = New System.Drawing.Size(97, 17)
        Me.Label8.Location = New System.Drawing.Point(8, 56)
        Me.Label8.TabIndex = 16
        Me.Label8.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label8.BackColor = System.Drawing.SystemColors.Control
        Me.Label8.Enabled = True
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label8.UseMnemonic = True
        Me.Label8.Visible = True
        Me.Label8.AutoSize = False
        Me.Label8.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label8.Name = "Label8"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.Label1.Text = "Enable Rollover?"
        Me.Label1.Size = New System.Drawing.Size(89, 17)
        Me.Label1.Location = New System.Drawing.Point(192, 56)
        Me.Label1.TabIndex = 4
        Me.Label1.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Enabled = True
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.UseMnemonic = True
        Me.Label1.Visible = True
        Me.Label1.AutoSize = False
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label1.Name = "Label1"
        Me.SynchCaption.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.SynchCaption.Text = "Set Thermochron clock to system clock?"
        Me.SynchCaption.Size = New System.Drawing.Size(121, 29)
        Me.SynchCaption.Location = New System.Drawing.Point(160, 8)
        Me.SynchCaption.TabIndex = 3
        Me.SynchCaption.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SynchCaption.BackColor = System.Drawing.SystemColors.Control
        Me.SynchCaption.Enabled = True
        Me.SynchCaption.ForeColor = System.Drawing.SystemColors.ControlText
        Me.SynchCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.SynchCaption.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.SynchCaption.UseMnemonic = True
        Me.SynchCaption.Visible = True
        Me.SynchCaption.AutoSize = False
        Me.SynchCaption.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.SynchCaption.Name = "SynchCaption"
        Me.Controls.Add(DumpMission)
        Me.Controls.Add(InitMission)
        Me.Controls.Add(HighTempAlarm)
        Me.Controls.Add(LowTempAlarm)
        Me.Controls.Add(SampleInterval)
        Me.Controls.Add(StartDelay)
        Me.Controls.Add(_Option1_0)
        Me.Controls.Add(_Option1_4)
        Me.Controls.Add(_Option1_3)
        Me.Controls.Add(_Option1_2)
        Me.Controls.Add(_Option1_1)
        Me.Controls.Add(Frame1)
        Me.Controls.Add(SynchronizeTime)
        Me.Controls.Add(EnableClockAlarm)
        Me.Controls.Add(EnableRollover)
        Me.Controls.Add(Frame2)
        Me.Controls.Add(SensorAddress)
        Me.Controls.Add(Label11)
        Me.Controls.Add(Label10)
        Me.Controls.Add(Label2)
        Me.Controls.Add(Label8)
        Me.Controls.Add(Label1)
        Me.Controls.Add(SynchCaption)
        Me.Frame1.Controls.Add(Label7)
        Me.Frame1.Controls.Add(Label6)
        Me.Frame1.Controls.Add(Label5)
        Me.Frame1.Controls.Add(Label4)
        Me.Frame1.Controls.Add(Label3)
        Me.Frame2.Controls.Add(Frame3)
        Me.Frame2.Controls.Add(Label9)
        Me.Frame3.Controls.Add(AlarmSecond)
        Me.Frame3.Controls.Add(AlarmMinute)
        Me.Frame3.Controls.Add(AlarmHour)
        Me.Frame3.Controls.Add(AlarmDay)
        Me.Frame3.Controls.Add(Label15)
        Me.Frame3.Controls.Add(Label14)
        Me.Frame3.Controls.Add(Label13)
        Me.Frame3.Controls.Add(Label12)
        Me.Option1.SetIndex(_Option1_0, CType(0, Short))
        Me.Option1.SetIndex(_Option1_4, CType(4, Short))
        Me.Option1.SetIndex(_Option1_3, CType(3, Short))
        Me.Option1.SetIndex(_Option1_2, CType(2, Short))
        Me.Option1.SetIndex(_Option1_1, CType(1, Short))
        CType(Me.Option1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Frame1.ResumeLayout(False)
        Me.Frame2.ResumeLayout(False)
        Me.Frame3.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
#End Region 
End Class
End Namespace
