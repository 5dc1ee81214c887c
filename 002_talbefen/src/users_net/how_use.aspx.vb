''' <summary>
''' Shows a logged-in user's registration details. Page_Load fills the title, registration name and
''' slot-count labels from inc_conn, and writeuserinfo, which reads the same m_conn and so relies on
''' Page_Load having run, writes rows directly to the response. Depending on pcidtype it shows
''' either one term date taken from up_date or a table of the user's valid machine codes from the
''' per-registration _pcid table, each with its own end date and a renewal link.
''' </summary>
Public Class how_use
    Inherits System.Web.UI.Page
    Public m_conn As inc_conn

    Private Sub this_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_conn.Dispose()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_conn = New inc_conn(Context)
        m_conn.InitLogindata()
        If m_conn.m_islogin Then
            lb_title.Text = m_conn.m_userinfo.title_user
            lb_regname.Text = m_conn.m_userinfo.reg_name
            lb_serial_num.Text = m_conn.rs_users("reg_serial_num")
        End If
    End Sub

    Public Sub writeuserinfo()
        Response.Write("<tr><td width=60>注册日期</td><td width=200><font color=red>")
        Response.Write(m_conn.rs_users("reg_date"))
        Response.Write("</font></td></tr>" & vbNewLine)
        ' A pcidtype of 0 means a single account-wide term; any other value lists per-machine
        ' terms.
        If m_conn.rs_users("pcidtype") = 0 Then
            If Not DBNull.Value.Equals(m_conn.rs_users("up_date")) Then
                Dim t_date = m_conn.rs_users("up_date")
                ' The term row appears only when up_date is later than reg_date; reg_type 0 labels
                ' it as an upgrade deadline and other types as a usage deadline, and only card
                ' users and non-zero reg_type get a notice below it.
                If t_date > m_conn.rs_users("reg_date") Then
                    If m_conn.rs_users("reg_type") = 0 Then
                        Response.Write("<tr><td>升级期限</td><td><font color=red>")
                    Else
                        Response.Write("<tr><td>使用期限</td><td><font color=red>")
                    End If
                    Response.Write(FormatDateTime(t_date, DateFormat.GeneralDate))
                    Response.Write("</td></tr>")
                    If m_conn.m_userinfo.iscard Then
                        Response.Write("<tr><td></td><td>在此日期之前可以下载和使用软件。<br /><font color=red>逾期需要重新购买月卡才能继续使用</font>。</td></tr>" & vbNewLine & vbCr)
                    Else
                        If m_conn.rs_users("reg_type") = 0 Then
                        Else
                            Response.Write("<tr><td></td><td>在此日期之前可以下载和使用软件。<br /><font color=red>逾期需要续费后才能下载和使用</font>。</td></tr>" & vbNewLine & vbCr)
                        End If
                    End If

                End If
            End If
        Else
            Dim cmd
            Dim pcid_da
            Dim ds = New System.Data.DataSet()
            Dim dt
            Dim dr
            cmd = New System.Data.OleDb.OleDbCommand
            cmd.Parameters.Add(New System.Data.OleDb.OleDbParameter("@P1", System.Data.OleDb.OleDbType.VarWChar, 20))
            cmd.Parameters("@P1").Value = m_conn.m_userinfo.reg_name
            ' The table name is tab_reg plus "_pcid"; reg_name is bound through the ? placeholder,
            ' which OleDb fills by position, and invalid=0 keeps only active rows.
            cmd.CommandText = "select * from " & m_conn.m_userinfo.tab_reg & "_pcid WHERE reg_name=? and invalid=0;"
            pcid_da = m_conn.Execute_Select(cmd)
            pcid_da.Fill(ds)
            If ds.Tables.Count > 0 Then
                dt = ds.Tables(0)
                Response.Write("<tr><td colspan=2>" & vbNewLine)
                If dt.Rows.Count > 0 Then
                    Response.Write("<table border=1 cellpadding=2 cellspacing=0 style=""border-collapse: collapse; width:100%; "">" & vbNewLine)
                    Response.Write("<tr bgColor=#aaccff><td>子帐号</td><td>机器码</td><td>备注</td><td>注册日</td><td>使用期限</td><td width=60></td></tr>" & vbNewLine)
                    Dim cou As Integer = 0
                    For Each dr In dt.Rows
                        Response.Write("<tr bgcolor=#e0f0ff>")
                        cou = cou + 1
                        ' Pads the running row number to three digits: row 7 gives PC007, row 12
                        ' gives PC012.
                        Response.Write("<td>PC" & StrDup(3 - cou.ToString.Length, "0") & cou & "</td>")
                        Response.Write("<td>" & Server.HtmlEncode(Convert.ToString(dr("pcid"))) & "</td>")
                        Response.Write("<td>" & Server.HtmlEncode(Convert.ToString(dr("remark"))) & "</td>")
                        Response.Write("<td>" & dr("begindate") & "</td>")
                        ' ToOADate values count days, so an end date more than seven days away is
                        ' shown blue; otherwise it is red, and a negative difference also adds the
                        ' expired marker.
                        If dr("enddate").ToOADate - Now.ToOADate > 7 Then
                            Response.Write("<td><font color=#3355ff>" & dr("enddate") & "</font></td>")
                        Else
                            Response.Write("<td><font color=red>" & dr("enddate"))
                            If dr("enddate").ToOADate - Now.ToOADate < 0 Then
                                Response.Write("（过期）")
                            End If
                            Response.Write("</font></td>")
                        End If

                        ' The renewal link carries softid, the registration name URL-encoded and
                        ' then passed through pub_base64encode, and the row's id as pcid.
                        Response.Write("<td align=center><a href=http://www.softpay.example/pay/pay.asp?how=11" & "&softid=" & m_conn.m_userinfo.softid & "&name=" & m_conn.pub_base64encode(Server.UrlEncode(m_conn.m_userinfo.reg_name)) & "&pcid=" & dr("id") & " target=_blank>续费</a>")
                        Response.Write("</tr>" & vbNewLine)
                    Next
                    Response.Write("</table>" & vbNewLine)
                Else
                    Response.Write("无机器码信息")
                End If
                Response.Write("</td></tr>" & vbNewLine)
            End If
            ' Releases the adapter, dataset and command once all rows are written.
            m_conn.DBObjDispose(pcid_da, ds, cmd)

        End If
    End Sub
End Class
