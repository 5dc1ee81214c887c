Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Security
Imports System.Data.OleDb
Imports System.Net.Mail

Partial Public Class manage

    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Connection helper, created per request and used for the admin login check.
    ''' </summary>
    Dim m_conn As inc_conn

    ''' <summary>
    ''' Disposes the helper at page teardown; relies on Page_Load having set it.
    ''' </summary>
    Private Sub manage_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_conn.Dispose()
    End Sub
    ''' <summary>
    ''' Anyone not logged in as admin goes to login.aspx, and Response.End stops further processing.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_conn = New inc_conn(Context)
        If Not m_conn.CheckAdminLogin(Context) Then
            Response.Redirect("login.aspx")
            Response.End()
        End If
    End Sub

End Class
