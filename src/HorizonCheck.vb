''' <summary>
''' Clicking the OK button closes this form, with no other action shown.
''' </summary>
Public Class HorizonCheck

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class
