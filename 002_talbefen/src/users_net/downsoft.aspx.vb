Imports System.Web.Security

Public Class downsoft
    Inherits System.Web.UI.Page
    Public m_conn As inc_conn
    Public m_result As String
    Protected WithEvents lb_title As System.Web.UI.WebControls.Label
    Protected WithEvents lb_regname As System.Web.UI.WebControls.Label


    ''' <summary>
    ''' Runs when the page is disposed and releases the connection helper that Page_Load creates.
    ''' </summary>
    Private Sub this_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_conn.Dispose()
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        ' The helper is built from the current request context and then loads the login data that
        ' later lines read: m_islogin, rs_users and m_userinfo.
        m_conn = New inc_conn(Context)
        m_conn.InitLogindata()

        If (m_conn.m_islogin = True) Then

            ' A null up_date on the user row means there is no expiry, so the download starts at
            ' once.
            If (Not System.DBNull.Value.Equals(m_conn.rs_users.Item("up_date"))) Then
                Dim up_date As String
                up_date = m_conn.rs_users.Item("up_date")
                If (up_date <> "") Then
                    Dim dt_updat As Date
                    dt_updat = up_date
                    ' The comparison uses OLE Automation day numbers, so a date counts as expired
                    ' only when it is more than one day in the past. With up_date 10.0, a current
                    ' time of 11.5 gives 10.0 < 10.5 and is refused, while 10.9 gives 10.0 < 9.9,
                    ' which is false, so the download is allowed.
                    If (dt_updat.ToOADate() < Now.ToOADate - 1.0) Then
                        m_result = "升级日期已过，请续费后下载！"
                    Else
                        Call DownloadBegin()
                    End If
                Else
                    ' An empty date string is handled like an expired one and gets the same
                    ' renewal message in m_result.
                    m_result = "升级日期已过，请续费后下载！"
                End If
            Else
                Call DownloadBegin()
            End If

        End If


    End Sub
    Protected Sub DownloadBegin()
        ' Both values come from the posted form, and downserver becomes the host prefix of the
        ' redirect target.
        Dim fname As String = Request.Form.Get("langcode")
        Dim downserver As String = Request.Form.Get("downserver")
        ' The registration code goes into the URL only as its MD5 hex digest.
        Dim regcode As String = FormsAuthentication.HashPasswordForStoringInConfigFile(m_conn.rs_users.Item("reg_code"), "md5")

        ' "en" selects the second fname entry. Any other value, including a missing field, selects
        ' the first.
        If (fname = "en") Then
            Response.Redirect(downserver & "/users_net/startdown.ashx?softid=" & m_conn.m_userinfo.softid & "&fname=" & m_conn.m_userinfo.fname(1) + "&regname=" & Server.UrlEncode(m_conn.m_userinfo.reg_name) & "&regcode=" & regcode)
        Else
            Response.Redirect(downserver & "/users_net/startdown.ashx?softid=" & m_conn.m_userinfo.softid & "&fname=" & m_conn.m_userinfo.fname(0) + "&regname=" & Server.UrlEncode(m_conn.m_userinfo.reg_name) & "&regcode=" & regcode)
        End If
    End Sub

End Class
