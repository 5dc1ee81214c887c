' Lists payment records from the pay table whose order number holds the requested id between
' hyphens, and supports bulk delete, per-row detail and edit views, and date-based row colouring,
' all for logged-in admins only. Page_Load has to run first: it checks the login, prepares all
' three data sources and then installs the list query, and the command handlers later reuse that
' connection and query. For id 10141 it also builds an HTML summary of last week's settlement and
' the current balances from three SUM queries.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class v_orderlist
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Created in Page_Load and disposed with the page, so it lives for one request.
    ''' </summary>
    Public m_conn As inc_conn
    Public m_pubfun As pub_fun = New pub_fun()

    ''' <summary>
    ''' Relies on Page_Load having created the connection.
    ''' </summary>
    Private Sub manage_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Call m_conn.Dispose()
    End Sub

    Private Sub SetNormalDatabase()
        'db select
        If pub_dbserver.SelectParameters.Count = 0 Then
            pub_dbserver.SelectParameters.Add("Bank", "%-" & Request("id") & "-%")
        End If
        pub_dbserver.SelectCommand = "SELECT id, date, orderno, soft, amount, state_code, state_msg, msg, user_num, pdate FROM pay WHERE orderno like ? order by [date] DESC"
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.m_conn = New inc_conn(Me.Context)
        ' Response.End stops the page, so nothing below runs for a visitor who is not logged in.
        If m_conn.CheckAdminLogin(Me.Context) = False Then
            Response.Redirect("login.aspx")
            Response.End()
        End If

        ' Each data source is prepared before SetNormalDatabase or any binding uses it.
        Call m_conn.SetDataSourceEnv(pub_dbserver)
        Call m_conn.SetDataSourceEnv(m_db_detail)
        Call m_conn.SetDataSourceEnv(m_db_edit)

        SetNormalDatabase()

        If Request("id") = "10141" Then
            Call GetEbankInfo()
            m_income.Visible = True
        End If

    End Sub

    Private Sub GetEbankInfo()
        Dim nowday As Date
        Dim i, j As Single, countday As Single
        Dim day_i, day_j
        Dim sqltext As String
        Dim i_cmd1 As OleDb.OleDbCommand
        Dim i_ds As DataSet
        Dim i_da As OleDb.OleDbDataAdapter
        Dim start_day, end_day

        ' The settlement week always starts on a Wednesday. On Wednesday day_j is 0, so the week
        ' runs from 14 to 7 days back. On Monday day_i becomes 7 and day_j 5, giving 19 to 12 days
        ' back. On Sunday day_i stays -1 and day_j is -3, giving 11 to 4 days back.
        day_i = Now.DayOfWeek - 1
        If day_i = 0 Then
            day_i = 7
        End If
        day_j = day_i - 2

        ' Passing the date through the short date string drops the time, so nowday is midnight
        ' today and the daily bounds cover whole days.
        nowday = FormatDateTime(Now, DateFormat.ShortDate)

        start_day = nowday.AddDays(-14 - day_j)
        end_day = nowday.AddDays(-7 - day_j)

        i_cmd1 = New OleDb.OleDbCommand
        i_ds = New DataSet

        'compute the sbfee '上周结算帐户余额统计
        sqltext = "SELECT sum(amount) as a from pay where state_code=20 and date>='" & start_day & "' and date<'" & end_day _
            & "' and orderno like '%-10141-%'"
        i_cmd1.CommandText = sqltext
        i_da = m_conn.Execute_Select(i_cmd1)
        i_da.Fill(i_ds)
        ' SUM returns one row even when nothing matches, but its value is then DBNull and the
        ' total stays 0.
        If i_ds.Tables.Count > 0 Then
            If Not (i_ds.Tables(0).Rows(0).Item("a") Is System.DBNull.Value) Then
                i = i_ds.Tables(0).Rows(0).Item("a")
            End If
        End If

        'compute the sbfee '截止到当天今日付款帐户余额统计
        sqltext = "SELECT sum(amount) as a from pay where state_code=20 and date>='" & nowday _
            & "' and date<'" & nowday.AddDays(1) & "' and orderno like '%-10141-%'"
        ' Clear empties the rows but keeps the table, so the next Fill puts its result back at
        ' Rows(0), column a.
        i_ds.Clear()
        i_cmd1.CommandText = sqltext
        i_da = m_conn.Execute_Select(i_cmd1)
        i_da.Fill(i_ds)
        If i_ds.Tables.Count > 0 Then
            If Not (i_ds.Tables(0).Rows(0).Item("a") Is System.DBNull.Value) Then
                countday = i_ds.Tables(0).Rows(0).Item("a")
            End If
        End If

        'compute the sbfee '今日入帐
        sqltext = "SELECT sum(amount) as a from pay where state_code=20 and date>='" & start_day & "' and orderno like '%-10141-%'"
        ' This third sum has no upper date bound, so j includes today's payments. The table can
        ' therefore show j minus countday as the balance before today.
        i_ds.Clear()
        i_cmd1.CommandText = sqltext
        i_da = m_conn.Execute_Select(i_cmd1)
        i_da.Fill(i_ds)
        If i_ds.Tables.Count > 0 Then
            If Not (i_ds.Tables(0).Rows(0).Item("a") Is System.DBNull.Value) Then
                j = i_ds.Tables(0).Rows(0).Item("a")
            End If
        End If

        sqltext = ""
        sqltext = sqltext & "<table border=1 cellpadding=2 cellspacing=0 class=""td_detail"" style=""border-collapse: collapse; background-color:white;"">"
        sqltext = sqltext & "<tr><td colspan=3 class=""td_detail"">"
        ' Weekday counts Sunday as 1, so the Wednesday start shows 3 and the Tuesday before
        ' end_day shows 2.
        sqltext = sqltext & "结算日期：" & start_day & " 到 " & end_day.AddDays(-1) & " （星期" & (Weekday(start_day) - 1) & " - 星期" & (Weekday(end_day.AddDays(-1)) - 1) & "）</td></tr>"

        'compute the sbfee '帐户金额：132.4+20=152.4
        sqltext = sqltext & "<tr><td class=""td_detail"">结算金额：" & i & "</td>"
        ' Example: with i=100, j=152.4 and countday=20, this shows 132.4+20=152.4, and the next
        ' cell shows 52.4+20=72.4 after settlement.
        sqltext = sqltext & "<td class=""td_detail"">帐户金额：" & j - countday & "+" & countday & "=" & j & "</td>"
        sqltext = sqltext & "<td class=""td_detail"">结算后余额：" & j - i - countday & "+" & countday & "=" & j - i & "</td></tr>"
        ' The second row repeats those figures at 99 percent, about 99, 131.076 and 51.876 for the
        ' example above.
        sqltext = sqltext & "<tr><td class=""td_detail"">结算金额：" & i * 0.99 & "</td>"
        sqltext = sqltext & "<td class=""td_detail"">帐户金额：" & (j - countday) * 0.99 & "</td>"
        sqltext = sqltext & "<td class=""td_detail"">结算后余额：" & (j - i - countday) * 0.99 & "</td></tr>"
        sqltext = sqltext & "</table><br>"

        m_income.Text = sqltext
    End Sub

    Protected Sub bt_delsel_Command(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs) Handles bt_delsel.Command
        Dim rows As Integer
        If Len(Request("selid")) > 0 Then
            Dim idlist As New List(Of String)
            Dim idvalue As Integer
            ' Entries that do not parse as integers are dropped, and the rest are joined into
            ' "id=1 or id=2" form for the delete.
            For Each selid As String In Split(Request("selid"), ",")
                If Integer.TryParse(Trim(selid), idvalue) Then
                    idlist.Add(idvalue.ToString())
                End If
            Next
            pub_dbserver.DeleteCommand = "delete from [pay] where id=" & String.Join(" or id=", idlist) & ";"
            rows = pub_dbserver.Delete()

            m_info.Text = "执行删除操作，共删除" & rows.ToString() & "条记录。"
            ' Restores the list query before rebinding, so the panel shows the remaining rows.
            SetNormalDatabase()

            UpdatePanel1.DataBind()
        End If
    End Sub

    Protected Sub GridView1_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles GridView1.RowCommand
        Dim index As Integer, cur_id As Integer
        ' CommandArgument carries the row index, which is used to look up the record id in
        ' DataKeys.
        index = Convert.ToInt32(e.CommandArgument)
        cur_id = Convert.ToInt32(GridView1.DataKeys(index).Value)
        ' Loads the full record into the detail panel and passes the id to SetLineColor for the
        ' grid.
        If e.CommandName = "showdetail" Then
            m_db_detail.SelectCommand = "select * from [pay] where id=" & cur_id.ToString() & ";"
            UpdatePanel2.DataBind()

            'add color on table
            m_pubfun.SetLineColor(GridView1, cur_id)
        End If
        If e.CommandName = "showedit" Then
            m_db_edit.SelectCommand = "select id, state_code, state_msg, msg, result from [pay] where id=" & cur_id.ToString() & ";"
            UpdatePanel3.DataBind()
        End If
    End Sub

    Protected Sub DetailsView_Edit_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DetailsViewCommandEventArgs) Handles DetailsView_Edit.ItemCommand
        Dim index As Integer, cur_id As Integer
        index = Convert.ToInt32(e.CommandArgument)
        ' The select is set again on every command, so the edit view stays on the record whose key
        ' it holds. The ? placeholders in the update are positional and are filled in the order
        ' state_code, state_msg, msg, result, id.
        cur_id = Convert.ToInt32(DetailsView_Edit.DataKey.Value)
        m_db_edit.SelectCommand = "select id, state_code, state_msg, msg, result from [pay] where id=" & cur_id.ToString() & ";"
        If e.CommandName = "Update" Then
            m_db_edit.UpdateCommand = "Update [pay] set state_code=?, state_msg=?, msg=?, result=? where id=?"
        End If
    End Sub

    Protected Sub GridView1_DataBound(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridView1.DataBound
        Dim linedate As String
        Dim i As Integer
        Dim fontcolor As Color
        For i = 0 To GridView1.Rows.Count - 1
            ' Cell 2 is tried as the date first, with cell 1 as the fallback. A row is recoloured
            ' only when GetLineColor returns true and supplies the colour.
            linedate = GridView1.Rows(i).Cells(2).Text
            If IsDate(linedate) = False Then
                linedate = GridView1.Rows(i).Cells(1).Text
            End If

            If (m_pubfun.GetLineColor(linedate, fontcolor) <> False) Then
                GridView1.Rows(i).BackColor = fontcolor
            End If
        Next
    End Sub

End Class
