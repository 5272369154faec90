''' <summary>
''' The tray icon and its menu: show or hide the window, and keep it on top. The form itself is
''' never seen.
''' </summary>
Public Class SystemTray
    Inherits Form
    Friend WithEvents TrayIcon As New NotifyIcon
    Friend WithEvents MenuShowVic As New ToolStripMenuItem("&Display VIC")
    Friend WithEvents MenuTopMost As New ToolStripMenuItem("Always On &Top")

    Public Sub New()
        Me.ShowInTaskbar = False
        Me.Opacity = 0
        Me.FormBorderStyle = FormBorderStyle.None
        Me.Text = "JALDANIX VIC"
        TrayIcon.ContextMenuStrip = New ContextMenuStrip
        TrayIcon.ContextMenuStrip.Items.AddRange({MenuShowVic, MenuTopMost})
        TrayIcon.Text = Me.Text
        TrayIcon.Icon = New Icon(My.Application.Info.DirectoryPath & "\misc\faviconVICBLUE.ico")
        TrayIcon.Visible = True
    End Sub

    ' Mono draws a form of opacity 0 where no compositor runs, so it is never made visible.
    Protected Overrides Sub SetVisibleCore(value As Boolean)
        MyBase.SetVisibleCore(False)
    End Sub

    Private Sub MenuShowVic_Click(sender As Object, e As EventArgs) Handles MenuShowVic.Click
        If MenuShowVic.Text = "&Display VIC" Then
            _VicMainFrm.HideExe("No")
        Else
            _VicMainFrm.HideExe("Yes")
        End If
    End Sub

    Private Sub MenuTopMost_Click(sender As Object, e As EventArgs) Handles MenuTopMost.Click
        _VicMainFrm.MakeTopOnly(Not MenuTopMost.Checked)
    End Sub
End Class
