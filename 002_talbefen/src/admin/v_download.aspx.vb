' Lets an administrator manage the reg_softlist rows of one product, chosen by softid, through the
' pub_dbserver data source and GridView1. Page_Load checks the login, loads the product record
' into m_sinfo and builds the select and insert commands from its tab_reg value. The grid and
' button handlers run after Page_Load and rely on that state. A row's RandFile command fetches a
' reply from a remote page and shows it, and the insert button adds a row dated today.
Imports System.Net
Imports System.Text

Partial Public Class v_download
    Inherits System.Web.UI.Page
    Public m_conn As inc_conn
    Public m_pubfun As New pub_fun
    Public m_sinfo As New ST_USERS_INFO
    Private Sub manage_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles Me.Disposed
        m_conn.Dispose()
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim m_softid As Integer

        m_conn = New inc_conn(Context)
        If m_conn.CheckAdminLogin(Context) = False Then
            Response.Redirect("login.aspx")
            Response.End()
        End If
        m_conn.SetDataSourceEnv(pub_dbserver)

        ' Or evaluates both sides, and a failed parse leaves m_softid at 0. So "abc", "0" and "-3"
        ' all fall back to product 1, while "5" stays 5.
        If Not Integer.TryParse(Request("softid"), m_softid) Or m_softid <= 0 Then m_softid = 1
        m_conn.FillSessionInfo(m_softid, m_sinfo)

        pub_dbserver.SelectCommand = "SELECT * FROM reg_softlist WHERE softname='" + m_sinfo.tab_reg + "' order by id desc;"
        pub_dbserver.InsertCommand = "INSERT INTO [reg_softlist](softname), Values( '" + m_sinfo.tab_reg + "');"
    End Sub
    Protected Sub GridView1_RowCommand(ByVal sender As Object, _
        ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles GridView1.RowCommand
        Dim my_getdate As String, my_geturl As String
        Dim my_webclient As WebClient
        Dim my_downstream As IO.Stream
        Dim my_readstream As IO.StreamReader
        Dim my_ret As String
        If e.CommandName = "Update" Then
            ' The ? marks are filled by position, so the column order softname, softdate, url,
            ' softver, id must match the order in which the data source supplies its values.
            pub_dbserver.UpdateCommand = "UPDATE reg_softlist SET softname=?, softdate=?, url=?, softver=? WHERE id=?"
        End If
        If e.CommandName = "Delete" Then
            pub_dbserver.DeleteCommand = "DELETE reg_softlist WHERE id=?"
        End If
        If e.CommandName = "RandFile" Then
            my_webclient = New WebClient
            ' CommandArgument must parse as a date. It is sent as a short date string beside
            ' tab_reg, and the reply is decoded with code page 936 before it replaces m_info.
            my_getdate = FormatDateTime(CDate(e.CommandArgument), DateFormat.ShortDate)
            my_geturl = "http://www.softvendor.example/other/admin/rand_downid.asp?soft=" + m_sinfo.tab_reg + "&softdate=" + my_getdate
            my_downstream = my_webclient.OpenRead(my_geturl)
            my_readstream = New IO.StreamReader(my_downstream, Encoding.GetEncoding(936))
            my_ret = my_readstream.ReadToEnd()
            my_readstream.Close()
            my_webclient.Dispose()
            m_info.Text = my_ret
            UpdatePanel1.DataBind()
        End If
    End Sub
    Protected Sub bt_insertfile_Command(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs) Handles bt_insertfile.Command
        If e.CommandName = "InsertDownID" Then
            ' With On Error Resume Next a failing Insert does not stop the handler: the panel is
            ' still rebound and the error's description is shown afterwards. The url column gets
            ' the fixed text '000000'.
            On Error Resume Next
            pub_dbserver.InsertCommand = "INSERT INTO [reg_softlist](softname, softdate, url) Values( '" + _
                                                m_sinfo.tab_reg + "', '" + _
                                                FormatDateTime(Now, DateFormat.ShortDate) + _
                                                "', '000000' );"
            pub_dbserver.Insert()
            UpdatePanel1.DataBind()
            If Err.Number <> 0 Then
                m_info.Text = Err.Description
            End If
        End If
    End Sub
End Class
