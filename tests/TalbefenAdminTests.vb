Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>002_talbefen's administration lists and editors, on customers made through admin/inc_manage.aspx.</summary>
<Collection("talbefen")>
Public Class TalbefenAdminTests
    ''' <summary>A new customer of the product with two machine codes; returns its name.</summary>
    Private Shared Function NewCustomer(ByVal a As Site, ByVal softid As Integer) As String
        Dim name = Site.Unique("a")
        Post(a, "admin/inc_manage.aspx", a.Text("admin/inc_manage.aspx"), "softid", CStr(softid), "ver", "2", "username", name, "email", "c@example.com", "bt_order", "注册")
        Return name
    End Function

    ''' <summary>Posts a page's form back: its hidden and text fields as the page holds them, then the given ones.</summary>
    Private Shared Function Post(ByVal s As Site, ByVal path As String, ByVal page As String, ParamArray kv() As String) As String
        Dim f As New Dictionary(Of String, String)
        For Each tag As Match In Regex.Matches(page, "<input [^>]*>")
            Dim t = tag.Value
            Dim attr = Function(n As String) WebUtility.HtmlDecode(Regex.Match(t, " " & n & "=""([^""]*)""").Groups(1).Value)
            If attr("type") = "hidden" OrElse attr("type") = "text" Then f(attr("name")) = attr("value")
        Next
        For Each kv2 In Site.Form(kv)
            f(kv2.Key) = kv2.Value
        Next
        Return s.Text(path, f)
    End Function

    ''' <summary>The customer's row in v_users: its id and its detail button.</summary>
    Private Shared Function UserRow(ByVal page As String, ByVal name As String) As Match
        Return Regex.Match(page, "value=""(\d+)"" /></td><td>[^<]*</td><td>(?:<span[^>]*>)?" & name & "(?:</span>)?</td>.*?name=""(GridView1\$ctl\d+\$bt_detail)""", RegexOptions.Singleline)
    End Function

    ''' <summary>
    ''' Loads the customer list fresh and clicks the customer's detail button, sending the button's
    ''' name with its caption as value; the returned page holds one showpcids(1,N) link per
    ''' machine-code row.
    ''' </summary>
    Private Shared Function Detail(ByVal a As Site, ByVal name As String) As String
        Dim page = a.Text("admin/v_users.aspx?usertype=1")
        Return Post(a, "admin/v_users.aspx?usertype=1", page, UserRow(page, name).Groups(2).Value, "详细")
    End Function

    <Fact>
    Public Sub UsersListShowsDetailAndDeletesSelected()
        ' NewCustomer asks for version 2, which gives two machine-code rows, so the detail page
        ' must show exactly two showpcids links.
        Dim a = Site.TalbefenAdmin(), name = NewCustomer(a, 1)
        Assert.Equal(2, Regex.Matches(Detail(a, name), "showpcids\(1,\d+\)").Count)
        Dim page = a.Text("admin/v_users.aspx?usertype=1")
        ' Ticks only this customer's id in selid and presses delete-selected; the page must report
        ' one customer and its two machine-code rows removed, and the row must be gone.
        Dim done = Post(a, "admin/v_users.aspx?usertype=1", page, "selid", UserRow(page, name).Groups(1).Value, "bt_delsel", "删除所选")
        Assert.Contains("共删除1条记录。<br />共删除2条机器码记录。", done)
        Assert.False(UserRow(done, name).Success)
    End Sub

    <Fact>
    Public Sub UserEditFindsUpdatesAndRenames()
        Dim a = Site.TalbefenAdmin(), name = NewCustomer(a, 1)
        ' Finds the customer through the editor's query form; the found page shows the record's id
        ' in an "id" table row, which then addresses the editor directly.
        Dim found = a.PostBack("admin/v_users_edit.aspx", New Dictionary(Of String, String) From {{"q_soft_id", "1"}, {"q_reg_name", name}, {"bt_query", "查找"}})
        Dim path = "admin/v_users_edit.aspx?usertype=1&id=" & Regex.Match(found, "<td>id</td><td>(\d+)</td>").Groups(1).Value
        ' ctl01 and ctl02 are the DetailsView's generated names for the name and second text
        ' field; the serial count goes from 2 to 3 in the same post.
        Post(a, path, a.Text(path), "m_detailsview$ctl01", name & "r", "m_detailsview$ctl02", "Zhang", "m_detailsview$o_reg_serial_num", "3", "m_detailsview$bt_update", "更新")
        Dim page = a.Text(path)
        Assert.Contains("value=""" & name & "r"" name=""m_detailsview$ctl01""", page)
        Assert.Contains("value=""Zhang"" name=""m_detailsview$ctl02""", page)
        Assert.Contains("value=""3"" name=""m_detailsview$o_reg_serial_num""", page)
        ' The machine codes follow the new name, and a third one is added for the third computer.
        Assert.Equal(3, Regex.Matches(Detail(a, name & "r"), "showpcids\(1,\d+\)").Count)
    End Sub

    <Fact>
    Public Sub UserEditKeepsNameOnTakenRenameAndShowsStopped()
        ' Two fresh customers, so renaming the first to the second's name collides with an
        ' existing record.
        Dim a = Site.TalbefenAdmin(), name = NewCustomer(a, 1), other = NewCustomer(a, 1)
        Dim path = "admin/v_users_edit.aspx?usertype=1&id=" & UserRow(a.Text("admin/v_users.aspx?usertype=1"), name).Groups(1).Value
        ' The rename and the state change go in one post; the next two asserts expect neither to
        ' be stored, so a taken name rejects the whole update.
        Post(a, path, a.Text(path), "m_detailsview$ctl01", other, "m_detailsview$o_state", "1", "m_detailsview$bt_update", "更新")
        Assert.Contains("value=""" & name & """ name=""m_detailsview$ctl01""", a.Text(path))
        Assert.Contains("value=""0"" name=""m_detailsview$o_state""", a.Text(path))
        ' State 1 on its own is kept, and the list then draws the name in a red bold span, which
        ' UserRow's optional span group also accepts.
        Post(a, path, a.Text(path), "m_detailsview$o_state", "1", "m_detailsview$bt_update", "更新")
        Assert.Contains("<span style=""color:red;font-weight:bold;"">" & name & "</span>", a.Text("admin/v_users.aspx?usertype=1"))
        ' An empty o_pcidtype still returns the editor with that field, rather than some other
        ' page.
        Assert.Contains("name=""m_detailsview$o_pcidtype""", Post(a, path, a.Text(path), "m_detailsview$o_pcidtype", "", "m_detailsview$bt_update", "更新"))
        ' A name no customer has (the new name plus "x") makes the query page report that nothing
        ' was found.
        Assert.Contains(">未找到<", a.Text("admin/v_users_edit.aspx?q_soft_id=1&q_reg_name=" & name & "x"))
    End Sub

    <Fact>
    Public Sub OrderListShowsLastWeeksIncomeStatementFor10141()
        Dim page = Site.TalbefenAdmin().Text("admin/v_orderlist.aspx?id=10141")
        ' DayOfWeek counts Sunday as 0, so di is Monday 0 (turned into 7 below), Tuesday 1 through
        ' Saturday 5, and Sunday -1.
        Dim di = CInt(Date.Today.DayOfWeek) - 1
        If di = 0 Then di = 7
        ' Start is always a Wednesday: on a Wednesday di is 2 and start is 14 days back; on a
        ' Monday di is 7 and start is 19 days back; on a Sunday di is -1 and start is 11 days
        ' back.
        Dim start = Date.Today.AddDays(-14 - (di - 2))
        Assert.Contains("结算日期：" & Site.ShortDate(start) & " 到 " & Site.ShortDate(start.AddDays(6)), page)
        ' An order list for id 777 shows no settlement period at all.
        Assert.DoesNotContain("结算日期", Site.TalbefenAdmin().Text("admin/v_orderlist.aspx?id=777"))
    End Sub

    ''' <summary>Each list's delete button with a selid of no record.</summary>
    Private Shared Function DeleteNone(ByVal page As String, Optional ByVal selid As String = "2147483647") As String
        ' Each call logs in a new administrator, fetches the list and posts its own form back with
        ' only selid and the delete button changed.
        Dim a = Site.TalbefenAdmin()
        Return Post(a, "admin/" & page, a.Text("admin/" & page), "selid", selid, "bt_delsel", "删除所选")
    End Function

    <Fact>
    Public Sub OrderListDeletesSelected()
        Assert.Contains("执行删除操作，共删除0条记录。", DeleteNone("v_orderlist.aspx?id=10141"))
    End Sub

    <Fact>
    Public Sub RemittanceListDeletesSelected()
        Assert.Contains("执行删除操作，共删除0条记录。", DeleteNone("v_regmoney.aspx"))
    End Sub

    <Fact>
    Public Sub LogListDeletesSelected()
        Assert.Contains("执行删除操作，共删除0条记录。", DeleteNone("v_logs.aspx"))
    End Sub

    <Fact>
    Public Sub InvoiceListDeletesSelected()
        Assert.Contains("执行删除操作，共删除0条记录。", DeleteNone("v_fpinfo.aspx"))
    End Sub

    <Fact>
    Public Sub SelidListsKeepOnlyIntegers()
        Dim a = Site.TalbefenAdmin(), name = NewCustomer(a, 1)
        Dim page = a.Text("admin/v_users.aspx?usertype=1")
        ' Adding ",x" to a real customer id makes the list refuse the whole delete: the row stays
        ' and no delete message appears.
        Dim kept = Post(a, "admin/v_users.aspx?usertype=1", page, "selid", UserRow(page, name).Groups(1).Value & ",x", "bt_delsel", "删除所选")
        Assert.True(UserRow(kept, name).Success)
        Assert.DoesNotContain("执行删除操作", kept)
        Assert.DoesNotContain("执行删除操作", DeleteNone("v_regmoney.aspx", "1,x"))
        ' The order list behaves differently: with "2147483647,x" it still reports a delete of
        ' zero records.
        Assert.Contains("共删除0条记录", DeleteNone("v_orderlist.aspx?id=10141", "2147483647,x"))
        Assert.DoesNotContain("执行删除操作", DeleteNone("v_logs.aspx", "x"))
        Assert.DoesNotContain("执行删除操作", DeleteNone("v_fpinfo.aspx", "x"))
    End Sub

    <Fact>
    Public Sub PcidRowEdits()
        Dim a = Site.TalbefenAdmin(), name = NewCustomer(a, 1)
        ' The record id of the first machine-code row is read from its showpcids(1,N) link on the
        ' detail page.
        Dim path = "admin/v_pcids.aspx?usertype=1&id=" & Regex.Match(Detail(a, name), "showpcids\(1,(\d+)\)").Groups(1).Value
        Post(a, path, a.Text(path), "DetailsView1$ctl01", "10.20.30", "DetailsView1$ctl03", "2027-6-30", "DetailsView1$ctl05", "office", "DetailsView1$bt_update", "更新")
        Dim page = a.Text(path)
        Assert.Contains("<td>" & name & "</td>", page)
        Assert.Contains("value=""10.20.30"" name=""DetailsView1$ctl01""", page)
        ' A date posted as 2027-6-30 comes back written as year/month/day followed by 0:00:00.
        Assert.Contains("value=""2027/6/30 0:00:00"" name=""DetailsView1$ctl03""", page)
        Assert.Contains("value=""office"" name=""DetailsView1$ctl05""", page)
    End Sub

    <Fact>
    Public Sub DownloadListAddsEditsAndDeletesEntries()
        Dim a = Site.TalbefenAdmin(), path = "admin/v_download.aspx?softid=6"
        ' Adds today's download entry for product 6; the new row shows product reg_supmaila, today
        ' at midnight and download number 000000.
        Dim page = Post(a, path, a.Text(path), "bt_insertfile", "添加今日下载")
        Dim id = Regex.Match(page, "<td>(\d+)</td><td>reg_supmaila</td><td>" & Site.ShortDate(Date.Today) & " 0:00:00</td><td>000000</td>").Groups(1).Value
        Assert.NotEqual("", id)
        ' The inner post raises the GridView's Edit command for row 0, relying on the new entry
        ' being the first row; the outer post fires that row's update link with 3.1.2 in its
        ' version box.
        page = Post(a, path, Post(a, path, page, "__EVENTTARGET", "GridView1", "__EVENTARGUMENT", "Edit$0"), "__EVENTTARGET", "GridView1$ctl02$ctl04", "GridView1$ctl02$ctl03", "3.1.2")
        Assert.Contains("<td>" & id & "</td><td>reg_supmaila</td><td>" & Site.ShortDate(Date.Today) & " 0:00:00</td><td>000000</td><td>3.1.2</td>", page)
        ' Delete$0 on the same row must remove the entry whose id was read above.
        Assert.DoesNotContain("<td>" & id & "</td>", Post(a, path, page, "__EVENTTARGET", "GridView1", "__EVENTARGUMENT", "Delete$0"))
    End Sub

    <Fact>
    Public Sub RandFileAsksTheVendorForADownloadNumber()
        Dim a = Site.TalbefenAdmin(), path = "admin/v_download.aspx?softid=6"
        Dim page = Post(a, path, a.Text(path), "bt_insertfile", "添加今日下载")
        ' The row's bt_rand button goes to the rand_downid handler, which echoes the soft and
        ' softdate it gets and adds six random digits, so m_info shows reg_supmaila, today's date
        ' and a six-digit number.
        Assert.Matches("m_info"">reg_supmaila " & Site.ShortDate(Date.Today) & " \d{6}<", Post(a, path, page, "GridView1$ctl02$bt_rand", "随机"))
    End Sub

    <Fact>
    Public Sub DbFileListsFilesAndShrinks()
        Dim a = Site.TalbefenAdmin()
        Dim page = a.Text("admin/v_dbfile.aspx")
        Assert.Contains("talbefen.db</td>", page)
        ' After the shrink button, m_info lists each file's name, fileid and filename fields run
        ' together.
        Assert.Contains("m_info"">name:'talbefenfileid:'1filename:'", Post(a, "admin/v_dbfile.aspx", page, "bt_refresh", "收缩数据库"))
    End Sub

    <Fact>
    Public Sub ComponentPageFindsTheMailComponent()
        Assert.Contains("Jmail.Message 创建成功", Site.TalbefenAdmin().Text("admin/v_component.aspx"))
    End Sub

    <Fact>
    Public Sub ServerEnvironmentPageShows()
        ' This page is read without any login, and it is not in the list of pages that redirect to
        ' login below.
        Assert.Contains("运行库：", Site.Talbefen().Text("admin/v_srv_envs.aspx"))
    End Sub

    <Fact>
    Public Sub TestHandlerSaysHelloAndMailsSupport()
        ' Counts mail files in /tmp/talbefen-mail that name the support address, or 0 while the
        ' folder does not exist yet.
        Dim count = Function() If(Directory.Exists("/tmp/talbefen-mail"), Directory.GetFiles("/tmp/talbefen-mail").Count(Function(f) File.ReadAllText(f).Contains("support@company.example")), 0)
        Dim before = count()
        Assert.Equal("Hello World!", Site.Talbefen().Text("admin/test.ashx"))
        ' Each call of the test handler must write exactly one more such mail.
        Assert.Equal(before + 1, count())
    End Sub

    <Fact>
    Public Sub AdminPagesSendVisitorsToLogin()
        For Each p In {"v_users.aspx?usertype=1", "v_users_edit.aspx", "v_orderlist.aspx", "v_regmoney.aspx", "v_logs.aspx", "v_fpinfo.aspx", "v_pcids.aspx?usertype=1&id=1", "v_download.aspx", "v_dbfile.aspx", "v_component.aspx"}
            ' A fresh visitor with no cookies; Site turns off auto-redirect, so the 302 and its
            ' Location header are seen as they are sent.
            Dim r = Site.Talbefen().Send("admin/" & p)
            Assert.Equal(HttpStatusCode.Found, r.StatusCode)
            Assert.Equal("/admin/login.aspx", r.Headers.Location.OriginalString)
        Next
    End Sub
End Class
