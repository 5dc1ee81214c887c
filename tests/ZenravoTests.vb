Imports System.Collections.Generic
Imports System.Globalization
Imports Xunit

''' <summary>
''' End-to-end tests that drive the Zenravo site over HTTP through the shared Site helper and check
''' the replies and, in one case, the database. NewUser registers an account with password "pw", and
''' AddTrack uploads a track for it; each test threads those values into the index, map, share,
''' track and icon handlers. Pages that need a login only work after a login request on the same
''' Site object. Expected coordinates, times, distances and speeds follow from the fixed spacing
''' AddTrack uses, so changing that spacing changes the expected strings.
''' </summary>
Public Class ZenravoTests
    ''' <summary>Registers a new user (password "pw", a name shaped like a date) through mb_reg.aspx.</summary>
    Private Shared Function NewUser(ByVal s As Site) As String
        Dim u As String = Site.Unique("z")
        ' The date-shaped name comes back as the third field of share list lines, which is why
        ' SharesAreAddedListedAndDeleted matches 2024\.5\.6.
        Assert.Contains("账号注册成功!", s.Text("mb_reg.aspx?username=" & u & "&password=pw&name=2024.5.6"))
        Return u
    End Function

    ''' <summary>Uploads n track points through gpsadd.ashx, 0.005 degrees of latitude (0.557 km) and sec seconds apart.</summary>
    Private Shared Function AddTrack(ByVal s As Site, ByVal u As String, ByVal n As Integer, Optional ByVal sec As Integer = 600, Optional ByVal mobile As String = "") As String
        Dim gid As String = Site.Unique("")
        For i As Integer = 0 To n - 1
            ' InvariantCulture keeps the decimal point in x, so 39.905 is never sent as 39,905.
            ' With n=2 the points sit at latitude 39.9 and 39.905, speed 10 and 11, times
            ' 1700000000 and 1700000600.
            Assert.Equal("Success", s.Text(String.Format(CultureInfo.InvariantCulture,
                "gpsadd.ashx?type=2&user={0}&pass=pw&x={1}&y=116.4&speed={2}&course=90&gid={3}&mobile={4}&tm={5}",
                u, 39.9 + 0.005 * i, 10 + i, gid, mobile, 1700000000 + sec * i)))
        Next
        Return gid
    End Function

    Private Shared Function Tracks(ByVal s As Site, ByVal u As String) As String
        Return s.Text("mb_tracks.ashx?oper=oper_tracklist&user=" & u & "&pass=pw")
    End Function

    <Fact>
    Public Sub RegisterRefusesTakenName()
        Dim s = Site.Zenravo(), u = Site.Unique("z")
        Dim f As New Dictionary(Of String, String) From {{"username", u}, {"password", "pw"}, {"repassword", "pw"}, {"name", "N"}, {"submit", "注册"}}
        Assert.Contains("账号注册成功!", s.PostBack("mb_reg.aspx", f))
        ' The same form posted a second time must be refused, since the name now exists.
        Assert.Contains("用户名已存在!", s.PostBack("mb_reg.aspx", f))
        ' users.pass keeps a salted hash of the password (32 characters), never the password itself.
        Dim stored = CStr(Site.Db("001_zenravo/src/data/gpsinfo.mdb", "SELECT pass FROM users WHERE user=?", u))
        Assert.NotEqual("pw", stored)
        Assert.Equal(32, stored.Length)
    End Sub

    <Fact>
    Public Sub MobileLoginAnswersStatusLines()
        Dim s = Site.Zenravo(), u = Site.Unique("z")
        Assert.Contains("账号注册成功!", s.Text("mb_reg.aspx?username=" & u & "&password=13-13-13&name=N"))
        ' The handler answers 300 with no credentials, 301 for an unknown user and 200 for a valid
        ' login, here with a password containing hyphens.
        Assert.Contains("""status_code"" = ""300""", s.Text("mb_login.ashx"))
        Assert.Contains("""status_code"" = ""301""", s.Text("mb_login.ashx?user=nobody&pass=x"))
        Assert.Contains("""status_code"" = ""200""", s.Text("mb_login.ashx?user=" & u & "&pass=13-13-13"))
    End Sub

    <Fact>
    Public Sub IndexLogsInListsTracksAndLogsOut()
        Dim s = Site.Zenravo(), u = NewUser(s), gid = AddTrack(s, u, 2)
        ' A wrong password must not log in, and the page then shows the error text.
        Assert.Contains("用户名、密码错误！", s.Text("index.aspx", New Dictionary(Of String, String) From {{"command", "login"}, {"user", u}, {"pass", "x"}}))
        Dim page = s.Text("index.aspx", New Dictionary(Of String, String) From {{"command", "login"}, {"user", u}, {"pass", "pw"}})
        Assert.Contains("ShowGJ( '" & gid & "' )", page)
        Assert.Contains("showlocation('" & u & "')", page)
        ' The next request has no credentials, so the logout link shows that the login is held by
        ' the session on this Site.
        Assert.Contains("command=logout", s.Text("index.aspx"))
        Assert.Contains("name=""pass""", s.Text("index.aspx?command=logout"))
        ' After logout the track id must no longer appear, so the track list shows only while
        ' logged in.
        Assert.DoesNotContain(gid, s.Text("index.aspx"))
    End Sub

    <Fact>
    Public Sub IndexDeletesOwnTrackByFullGid()
        Dim s = Site.Zenravo(), other = NewUser(s), theirs = AddTrack(s, other, 1), u = NewUser(s), gid = AddTrack(s, u, 1), kept = AddTrack(s, u, 1)
        s.Text("index.aspx?user=" & u & "&pass=pw")
        ' Deleting requires the exact gid: a gid missing its first character deletes nothing, and
        ' the track is still listed.
        Assert.Contains(gid, s.Text("index.aspx?command=delete&gids=" & gid.Substring(1)))
        ' Another user's track cannot be deleted, and Tracks confirms it survives.
        Assert.Contains("删除失败:", s.Text("index.aspx?command=delete&gids=" & theirs))
        Dim page = s.Text("index.aspx?command=delete&gids=" & gid)
        Assert.Contains("删除完毕!", page)
        Assert.DoesNotContain("value=""" & gid, page)
        Assert.Contains("value=""" & kept, page)
        Assert.Contains(theirs, Tracks(s, other))
    End Sub

    <Fact>
    Public Sub MapShowsTrackOnlyWithinSession()
        Dim s = Site.Zenravo(), u = NewUser(s), gid = AddTrack(s, u, 2)
        ' Without a login the map refuses the track; the same request succeeds after index.aspx
        ' logs in.
        Assert.Contains("登录超时！", s.Text("map.aspx?command=showguiji&gids=" & gid))
        s.Text("index.aspx?user=" & u & "&pass=pw")
        Dim page = s.Text("map.aspx?command=showguiji&gids=" & gid)
        ' The second point carries time 1700000600 in milliseconds, speed 11 and the running
        ' distance 0.557 km. The summary shows 600 s as 0时10分 and the top speed as 11.
        Assert.Contains("[39.905,116.4,1700000600000,11,39.905,116.4,0.557,90]", page)
        Assert.Contains("【" & gid & "】总距离：0.557 千米；耗时：0时10分；最高速度：11 km/h", page)
        Assert.Contains("initlize();", page)
    End Sub

    <Fact>
    Public Sub MapShowsLastPosition()
        Dim s = Site.Zenravo(), u = NewUser(s), other = NewUser(s)
        s.Text("gpsadd.ashx?type=1&user=" & u & "&pass=pw&x=31.2&y=121.5&speed=3&course=180&tm=1700000000")
        s.Text("index.aspx?user=" & other & "&pass=pw")
        ' The logged-in user can view the other user's last position. Times are in milliseconds,
        ' and the distance field is 0 for a single position.
        Assert.Contains("[31.2,121.5,1700000000000,3,31.2,121.5,0,180]);", s.Text("map.aspx?command=showlocation&location=" & u))
        Assert.Contains("无此用户的位置信息!", s.Text("map.aspx?command=showlocation&location=" & other))
        ' A second type=1 upload replaces the stored position, so the map shows only the newest
        ' coordinates.
        s.Text("gpsadd.ashx?type=1&user=" & u & "&pass=pw&x=54.86&y=100&speed=3&course=180&tm=1700000000")
        Assert.Contains("[54.86,100,1700000000000,3,54.86,100,0,180]);", s.Text("map.aspx?command=showlocation&location=" & u))
    End Sub

    <Fact>
    Public Sub GpsAddKeepsPositionAndTrackPoints()
        Dim s = Site.Zenravo(), u = NewUser(s), gid = "2023-11-1412"
        Dim q = "gpsadd.ashx?user=" & u & "&pass=pw&x=31.2&y=121.5&speed=3&course=0&tm=1700000000&type="
        ' A type=1 upload stores only the current position, visible in the share data, and adds no
        ' track, so the track list stays [nodata].
        Assert.Equal("Success", s.Text(q & "1&gid=" & gid))
        Assert.StartsWith(u & "|31.2|121.5|", s.Text("mb_getshare.ashx?oper=oper_sharelistdata&user=" & u & "&pass=pw"))
        Assert.Contains("[nodata]", Tracks(s, u))
        ' A type=2 point with a shortened gid does not make a track appear in the list; only the
        ' full gid does.
        s.Text(q & "2&gid=" & gid.Substring(1))
        Assert.Contains("[nodata]", Tracks(s, u))
        s.Text(q & "2&gid=" & gid)
        Assert.Contains(gid, Tracks(s, u))
    End Sub

    <Fact>
    Public Sub GetPtsListsPointsOfPhoneTrack()
        Dim s = Site.Zenravo(), m = Site.Unique("1"), gid = AddTrack(s, NewUser(s), 2, mobile:=m)
        ' Points come back as lat,lon lines ending in a carriage return, in upload order, and only
        ' for the matching phone number. Any other number gives an empty reply.
        Assert.Equal("39.9,116.4" & vbCr & "39.905,116.4" & vbCr, s.Text("getpts.ashx?mobile=" & m & "&gid=" & gid))
        Assert.Equal("", s.Text("getpts.ashx?mobile=123456&gid=" & gid))
    End Sub

    <Fact>
    Public Sub GpsIcoDrawsMarkers()
        Dim s = Site.Zenravo()
        Dim r = s.Send("gpsico.ashx?type=course&course=90")
        Assert.Equal("image/png", r.Content.Headers.ContentType.MediaType)
        Dim course = r.Content.ReadAsByteArrayAsync().Result
        ' Course 90 draws a different image from -1. A non-numeric course such as "north" gives
        ' exactly the same bytes as -1.
        Assert.NotEqual(course, s.Send("gpsico.ashx?type=course&course=-1").Content.ReadAsByteArrayAsync().Result)
        Assert.Equal(s.Send("gpsico.ashx?type=course&course=-1").Content.ReadAsByteArrayAsync().Result, s.Send("gpsico.ashx?type=course&course=north").Content.ReadAsByteArrayAsync().Result)
        Dim ico = s.Send("gpsico.ashx?txt=12&speed=35&tm=2023-11-14%2022:13:20").Content.ReadAsByteArrayAsync().Result
        ' A marker with text, speed and time must differ from one with empty text.
        Assert.NotEqual(ico, s.Send("gpsico.ashx?txt=").Content.ReadAsByteArrayAsync().Result)
    End Sub

    <Fact>
    Public Sub SharesAreAddedListedAndDeleted()
        Dim s = Site.Zenravo(), a = NewUser(s), b = NewUser(s)
        Dim q = "mb_getshare.ashx?user=" & a & "&pass=pw&oper="
        s.Text("gpsadd.ashx?type=1&user=" & a & "&pass=pw&x=31.2&y=121.5&speed=3&course=0")
        Dim added = s.Text(q & "oper_addashare&target=" & b)
        ' The add reply is Success, then the new share line id|user|name. The numeric id is what
        ' oper_delashare takes as its target.
        Assert.Matches("^Success\r\n\d+\|" & b & "\|2024\.5\.6$", added)
        Assert.Matches("^\d+\|" & b & "\|2024\.5\.6\r\n$", s.Text(q & "oper_sharelist"))
        ' Sharing makes a's position appear in b's share data, after the first line.
        Assert.Contains(vbCrLf & a & "|31.2|121.5|", s.Text("mb_getshare.ashx?oper=oper_sharelistdata&user=" & b & "&pass=pw"))
        Dim bid = s.Text(q & "oper_sharelist").Split("|"c)(0)
        Assert.Equal("Success", s.Text(q & "oper_delashare&target=" & bid))
        ' Deleting the same share id twice succeeds once and then returns Error.
        Assert.Equal("Error", s.Text(q & "oper_delashare&target=" & bid))
        Assert.Equal("", s.Text(q & "oper_sharelist"))
        Assert.Contains("""status_code"" = ""300""", s.Text("mb_getshare.ashx?oper=oper_sharelist"))
    End Sub

    <Fact>
    Public Sub TracksHandlerListsFetchesAndDeletes()
        Dim s = Site.Zenravo(), u = NewUser(s), gid = AddTrack(s, u, 2)
        Dim q = "mb_tracks.ashx?user=" & u & "&pass=pw&target=" & gid & "&oper="
        Assert.Equal(gid & vbCrLf, Tracks(s, u))
        ' Each point line has lat|lon|lat|lon|speed|ms time|distance; the second shows 0.557
        ' rounded to 0.56. The last line holds total km, top speed and h:m:s.
        Assert.Equal("39.9|116.4|39.9|116.4|10|1700000000000|0" & vbCrLf & "39.905|116.4|39.905|116.4|11|1700000600000|0.56" & vbCrLf & "0.557|11|0:10:0", s.Text(q & "oper_getatrack"))
        Assert.Equal("Success", s.Text(q & "oper_delatrack"))
        ' A second delete of the same track fails, and the list falls back to [nodata].
        Assert.Equal("Delete failed!", s.Text(q & "oper_delatrack"))
        Assert.Equal("[nodata]" & vbCrLf, Tracks(s, u))
        Assert.Contains("""status_code"" = ""300""", s.Text("mb_tracks.ashx?oper=oper_tracklist"))
    End Sub

    <Fact>
    Public Sub MobilePageListsPhones()
        Dim s = Site.Zenravo(), m = Site.Unique("1")
        AddTrack(s, NewUser(s), 1, mobile:=m)
        Assert.Contains(m & "<br />", s.Text("mobile.aspx"))
    End Sub

    ' Totals run from the first to the last point; time and speed are written at the ends and once 1 km has built up.
    <Fact>
    Public Sub TrackTotalsAndOneKmMarks()
        ' Five points 1875 s apart span 4×1875 = 7500 s = 2:5:0 and 4×0.557 = 2.228 km, with top
        ' speed 14.
        Dim s = Site.Zenravo(), u = NewUser(s), gid = AddTrack(s, u, 5, 1875)
        Dim lines = s.Text("mb_tracks.ashx?oper=oper_getatrack&user=" & u & "&pass=pw&target=" & gid).Split({vbCrLf}, StringSplitOptions.None)
        ' Points 0 and 4 are the ends, and point 2 is where 1.114 km passes 1 km; those keep seven
        ' fields. Points 1 and 3 drop time and speed.
        Assert.Equal({7, 4, 7, 4, 7}, Array.ConvertAll(lines.Take(5).ToArray(), Function(l) l.Split("|"c).Length))
        Assert.Equal("2.228|14|2:5:0", lines(5))
        s.Text("index.aspx?user=" & u & "&pass=pw")
        Dim page = s.Text("map.aspx?command=showguiji&gids=" & gid)
        ' On the map an unmarked point shows time 0 and speed 0. The marked point at 39.91 has
        ' time 1700000000+2×1875 = 1700003750 s.
        Assert.Contains("[39.905,116.4,0,0,39.905,116.4,0.557,90]", page)
        Assert.Contains("[39.91,116.4,1700003750000,12,39.91,116.4,1.114,90]", page)
        Assert.Contains("耗时：2时5分；最高速度：14 km/h", page)
    End Sub

    ' A user sees only the positions of users who share with them; nobody shares with themself or twice.
    <Fact>
    Public Sub SharesShowOnlyUsersWhoShare()
        Dim s = Site.Zenravo(), a = NewUser(s), b = NewUser(s), c = NewUser(s)
        Dim q = "mb_getshare.ashx?user=" & a & "&pass=pw&oper=oper_addashare&target="
        Assert.StartsWith("Success", s.Text(q & b))
        ' Sharing again with the same target returns Exists; the user's own name or an unknown
        ' name returns NoneUser.
        Assert.Equal("Exists", s.Text(q & b))
        Assert.Equal("NoneUser", s.Text(q & a))
        Assert.Equal("NoneUser", s.Text(q & Site.Unique("z")))
        Dim data = "mb_getshare.ashx?oper=oper_sharelistdata&pass=pw&target=" & a & "&user="
        ' A's position reaches b, who was shared with, but not c, and the target parameter does
        ' not change this.
        Assert.Contains(vbCrLf & a & "|", s.Text(data & b))
        Assert.DoesNotContain(vbCrLf & a & "|", s.Text(data & c))
        ' Sharing is one-way: a does not receive b's position.
        Assert.DoesNotContain(vbCrLf & b & "|", s.Text("mb_getshare.ashx?oper=oper_sharelistdata&pass=pw&user=" & a))
        s.Text("index.aspx?user=" & b & "&pass=pw")
        Assert.Contains("showlocation('" & a & "')", s.Text("index.aspx"))
        s.Text("index.aspx?user=" & a & "&pass=pw")
        Assert.DoesNotContain("showlocation('" & b & "')", s.Text("index.aspx"))
    End Sub

    ' Each request reads the Mars2Wgs grid on its own, so many at once all get their positions.
    <Fact>
    Public Sub GridServesRequestsAtOnce()
        Dim s = Site.Zenravo(), u = NewUser(s), http As New Net.Http.HttpClient
        s.Text("gpsadd.ashx?type=1&user=" & u & "&pass=pw&x=31.2&y=121.5&speed=3&course=0")
        ' The raised per-host limit lets all 12 requests open connections together instead of
        ' queueing behind the default limit.
        Net.ServicePointManager.DefaultConnectionLimit = 16
        Dim q = s.BaseUrl & "mb_getshare.ashx?oper=oper_sharelistdata&user=" & u & "&pass=pw"
        ' Every one of the concurrent replies must still start with the user's position.
        For Each t In Task.WhenAll(Enumerable.Range(0, 12).Select(Function(i) http.GetStringAsync(q))).Result
            Assert.StartsWith(u & "|31.2|121.5|", t)
        Next
    End Sub
End Class
