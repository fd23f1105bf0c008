''' <summary>
''' The start-up splash: a borderless window in the centre of the screen showing the splash
''' image, sized to fit it. MyApplication shows and closes it.
''' </summary>
Public Class frmSplash
    Inherits Form

    Public Sub New()
        Dim splashImage As Image = My.Resources.DXCompassSplash

        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        BackColor = LANMEVANHouseStyle.Navy
        ClientSize = splashImage.Size

        Dim picture As New PictureBox()
        picture.Dock = DockStyle.Fill
        picture.Image = splashImage
        picture.SizeMode = PictureBoxSizeMode.Zoom
        Controls.Add(picture)
    End Sub

End Class
