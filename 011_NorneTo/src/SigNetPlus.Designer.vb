<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SigNetPlus
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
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
		Me.SigPlus = New Topaz.SigPlusNET()
		Me.HideButton = New System.Windows.Forms.Button()
		Me.SuspendLayout()
		'
		'SigPlus
		'
		Me.SigPlus.BackColor = System.Drawing.Color.White
		Me.SigPlus.ForeColor = System.Drawing.Color.Black
		Me.SigPlus.Location = New System.Drawing.Point(12, 12)
		Me.SigPlus.Name = "SigPlus"
		Me.SigPlus.Size = New System.Drawing.Size(483, 123)
		Me.SigPlus.TabIndex = 2
		Me.SigPlus.Text = "SigPlusNET1"
		'
		'HideButton
		'
		Me.HideButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.HideButton.Location = New System.Drawing.Point(349, 142)
		Me.HideButton.Name = "HideButton"
		Me.HideButton.Size = New System.Drawing.Size(146, 31)
		Me.HideButton.TabIndex = 3
		Me.HideButton.Text = "Hide"
		Me.HideButton.UseVisualStyleBackColor = True
		'
		'SigNetPlus
		'
		Me.AcceptButton = Me.HideButton
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.CancelButton = Me.HideButton
		Me.ClientSize = New System.Drawing.Size(502, 185)
		Me.ControlBox = False
		Me.Controls.Add(Me.HideButton)
		Me.Controls.Add(Me.SigPlus)
		Me.Cursor = System.Windows.Forms.Cursors.No
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "SigNetPlus"
		Me.ShowIcon = False
		Me.ShowInTaskbar = False
		Me.Text = "SigNetPlus"
		Me.TopMost = True
		Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents SigPlus As Topaz.SigPlusNET
	Friend WithEvents HideButton As System.Windows.Forms.Button
End Class
