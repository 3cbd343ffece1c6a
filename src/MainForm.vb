Public Class MainForm
    Inherits System.Windows.Forms.Form

    ' The whole primary screen, taken when a capture starts; ShotSelector shows and reads it.
    Public Img As Bitmap

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Public Sub CaptureButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim objGraphics As Graphics

        Img = New Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)
        objGraphics = Graphics.FromImage(Img)
        objGraphics.CopyFromScreen(0, 0, 0, 0, Img.Size)
        objGraphics.Dispose()

        ShotSelector.pictureBox1.Image = Img
        ShotSelector.pictureBox1.Visible = True
        ShotSelector.Show()
        ' Under Mono a hidden form comes back un-maximized when it is shown again.
        ShotSelector.WindowState = FormWindowState.Maximized

    End Sub

End Class
