Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' One visitor of a site started by scripts/start-site: keeps its cookies (the session) between
''' requests, the way a browser does.
''' </summary>
Public Class Site
    Public ReadOnly BaseUrl As String
    Private ReadOnly m_cookies As New CookieContainer
    Private ReadOnly m_client As HttpClient

    Public Sub New(ByVal port As Integer)
        BaseUrl = "http://127.0.0.1:" & port & "/"
        m_client = New HttpClient(New HttpClientHandler With {.CookieContainer = m_cookies, .AllowAutoRedirect = False})
    End Sub

    Public Shared Function Zenravo() As Site
        Return New Site(CInt(If(Environment.GetEnvironmentVariable("ZENRAVO_PORT"), "8001")))
    End Function

    Public Shared Function Talbefen() As Site
        Return New Site(CInt(If(Environment.GetEnvironmentVariable("TALBEFEN_PORT"), "8002")))
    End Function

    ''' <summary>A name no earlier run has used.</summary>
    Public Shared Function Unique(ByVal prefix As String) As String
        Return prefix & DateTime.Now.ToString("HHmmssfff") & New Random().Next(100, 999)
    End Function

    ''' <summary>Form fields from name, value pairs.</summary>
    Public Shared Function Form(ParamArray kv() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i As Integer = 0 To kv.Length - 1 Step 2
            d(kv(i)) = kv(i + 1)
        Next
        Return d
    End Function

    ''' <summary>A date as the site writes it (zh-CN short date).</summary>
    Public Shared Function ShortDate(ByVal t As Date) As String
        Return t.ToString("yyyy/M/d", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>002_talbefen's administrator, logged in with the name and password of web.config's appSettings.</summary>
    Public Shared Function TalbefenAdmin() As Site
        Dim a = Talbefen()
        a.PostBack("admin/login.aspx", Form("username", "admin_fenmetra", "password", "CHANGE_ME_PASSWORD", "submit", "登录"))
        Return a
    End Function

    ''' <summary>Runs SQL with ? values on a database file of the repository (the SQLite file a site reads) and returns the first value it gives.</summary>
    Public Shared Function Db(ByVal file As String, ByVal sql As String, ParamArray values() As Object) As Object
        Using c As New SqliteConnection("Data Source=" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", file))
            c.Open()
            Dim cmd As New SqliteCommand(sql, c)
            For Each v In values
                cmd.Parameters.Add(New SqliteParameter With {.Value = v})
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Sends the next requests without the named cookie, as a browser does once it has lost it.</summary>
    Public Sub DropCookie(ByVal name As String)
        m_cookies.GetCookies(New Uri(BaseUrl))(name).Expired = True
    End Sub

    Public Function Send(ByVal path As String, Optional ByVal form As IDictionary(Of String, String) = Nothing) As HttpResponseMessage
        If form Is Nothing Then Return m_client.GetAsync(BaseUrl & path).Result
        Return m_client.PostAsync(BaseUrl & path, New FormUrlEncodedContent(form)).Result
    End Function

    Public Function Text(ByVal path As String, Optional ByVal form As IDictionary(Of String, String) = Nothing) As String
        Return Send(path, form).Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Posts a Web Forms page back: its hidden fields, then the given ones.</summary>
    Public Function PostBack(ByVal path As String, ByVal fields As IDictionary(Of String, String)) As String
        Dim page As String = Text(path)
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(page, "<input[^>]*type=""hidden""[^>]*name=""([^""]+)""[^>]*value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For Each kv In fields
            form(kv.Key) = kv.Value
        Next
        Return Text(path, form)
    End Function
End Class
