' Admin page that lists regmoney records newest first, shows one record in a details view, and
' deletes checked records. Page_Load checks the admin login, prepares both data sources through
' m_conn and sets the list query. Grid and details events then build the detail query from a
' record id. m_conn is created per request and disposed with the page.
Imports System.Drawing

Public Class v_regmoney
    Inherits System.Web.UI.Page
    Public m_conn As inc_conn
    Public m_pubfun As pub_fun = New pub_fun()

    Private Sub SetNormalDatabase()
        Me.pub_dbserver.SelectCommand = "SELECT id, money, wdate, name, bank, soft, result FROM regmoney order by wdate DESC"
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
        SetNormalDatabase()
    End Sub

    Protected Sub bt_delsel_Command(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs) Handles bt_delsel.Command
        ' selid must be a comma list of integers, optionally signed and spaced; an empty or
        ' non-matching value deletes nothing.
        If Len(Request("selid")) > 0 AndAlso System.Text.RegularExpressions.Regex.IsMatch(Request("selid"), "^\s*-?[0-9]+\s*(,\s*-?[0-9]+\s*)*$") Then
            ' "3, 7" becomes "delete from [regmoney] where id=3 or id= 7;", with one OR clause per
            ' comma.
            pub_dbserver.DeleteCommand = "delete from [regmoney] where id=" + Replace(Request("selid"), ",", " or id=") + ";"
            Dim num As Integer = pub_dbserver.Delete()
            m_info.Text = "执行删除操作，共删除" + num.ToString + "条记录。"
            SetNormalDatabase()
            UpdatePanel1.DataBind()
        End If
    End Sub

    Protected Sub GridView1_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles GridView1.RowCommand
        If e.CommandName = "showdetail" Then
            ' CommandArgument is the row index, and DataKeys maps it to the record id.
            Dim index As Integer = Convert.ToInt32(e.CommandArgument)
            Dim cur_id As Integer = Convert.ToInt32(GridView1.DataKeys(index).Value)
            m_db_detail.SelectCommand = "select * from [regmoney] where id=" + cur_id.ToString + ";"
            UpdatePanel2.DataBind()
            m_pubfun.SetLineColor(Me.GridView1, cur_id)
        End If
    End Sub

    Protected Sub DetailsView1_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DetailsViewCommandEventArgs) Handles DetailsView1.ItemCommand
        Dim index As Integer = Convert.ToInt32(e.CommandArgument)
        ' Rebuilds the detail query from the details view's current key, so the command works on
        ' the record it shows.
        Dim cur_id As Integer = Convert.ToInt32(DetailsView1.DataKey.Value)
        m_db_detail.SelectCommand = "select * from [regmoney] where id=" + cur_id.ToString + ";"
        If e.CommandName = "Update" Then
            ' The two ? markers are filled by position: result first, then id.
            m_db_detail.UpdateCommand = "Update [regmoney] SET result=? where id=?;"
        End If
    End Sub

    Protected Sub GridView1_DataBound(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridView1.DataBound
        Dim cnt As Integer
        Dim linedate As String
        Dim rowcolor As Color
        For cnt = 0 To GridView1.Rows.Count - 1
            ' The second cell's text goes to GetLineColor, and the row is recolored only when that
            ' call returns True.
            linedate = GridView1.Rows(cnt).Cells(1).Text
            If m_pubfun.GetLineColor(linedate, rowcolor) <> False Then
                GridView1.Rows(cnt).BackColor = rowcolor
            End If
        Next
    End Sub

    Private Sub DetailsView1_ItemUpdating(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DetailsViewUpdateEventArgs) Handles DetailsView1.ItemUpdating
        Dim ntb As System.Web.UI.WebControls.TextBox = DetailsView1.FindControl("result")
        ' Puts the template TextBox text into the result value that fills the first ? marker.
        e.NewValues("result") = ntb.Text
    End Sub
End Class
