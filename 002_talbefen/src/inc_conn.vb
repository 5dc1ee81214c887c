Imports System
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Data
Imports System.Collections.ArrayList
Imports System.Data.OleDb
Imports System.Text


''' <summary>
''' Per-request helper. The constructor reads config.xml and builds the connection string.
''' InitLogindata then checks the session against the seid cookie and loads the user's registration
''' row. Pages read or update that row through the kept adapter and dataset, then call Dispose.
''' </summary>
Public Class inc_conn
    ''' <summary>
    ''' Created once by OpenDatabase and opened by Execute_Select. It stays open for later queries
    ''' until Dispose closes it.
    ''' </summary>
    Public m_conn As OleDbConnection
    Public m_setting As ST_SETTING = New ST_SETTING
    Public m_errmsg As String
    Public m_islogin As Boolean = False
    Public m_userinfo As ST_USERS_INFO
    Private cmd_users As OleDbCommand
    ''' <summary>
    ''' First row of the user's registration table. It is set only when InitLogindata finds a
    ''' matching row; otherwise it stays Nothing.
    ''' </summary>
    Public rs_users As DataRow
    ''' <summary>
    ''' Kept after InitLogindata so a page can attach an OleDbCommandBuilder and write ds_users
    ''' back, as changepwd does.
    ''' </summary>
    Public da_users As OleDbDataAdapter
    Public ds_users As DataSet = New DataSet
    ''' <summary>
    ''' Built in LoadSettings and shared by OpenDatabase and SetDataSourceEnv, so both paths reach
    ''' the same database.
    ''' </summary>
    Private m_strdsn As String
    Private m_provider As String
    Public m_page As System.Web.HttpContext

    ''' <summary>
    ''' Settings load here, so config.xml must be readable before any other member is used; a
    ''' missing file makes construction fail.
    ''' </summary>
    Sub New(ByVal page As System.Web.HttpContext)
        m_page = page
        LoadSettings()
    End Sub

    Public Sub Dispose()
        ' Resumes past errors so that a connection that was never created does not stop the
        ' dataset and command from being released.
        On Error Resume Next
        m_conn.Close()
        m_conn.Dispose()
        DBObjDispose(da_users, ds_users, cmd_users)
    End Sub
    ''' <summary>
    ''' Each argument may be Nothing. The adapter's SelectCommand is released along with the
    ''' adapter.
    ''' </summary>
    Public Sub DBObjDispose(ByRef da As OleDbDataAdapter, ByRef ds As DataSet, ByRef cmd As OleDbCommand)
        If Not da Is Nothing Then
            da.SelectCommand.Dispose()
            da.Dispose()
        End If
        If Not ds Is Nothing Then
            ds.Dispose()
        End If
        If Not cmd Is Nothing Then cmd.Dispose()
    End Sub
    Public Sub InitLogindata()
        ' Login is checked first. m_errmsg receives the timeout message only when the check fails.
        m_islogin = CheckLoginSeid(m_errmsg)
        ' Reset so that a failed check leaves an empty info object rather than a stale one.
        Me.m_userinfo = New ST_USERS_INFO
        If m_islogin Then
            ' The session info supplies the table name and reg_name that GetUserDataSet queries.
            m_userinfo = m_page.Session("user_data")
            da_users = GetUserDataSet()
            ' The adapter's connection is already open, so Fill leaves it open for a later Update.
            da_users.Fill(ds_users)
            ' A registration that is gone (deleted or renamed) ends the login.
            If ds_users.Tables.Count > 0 AndAlso ds_users.Tables(0).Rows.Count > 0 Then
                rs_users = ds_users.Tables(0).Rows(0)
            Else
                m_islogin = False
            End If
        End If
    End Sub
    Private Sub LoadSettings()
        With m_setting
            ' These are defaults. The server can be overridden from config.xml, while the other
            ' three values are stored base64-encoded and decoded with pub_base64decode.
            .StrServer = "db.example"
            .StrSaPwd = pub_base64decode("REJfUEFTU1dPUkQ=")
            .StrDbName = pub_base64decode("REJfTkFNRQ==")
            .StrUid = pub_base64decode("REJfVVNFUg==")
        End With
        Dim root As System.Xml.XmlNode
        Dim configel As System.Xml.XmlNode

        Dim xmldoc As System.Xml.XmlDocument
        Dim i, intii
        xmldoc = New System.Xml.XmlDocument
        xmldoc.Load(m_page.Server.MapPath("/bin/config.xml"))
        For i = 0 To xmldoc.ChildNodes.Count - 1
            root = xmldoc.ChildNodes.Item(i)
            ' StrComp without a compare argument is binary, so only a top-level element named
            ' exactly config, in lower case, is read, and only its direct children.
            If StrComp(root.Name, "config") = 0 Then
                For intii = 0 To root.ChildNodes.Count - 1
                    configel = root.ChildNodes.Item(intii)
                    If StrComp(configel.Name, "is_usebackup") = 0 Then
                        ' The text is read as a Boolean by the If after the loop, which chooses
                        ' between the Jet file and SQL Server.
                        Me.m_setting.is_usebackupdb = configel.InnerText
                    End If
                    If StrComp(configel.Name, "data_server") = 0 Then
                        If Len(configel.InnerText) > 2 Then _
                        Me.m_setting.StrServer = configel.InnerText
                    End If

                Next
            End If
        Next
        ' Both branches use the OleDb provider name, so SetDataSourceEnv works the same for either
        ' database.
        If Me.m_setting.is_usebackupdb Then
            ' Backup mode uses a Jet .mdb file in the site root.
            m_strdsn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & m_page.Server.MapPath("/#db2.mdb")
            m_provider = "System.Data.OleDb"
        Else
            ' Connects to SQL Server through SQLOLEDB, using the configured or default server and
            ' the decoded credentials.
            m_strdsn = "Provider=SQLOLEDB;Data Source=" & m_setting.StrServer & _
            ";Persist Security Info=True;User ID=" & m_setting.StrUid & ";Initial Catalog=" & m_setting.StrDbName &
            "; Password=" & m_setting.StrSaPwd & ";"
            m_provider = "System.Data.OleDb"
        End If
    End Sub
    ''' <summary>
    ''' Lets declarative SqlDataSource controls on a page use the same provider and connection
    ''' string as this class.
    ''' </summary>
    Public Sub SetDataSourceEnv(ByRef db As SqlDataSource)
        db.ProviderName = m_provider
        db.ConnectionString = m_strdsn
    End Sub
    Private Sub OpenDatabase()
        On Error Resume Next
        ' Only creates the connection. Opening is left to Execute_Select, which checks State
        ' first.
        If m_conn Is Nothing Then
            m_conn = New OleDbConnection(m_strdsn)
        End If

    End Sub

    ''' <summary>
    ''' Binds the command to the shared connection, opens that connection if it is closed, and
    ''' returns an adapter for the caller to fill. Because the connection is already open, Fill does
    ''' not close it afterwards.
    ''' </summary>
    Public Function Execute_Select(ByVal cmd As OleDbCommand) As OleDbDataAdapter
        On Error Resume Next
        OpenDatabase()

        cmd.Connection = m_conn
        Dim da As OleDbDataAdapter
        da = New OleDbDataAdapter(cmd)
        If m_conn.State = ConnectionState.Closed Then
            m_conn.Open()
        End If
        Return da

    End Function
    Private Function GetUserDataSet() As OleDbDataAdapter
        Dim l_userinfo As ST_USERS_INFO
        l_userinfo = m_page.Session("user_data")


        cmd_users = New OleDbCommand

        ' OleDb parameters are positional, so this single parameter fills the ? in the command
        ' text whatever its name.
        cmd_users.Parameters.Add(New OleDbParameter("@P1", OleDbType.VarWChar, 20))
        cmd_users.Parameters("@P1").Value = l_userinfo.reg_name
        ' The table name comes from the session info and is concatenated into the text; only
        ' reg_name is passed as a parameter. A select * over one table lets an OleDbCommandBuilder
        ' derive the UPDATE that is used later.
        cmd_users.CommandText = "select * from " & l_userinfo.tab_reg & " where reg_name=?;"
        GetUserDataSet = Execute_Select(cmd_users)

    End Function

    Public Function GetRegcode(ByVal text) As String
        Return pub_base64decode(text)
    End Function

    ''' <summary>
    ''' Encoding.Default is the server's ANSI code page, so the result matches only text encoded
    ''' with the same code page. FromBase64String throws on input that is not valid base64.
    ''' </summary>
    Public Function pub_base64decode(ByVal text As String)
        Dim reversed As String
        Dim bytes As Byte() = System.Convert.FromBase64String(text)
        reversed = System.Text.Encoding.Default.GetString(bytes)
        Return reversed
    End Function
    ''' <summary>
    ''' Inverse of pub_base64decode under the same code page.
    ''' </summary>
    Public Function pub_base64encode(ByVal text As String)
        Dim decrypted As String
        decrypted = System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(text))
        Return decrypted
    End Function
    Public Function CheckLoginSeid(ByRef errmsg As String) As Boolean
        Dim islogin As Boolean
        islogin = False
        ' All three conditions must hold: the session value is non-empty, equals the seid cookie
        ' ignoring case, and is exactly 32 characters long. A missing cookie yields Nothing, which
        ' compares as an empty string and fails. A missing session value equals "" and also fails.
        If (m_page.Session("user_loginid") <> "" AndAlso _
            StrComp(m_page.Session("user_loginid"), m_page.Request.Cookies.Get("seid")?.Value, vbTextCompare) = 0) AndAlso Len(m_page.Session("user_loginid")) = 32 Then
            islogin = True
        End If
        ' errmsg is left unchanged on success.
        If Not islogin Then
            errmsg = "登录时间太长，请重新登录"
        End If
        CheckLoginSeid = islogin
    End Function
    Public Function CheckAdminLogin(ByVal Page As System.Web.HttpContext) As Boolean
        Dim islogin As Boolean
        islogin = False
        ' Same session-and-cookie rule as CheckLoginSeid, using admin_login_seid for both the
        ' session key and the cookie.
        If (m_page.Session("admin_login_seid") <> "" AndAlso _
            StrComp(m_page.Session("admin_login_seid"), m_page.Request.Cookies.Get("admin_login_seid")?.Value, vbTextCompare) = 0) AndAlso Len(m_page.Session("admin_login_seid")) = 32 Then
            islogin = True
        End If


        ' Get a certificate object representing the calling client certificate.
        Dim MyCert As HttpClientCertificate = Page.Request.ClientCertificate

        ' Determine whether the client certificate collection contains a certificate.
        If MyCert.IsPresent Then
            ' A present, valid client certificate whose subject organization and common name match
            ' fixed values also grants admin login, even when the session check failed. And
            ' evaluates every part without short-circuiting.
            If MyCert.IsValid _
                And MyCert.Get("Subject O") = "FenmeTra.COM" _
                And MyCert.Get("Subject CN") = "loginuser" Then
                islogin = True
            End If
        End If
        
        CheckAdminLogin = islogin
    End Function
    ''' <summary>
    ''' Maps a product number to its registration table, display names, download file names and
    ''' flags. sinfo is filled in place and also returned, and fname must already hold at least two
    ''' elements. For a softid outside 1 to 8, only softid changes.
    ''' </summary>
    Public Function FillSessionInfo(ByVal softid As Integer, ByRef sinfo As ST_USERS_INFO) As ST_USERS_INFO

        sinfo.softid = softid

        Select Case softid
            Case 1 '邮件速递专家
                sinfo.tab_reg = "reg_supmail"
                sinfo.title_user = "新星邮件速递专家-专业版用户"
                sinfo.softname = "新星邮件速递专家-专业版"
                sinfo.fname(0) = "supmail_dkt10.exe"
                sinfo.fname(1) = "supmail_dkt10.exe"
                sinfo.isserialcanchg = True
                sinfo.haspcid = True
            Case 2 '超级信使群发机
                sinfo.tab_reg = "reg_supmsg"
                sinfo.title_user = "超级信使群发机用户"
                sinfo.softname = "超级信使群发机"
                sinfo.fname(0) = "supmsg_final.exe"
                sinfo.fname(1) = "supmsg_final.exe"
                sinfo.isserialcanchg = True
                sinfo.haspcid = True
            Case 3 '超级邮址搜寻家
                sinfo.tab_reg = "reg_supsch"
                sinfo.title_user = "超级邮址搜寻家用户"
                sinfo.softname = "超级邮址搜寻家"
                sinfo.fname(0) = "supsch_hj8k.exe"
                sinfo.fname(1) = "supsch_hj8k.exe"
                sinfo.isserialcanchg = True
                sinfo.haspcid = True
            Case 4 '商务信息群发机
                sinfo.tab_reg = "reg_suppbs"
                sinfo.title_user = "商务信息群发机用户"
                sinfo.softname = "商务信息群发机"
                ' Only product 4 offers two different download files.
                sinfo.fname(0) = "suppbs_pr.exe"
                sinfo.fname(1) = "suppbs_ep.exe"
                sinfo.isserialcanchg = True
                sinfo.haspcid = False
            Case 5 '手机短信助手
                sinfo.tab_reg = "reg_supsms"
                sinfo.title_user = "手机短信助手用户"
                sinfo.softname = "手机短信助手"
                sinfo.fname(0) = "supsms_vwca.exe"
                sinfo.fname(1) = "supsms_vwca.exe"
                sinfo.isserialcanchg = False
                sinfo.haspcid = False

            Case 6 '邮件速递专家-个人版
                sinfo.tab_reg = "reg_supmaila"
                sinfo.title_user = "新星邮件速递专家-个人版用户"
                sinfo.softname = "新星邮件速递专家-个人版"
                ' Product 6 has no download files.
                sinfo.fname(0) = ""
                sinfo.fname(1) = ""
                sinfo.isserialcanchg = True
                sinfo.haspcid = True

            Case 7 '邮件速递专家-月卡
                ' Monthly and yearly cards (7 and 8) share one table. They are the only cases that
                ' set iscard; the other cases leave iscard as it was.
                sinfo.tab_reg = "card_supmail"
                sinfo.title_user = "新星邮件速递专家-月卡"
                sinfo.softname = "新星邮件速递专家-月卡"
                sinfo.fname(0) = "supmail_dkt10.exe"
                sinfo.fname(1) = "supmail_dkt10.exe"
                sinfo.isserialcanchg = True
                sinfo.haspcid = False
                sinfo.iscard = True

            Case 8 '邮件速递专家-年卡
                sinfo.tab_reg = "card_supmail"
                sinfo.title_user = "新星邮件速递专家-年卡"
                sinfo.softname = "新星邮件速递专家-年卡"
                sinfo.fname(0) = "supmail_dkt10.exe"
                sinfo.fname(1) = "supmail_dkt10.exe"
                sinfo.isserialcanchg = True
                sinfo.haspcid = False
                sinfo.iscard = True


        End Select

        Return sinfo
    End Function
    ''' <summary>
    ''' Removes each keyword wherever it occurs, ignoring case and in the order listed, then drops
    ''' semicolons and both kinds of quote mark and trims the result. Whole words are not required,
    ''' so ordinary text changes too: "Reset value" becomes "Re value". For example, "O'Brien;
    ''' select" loses select, then the semicolon and the quote, giving "OBrien".
    ''' </summary>
    Public Function GetFilteredText(ByVal text As String) As String
        Dim newtext As String
        newtext = text
        newtext = Replace(newtext, "SELECT", "", , , vbTextCompare)
        newtext = Replace(newtext, "UPDATE", "", , , vbTextCompare)
        newtext = Replace(newtext, "INSERT", "", , , vbTextCompare)
        newtext = Replace(newtext, "DELETE", "", , , vbTextCompare)
        newtext = Replace(newtext, "DROP", "", , , vbTextCompare)
        newtext = Replace(newtext, "CREATE", "", , , vbTextCompare)
        newtext = Replace(newtext, "UP_DATE", "", , , vbTextCompare)
        newtext = Replace(newtext, "EXEC", "", , , vbTextCompare)
        newtext = Replace(newtext, "SET", "", , , vbTextCompare)

        newtext = Replace(newtext, "truncate", "", , , vbTextCompare)
        newtext = Replace(newtext, "rename", "", , , vbTextCompare)
        newtext = Replace(newtext, "table", "", , , vbTextCompare)
        newtext = Replace(newtext, "join", "", , , vbTextCompare)
        newtext = Replace(newtext, "object", "", , , vbTextCompare)
        newtext = Replace(newtext, "sp_", "", , , vbTextCompare)


        newtext = Replace(newtext, ";", "", , , vbTextCompare)
        newtext = Replace(newtext, "'", "", , , vbTextCompare)
        newtext = Replace(newtext, """", "", , , vbTextCompare)
        newtext = Trim(newtext)
        Return newtext
    End Function

    ''' <summary>
    ''' Returns the MD5 hash as a 32-character uppercase hexadecimal string.
    ''' </summary>
    Public Function md5(ByVal text) As String
        Return FormsAuthentication.HashPasswordForStoringInConfigFile(text, "md5")
    End Function

    ''' <summary>
    ''' Uses DES in ECB mode. The key's ASCII bytes must be exactly 8 bytes long, or setting Key
    ''' fails. Zero padding rounds the input up to whole 8-byte blocks, so 5 characters give 16 hex
    ''' digits and 9 give 32. Characters outside ASCII become ? before encryption.
    ''' </summary>
    Public Function DesEncode(ByVal atext, ByVal akey) As String
        Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()
        des.Key = System.Text.Encoding.ASCII.GetBytes(akey)
        des.Mode = System.Security.Cryptography.CipherMode.ECB
        des.Padding = System.Security.Cryptography.PaddingMode.Zeros
        Dim encryptor As System.Security.Cryptography.ICryptoTransform = des.CreateEncryptor()
        Dim plain() As Byte = System.Text.Encoding.ASCII.GetBytes(atext)
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
        Dim b As Byte
        For Each b In encryptor.TransformFinalBlock(plain, 0, plain.Length)
            sb.AppendFormat("{0:X2}", b)
        Next b
        DesEncode = sb.ToString()
    End Function

    ''' <summary>
    ''' Queries a separate Jet .mdb file, opening its own connection on each call. Returns True and
    ''' sets rows to the first table's rows only when at least one row comes back. Otherwise it
    ''' returns False and leaves rows untouched.
    ''' </summary>
    Public Function ConfigDB_Execute(ByRef cmd As OleDbCommand, ByRef rows As Object) As Boolean
        Dim strdsn As String
        strdsn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & m_page.Server.MapPath("/bin/#config.mdb")
        Dim conn As OleDbConnection
        conn = New OleDbConnection(strdsn)
        conn.Open()
        cmd.Connection = conn
        Dim da As OleDbDataAdapter
        da = New OleDbDataAdapter(cmd)
        Dim ds As DataSet
        ds = New DataSet
        ' Finally closes the connection even when Fill throws; the exception still reaches the
        ' caller.
        Try
            da.Fill(ds)
        Finally
            conn.Close()
        End Try
        ConfigDB_Execute = False
        If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then
                rows = ds.Tables(0).Rows
                ConfigDB_Execute = True
            End If
        End If

        conn = Nothing
        ds = Nothing
        da = Nothing
    End Function
    Public Function GetCert(ByVal context As HttpContext)
        Dim certobj As System.Security.Cryptography.X509Certificates.X509Certificate2 = _
        New System.Security.Cryptography.X509Certificates.X509Certificate2
        ' Imports the certificate and its private key from a file under /bin into the machine key
        ' store, so the process needs rights to that store.
        certobj.Import(m_page.Server.MapPath("/bin/ca_01.xml"), _
        "<certificate password>", _
        System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.MachineKeySet)
        Return certobj
    End Function

    ''' <summary>
    ''' Decrypts base64 text block by block with the certificate's RSA private key. Returns True
    ''' with the text in aouttext, or False with the error description there.
    ''' </summary>
    Public Function DecodeCertStrings(ByVal cx As HttpContext, ByVal atext As String, ByRef aouttext As String)
        On Error Resume Next
        Dim certobj As System.Security.Cryptography.X509Certificates.X509Certificate2 = GetCert(cx)
        Dim outstr As String = ""
        ' A failure to load the certificate is reported separately, prefixed with GetCert.
        If Err.Number <> 0 Then
            aouttext = "GetCert:" & Err.Description
            Return False
        End If
        If Not IsDBNull(certobj) Then
            Dim cep As System.Security.Cryptography.RSACryptoServiceProvider = _
            certobj.PrivateKey
            If Not IsDBNull(cep) Then
                'Output the bytes.
                Dim i As Integer
                Do While i < atext.Length
                    ' A 172-character base64 chunk holds 128 bytes, the block size of a 1024-bit
                    ' RSA key. An input of 344 characters runs the loop for i = 0 and i = 172. Mid
                    ' is 1-based, hence i + 1.
                    Dim sbase64str As String = Mid(atext, i + 1, 172)
                    Dim outbytes() As Byte = Convert.FromBase64String(sbase64str)
                    ' Each block's bytes are reversed before Decrypt, so input blocks are expected
                    ' in the opposite byte order to what RSACryptoServiceProvider takes. False
                    ' selects PKCS#1 v1.5 padding rather than OAEP.
                    System.Array.Reverse(outbytes)
                    Dim utf8bytes() As Byte = cep.Decrypt(outbytes, False)
                    outstr = outstr & New String(System.Text.Encoding.UTF8.GetChars(utf8bytes))
                    i = i + 172
                Loop
            End If
        End If
        ' On Error Resume Next carries on past any failure in the loop, but Err still holds it, so
        ' any error makes the result False.
        If Err.Number = 0 Then
            aouttext = outstr
            DecodeCertStrings = True
        Else
            aouttext = Err.Description
            DecodeCertStrings = False
        End If
    End Function

End Class
