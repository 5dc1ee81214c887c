Imports System.Web
Imports System.Web.Security
Imports System.Data.OleDb
Partial Public Class login
    Inherits System.Web.UI.Page

    Public pub_islogin As Boolean = False
    Public pub_errtext As String
    Public m_conn As inc_conn

    Dim rs_pub As DataRow


    ''' <summary>
    ''' m_conn is created in Page_Load and disposed here when the page is disposed, so the many
    ''' early Exit Sub paths need not release it.
    ''' </summary>
    Private Sub this_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_conn.Dispose()
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_conn = New inc_conn(Me.Context)


        Dim m_reg_name As String
        Dim l_reg_code, l_reg_codehash As String
        Dim l_strTmp As String

        Dim l_orgpwd() As Byte

        Dim cmm_pub As OleDbCommand
        Dim oada_pub As OleDbDataAdapter
        Dim ds_pub As DataSet

        Dim cookie As HttpCookie

        Dim loginid As Object

        m_reg_name = Request("reg_name")

        l_reg_code = Request("reg_code")
        Dim m_softid As Integer = Request("softid")
        ' Values come through Request (form or query) first. When reg_name is empty there, all
        ' three are read again from the query string alone.
        If Len(m_reg_name) = 0 Then
            m_reg_name = Request.QueryString.Get("reg_name")
            l_reg_code = Request.QueryString("reg_code")
            m_softid = Request.QueryString("softid")
        End If


        If IsNumeric(m_softid) Then
            m_softid = System.Convert.ToInt16(m_softid)
        Else
            Exit Sub
        End If

        '处理网上下载的情况
        If Left(m_reg_name, 4) = "WSMC" And Len(m_reg_name) = 16 Then
            'WSMC-str_re-TY,前5位代表是否尝试版本,后面的代表年份，
            If Mid(m_reg_name, 9, 1) = "Y" Then
                ' Mid is 1-based, so for a 16-character name such as WSMC1234Y5678901 the ninth
                ' character is Y and softid becomes 8. Any other ninth character gives 7, whatever
                ' softid was sent.
                m_softid = 8
            Else
                m_softid = 7
            End If
        End If


        Dim lsf_login As String = Request.QueryString("softlogin")
        ' Requests without softlogin=true need reg_name, reg_code and ext_code. ext_code must
        ' equal the four digits extcode.ashx put in the session, and removing them after a match
        ' lets each image's code serve once.
        If lsf_login <> "true" Then
            '从用户登录页面过来的
            Dim l_ext As String


            l_ext = Request.Form.Get("ext_code")

            If m_reg_name = "" Or l_reg_code = "" Or l_ext = "" Then Exit Sub

            If l_ext <> Session("user_extcode") Then
                Me.pub_errtext = "附加码错误！"
                Exit Sub
            Else
                Session.Remove("user_extcode")
            End If
        End If

        '下面判断软件的类型
        m_conn.m_userinfo = New ST_USERS_INFO
        m_conn.m_userinfo.softid = m_softid
        m_conn.m_userinfo.reg_name = m_reg_name

        ' The query below reads its table name from m_userinfo.tab_reg after this call, so this
        ' call must come first.
        m_conn.FillSessionInfo(CInt(m_softid), m_conn.m_userinfo)

        '开始连接数据库做检查
        On Error Resume Next
        ' Under On Error Resume Next, failures of Execute_Select or Fill reach the Err checks,
        ' which return with Err.Description as the message.
        ds_pub = New DataSet()
        cmm_pub = New OleDbCommand()
        cmm_pub.CommandText = "select * from " & m_conn.m_userinfo.tab_reg & " where reg_name=?;"
        cmm_pub.Parameters.Add(New OleDbParameter("@P1", OleDbType.VarWChar, 20))
        cmm_pub.Parameters("@P1").Value = m_reg_name

        oada_pub = m_conn.Execute_Select(cmm_pub)
        If Err.Number <> 0 Then
            pub_errtext = Err.Description
            Exit Sub
        End If
        oada_pub.Fill(ds_pub)
        If Err.Number <> 0 Then
            pub_errtext = Err.Description
            Exit Sub
        End If
        On Error GoTo 0

        If ds_pub.Tables.Count = 0 Then
            pub_errtext = "数据库打开失败！"
            Exit Sub
        End If

        If ds_pub.Tables(0).Rows.Count = 0 Then
            pub_errtext = "用户名、注册码错误！"
            If m_conn.m_userinfo.iscard Then pub_errtext = "卡号或密码错误！"
            Exit Sub
        End If
        rs_pub = ds_pub.Tables(0).Rows(0)
        ''''比较密码 

        l_orgpwd = Convert.FromBase64String(rs_pub("reg_code"))
        ' reg_code is stored as Base64 of code-page 936 (GBK) bytes. Decoding gives the plain
        ' code, which the form path compares with reg_code as it is.
        l_strTmp = System.Text.Encoding.GetEncoding(936).GetString(l_orgpwd)

        l_reg_codehash = l_reg_code

        If lsf_login = "true" Then
            '转换为md5 并小写
            l_strTmp = FormsAuthentication.HashPasswordForStoringInConfigFile(l_strTmp, "md5")
        End If

        ' Text comparison ignores case, so a lowercase hex MD5 in reg_code still matches the
        ' uppercase hex that HashPasswordForStoringInConfigFile returns.
        If StrComp(l_reg_code, l_strTmp, CompareMethod.Text) <> 0 Then
            pub_errtext = "用户名、注册码错误！"
            If m_conn.m_userinfo.iscard Then pub_errtext = "卡号或密码错误！"
            Exit Sub
        End If

        If CInt(rs_pub("state")) = 1 Then
            ' Real CR and LF in reg_tips become the two-character escapes \r and \n, matching the
            ' literal \r\n\r\n placed before them.
            pub_errtext = Replace("你的帐户已经被停用！\r\n\r\n" & rs_pub("reg_tips"), Chr(13), "\r")
            pub_errtext = Replace(pub_errtext, Chr(10), "\n")

            Exit Sub
        End If

        '可以登陆了
        pub_islogin = True

        '基于时间的软件要处理下
        If m_softid = 7 Then
            ' An account whose up_date is at least 364 days after reg_date moves to softid 8 and
            ' has its session info refilled. Dates 365 days apart give 8, while 363 days keep 7.
            Dim s1, s2 As Date
            Dim s3 As TimeSpan
            s1 = CDate(rs_pub("reg_date"))
            s2 = CDate(rs_pub("up_date"))
            s3 = New TimeSpan(s2.Ticks - s1.Ticks)

            If s3.TotalDays >= 364 Then
                m_softid = 8
                m_conn.m_userinfo.softid = m_softid
                m_conn.FillSessionInfo(CInt(m_softid), m_conn.m_userinfo)
            End If

        End If

        '产生安全加密码
        Dim l_rndbytes(15) As Byte
        Using l_rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            l_rng.GetBytes(l_rndbytes)
        End Using
        ' The 16 random bytes give a 32-character hex id, stored in both Session("user_loginid")
        ' and the seid cookie.
        loginid = BitConverter.ToString(l_rndbytes).Replace("-", "")

        Session("user_data") = m_conn.m_userinfo
        Session("user_loginid") = loginid

        '个软件独立sesion变量

        Session.Timeout = 5
        cookie = New System.Web.HttpCookie("seid", CStr(loginid))
        Response.Cookies.Add(cookie)

        m_conn.DBObjDispose(oada_pub, ds_pub, cmm_pub)

    End Sub

End Class
