Imports System
Imports System.Web
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

''' <summary>
''' Each instance wraps the HttpContext given to New. WriteKey and WriteResult write to that
''' context's response, and GetUserID hands the same context to inc_map_dbconn.
''' </summary>
Public Class inc_map
    Private cx As HttpContext
    Public endl As String = vbCrLf

    Public Sub WriteResult(ByVal code As Integer, ByVal value As String)
        WriteKey("status_code", code)
        WriteKey("status_msg", value)
    End Sub

    Public Sub WriteKey(ByVal keyname As String, ByVal keyvalue As String)
        cx.Response.Write("""" & keyname & """ = """ & keyvalue & """;" & endl)
    End Sub

    Public Sub New(ByVal pcx As HttpContext)
        cx = pcx
    End Sub


    ''' <summary>
    ''' Returns milliseconds since the Unix epoch as a Double. tm is first converted to UTC and its
    ''' ticks are taken from those of the epoch, so a UTC time one second after the epoch gives
    ''' 1000.
    ''' </summary>
    Function TimeToDouble(ByVal tm As Date)
        Dim date1 As New Date(1970, 1, 1)      ' 本地时间
        Dim date2 As Date = tm.ToUniversalTime ' 格林威治时间
        Dim ts As New TimeSpan(date2.Ticks - date1.Ticks)
        Return ts.TotalMilliseconds
    End Function

    Function rad(ByVal d As Double) As Double
        Return d * Math.PI / 180.0
    End Function


    ''' <summary>
    ''' Haversine distance in kilometres on a sphere of radius 6378.137, rounded to three decimals
    ''' (whole metres). For example, two points on the equator one degree of longitude apart give b
    ''' ≈ 0.0174533 rad and s ≈ 111.319.
    ''' </summary>
    Public Function GetDistance(ByVal lat1 As Double, ByVal lng1 As Double, ByVal lat2 As Double, ByVal lng2 As Double) As Double
        Dim a As Double
        Dim b As Double
        Dim s As Double
        Dim radLat1 As Double = rad(lat1)
        Dim radLat2 As Double = rad(lat2)
        a = radLat1 - radLat2
        b = rad(lng1) - rad(lng2)
        s = 2 * Math.Asin(Math.Sqrt(Math.Pow(Math.Sin(a / 2), 2) + Math.Cos(radLat1) * Math.Cos(radLat2) * Math.Pow(Math.Sin(b / 2), 2)))
        s *= 6378.137
        s = Math.Round(s, 3)

        Return s
    End Function

    ''' <summary>
    ''' What users.pass keeps of a password: 12 characters of salt, then the PBKDF2 hash of the
    ''' password with that salt, 32 characters in all. A new salt is drawn when none is given.
    ''' </summary>
    Public Function HashPass(ByVal pass As String, Optional ByVal salt As String = "") As String
        If salt = "" Then
            ' rnd(8) holds nine bytes, and their Base64 text is exactly 12 characters with no
            ' padding. That is the length GetUserID cuts back off with Left(stored, 12).
            Dim rnd(8) As Byte
            Security.Cryptography.RandomNumberGenerator.Create().GetBytes(rnd)
            salt = Convert.ToBase64String(rnd)
        End If
        ' The salt's text, not the raw random bytes, goes into PBKDF2 as UTF-8, so the 12
        ' characters read back from users.pass reproduce the hash. The 15 derived bytes encode to
        ' 20 Base64 characters, giving 12 + 20 = 32.
        Dim kdf As New Security.Cryptography.Rfc2898DeriveBytes(pass, Text.Encoding.UTF8.GetBytes(salt), 10000)
        Return salt & Convert.ToBase64String(kdf.GetBytes(15))
    End Function

    ''' <summary>
    ''' Returns the ID of the first users row with that name whose stored hash equals HashPass of
    ''' pass with the stored salt, or -1 otherwise. A caller passing True for userrow gets that
    ''' DataRow back in it on success.
    ''' </summary>
    Public Function GetUserID(ByVal user As String, ByVal pass As String, Optional ByRef userrow As Object = False)
        Dim db As New inc_map_dbconn(cx)
        Dim dbt As OleDb.OleDbConnection = db.GetDB(True)
        Dim cmd As New OleDb.OleDbCommand
        cmd.CommandText = "SELECT * FROM [users] WHERE user=?;"
        cmd.Parameters.Add(New OleDb.OleDbParameter("@P1", System.Data.OleDb.OleDbType.VarChar, inc_map_dbconn.column_len_user))
        cmd.Parameters("@P1").Value = user


        cmd.Connection = dbt
        Dim da As New OleDb.OleDbDataAdapter(cmd)
        Dim ds As New DataSet
        da.Fill(ds)


        Dim irec As Integer = -1
        If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then
                ' users.pass holds the hash of the password (see HashPass), checked with its salt.
                Dim stored As String = Convert.ToString(ds.Tables(0).Rows(0)("pass"))
                ' The length check keeps a pass value that is not a hash of the expected size from
                ' being compared. "" & pass turns a Nothing password into an empty string before
                ' hashing.
                If IsNumeric(ds.Tables(0).Rows(0)("ID")) AndAlso Len(stored) = inc_map_dbconn.column_len_pass AndAlso stored = HashPass("" & pass, Left(stored, 12)) Then
                    irec = ds.Tables(0).Rows(0)("ID")
                    If userrow Then
                        userrow = ds.Tables(0).Rows(0)
                    End If
                End If
            End If
        End If

        dbt.Close()
        cmd = Nothing
        da = Nothing
        ds = Nothing
        Return irec
    End Function

End Class
