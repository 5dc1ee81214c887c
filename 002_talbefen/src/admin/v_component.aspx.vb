' Admin-only page that reports whether the JMail COM component can be created, showing its About
' text on success and the error otherwise.
Imports System.Web
Imports System.Data.OleDb

Public Class v_component
 Inherits System.Web.UI.Page
 Dim m_conn As inc_conn

 Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
  m_conn = New inc_conn(Context)
  If m_conn.CheckAdminLogin(Context) = False Then
   Response.Redirect("login.aspx")
   Response.End()
  End If


  ' From here errors do not throw; Err carries any failure.
  On Error Resume Next
  Dim JMail
  JMail = CreateObject("Jmail.Message")
  If Err.Number <> 0 Then
   lb_jmail.Text = Err.Description
  Else
   lb_jmail.Text = "Jmail.Message 创建成功<br>" & JMail.About
  End If
  JMail = Nothing



 End Sub

End Class
