''' <summary>
''' Checks the login through inc_conn.CheckLoginSeid, then disposes the helper; only on success is
''' the session's user_data entry cast to ST_USERS_INFO into m_userinfo, which otherwise keeps its
''' default.
''' </summary>
Public Class menu_top
    Inherits System.Web.UI.Page

    Public m_errmsg As String
    Public m_islogin As Boolean = False
    Public m_userinfo As ST_USERS_INFO

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim m_conn As inc_conn
        m_conn = New inc_conn(Me.Context)
        m_islogin = m_conn.CheckLoginSeid(m_errmsg)

        If m_islogin Then m_userinfo = CType(Session("user_data"), ST_USERS_INFO)


        m_conn.Dispose()
    End Sub

End Class
