Option Strict Off
Option Explicit On
Namespace xapmcs1Wire
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class Busy
	Inherits System.Windows.Forms.Form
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
	Public WithEvents BusyExit As System.Windows.Forms.Button
	Public WithEvents BusyText As System.Windows.Forms.TextBox
	Public WithEvents Label1 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Busy))
		Me.components = New System.ComponentModel.Container
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.BusyExit = New System.Windows.Forms.Button
		Me.BusyText = New System.Windows.Forms.TextBox
		Me.Label1 = New System.Windows.Forms.Label
		Me.SuspendLayout()
        '
        'ToolTip1
        '
        Me.ToolTip1.Active = True
        '
        'Busy
        '
        Me.Text = "Busy Feedback"
        Me.ClientSize = New System.Drawing.Size(488, 137)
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
        Me.Name = "Busy"
        '
        'BusyExit
        '
        Me.BusyExit.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.BusyExit.Text = "Stop without Completing"
        Me.BusyExit.Size = New System.Drawing.Size(137, 25)
        Me.BusyExit.Location = New System.Drawing.Point(184, 112)
        Me.BusyExit.TabIndex = 2
        Me.BusyExit.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BusyExit.BackColor = System.Drawing.SystemColors.Control
        Me.BusyExit.CausesValidation = True
        Me.BusyExit.Enabled = True
        Me.BusyExit.ForeColor = System.Drawing.SystemColors.ControlText
        Me.BusyExit.Cursor = System.Windows.Forms.Cursors.Default
        Me.BusyExit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.BusyExit.TabStop = True
        Me.BusyExit.Name = "BusyExit"
        '
        'BusyText
        '
        Me.BusyText.AutoSize = False
        Me.BusyText.Size = New System.Drawing.Size(473, 65)
        Me.BusyText.Location = New System.Drawing.Point(8, 40)
        Me.BusyText.Multiline = True
        Me.BusyText.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.BusyText.WordWrap = False
        Me.BusyText.TabIndex = 0
        Me.BusyText.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BusyText.AcceptsReturn = True
        Me.BusyText.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.BusyText.BackColor = System.Drawing.SystemColors.Window
        Me.BusyText.CausesValidation = True
        Me.BusyText.Enabled = True
        Me.BusyText.ForeColor = System.Drawing.SystemColors.WindowText
        Me.BusyText.HideSelection = True
        Me.BusyText.ReadOnly = False
        Me.BusyText.Maxlength = 0
        Me.BusyText.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.BusyText.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.BusyText.TabStop = True
        Me.BusyText.Visible = True
        Me.BusyText.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.BusyText.Name = "BusyText"
        '
        'Label1
        '
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.Label1.Text = "xapmcs1Wire is busy, please be patient"
        Me.Label1.Size = New System.Drawing.Size(465, 20)
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.TabIndex = 1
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
        '
        'Busy
        '
        Me.Controls.Add(BusyExit)
        Me.Controls.Add(BusyText)
        Me.Controls.Add(Label1)
        Me.ResumeLayout(False)
        Me.PerformLayout()
	End Sub
#End Region 
End Class
End Namespace
