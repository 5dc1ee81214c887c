' Stand-in for the vendor's rand_downid.asp (www.softvendor.example, not reachable): draws a new random download number.
Imports System.Web

''' <summary>
''' v_download's RandFile reaches it through web.config's proxy; answers the product and date it is
''' asked for, then a random six-digit download number.
''' </summary>
Public Class rand_downid
    Implements IHttpHandler

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Response.ContentType = "text/plain"
        context.Response.Write(context.Request("soft") & " " & context.Request("softdate") & " " & New Random().Next(1000000).ToString("000000"))
    End Sub

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
