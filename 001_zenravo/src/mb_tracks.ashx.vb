Imports System
Imports System.Web
Imports System.Data.OleDb

Public Class mb_tracks
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Per-request state is held in instance fields and shared by every branch of ProcessRequest;
    ''' this depends on IsReusable returning False, which gives each request its own handler.
    ''' </summary>
    Private cx As HttpContext
    Private pfun As inc_map

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Response.ContentType = "text/plain"
        cx = context
        pfun = New inc_map(cx)

        Dim oper As String = context.Request("oper")
        Dim user As String = context.Request("user")
        Dim pass As String = context.Request("pass")
        Dim tid As String = context.Request("target")

        ' Len of a missing query value (Nothing) is 0, so absent and empty credentials both get
        ' the 300 result and no database work is done.
        If Len(user) = 0 Or Len(pass) = 0 Then
            pfun.WriteResult(300, "Invalid arguments!")
            pfun = Nothing
            Exit Sub
        End If

        Dim userid As Integer
        Dim userrow As Object = True
        userid = pfun.GetUserID(user, pass, userrow)

        ' A non-positive id ends the request here without writing anything further from this
        ' handler.
        If userid <= 0 Then
            pfun = Nothing
            Exit Sub
        End If

        Dim cmd As New OleDbCommand

        ' The oper checks are separate If blocks; an unknown oper matches none of them and leaves
        ' the response empty.
        If oper = "oper_delatrack" Then
            'delete tracks
            cmd.CommandText = "DELETE FROM gpslist WHERE user=? AND gid=?;"
            ' OleDb binds parameters by position, not by name, so the add order must match the ?
            ' placeholders: user first, then gid.
            cmd.Parameters.Add(New OleDbParameter("@P1", userid))
            cmd.Parameters.Add(New OleDbParameter("@P2", tid))
            Dim db As New inc_map_dbconn(cx)
            Dim conn As OleDbConnection = db.GetDB(True)
            cmd.Connection = conn

            Try
                If cmd.ExecuteNonQuery > 0 Then
                    cx.Response.Write("Success")
                Else
                    cx.Response.Write("Delete failed!")
                End If
            Finally
                db.Close()
            End Try
            db = Nothing
        End If

        If oper = "oper_tracklist" Then
            cmd.CommandText = "SELECT gid FROM gpslist WHERE user=? GROUP BY gid;"
            cmd.Parameters.Add(New OleDbParameter("@P1", userid))
            Dim db As New inc_map_dbconn(cx)
            Dim rec As DataRowCollection = Nothing
            ' When GetRecords returns False, the single line [nodata] is written instead of the
            ' list; otherwise each distinct gid goes on its own line.
            If db.GetRecords(cmd, rec) Then
                Dim r As Object
                For Each r In rec
                    cx.Response.Write(r("gid") & pfun.endl)
                Next r
            Else
                cx.Response.Write("[nodata]" & pfun.endl)
            End If
        End If

        If oper = "oper_getatrack" Then
            'agps parse
            Dim agps As New CGPSParse(context)

            cmd.CommandText = "SELECT * FROM gpslist WHERE user=? AND gid=? ORDER BY wdate;"
            cmd.Parameters.Add(New OleDbParameter("@P1", userid))
            cmd.Parameters.Add(New OleDbParameter("@P2", tid))
            Dim db As New inc_map_dbconn(cx)
            Dim rec As DataRowCollection = Nothing
            If db.GetRecords(cmd, rec) Then
                Dim r As Object, ox As Double, oy As Double, nx As Double, ny As Double, i As Integer

                Dim dr As Double = 0, dist As Double = 0, dx As Double = 0, dy As Double = 0, gl As Double = 0, spd As Double = 0, tmb As DateTime, tme As DateTime

                i = 0
                For Each r In rec
                    ox = r("x")
                    oy = r("y")

                    'fix bugs occurs in GPS_Logger.bas, if this bug fixed in GPS_logger.bas already, this excualte code will be discarded
                    'convert $GPRMC format to decimal
                    nx = ox
                    ' The new coordinates start as copies of the stored ones, so rows whose x or y
                    ' is not numeric are written with the same values in both pairs.
                    ny = oy
                    If IsNumeric(ox) And IsNumeric(oy) Then
                        agps.Parse(oy, ox, ny, nx)
                    End If

                    ' The first row has no previous point, so distance accumulates only from the
                    ' second row.
                    If i <> 0 Then
                        dr = pfun.GetDistance(dx, dy, ox, oy) 'distance between two point
                        gl = gl + dr 'add to temp distance
                        dist = dist + dr 'total distance
                    End If

                    If i = 0 Then
                        tmb = r("wdate") 'min time
                    End If

                    If i = rec.Count - 1 Then
                        tme = r("wdate") 'max time
                    End If

                    ' spd starts at 0, so if every speed is zero or negative the reported maximum
                    ' stays 0.
                    If r("speed") > spd Then
                        spd = r("speed") 'max speed
                    End If

                    dx = ox
                    dy = oy

                    ' Each point line is x|y|newx|newy, rounded to 5 decimals, optionally followed
                    ' by speed, time and running distance.
                    cx.Response.Write(Math.Round(ox, 5)) 'lastx
                    cx.Response.Write("|") 'lastx
                    cx.Response.Write(Math.Round(oy, 5)) 'lasty
                    cx.Response.Write("|") 'lasty
                    cx.Response.Write(Math.Round(nx, 5)) 'newx
                    cx.Response.Write("|") 'newx
                    cx.Response.Write(Math.Round(ny, 5)) 'newy

                    ' The extra fields appear on the first and last point and once gl reaches 1
                    ' since the last full line; steps of 0.4 then 0.7 give gl 1.1 on the third
                    ' point, which prints them and resets gl.
                    If gl >= 1 Or i = 0 Or i = rec.Count - 1 Then
                        gl = 0 'reset temp distance
                        cx.Response.Write("|") 'speed

                        cx.Response.Write(Math.Round(r("speed"), 2)) 'speed
                        cx.Response.Write("|") 'date

                        cx.Response.Write(pfun.TimeToDouble(r("wdate"))) 'date
                        cx.Response.Write("|") 'total distance

                        cx.Response.Write(Math.Round(dist, 2)) 'total distance
                    End If

                    cx.Response.Write(pfun.endl)
                    i = i + 1
                Next r

                ' With one row, tmb and tme hold the same time and the span is zero.
                Dim tck As New TimeSpan(tme.Ticks - tmb.Ticks) 'total time

                ' The summary line follows the last point: unrounded total distance, max speed,
                ' then elapsed time as h:m:s without zero padding, so 3725 seconds prints 1:2:5.
                cx.Response.Write(dist) 'total distance
                cx.Response.Write("|") 'total distance
                cx.Response.Write(Math.Round(spd, 2)) 'max speed
                cx.Response.Write("|") 'total time
                cx.Response.Write(Math.Floor(tck.TotalSeconds / 3600)) 'total time
                cx.Response.Write(":") 'total time
                cx.Response.Write(Math.Floor((tck.TotalSeconds / 60) Mod 60)) 'total time
                cx.Response.Write(":") 'total time
                cx.Response.Write(Math.Round(tck.TotalSeconds) Mod 60) 'total time
            End If

            agps = Nothing
        End If

        pfun = Nothing
    End Sub

    ''' <summary>
    ''' False makes ASP.NET build a fresh handler instance for each request.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
