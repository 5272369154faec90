<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class _VicMainFrm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            If Not IsNothing(HTTPListener) Then
                HTTPListener.Dispose()
            End If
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(_VicMainFrm))
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.HiddenTabs = New System.Windows.Forms.TabControl()
        Me.CameraTab = New System.Windows.Forms.TabPage()
        Me.CapturedImage = New System.Windows.Forms.PictureBox()
        Me.CameraImage = New System.Windows.Forms.PictureBox()
        Me.LogTab = New System.Windows.Forms.TabPage()
        Me.FilterTxt = New System.Windows.Forms.TextBox()
        Me.LogMsgSelected = New System.Windows.Forms.TextBox()
        Me.LogMsg = New System.Windows.Forms.TextBox()
        Me.ConnectionImage = New System.Windows.Forms.PictureBox()
        Me.ClearLog = New System.Windows.Forms.Button()
        Me.ShownTabs = New System.Windows.Forms.TabControl()
        Me.CameraTab.SuspendLayout()
        CType(Me.CapturedImage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CameraImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.LogTab.SuspendLayout()
        CType(Me.ConnectionImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ShownTabs.SuspendLayout()
        Me.SuspendLayout()
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.White
        Me.ImageList1.Images.SetKeyName(0, "blue.png")
        Me.ImageList1.Images.SetKeyName(1, "green.png")
        Me.ImageList1.Images.SetKeyName(2, "red.png")
        Me.ImageList1.Images.SetKeyName(3, "loading-small.gif")
        Me.ImageList1.Images.SetKeyName(4, "loading.gif")
        '
        'HiddenTabs
        '
        Me.HiddenTabs.Location = New System.Drawing.Point(765, 1)
        Me.HiddenTabs.Name = "HiddenTabs"
        Me.HiddenTabs.SelectedIndex = 0
        Me.HiddenTabs.Size = New System.Drawing.Size(182, 33)
        Me.HiddenTabs.TabIndex = 7
        Me.HiddenTabs.Visible = False
        '
        'CameraTab
        '
        Me.CameraTab.Controls.Add(Me.CapturedImage)
        Me.CameraTab.Controls.Add(Me.CameraImage)
        Me.CameraTab.Location = New System.Drawing.Point(4, 22)
        Me.CameraTab.Name = "CameraTab"
        Me.CameraTab.Padding = New System.Windows.Forms.Padding(3)
        Me.CameraTab.Size = New System.Drawing.Size(1070, 516)
        Me.CameraTab.TabIndex = 1
        Me.CameraTab.Text = "Camera"
        Me.CameraTab.UseVisualStyleBackColor = True
        '
        'CapturedImage
        '
        Me.CapturedImage.Location = New System.Drawing.Point(629, 6)
        Me.CapturedImage.Name = "CapturedImage"
        Me.CapturedImage.Size = New System.Drawing.Size(170, 200)
        Me.CapturedImage.TabIndex = 6
        Me.CapturedImage.TabStop = False
        '
        'CameraImage
        '
        Me.CameraImage.Location = New System.Drawing.Point(6, 6)
        Me.CameraImage.Name = "CameraImage"
        Me.CameraImage.Size = New System.Drawing.Size(617, 413)
        Me.CameraImage.TabIndex = 5
        Me.CameraImage.TabStop = False
        '
        'LogTab
        '
        Me.LogTab.Controls.Add(Me.FilterTxt)
        Me.LogTab.Controls.Add(Me.LogMsgSelected)
        Me.LogTab.Controls.Add(Me.LogMsg)
        Me.LogTab.Controls.Add(Me.ConnectionImage)
        Me.LogTab.Controls.Add(Me.ClearLog)
        Me.LogTab.Location = New System.Drawing.Point(4, 22)
        Me.LogTab.Name = "LogTab"
        Me.LogTab.Padding = New System.Windows.Forms.Padding(3)
        Me.LogTab.Size = New System.Drawing.Size(1070, 516)
        Me.LogTab.TabIndex = 0
        Me.LogTab.Text = "Log"
        Me.LogTab.UseVisualStyleBackColor = True
        '
        'FilterTxt
        '
        Me.FilterTxt.Location = New System.Drawing.Point(139, 9)
        Me.FilterTxt.Name = "FilterTxt"
        Me.FilterTxt.Size = New System.Drawing.Size(922, 20)
        Me.FilterTxt.TabIndex = 6
        Me.FilterTxt.Visible = False
        '
        'LogMsgSelected
        '
        Me.LogMsgSelected.Location = New System.Drawing.Point(3, 35)
        Me.LogMsgSelected.Multiline = True
        Me.LogMsgSelected.Name = "LogMsgSelected"
        Me.LogMsgSelected.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.LogMsgSelected.Size = New System.Drawing.Size(1058, 486)
        Me.LogMsgSelected.TabIndex = 5
        Me.LogMsgSelected.Visible = False
        '
        'LogMsg
        '
        Me.LogMsg.Location = New System.Drawing.Point(6, 35)
        Me.LogMsg.Multiline = True
        Me.LogMsg.Name = "LogMsg"
        Me.LogMsg.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.LogMsg.Size = New System.Drawing.Size(1055, 486)
        Me.LogMsg.TabIndex = 3
        '
        'ConnectionImage
        '
        Me.ConnectionImage.Image = Global.CalneFen.My.Resources.Resources.blue
        Me.ConnectionImage.Location = New System.Drawing.Point(3, 9)
        Me.ConnectionImage.Name = "ConnectionImage"
        Me.ConnectionImage.Size = New System.Drawing.Size(15, 17)
        Me.ConnectionImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.ConnectionImage.TabIndex = 3
        Me.ConnectionImage.TabStop = False
        '
        'ClearLog
        '
        Me.ClearLog.Location = New System.Drawing.Point(34, 6)
        Me.ClearLog.Name = "ClearLog"
        Me.ClearLog.Size = New System.Drawing.Size(95, 23)
        Me.ClearLog.TabIndex = 4
        Me.ClearLog.Text = "Clear Log"
        Me.ClearLog.UseVisualStyleBackColor = True
        '
        'ShownTabs
        '
        Me.ShownTabs.Controls.Add(Me.LogTab)
        Me.ShownTabs.Controls.Add(Me.CameraTab)
        Me.ShownTabs.Location = New System.Drawing.Point(12, 12)
        Me.ShownTabs.Name = "ShownTabs"
        Me.ShownTabs.SelectedIndex = 0
        Me.ShownTabs.Size = New System.Drawing.Size(1078, 542)
        Me.ShownTabs.TabIndex = 1
        '
        '_VicMainFrm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1089, 555)
        Me.Controls.Add(Me.HiddenTabs)
        Me.Controls.Add(Me.ShownTabs)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "_VicMainFrm"
        Me.Text = "JALDANIX VIC"
        Me.CameraTab.ResumeLayout(False)
        CType(Me.CapturedImage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CameraImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.LogTab.ResumeLayout(False)
        Me.LogTab.PerformLayout()
        CType(Me.ConnectionImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ShownTabs.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents HiddenTabs As TabControl
    Public WithEvents CameraTab As TabPage
    Public WithEvents CapturedImage As PictureBox
    Public WithEvents CameraImage As PictureBox
    Friend WithEvents LogTab As TabPage
    Friend WithEvents FilterTxt As TextBox
    Public WithEvents LogMsgSelected As TextBox
    Public WithEvents LogMsg As TextBox
    Friend WithEvents ConnectionImage As PictureBox
    Friend WithEvents ClearLog As Button
    Public WithEvents ShownTabs As TabControl
End Class
