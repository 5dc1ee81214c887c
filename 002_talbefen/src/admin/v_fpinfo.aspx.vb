' Lets a signed-in administrator browse, edit and delete fp_info records. GridView1 lists the rows
' through pub_dbserver. Choosing showedit on a row loads that record into DetailsView_Edit through
' m_db_edit; that view's commands keep it on the same id, and an update writes fp_state and
' remark. Rows posted together as selid are deleted in one statement.
Imports System.Web.UI.WebControls

Partial Public Class v_fpinfo
    Inherits System.Web.UI.Page
    Public m_conn As inc_conn
    Public m_bshowdetail As Boolean = False
    Public m_showdetailjs As String = ""
    Public m_pubfun As New pub_fun
    Private Sub manage_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles Me.Disposed
        m_conn.Dispose()
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_conn = New inc_conn(Context)
        If m_conn.CheckAdminLogin(Context) = False Then
            Response.Redirect("login.aspx")
            Response.End()
        End If

        m_conn.SetDataSourceEnv(m_db_edit)
        m_conn.SetDataSourceEnv(pub_dbserver)
    End Sub
    ''' <summary>
    ''' Maps the four known operation codes to short labels. Any other code, including an empty one,
    ''' comes back unchanged.
    ''' </summary>
    Function GetOperString(ByVal oper As String)
        Dim str As String = ""
        Select Case (oper)
            Case "ADD USER"
                str = "注册"
            Case "CHG REG_SERIAL_NUM"
                str = "电脑+"
            Case "CHG UP_DATE"
                str = "续费+"
            Case "CHG REG_NAME"
                str = "改名"
            Case Else
                str = oper
        End Select
        Return (str)
    End Function
    Protected Sub bt_delsel_Command(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs) Handles bt_delsel.Command
        If (Len(Request("selid")) > 0) = False Then Exit Sub
        Dim ids As New List(Of String)
        ' Only parts that parse as integers are kept, written back from the parsed number. So "3,
        ' x,7" yields delete from [fp_info] where id=3 or id=7; and a list with no numbers deletes
        ' nothing.
        For Each selpart As String In Split(Request("selid"), ",")
            Dim selid As Integer
            If Integer.TryParse(Trim(selpart), selid) Then ids.Add(selid.ToString())
        Next
        If ids.Count = 0 Then Exit Sub
        pub_dbserver.DeleteCommand = "delete from [fp_info] where id=" + _
                        String.Join(" or id=", ids) + ";"
        m_info.Text = "执行删除操作，共删除" + pub_dbserver.Delete().ToString() + "条记录。"
        UpdatePanel1.DataBind()
    End Sub
    Protected Sub GridView1_RowCommand(ByVal sender As Object, _
        ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles GridView1.RowCommand
        Dim cur_id As Integer

        ' Every command on the grid must carry a numeric CommandArgument, since Convert.ToInt32
        ' throws otherwise.
        cur_id = Convert.ToInt32(e.CommandArgument)
        If e.CommandName = "showedit" Then
            m_db_edit.SelectCommand = "select * from [fp_info] where id=" + _
                cur_id.ToString() + ";"
            UpdatePanel3.DataBind()

            m_pubfun.SetLineColor(GridView1, cur_id)
        End If
    End Sub
    Protected Sub DetailsView_Edit_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DetailsViewCommandEventArgs) Handles DetailsView_Edit.ItemCommand
        Dim cur_id As Integer
        Dim index As Integer

        index = Convert.ToInt32(e.CommandArgument)
        cur_id = Convert.ToInt32(DetailsView_Edit.DataKey.Value)

        ' Resetting the select to the DataKey id keeps the view on the same record when it rebinds
        ' after the command.
        m_db_edit.SelectCommand = "select * from [fp_info] where id=" + _
                cur_id.ToString() + ";"
        If e.CommandName = "Update" Then
            ' ItemCommand fires before ItemUpdating, so this command is in place when the update
            ' runs. Its parameters fill by position: fp_state, remark, then id.
            m_db_edit.UpdateCommand = "Update [fp_info] set " + _
                    "fp_state=?, remark=? where id=?"
        End If
    End Sub
    Private Sub DetailsView_Edit_ItemUpdating(ByVal sender As Object, _
        ByVal e As System.Web.UI.WebControls.DetailsViewUpdateEventArgs) Handles DetailsView_Edit.ItemUpdating
        Dim vartext As TextBox
        vartext = CType(DetailsView_Edit.FindControl("remark"), TextBox)
        ' Expects a TextBox with ID remark inside the view; its text replaces whatever value the
        ' field supplied for remark.
        e.NewValues.Item("remark") = vartext.Text
    End Sub
End Class
