' Admin page that lists log records in GridView1 through pub_dbserver and shows one record in
' DetailsView_Edit through m_db_edit. Page_Load runs first: it builds m_conn, sends users who fail
' the admin check to login.aspx, and prepares both data sources. The Disposed handler releases
' m_conn. Row commands point m_db_edit at the clicked id, the delete button removes the selected
' ids, and the Update command writes the remark column.
Imports System
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.Configuration
Imports System.web.UI
Imports System.web.UI.WebControls
Imports System.web.SessionState
Public Class v_logs
    Inherits System.web.UI.Page
    Public m_conn As inc_conn
    Public m_bshowdetail As Boolean = False
    Public m_showdetailjs As String = ""
    Public m_pubfun As New pub_fun
    Private Sub manage_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' m_conn is created in Page_Load, so the page owns it and releases it here.
        m_conn.Dispose()
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_conn = New inc_conn(Me.Context)
        If m_conn.CheckAdminLogin(Me.Context) = False Then
            Response.Redirect("login.aspx")
            Response.End()
        End If
        m_conn.SetDataSourceEnv(m_db_edit)
        m_conn.SetDataSourceEnv(pub_dbserver)

    End Sub

    ''' <summary>
    ''' Known operation codes map to short labels. Any other code, including an empty string, is
    ''' returned unchanged, so "DEL X" displays as "DEL X".
    ''' </summary>
    Public Function GetOperString(ByVal oper As String) As Object
        Dim ret As String = ""

        Select Case oper
            Case "ADD USER"
                ret = "注册"
            Case "CHG REG_SERIAL_NUM"
                ret = "电脑+"
            Case "CHG UP_DATE"
                ret = "续费+"
            Case "CHG REG_NAME"
                ret = "改名"
            Case Else
                ret = oper
        End Select
        Return ret
    End Function

    Protected Sub GridView1_DataBound(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridView1.DataBound

        Dim i As Integer
        Dim linedate As String
        Dim LineColor As Drawing.Color
        For i = 0 To (GridView1.Rows.Count - 1)
            ' Cell 1 holds the date that GetLineColor compares; rows not of today or yesterday keep
            ' their default color.
            linedate = GridView1.Rows(i).Cells(1).Text
            If m_pubfun.GetLineColor(linedate, LineColor) <> False Then
                GridView1.Rows(i).BackColor = LineColor
            End If
        Next

    End Sub


    Protected Sub bt_delsel_Command(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs) Handles bt_delsel.Command
        If Len(Request("selid")) > 0 Then
            Dim idList As New List(Of String)
            Dim idValue As Integer
            ' Only parts that parse as integers are kept, so "3, x,7" gives 3 and 7 and the
            ' statement "delete from [logs] where id=3 or id=7;".
            For Each idPart As String In Split(Request("selid"), ",")
                If Integer.TryParse(Trim(idPart), idValue) Then
                    idList.Add(idValue.ToString)
                End If
            Next
            ' If no part parses, nothing is deleted and no message is shown.
            If idList.Count > 0 Then
                pub_dbserver.DeleteCommand = "delete from [logs] where id=" & String.Join(" or id=", idList.ToArray()) & ";"
                Dim ret As Integer = pub_dbserver.Delete
                m_info.Text = "执行删除操作，共删除" & ret.ToString & "条记录。"
                ' Rebinding makes the grid drop the deleted rows.
                UpdatePanel1.DataBind()
            End If
        End If
    End Sub

    Protected Sub GridView1_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles GridView1.RowCommand
        Dim cur_id As Integer

        ' CommandArgument is converted before the command name is checked, so every command of
        ' this grid must carry a numeric argument.
        cur_id = Convert.ToInt32(e.CommandArgument)
        If e.CommandName = "showedit" Then
            m_db_edit.SelectCommand = "select * from [logs] where id=" & cur_id.ToString & ";"
            UpdatePanel3.DataBind()
            m_pubfun.SetLineColor(GridView1, cur_id)
        End If
    End Sub

    Protected Sub DetailsView_Edit_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DetailsViewCommandEventArgs) Handles DetailsView_Edit.ItemCommand
        Dim index As Integer = Convert.ToInt32(e.CommandArgument)
        Dim cur_id As Integer
        cur_id = Convert.ToInt32(DetailsView_Edit.DataKey.Value)
        ' The select is set on every item command so that m_db_edit still points at the shown
        ' record after the postback.
        m_db_edit.SelectCommand = "select * from [logs] where id=" & cur_id.ToString & ";"

        If e.CommandName = "Update" Then
            ' The ? placeholders are positional, with remark first and then id.
            m_db_edit.UpdateCommand = "Update [logs] set remark=? where id=?"
        End If
    End Sub

End Class
