Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Security
Imports System.Data
Imports System.Data.OleDb
Imports System.Text
Imports System.Net.Mail

Partial Class m_order_reg
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Connection helper, created per request in Page_Load and released in the Disposed handler; it
    ''' also performs the admin login check.
    ''' </summary>
    Dim m_conn As inc_conn
    Dim m_pfun As New pub_fun
    ''' <summary>
    ''' Releases the connection helper when the page object is torn down; relies on Page_Load having
    ''' assigned m_conn.
    ''' </summary>
    Private Sub manage_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_conn.Dispose()
    End Sub
    ''' <summary>
    ''' Takes 8 cryptographically random bytes as an unsigned value and reduces it modulo range, so
    ''' the result lies from minValue to minValue + range - 1; range must be positive. For (1000000,
    ''' 9000001) that is 1000000 to 10000000.
    ''' </summary>
    Private Shared Function NextRandomLong(ByVal minValue As Long, ByVal range As Long) As Long
        Dim buf(7) As Byte
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(buf)
        End Using
        Dim v As ULong = System.BitConverter.ToUInt64(buf, 0)
        Return minValue + CLng(v Mod CULng(range))
    End Function
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_conn = New inc_conn(Context)
        ' Non-admins are redirected to the login page, and Response.End stops the request before
        ' any click handler runs.
        If Not m_conn.CheckAdminLogin(Context) Then
            Response.Redirect("login.aspx")
            Response.End()
        End If
    End Sub

    Protected Sub bt_order_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bt_order.Click
        ' softid selects the product; its registration table, pcid flag and name come from
        ' FillSessionInfo below.
        Dim softid = CType(Request("softid"), Integer)
        Dim username = Trim(Request("username"))
        Dim uvar = CType(Request("ver"), Integer)
        Dim othermsg = Request("othermsg")
        Dim useremail = Trim(Request("email"))
        ' A blank username or email ends the order silently, with no message shown.
        If Len(username) = 0 Or Len(uvar) = 0 Or Len(softid) = 0 Or Len(useremail) = 0 Then
            Exit Sub
        End If
        ' Products 7 and 8 ignore the typed name and get a generated one: "WSMC", whole UTC days
        ' since the OLE Automation date base in hex, M or Y, then a random number. For example,
        ' 45000 days and 1234567 give WSMCAFC8M1234567.
        If softid = 7 Or softid = 8 Then
            Dim dt_base = New DateTime(1899, 12, 30)
            Dim dt_now = Now().ToUniversalTime
            Dim dt_span = New TimeSpan(dt_now.Ticks - dt_base.Ticks)
            Dim lx = NextRandomLong(1000000, 9000001)
            Dim tp = "M"
            If softid = 8 Then
                tp = "Y"
            End If
            username = "WSMC" + Hex(dt_span.TotalDays) + tp + CStr(lx)
        End If

        Dim tsInfo = New ST_USERS_INFO
        m_conn.FillSessionInfo(softid, tsInfo)

        Dim cmd01 = New OleDbCommand
        ' One query both checks that the name is free and supplies the table schema that NewRow
        ' and the command builder use for the insert.
        cmd01.CommandText = "SELECT * FROM [" + tsInfo.tab_reg + "] WHERE reg_name=?;"
        cmd01.Parameters.Add(New OleDbParameter("@P1", OleDbType.VarWChar, 20))
        cmd01.Parameters("@P1").Value = username
        Dim adp01 As OleDbDataAdapter = m_conn.Execute_Select(cmd01)

        Dim ds As DataSet = New DataSet()
        adp01.Fill(ds)

        Dim regexists As Boolean = False
        If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            regexists = True
        End If

        If regexists Then
            m_info.Text = "<script type=""text/javascript"">window.alert(""用户名已存在！"");</script>"
        Else
            m_ordertable.Visible = False

            ' The builder derives an INSERT from the SELECT, so that adp01.Update can write the
            ' new row.
            Dim cmdbuilder As OleDbCommandBuilder = New OleDbCommandBuilder(adp01)
            Dim row01 As DataRow = ds.Tables(0).NewRow()
            ' lid becomes the row id only for other products, but it is passed to the pcid step
            ' for every product.
            Dim lid As Integer = m_pfun.GetTabListId(tsInfo.tab_reg, m_conn)
            Dim regcode As String
            ' Product 7 expires after 30 days and product 8 after 365 days, each with an
            ' 8-character code. Any other product gets one year, a 20-character code and a fixed
            ' agent value.
            If softid = 7 Then
                regcode = m_pfun.GetRandStr(8)
                row01("pcidtype") = 0
                row01("up_date") = FormatDateTime(Now.AddDays(30), DateFormat.ShortDate)
            ElseIf softid = 8 Then
                regcode = m_pfun.GetRandStr(8)
                row01("pcidtype") = 0
                row01("up_date") = FormatDateTime(Now.AddDays(365), DateFormat.ShortDate)
            Else
                row01("id") = lid
                regcode = m_pfun.GetRandStr(20)
                If tsInfo.haspcid Then
                    row01("pcidtype") = 1
                End If
                row01("up_date") = FormatDateTime(Now.AddYears(1), DateFormat.ShortDate)
                row01("agent") = "110001"
            End If

            ' The code is stored as Base64 of its bytes in the system default encoding, while the
            ' plain code is what the mail and the page show.
            row01("reg_code") = Convert.ToBase64String(Encoding.Default.GetBytes(regcode))
            row01("reg_name") = username
            row01("us_email") = useremail
            row01("reg_date") = Now
            row01("state") = 0  '' 0-正常
            row01("reg_type") = 1   '' 0-测试，1已注册，2使用到期
            row01("us_ver") = 0  '' 版本
            row01("reg_serial_num") = uvar  ''注册类型0-1次，1-不限
            row01("reg_times") = 0  '' 剩余次数
            ' When the product uses pcid, this overrides the 0 set for products 7 and 8.
            If tsInfo.haspcid Then
                row01("pcidtype") = 1   ''解除绑定，允许再次绑定
            End If

            ds.Tables(0).Rows.Add(row01)
            ' Inserts the single added row through the builder-generated command.
            adp01.Update(ds)

            ' The pcid step runs only after the row is saved, and its output is prepended to the
            ' page message.
            If tsInfo.haspcid Then
                tsInfo.reg_name = username
                m_info.Text &= m_pfun.process_add_pcidnum(Context, tsInfo, lid)
            End If

            Dim mailmsg As String = "您好，感谢您注册我们的软件 " + tsInfo.softname + vbCrLf + vbCrLf
            mailmsg += "用户名：" + username + vbCrLf
            mailmsg += "注册码：" + regcode + vbCrLf + vbCrLf
            mailmsg += "请根据软件的不同登录客户中心下载软件或直接注册您使用的软件。" + vbCrLf
            mailmsg += "登录网站客户中心，阅读里边的使用说明，按步骤下载、使用软件。" + vbCrLf + vbCrLf

            ' The extra message from the form is inserted into the mail as typed.
            mailmsg += othermsg + vbCrLf + vbCrLf
            mailmsg += "示例工作室 " + Now()

            If useremail <> "" Then
                m_info.Text += "发送邮件到 " + useremail + " ..."
                Dim mail_errormsg = ""
                ' On failure, the error text returned through mail_errormsg is shown after the
                ' failure marker.
                If m_pfun.Send_Mail(Context, useremail, "软件注册信息", mailmsg, mail_errormsg) Then
                    m_info.Text += "OK<br />"
                Else
                    m_info.Text += "Faild <br />"
                    m_info.Text += mail_errormsg
                End If
            End If

            m_info.Text += "<br />"
            m_info.Text += "用户名：" + username + "<br />"
            m_info.Text += "注册码：" + regcode + "<br /><br />"
            m_info.Text += "请根据软件的不同登录客户中心下载软件或直接注册您使用的软件。<br />"
            m_info.Text += "登录网站客户中心，阅读里边的使用说明，按步骤下载、使用软件。<br />"
        End If
        ds.Dispose()
    End Sub
End Class
