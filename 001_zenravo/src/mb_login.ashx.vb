Imports System
Imports System.Web

Public Class mb_login
    Implements System.Web.IHttpHandler
    Dim pfun As inc_map
    Dim endl As String = vbCrLf
    Dim cx As HttpContext


    ''' <summary>
    ''' Credentials come from the request (query or form). WriteResult reports 300 for missing
    ''' arguments, 200 for a successful lookup and 301 for a failed one.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        pfun = New inc_map(context)
        context.Response.ContentType = "text/plain"
        cx = context
        Dim suser As String = context.Request("user")
        Dim spass As String = context.Request("pass")
        ' Len of Nothing is 0, so absent parameters count as empty.
        If Len(suser) = 0 Or Len(spass) = 0 Then
            pfun.WriteResult(300, "Invalid arguments!")
        Else
            ' start parse user
            Dim mu As Integer = pfun.GetUserID(suser, spass, False)
            If mu > 0 Then
                pfun.WriteResult(200, "Success")
            Else
                pfun.WriteResult(301, "Invalid username or password!")
            End If
        End If
    End Sub

    ''' <summary>
    ''' With IsReusable False, a fresh handler instance serves each request, which keeps pfun and cx
    ''' from being shared.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
