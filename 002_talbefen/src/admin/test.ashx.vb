' Replies with a plain "Hello World!" text. It also composes a registration notice, with blank
' user-name and code lines and the current time, and mails it to a fixed address through
' pub_fun.Send_Mail.
Imports System.Web
Imports System.Web.Services

Public Class test
 Implements System.Web.IHttpHandler
 
 Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
  context.Response.ContentType = "text/plain"
  context.Response.Write("Hello World!")

  Dim mtext As String
  Dim pubfun_obj As pub_fun
  Dim logs
  mtext = "您好，感谢您注册我们的软件" & vbCrLf & vbCrLf
  mtext = mtext & "用户名：" & vbCrLf
  mtext = mtext & "注册码：" & vbCrLf & vbCrLf
  mtext = mtext & "请根据软件的不同登录客户中心下载软件或直接注册您使用的软件。" & vbCrLf
  mtext = mtext & "登录网站客户中心，阅读里边的使用说明，按步骤下载、使用软件。" & vbCrLf & vbCrLf
  mtext = mtext & "蓝鲸工作室 " & Now()

  pubfun_obj = New pub_fun
  pubfun_obj.Send_Mail(context, "support@company.example", "软件注册信息", mtext, logs)
 End Sub
 
 ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
  Get
   ' Returning False means a new handler instance serves each request.
   Return False
  End Get
 End Property

End Class
