''' <summary>
''' On each load, builds an inc_conn for the request, keeps it in the public m_conn field and calls
''' its InitLogindata.
''' </summary>
Public Class menu_left
    Inherits System.Web.UI.Page

    Public m_conn As inc_conn

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_conn = New inc_conn(Me.Context)

        m_conn.InitLogindata()
    End Sub

End Class
