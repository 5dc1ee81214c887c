''' <summary>
''' On each load, inc_conn.CheckLoginSeid decides whether the user is logged in and fills the error
''' message; both are kept in public fields, then the helper is disposed.
''' </summary>
Public Class menu
    Inherits System.Web.UI.Page

    Public m_islogin As Boolean = False
    Public m_errmsg As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim m_conn As inc_conn
        m_conn = New inc_conn(Me.Context)

        m_islogin = m_conn.CheckLoginSeid(m_errmsg)

        m_conn.Dispose()
    End Sub

End Class
