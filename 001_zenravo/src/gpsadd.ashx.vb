Imports System.Math
Imports System.Web
Imports System.Web.Services
Imports System.Data.OleDb

''' <summary>
''' Records a GPS report from request fields and writes "Success" or an error text back as plain
''' text. The tm field, when numeric, becomes the report time; otherwise the server's current time
''' is used. With user and pass, the user's ID is looked up through inc_map, and if the type bit
''' mask asks for a location update, that user's row in users gets the latest position. Then, when
''' type asks for a track or the mobile has 6 or more characters, a row is added to gpslist carrying
''' the user ID or -1. Errors from either write end up in m_msg for WriteResult.
''' </summary>
Public Class gpsadd
    Implements System.Web.IHttpHandler
    Dim cx As HttpContext
    ''' <summary>
    ''' Per-request state; a new instance serves each request because IsReusable is False.
    ''' </summary>
    Dim m_bok As Boolean = True
    Dim m_msg As String = ""
    Public endl As String = vbCrLf
    ''' <summary>
    ''' Bits of the type field: 1 updates the user's last location, 2 records a track point, 3 does
    ''' both.
    ''' </summary>
    Private Const LOGTYPE_LOCATION As Integer = &H1
    Private Const LOGTYPE_TRACK As Integer = &H2
    Private Const LOGTYPE_ALL As Integer = &H3

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Response.ContentType = "text/plain"
        cx = context

        Dim stype As Object = context.Request("type")
        Dim suser As Object = context.Request("user")
        Dim spwd As Object = context.Request("pass")
        Dim sx As Object = context.Request("x")
        Dim sy As Object = context.Request("y")
        Dim sspeed As Object = context.Request("speed")
        Dim smobile As Object = context.Request("mobile")
        Dim sTaskId As Object = context.Request("gid")
        Dim stm As Object = context.Request("tm")
        Dim scourse As Object = context.Request("course")
        Dim dtm As DateTime

        If Len(smobile) = 0 Then smobile = ""
        If Len(suser) = 0 Then suser = ""

        ' tm counts seconds from the 1970 start date; multiplying by 1000 and 10000 gives
        ' 100-nanosecond ticks, so tm 1.5 adds 15000000 ticks. No time zone conversion is applied.
        If (IsNumeric(stm)) Then
            Dim dtm1 As Long = Convert.ToDouble(stm) * 1000 * 10000
            Dim dt1970 As New Date(1970, 1, 1)
            dtm1 = dt1970.Ticks + dtm1
            Dim dt As New Date(dtm1)
            dtm = dt
        Else
            dtm = Now
        End If

        Dim id As Integer = -1
        Dim pfun As New inc_map(cx)
        If Len(suser) > 0 And Len(spwd) > 0 Then    ' is user login
            id = pfun.GetUserID(suser, spwd, True)
            ' Only a positive ID from GetUserID lets the update run.
            If (stype And LOGTYPE_LOCATION) AndAlso id > 0 Then
                Dim _sqlcommand As New OleDb.OleDbCommand()
                ' Placeholders are bound by position, so the Add order below must follow the order
                ' of the ? marks.
                _sqlcommand.CommandText = "UPDATE [users] SET l_date=?, l_latitude=?, l_longitude=?, l_speed=?, l_course=? WHERE ID=?;"
                _sqlcommand.Parameters.Clear()
                _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@P1", OleDb.OleDbType.Date))
                _sqlcommand.Parameters("@P1").Value = dtm
                _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@P2", OleDb.OleDbType.Double))
                _sqlcommand.Parameters("@P2").Value = CDbl(sx)
                _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@P3", OleDb.OleDbType.Double))
                _sqlcommand.Parameters("@P3").Value = CDbl(sy)
                ' Speed and course go in as the raw request values, their type taken from the
                ' value.
                _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@speed", sspeed))
                _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@course", scourse))
                _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@P4", OleDb.OleDbType.Integer))
                _sqlcommand.Parameters("@P4").Value = id
                Dim db As New inc_map_dbconn(cx)
                Dim conn As OleDbConnection = db.GetDB(True)
                _sqlcommand.Connection = conn
                ' This stays in force for the rest of the procedure; a failed ExecuteNonQuery
                ' leaves _res at 0, so an error and an update of zero rows both mark failure.
                On Error Resume Next
                Dim _res As Integer = _sqlcommand.ExecuteNonQuery()
                If (_res <= 0) Then
                    m_bok = False
                    m_msg = Err.Description
                End If
                db.Close()
            End If
        End If

        ' And does not short-circuit, so every test is evaluated; gid must be exactly
        ' column_len_gid characters long, and x, y and speed must be numeric.
        If ((stype And LOGTYPE_TRACK) Or (Len(smobile) >= 6)) And Len(sTaskId) = inc_map_dbconn.column_len_gid And IsNumeric(sx) And IsNumeric(sy) And IsNumeric(sspeed) Then
            Dim db1 As New inc_map_dbconn(context)
            Dim cdb As OleDbConnection = db1.GetDB(True)

            Dim _sqlcommand As New OleDbCommand()
            _sqlcommand.Connection = cdb

            _sqlcommand.CommandText = "INSERT INTO gpslist([user],mobile,x,y,speed,course,gid,wdate) VALUES(?,?,?,?,?,?,?,?);"
            _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@P0", OleDb.OleDbType.Integer))
            ' id stays -1 when user or pass is missing.
            _sqlcommand.Parameters("@P0").Value = id
            _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@P1", OleDb.OleDbType.VarChar, inc_map_dbconn.column_len_mobile))
            _sqlcommand.Parameters("@P1").Value = CStr(smobile)
            _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@P2", OleDb.OleDbType.Double))
            _sqlcommand.Parameters("@P2").Value = CDbl(sx)
            _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@P3", OleDb.OleDbType.Double))
            _sqlcommand.Parameters("@P3").Value = CDbl(sy)
            _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@P4", OleDb.OleDbType.Double))
            _sqlcommand.Parameters("@P4").Value = CSng(sspeed)
            _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@course", scourse))
            _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@P5", OleDb.OleDbType.VarChar, inc_map_dbconn.column_len_gid))
            _sqlcommand.Parameters("@P5").Value = CStr(sTaskId)
            _sqlcommand.Parameters.Add(New OleDb.OleDbParameter("@P6", OleDb.OleDbType.Date))
            _sqlcommand.Parameters("@P6").Value = dtm

            On Error Resume Next
            _sqlcommand.ExecuteNonQuery()

            ' An insert error replaces any message left by the location update.
            If (Err.Number <> 0) Then
                m_bok = False
                m_msg = Err.Description
            End If
            db1.Close()
        End If

        ' m_bok stays True only when neither write failed, and then the message becomes Success.
        If (m_bok = True) Then
            m_msg = "Success"
        End If

        WriteResult()
    End Sub

    Sub WriteResult()
        cx.Response.Write(m_msg)
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property


End Class
