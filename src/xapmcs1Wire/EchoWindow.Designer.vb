Namespace xapmcs1Wire
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class EchoWindow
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
	Public WithEvents Freeze As System.Windows.Forms.CheckBox
	Public WithEvents CommData As System.Windows.Forms.TextBox
	Public WithEvents Label6 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EchoWindow))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Freeze = New System.Windows.Forms.CheckBox
        Me.CommData = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'Freeze
        '
        Me.Freeze.BackColor = System.Drawing.SystemColors.Control
        Me.Freeze.Cursor = System.Windows.Forms.Cursors.Default
        Me.Freeze.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Freeze.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Freeze.Location = New System.Drawing.Point(416, 8)
        Me.Freeze.Name = "Freeze"
        Me.Freeze.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Freeze.Size = New System.Drawing.Size(57, 17)
        Me.Freeze.TabIndex = 2
        Me.Freeze.Text = "Freeze"
        Me.Freeze.UseVisualStyleBackColor = False
        '
        'CommData
        '
        Me.CommData.AcceptsReturn = True
        Me.CommData.BackColor = System.Drawing.SystemColors.Window
        Me.CommData.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.CommData.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CommData.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CommData.Location = New System.Drawing.Point(16, 40)
        Me.CommData.MaxLength = 0
        Me.CommData.Multiline = True
        Me.CommData.Name = "CommData"
        Me.CommData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CommData.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.CommData.Size = New System.Drawing.Size(537, 161)
        Me.CommData.TabIndex = 0
        Me.CommData.WordWrap = False
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(16, 16)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(289, 17)
        Me.Label6.TabIndex = 1
        Me.Label6.Text = "Data To / From External Interface and Error Reports"
        '
        'EchoWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(561, 210)
        Me.ControlBox = False
        Me.Controls.Add(Me.Freeze)
        Me.Controls.Add(Me.CommData)
        Me.Controls.Add(Me.Label6)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(71, 31)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "EchoWindow"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "1-Wire Data Monitor Window"
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
End Namespace
