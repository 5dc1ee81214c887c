''' <summary>
''' Admin page that shows and edits one machine-code row, in the table named tab_reg plus "_pcid",
''' through DetailsView1 and pub_dbserver. Page_Load creates inc_conn and sends visitors who fail
''' the admin check to login.aspx. It then binds the data source and fills m_sinfo from the usertype
''' value, and only after that selects the row whose id is in the query. On each command the select
''' is re-pointed at the view's key, and Update gets six positional placeholders with id last.
''' Disposing the page disposes the connection.
''' </summary>
Public Class v_pcids
    Inherits System.Web.UI.Page
    public  m_conn as inc_conn
    public m_pubfun As New pub_fun
    Private m_sinfo As New ST_USERS_INFO
    
    Private Sub SetNormalDatabase()
        Dim id = Convert.ToInt32(Request("id"))
        pub_dbserver.SelectCommand = "SELECT * FROM [" & m_sinfo.tab_reg & "_pcid] where id=" & id.ToString & ";"
    End Sub

    Private Sub manage_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_conn.Dispose()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_conn = New inc_conn(Context)
        If Not m_conn.CheckAdminLogin(Context) Then
            Response.Redirect("login.aspx")
            Response.End()
        End If

        m_conn.SetDataSourceEnv(Me.pub_dbserver)
        ' Must run before SetNormalDatabase, which builds the table name from tab_reg.
        m_conn.FillSessionInfo(Convert.ToInt16(Request("usertype")), m_sinfo)
        SetNormalDatabase()

    End Sub

    Protected Sub DetailsView1_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DetailsViewCommandEventArgs) Handles DetailsView1.ItemCommand
        Dim ID As Integer = Convert.ToInt32(e.CommandArgument)
        Dim tableid As Integer = Convert.ToInt32(DetailsView1.DataKey.Value)
        pub_dbserver.SelectCommand = "SELECT * FROM [" & m_sinfo.tab_reg & "_pcid] where id=" & tableid.ToString & ";"
        If e.CommandName = "Update" Then
            pub_dbserver.UpdateCommand = "Update [" & m_sinfo.tab_reg & "_pcid] set pcid=?, begindate=?, enddate=?, invalid=?, remark=? where id=?;"
        End If


    End Sub
End Class
