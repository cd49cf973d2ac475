' The host's part: a page that shows the control and checks the answer with Verify().
Partial Public Class _Default
    Inherits System.Web.UI.Page

    Protected Captcha1 As CaptchaTurk
    Protected WithEvents btnCheck As Button
    Protected lblResult As Label

    Private Sub btnCheck_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCheck.Click
        lblResult.Text = Captcha1.Verify().ToString()
    End Sub
End Class
