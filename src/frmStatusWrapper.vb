''' <summary>
''' A small window over the main form that shows the progress of a file scan while files are
''' added. It stays hidden for scans of fewer than two files.
''' </summary>
Public Class frmStatusWrapper
    Inherits Form

    Private ProgressScan As New ProgressBar
    Private lblScan As New Label

    Public Sub New(ByVal Owner As Form)
        Me.Owner = Owner
        Text = "Reading files"
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ControlBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(DPI.ScaleX(300), DPI.ScaleY(60))
        lblScan.SetBounds(DPI.ScaleX(10), DPI.ScaleY(8), DPI.ScaleX(280), DPI.ScaleY(16))
        ProgressScan.SetBounds(DPI.ScaleX(10), DPI.ScaleY(28), DPI.ScaleX(280), DPI.ScaleY(20))
        Controls.Add(lblScan)
        Controls.Add(ProgressScan)
    End Sub

    Public Sub InitScan(ByVal TotalFiles As Integer)
        ProgressScan.Maximum = Math.Max(TotalFiles, 1)
        ProgressScan.Value = 0
        If TotalFiles < 2 Then Exit Sub
        Location = New Point(Owner.Left + (Owner.Width - Width) \ 2, Owner.Top + (Owner.Height - Height) \ 2)
        Show(Owner)
    End Sub

    Public Sub UpdateScan(ByVal FileIndex As Integer)
        ProgressScan.Value = Math.Min(FileIndex, ProgressScan.Maximum)
        lblScan.Text = "File " & (FileIndex + 1) & " of " & ProgressScan.Maximum
        If Visible Then lblScan.Refresh()
    End Sub

    Public Sub EndScan()
        Hide()
    End Sub
End Class
