' Admin page that lists users from a table chosen per request, shows one user's details, and
' deletes checked users. Page_Load checks the admin login, prepares both data sources, and fills
' m_sinfo from the usertype query value. Every query takes its table name from m_sinfo, so it must
' be filled before SetNormalDatabase or any handler runs.
Imports System.Drawing

Partial Public Class v_users
    Inherits System.Web.UI.Page
    Public m_conn As inc_conn
    Public m_pubfun As pub_fun = New pub_fun()
    Public m_sinfo As ST_USERS_INFO = New ST_USERS_INFO

    Private Sub SetNormalDatabase()
        ' The table name is spliced in from m_sinfo.tab_reg, and rows are listed newest id first.
        Me.pub_dbserver.SelectCommand = "SELECT [id],[state], [reg_date], [reg_name], [state], [reg_serial_num], [lastuse], [reg_times], [lastver] FROM [" + m_sinfo.tab_reg + "] order by id DESC"
        Me.m_softname.Text = m_sinfo.title_user
    End Sub

    Private Sub manage_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_conn.Dispose()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_conn = New inc_conn(Me.Context)
        If m_conn.CheckAdminLogin(Me.Context) = False Then
            Response.Redirect("login.aspx")
            Response.End()
        End If
        m_conn.SetDataSourceEnv(Me.pub_dbserver)
        m_conn.SetDataSourceEnv(Me.m_db_detail)
        ' This must come before SetNormalDatabase, which reads the table from m_sinfo; a missing
        ' usertype converts to 0.
        m_conn.FillSessionInfo(Convert.ToInt16(Request("usertype")), m_sinfo)
        SetNormalDatabase()
    End Sub

    Protected Sub GridView1_DataBound(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridView1.DataBound
        Dim cnt As Integer
        Dim linedate As String
        Dim rowcolor As Color
        For cnt = 0 To GridView1.Rows.Count - 1
            ' Only rows for which GetLineColor returns True on the second cell's text get a new
            ' back color.
            linedate = GridView1.Rows(cnt).Cells(1).Text
            If m_pubfun.GetLineColor(linedate, rowcolor) <> False Then
                GridView1.Rows(cnt).BackColor = rowcolor
            End If
        Next
    End Sub

    Protected Sub GridView1_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles GridView1.RowCommand
        ' Unlike a row index, CommandArgument here is used directly as the user id.
        Dim user_id As Integer = Convert.ToInt32(e.CommandArgument)
        If e.CommandName = "showdetail" Then
            m_db_detail.SelectCommand = "SELECT * FROM [" + m_sinfo.tab_reg + "] WHERE id=" + user_id.ToString + ";"
            UpdatePanel2.DataBind()
            m_pubfun.SetLineColor(Me.GridView1, user_id)
        End If
    End Sub

    Protected Sub bt_delsel_Command(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs) Handles bt_delsel.Command
        If Len(Request("selid")) > 0 AndAlso System.Text.RegularExpressions.Regex.IsMatch(Request("selid"), "^\s*-?[0-9]+\s*(,\s*-?[0-9]+\s*)*$") Then
            Dim ids As String
            ids = Replace(Request("selid"), ",", " or id=")
            Dim out_info As String
            out_info = ""
            ' When haspcid is set, rows in the tab_reg + "_pcid" table whose reg_name matches a
            ' user being deleted go first, while the subquery can still read those users.
            If (m_sinfo.haspcid) Then
                Dim sqltxt As String
                sqltxt = ""
                ' With selid "3,7" the subquery ends "where id =3 or id=7", so both users'
                ' reg_names are matched.
                sqltxt = "delete from [" + m_sinfo.tab_reg + "_pcid] where reg_name in " + "(select reg_name from " + m_sinfo.tab_reg + " where id =" + ids + ");"
                pub_dbserver.DeleteCommand = sqltxt
                Dim pc_num As Integer = pub_dbserver.Delete()
                out_info = "<br />共删除" + pc_num.ToString + "条机器码记录。"
            End If
            pub_dbserver.DeleteCommand = "delete from [" + m_sinfo.tab_reg + "] where id=" + ids + ";"
            Dim num As Integer = pub_dbserver.Delete()
            m_info.Text = "执行删除操作，共删除" + num.ToString + "条记录。" + out_info
            UpdatePanel1.DataBind()
        End If
    End Sub

    Function GetShowEditLink(ByVal id) As Object
        Dim showedit_link As String
        showedit_link = ""
        ' Example: softid 2 and id 15 give "javascript:showedit( 2, 15, 420, 380 );".
        showedit_link += "javascript:showedit( " & Me.m_sinfo.softid & ", " & id & ", 420, 380 );"
        Return showedit_link
    End Function

    Function GetRegName(ByVal name, ByVal state) As Object
        Dim username As String
        username = ""
        ' Users with a non-zero state are shown in bold red, and the name is HTML-encoded either
        ' way.
        If state <> 0 Then
            username += "<span style=""color:red;font-weight:bold;"">"
        End If
        username += System.Web.HttpUtility.HtmlEncode(Convert.ToString(name))
        If state <> 0 Then
            username += "</span>"
        End If
        Return username
    End Function

End Class
