Imports System.Web.Security

''' <summary>
''' Page_Load sets m_conn and m_update. Writesoftlist and WriteNewest write HTML straight into the
''' response and depend on that state.
''' </summary>
Public Class dowsel
    Inherits System.Web.UI.Page
    Public m_conn As inc_conn
    ''' <summary>
    ''' Holds the upgrade cutoff date as text. An empty value means no cutoff has been found yet.
    ''' </summary>
    Public m_update As String = ""
    Public rs_user As DataRow
    ''' <summary>
    ''' Line break appended after each HTML line written by Writesoftlist.
    ''' </summary>
    Public endl As String = vbNewLine
    Protected WithEvents lb_title As System.Web.UI.WebControls.Label
    Protected WithEvents lb_regname As System.Web.UI.WebControls.Label
    Protected WithEvents lb_info1 As System.Web.UI.WebControls.Label

    Private Sub this_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_conn.Dispose()
    End Sub


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        m_conn = New inc_conn(Context)
        m_conn.InitLogindata()

        If (m_conn.m_islogin = True) Then
            lb_title.Text = m_conn.m_userinfo.title_user
            lb_regname.Text = m_conn.m_userinfo.reg_name
        End If

        If (m_conn.m_islogin = True) Then
            rs_user = m_conn.rs_users
            ' When pcidtype is 0, the cutoff is up_date on the user row. Otherwise it is the
            ' latest enddate for this reg_name in the table named by tab_reg plus "_pcid".
            If (rs_user.Item("pcidtype") = 0) Then
                If (Not System.DBNull.Value.Equals(m_conn.rs_users.Item("up_date"))) Then
                    m_update = rs_user.Item("up_date")
                End If
            Else
                'reg_pcid
                Dim cmds As New OleDb.OleDbCommand
                ' OleDb binds by position, so this parameter fills the single ? in the WHERE
                ' clause.
                cmds.Parameters.Add(New System.Data.OleDb.OleDbParameter("@P1", System.Data.OleDb.OleDbType.VarWChar, 20))
                cmds.Parameters.Item("@P1").Value = m_conn.m_userinfo.reg_name
                cmds.CommandText = "select MAX(enddate) as up_date from " & m_conn.m_userinfo.tab_reg & "_pcid WHERE reg_name=?;"
                Dim re_select As OleDb.OleDbDataAdapter = m_conn.Execute_Select(cmds)
                Dim reds As New DataSet()
                re_select.Fill(reds)
                ' MAX returns one row, and that row's up_date becomes the cutoff.
                If (reds.Tables.Count > 0) Then
                    m_update = reds.Tables(0).Rows(0).Item("up_date")
                End If
                ' Releases the adapter, dataset and command through the helper.
                m_conn.DBObjDispose(re_select, reds, cmds)
            End If

            ' A known cutoff is shown to the user in red. Without one, m_update is set to
            ' tomorrow, so the release filter admits everything dated up to then.
            If (m_update <> "") Then
                lb_info1.Text = "<p><b>升级说明</b>：您可以下载 <b><font color=red>" & m_update & "</font></b> 之前发布的软件</p>"
            Else
                ' For example, a current time of 45000.25 becomes 45001.25, which is one day
                ' later, and the result is stored in m_update as text.
                m_update = Date.FromOADate(Now.ToOADate + 1.0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists the product's releases dated on or before up_date, newest first. Each row links to
    ''' startdown.ashx with the release date, its url value, the URL-encoded name and the MD5 of
    ''' reg_code.
    ''' </summary>
    Public Sub Writesoftlist(ByVal up_date As String)

        Response.Write("<p><font color=red face=Wingdings>v</font><b>下载软件</b> ( <b>解压密码[<font color=red>fenmetra.com</font>]</b> )</p>")
        Dim sql As String
        Dim tab_reg As String = m_conn.m_userinfo.tab_reg
        ' Card users list the releases stored under reg_supmail instead of their own tab_reg.
        If (m_conn.m_userinfo.iscard = True) Then
            tab_reg = "reg_supmail"
        End If
        ' A non-zero is_usebackupdb wraps the date in # delimiters, and otherwise in quotes. The
        ' date is written in the current culture's short format.
        If (m_conn.m_setting.is_usebackupdb <> 0) Then
            sql = "SELECT * from reg_softlist where softname=? and softdate<=#" & FormatDateTime(up_date, DateFormat.ShortDate) & "# order by softdate DESC;"
        Else
            sql = "SELECT * from reg_softlist where softname=? and softdate<='" & FormatDateTime(up_date, DateFormat.ShortDate) & "' order by softdate DESC;"
        End If
        Dim da_softlist As OleDb.OleDbDataAdapter
        Dim cmds As OleDb.OleDbCommand
        cmds = New OleDb.OleDbCommand
        cmds.Parameters.Add(New System.Data.OleDb.OleDbParameter("@P1", System.Data.OleDb.OleDbType.VarWChar, 50))
        ' The table name fills softname=?.
        cmds.Parameters.Item("@P1").Value = tab_reg
        cmds.CommandText = sql
        da_softlist = m_conn.Execute_Select(cmds)
        Dim ds_softlist As New DataSet
        da_softlist.Fill(ds_softlist)
        ' If no table comes back, only the header paragraph is written and the helper objects are
        ' released.
        If (ds_softlist.Tables.Count = 0) Then
            m_conn.DBObjDispose(da_softlist, ds_softlist, cmds)
            Return
        End If
        Dim dlsoft As New DataTable
        dlsoft = ds_softlist.Tables(0)


        Response.Write("<style type=""text/css"">.dlcel{border:1px solid SkyBlue;}</style>" + endl)
        Response.Write("<table border=1 cellspacing=0 cellpadding=2 style=""border-collapse: collapse; border:1px solid SkyBlue;background-color:MintCream; width:400px;"">" + endl)
        Response.Write("<tr><td width=80 class=""dlcel"">日期</td><td width=100 class=""dlcel"">版本</td><td width=70 class=""dlcel"">下载地址</td></tr>" + endl)

        Dim usname As String = Server.UrlEncode(m_conn.m_userinfo.reg_name)

        Dim regcode As String = FormsAuthentication.HashPasswordForStoringInConfigFile(m_conn.rs_users.Item("reg_code"), "md5")
        Dim rw As Object
        For Each rw In dlsoft.Rows
            Response.Write("<tr>" + endl)
            Response.Write("<td class=""dlcel"">" & rw("softdate") & "</td>" + endl)
            Response.Write("<td class=""dlcel"">" & rw("softver") & "</td>" + endl)
            ' The link passes m_userinfo.tab_reg, not the card-adjusted tab_reg, so for card users
            ' soft can differ from the softname that was queried.
            Response.Write("<td class=""dlcel""><a target=_blank href=""http://www.fenmetra.com/users_net/startdown.ashx?soft=" & m_conn.m_userinfo.tab_reg & "&softdate=" & rw("softdate") & "&downid=" & rw("url") & "&_name=" & usname & "&_code=" & regcode & """>点击下载</a></td>" + endl)
            Response.Write("</tr>" + endl)

        Next
        Response.Write("</table>" + vbNewLine)

        m_conn.DBObjDispose(da_softlist, ds_softlist, cmds)
    End Sub


    ''' <summary>
    ''' Writes the opening of a POST form to downsoft.aspx for part 1 and its closing for part 2,
    ''' but only when tab_reg is listed in poolcard. Returns True when something was written. The
    ''' closing script expects a select named sel1 inside the form.
    ''' </summary>
    Function WriteNewest(ByVal part As Integer) As Boolean
        Dim poolcard As String = "reg_supmsg;reg_supsms;reg_suppbs;"
        WriteNewest = False

        ' The match is case-insensitive, and the appended ";" requires the name to end where a
        ' list entry ends, so "reg_sup" does not match.
        If (InStr(poolcard, m_conn.m_userinfo.tab_reg & ";", CompareMethod.Text) > 0) Then
            If (part = 1) Then
                Response.Write("<p><font color=red face=Wingdings>v</font><b>下载最新版本软件</b> 请根据您的网络选择最快的下载服务器</p>")
                Response.Write("<form method=""POST"" action=""downsoft.aspx"" id=form_post>")
                WriteNewest = True
            End If
            If (part = 2) Then
                Response.Write("<input type=""submit"" value=""点击下载最新正式版"" name=""B1"">" + vbNewLine)
                Response.Write("</form>" + vbNewLine)
                Response.Write("<script type=""text/vbscript"">" + vbNewLine)
                Response.Write("    Randomize()" + vbNewLine)
                Response.Write("    Dim upperbound, lowerbound, cursel" + vbNewLine)
                Response.Write("    upperbound = form_post.sel1.length" + vbNewLine)
                Response.Write("    lowerbound = 1" + vbNewLine)
                ' The client script picks a random option. Int(n*Rnd()+1) falls in 1..n, so the
                ' selected index is 0..n-1. For example, with n=3 and Rnd 0.7, Int(3.1)=3 gives
                ' index 2.
                Response.Write("    cursel = Int((upperbound - lowerbound + 1) * Rnd() + lowerbound)" + vbNewLine)
                Response.Write("" + vbNewLine)
                Response.Write("    form_post.sel1.selectedIndex = cursel - 1" + vbNewLine)
                Response.Write("</script>" + vbNewLine)
                WriteNewest = True
            End If
        End If
    End Function
End Class
