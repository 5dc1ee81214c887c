Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class map
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Filled by GetRecords in the showguiji branch and read afterwards by get_GPS_Pts.
    ''' </summary>
    Dim m_rows As System.Data.DataRowCollection
    Dim endl As String = vbCrLf
    Private m_gpsparse As CGPSParse
    Public m_meurl As String
    Public m_tm As Long = Now.Ticks
    Public m_gid As String
    Public pub_iswap As Boolean = False
    Public m_js_pts As String = ""
    Public m_js_initmap As String = ""

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sua As String = Request.ServerVariables("HTTP_USER_AGENT")
        ' This is a case-insensitive substring test on the user agent; either word marks the
        ' request as coming from a phone.
        If InStr(sua, "mobile", CompareMethod.Text) > 0 Or InStr(sua, "phone", CompareMethod.Text) > 0 Then
            pub_iswap = True
        End If

        m_meurl = Request.RawUrl
        Dim command As String = Request("command")
        m_gid = Request("gids")

        Dim suser As String
        Dim spass As String
        suser = Session("user")
        spass = Session("pass")
        Dim userid As Integer = -1

        Dim pfun As New inc_map(Context)
        Dim userrow As Object = True
        ' Len of a missing session value is 0. An expired session therefore leaves userid at -1
        ' and falls through to the login timeout message.
        If Len(suser) > 0 And Len(spass) > 0 Then
            userid = pfun.GetUserID(suser, spass, userrow)
        End If

        If userid > 0 Then
            ' handleing user acction
            Dim db As New inc_map_dbconn(Context)
            Dim cmd As New OleDbCommand
            If command = "showguiji" Then
                ' The gid must be exactly 12 characters; otherwise no query runs and both script
                ' fields stay empty.
                If Len(m_gid) = inc_map_dbconn.column_len_gid Then
                    ' OleDb binds the ? placeholders by position, so parameters must be added in
                    ' this order. The @P names only serve the lookups below.
                    cmd.CommandText = "SELECT * FROM gpslist WHERE ( user=? ) and gid=? ORDER BY wdate ASC;"
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add(New OleDbParameter("@P1", System.Data.OleDb.OleDbType.Integer))
                    cmd.Parameters("@P1").Value = userid
                    cmd.Parameters.Add(New OleDbParameter("@P2", System.Data.OleDb.OleDbType.VarChar, inc_map_dbconn.column_len_gid))
                    cmd.Parameters("@P2").Value = m_gid
                    ' get_GPS_Pts relies on m_gpsparse and m_rows, so the parser is created just
                    ' before that call and dropped after it.
                    If db.GetRecords(cmd, m_rows) = True Then
                        m_gpsparse = New CGPSParse(Context)
                        m_js_pts = get_GPS_Pts()
                        m_js_initmap = get_InitMap()
                        m_gpsparse = Nothing
                    End If
                End If
            End If

            If command = "showlocation" Then
                Dim tar_user As String = Request("location")
                If Len(tar_user) > 0 Then
                    cmd.CommandText = "SELECT * FROM users WHERE ( user=? )"
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add(New OleDbParameter("@P1", tar_user))
                    Dim _rows As System.Data.DataRowCollection = Nothing
                    Dim db2 As New inc_map_dbconn(Context)
                    Dim user_pts As String = ""
                    If db2.GetRecords(cmd, _rows) = True Then
                        Dim pmap As New inc_map(Context)
                        ' Only the first matching user row is used.
                        Dim dr As DataRow = _rows(0)
                        ' A null l_date is treated as meaning no position has been stored for that
                        ' user.
                        If Not IsDBNull(dr("l_date")) Then
                            m_gpsparse = New CGPSParse(Context)
                            Dim py As Double
                            Dim px As Double
                            Dim latitude As Double = dr("l_latitude")
                            Dim longitude As Double = dr("l_longitude")
                            ' Longitude goes in first and latitude second; the converted
                            ' coordinates are read back from py and px.
                            m_gpsparse.Parse(longitude, latitude, py, px)
                            ' This builds a one-element array with the same eight-field layout as
                            ' get_GPS_Pts: converted x, converted y, time, speed, two raw
                            ' coordinates, distance fixed at 0, and course.
                            user_pts &= "var gps_pts_n = 1;" & endl
                            user_pts &= "var gps_pts_type = 1;" & endl
                            user_pts &= "var gps_pts = new Array(" & endl
                            user_pts &= "["
                            user_pts &= Math.Round(px, 5) & "," & Math.Round(py, 5)
                            user_pts &= "," & pmap.TimeToDouble(_rows(0)("l_date"))
                            user_pts &= "," & Math.Round(dr("l_speed"), 2)
                            user_pts &= "," & Math.Round(latitude, 5) & "," & Math.Round(longitude, 5)
                            user_pts &= ",0"
                            user_pts &= "," & Math.Round(dr("l_course"), 1)
                            user_pts &= "]);"
                            pmap = Nothing
                            m_js_pts = user_pts
                            m_js_initmap = get_InitMap()
                        Else
                            lb_info.Text = "无此用户的位置信息!"
                        End If
                    End If
                    ' GetRecords has already closed the connection; Close also drops the
                    ' reference.
                    db2.Close()
                End If
            End If
        Else
            ' login timeout 
            lb_info.Text = "登录超时！"
        End If


    End Sub
    Function get_InitMap()
        Dim cmds As String = ""
        cmds = "initlize();"
        Return cmds
    End Function
    ''' <summary>
    ''' Emits one array entry per row in query order (wdate ascending), carrying a running distance.
    ''' It also writes a summary of total distance, duration and top speed to lb_info.
    ''' </summary>
    Function get_GPS_Pts()
        Dim i As Integer
        Dim ddis As Double
        Dim cmds As String = ""
        i = 0
        Dim _dtbegin As Date
        Dim _dtend As Date
        If IsDBNull(m_rows) = False Then
            Dim lastx As Double = 0
            Dim lasty As Double = 0
            Dim maxspeed As Double
            Dim ddistotal As Double = 0
            cmds &= "var gps_pts_type = 2;" & endl
            cmds &= "var gps_pts_n = " & m_rows.Count & ";" & endl
            cmds &= "var gps_pts = new Array(" & endl
            Dim pmap As New inc_map(Context)

            For Each dr As Object In m_rows
                Dim newx As Double
                Dim newy As Double
                Dim y1 As Double
                Dim x1 As Double
                newx = dr("x")
                newy = dr("y")
                ' The y value is passed first, matching the longitude-then-latitude order used for
                ' a single location.
                m_gpsparse.Parse(newy, newx, y1, x1)
                x1 = System.Math.Round(x1, 6)
                y1 = System.Math.Round(y1, 6)
                cmds &= "[" & Math.Round(x1, 5) & "," & Math.Round(y1, 5)
                Dim ddis2 As Double
                ' Distance is measured between raw coordinates of consecutive rows, so it starts
                ' accumulating from the second row.
                If i <> 0 Then
                    ' stop points res
                    ddis2 = pmap.GetDistance(newx, newy, lastx, lasty)
                    ddistotal = ddistotal + ddis2
                End If
                ' Time and speed are written for the first point, the last point, and any point
                ' where the running total exceeds the last written total by more than 1. Other
                ' points get 0,0. Example: totals 0.4, 0.9, 1.3 give 0,0 twice, then the third is
                ' written and ddis becomes 1.3.
                If i = 0 Or (ddistotal - ddis) > 1 Or i = (m_rows.Count - 1) Then
                    cmds &= "," & pmap.TimeToDouble(dr("wdate"))
                    cmds &= "," & Math.Round(dr("speed"), 2)
                    ddis = ddistotal
                Else
                    ' don't write this point , write last point info
                    cmds &= ",0,0"
                End If

                cmds &= "," & Math.Round(newx, 5) & "," & Math.Round(newy, 5)
                cmds &= "," & ddistotal
                cmds &= "," & Math.Round(dr("course"), 1)
                ' The last entry gets no trailing comma, which keeps the array literal valid.
                If i = (m_rows.Count - 1) Then
                    cmds &= "]" & endl
                Else
                    cmds &= "]," & endl
                End If
                lastx = newx
                lasty = newy
                If i = 0 Then
                    _dtbegin = dr("wdate")
                End If

                If i = (m_rows.Count - 1) Then
                    _dtend = dr("wdate")
                End If
                ' maxspeed starts at 0, so speeds of zero or below never replace it.
                If maxspeed < dr("speed") Then
                    maxspeed = dr("speed")
                End If


                i = i + 1
            Next
            pmap = Nothing
            ' Duration runs from the first to the last wdate. For example, 125 minutes shows as
            ' 2时5分.
            Dim tmlen As New TimeSpan(_dtend.Ticks - _dtbegin.Ticks)
            lb_info.Text = "【" & m_gid & "】总距离：" & ddistotal & " 千米；"
            lb_info.Text &= "耗时：" & Math.Floor(tmlen.TotalHours) & "时"
            lb_info.Text &= Math.Floor(tmlen.TotalMinutes Mod 60) & "分；"
            lb_info.Text &= "最高速度：" & Math.Round(maxspeed, 1) & " km/h"

            cmds &= ");" & endl
        End If
        Return cmds
    End Function

End Class
