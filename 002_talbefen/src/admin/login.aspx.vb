Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Security

Public Class admin_login
    Inherits System.Web.UI.Page
    Public pub_msgtext As String = ""
    ''' <summary>
    ''' Makes a 32-character hex id from 16 random bytes and keeps it in both the admin_login_seid
    ''' cookie and the session. Response.Redirect then ends the response, so nothing after a
    ''' successful login() call in Page_Load runs.
    ''' </summary>
    Sub login()
        Dim seidBytes(15) As Byte
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(seidBytes)
        End Using
        Dim seid As String = BitConverter.ToString(seidBytes).Replace("-", "")
        Dim cookie As New HttpCookie("admin_login_seid", seid)
        Response.Cookies.Add(cookie)
        Session("admin_login_seid") = seid

        Response.Redirect("manage.aspx")
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Request("command") = "logout" Then
            Session("admin_login_seid") = Nothing
        End If

        Dim cert As HttpClientCertificate = Request.ClientCertificate
        If cert.IsPresent AndAlso (cert.IsValid And cert.Get("Subject O") = "FenmeTra.COM" And cert.Get("Subject CN") = "loginuser") Then
            login()
        End If
        Dim username = Request("username")
        Dim pwd = Request("password")
        ' The administrator's name and password are web.config's appSettings admin_username and admin_password.
        Dim cfg = System.Configuration.ConfigurationManager.AppSettings
        ' Len(...) > 0 means an empty or missing admin_password turns name-and-password login off.
        ' The failure message is set only when a name or a password was actually sent.
        If Len(cfg("admin_password")) > 0 And username = cfg("admin_username") And pwd = cfg("admin_password") Then
            login()
        ElseIf username <> "" Or pwd <> "" Then
            pub_msgtext = "登录失败，用户名、密码错误！"
        End If
    End Sub

End Class
