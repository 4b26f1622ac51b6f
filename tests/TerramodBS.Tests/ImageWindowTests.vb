Public Class ImageWindowTests

    <Fact>
    Public Sub HorizonRunShowsTheSurfaceAsAGreyPicture()
        RunJob(New frmMain(), DataFile(PlanePoints(20), New List(Of String)), Function(form) form.btnHorizon)
        Dim window As ImageWindow = Application.OpenForms.OfType(Of ImageWindow)().Last()
        Dim picture As New System.Drawing.Bitmap(window.BackgroundImage)
        Assert.Equal(11, picture.Width)
        Assert.Equal(9, picture.Height)
        ' The plane is lowest at node (1, 9) and highest at node (11, 1).
        Assert.True(picture.GetPixel(0, 8).GetBrightness() < picture.GetPixel(10, 0).GetBrightness())

        window.Size = New System.Drawing.Size(300, 200)
        Assert.Equal("Image  300 × 200", window.Text)
        window.Close()
    End Sub
End Class
