''' <summary>
''' Builds an HTML activation-code block for the logged-in user's machine code, chosen by the idx
''' query value, and puts it into lb_result. Page_Load loads the login through inc_conn, takes the
''' comma-separated reg_serial list capped by reg_serial_num, and picks one entry. It then grows a
''' 512-character string of random t_enc characters, splicing in three random MD5 values, MD5
''' digests tying them to the registration name, the machine code and tab_reg, and a
''' CreateDateEncode block for up_date. RandAnStr supplies the random seeds and padding.
''' </summary>
Public Class getlicense
    Inherits System.Web.UI.Page
    Public m_conn As inc_conn
    Dim m_result As String = ""

    Private Sub this_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_conn.Dispose()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_conn = New inc_conn(Context)
        m_conn.InitLogindata()
        If m_conn.m_islogin Then
            Dim t_index, m_reg_serial_num, m_reg_serial, m_upbegindate, t_test
            t_index = Request.QueryString("idx")
            If IsNumeric(t_index) Then t_index = CInt(t_index)
            m_reg_serial_num = m_conn.rs_users("reg_serial_num")
            ' A missing or zero slot count defaults to 2, and the next two lines clamp any other
            ' value into 1..9, so arr2 has between one and nine slots.
            If DBNull.Value.Equals(m_reg_serial_num) Or m_reg_serial_num = 0 Then m_reg_serial_num = 2
            If m_reg_serial_num < 1 Then m_reg_serial_num = 1
            If m_reg_serial_num > 9 Then m_reg_serial_num = 9
            Dim arr(9)
            m_reg_serial = m_conn.rs_users("reg_serial")
            Dim rs_result, mi
            Dim arr2(m_reg_serial_num - 1)
            If Not DBNull.Value.Equals(m_reg_serial) Then
                rs_result = Split(m_reg_serial, ",")
                ' Copies at most m_reg_serial_num entries: with reg_serial "A,B,C" and a count of
                ' 2, mi is 1 and arr2 holds A and B; a shorter list leaves the remaining slots
                ' Nothing.
                If UBound(rs_result) > m_reg_serial_num - 1 Then
                    mi = m_reg_serial_num - 1
                Else
                    mi = UBound(rs_result)
                End If
                For i = 0 To mi
                    arr2(i) = rs_result(i)
                Next
            End If
            If t_index >= 0 And t_index <= UBound(arr2) Then
                t_test = arr2(t_index)
                ' Unfilled slots are Nothing and give Len 0, so only a machine code of two or more
                ' characters produces a license.
                If Len(t_test) > 1 Then
                    Dim t_codelen, subid_len, t_enc
                    Dim ra, rb, rc, r161, r162, r3, i, endtime2, serialbegin
                    Dim sb As String
                    t_enc = "01234567890ABCDEFGHIJKLMNOPQRSTUVWXYZ"
                    m_result += "<B>软件授权（激活）代码</b><br />"
                    m_result += "<textarea style=""width:350px;height:200px"" id=tx_license readonly>"
                    Randomize()
                    ' Marker positions in the code; each block is appended when the string has
                    ' grown to one less than its marker.
                    subid_len = 64
                    t_codelen = 128
                    serialbegin = 192
                    endtime2 = 256
                    r3 = 320
                    r161 = 384
                    r162 = 448 '校验
                    ra = UCase(md5(RandAnStr(0)))
                    rb = UCase(md5(RandAnStr(0)))
                    rc = UCase(md5(RandAnStr(0)))
                    m_upbegindate = m_conn.rs_users("up_date")
                    sb = ""
                    ' Setting i = Len(sb) makes the index track the string length, so Next moves i
                    ' to length + 1 and padding adds one character per pass until i lands on a
                    ' marker: at 63 characters i becomes 64, ra's 32 hex digits push the length to
                    ' 95, and padding resumes until 127 triggers rb.
                    For i = 1 To 512
                        Select Case i
                            Case subid_len
                                sb += UCase(ra)
                            Case t_codelen
                                sb += UCase(rb)
                            Case serialbegin
                                sb += UCase(md5(m_conn.m_userinfo.reg_name & ra))
                            Case endtime2
                                sb += UCase(md5(t_test & rb))
                            Case r3
                                sb += UCase(CreateDateEncode(m_upbegindate))
                            Case r161
                                sb += UCase(rc)
                            Case r162
                                sb += UCase(md5(m_conn.m_userinfo.tab_reg & rc))
                            Case Else
                                sb += Mid(t_enc, Int(Len(t_enc) * Rnd + 1), 1)
                        End Select
                        i = Len(sb)
                    Next
                    m_result += sb
                    m_result += "</textarea><br />"
                    m_result += "<table width=350><tr><td width=130>"
                    m_result += "<input type=button style=""width:100px;"" id=bt_copy value=""复制到剪贴板"" onclick=""javascript:return bt_copy_onclick()""><br />"
                    m_result += "</td><td>"
                    m_result += "<b>授权信息</b>"
                    m_result += "</td><td>"
                    m_result += "机器码：" & Server.HtmlEncode(Convert.ToString(t_test)) & "<br />"
                    m_result += "更新日期：" & m_conn.rs_users("up_date") & "<br />"
                    m_result += "</td></tr></table>"
                Else
                    m_result += "您还没有提交机器码!"
                End If
            Else
                m_result += "您还没有提交机器码!"
            End If
            lb_result.Text = m_result
        End If
    End Sub

    Private Function md5(ByVal text As String) As String
        Return System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(text, "md5")
    End Function

    Private Function RandAnStr(ByVal alen)
        Dim t_str, t_len, i
        t_str = "01234567890ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
        Randomize()
        t_len = alen
        ' A zero length picks a random length from 6 to 17.
        If t_len = 0 Then
            t_len = Int(12 * Rnd + 6)
        End If
        RandAnStr = ""
        For i = 1 To t_len
            RandAnStr &= Mid(t_str, Int(Len(t_str) * Rnd + 1), 1)
        Next
    End Function

    ''' <summary>
    ''' Offsets v1 and v2 are drawn from 20..249 and added to the year and to the month-day number;
    ''' for month 3 and day 7, "3" &amp; "07" gives 307, plus v2. Each part is the offset in hex,
    ''' the one-digit length of the next hex number, then that number, with 32 random characters
    ''' between the parts.
    ''' </summary>
    Private Function CreateDateEncode(ByVal dt)
        Dim t_result, v1, v2, v1year, mymonth, myday, v
        Dim v1hex, v2hex As String
        t_result = ""
        Randomize()
        v1 = Int(230 * Rnd) + 20
        v2 = Int(230 * Rnd) + 20
        v1year = Year(dt) + v1
        mymonth = CStr(Month(dt))
        myday = CStr(Day(dt))
        If Len(myday) = 1 Then myday = "0" & myday
        v = CInt(mymonth & myday) + v2
        v1hex = ""
        v2hex = ""
        v1hex = Hex(v1) & Len(Hex(CInt(v1year))) & Hex(CInt(v1year))
        v2hex = Hex(v2) & Len(Hex(CInt(v))) & Hex(CInt(v))
        t_result = v1hex & RandAnStr(32) & v2hex
        CreateDateEncode = t_result
    End Function

End Class
