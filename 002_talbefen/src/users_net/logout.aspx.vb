''' <summary>
''' Signs the user out by dropping the session's login entries and the seid response cookie, then
''' redirecting to login.aspx.
''' </summary>
Public Class logout
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Session.Remove("user_data")
        Session.Remove("user_loginid")
        Response.Cookies.Remove("seid")
        Response.Redirect("login.aspx")
    End Sub

End Class
