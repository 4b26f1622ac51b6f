''' <summary>
''' On every resize, the title bar shows the window's outer width and height in pixels.
''' </summary>
Public Class ImageWindow

    Private Sub ImageWindow_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        Me.Text = "Image  " & Me.Width & " × " & Me.Height
    End Sub
End Class
