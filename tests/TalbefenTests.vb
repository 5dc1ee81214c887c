Imports System.Collections.Generic
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Shares the xUnit collection with TalbefenAdminTests, so tests of both classes run one at a time
''' against the same site and database.
''' </summary>
<Collection("talbefen")>
Public Class TalbefenTests
    Private Shared Function Md5(ByVal text As String) As String
        ' BitConverter writes bytes as dash-separated uppercase pairs; dropping the dashes leaves
        ' 32 uppercase hex digits of the UTF-8 bytes.
        Return BitConverter.ToString(System.Security.Cryptography.MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "")
    End Function

    ''' <summary>Registers a customer through admin/inc_manage.aspx; returns its name and registration code as the page shows them.</summary>
    Private Shared Function NewCustomer(ByVal softid As Integer, Optional ByVal ver As Integer = 2, Optional ByVal prefix As String = "t") As String()
        ' A new administrator session per call; Unique adds a time stamp and a random number, so
        ' each run gets a new name.
        Dim page = Site.TalbefenAdmin().PostBack("admin/inc_manage.aspx", Site.Form("softid", CStr(softid), "ver", CStr(ver), "username", Site.Unique(prefix),
            "email", "c@example.com", "mobile", "", "othermsg", "", "bt_order", "注册"))
        Assert.DoesNotContain("无法获取用户信息", page)
        ' Element 0 is the name and element 1 the registration code, each read from the result
        ' page; a field that is not there comes back as an empty string.
        Return New String() {Regex.Match(page, "用户名：(\w+)<").Groups(1).Value, Regex.Match(page, "注册码：(\w+)<").Groups(1).Value}
    End Function

    ''' <summary>A customer's visitor, logged in the way the client program does (softlogin, md5 of the code).</summary>
    Private Shared Function Customer(ByVal c() As String, ByVal softid As Integer) As Site
        Dim s = Site.Talbefen()
        Assert.Contains("登录成功", SoftLogin(s, c(0), c(1), softid))
        Return s
    End Function

    Private Shared Function SoftLogin(ByVal s As Site, ByVal name As String, ByVal code As String, ByVal softid As Integer) As String
        ' The client's login sends the MD5 of the code, not the code; values go into the query
        ' unescaped, as the names used here contain only letters and digits.
        Return s.Text("users_net/login.aspx?softlogin=true&reg_name=" & name & "&reg_code=" & Md5(code) & "&softid=" & softid)
    End Function

    ''' <summary>
    ''' The key a client program sends, laid out as softauth1's ExtractInfo reads it: 16 chars of its own key,
    ''' md5(code + own key), the machine code's digits (count, offset, then each digit plus the offset, one
    ''' char apart), the program date and the product id, each as hex plus an offset.
    ''' </summary>
    Private Shared Function Key(ByVal code As String, ByVal serial As String, ByVal softid As Integer, Optional ByVal progdate As Date = Nothing) As String
        ' Nothing compares equal to the default Date, so leaving progdate out means today.
        If progdate = Nothing Then progdate = Date.Today
        ' The offset digit 3 follows the serial length in one hex digit; for serial 5150 the key
        ' so far is 16 + 32 + 2 = 50 chars.
        Dim own = "abcdefgh12345678", k = own & Md5(code & own) & Hex(serial.Length) & "3"
        For Each d As Char In serial
            ' Each digit becomes one hex char of digit + 3 and a filler 0, so 5150 adds 80408030
            ' and 4711 adds 70A04040, giving 58 chars.
            k &= Hex(Val(d) + 3) & "0"
        Next
        ' Zeros up to char 80, then 0010 and the program date's OLE serial number plus 16 as six
        ' lowercase hex digits, ending at char 90.
        k = k.PadRight(80, "0"c) & "0010" & (CInt(progdate.ToOADate()) + 16).ToString("x6")
        ' Zeros up to char 95, then 0500 and softid + 5 as two hex digits (product 1 gives 06),
        ' ending at char 101; the whole key is padded to 120 chars.
        k = k.PadRight(95, "0"c) & "0500" & (softid + 5).ToString("x2")
        Return k.PadRight(120, "0"c)
    End Function

    Private Shared Function Auth(ByVal name As String, ByVal k As String) As String
        ' Sent from a fresh visitor: the handler judges only the name and key, with no customer
        ' session.
        Return Site.Talbefen().Text("users_net/softauth1.ashx?username=" & name & "&key=" & k)
    End Function

    Private Shared Function Location(ByVal r As Net.Http.HttpResponseMessage) As String
        ' The sites redirect with a path relative to the host, which OriginalString keeps as sent.
        Return r.Headers.Location.OriginalString
    End Function

    ''' <summary>The listid values of a customer's machine-code rows, as serial.aspx writes one form each.</summary>
    Private Shared Function ListIds(ByVal s As Site) As List(Of String)
        ' serial.aspx writes the listid attribute name without quotes, which this pattern expects;
        ' the ids come in page order.
        Return Regex.Matches(s.Text("users_net/serial.aspx"), "name=listid value=""(\d+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    Private Shared Function SavePcid(ByVal s As Site, ByVal listid As String, ByVal pcid As String, Optional ByVal remark As String = "r") As String
        Return s.Text("users_net/serial_save.aspx", Site.Form("listid", listid, "pcid", pcid, "remark", remark))
    End Function

    ''' <summary>
    ''' Finds a customer in admin/v_users_edit.aspx and posts its edit form back with every field it shows,
    ''' the given ones (by name or title) changed.
    ''' </summary>
    Private Shared Sub EditCustomer(ByVal softid As Integer, ByVal name As String, ParamArray kv() As String)
        ' f starts with the product and the update button; every text or hidden field of the found
        ' page is then added.
        Dim a = Site.TalbefenAdmin(), change = Site.Form(kv), f = Site.Form("q_soft_id", CStr(softid), "m_detailsview$bt_update", "更新")
        Dim page = a.PostBack("admin/v_users_edit.aspx", Site.Form("q_soft_id", CStr(softid), "q_reg_name", name, "bt_query", "查找"))
        For Each m As Match In Regex.Matches(page, "<input type=""(?:text|hidden)""[^>]*>")
            Dim at = Function(n As String) WebUtility.HtmlDecode(Regex.Match(m.Value, " " & n & "=""([^""]*)""").Groups(1).Value)
            ' A field's title picks its new value first, then its name, else it keeps the page's
            ' value; so tests can name fields by their label (such as the remark or expiry title)
            ' or by control name.
            f(at("name")) = If(change.ContainsKey(at("title")), change(at("title")), If(change.ContainsKey(at("name")), change(at("name")), at("value")))
        Next
        ' Posts to the editor's bare path; the found page's hidden fields carry the selected
        ' record.
        a.Text("admin/v_users_edit.aspx", f)
    End Sub

    <Fact>
    Public Sub LoginFormAsksForTheExtraCodeShownAsImage()
        Dim c = NewCustomer(1), s = Site.Talbefen()
        ' The extra-code image is served as PNG; its text is never read, so the posted ext_code
        ' "x" below is always wrong.
        Dim img = s.Send("users_net/extcode.ashx")
        Assert.Equal("image/png", img.Content.Headers.ContentType.MediaType)
        Dim page = s.PostBack("users_net/login.aspx", Site.Form("reg_name", c(0), "reg_code", c(1), "softid", "1", "ext_code", "x"))
        Assert.Contains("附加码错误！", page)
        Assert.DoesNotContain("登录成功", page)
        ' The client login takes no extra code and matches the name with its case changed.
        Assert.Contains("登录成功", SoftLogin(s, c(0).ToUpper(), c(1), 1))
        Customer(NewCustomer(1, prefix:="Settle"), 1)
    End Sub

    <Fact>
    Public Sub MenusShowTheCustomerUntilLogout()
        Dim c = NewCustomer(1), s = Customer(c, 1)
        ' Even with a customer session, index.aspx redirects to the login page.
        Assert.Equal("/users_net/login.aspx", Location(s.Send("users_net/index.aspx")))
        Assert.Contains("menu_left.aspx", s.Text("users_net/menu.aspx"))
        Assert.Contains(c(0), s.Text("users_net/menu_top.aspx"))
        Assert.Contains("新星邮件速递专家-专业版", s.Text("users_net/menu_left.aspx"))
        Assert.Equal("/users_net/login.aspx", Location(s.Send("users_net/logout.aspx")))
        Assert.Contains("登录时间太长，请重新登录", s.Text("users_net/menu.aspx"))
        s = Customer(c, 1)
        ' Losing only the seid cookie ends the session as logout does.
        s.DropCookie("seid")
        Assert.Contains("登录时间太长，请重新登录", s.Text("users_net/menu.aspx"))
    End Sub

    <Fact>
    Public Sub DataSavesAndShowsContactData()
        Dim s = Customer(NewCustomer(2), 2)
        ' hideinc is a checkbox; after saving, the page shows it ticked and marks the hidden
        ' company field as set.
        Assert.Contains("客户信息保存完毕", s.PostBack("users_net/data.aspx", Site.Form("action", "save", "usr_name", "Li", "usr_inc", "Acme", "hideinc", "on",
            "usr_url", "u.example", "usr_telephone", "123", "usr_address", "Road 1", "usr_email", "li@example.com", "submit", "保存")))
        Dim page = s.Text("users_net/data.aspx")
        Assert.Contains("value=""li@example.com""", page)
        Assert.Contains("value=""Road 1""", page)
        Assert.Contains("[已设置]", page)
        Assert.Contains("checked=""checked""", page)
    End Sub

    <Fact>
    Public Sub ChangepwdChangesTheRegistrationCode()
        Dim c = NewCustomer(3), s = Customer(c, 3)
        Assert.Contains("新注册码保存完毕", s.PostBack("users_net/changepwd.aspx", Site.Form("action", "save", "mimaold", c(1), "mimanew", "newcode99")))
        ' Once the code has changed, the old one no longer logs in.
        Assert.Contains("用户名、注册码错误！", SoftLogin(Site.Talbefen(), c(0), c(1), 3))
        Assert.Contains("登录成功", SoftLogin(Site.Talbefen(), c(0), "newcode99", 3))
    End Sub

    <Fact>
    Public Sub SerialListsMachineCodeRowsAndSerialSaveSavesOne()
        ' Version 3 gives three machine-code rows, one listid each.
        Dim s = Customer(NewCustomer(1, 3), 1), ids = ListIds(s)
        Assert.Equal(3, ids.Count)
        Assert.Contains("机器码[2024001]保存完毕！", SavePcid(s, ids(0), "2024001", "office"))
        Assert.Contains("value=""2024001""", s.Text("users_net/serial.aspx"))
        Assert.Contains("2024001", s.Text("users_net/how_use.aspx"))
    End Sub

    <Fact>
    Public Sub OldTypeSerialSavesCodesAndGetlicenseGivesActivationCode()
        Dim s = Customer(NewCustomer(4), 4)
        Assert.Contains("您还没有提交机器码!", s.Text("users_net/getlicense.aspx?idx=0"))
        ' Product 4 saves codes from serial.aspx itself; the reply shows old -> new, with an empty
        ' old code for the first save.
        Assert.Contains("机器码1： -> 3001", s.Text("users_net/serial.aspx", Site.Form("action", "save", "code0", "3001", "code1", "")))
        Assert.Contains("value=""3001""", s.Text("users_net/serial.aspx"))
        Dim lic = s.Text("users_net/getlicense.aspx?idx=0")
        Assert.Contains("软件授权（激活）代码", lic)
        Assert.Contains("机器码：3001", lic)
        ' getlicense is per code slot: slot 1 has nothing saved, so it still asks for a machine
        ' code.
        Assert.Contains("您还没有提交机器码!", s.Text("users_net/getlicense.aspx?idx=1"))
    End Sub

    <Fact>
    Public Sub HowUseShowsDatesAndMachineCodes()
        Dim page = Customer(NewCustomer(1), 1).Text("users_net/how_use.aspx")
        Assert.Contains("注册日期", page)
        ' Two PC00n rows for the two machine codes, and the paid period ends a year from today.
        Assert.Equal(2, Regex.Matches(page, "<td>PC00\d</td>").Count)
        Assert.Contains(Site.ShortDate(Date.Today.AddYears(1)), page)
        Assert.Contains("使用期限", Customer(NewCustomer(5), 5).Text("users_net/how_use.aspx"))
    End Sub

    <Fact>
    Public Sub DowsoftOffersDownloadsThatStartdownRedirects()
        Dim c = NewCustomer(4), s = Customer(c, 4)
        Dim page = s.Text("users_net/dowsoft.aspx")
        Assert.Contains(Site.ShortDate(Date.Today.AddYears(1)) & "</font></b> 之前发布的软件", page)
        Assert.Contains("action=""downsoft.aspx""", page)
        Dim go = Location(s.Send("users_net/downsoft.aspx", Site.Form("downserver", "", "langcode", "en")))
        ' The download redirects to startdown.ashx with product, file name, customer name and a
        ' regcode, which is reused below.
        Assert.StartsWith("/users_net/startdown.ashx?softid=4&fname=suppbs_ep.exe&regname=" & c(0), go)
        Assert.EndsWith("/software/files/d84kg8dg3/h4dy-87tk-9itu-jgfi/suppbs_ep.exe", Location(s.Send(go.Substring(1))))
        Dim code = Regex.Match(go, "regcode=(\w+)").Groups(1).Value
        Dim old = "users_net/startdown.ashx?soft=reg_suppbs&downid=7&_name=" & c(0) & "&_code=" & code & "&softdate="
        ' The old-version file name is the softdate written as yyyy.MM.dd followed by the downid:
        ' 2012/3/5 with downid 7 gives 2012.03.057.
        Assert.EndsWith("/files/oldversion/reg_suppbs/2012.03.057.zip", Location(s.Send(old & "2012/3/5")))
        Assert.EndsWith("/files/oldversion/reg_suppbs/2010.01.027.rar", Location(s.Send(old & "2010/1/2")))
    End Sub

    <Fact>
    Public Sub Softauth1AcceptsTheRegisteredMachine()
        Dim c = NewCustomer(1), s = Customer(c, 1)
        SavePcid(s, ListIds(s)(0), "5150")
        Dim xml = Auth(c(0), Key(c(1), "5150", 1))
        Assert.Contains("<state>Success</state>", xml)
        Assert.Matches("<code>Rtn:[0-9A-F]{32}</code>", xml)
        ' The name may also come after a | at the end of the key instead of in the username
        ' parameter.
        Assert.Contains("<state>Success</state>", Site.Talbefen().Text("users_net/softauth1.ashx?key=" & Key(c(1), "5150", 1) & "|" & c(0)))
    End Sub

    <Fact>
    Public Sub DecodePrintsTheFieldsOfTheKey()
        Dim k = Key("abc", "4711", 3, New Date(2026, 5, 4))
        Dim lines = Site.Talbefen().Text("users_net/decode.ashx?username=bob&key=" & k).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal({"bob", Md5("abcabcdefgh12345678"), "abcdefgh12345678", "4711", "2026/5/4", k.Substring(0, 32), "3"}, lines.Take(7).ToArray())
        ' Product 3 answers with the reg_supsch table.
        Assert.Equal("reg_supsch", lines(8))
    End Sub

    <Fact>
    Public Sub AdminLoginOpensManage()
        Dim a = Site.Talbefen()
        Assert.Equal("/admin/login.aspx", Location(a.Send("admin/manage.aspx")))
        Assert.Contains("登录失败，用户名、密码错误！", a.PostBack("admin/login.aspx", Site.Form("username", "admin_fenmetra", "password", "x", "submit", "登录")))
        a = Site.TalbefenAdmin()
        Assert.Contains("inc_manage.aspx", a.Text("admin/manage.aspx"))
        Dim lost = Site.TalbefenAdmin()
        ' Dropping the admin_login_seid cookie alone is enough to send manage.aspx back to login.
        lost.DropCookie("admin_login_seid")
        Assert.Equal("/admin/login.aspx", Location(lost.Send("admin/manage.aspx")))
        ' Logging out through the command parameter ends the other administrator's session too.
        a.Text("admin/login.aspx?command=logout")
        Assert.Equal("/admin/login.aspx", Location(a.Send("admin/inc_manage.aspx")))
    End Sub

    <Fact>
    Public Sub IncManageRegistersCustomerAndMailsTheCode()
        Dim a = Site.TalbefenAdmin(), u = Site.Unique("t")
        Dim f = Site.Form("softid", "2", "ver", "1", "username", u, "email", "n@example.com", "mobile", "", "othermsg", "", "bt_order", "注册")
        Dim page = a.PostBack("admin/inc_manage.aspx", f)
        Assert.Contains("发送邮件到 n@example.com ...OK", page)
        ' Regular products get a 20-letter lowercase code, and the result page no longer shows the
        ' product field.
        Assert.Matches("注册码：[a-z]{20}<", page)
        Assert.DoesNotContain("id=""softid""", page)
        Assert.Contains("用户名已存在！", a.PostBack("admin/inc_manage.aspx", f))
        ' With the name emptied, no customer is registered and no code is shown.
        f("username") = ""
        Assert.DoesNotContain("注册码：", a.PostBack("admin/inc_manage.aspx", f))
    End Sub

    <Fact>
    Public Sub CardsGetWsmcNamesAndTheirOwnLoginMessages()
        For Each t In {New With {.id = 7, .tp = "M", .days = 30}, New With {.id = 8, .tp = "Y", .days = 365}}
            Dim c = NewCustomer(t.id)
            ' Products 7 and 8 are cards: WSMC, four hex digits, M or Y and seven digits, with an
            ' eight-letter code.
            Assert.Matches("^WSMC[0-9A-F]{4}" & t.tp & "\d{7}$", c(0))
            Assert.Matches("^[a-z]{8}$", c(1))
            Assert.Contains("卡号或密码错误！", SoftLogin(Site.Talbefen(), c(0), "wrongcode", 1))
            ' The card logs in under softid 1 and its menu names the monthly or yearly card; the
            ' expiry is 30 or 365 days ahead.
            Dim s = Customer(c, 1)
            Assert.Contains(If(t.id = 7, "新星邮件速递专家-月卡", "新星邮件速递专家-年卡"), s.Text("users_net/menu_top.aspx"))
            Assert.Contains(Site.ShortDate(Date.Today.AddDays(t.days)), s.Text("users_net/how_use.aspx"))
        Next
    End Sub

    <Fact>
    Public Sub CardLicenceChecksItsMachineCodes()
        Dim c = NewCustomer(7), s = Customer(c, 1)
        s.Text("users_net/serial.aspx", Site.Form("action", "save", "code0", "8080", "code1", ""))
        Assert.Contains("机器码未注册", Auth(c(0), Key(c(1), "9090", 1)))
        Assert.Contains("<state>Success</state>", Auth(c(0), Key(c(1), "8080", 1)))
        ' A second check with the same registered code still succeeds.
        Assert.Contains("<state>Success</state>", Auth(c(0), Key(c(1), "8080", 1)))
    End Sub

    <Fact>
    Public Sub Softauth1RefusesWhatDoesNotFit()
        Dim c = NewCustomer(1), s = Customer(c, 1)
        SavePcid(s, ListIds(s)(0), "6160")
        Assert.Contains("无此用户nobody", Auth("nobody", Key(c(1), "6160", 1)))
        Assert.Contains("注册码不正确", Auth(c(0), Key("wrongcode", "6160", 1)))
        ' The refusal names the machine code that was sent.
        Assert.Contains("机器码未注册，请先到网站登录客户中心注册此机器码：6161。", Auth(c(0), Key(c(1), "6161", 1)))
        ' The program date two years ahead is past the one-year update limit, and the message
        ' gives that limit.
        Assert.Contains("您不能使用此版本软件，您只能使用" & Site.ShortDate(Date.Today.AddYears(1)) & "之前的版本", Auth(c(0), Key(c(1), "6160", 1, Date.Today.AddYears(2))))
        ' A key of three chars fails at the first check; softid 9 fails at the third and echoes
        ' the product id.
        Assert.Contains("参数错误1[Invalid parameter]", Auth(c(0), "abc"))
        Assert.Contains("参数错误3[Invalid parameter]9", Auth(c(0), Key(c(1), "6160", 9)))
        Assert.Contains("The register name is empty", Auth("", Key(c(1), "6160", 1)))
        ' Sending key2 instead of key leaves nothing to parse.
        Assert.Contains("解析参数数据失败，请重试！", Site.Talbefen().Text("users_net/softauth1.ashx?username=" & c(0) & "&key2=abc"))
    End Sub

    <Fact>
    Public Sub MachineCodeRowsLockForTheDayOnceUsed()
        Dim c = NewCustomer(1), s = Customer(c, 1), ids = ListIds(s), other = Customer(NewCustomer(1), 1)
        ' Checks in the order shown: digits only, a numeric listid, a row belonging to this
        ' customer, then whether anything changed.
        Assert.Contains("机器码是数字，请勿随意填写！", SavePcid(s, ids(0), "12a"))
        Assert.Contains("参数错误！", SavePcid(s, "x", "1"))
        Assert.Contains("用户名与记录不一致！", SavePcid(other, ids(0), "1"))
        Assert.Contains("机器码[7001]保存完毕！", SavePcid(s, ids(0), "7001"))
        Assert.Contains("提交信息与原始信息一致，无需保存！", SavePcid(s, ids(0), "7001"))
        ' Only the remark differs, so only the remark is saved.
        Assert.Contains("备注信息[home]保存完毕！", SavePcid(s, ids(0), "7001", "home"))
        Assert.Contains("机器码[7002]保存完毕！", SavePcid(s, ids(0), "7002"))
        Assert.Contains("<state>Success</state>", Auth(c(0), Key(c(1), "7002", 1)))
        ' After 7002 has passed a client check today, the same row can't change again that day;
        ' another row still can.
        Assert.Contains("此机器码今天已经修改过了，并且已经成功登录软件。", SavePcid(s, ids(0), "7003"))
        Assert.Contains("机器码[7004]保存完毕！", SavePcid(s, ids(1), "7004"))
    End Sub

    <Fact>
    Public Sub OldTypeCodesChangeOncePerDayOfUse()
        Dim c = NewCustomer(4), s = Customer(c, 4)
        Assert.Contains("机器码1填写错误", s.Text("users_net/serial.aspx", Site.Form("action", "save", "code0", "1x", "code1", "")))
        Assert.Contains("机器码1： -> 4001", s.Text("users_net/serial.aspx", Site.Form("action", "save", "code0", "4001", "code1", "")))
        ' A second change the same day is allowed while the code has not been used.
        Assert.Contains("机器码1：4001 -> 4002", s.Text("users_net/serial.aspx", Site.Form("action", "save", "code0", "4002", "code1", "")))
        Assert.Contains("<state>Success</state>", Auth(c(0), Key(c(1), "4002", 4)))
        Dim page = s.Text("users_net/serial.aspx", Site.Form("action", "save", "code0", "4003", "code1", "4004"))
        Assert.Contains("由于今天已经提交过机器码，所以不能修改机器码", page)
        ' After a client check used 4002, code 1 stays and only code 2 is saved, shown as
        ' 4002,4004.
        Assert.Contains("4002,4004", page)
        Dim fixedpc = Customer(NewCustomer(5), 5)
        fixedpc.Text("users_net/serial.aspx", Site.Form("action", "save", "code0", "4005", "code1", ""))
        Assert.Contains("此软件为固定电脑，不能修改机器码", fixedpc.Text("users_net/serial.aspx", Site.Form("action", "save", "code0", "4006", "code1", "")))
        ' At most 20 codes, whatever count is stored; with no stored count the page shows two codes and saves both.
        c = NewCustomer(4)
        EditCustomer(4, c(0), "m_detailsview$o_reg_serial_num", "25")
        Assert.Contains("机器码1： -> 4007", Customer(c, 4).Text("users_net/serial.aspx", Site.Form("action", "save", "code0", "4007")))
        c = NewCustomer(4)
        ' Clears the stored count straight in the site's SQLite file, relative to the test
        ' binaries' folder.
        Site.Db("002_talbefen/src/App_Data/talbefen.db", "UPDATE reg_suppbs SET reg_serial_num=NULL WHERE reg_name=?", c(0))
        Assert.Contains("机器码2： -> 4009", Customer(c, 4).Text("users_net/serial.aspx", Site.Form("action", "save", "code0", "4008", "code1", "4009")))
    End Sub

    <Fact>
    Public Sub ChangepwdChecksTheCodes()
        Dim c = NewCustomer(6), s = Customer(c, 6)
        Assert.Contains("请输入原注册码和新注册码！", s.PostBack("users_net/changepwd.aspx", Site.Form("action", "save", "mimaold", "", "mimanew", "")))
        Assert.Contains("原注册码输入不正确！", s.PostBack("users_net/changepwd.aspx", Site.Form("action", "save", "mimaold", "bad", "mimanew", "newcode99")))
        Assert.Contains("新注册码的长度小于8", s.PostBack("users_net/changepwd.aspx", Site.Form("action", "save", "mimaold", c(1), "mimanew", "short")))
        ' Failed changes leave the original code working.
        Assert.Contains("登录成功", SoftLogin(Site.Talbefen(), c(0), c(1), 6))
    End Sub

    <Fact>
    Public Sub PagesBehindTheLoginAskForIt()
        Dim s = Site.Talbefen()
        For Each p In {"menu_left", "data", "changepwd", "serial", "how_use", "dowsoft", "downsoft"}
            Assert.Contains("登录时间太长，请重新登录", s.Text("users_net/" & p & ".aspx"))
        Next
        Assert.Contains("登录时间太长，请重新登录", s.Text("users_net/serial_save.aspx", Site.Form("listid", "1", "pcid", "1", "remark", "")))
        ' startdown.ashx checks the credentials in the query instead of the session, rejects
        ' unknown products and file names with a parent-folder part, and reports softid 9 as
        ' unknown.
        Assert.Contains("身份验证失败", s.Text("users_net/startdown.ashx?soft=reg_supmail&softdate=2012/3/5&downid=1&_name=nobody&_code=x"))
        Assert.Contains("参数错误", s.Text("users_net/startdown.ashx?soft=other&softdate=2012/3/5&downid=1"))
        Assert.Contains("参数错误", s.Text("users_net/startdown.ashx?fname=../x&softid=1&regname=a&regcode=b"))
        Assert.Contains("软件ID不存在", s.Text("users_net/startdown.ashx?fname=x.exe&softid=9&regname=a&regcode=b"))
    End Sub

    <Fact>
    Public Sub StoppedOrExpiredAccountsAreRefused()
        Dim c = NewCustomer(4)
        EditCustomer(4, c(0), "m_detailsview$o_state", "1", "备注", "欠费")
        ' The remark set with the stop appears in the login message; VB has no string escapes, so
        ' the page must hold a backslash, r, backslash, n as written.
        Assert.Contains("你的帐户已经被停用！\r\n\r\n欠费", SoftLogin(Site.Talbefen(), c(0), c(1), 4))
        Assert.Contains("你的帐户已经被停用[Your account has been diabled]", Auth(c(0), Key(c(1), "1", 4)))
        ' Fields named by their titles: the state goes back to 0, the expiry to 2020-1-1 and the
        ' machine code to 1.
        EditCustomer(4, c(0), "m_detailsview$o_state", "0", "到期", "2020-1-1", "机器码", "1")
        Dim s = Customer(c, 4)
        Assert.Contains("使用期限（2020/1/1）已到。请续费后使用！", Auth(c(0), Key(c(1), "1", 4)))
        ' The expired term also blocks downloads.
        Assert.Contains("升级日期已过，请续费后下载！", s.Text("users_net/downsoft.aspx", Site.Form("downserver", "", "langcode", "cn")))
        ' A renamed account is logged out of the customer centre.
        EditCustomer(4, c(0), "用户名", c(0) & "r")
        ' After the rename the old session gets a login link instead of the page.
        Assert.Contains("<a href=""login.aspx"" target=""_top"">登录</a>", s.Text("users_net/how_use.aspx"))
    End Sub

    <Fact>
    Public Sub UsVerAccountsGetDrawnCodesAndNeedNoMachineCode()
        Dim c = NewCustomer(1)
        EditCustomer(1, c(0), "m_detailsview$o_us_ver", "1")
        Dim s = Customer(c, 1)
        Assert.Contains("企业版用户的机器码由管理员设置。", s.Text("users_net/serial.aspx"))
        ' Posting save with no codes gives an account with o_us_ver a new 20-letter code, shown in
        ' red.
        Dim code = Regex.Match(s.PostBack("users_net/changepwd.aspx", Site.Form("action", "save")), "color:red"">([a-z]{20})<").Groups(1).Value
        Assert.Contains("<state>Success</state>", Auth(c(0), Key(code, "42", 1)))
        ' Any machine code passes with the new code, while the code from registration is refused.
        Assert.Contains("注册码不正确", Auth(c(0), Key(c(1), "42", 1)))
    End Sub
End Class
