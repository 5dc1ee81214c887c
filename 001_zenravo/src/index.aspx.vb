' A web page that signs the user in from request fields or saved session values, checks them
' through inc_map.GetUserID, and then fills the page labels with HTML. On success it can delete
' one of the user's gid tracks, lists the user's distinct gid values, and lists location links for
' the user and for each user found through the shares table. get_GPS_Pts turns the rows of m_tb
' into a JavaScript array literal and writes a distance, duration and top-speed summary into
' lb_info, replacing any message Page_Load left there. get_InitMap returns a fixed script call.
Imports System.Data.OleDb

Public Class index
    Inherits System.Web.UI.Page
    Dim m_tb As DataTable
    ''' <summary>
    ''' Carriage return plus line feed, appended after each generated HTML and script line.
    ''' </summary>
    Dim endl As String = Chr(13) + Chr(10)
    Dim m_gpsparse As CGPSParse
    Public m_meurl As String
    ''' <summary>
    ''' Taken once, when the page object is constructed.
    ''' </summary>
    Public m_tm As Long = Now.Ticks
    Public m_gid As String
    Public pub_iswap As Boolean = False
    Public m_js_pts As String = ""
    Public m_js_initmap As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim the_user_browser As String = Request.ServerVariables("HTTP_USER_AGENT")
        ' InStr returns 0 when there is no match, and CompareMethod.Text makes the test
        ' case-insensitive, so "Mobile" also sets pub_iswap.
        If InStr(the_user_browser, "mobile", CompareMethod.Text) > 0 Or _
            InStr(the_user_browser, "phone", CompareMethod.Text) > 0 Then
            pub_iswap = True
        End If
        m_meurl = Request.RawUrl
        Dim cm As String = Request("command")
        ' Logout clears the session before the request fields are read, so a logout request that
        ' also carries user and pass still signs in again.
        If cm = "logout" Then
            Session("user") = Nothing
            Session("pass") = Nothing
        End If
        m_gid = Request("gids")
        Dim us As String = Request("user")
        Dim ps As String = Request("pass")
        '--------------记住  Session("user") 密码的意思，直接跳过登录。
        If Len(us) = 0 Or Len(ps) = 0 Then
            us = Session("user")
            ps = Session("pass")
        End If
        ' Stays -1 when no credentials are present; only a value above 0 counts as signed in.
        Dim the_user_id As Integer = -1
        Dim mmap As New zenravo.inc_map(Context)
        ' Passed to GetUserID; the signed-in branch later reads userrow("user") and
        ' userrow("l_date").
        Dim userrow As Object = True
        If Len(us) > 0 And Len(ps) > 0 Then
            the_user_id = mmap.GetUserID(us, ps, userrow)
        End If
        If the_user_id > 0 Then
            Session("user") = us
            Session("pass") = ps

        End If
        lb_logout.Visible = False
        lb_login.Visible = True
        If the_user_id > 0 Then
            lb_logout.Visible = True
            lb_login.Visible = False
            Dim mydbconn As New inc_map_dbconn(Context)
            Dim cmd As New OleDbCommand
            ' The gid must be exactly column_len_gid characters long, and the WHERE clause also
            ' matches the user id, so only the caller's own rows can be deleted.
            If cm = "delete" And Len(m_gid) = inc_map_dbconn.column_len_gid Then
                ' This stays in force until the delete is done. Err.Description below reports a
                ' failed delete.
                On Error Resume Next
                cmd.CommandText = "DELETE FROM gpslist WHERE ( user=? ) AND gid=?;"
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New OleDbParameter("@P1", OleDbType.Integer))
                cmd.Parameters("@P1").Value = the_user_id
                cmd.Parameters.Add(New OleDbParameter("@P2", OleDbType.VarChar, inc_map_dbconn.column_len_gid))
                cmd.Parameters("@P2").Value = m_gid
                ' A count above 0 means success. If ExecuteCmd throws, the assignment is skipped
                ' and ndeleted keeps its default of 0, so the failure message shows
                ' Err.Description. When no row matched, that description is empty.
                Dim ndeleted As Integer = mydbconn.ExecuteCmd(cmd)
                If ndeleted > 0 Then
                    lb_info.Text = "删除完毕!"
                Else
                    lb_info.Text = "删除失败:" + Err.Description
                End If
                On Error GoTo 0
            End If
            ' Any other command value leaves both lists empty.
            If cm = "" Or cm = "login" Or cm = "showguiji" Or cm = "delete" Or cm = "showlocation" Then
                ' GROUP BY gives one row for each distinct gid.
                cmd.CommandText = "SELECT gid FROM gpslist WHERE ( user=?) GROUP BY gid;"
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New OleDbParameter("@P1", OleDbType.Integer))
                cmd.Parameters("@P1").Value = the_user_id
                Dim tb As DataRowCollection = Nothing
                Dim bfound As Boolean = False
                Dim html As String = "<div class=""tab_title"" onclick=""showtabpage(0);"">轨迹</div><div id=""c0"" class=""tab_content"">" + endl
                If mydbconn.GetRecords(cmd, tb) Then
                    For Each r As Object In tb
                        ' The gid is HTML-encoded where it appears as text or as the checkbox
                        ' value. It goes through JsAttr inside the onclick string literal.
                        html += "<input type=""checkbox"" name=""selgid"" value=""" & HtmlText(r("gid")) & """ /><a href=# onclick=""ShowGJ( '" & JsAttr(r("gid")) & "' );"""
                        html += ">" & HtmlText(r("gid")) & "</a><br />" & endl
                    Next
                    bfound = True
                End If
                html += endl
                html += "<input type=""button"" value=""删除"" onclick=""DelItem();""></div>" + endl
                lb_gids.Text = html
                ' bfound is False when GetRecords found no track; then the whole tab, including the
                ' delete button, is dropped.
                If bfound = False Then
                    lb_info.Text = "未找到此手机号的任何记录!"
                    lb_gids.Text = ""
                End If
                ' Selects the users whose shares rows point to this user, that is, rows whose "to"
                ' column equals the current id. The parameter's type is inferred from the Integer
                ' value.
                cmd.CommandText = "SELECT [users].user, [users].name, [users].l_date FROM shares,users WHERE shares.to=? and shares.from=users.id;"
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New OleDbParameter("@P1", the_user_id))
                Dim mydb As New inc_map_dbconn(Context)

                ' html starts again here. The user's own link always comes first, even when no
                ' shares are found.
                html = "<div class=""tab_title"" onclick=""showtabpage(1);"">位置</div><div id=""c1"" class=""tab_content"">" + endl
                html &= "<a href=""#"" onclick=""showlocation('" & JsAttr(userrow("user")) & "');"""
                html &= ">自己 " & HtmlText(userrow("l_date")) & "</a><br />" & endl
                If mydb.GetRecords(cmd, tb) = True Then
                    For Each r As Object In tb
                        html &= "<a href=""#"" onclick=""showlocation('" & JsAttr(r("user")) & "');"""
                        html &= ">" & HtmlText(r("user")) & " " & HtmlText(r("l_date")) & "</a><br />" & endl
                    Next
                End If
                html += "</div>"
                lb_locations.Text = html
                mydb.Close()
            End If
        Else
            ' A failed check gives an error message only for an explicit login. In every other
            ' case the page shows the logged-out state without a message.
            If cm = "login" Then
                lb_info.Text = "用户名、密码错误！"
            End If
        End If
    End Sub

    Private Shared Function HtmlText(ByVal v As Object) As String
        Return System.Web.HttpUtility.HtmlEncode(Convert.ToString(v))
    End Function

    Private Shared Function JsAttr(ByVal v As Object) As String
        ' The value is escaped for a JavaScript string first and then HTML-encoded, because the
        ' browser decodes the attribute before it runs the script.
        Return System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.JavaScriptStringEncode(Convert.ToString(v)))
    End Function

    Public Function get_InitMap()
        Dim js As String = ""
        js = "initlize();"
        Return js
    End Function
    ''' <summary>
    ''' Each array element is [y0, x0, time, speed, x, y, cumulative distance, course]. Time and
    ''' speed are written as 0,0 for points that are not sampled.
    ''' </summary>
    Public Function get_GPS_Pts()

        Dim i As Integer = 0
        Dim gjhtml As String = ""
        Dim dist As Double
        Dim dist_all As Double
        Dim old_d_dist As Double
        Dim tm1 As Date
        Dim tm2 As Date
        Dim max_speed As Double
        Dim ttm As TimeSpan
        If Not IsDBNull(m_tb) Then
            Dim old_x As Double = 0.0
            Dim old_y As Double = 0.0
            Dim row As Object
            Dim x As Double, y As Double, x0 As Double, y0 As Double
            dist_all = 0.0

            gjhtml += "var gps_pts_type = 2;" + endl
            gjhtml += "var gps_pts_n = " & m_tb.Rows.Count & ";" & endl
            gjhtml += "var gps_pts = new Array(" + endl
            Dim mmap As New inc_map(Context)
            For Each row In m_tb.Rows
                x = row("x")
                y = row("y")
                ' Parse takes y and x and gives x0 and y0. y0 is written first in each element.
                m_gpsparse.Parse(y, x, x0, y0)
                y0 = Math.Round(y0, 6)
                x0 = Math.Round(x0, 6)

                gjhtml += "[" & Math.Round(y0, 5) & "," & Math.Round(x0, 5)
                If i <> 0 Then
                    ' The first row has no previous point, so dist_all starts at 0.
                    dist = mmap.GetDistance(x, y, old_x, old_y)
                    dist_all += dist
                End If
                ' Time and speed are kept for the first and last rows and whenever the distance
                ' since the last kept point exceeds 1. For example, with a point kept at 0.4, a
                ' point at 1.2 (difference 0.8) is skipped and one at 1.5 (difference 1.1) is
                ' kept.
                If i = 0 Or dist_all - old_d_dist > 1 Or i = m_tb.Rows.Count - 1 Then

                    gjhtml += "," & mmap.TimeToDouble(row("wdate"))
                    gjhtml += "," & Math.Round(row("speed"), 2)
                    old_d_dist = dist_all
                Else

                    gjhtml += ",0,0"
                End If


                gjhtml += "," & Math.Round(x, 5) & "," & Math.Round(y, 5)
                gjhtml += "," & dist_all
                gjhtml += "," & Math.Round(row("course"), 1)
                If i = m_tb.Rows.Count - 1 Then
                    gjhtml += "]" + endl
                Else
                    gjhtml += "]," + endl
                End If

                old_x = x : old_y = y
                If (i = 0) Then tm1 = row("wdate")
                ' The duration is the last row's time minus the first row's.
                If i = m_tb.Rows.Count - 1 Then tm2 = CType(row("wdate"), DateTime)

                If max_speed < row("speed") Then max_speed = CType(row("speed"), Double)

                i += 1
            Next
            mmap = Nothing

            ' Hours are floored and the minutes are the remainder after whole hours. For example,
            ' 155 minutes gives TotalHours 2.58, shown as 2, and 155 mod 60 gives 35.
            ttm = New TimeSpan(tm2.Ticks - tm1.Ticks)
            lb_info.Text = "【" + HtmlText(m_gid) + "】" + "总距离：" + CType(dist_all, String) + " 千米；"
            lb_info.Text += "耗时：" + CType(Math.Floor(ttm.TotalHours), String) + "时"
            lb_info.Text += CType(Math.Floor(ttm.TotalMinutes Mod 60), String) + "分；"
            lb_info.Text += "最高速度：" + CType(Math.Round(max_speed, 1), String) + " km/h"
            gjhtml += ");" + endl
        End If
        Return gjhtml
    End Function

End Class
