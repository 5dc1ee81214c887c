''' <summary>
''' Page class with an empty load handler, adding no code-behind logic.
''' </summary>
Public Class v_srv_envs
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
