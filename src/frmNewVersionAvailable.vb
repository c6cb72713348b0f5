''' <summary>
''' Shows that a newer version exists. Callers must set CurrentVersion and LatestVersion before
''' showing the form, because Load builds the title from them.
''' </summary>
Public Class frmNewVersionAvailable
    Public Property CurrentVersion As String
    Public Property LatestVersion As String

    Private Sub frmNewVersionAvailable_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Application Messages - version " & LatestVersion & " is available, this is version " & CurrentVersion
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.Hide()
    End Sub

    Private Sub LinkLabel1_Click(sender As Object, e As EventArgs) Handles LinkLabel1.Click
        LinkLabel1.LinkVisited = True
        ' Launches the label's own text through the shell, so that text must be something the
        ' shell can open.
        System.Diagnostics.Process.Start(New ProcessStartInfo(LinkLabel1.Text) With {.UseShellExecute = True})
    End Sub
End Class
