Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Public Class inc_map_dbconn
    Private m_conn As OleDbConnection
    ''' <summary>
    ''' Maximum text lengths for user data columns; map uses column_len_gid both to check the
    ''' requested track id length and to size its VarChar parameter.
    ''' </summary>
    Public Const column_len_mobile = 16
    Public Const column_len_gid = 12
    Public Const column_len_user = 20
    Public Const column_len_pass = 32

    ''' <summary>
    ''' The connection is opened only when bopen is True and it is currently Closed; with bopen
    ''' False it is returned in whatever state it is in. After Close has run, m_conn is Nothing and
    ''' this call throws.
    ''' </summary>
    Public Function GetDB(Optional ByVal bopen As Boolean = True) As OleDbConnection
        If bopen Then
            If m_conn.State = ConnectionState.Closed Then
                m_conn.Open()
            End If
        End If
        Return m_conn
    End Function

    Public Sub Close()
        m_conn.Close()
        m_conn = Nothing
    End Sub

    ''' <summary>
    ''' The Jet connection string points at data/gpsinfo.mdb, resolved through Server.MapPath
    ''' against the current request. The connection is only configured here and is opened later, on
    ''' demand.
    ''' </summary>
    Public Sub New(ByVal cx As HttpContext)
        m_conn = New OleDbConnection
        Dim pcs As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & cx.Server.MapPath("data/gpsinfo.mdb")
        m_conn.ConnectionString = pcs
    End Sub

    ''' <summary>
    ''' The connection is closed in the Finally block, so it is released even when ExecuteNonQuery
    ''' throws. The affected-row count is returned.
    ''' </summary>
    Public Function ExecuteCmd(ByVal cmd As OleDbCommand)
        GetDB(True)
        cmd.Connection = m_conn
        Dim iresult As Integer
        Try
            iresult = cmd.ExecuteNonQuery
        Finally
            m_conn.Close()
        End Try
        Return iresult
    End Function

    ''' <summary>
    ''' Returns True only when the first result table has at least one row, and only then assigns
    ''' rows. On an empty result the caller's rows keeps its previous value. The connection is
    ''' closed after Fill, so the returned rows are disconnected data.
    ''' </summary>
    Public Function GetRecords(ByVal cmd As OleDbCommand, ByRef rows As DataRowCollection)
        GetDB(True)
        cmd.Connection = m_conn
        Dim da As New OleDbDataAdapter(cmd)
        Dim ds As New DataSet
        Try
            da.Fill(ds)
        Finally
            m_conn.Close()
        End Try

        Dim bok As Boolean = False
        If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then
                rows = ds.Tables(0).Rows
                bok = True
            End If
        End If

        da = Nothing
        Return bok
    End Function


End Class
