Imports System.Web
Imports System.IO
Imports System.Web.Services
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Math
''' <summary>
''' Draws a small PNG marker and returns it. With type "course" it draws a red heading line from the
''' center of the course marker image. Otherwise it writes txt, optionally followed by the speed, in
''' red on the plain marker image, with the hour and minute of tm in blue beneath.
''' </summary>
Public Class gpsico
    Implements System.Web.IHttpHandler
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim txt As String = context.Request("txt")
        Dim stype As String = context.Request("type")

        If (stype = "course") Then
            Dim bmp As Image
            Dim g As Graphics
            bmp = Image.FromFile(context.Server.MapPath("data/gps_mark_course.png"))
            g = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' A course below 0 or not numeric leaves the image without a line.
            Dim scourse As Object = context.Request("course")
            If IsNumeric(scourse) Then
                If scourse >= 0 Then
                    Dim pfun As inc_map = New inc_map(context)
                    ' The course is turned a quarter turn back before pfun.rad, Cos and Sin; the
                    ' line runs from (20, 20) to a point 20 pixels away in that direction.
                    scourse = scourse - 90.0
                    scourse = pfun.rad(scourse)

                    Dim x0, y0 As Integer
                    Dim x1, y1 As Double
                    x0 = 20
                    y0 = 20
                    x1 = 20 * Cos(scourse) + 20
                    y1 = 20 * Sin(scourse) + 20

                    Dim redPen As New Pen(Brushes.Red, 2)
                    g.DrawLine(redPen, New Point(x0, y0), New Point(CInt(x1), CInt(y1)))
                    redPen.Dispose()
                    pfun = Nothing

                End If
            End If

            Dim ms As New MemoryStream()
            bmp.Save(ms, ImageFormat.Png)
            context.Response.ContentType = "image/png"
            context.Response.BinaryWrite(ms.ToArray())
            ms.Close()
            ' Graphics and image are disposed only after the PNG is written; Image.FromFile keeps
            ' the file open until the image is disposed.
            g.Dispose()
            bmp.Dispose()
            Exit Sub
        End If

        Dim bmp1 As Image
        Dim g1 As Graphics
        bmp1 = Image.FromFile(context.Server.MapPath("data/gps_mark_ico.png"))
        g1 = Graphics.FromImage(bmp1)

        Dim fnt As Font = New Font("SimSun", 9, FontStyle.Regular)
        Dim sfmt As StringFormat = New StringFormat(StringFormatFlags.NoClip)
        sfmt.Alignment = StringAlignment.Center
        sfmt.LineAlignment = StringAlignment.Center

        ' The speed is appended only to numeric txt and is floored: txt 5 and speed 12.7 give
        ' 5`12.
        If context.Request("speed") <> "" And IsNumeric(txt) Then
            txt = txt & "`" & CStr(Floor(Convert.ToDouble(context.Request("speed"))))
        End If

        ' The top text area is 50 by 10 pixels with text centered both ways; NoClip lets longer
        ' text spill past it.
        g1.DrawString(txt, fnt, Brushes.Red, New Rectangle(0, 3, 50, 10), sfmt)
        If context.Request("tm") <> "" Then
            txt = context.Request("tm")
            Dim dt As DateTime = DateTime.Parse(txt)
            ' The hour is unpadded and the minute has two digits, so 09:05 shows as 9:05.
            txt = CStr(dt.Hour) & ":" & dt.Minute.ToString("00")
            g1.DrawString(txt, fnt, Brushes.Blue, New Rectangle(0, 13, 50, 10), sfmt)
        End If

        Dim stream1 As New MemoryStream()
        bmp1.Save(stream1, ImageFormat.Png)
        context.Response.ContentType = "image/png"
        context.Response.BinaryWrite(stream1.ToArray())
        stream1.Close()
        g1.Dispose()
        bmp1.Dispose()
        fnt.Dispose()
        sfmt.Dispose()

    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
