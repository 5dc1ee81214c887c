Imports System.Web
Imports System.IO
Imports System.Data.OleDb

''' <summary>
''' Handles one registration check per request: it reads a fixed-length key from the query string,
''' unpacks the fields packed into it, looks the user up in the table chosen by the software id, and
''' writes a small XML verdict.
''' </summary>
Public Class softauth1
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Endoutput serialises these four fields; state starts as "Failure", so only
    ''' output_validdata's path reports "Success", and every other exit carries its reason in code.
    ''' </summary>
    Public Class XMLData
        Public state As String = "Failure"
        Public code As String = ""
        Public msg As String = ""
        Public prog As String = ""
    End Class

    Public m_conn As inc_conn
    ''' <summary>
    ''' Set only when the username starts with "WSMC"; it switches the lookup to the card table and
    ''' enables the first-use date extension in vrfy_serail_pcid.
    ''' </summary>
    Public m_iscard As Boolean = False
    Private Const pub_reg_input_key As String = "key_supmail"
    ''' <summary>
    ''' Mixed into the response hash in GetRtnMd5Text, so the client must use the same constant to
    ''' check the reply.
    ''' </summary>
    Private Const pub_reg_output_key As String = "lvwlsmcjsiw"

    ''' <summary>
    ''' These fields are filled from the request key by ExtractInfo and read later by the check and
    ''' output methods.
    ''' </summary>
    Private tab_reg As String = ""
    Private username As String = ""
    Private m_page As System.Web.HttpContext
    Private key As String = ""
    Private reg_code As String = ""
    Private reg_key As String = ""
    Private reg_serial As String = ""
    Private softdate As String = ""
    Private rtn_key As String = ""
    Private softid As String = ""
    Private rtn_key2 As String = ""

    ''' <summary>
    ''' First row of the user lookup; check_update_date, output_validdata and vrfy_serail_pcid all
    ''' read it, so it must be set before any of them runs.
    ''' </summary>
    Private rs_pub As DataRow
    ''' <summary>
    ''' Kept as fields so vrfy_serail_pcid can write changed columns of rs_pub back through a
    ''' command builder on the same adapter.
    ''' </summary>
    Private da As OleDb.OleDbDataAdapter
    Private ds As New DataSet

    Private endl As String = vbCrLf
    Private m_data As New XMLData()

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        m_page = context
        context.Response.ContentType = "text/xml"
        context.Response.Charset = "utf-8"

        Dim WhereObj As OleDb.OleDbCommand
        Dim sqltext As String
        Dim abc As Array

        m_conn = New inc_conn(context)

        ' Either key arrives directly, or key2 arrives encoded and is decoded in place by
        ' DecodeCertStrings before the same checks run.
        username = context.Request.QueryString("username")
        key = context.Request.QueryString("key")
        If IsDBNull(key) Or Len(key) = 0 Then
            key = context.Request.QueryString("key2")
            If m_conn.DecodeCertStrings(context, key, key) = False Then
                Endoutput("解析参数数据失败，请重试！\r\n" & key)
                GoTo EndPage
            End If
        End If
        ' A key of the form "key|username" overrides both values, so the username query parameter
        ' is ignored in that form.
        If InStr(key, "|", CompareMethod.Text) > 0 Then
            Err.Clear() ' Err may still hold an error an earlier request left on this thread.
            abc = Split(key, "|")
            Me.key = abc(0)
            Me.username = abc(1)
            username = context.Server.UrlDecode(username)
            If Err.Number <> 0 Then
                Endoutput("解析参数数据失败，请重试！。\r\n" & Err.Description)
                GoTo EndPage
            End If
        End If

        ' The key must be exactly 120 characters: a 16-character key, a 32-character registration
        ' code and a 72-character packed block.
        If Len(key) <> (16 + 32 + 72) Then
            Endoutput("参数错误1[Invalid parameter]\r\n" & Err.Description)
            GoTo EndPage
        End If

        ' Unpacks the 120 characters into the fields; an unknown software id leaves tab_reg empty,
        ' which is rejected just below.
        ExtractInfo(key, reg_code, reg_key, reg_serial, softdate, rtn_key, softid, rtn_key2, tab_reg)
        m_conn.m_userinfo = New ST_USERS_INFO
        m_conn.FillSessionInfo(CInt(softid), m_conn.m_userinfo)

        If (username = "") Then
            Endoutput("The register name is empty")
            GoTo EndPage
        End If
        If (tab_reg = "") Then
            Endoutput("参数错误3[Invalid parameter]" + softid)
            GoTo EndPage
        End If
        ' Card usernames always use the card table, whatever table the software id selected.
        If Left(username, 4) = "WSMC" Then
            tab_reg = "card_supmail"
            m_iscard = True
        End If

        ' Only the table name is concatenated, and it comes from ExtractInfo's fixed list or the
        ' card table; the username goes in as a parameter limited to 20 characters.
        sqltext = "SELECT * FROM " & tab_reg & " WHERE reg_name=?;"
        WhereObj = New OleDb.OleDbCommand
        WhereObj.Parameters.Add(New OleDbParameter("@P1", OleDbType.VarWChar, 20))
        WhereObj.Parameters("@P1").Value = username
        WhereObj.CommandText = sqltext
        da = m_conn.Execute_Select(WhereObj)
        da.Fill(ds)

        If Err.Number <> 0 Then
            Endoutput(Err.Description)
            GoTo EndPage
        End If
        ' EndData also disposes the adapter and dataset, while EndPage only disposes the
        ' connection.
        If ds.Tables.Count = 0 Or ds.Tables(0).Rows.Count = 0 Then
            Endoutput("无此用户" & username & "，请检查你的用户名[Username is incorrect]")
            GoTo EndData
        End If

        rs_pub = ds.Tables(0).Rows(0)

        ' A state of 1 marks a disabled account; its reg_tips text is returned in msg next to the
        ' error.
        If rs_pub("state") = 1 Then
            m_data.msg = rs_pub("reg_tips")
            Endoutput("你的帐户已经被停用[Your account has been diabled]")
            GoTo EndData
        End If
        Dim reg_codeold As String = "", reg_code2 As String = ""
        If Not IsDBNull(rs_pub("reg_code")) Then
            reg_codeold = rs_pub("reg_code")
        End If

        ' The expected code is the md5 of the transformed stored code plus the key's first 16
        ' characters; the comparison ignores case, and an empty stored code always fails.
        reg_code2 = m_conn.md5(m_conn.GetRegcode(reg_codeold) & reg_key)
        If reg_codeold <> "" And StrComp(reg_code2, reg_code, CompareMethod.Text) = 0 Then
            Dim vrfyBln As Boolean = False
            Dim get_update_date As String = ""
            If Not IsDBNull(rs_pub("up_date")) Then
                get_update_date = rs_pub("up_date")
            End If
            ' When us_ver is set, only the dates are checked; otherwise a machine serial must be
            ' present and vrfy_serail_pcid checks it, and that call also replaces get_update_date
            ' with the date it found.
            If rs_pub("us_ver") Then
                '普通版用户，检查有效期
                If check_update_date(get_update_date) = False Then
                    GoTo EndData
                End If
                vrfyBln = True
            Else
                If reg_serial = "" Then
                    Endoutput("非法企业版用户，版本不符。")
                    GoTo EndData
                End If
                '企业版用户，检查越权和有效期
                vrfyBln = vrfy_serail_pcid(get_update_date)
            End If
            If vrfyBln Then
                output_validdata(get_update_date)
            Else
                ' With no argument, the reason set earlier by check_update_date or
                ' vrfy_serail_pcid is sent with state "Failure".
                Endoutput()
            End If
        Else
            Endoutput("注册码不正确，注意区分大小写。[Password is incorrect]")
        End If

EndData:
        m_conn.DBObjDispose(da, ds, WhereObj)
EndPage:
        m_conn.Dispose()
    End Sub

    ''' <summary>
    ''' An argument that is Nothing or empty keeps the existing code. CR and LF are turned into the
    ''' literal text \r and \n so each element stays on one line.
    ''' </summary>
    Private Sub Endoutput(Optional ByVal p1 As String = Nothing)
        If Not IsNothing(p1) And p1 <> "" Then
            m_data.code = p1
        End If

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
    ''' Layout: chars 1-16 key, 17-48 code, 49 serial length and 50 digit offset (hex). Each serial
    ''' digit is taken from every other char from 51, minus the offset; for example length 3, offset
    ''' 2 and chars '5','3','9' give "317".
    ''' </summary>
    Public Sub ExtractInfo(ByVal astr, ByRef oregcode, ByRef okey, ByRef oserial, ByRef odate, ByRef ortnkey, ByRef osoftid, ByRef ortnkey2, ByRef otabreg)
        Dim ooo As Integer, offSet As String
        okey = Left(astr, 16)
        oregcode = Mid(astr, 16 + 1, 32)
        ooo = hex2int(Mid(astr, 48 + 1, 1)) : offSet = hex2int(Mid(astr, 48 + 2, 1))
        oserial = ""
        For i = 1 To ooo * 2 Step 2
            oserial = oserial & CStr(hex2int(Mid(astr, 50 + i, 1)) - offSet)
        Next
        ' The date is 6 hex chars at 85-90 minus a 4-hex-char offset at 81-84, read as an OLE
        ' Automation day number; "009C4A" (40010) minus "000A" (10) gives day 40000.
        offSet = hex2int(Mid(astr, 80 + 1, 4))
        odate = Date.FromOADate(hex2int(Mid(astr, 84 + 1, 6)) - offSet)
        ' The return key is the 16-character key followed by the first 16 characters of the
        ' registration code.
        ortnkey = Left(astr, 32)
        osoftid = 0
        ' The software id is the two hex chars at 100-101 minus the two at 96-97; for example "06"
        ' minus "05" gives id 1.
        offSet = hex2int(Mid(astr, 80 + 16, 2))
        osoftid = hex2int(Mid(astr, 84 + 16, 2)) - offSet
        ortnkey2 = ""
        ' The caller passes the tab_reg field itself as otabreg, so clearing it here means any id
        ' outside 1-6 leaves it empty. Each known id picks a registration table and a constant for
        ' the response hash.
        tab_reg = ""
        Select Case osoftid
            Case 1 : ortnkey2 = "szfatxkmgucsribitxfh" : otabreg = "reg_supmail"
            Case 2 : ortnkey2 = "" : otabreg = "reg_supmsg"
            Case 3 : ortnkey2 = "yilqfxozjcnxkbuxello" : otabreg = "reg_supsch"
            Case 4 : ortnkey2 = "" : otabreg = "reg_suppbs"
            Case 5 : ortnkey2 = "" : otabreg = "reg_supsms"
            Case 6 : ortnkey2 = "esfpnndbvsnesqmqrasb" : otabreg = "reg_supmaila"
        End Select

    End Sub
    ''' <summary>
    ''' Reads digits from right to left, multiplying each by 16 once per position; "1A" gives 10 +
    ''' 1*16 = 26, and an empty string gives 0.
    ''' </summary>
    Function hex2int(ByVal astr)
        Dim ooo, pos, i, j
        hex2int = 0
        pos = 0
        For i = Len(astr) To 1 Step -1
            ooo = FF2BIN(Mid(astr, i, 1))
            For j = 1 To pos
                ooo = ooo * 16
            Next
            hex2int = hex2int + ooo
            pos = pos + 1
        Next
    End Function
    ''' <summary>
    ''' Only the first character counts after lowercasing: 'a'-'f' give 10-15 and '0'-'9' give 0-9,
    ''' returned as a string.
    ''' </summary>
    Function FF2BIN(ByVal astr)
        astr = Left(LCase(astr), 1)
        Dim rtn As String = ""
        If Asc(astr) >= 97 And Asc(astr) <= 102 Then rtn = Asc(astr) - 97 + 10
        If Asc(astr) >= 48 And Asc(astr) <= 57 Then rtn = Asc(astr) - 48
        Return rtn
    End Function
    Public Function GetRtnMd5Text()
        Dim tt As String
        ' Besides the returned hash, a CheckID header carries the md5 of the full request key
        ' followed by its first 16 characters.
        m_page.Response.AddHeader("CheckID", m_conn.md5(key & Left(key, 16)))
        With m_conn
            ' The response hash combines the transformed stored code, the per-software constant,
            ' the machine serial, the 32-character return key, the output constant and the key's
            ' last 16 characters, so the client can only match it with the same inputs.
            tt = .md5(.GetRegcode(Trim(rs_pub("reg_code"))) & rtn_key2 & reg_serial & rtn_key & pub_reg_output_key & Right(key, 16))
        End With
        GetRtnMd5Text = Trim(tt)
    End Function
    ''' <summary>
    ''' An empty date always passes. One day is added so that the expiry date stays valid through
    ''' its own day. On failure the reason goes into m_data.code and False is returned.
    ''' </summary>
    Public Function check_update_date(ByVal aUpdate As String) As Boolean
        If aUpdate <> "" Then
            Dim get_update_date As Date
            get_update_date = aUpdate
            get_update_date = get_update_date.AddDays(1)
            ' Expiry against the clock applies only when reg_type is nonzero, but the build-date
            ' check below applies to every type.
            If rs_pub("reg_type") <> 0 Then
                If get_update_date < Now() Then
                    m_data.code = "您的帐户（机器码：" & reg_serial & "）使用期限（" & aUpdate & "）已到。请续费后使用！"
                    Return False
                End If
            End If
            ' softdate is the build date packed in the key; builds dated after the paid update
            ' limit are refused.
            If IsDate(softdate) And IsDate(aUpdate) Then
                If CDate(softdate) > get_update_date Then
                    m_data.code = "您不能使用此版本软件，您只能使用" & aUpdate & "之前的版本。\r\n如果需要升级使用最新版本软件，请到网站支付升级费用。"
                    Return False
                End If
            End If
        End If

        Return True
    End Function
    Public Sub output_validdata(ByVal aUpdate As String)
        ' Any error in the rest of this method is skipped, and the last one's description replaces
        ' msg before output.
        On Error Resume Next
        m_data.state = "Success"
        m_data.code = "Rtn:" & GetRtnMd5Text()

        If Not IsDBNull(rs_pub("reg_tips")) Then
            If Len(rs_pub("reg_tips")) > 0 Then
                m_data.msg = rs_pub("reg_tips")
            End If
        End If
        ' Measures days from one day before now to the expiry date; expiry three days ahead at
        ' midnight, checked at noon, gives 3 - 0.5 + 1 = 3.5, which falls between 0 and 7 and
        ' raises the warning. One fixed literal date is excluded.
        If IsDate(aUpdate) And aUpdate <> "2008-6-1" Then
            Dim userdate As Double = CDate(aUpdate).ToOADate() - (Now().ToOADate() - 1)
            If userdate < 7 And userdate > 0 Then
                If rs_pub("reg_type") = 1 Then
                    m_data.msg = m_data.msg & "您的帐号（机器码：" & reg_serial & "）将在 " & aUpdate & " 24:00 到期。\r\n"
                    If Not m_iscard Then
                        m_data.msg = m_data.msg & "为了不影响到期后您的正常使用，请您尽快续费。\r\n"
                    End If
                End If
            End If
        End If

        If softid = 1 Or softid = 6 Then
            ' The DES key is characters 5-12 of code, which are the first 8 characters of the hash
            ' after "Rtn:".
            m_data.prog = m_conn.DesEncode("HELO|EHLO|AUTH LOGIN|MAIL FROM|RCPT TO|DATA", Mid(m_data.code, 5, 8))
        End If

        ' Both cookies last 30 days; login_software takes its softid from the user info filled in
        ' ProcessRequest.
        Dim login_reg_name As New HttpCookie("login_reg_name")
        login_reg_name.Value = rs_pub("reg_name")
        login_reg_name.Expires = Now().AddDays(30)
        login_reg_name.Domain = "fenmetra.com"
        m_page.Response.Cookies.Add(login_reg_name)

        Dim login_software As New HttpCookie("login_software")
        login_software.Value = m_conn.m_userinfo.softid
        login_software.Expires = Now().AddDays(30)
        login_software.Domain = "fenmetra.com"
        m_page.Response.Cookies.Add(login_software)

        If Err.Number <> 0 Then
            m_data.msg = Err.Description
        End If

        Endoutput()
    End Sub
    ''' <summary>
    ''' Returns True only when the machine serial is registered and its date check passes. It also
    ''' clears the caller's date and refills it from the row it used.
    ''' </summary>
    Public Function vrfy_serail_pcid(ByRef aOutdate As String) As Boolean
        vrfy_serail_pcid = False
        Dim hasSerail = False, us_ver = False
        aOutdate = ""
        ' pcidtype 0 keeps the serials comma-separated in one column. Indexes 0 through
        ' min(UBound, limit) are checked, so a limit of 2 with "a,b,c,d" checks a, b and c; the
        ' limit defaults to 2 and is capped at 20.
        If rs_pub("pcidtype") = 0 Then
            Dim reg_serial_num As Integer = 2
            If Not (IsDBNull(rs_pub("reg_serial_num"))) Then reg_serial_num = rs_pub("reg_serial_num")
            If reg_serial_num > 20 Then reg_serial_num = 20
            Dim reg_serial As String = ""
            If Not IsDBNull(rs_pub("reg_serial")) Then reg_serial = rs_pub("reg_serial")
            Dim get_reg_serial() As String = Split(reg_serial, ",")
            Dim i, N As Integer
            If UBound(get_reg_serial) > reg_serial_num Then N = reg_serial_num Else N = UBound(get_reg_serial)
            For i = 0 To N
                ' Me.reg_serial is the serial from the request key; the local reg_serial holds the
                ' stored list.
                If Me.reg_serial = Trim(get_reg_serial(i)) Then
                    hasSerail = True
                    Exit For
                End If
            Next i

            If hasSerail Then
                If Not (IsDBNull(rs_pub("up_date"))) Then aOutdate = rs_pub("up_date")
                ' The first use of a card sets up_date to today plus 30 days if the 9th character
                ' of the username is 'M', or 365 if it is 'Y'. It records the login, appends a CSV
                ' line and skips the normal date check.
                If (m_iscard) And rs_pub("reg_times") = 0 Then
                    Dim addDay As Integer = 0
                    If Mid(username, 9, 1) = "M" Then
                        addDay = 30
                    End If
                    If Mid(username, 9, 1) = "Y" Then
                        addDay = 365
                    End If
                    If addDay > 0 Then
                        us_ver = True
                        Dim reg_login_sql As String, objCmdBuilder As OleDbCommandBuilder
                        objCmdBuilder = New OleDbCommandBuilder(da)
                        With rs_pub
                            .BeginEdit()
                            .Item("up_date") = Today.AddDays(addDay)
                            .Item("lastip") = m_page.Request.ServerVariables("REMOTE_ADDR")
                            .Item("lastver") = softdate
                            .Item("lastuse") = Now()

                            .Item("reg_times") = .Item("reg_times") + 1
                            .EndEdit()
                            reg_login_sql = rs_pub("reg_name") & "," & rs_pub("lastuse") & "," & rs_pub("lastver") & "," & rs_pub("lastip")
                            Dim fs As StreamWriter : fs = New StreamWriter(m_page.Server.MapPath("/bin/card_login.csv"), True)
                            fs.WriteLine(reg_login_sql)
                            fs.Close()
                            fs = Nothing
                        End With
                        ' The command builder generates the UPDATE from the adapter's SELECT, so
                        ' the adapter must still hold the original command here.
                        da.Update(ds)
                        objCmdBuilder.Dispose()
                    End If

                End If
                ' All other cases need the stored date to pass before the login columns are
                ' updated.
                If us_ver = False Then
                    If check_update_date(aOutdate) Then
                        us_ver = True
                        Dim objCmdBuilder As OleDbCommandBuilder
                        objCmdBuilder = New OleDbCommandBuilder(da)
                        With rs_pub
                            .BeginEdit()
                            .Item("lastip") = m_page.Request.ServerVariables("REMOTE_ADDR")
                            .Item("lastver") = softdate
                            .Item("lastuse") = Now()
                            .Item("reg_times") = .Item("reg_times") + 1
                            .EndEdit()
                        End With
                        da.Update(ds)
                        objCmdBuilder.Dispose()
                    End If

                End If

            End If

        End If
        ' pcidtype 1 keeps one row per username and serial in the "_pcid" table. Up to
        ' reg_serial_num rows are examined, and the first that passes the date check updates both
        ' that row and the main row, then stops the loop.
        If rs_pub("pcidtype") = 1 Then
            Dim reg_serial_num As Integer = 2
            If Not (IsDBNull(rs_pub("reg_serial_num"))) Then reg_serial_num = rs_pub("reg_serial_num")

            Dim whrObj As OleDbCommand
            whrObj = New OleDbCommand
            whrObj.Parameters.Add(New OleDbParameter("@P1", OleDbType.VarWChar, 20))
            whrObj.Parameters("@P1").Value = username
            whrObj.Parameters.Add(New OleDbParameter("@P2", OleDbType.VarWChar, 20))
            whrObj.Parameters("@P2").Value = reg_serial
            whrObj.CommandText = "SELECT * FROM " & tab_reg & "_pcid WHERE reg_name=? AND pcid=?;"
            Dim da1 As OleDbDataAdapter, ds1 As DataSet
            da1 = m_conn.Execute_Select(whrObj)
            ds1 = New DataSet()
            da1.Fill(ds1)
            If ds1.Tables.Count > 0 And ds1.Tables(0).Rows.Count > 0 Then
                hasSerail = True
                If reg_serial_num > ds1.Tables(0).Rows.Count Then reg_serial_num = ds1.Tables(0).Rows.Count
                Dim i As Integer
                For i = 0 To (reg_serial_num - 1)
                    With ds1.Tables(0).Rows(i)
                        If Not IsDBNull(.Item("enddate")) Then aOutdate = .Item("enddate")
                        If check_update_date(.Item("enddate")) Then
                            us_ver = True
                            ' Once enabled, this error skipping stays on for the rest of the
                            ' method, so later update errors are silently skipped.
                            On Error Resume Next
                            Dim objCmdBuilder As OleDbCommandBuilder
                            objCmdBuilder = New OleDbCommandBuilder(da1)
                            .BeginEdit()
                            .Item("lastip") = m_page.Request.ServerVariables("REMOTE_ADDR")
                            .Item("lastver") = softdate
                            .Item("lastlogin") = Now()
                            .Item("logintimes") = .Item("logintimes") + 1
                            .EndEdit()
                            da1.Update(ds1)
                            objCmdBuilder.Dispose()

                            objCmdBuilder = New OleDbCommandBuilder(da)
                            With rs_pub
                                .BeginEdit()
                                .Item("lastip") = m_page.Request.ServerVariables("REMOTE_ADDR")
                                .Item("lastver") = softdate
                                .Item("lastuse") = Now()
                                .Item("reg_times") = .Item("reg_times") + 1
                                .EndEdit()
                            End With
                            da.Update(ds)
                            objCmdBuilder.Dispose()

                            Err.Clear()
                        End If

                        If us_ver Then Exit For
                    End With
                Next
            End If
            m_conn.DBObjDispose(da1, ds1, whrObj)
        End If
        ' If the serial was found but its date failed, the reason from check_update_date is kept
        ' instead of this message.
        If hasSerail = False Then
            m_data.code = "机器码未注册，请先到网站登录客户中心注册此机器码：" & reg_serial & "。[Machine code is incorrect]"
        End If
        vrfy_serail_pcid = hasSerail And us_ver
    End Function

    ''' <summary>
    ''' The handler keeps per-request state in instance fields, so a fresh instance is needed for
    ''' each request.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
