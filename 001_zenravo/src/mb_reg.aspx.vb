Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb

Partial Public Class mb_reg
    Inherits System.Web.UI.Page
    Dim pfun As inc_map
    ''' <summary>
    ''' Runs only when both username and password are posted. It first looks up the name and inserts
    ''' a new user only when no row matches.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        pfun = New inc_map(Context)
        Dim regUser As String, pass As String
        regUser = Context.Request("username")
        pass = Context.Request("password")
        If Len(regUser) > 0 And Len(pass) > 0 Then
            Dim conn2 As New inc_map_dbconn(Context)
            ' The lookup connection is closed in Finally, so an exception from Fill still releases
            ' it.
            Dim dbc2 As OleDbConnection = conn2.GetDB(True)
            Dim sqlstr2 As String
            Dim cmd2 As OleDbCommand
            Dim adp2 As OleDbDataAdapter
            Dim ds2 As DataSet
            cmd2 = New OleDbCommand
            sqlstr2 = "SELECT * FROM [users] WHERE user=?"
            cmd2.CommandText = sqlstr2
            cmd2.Parameters.Add(New OleDbParameter("@P1", OleDbType.VarChar, inc_map_dbconn.column_len_user))
            cmd2.Parameters("@P1").Value = regUser
            cmd2.Connection = dbc2
            adp2 = New OleDbDataAdapter(cmd2)
            ds2 = New DataSet
            Try
                adp2.Fill(ds2)
            Finally
                dbc2.Close()
            End Try
            ' Becomes True when a user with this name already exists, which shows the message and
            ' skips the insert.
            Dim ispass2 As Boolean = False
            If ds2.Tables.Count > 0 Then
                If ds2.Tables(0).Rows.Count > 0 Then
                    ispass2 = True
                    ShowInfo("用户名已存在!")
                End If
            End If
            adp2.Dispose()
            ds2.Dispose()
            cmd2.Dispose()
            If Not ispass2 Then
                cmd2 = New OleDbCommand
                sqlstr2 = "INSERT INTO [users]([user],[pass],[name]) VALUES(?,?,?);"
                cmd2.CommandText = sqlstr2
                cmd2.Parameters.Add(New OleDbParameter("user", regUser))
                ' The password is stored as the output of HashPass. The display name comes from
                ' the optional "name" request field.
                cmd2.Parameters.Add(New OleDbParameter("pass", pfun.HashPass(pass)))
                cmd2.Parameters.Add(New OleDbParameter("name", Request("name")))
                Dim rid As Object
                rid = conn2.ExecuteCmd(cmd2)
                ' Success requires the insert to report exactly one affected row. Only then is the
                ' message shown and lb_regtab hidden. Any other result leaves the page unchanged.
                If rid.ToString = "1" Then
                    Me.ShowInfo("账号注册成功!")
                    lb_regtab.Visible = False
                End If
            End If
            conn2.Close()
        End If
    End Sub

    Sub ShowInfo(ByVal text As String)
        ' Wraps the message in a red span followed by two line breaks.
        Me.m_info.Text = "<span style=""color:red;"">" & text & "</span><br><br>"
    End Sub
End Class
