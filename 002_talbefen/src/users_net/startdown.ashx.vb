Imports System
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb

''' <summary>
''' Answers a download request with a redirect to a file only after the registration name and code
''' check out. Otherwise it writes a plain-text message.
''' </summary>
Public Class startdown
    Implements System.Web.IHttpHandler

    Private m_page As HttpContext
    Private m_conn As inc_conn
    
    ''' <summary>
    ''' With fname in the query, the newest-file path runs; otherwise an old-version archive URL is
    ''' built from soft, softdate and downid. m_conn is disposed before Redirect because Redirect
    ''' ends the response.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        m_conn = New inc_conn(context)
        context.Response.ContentType = "text/plain"
        m_page = context
        
        Dim url As String = ""

        If m_page.Request.QueryString("fname") <> "" Then
            url = downsoft_newest()
        Else
            Dim _soft As Object = m_page.Request.QueryString("soft")
            Dim _softdate As Object = m_page.Request.QueryString("softdate")
            Dim _downid As Object = m_page.Request.QueryString("downid")
            Dim _name As Object = m_page.Request.QueryString("_name")
            Dim _code As Object = m_page.Request.QueryString("_code")

            'check reg_name
            Dim tab_reg As String = ""
            ' card_supmail is checked against its own table but shares the reg_supmail folder in
            ' the URL. Any other soft leaves tab_reg empty, which the next test reports as a
            ' parameter error.
            Select Case _soft
                Case "reg_supmail"
                    tab_reg = "reg_supmail"
                Case "card_supmail"
                    tab_reg = "card_supmail"
                    _soft = "reg_supmail"
                Case "reg_supmaila"
                    tab_reg = "reg_supmaila"
                Case "reg_supmsg"
                    tab_reg = "reg_supmsg"
                Case "reg_supsch"
                    tab_reg = "reg_supsch"
                Case "reg_suppbs"
                    tab_reg = "reg_suppbs"
                Case "reg_supsms"
                    tab_reg = "reg_supsms"
                Case Else
                    tab_reg = ""
            End Select

            ' A missing query value is Nothing, which VB compares equal to "", so absent and empty
            ' parameters are treated alike.
            If tab_reg = "" Or _soft = "" Or _softdate = "" Or _downid = "" Then
                m_page.Response.Write("参数错误")
            ElseIf check_login(tab_reg, _name, _code) Then
                Dim m_maping_file As Object = m_page.Server.MapPath("/bin/basedir.asp")
                Dim m_dir As Object = GetBaseDir(m_maping_file)
                
                Dim m_ext As Object
                ' Archives dated before the cutoff in the code are .rar and later ones .zip.
                ' softdate must be text that CDate can read.
                If CDate(_softdate) < CDate("2011/8/20") Then
                    m_ext = ".rar"
                Else
                    m_ext = ".zip"
                End If
                Dim m_down As Object = "http://www.fenmetra.com/software/" & m_dir & "/oldversion/" & _soft & "/" & DateTimeToFileName(_softdate) & _downid & m_ext
                url = m_down
            Else
                m_page.Response.Write("身份验证失败")
            End If

        End If

        m_conn.Dispose()

        If url <> "" Then
            m_page.Response.Redirect(url)
        End If
        
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Builds year.month.day with month and day padded to two digits, so year Y, month 3, day 5
    ''' gives "Y.03.05". The year is written as it is.
    ''' </summary>
    Function DateTimeToFileName(ByVal adate)
        Dim a, b, c
        a = Year(CDate(adate))
        c = Month(CDate(adate))
        b = Day(CDate(adate))
        DateTimeToFileName = a & "."
        If c < 10 Then 
            DateTimeToFileName = DateTimeToFileName & "0" & c
        else
            DateTimeToFileName = DateTimeToFileName & c
        End if
        DateTimeToFileName = DateTimeToFileName & "."
        If b < 10 Then 
            DateTimeToFileName = DateTimeToFileName & "0" & b
        else
            DateTimeToFileName = DateTimeToFileName & b
        End if 
    End Function
    
    ''' <summary>
    ''' Reads the file through the COM FileSystemObject, where mode 1 is reading and True creates a
    ''' missing file. Every line holding dir= (matched without regard to case) replaces the result
    ''' with up to 20 characters after it, so the last such line wins. For "  dir=abc", InStr gives
    ''' 3 and Mid starts at 7, giving "abc". With no such line, a fixed default folder is returned.
    ''' </summary>
    Function GetBaseDir(ByVal apath)
        dim currentPath,conns
        Dim setfso
        setfso=CreateObject("Scripting.FileSystemObject")
        currentPath = setfso.OpenTextFile(apath, 1, True)
        GetBaseDir = ""
        Do While Not currentPath.AtEndOfStream
            conns = currentPath.ReadLine
            Dim str_exp As Object = InStr(1,conns,"dir=",1)
            if str_exp > 0 then
                GetBaseDir = Mid(conns,str_exp+4,20)
            end if 
        Loop
        currentPath.Close()
        setfso = Nothing
        If GetBaseDir = "" Then
            GetBaseDir = "du47fk3jd90"
        End If
    End Function
    
    ''' <summary>
    ''' Takes the first row with that reg_name in tab_reg and passes only if reg_code equals
    ''' m_conn.md5 of the stored reg_code, ignoring case (compare mode 1). tab_reg goes into the SQL
    ''' text, and both callers take it from fixed Select Case lists.
    ''' </summary>
    Function check_login(ByVal tab_reg As String, ByVal reg_name As String, ByVal reg_code As String) As Boolean
        Dim cmd As OleDbCommand
        Dim da As OleDbDataAdapter
        Dim ds As DataSet
        Dim strSQL As String

        Dim result As Boolean = False

        cmd = New OleDbCommand()
        strSQL = "select * from " & tab_reg & " where reg_name=?;"
        cmd.CommandText = strSQL
        cmd.Parameters.Add(New OleDbParameter("@P1", OleDbType.VarWChar, 20))
        cmd.Parameters("@P1").Value = reg_name
        da = m_conn.Execute_Select(cmd)
        ds = New DataSet()
        da.Fill(ds)
        If ds.Tables.Count > 0 And ds.Tables(0).Rows.Count > 0 Then
            Dim rs As DataRow = ds.Tables(0).Rows(0)
            If StrComp(reg_code, m_conn.md5(rs("reg_code")), 1) = 0 Then
                result = True
            End If
        End If
        m_conn.DBObjDispose(da, ds, cmd)
        Return result
    End Function

    Function downsoft_newest() As String
        Dim fname, softid
        
        fname = m_page.Request.QueryString("fname")
        softid = m_page.Request.QueryString("softid")
        Dim reg_name As Object = m_page.Request.QueryString("regname")
        Dim reg_code As Object = m_page.Request.QueryString("regcode")

        ' Response.End stops the request here, so a missing parameter, or a fname with a slash, a
        ' backslash or exactly "..", never reaches the lookup.
        If reg_name = "" Or reg_code = "" Or softid = "" Then
            m_page.Response.Write("参数错误")
            m_page.Response.End()
        End If

        If InStr(CStr(fname), "/") > 0 Or InStr(CStr(fname), "\") > 0 Or CStr(fname) = ".." Then
            m_page.Response.Write("参数错误")
            m_page.Response.End()
        End If

        Dim tab_reg As String = ""
        ' softid arrives as query text and is compared with the numbers 1 to 6, so "3" picks
        ' reg_supsch.
        Select Case softid
            Case Is = 1
                tab_reg = "reg_supmail"
            Case Is = 2
                tab_reg = "reg_supmsg"
            Case Is = 3
                tab_reg = "reg_supsch"
            Case Is = 4
                tab_reg = "reg_suppbs"
            Case Is = 5
                tab_reg = "reg_supsms"
            Case Is = 6
                tab_reg = "reg_supmaila"
            Case Else
                m_page.Response.Write("软件ID不存在")
                m_page.Response.End()
        End Select

        Dim downurl As String = ""
        ' A failed check leaves downurl empty and writes nothing, so ProcessRequest neither
        ' redirects nor shows a message.
        If Not check_login(tab_reg, reg_name, reg_code) Then
        Else
            Dim m_maping_file As Object = m_page.Server.MapPath("/bin/basedir.asp")
            Dim m_dir As Object = GetBaseDir(m_maping_file)

            ' The file must exist at this path mapped under the site. If not, a message is written
            ' and the empty URL stops the redirect.
            downurl = "/software/" & m_dir & "/d84kg8dg3/h4dy-87tk-9itu-jgfi/" & fname

            Dim Fso As Object
            Fso = CreateObject("Scripting.FileSystemObject")
            If Not Fso.FileExists(m_page.Server.MapPath(downurl)) Then
                m_page.Response.Write("<b>文件未找到</b><br>")
                downurl = ""
            End If
            Fso = Nothing
        End If
        
        Return downurl
    End Function
End Class
