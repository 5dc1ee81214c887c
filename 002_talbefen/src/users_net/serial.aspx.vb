' Lets a logged-in user view and save the machine codes registered to their account. Page_Load
' loads the user record through inc_conn, splits the comma-separated reg_serial column into
' db_serial sized to the slot count, and on a posted action=save runs fun_saveresult.
' fun_saveresult validates the posted codeN fields into pcode, then calls either fun_addnew_pcode,
' which fills only empty slots, or fun_edit_pcode, which replaces every slot; both write the
' joined list and a modification time back through the shared adapter. fun_write_oldtype_pcid
' renders the form whose field names fun_saveresult reads, while fun_write_newtype_pcid lists rows
' of a separate per-account table. When us_ver is true, none of the slot loading or saving runs.
Imports System.Web
Imports System.Web.UI

Partial Public Class serial
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Created in Page_Load and shared by every method; its rs_users row, da_users adapter and
    ''' ds_users dataset are read and written in place.
    ''' </summary>
    Public m_conn As inc_conn
    Public m_pcidtype As Integer
    Public m_bsave As Boolean
    Public m_saveresult As String
    Public m_isqiye As Boolean = False
    ''' <summary>
    ''' Stored codes, one per slot, indexed from 0; after Page_Load it has at least m_maxpcid
    ''' elements, so the loops up to m_maxpcid - 1 stay in range.
    ''' </summary>
    Private db_serial() As String
    ''' <summary>
    ''' Posted codes for the current request; indices 0 to 19 are filled, and slots at or beyond
    ''' pcimax stay Nothing, which VB string comparison treats as "".
    ''' </summary>
    Private pcode(20) As String
    ''' <summary>
    ''' Number of slots shown and saved; taken from reg_serial_num, 2 when that is null, and capped
    ''' at 20.
    ''' </summary>
    Private m_maxpcid As Integer = 1
    Private endl As String = vbCrLf
    ''' <summary>
    ''' Releases the connection object that Page_Load created.
    ''' </summary>
    Private Sub this_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_conn.Dispose()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_conn = New inc_conn(Context)
        m_conn.InitLogindata()
        If m_conn.m_islogin = True Then
            lb_title.Text = m_conn.m_userinfo.title_user
            lb_regname.Text = m_conn.m_userinfo.reg_name
        End If
        If m_conn.m_islogin = True Then
            ' us_ver decides the whole flow: only when it is false are slots loaded and a save
            ' handled.
            m_isqiye = m_conn.rs_users("us_ver")
            If m_isqiye = False Then
                m_pcidtype = m_conn.rs_users("pcidtype")
                ' Runs only when the user info reports haspcid and the record's pcidtype is
                ' non-zero.
                If (m_conn.m_userinfo.haspcid = True) And Not (m_pcidtype = 0) Then
                    Dim pfun As New pub_fun
                    pfun.process_add_pcidnum(Context, m_conn.m_userinfo, m_conn.rs_users("id"))
                End If
                If Not DBNull.Value.Equals(m_conn.rs_users("reg_serial")) Then
                    ' Example: "111,222,,333" gives four slots, the third one empty.
                    db_serial = Split(m_conn.rs_users("reg_serial"), ",")
                Else
                    ' Two empty (Nothing) slots, matching the default slot count of 2.
                    ReDim db_serial(1)
                End If
                If DBNull.Value.Equals(m_conn.rs_users("reg_serial_num")) Then
                    ' With no stored slot count the page shows two slots, and fun_saveresult reads
                    ' two posted codes in that case (one for a card).
                    m_maxpcid = 2
                Else
                    m_maxpcid = m_conn.rs_users("reg_serial_num")
                End If
                ' At most the 20 slots that fun_saveresult reads and pcode holds.
                If m_maxpcid > 20 Then m_maxpcid = 20
                ' Example: "111,222" with reg_serial_num 4 has UBound 1 < 3, so the array grows to
                ' indices 0 to 4 while keeping 111 and 222, and the new slots are Nothing.
                If UBound(db_serial) < m_maxpcid - 1 Then
                    ReDim Preserve db_serial(m_maxpcid)
                End If

                ' The hidden action field written by fun_write_oldtype_pcid triggers the save; any
                ' other request only loads the data.
                If Request.Form.Get("action") = "save" Then
                    m_bsave = True
                    fun_saveresult()
                Else
                    m_bsave = False
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Validates the posted codes, chooses between filling empty slots and replacing all of them,
    ''' and shows the outcome in lb_result.
    ''' </summary>
    Sub fun_saveresult()
        Dim bsave As Boolean
        Dim bloop As Object
        Dim pcimax As Integer = 0

        If Not IsDBNull(m_conn.rs_users("reg_serial_num")) Then
            pcimax = m_conn.rs_users("reg_serial_num")
        End If
        ' Unlike Page_Load, a card user with a null slot count gets only one posted code read, so
        ' pcode(1) stays Nothing even though m_maxpcid is 2.
        If IsDBNull(m_conn.rs_users("reg_serial_num")) Then
            If m_conn.m_userinfo.iscard Then
                pcimax = 1
            Else
                pcimax = 2
            End If
        End If
        If pcimax > 20 Then
            pcimax = 20
        End If
        bsave = True
        For bloop = 0 To 19
            If pcimax > bloop Then
                pcode(bloop) = Request.Form.Get("code" & bloop)
                ' A field fails only when it is present, non-empty and not numeric; missing or
                ' blank fields pass. Example: code2 = "abc" sets bsave to False.
                If Not pcode(bloop) Is Nothing And Not IsNumeric(pcode(bloop)) AndAlso pcode(bloop) <> "" Then
                    ' Each failing field replaces the message, so only the last bad slot is
                    ' reported, numbered from 1.
                    m_saveresult = "<b>机器码" & bloop + 1 & "填写错误</b><br />"
                    m_saveresult = m_saveresult & "机器码是数字，在正式版软件登录窗口可以看到<br />"
                    m_saveresult = m_saveresult & "请不要随意填写，填写错误可能造成您不能正常登录软件<br />"
                    m_saveresult = m_saveresult & "<p><b>机器码必须是软件登录窗口上显示的，例如下图：</b></p>"
                    m_saveresult = m_saveresult & "<p><img src=/images/serialcode.gif></p>"
                    bsave = False
                End If
            End If
        Next
        If bsave = True Then
            Dim tchangeddate As Date
            ' With a null ls_modify, tchangeddate keeps the Date default, which never matches
            ' today's date.
            If Not DBNull.Value.Equals(m_conn.rs_users("ls_modify")) Then
                tchangeddate = m_conn.rs_users("ls_modify")
            End If
            Dim b_zhengshi_nochange As Boolean
            b_zhengshi_nochange = True
            ' Both the last modification and the last use must fall on today's short date to block
            ' editing; either one on another day allows a full edit.
            If FormatDateTime(tchangeddate, DateFormat.ShortDate) = FormatDateTime(Now(), DateFormat.ShortDate) Then
                If Not IsDBNull(m_conn.rs_users("lastuse")) Then
                    If FormatDateTime(m_conn.rs_users("lastuse"), DateFormat.ShortDate) = FormatDateTime(Now(), DateFormat.ShortDate) Then
                        b_zhengshi_nochange = False
                    End If
                End If
            End If

            ' Locked accounts and same-day changes may only fill empty slots; otherwise every slot
            ' is overwritten with the posted values.
            If (m_conn.m_userinfo.isserialcanchg = False) Or (b_zhengshi_nochange = False) Then
                If m_conn.m_userinfo.isserialcanchg = False Then
                    m_saveresult = "<b>注意：</b>此软件为固定电脑，不能修改机器码。<br />如果有空位，可以提交新的机器码。<br /><br />"
                Else
                    m_saveresult = "<b>注意：</b>由于今天已经提交过机器码，所以不能修改机器码。<br />如果有空位，可以提交新的机器码。<br /><br />"
                End If
                m_saveresult += fun_addnew_pcode()
            Else
                m_saveresult += fun_edit_pcode()
            End If
            m_saveresult = m_saveresult & "<hr color=gold size=1>"
            m_saveresult = m_saveresult & "<br /><b>处理完毕...</b><br />"
        End If
        ' Shows either the validation message or the save report.
        lb_result.Text = m_saveresult
    End Sub
    ''' <summary>
    ''' Copies a posted code into a slot only where the stored slot is blank, lists each slot it
    ''' filled, then saves the whole joined list.
    ''' </summary>
    Function fun_addnew_pcode()
        Dim tempstr As String = ""
        tempstr = tempstr & "<b>提交新的机器码如下：</b><br /><br />"
        tempstr = tempstr & "<hr color=gold size=1>"
        Dim bloop As Integer
        For bloop = 0 To m_maxpcid - 1
            ' Trim of Nothing gives "", and a Nothing posted code equals "", so unposted slots are
            ' never copied.
            If Trim(db_serial(bloop)) = "" And pcode(bloop) <> "" Then
                db_serial(bloop) = pcode(bloop)
                tempstr = tempstr & "机器码" & bloop + 1 & "：" & HttpUtility.HtmlEncode(pcode(bloop)) & "<br />"
            End If
        Next

        ' Any failing statement below is skipped, and Err keeps the error so it can be appended to
        ' the report instead of raising.
        On Error Resume Next
        Dim cmdb As OleDb.OleDbCommandBuilder
        ' The builder gives da_users the update command that Update needs to write the edited row.
        cmdb = New OleDb.OleDbCommandBuilder(m_conn.da_users)
        m_conn.rs_users.BeginEdit()
        m_conn.rs_users("reg_serial") = Join(db_serial, ",")
        tempstr = tempstr & HttpUtility.HtmlEncode(Join(db_serial, ","))
        m_conn.rs_users("ls_modify") = Now()
        m_conn.rs_users.EndEdit()
        m_conn.da_users.Update(m_conn.ds_users)
        ' Err is checked once, after all the writes, so an error from any of them is reported
        ' here.
        If Err.Number <> 0 Then
            tempstr = tempstr & Err.Description
        End If
        cmdb.Dispose()
        Return (tempstr)
    End Function
    ''' <summary>
    ''' Overwrites every slot with its posted value, listing "old -&gt; new" for changed slots and
    ''' the value alone for unchanged ones, then saves like fun_addnew_pcode.
    ''' </summary>
    Function fun_edit_pcode()
        Dim tempstr As String = ""
        tempstr = tempstr & "<b>机器码信息提交</b><br /><br />"
        Dim bloop As Integer
        For bloop = 0 To m_maxpcid - 1
            ' A slot whose posted code is Nothing compares equal to an empty stored slot, but
            ' replaces a filled one and becomes empty in the joined list.
            If Not db_serial(bloop) = pcode(bloop) Then
                tempstr = tempstr & "机器码" & bloop + 1 & "：" & HttpUtility.HtmlEncode(Trim(db_serial(bloop))) & " -> " & HttpUtility.HtmlEncode(pcode(bloop)) & "<br />"
                db_serial(bloop) = pcode(bloop)
            Else
                tempstr = tempstr & "机器码" & bloop + 1 & "：" & HttpUtility.HtmlEncode(pcode(bloop)) & "<br />"
            End If
        Next
        On Error Resume Next
        Dim cmdb As OleDb.OleDbCommandBuilder
        cmdb = New OleDb.OleDbCommandBuilder(m_conn.da_users)
        m_conn.rs_users.BeginEdit()
        m_conn.rs_users("reg_serial") = Join(db_serial, ",")
        m_conn.rs_users("ls_modify") = Now()
        m_conn.rs_users.EndEdit()
        m_conn.da_users.Update(m_conn.ds_users)
        If Err.Number <> 0 Then
            tempstr = tempstr & Err.Description
        End If
        cmdb.Dispose()
        Return (tempstr)
    End Function

    ''' <summary>
    ''' Renders the slot form that posts back to this page.
    ''' </summary>
    Sub fun_write_oldtype_pcid()
        Response.Write("上次修改时间：<font color=red>" & m_conn.rs_users("ls_modify") & "</font>")
        Response.Write("<br /><br />")
        Response.Write("<form id=form1 method=post action="""" onsubmit=""javascript:return form1_onsubmit()"">")
        Response.Write("<table border=0 style=""width:360px;"">" & endl)
        Dim bloop As Integer
        For bloop = 0 To m_maxpcid - 1
            ' Field names code0 to code{m_maxpcid - 1} match what fun_saveresult reads, and each
            ' field is prefilled with the stored code, HTML-encoded.
            Response.Write("<tr><td style=""width:80px;"">机器码 " & bloop + 1 & "：</td><td style=""width:280px;"">" _
            & "<input name=code" & bloop & " style=""width: 150px"" id=code" & bloop & " value=""" & _
            HttpUtility.HtmlEncode(db_serial(bloop)) & """ size=""20"">" & endl)
            ' For locked accounts each filled slot gets a button opening getlicense.aspx with its
            ' index; empty slots get a disabled button.
            If m_conn.m_userinfo.isserialcanchg = False Then
                If db_serial(bloop) <> "" Then
                    Response.Write("<input type=button style=""width:100px;"" " _
                     & "onclick=""javascript:window.open('getlicense.aspx?idx=" & bloop & "','','height=300,width=400,status=yes,toolbar=no,menubar=no,location=no,scrollbars=yes')"" value=""获取授权数据"" id=button2 name=button2>" & endl)
                Else
                    Response.Write("<input type=button style=""width:100px;"" value=""获取授权数据"" id=button1 name=button1 disabled>" & endl)
                End If
            End If
            Response.Write("</td></tr>" & endl)
        Next
        Response.Write("</table><p>")
        Response.Write("<input type=hidden value=" & m_conn.m_userinfo.softid & " name=softid>")
        Response.Write("<input type=submit style=""width:80px;"" value=""提交"">&nbsp;")
        Response.Write("<input type=reset style=""width:80px;"" value=""重置"">")
        ' Makes Page_Load call fun_saveresult when the form is submitted.
        Response.Write("<input type=hidden value=""save"" name=""action"">")
        Response.Write("</p>")
        Response.Write("</form>")
    End Sub
    ''' <summary>
    ''' Lists the account's valid rows from the separate PC id table, each with its own edit form.
    ''' </summary>
    Sub fun_write_newtype_pcid()
        Response.Write("")

        Response.Write("<table border=0 cellpadding=2 cellspacing=1 width=470 style=""border: 1px #aac0ff solid;"">")
        Response.Write("<tr bgcolor=#aaccff><td width=100 align=center>子帐号</td><td width=100>机器码</td>" _
         & "<td width=120>备注</td><td width=150>上次修改时间</td></tr>")

        Dim sql As String
        ' OleDb binds the ? placeholder by position, so the "@P1" name is used only to find the
        ' parameter and set reg_name.
        sql = "SELECT * FROM " & m_conn.m_userinfo.tab_reg & "_pcid WHERE reg_name = ? and invalid=0;"
        Dim cmdstr As OleDb.OleDbCommand
        cmdstr = New OleDb.OleDbCommand
        cmdstr.CommandText = sql
        cmdstr.Parameters.Add(New OleDb.OleDbParameter("@P1", OleDb.OleDbType.VarWChar, 20))
        cmdstr.Parameters.Item("@P1").Value = m_conn.m_userinfo.reg_name
        Dim da_c As OleDb.OleDbDataAdapter = m_conn.Execute_Select(cmdstr)
        Dim ds_c As DataSet
        ds_c = New DataSet
        da_c.Fill(ds_c)
        Dim m As DataTable
        m = ds_c.Tables(0)
        Dim pidcount As Integer = 0
        If m.Rows.Count > 0 Then
            Dim PCID As Object
            For Each PCID In m.Rows
                ' Each row posts its id, code and remark to serial_save.aspx, showing the reply in
                ' the FM_PCIDSAVE frame so this page stays loaded.
                Response.Write("<form action=serial_save.aspx method=post target=""FM_PCIDSAVE"" name=""fm_ssave" & PCID("id") & """")
                Response.Write("onsubmit=""javascrpt:fm_ssave" & PCID("id") & ".bt_submit.disabled=true;"">")
                Response.Write("<tr>")
                pidcount = pidcount + 1
                ' Pads the running count to three digits: 7 gives "PC007", 12 gives "PC012".
                Response.Write("<td align=center bgcolor=#bbddff>PC" & StrDup(3 - pidcount.ToString.Length, "0") & pidcount & "</td>")
                Response.Write("<td>")
                Response.Write("<input type=hidden name=listid value=""" & PCID("id") & """>")
                Response.Write("<input type=text name=pcid style=""width:100px"" value=""" & HttpUtility.HtmlEncode(PCID("pcid")) & """ maxlength=20>")
                Response.Write("</td>")
                Response.Write("<td>")
                Response.Write("<input type=text name=""remark"" style=""width:120px"" value=""" & HttpUtility.HtmlEncode(PCID("remark")) & """ maxlength=20>")
                Response.Write("</td>")
                Response.Write("<td><input type=submit value=""提交"" style=""width:60px"" name=""bt_submit"">")
                Response.Write("&nbsp;<input type=reset value=""重置"" style=""width:60px"" id=reset1 name=reset1>")
                Response.Write("</td>")
                Response.Write("</tr>")
                Response.Write("</form>")
            Next
        End If
        Response.Write("</table>")
        Response.Write("")
        Response.Write("<div style=""display:inline"">")
        Response.Write("<iframe name=""FM_PCIDSAVE"" src=""about:blank"" border=0 scrolling=""no"" frameborder=""0"" width=300 height=40></iframe>")
        Response.Write("</div>")
        Response.Write("<br />")
        Response.Write("<b>提示：</b>备注中可以填写任意关于此机器码的信息，用来表明这是哪台电脑。<br />")

        ' Releases the adapter, dataset and command created for the query.
        m_conn.DBObjDispose(da_c, ds_c, cmdstr)
    End Sub
End Class
