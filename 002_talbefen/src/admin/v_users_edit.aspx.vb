' Admin page for finding a product's registered user, by row id or by reg_name, and editing that
' record in m_detailsview. Page_Load and bt_query_Click fill m_sinfo, whose tab_reg names the
' table, and set the parameterised select. ItemCommand then re-points the select and update at the
' displayed key. ItemUpdating copies template text boxes into the new values and cancels a rename
' onto an existing name. ItemUpdated carries a rename into the machine-code table and calls
' process_add_pcidnum.
#Region " Imports "

Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web
Imports System.Web.Caching
Imports System.Web.Mail
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls

#End Region

Public Class v_users_edit
    Inherits System.Web.UI.Page

#Region " Fields"
    Public m_conn As inc_conn

    Public m_sinfo As New ST_USERS_INFO
    Public m_pubfun As New pub_fun


#End Region

    ''' <summary>
    ''' Runs on every request, postbacks included, so m_sinfo is refilled before any DetailsView
    ''' event reads tab_reg. Example: ?id=5&amp;usertype=2 selects row 5 of product 2's table and
    ''' hides the query form; when id and q_reg_name both come, the name query is set last and wins.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_conn = New inc_conn(Context)
        If Not m_conn.CheckAdminLogin(Context) Then
            Response.Redirect("login.aspx")
            Response.End()
        End If
        m_conn.SetDataSourceEnv(Me.pub_dbserver)
        Dim id = Request("id")
        Dim q_reg_name = Request("q_reg_name")
        Dim softid = Request("q_soft_id")
        ' With no name to search, the product comes from usertype instead of q_soft_id; Len of a
        ' missing value is 0.
        if Len(q_reg_name)< =0 then
        softid = Request("usertype")
        end if
        m_conn.FillSessionInfo(Convert.ToInt16(softid), m_sinfo)
        m_qform.Visible=True
        If Len(softid) > 0 Then
            If Len(id) > 0 Then
                pub_dbserver.SelectCommand = "SELECT * FROM [" & m_sinfo.tab_reg & "] WHERE id=?;"
                pub_dbserver.SelectParameters.Clear()
                pub_dbserver.SelectParameters.Add("id", id)
                m_qform.Visible = False
            End If
            If Len(q_reg_name) > 0 Then
                pub_dbserver.SelectCommand = "SELECT * FROM [" & m_sinfo.tab_reg & "] WHERE reg_name=?;"
                pub_dbserver.SelectParameters.Clear()
                pub_dbserver.SelectParameters.Add("reg_name", q_reg_name)
                ' Shows the select text in the info label; DataBound clears it once a row is
                ' found.
                m_qinfo.Text=pub_dbserver.SelectCommand 
            end if

        End If
    End Sub

    Private Sub m_detailsview_DataBound(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_detailsview.DataBound
        
        ' An empty result hides the view, and the not-found message appears only after a name
        ' search; a found row clears the label.
        If m_detailsview.Rows.Count <= 0 Then
            m_detailsview.Visible = False
            If Len(Request("q_reg_name")) > 0 Then m_qinfo.Text = "未找到"
        Else
            m_detailsview.Visible = true
            m_qinfo.Text = ""
        End If
    End Sub

    Protected Sub m_detailsview_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DetailsViewCommandEventArgs) Handles m_detailsview.ItemCommand
        ' DataKey holds the row id of the displayed record, and the select is re-pointed at that
        ' id so the bound row stays the same. OleDb fills the thirteen update placeholders by
        ' position, so the update values must follow this field list, with id last.
        Dim userid = Convert.ToInt32(m_detailsview.DataKey.Value)
        pub_dbserver.SelectCommand = "SELECT * FROM [" & m_sinfo.tab_reg & "] where id=" & userid.ToString & ";"
        If e.CommandName = "Update" Then
            pub_dbserver.UpdateCommand = "UPDATE [" & m_sinfo.tab_reg & "] SET reg_name=?, state=?, us_ver=?, reg_serial_num=?, us_name=?, us_email=?, us_inc=?, up_date=?, reg_serial=?, reg_tips=?, reg_type=?, pcidtype=? WHERE id=?"

        End If

    End Sub

    Protected Sub m_detailsview_ItemUpdating(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DetailsViewUpdateEventArgs) Handles m_detailsview.ItemUpdating

        ' These five values are read straight from the template text boxes in the view's first row
        ' and overwrite whatever NewValues held for those keys.
        Dim state As Object = CType(m_detailsview.Rows(0).FindControl("o_state"), TextBox).Text
        Dim user_ver As Object = CType(m_detailsview.Rows(0).FindControl("o_us_ver"), TextBox).Text
        Dim reg_serial_num As Object = CType(m_detailsview.Rows(0).FindControl("o_reg_serial_num"), TextBox).Text
        e.NewValues("state") = state
        e.NewValues("us_ver") = user_ver
        e.NewValues("reg_serial_num") = reg_serial_num
        Dim reg_type = CType(m_detailsview.Rows(0).FindControl("o_reg_type"), TextBox).Text

        Dim pcidtype As Object = CType(m_detailsview.Rows(0).FindControl("o_pcidtype"), TextBox).Text
        e.NewValues("reg_type") = reg_type
        e.NewValues("pcidtype") = pcidtype

        ' The duplicate check runs only when reg_name changed. A match cancels the update, so
        ' ItemUpdated does not run, and the message shows in m_qinfo.
        If e.OldValues("reg_name") <> e.NewValues("reg_name") Then
            Dim cmd = New OleDbCommand
            cmd.CommandText = "SELECT * FROM [" & m_sinfo.tab_reg & "] WHERE reg_name=?"
            cmd.Parameters.Add("@P1", OleDbType.VarWChar, 20)
            cmd.Parameters.Item("@P1").Value = e.NewValues("reg_name")
            Dim adp = m_conn.Execute_Select(cmd)
            Dim ds = New DataSet
            adp.Fill(ds)
            If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                m_qinfo.Text = "用户名已存在！"
                e.Cancel = True
                Return
            End If
        End If
    End Sub

    Protected Sub m_detailsview_ItemUpdated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DetailsViewUpdatedEventArgs) Handles m_detailsview.ItemUpdated

        ' Machine-code work runs only for products with machine codes and for records whose
        ' pcidtype is not zero (an empty pcidtype counts as zero).
        If m_sinfo.haspcid AndAlso Val(e.NewValues("pcidtype")) <> 0 Then
            ' Machine-code rows are keyed by reg_name, so a rename moves them from the old name to
            ' the new one; parameters are added new then old to match SET before WHERE.
            If e.OldValues("reg_name") <> e.NewValues("reg_name") Then
                pub_dbserver.UpdateCommand = "UPDATE [" & m_sinfo.tab_reg & "_pcid] SET reg_name=? WHERE reg_name=?;"
                pub_dbserver.UpdateParameters.Clear()
                pub_dbserver.UpdateParameters.Add("new_reg_name", CStr(e.NewValues("reg_name")))
                pub_dbserver.UpdateParameters.Add("old_reg_name", CStr(e.OldValues("reg_name")))
                m_qinfo.Text &= "更新原用户名机器码：" & pub_dbserver.Update & ";"
                pub_dbserver.Update()
            End If
            ' Passes the edited row's id and appends the returned text to the info label.
            m_qinfo.Text &= m_pubfun.process_add_pcidnum(Context, m_sinfo, CInt(m_detailsview.DataKey(0)))
            
        End If
    End Sub

    ''' <summary>
    ''' Unlike Page_Load, this takes the product only from q_soft_id and queries only when both it
    ''' and q_reg_name are given; otherwise the select set by Page_Load stays in force.
    ''' </summary>
    Private Sub bt_query_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bt_query.Click
        Dim q_reg_name = Request("q_reg_name")
        Dim softid = Request("q_soft_id")
        m_conn.FillSessionInfo(Convert.ToInt16(softid), m_sinfo)
        m_qform.Visible=True
        If Len(softid) > 0 AndAlso len(q_reg_name) > 0 then
            pub_dbserver.SelectCommand = "SELECT * FROM [" & m_sinfo.tab_reg & "] WHERE reg_name=?;"
            pub_dbserver.SelectParameters.Clear()
            pub_dbserver.SelectParameters.Add("reg_name", q_reg_name)
                m_detailsview.Visible = True
        end if

    End Sub
End Class
