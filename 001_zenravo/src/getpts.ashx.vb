Imports System.Math
Imports System.Web
Imports System.Web.Services
Imports System.Data.OleDb

''' <summary>
''' Returns the stored track points for one mobile and gid as plain text, one "x,y" line per point
''' in wdate order, read through a connection from inc_map_dbconn.
''' </summary>
Public Class getpts
    Implements System.Web.IHttpHandler
    Dim m_db As inc_map_dbconn
    Dim m_conn As OleDbConnection           ' DB接続オブジェクト

    ''' <summary>
    ''' Lines end with a carriage return only, not CR LF.
    ''' </summary>
    Const endl As String = "" & vbCr

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Response.ContentType = "text/plain"

        Dim smobile As String = context.Request("mobile")
        Dim sTaskId As String = context.Request("gid")

        ' Needs a mobile longer than 6 characters and a non-empty gid; otherwise the response body
        ' is empty.
        If Len(smobile) > 6 And Len(sTaskId) > 0 Then
            m_db = New inc_map_dbconn(context)
            m_conn = m_db.GetDB(True)

            Dim _sqlcommand As OleDbCommand = New OleDbCommand()
            _sqlcommand.Connection = m_conn

            ' OleDb binds the ? placeholders by position, so the two parameters must be added in
            ' this order; their names play no part in binding.
            _sqlcommand.CommandText = "SELECT * from gpslist where mobile=? and gid=? order by wdate;"
            _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@P1", OleDb.OleDbType.VarChar, inc_map_dbconn.column_len_mobile))
            _sqlcommand.Parameters("@P1").Value = smobile
            _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@P2", OleDb.OleDbType.VarChar, inc_map_dbconn.column_len_gid))
            _sqlcommand.Parameters("@P2").Value = sTaskId

            Dim _sqladapter As New OleDbDataAdapter(_sqlcommand)
            Dim _data As New DataSet
            Try
                _sqladapter.Fill(_data)
            Finally
                ' The connection is closed even when Fill throws; after a successful Fill the rows
                ' are already held in the DataSet.
                m_conn.Close()
            End Try
            If Not _data.Tables.Count = 0 Then
                If _data.Tables(0).Rows.Count > 0 Then
                    For Each dr As Object In _data.Tables(0).Rows
                        context.Response.Write(dr("x") & "," & dr("y") & endl)
                    Next
                End If
            End If
        End If

    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
