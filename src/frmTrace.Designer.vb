<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmTrace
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
	Public WithEvents cmdClose As System.Windows.Forms.Button
	Public WithEvents txtTrace As System.Windows.Forms.TextBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
Me.components = New System.ComponentModel.Container
Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTrace))
Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
Me.cmdClose = New System.Windows.Forms.Button
Me.txtTrace = New System.Windows.Forms.TextBox
Me.SuspendLayout()
'
'cmdClose
'
Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
Me.cmdClose.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
Me.cmdClose.Location = New System.Drawing.Point(568, 240)
Me.cmdClose.Name = "cmdClose"
Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.cmdClose.Size = New System.Drawing.Size(83, 27)
Me.cmdClose.TabIndex = 1
Me.cmdClose.Text = "&Close"
Me.cmdClose.UseVisualStyleBackColor = False
'
'txtTrace
'
Me.txtTrace.AcceptsReturn = True
Me.txtTrace.BackColor = System.Drawing.SystemColors.Window
Me.txtTrace.Cursor = System.Windows.Forms.Cursors.IBeam
Me.txtTrace.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.txtTrace.ForeColor = System.Drawing.SystemColors.WindowText
Me.txtTrace.Location = New System.Drawing.Point(6, 9)
Me.txtTrace.MaxLength = 0
Me.txtTrace.Multiline = True
Me.txtTrace.Name = "txtTrace"
Me.txtTrace.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.txtTrace.ScrollBars = System.Windows.Forms.ScrollBars.Both
Me.txtTrace.Size = New System.Drawing.Size(643, 223)
Me.txtTrace.TabIndex = 0
Me.txtTrace.WordWrap = False
'
'frmTrace
'
Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
Me.BackColor = System.Drawing.SystemColors.Control
Me.ClientSize = New System.Drawing.Size(658, 274)
Me.Controls.Add(Me.cmdClose)
Me.Controls.Add(Me.txtTrace)
Me.Cursor = System.Windows.Forms.Cursors.Default
Me.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
Me.Location = New System.Drawing.Point(4, 23)
Me.Name = "frmTrace"
Me.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
Me.Text = "Message Trace Result"
Me.ResumeLayout(False)

End Sub
#End Region 
End Class
