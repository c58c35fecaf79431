''' <summary>
''' Puts the request's Message query-string value into the page's literal on each load.
''' </summary>
Public Class Errorpage
    Inherits System.Web.UI.Page
    Protected MessageText As System.Web.UI.WebControls.Literal

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        MessageText.Text = Request.QueryString("Message")
    End Sub
End Class
