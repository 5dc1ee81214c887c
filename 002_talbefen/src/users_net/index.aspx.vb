''' <summary>
''' Sends every request for this page straight to login.aspx, doing nothing else.
''' </summary>
Public Class index
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Response.Redirect("login.aspx")
    End Sub

End Class
