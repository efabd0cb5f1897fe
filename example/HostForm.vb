' A short example host: it does the host program's part for the plug-in and no more. It loads
' the plug-in, hands it the iPod folder, offers its custom button and shows its messages.
Public Class HostForm
    Inherits Form

    Friend WithEvents Plugin As New PlaylistTransfer With {.Dock = DockStyle.Fill}
    Friend ReadOnly iPodFolder As New TextBox With {.Dock = DockStyle.Fill}
    Friend WithEvents ChangeiPod As New Button With {.Text = "Change iPod", .Dock = DockStyle.Right, .Width = 90}
    Friend WithEvents CustomButton1 As New Button With {.Dock = DockStyle.Right, .Width = 30}
    Friend ReadOnly Status As New Label With {.Dock = DockStyle.Bottom, .Height = 32}

    Public Sub New(ByVal iPod As String)
        Text = "Example host"
        Plugin.iPod = iPod
        iPodFolder.Text = iPod
        CustomButton1.Image = Plugin.CustomButton1Icon.ToBitmap
        CustomButton1.Visible = Plugin.RequiresCustomButton1
        Dim bar As New Panel With {.Dock = DockStyle.Top, .Height = 24}
        bar.Controls.AddRange({iPodFolder, ChangeiPod, CustomButton1})
        Controls.AddRange({Plugin, bar, Status})
    End Sub

    Private Sub ChangeiPod_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ChangeiPod.Click
        Plugin.iPod = iPodFolder.Text
        Plugin.iPodChanged()
    End Sub

    Private Sub CustomButton1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CustomButton1.Click
        Plugin.CustomButton1Clicked()
    End Sub

    Private Sub Plugin_MessageStart(ByVal title As String, ByVal message As String, ByVal showProgress As Boolean) Handles Plugin.MessageStart
        ShowStatus(title & " " & message)
    End Sub

    Private Sub Plugin_MessageUpdate(ByVal message As String) Handles Plugin.MessageUpdate
        ShowStatus(message)
    End Sub

    Private Sub Plugin_MessageStop() Handles Plugin.MessageStop
        ShowStatus("")
    End Sub

    ''' <summary>
    ''' Shows the message at once, also while the plug-in keeps the form busy.
    ''' </summary>
    Private Sub ShowStatus(ByVal message As String)
        Status.Text = message
        Status.Refresh()
    End Sub

    <STAThread()> Public Shared Sub Main(ByVal args As String())
        Application.Run(New HostForm(If(args.Length > 0, args(0), "")))
    End Sub
End Class
