<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class M2Sys
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(M2Sys))
        Me.AxBioPlugInActX1 = New AxBIOPLUGINACTXLib.AxBioPlugInActX()
        CType(Me.AxBioPlugInActX1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxBioPlugInActX1
        '
        Me.AxBioPlugInActX1.Enabled = True
        Me.AxBioPlugInActX1.Location = New System.Drawing.Point(44, 28)
        Me.AxBioPlugInActX1.Name = "AxBioPlugInActX1"
        Me.AxBioPlugInActX1.OcxState = CType(resources.GetObject("AxBioPlugInActX1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxBioPlugInActX1.Size = New System.Drawing.Size(125, 63)
        Me.AxBioPlugInActX1.TabIndex = 0
        '
        'M2Sys
        '
        Me.ClientSize = New System.Drawing.Size(286, 269)
        Me.Controls.Add(Me.AxBioPlugInActX1)
        Me.Name = "M2Sys"
        Me.Opacity = 0R
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        CType(Me.AxBioPlugInActX1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AxBioPlugInActX1 As AxBIOPLUGINACTXLib.AxBioPlugInActX
End Class
