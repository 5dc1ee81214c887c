' Lists the database's files by running sp_helpfile and binding the result to m_gird, for
' signed-in administrators only. Page_Load checks the login and calls ShowData on every request.
' The refresh button first runs a log-dump and shrink batch, shows the first row that batch
' returns in m_info, and then calls ShowData again. Each ShowData call disposes the current m_conn
' and opens its own.
Imports System.Data.OleDb
Imports System.Data
Partial Public Class v_dbfile
    Inherits System.Web.UI.Page
    Public m_conn As inc_conn
    Public m_bshowdetail As Boolean = False
    Public m_showdetailjs As String = ""
    Public m_pubfun As New pub_fun
    Private Sub manage_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles Me.Disposed
        ' Only the connection assigned last is disposed here; ShowData disposes the one it replaces.
        m_conn.Dispose()
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_conn = New inc_conn(Context)
        ' Redirect without a second argument ends the response, so ShowData is not reached for a
        ' visitor who isn't logged in as admin.
        If m_conn.CheckAdminLogin(Context) = False Then
            Response.Redirect("login.aspx")
            Response.End()
        End If

        ShowData()
    End Sub
    Private Sub bt_refresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bt_refresh.Click
        Dim m_cmd As New OleDbCommand
        Dim m_line As Integer
        Dim m_da As OleDbDataAdapter
        Dim m_ds As DataSet
        Dim str As String
        Dim m_datarow As DataRow

        m_cmd.CommandText = "dump transaction db_talbefen with no_log;" & vbCrLf
        m_cmd.CommandText += "backup log db_talbefen with no_Log;" & vbCrLf
        m_cmd.CommandText += "dbcc shrinkdatabase(db_talbefen) ;" & vbCrLf
        m_conn = New inc_conn(Context)
        m_da = m_conn.Execute_Select(m_cmd)

        m_ds = New DataSet
        m_da.Fill(m_ds)
        m_cmd.Dispose()

        str = ""
        ' A batch that returns no row leaves m_info empty. Otherwise each column adds its caption,
        ' colon-quote and value, so columns a and b holding 1 and 2 give a:'1b:'2.
        If ((m_ds.Tables.Count > 0) AndAlso _
            (m_ds.Tables(0).Rows.Count > 0)) Then
            m_datarow = m_ds.Tables(0).Rows(0)
            For m_line = 0 To m_ds.Tables(0).Columns.Count - 1
                str += m_ds.Tables(0).Columns.Item(m_line).Caption
                str += ":'"
                str = str & m_datarow(m_line)
            Next
        End If
        m_info.Text = str

        ' Page_Load has already filled the grid on this postback, so this call re-reads the file
        ' list after the batch has run.
        ShowData()
    End Sub
    Public Sub ShowData()
        Dim m_da As OleDbDataAdapter
        Dim m_cmd As New OleDbCommand
        Dim m_ds As DataSet

        m_conn.Dispose()
        m_conn = New inc_conn(Context)

        m_cmd.CommandText = "sp_helpfile"
        m_da = m_conn.Execute_Select(m_cmd)
        m_ds = New DataSet
        m_da.Fill(m_ds)

        m_gird.DataSource = m_ds
        m_gird.DataBind()

        m_ds.Dispose()
        m_conn.Dispose()
        m_cmd.Dispose()
    End Sub
End Class
