Imports System.Web
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web.SessionState

''' <summary>
''' The extra code of the customer login: four random digits kept in Session("user_extcode"), which
''' users_net/login.aspx.vb compares with the posted ext_code, and shown to the visitor as a PNG image.
''' </summary>
Public Class extcode
    Implements IHttpHandler, IRequiresSessionState

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim b(3) As Byte
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(b)
        End Using
        Dim code As String = (BitConverter.ToUInt32(b, 0) Mod 10000UI).ToString("0000")
        context.Session("user_extcode") = code
        Using bmp As New Bitmap(60, 22), g As Graphics = Graphics.FromImage(bmp), f As New Font(FontFamily.GenericSansSerif, 12)
            g.Clear(Color.White)
            g.DrawString(code, f, Brushes.Black, 4, 2)
            Dim ms As New IO.MemoryStream
            bmp.Save(ms, ImageFormat.Png)
            context.Response.ContentType = "image/png"
            context.Response.BinaryWrite(ms.ToArray())
        End Using
    End Sub

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
