Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb

Public Class mb_getshare
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Helper built fresh in each ProcessRequest call; because IsReusable is False, an instance
    ''' serves only one request, so this field never carries state from one request to another.
    ''' </summary>
    Dim pfun As inc_map

    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        pfun = New inc_map(context)

        context.Response.ContentType = "text/plain"
        Dim user As String, pass As String, oper As String, target As String
        user = context.Request("user")
        pass = context.Request("pass")
        target = context.Request("target")
        oper = context.Request("oper")
        If (Len(user) = 0 Or Len(pass) = 0) Then
            pfun.WriteResult(300, "Invalid arguments!")
        End If
        ' Starts as True and is handed to GetUserID. The oper_sharelistdata branch later reads
        ' columns from it by name (user, name, l_date, l_latitude, l_longitude).
        Dim userrow As Object = True
        Dim uid As Integer = pfun.GetUserID(user, pass, userrow)

        ' 删除共享
        If uid > 0 Then
            ' Each oper value is tested in its own If block, but a single string can equal only
            ' one of the values, so at most one block runs.
            If oper = "oper_delashare" Then
                Dim cmd As OleDbCommand
                Dim sqlstr As String
                ' Removes the caller's share to target, with target bound as the raw request
                ' string. The reply is "Success" only when the command reports at least one
                ' affected row. If nothing matched, the reply is "Error".
                sqlstr = "DELETE FROM [shares] WHERE [from]=? AND [to]=?;"
                cmd = New OleDbCommand
                cmd.CommandText = sqlstr
                cmd.Parameters.Add(New OleDbParameter("@P1", uid))
                cmd.Parameters.Add(New OleDbParameter("@P2", target))
                Dim conn2 As New inc_map_dbconn(context)
                If conn2.ExecuteCmd(cmd) > 0 Then
                    context.Response.Write("Success")
                Else
                    context.Response.Write("Error")
                End If
            End If
            ' 增加共享
            If oper = "oper_addashare" Then
                Dim cmd As OleDbCommand
                Dim sqlstr As String
                sqlstr = "SELECT id FROM [users] WHERE [user]=? "
                cmd = New OleDbCommand
                cmd.CommandText = sqlstr
                cmd.Parameters.Add(New OleDbParameter("@P1", target))
                Dim conn2 As New inc_map_dbconn(context)
                Dim rows As DataRowCollection = Nothing
                Dim rid As Object
                ' The result of GetRecords is tested as a Boolean, and rows is read only when it
                ' is true.
                rid = conn2.GetRecords(cmd, rows)
                ' The default of -1 makes an unknown target fail the tid > 0 test. The tid <> uid
                ' test blocks sharing with oneself. Both cases answer "NoneUser".
                Dim tid As Integer = -1
                If rid Then
                    tid = rows(0).Item("id")
                End If
                If tid > 0 And tid <> uid Then
                    ' The same command object is reused for the duplicate check, the insert and
                    ' the readback. Parameters are cleared once and rebound as (uid, tid), and
                    ' that order matches the ? placeholders in all three statements.
                    cmd.CommandText = "SELECT * FROM [shares] WHERE [from]=? AND [to]=?;"
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add(New OleDbParameter("@P1", uid))
                    cmd.Parameters.Add(New OleDbParameter("@P2", tid))
                    If conn2.GetRecords(cmd, rows) Then
                        context.Response.Write("Exists")
                    Else
                        ' Runs with the same two parameters still bound from the duplicate check,
                        ' so [from]=uid and [to]=tid.
                        cmd.CommandText = "INSERT INTO [shares]([from], [to]) VALUES(?,?); "
                        If conn2.ExecuteCmd(cmd) > 0 Then
                            ' Reads back the new share id and the target's display name by joining
                            ' [to] to users. On success the reply is "Success", a line break, then
                            ' "shareid|target|name", for example "17|bob|Bob".
                            cmd.CommandText = "SELECT [users].name, [shares].id FROM [shares], [users] WHERE [from]=? AND [to]=? AND [to]=[users].id;"
                            conn2.GetRecords(cmd, rows)
                            If rows.Count > 0 Then
                                context.Response.Write("Success")
                                context.Response.Write(pfun.endl)
                                context.Response.Write(rows(0).Item("id"))
                                context.Response.Write("|")
                                context.Response.Write(target)
                                context.Response.Write("|")
                                context.Response.Write(rows(0).Item("name"))
                            Else
                                context.Response.Write("SelectError")
                            End If
                        Else
                            context.Response.Write("InsertError")
                        End If
                    End If
                Else
                    context.Response.Write("NoneUser")
                End If
            End If
            ' 返回共享列表
            If oper = "oper_sharelist" Then
                Dim cmd As OleDbCommand
                Dim sqlstr As String
                ' Lists the users the caller shares with, one "to|user|name" line each, ending
                ' with pfun.endl.
                sqlstr = "SELECT shares.to, users.user, users.name FROM [shares], [users] WHERE shares.from=? AND shares.to = users.ID;"
                cmd = New OleDbCommand
                cmd.CommandText = sqlstr
                cmd.Parameters.Add(New OleDbParameter("@P1", OleDbType.Integer))
                cmd.Parameters("@P1").Value = uid
                Dim conn2 As New inc_map_dbconn(context)
                Dim rows As DataRowCollection = Nothing
                Dim rid As Object
                rid = conn2.GetRecords(cmd, rows)
                If rid Then
                    For Each row As Object In rows
                        context.Response.Write(row("to"))
                        context.Response.Write("|")
                        context.Response.Write(row("user"))
                        context.Response.Write("|")
                        context.Response.Write(row("name"))
                        context.Response.Write(pfun.endl)
                    Next
                End If
            End If
            ' 返回共享列表数据
            If oper = "oper_sharelistdata" Then
                ' The first output line describes the caller. Each line after it describes one
                ' other user in the same seven-field format: user|lat|lng|date|rawLat|rawLng|name.
                Dim parser As New CGPSParse(context)
                ' The caller's real position is written only when no target is given and both
                ' stored coordinates are numeric. With a target, the caller's line always uses the
                ' placeholder values -370|-1 and -1|-1 in the position fields.
                If Len(target) <= 0 And IsNumeric(userrow("l_latitude")) And IsNumeric(userrow("l_longitude")) Then
                    Dim lat As Double = userrow("l_latitude")
                    Dim lng As Double = userrow("l_longitude")
                    ' The converted values start as copies of the raw ones, so if Parse is not
                    ' called the output repeats the raw coordinates. Parse takes longitude before
                    ' latitude, and its results are read from nlng and nlat.
                    Dim nlng As Double = lng, nlat As Double = lat
                    If IsNumeric(lng) And IsNumeric(lat) Then
                        parser.Parse(lng, lat, nlng, nlat)
                    End If
                    ' Converted values come first and raw values after the date. Both are rounded
                    ' to five decimals, so 31.2304123 is written as 31.23041.
                    context.Response.Write(userrow("user") & "|" & Math.Round(nlat, 5) & "|" & Math.Round(nlng, 5) & "|")
                    context.Response.Write(userrow("l_date") & "|" & Math.Round(lat, 5) & "|" & Math.Round(lng, 5))
                    context.Response.Write("|" & userrow("name"))
                Else
                    context.Response.Write(userrow("user") & "|-370|-1|")
                    context.Response.Write(userrow("l_date") & "|-1|-1")
                    context.Response.Write("|" & userrow("name"))
                End If
                context.Response.Write(pfun.endl)
                ' 若target不为空 则只返回target位置
                Dim cmd As OleDbCommand
                Dim sqlstr As String
                If Len(target) > 0 Then
                    ' Returns the target's row only if the target is the caller or has a share
                    ' whose [to] is the caller. For example, with caller id 5 and target id 9, a
                    ' row comes back only when shares holds from=9, to=5.
                    sqlstr = "SELECT * FROM [users] WHERE [user]=? AND ([users].ID=? OR [users].ID IN (SELECT [shares].[from] FROM [shares] WHERE [shares].[to]=?));"
                    cmd = New OleDbCommand
                    cmd.CommandText = sqlstr
                    cmd.Parameters.Add(New OleDbParameter("@P1", OleDbType.VarChar, inc_map_dbconn.column_len_user))
                    cmd.Parameters("@P1").Value = target
                    cmd.Parameters.Add(New OleDbParameter("@P2", OleDbType.Integer))
                    cmd.Parameters("@P2").Value = uid
                    cmd.Parameters.Add(New OleDbParameter("@P3", OleDbType.Integer))
                    cmd.Parameters("@P3").Value = uid
                Else
                    ' Without a target, every user who shares with the caller is returned. This
                    ' direction is the opposite of oper_sharelist, which lists the users the
                    ' caller shares with.
                    sqlstr = "SELECT [users].[user], [users].name, l_latitude, l_longitude, l_date  FROM [shares],[users] WHERE [shares].to=? AND [shares].from=[users].ID;"
                    cmd = New OleDbCommand
                    cmd.CommandText = sqlstr
                    cmd.Parameters.Add(New OleDbParameter("@P1", OleDbType.Integer))
                    cmd.Parameters("@P1").Value = uid
                End If
                Dim conn2 As New inc_map_dbconn(context)
                Dim rows As DataRowCollection = Nothing
                Dim rid As Object
                rid = conn2.GetRecords(cmd, rows)
                If rid Then
                    For Each row As Object In rows
                        ' Uses the same numeric test and placeholder format as the caller's line,
                        ' applied to each returned row.
                        If IsNumeric(row("l_latitude")) And IsNumeric(row("l_longitude")) Then
                            Dim lng As Double = row("l_longitude")
                            Dim lat As Double = row("l_latitude")
                            Dim nlng As Double = lng, nlat As Double = lat
                            If IsNumeric(lng) And IsNumeric(lat) Then
                                parser.Parse(lng, lat, nlng, nlat)
                            End If
                            context.Response.Write(row("user") & "|" & Math.Round(nlat, 5) & "|" & Math.Round(nlng, 5) & "|")
                            context.Response.Write(row("l_date") & "|" & Math.Round(lat, 5) & "|" & Math.Round(lng, 5))
                            context.Response.Write("|" & row("name"))
                        Else
                            context.Response.Write(row("user") & "|-370|-1|")
                            context.Response.Write(row("l_date") & "|-1|-1")
                            context.Response.Write("|" & row("name"))
                        End If
                        context.Response.Write(pfun.endl)
                    Next
                End If
                parser = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returning False makes ASP.NET create a new handler for each request, which keeps the pfun
    ''' field from being shared between requests.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
