Imports System.Web.HttpContext
Imports System.Web
Imports System.Data.OleDb

''' <summary>
''' Decodes a registration key taken from the query string into its fields and writes them back as
''' plain text, one per line. It also holds the checking and reply routines (vrfy_serail_pcid,
''' check_update_date, output_validdata, GetRtnMd5Text). Those routines read rs_pub, da and ds,
''' which must be loaded before they run, and they share their result through m_data.
''' </summary>
Public Class decode
	Implements System.Web.IHttpHandler

    Private Const pub_reg_input_key As String = "key_supmail"

    ''' <summary>
    ''' Mixed into the MD5 reply hash in GetRtnMd5Text, so the client must use the same value to
    ''' verify the reply.
    ''' </summary>
    Private Const pub_reg_output_key As String = "YOUR_OUTPUT_KEY"
    ''' <summary>
    ''' Created anew in each ProcessRequest call. It supplies the certificate decoding, MD5, DES and
    ''' database helpers used below.
    ''' </summary>
    Public m_conn As inc_conn
    ''' <summary>
    ''' When True, output_validdata leaves out the "please renew" sentence from the expiry reminder.
    ''' </summary>
    Public m_iscard As Boolean = False
    ''' <summary>
    ''' Base name of the registration table, chosen by softid in ExtractInfo. The machine-ID table
    ''' queried in vrfy_serail_pcid is this name plus "_pcid".
    ''' </summary>
    Dim tab_reg As String = ""
    Dim username As String = ""
    ''' <summary>
    ''' Kept so that Endoutput and the checking routines can write headers, cookies and output
    ''' without taking the context as a parameter.
    ''' </summary>
    Dim m_page As HttpContext
    Dim key As String = ""
    Dim reg_code As String = ""
    Dim reg_key As String = ""
    Dim reg_serial As String = ""
    Dim softdate As String = ""
    Dim rtn_key As String = ""
    Dim softid As String = ""
    Dim rtn_key2 As String = ""
    ''' <summary>
    ''' The registration record currently being checked. GetRtnMd5Text, check_update_date,
    ''' output_validdata and vrfy_serail_pcid all read it directly.
    ''' </summary>
    Dim rs_pub As DataRow
    ''' <summary>
    ''' Adapter and dataset that rs_pub belongs to. da.Update(ds) writes edits made to rs_pub back
    ''' to the database.
    ''' </summary>
    Dim da As OleDbDataAdapter
    Dim ds As New DataSet

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        m_page = context
        context.Response.ContentType = "text/plain"
        context.Response.Charset = "utf-8"
        m_conn = New inc_conn(context)

        username = context.Request.QueryString("username")
        key = context.Request.QueryString("key")
        ' QueryString returns Nothing for a missing key, and Len(Nothing) is 0, so the Len test
        ' catches that case; IsDBNull is never true for a string.
        If IsDBNull(key) Or Len(key) = 0 Then
            '直接从参数字段取key：邮件程序直接使用secuty（不带md5密码）字段作为注册码。
            key = context.Request.QueryString("key2")
            ' The same variable is passed as both source and target, so a successful decode
            ' replaces the raw key2 value with the decoded key.
            If m_conn.DecodeCertStrings(context, key, key) = False Then
                Endoutput("解析参数数据失败，请重试！\r\n" & key)
                Exit Sub
            End If
        End If
        ' A key of the form "key|username" carries its own URL-encoded user name, which overrides
        ' the username query value.
        If InStr(key, "|", CompareMethod.Text) > 0 Then   '包含用户名
            ' Any error in this block is held back until the Err.Number test, which reports it
            ' through Endoutput instead of throwing.
            On Error Resume Next
            Dim str As Array = Split(key, "|", -1, CompareMethod.Binary)
            key = str(0)
            username = str(1)
            username = context.Server.UrlDecode(username)
            If Err.Number <> 0 Then
                Endoutput("解析参数数据失败，请重试！。\r\n" & Err.Description)
                Exit Sub
            End If
        End If

        ' ExtractInfo fills the nine fields by reference. softdate comes back as the string form
        ' of a date.
        Call ExtractInfo(key, reg_code, reg_key, reg_serial, softdate, rtn_key, softid, rtn_key2, tab_reg)

        '输出所有的参数
        writeline(context, username)
        ' Fields are written one per line in a fixed order (username first), so a reader must
        ' parse the reply by position.
        writeline(context, reg_code)
        writeline(context, reg_key)
        writeline(context, reg_serial)
        writeline(context, softdate)
        writeline(context, rtn_key)
        writeline(context, softid)
        writeline(context, rtn_key2)
        writeline(context, tab_reg)
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' 如果 IsReusable 中的值为 false，则处理程序池将始终实例化一个处理程序。否则，处理程序池将
            ' 重用此实例，从而提高性能。
            ' 此处主动设置为不复用，以免出现数据错误。
            Return False
        End Get
    End Property
    Private Sub writeline(ByVal context, ByVal text)
        context.Response.Write(text)
        context.Response.Write(vbCrLf)
    End Sub


    Dim endl As String = vbCrLf
    ''' <summary>
    ''' A non-empty p1 replaces m_data.code. Real CR and LF characters become the two-character
    ''' texts \r and \n, so each element stays on one line. VB does not interpret backslash escapes,
    ''' so the "\r\n" written in message literals elsewhere already has this form.
    ''' </summary>
    Private Sub Endoutput(Optional ByVal p1 As String = Nothing)
        If p1 IsNot Nothing And Not p1 = "" Then m_data.code = p1
        m_data.code = Replace(m_data.code, vbCr, "\r")
        m_data.code = Replace(m_data.code, vbLf, "\n")
        m_data.msg = Replace(m_data.msg, vbCr, "\r")
        m_data.msg = Replace(m_data.msg, vbLf, "\n")
        m_page.Response.Write("<?xml version=""1.0"" encoding=""utf-8""?>" & endl)
        m_page.Response.Write("<return>" & endl)
        m_page.Response.Write("<state>" & m_data.state & "</state>" & endl)
        m_page.Response.Write("<code>" & m_data.code & "</code>" & endl)
        m_page.Response.Write("<msg>" & m_data.msg & "</msg>" & endl)
        m_page.Response.Write("<prog>" & m_data.prog & "</prog>" & endl)
        m_page.Response.Write("</return>" & endl)
    End Sub
    ''' <summary>
    ''' Reads fixed positions: 1–16 okey, 17–48 oregcode, 49 the serial digit count, 50 the digit
    ''' offset. The serial digits sit at 51, 53, 55…, each minus the offset. 81–84 hold the date
    ''' offset and 85–90 the OLE Automation day number. The softid offset is at 96–97 and the value
    ''' at 100–101. Example: char49 "3", char50 "2", chars 51/53/55 "5","7","9" gives oserial "357".
    ''' </summary>
    Public Sub ExtractInfo(ByVal astr, ByRef oregcode, ByRef okey, ByRef oserial, ByRef odate, ByRef ortnkey, ByRef osoftid, ByRef ortnkey2, ByRef otabreg)
        Dim iLen, i As Integer
        okey = Left(astr, 16)
        oregcode = Mid(astr, 17, 32)
        iLen = hex2int(Mid(astr, 49, 1))
        Dim t_key As String = hex2int(Mid(astr, 50, 1))
        oserial = ""
        ' In VB, subtraction binds tighter than &, so each digit is adjusted before it is
        ' appended. An adjusted value above 9 appends two characters.
        For i = 1 To iLen * 2 Step 2   '计算保留的 原序列号大小
            oserial = oserial & hex2int(Mid(astr, 50 + i, 1)) - t_key
        Next
        t_key = hex2int(Mid(astr, 81, 4))
        odate = DateTime.FromOADate((hex2int(Mid(astr, 85, 6)) - t_key))
        ortnkey = Left(astr, 32)
        osoftid = 0
        t_key = hex2int(Mid(astr, 96, 2))
        osoftid = hex2int(Mid(astr, 100, 2)) - t_key
        ortnkey2 = ""
        tab_reg = ""
        ' Only softid 1–6 assign a table name. Products 2, 4 and 5 have no entry key, so ortnkey2
        ' stays empty for them.
        Select Case osoftid
            Case 1
                ortnkey2 = "YOUR_ENTRY_KEY_1" '对应软件的入口钥匙
                otabreg = "reg_supmail" '注册表
            Case 2
                ortnkey2 = "" '对应软件的入口钥匙
                otabreg = "reg_supmsg" '注册表
            Case 3
                ortnkey2 = "YOUR_ENTRY_KEY_3" '对应软件的入口钥匙
                otabreg = "reg_supsch" '注册表
            Case 4
                ortnkey2 = "" '对应软件的入口钥匙
                otabreg = "reg_suppbs" '注册表
            Case 5
                ortnkey2 = "" '对应软件的入口钥匙
                otabreg = "reg_supsms" '注册表
            Case 6
                ortnkey2 = "YOUR_ENTRY_KEY_6" '对应软件的入口钥匙
                otabreg = "reg_supmaila" '注册表
        End Select
    End Sub

    ''' <summary>
    ''' Walks the string from right to left, multiplying each digit by 16 once per position already
    ''' passed. Example: "1A" gives 10 + 1×16 = 26. An empty string, which Mid returns past the end
    ''' of a short key, yields 0.
    ''' </summary>
    Function hex2int(ByVal astr)
        Dim a     '对应规则
        Dim mi_pos As Object = 0    ' 计算因子
        Dim oResult As Object = 0  '最后的结果
        Dim i, j
        For i = Len(astr) To 1 Step -1
            a = FF2BIN(Mid(astr, i, 1))
            For j = 1 To mi_pos
                a = a * 16
            Next
            '计算对应的十进制
            oResult = oResult + a
            mi_pos = mi_pos + 1
        Next
        hex2int = oResult
    End Function

    ''' <summary>
    ''' Lowercases the first character. a–f map to 10–15 and 0–9 to their values; anything else
    ''' gives "". The result is a string that hex2int's late-bound arithmetic turns back into a
    ''' number.
    ''' </summary>
    Function FF2BIN(ByVal astr)
        Dim re As String
        astr = Left(LCase(astr), 1)
        re = ""     ' 初始值
        If Asc(astr) >= 97 And Asc(astr) <= 102 Then
            re = Asc(astr) - 97 + 10
        End If
        If Asc(astr) >= Asc("0") And Asc(astr) <= Asc("9") Then
            re = Asc(astr) - Asc("0")
        End If
        Return re
    End Function

    Function GetRtnMd5Text()
        ' The CheckID header is the MD5 of the key followed by its own first 16 characters.
        m_page.Response.AddHeader("CheckID", m_conn.md5(key & Left(key, 16)))
        ' Requires rs_pub. The reply hash combines the derived registration code, the entry key,
        ' the serial, the first 32 key characters, the output key and the last 16 key characters,
        ' in that order.
        Dim rtn_text As Object = Trim(m_conn.md5(m_conn.GetRegcode(Trim(rs_pub("reg_code"))) & rtn_key2 & reg_serial & rtn_key & pub_reg_output_key & Right(key, 16)))
        GetRtnMd5Text = rtn_text
    End Function
    ''' <summary>
    ''' An empty date means no expiry. One day is added, so the stated date stays usable until
    ''' midnight at its end. For example, a software build dated the day after expiry is newer than
    ''' edate and is refused.
    ''' </summary>
    Function check_update_date(ByVal aUpdate As String) As Boolean
        '有效，返回时间，更新到期，返回空。
        If aUpdate = "" Then Return True
        Dim edate = CDate(aUpdate)
        edate = edate.AddDays(1)
        ' Accounts with reg_type 0 never expire by date, but the build-date test below still
        ' applies to them.
        If rs_pub("reg_type") <> 0 AndAlso edate < Now() Then
            m_data.code = "您的帐户（机器码：" & reg_serial & "）使用期限（" & aUpdate & "）已到。请续费后使用！"
            Return False
        End If
        If IsDate(softdate) And IsDate(aUpdate) AndAlso CDate(softdate) > edate Then   '也要判断更新时间，否则有可能出现：上次是更新到期的客户，下次直接使用过期版本也能登录
            m_data.code = "您不能使用此版本软件，您只能使用" & aUpdate & "之前的版本。\r\n如果需要升级使用最新版本软件，请到网站支付升级费用。"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds the success reply: code is "Rtn:" plus the hash, msg is the stored tips plus any
    ''' expiry reminder, and prog is set for softid 1 or 6. It then sets cookies and writes the
    ''' reply through Endoutput.
    ''' </summary>
    Public Sub output_validdata(ByVal aUpdate As String)
        On Error Resume Next
        m_data.state = "Success"
        m_data.code = "Rtn:" & GetRtnMd5Text()
        If Not Convert.IsDBNull(rs_pub("reg_tips")) Then
            If Len(rs_pub("reg_tips")) > 0 Then m_data.msg = rs_pub("reg_tips")
        End If

        If IsDate(aUpdate) And aUpdate <> "2008-6-1" Then
            Dim addat = CDate(aUpdate).ToOADate
            ' This gives days until expiry midnight plus one. For example, expiry three days ahead
            ' at noon gives 2.5 + 1 = 3.5, which falls in the 0–7 reminder window. The value stays
            ' positive through the expiry day itself.
            addat = addat - (Now.ToOADate - 1)
            If addat < 7 And addat > 0 Then
                If rs_pub("reg_type") = 1 Then
                    m_data.msg &= "您的帐号（机器码：" & reg_serial & "）将在 " & aUpdate & " 24:00 到期。\r\n"
                    If Not m_iscard Then m_data.msg &= "为了不影响到期后您的正常使用，请您尽快续费。\r\n"
                End If
            End If
        End If
        If softid = 1 Or softid = 6 Then
            ' Mid(…, 5, 8) skips the four-character "Rtn:" prefix, so the first eight hash
            ' characters are used as the DES key.
            m_data.prog = m_conn.DesEncode("HELO|EHLO|AUTH LOGIN|MAIL FROM|RCPT TO|DATA", Mid(m_data.code, 5, 8))
        End If

        '输出用户账号到cookie
        Dim cook1 As New HttpCookie("login_reg_name")
        cook1.Value = rs_pub("reg_name")
        cook1.Expires = Now.AddDays(30)
        cook1.Domain = "fenmetra.com"
        m_page.Response.Cookies.Add(cook1)
        Dim cook2 As New HttpCookie("login_software")
        ' Takes the product ID from m_conn.m_userinfo, not from the softid decoded from the key.
        cook2.Value = m_conn.m_userinfo.softid
        cook2.Expires = Now.AddDays(30)
        cook2.Domain = "fenmetra.com"
        m_page.Response.Cookies.Add(cook2)

        ' Only the most recent error survives, and its description replaces any message built
        ' above.
        If Err.Number <> 0 Then m_data.msg = (Err.Description)
        Endoutput()
    End Sub

    ''' <summary>
    ''' 判断序列号是否有效，序列号有效即注册。
    ''' </summary>
    ''' <param name="aOutdate">到期日期</param>
    ''' <returns>序列号已注册且有效时返回True</returns>
    ''' <remarks></remarks>
    Public Function vrfy_serail_pcid(ByRef aOutdate As String) As Boolean
        ' pcidtype 0 matches reg_serial against a comma list in the record itself; pcidtype 1
        ' looks it up in the per-machine table. The function returns True only when the serial
        ' matches and check_update_date passes. aOutdate receives the expiry date that was
        ' examined.
        Dim b_isreg As Boolean = False
        Dim result As Boolean = False
        aOutdate = ""
        If rs_pub("pcidtype") = 0 Then
            Dim serialnum As Integer = 2
            If Not Convert.IsDBNull(rs_pub("reg_serial_num")) Then serialnum = rs_pub("reg_serial_num")
            ' The limit defaults to 2 and is capped at 20.
            If serialnum > 20 Then serialnum = 20
            '检查所有数组中的序列号，是否符合要求
            Dim str = ""
            If Not Convert.IsDBNull(rs_pub("reg_serial")) Then str = rs_pub("reg_serial")
            Dim astr = Split(str, ",", -1, CompareMethod.Binary)
            Dim iStop As Integer
            ' Indexes 0 through iStop are checked inclusively. With a limit of 2 and the list
            ' "a,b,c,d", UBound is 3, so iStop is 2 and a, b and c are checked.
            If UBound(astr) > serialnum Then iStop = serialnum Else iStop = UBound(astr)
            Dim i As Integer
            For i = 0 To iStop
                If reg_serial = Trim(astr(i)) Then
                    '机器码正确，检查是否更新过期，下次升级提示。
                    b_isreg = True
                    Exit For
                End If
            Next
            If b_isreg Then
                If Not Convert.IsDBNull(rs_pub("up_date")) Then aOutdate = rs_pub("up_date")
                '根据更新到期日，判断用户是否合法
                If check_update_date(aOutdate) Then
                    result = True
                    '根据有效，处理一些相关信息
                    '更新登录数据库和到期日期
                    On Error Resume Next
                    ' The command builder generates the UPDATE statement that da.Update needs to
                    ' save the edited rs_pub row.
                    Dim cb = New OleDbCommandBuilder(da)
                    rs_pub.BeginEdit()
                    rs_pub("lastip") = m_page.Request.ServerVariables("REMOTE_ADDR")
                    rs_pub("lastver") = softdate
                    rs_pub("lastuse") = Now()
                    rs_pub("reg_times") = rs_pub("reg_times") + 1
                    rs_pub.EndEdit()
                    da.Update(ds)
                    cb.Dispose()
                End If
            End If

        End If

        If rs_pub("pcidtype") = 1 Then
            '检查注册表中的pcid，是否符合要求
            Dim serialnum As Integer = 2
            If Not Convert.IsDBNull(rs_pub("reg_serial_num")) Then serialnum = rs_pub("reg_serial_num")
            Dim ocom = New OleDbCommand
            ' OLE DB binds "?" placeholders by position, so these two Add calls must stay in the
            ' same order as reg_name and pcid in the query.
            ocom.Parameters.Add(New OleDbParameter("@P1", OleDbType.VarWChar, 20)).Value = username
            ocom.Parameters.Add(New OleDbParameter("@P2", OleDbType.VarWChar, 20)).Value = reg_serial
            ocom.CommandText = "SELECT * FROM " & tab_reg & "_pcid WHERE reg_name=? AND pcid=?;"
            Dim PCIDDA = m_conn.Execute_Select(ocom)
            Dim PCIDDATA As New DataSet
            PCIDDA.Fill(PCIDDATA)
            Dim prow As DataRow
            If PCIDDATA.Tables.Count > 0 And PCIDDATA.Tables(0).Rows.Count > 0 Then
                '新增用户不包括更新到期的帐户
                b_isreg = True
                ' The number of rows examined is the smaller of the allowed machine count and the
                ' rows found. The loop stops at the first row whose end date passes.
                If serialnum > PCIDDATA.Tables(0).Rows.Count Then serialnum = PCIDDATA.Tables(0).Rows.Count
                Dim i As Integer
                For i = 0 To serialnum - 1
                    prow = PCIDDATA.Tables(0).Rows(i)
                    '机器码正确，检查是否更新过期，下次升级提示。
                    If Not Convert.IsDBNull(prow("enddate")) Then aOutdate = prow("enddate")
                    If check_update_date(prow("enddate")) Then
                        result = True
                        '根据有效，处理一些相关信息---------------------------------------------------
                        '更新登录数据库和到期日期：用户登录。
                        On Error Resume Next
                        Dim PCIDCB = New OleDbCommandBuilder(PCIDDA)
                        prow.BeginEdit()
                        prow("lastip") = m_page.Request.ServerVariables("REMOTE_ADDR")
                        prow("lastver") = softdate
                        prow("lastlogin") = Now()
                        prow("logintimes") = prow("logintimes") + 1
                        prow.EndEdit()
                        PCIDDA.Update(PCIDDATA)
                        PCIDCB.Dispose()
                        '更新序列号最后登录时固件版本
                        Dim cb = New OleDbCommandBuilder(da)
                        rs_pub.BeginEdit()
                        rs_pub("lastip") = m_page.Request.ServerVariables("REMOTE_ADDR")
                        rs_pub("lastver") = softdate
                        rs_pub("lastuse") = Now()
                        rs_pub("reg_times") = rs_pub("reg_times") + 1
                        rs_pub.EndEdit()
                        da.Update(ds)
                        cb.Dispose()

                        Err.Clear() '同时处理向注册表写入
                    End If
                    If result Then Exit For
                Next
            End If
            m_conn.DBObjDispose(PCIDDA, PCIDDATA, ocom)
        End If

        ' When the serial matched but the date check failed, m_data.code already holds the expiry
        ' message from check_update_date.
        If Not b_isreg Then m_data.code = "机器码未注册，请先到网站登录客户中心注册此机器码：" & reg_serial & "。[Machine code is incorrect]"
        Return b_isreg And result
    End Function

    '软件用户验证信息，
    Public Class XMLData
        ''' <summary>
        ''' Defaults to "Failure", so every Endoutput reply reports failure unless output_validdata
        ''' has set it to "Success".
        ''' </summary>
        Public state As String = "Failure"
        Public code As String = ""
        Public msg As String = ""
        Public prog As String = ""
    End Class
    ''' <summary>
    ''' Shared by Endoutput, check_update_date, output_validdata and vrfy_serail_pcid to build the
    ''' single XML reply.
    ''' </summary>
    Private m_data As New XMLData
End Class
