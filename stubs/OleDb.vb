' Stand-in for System.Data.OleDb with the Jet and SQLOLEDB providers (not on Mono): hands the SQL on to SQLite through Mono.Data.Sqlite.
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Only six members, with the same numbers as in the real enum, which has many more.
    ''' </summary>
    Public Enum OleDbType
        [Integer] = 3
        [Double] = 5
        [Date] = 7
        WChar = 130
        VarChar = 200
        VarWChar = 202
    End Enum

    ''' <summary>
    ''' "Data Source" names the database file: the mapped .mdb path for Jet, the data_server setting
    ''' for SQLOLEDB; a relative name is taken from the application's root folder.
    ''' </summary>
    Public Class OleDbConnection
        Inherits DbConnection
        Friend Inner As SqliteConnection
        Private m_cs As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            m_cs = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return m_cs
            End Get
            Set(ByVal value As String)
                m_cs = value
            End Set
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Dim b As New DbConnectionStringBuilder With {.ConnectionString = m_cs}
                Dim f As String = CStr(b("Data Source"))
                If Not Path.IsPathRooted(f) AndAlso Web.HttpRuntime.AppDomainAppPath IsNot Nothing Then
                    f = Path.Combine(Web.HttpRuntime.AppDomainAppPath, f)
                End If
                Return f
            End Get
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return Path.GetFileNameWithoutExtension(DataSource)
            End Get
        End Property

        ''' <summary>
        ''' A fixed text even on a closed connection, where the real class gives the provider's
        ''' version and throws when closed.
        ''' </summary>
        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return "SQLite"
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                If Inner Is Nothing Then Return ConnectionState.Closed
                Return Inner.State
            End Get
        End Property

        ''' <summary>
        ''' An already open connection is left as it is here, where the real Open throws
        ''' InvalidOperationException.
        ''' </summary>
        Public Overrides Sub Open()
            If State = ConnectionState.Open Then Return
            Inner = New SqliteConnection("Data Source=" & DataSource & ";Default Timeout=30")
            Inner.Open()
        End Sub

        Public Overrides Sub Close()
            If Inner IsNot Nothing Then Inner.Dispose()
            Inner = Nothing
        End Sub

        ''' <summary>
        ''' Always throws here, where the real class switches the database of an open connection.
        ''' </summary>
        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Return Inner.BeginTransaction()
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OleDbCommand With {.Connection = Me}
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class OleDbCommand
        Inherits DbCommand
        Private m_conn As OleDbConnection
        Private ReadOnly m_params As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, Optional ByVal connection As OleDbConnection = Nothing)
            CommandText = cmdText
            m_conn = connection
        End Sub

        Public Overrides Property CommandText As String = ""
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.None
        Protected Overrides Property DbTransaction As DbTransaction

        Public Shadows Property Connection As OleDbConnection
            Get
                Return m_conn
            End Get
            Set(ByVal value As OleDbConnection)
                m_conn = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return m_conn
            End Get
            Set(ByVal value As DbConnection)
                m_conn = CType(value, OleDbConnection)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return m_params
            End Get
        End Property

        ' Mono's late binder sees the base class's Parameters too and then will not index the result:
        ' cmd.Parameters("@P1") on an Object finds its parameter here.
        Public Shadows ReadOnly Property Parameters(ByVal name As String) As OleDbParameter
            Get
                Return m_params(name)
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return m_params
            End Get
        End Property

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New OleDbParameter
        End Function

        ''' <summary>
        ''' Cancel and Prepare do nothing here.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub

        ' The SQL Server statements that SQLite has no words for are answered from the database file.
        Private Function ServerStatement() As DbDataReader
            If Regex.IsMatch(CommandText, "^\s*(exec\s+)?sp_helpfile\b", RegexOptions.IgnoreCase) Then
                Return FileList()
            End If
            If Regex.IsMatch(CommandText, "\bdbcc\s+shrinkdatabase\b", RegexOptions.IgnoreCase) Then
                Call New SqliteCommand("VACUUM;", m_conn.Inner).ExecuteNonQuery()
                Return FileList()
            End If
            Return Nothing
        End Function

        Private Function FileList() As DbDataReader
            Dim t As New DataTable
            For Each c As String In New String() {"name", "fileid", "filename", "filegroup", "size", "maxsize", "growth", "usage"}
                t.Columns.Add(c)
            Next
            Dim f As String = m_conn.DataSource
            t.Rows.Add(m_conn.Database, 1, f, "PRIMARY", (New FileInfo(f).Length \ 1024) & " KB", "Unlimited", "10%", "data only")
            Return t.CreateDataReader()
        End Function

        Private Function Inner() As SqliteCommand
            ' A closed connection is opened on demand here, where the real command throws
            ' InvalidOperationException. Each execution builds a fresh SqliteCommand from the
            ' translated SQL, with the parameters in list order.
            If m_conn.State <> ConnectionState.Open Then m_conn.Open()
            Dim c As New SqliteCommand(OleDbSql.Translate(CommandText), m_conn.Inner)
            For Each p As OleDbParameter In m_params
                c.Parameters.Add(New SqliteParameter With {.Value = OleDbSql.ToDb(p.Value)})
            Next
            Return c
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Dim r As DbDataReader = ServerStatement()
            If r IsNot Nothing Then Return 0
            Return Inner().ExecuteNonQuery()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return Inner().ExecuteScalar()
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Dim r As DbDataReader = ServerStatement()
            If r IsNot Nothing Then Return r
            Return Inner().ExecuteReader(behavior)
        End Function
    End Class

    Public Class OleDbParameter
        Inherits DbParameter

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String, ByVal value As Object)
            ParameterName = name
            Me.Value = value
        End Sub

        Public Sub New(ByVal name As String, ByVal dataType As OleDbType, Optional ByVal size As Integer = 0)
            ParameterName = name
            OleDbType = dataType
            Me.Size = size
        End Sub

        Public Property OleDbType As OleDbType = OleDbType.VarWChar
        ''' <summary>
        ''' OleDbType and DbType are kept apart here, so setting one leaves the other as it was,
        ''' unlike the real class.
        ''' </summary>
        Public Overrides Property DbType As DbType = DbType.Object
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean = True
        Public Overrides Property ParameterName As String = ""
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String = ""
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object

        Public Overrides Sub ResetDbType()
            DbType = DbType.Object
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Inherits DbParameterCollection
        Private ReadOnly m_list As New List(Of OleDbParameter)

        Public Overloads Function Add(ByVal p As OleDbParameter) As OleDbParameter
            m_list.Add(p)
            Return p
        End Function

        Public Overloads Function Add(ByVal name As String, ByVal dataType As OleDbType, Optional ByVal size As Integer = 0) As OleDbParameter
            Return Add(New OleDbParameter(name, dataType, size))
        End Function

        Public Function AddWithValue(ByVal name As String, ByVal value As Object) As OleDbParameter
            Return Add(New OleDbParameter(name, value))
        End Function

        Default Public Shadows Property Item(ByVal index As Integer) As OleDbParameter
            Get
                Return m_list(index)
            End Get
            Set(ByVal value As OleDbParameter)
                m_list(index) = value
            End Set
        End Property

        ''' <summary>
        ''' An unknown name makes IndexOf return -1, so the list throws ArgumentOutOfRangeException,
        ''' where the real collection throws IndexOutOfRangeException.
        ''' </summary>
        Default Public Shadows Property Item(ByVal name As String) As OleDbParameter
            Get
                Return m_list(IndexOf(name))
            End Get
            Set(ByVal value As OleDbParameter)
                m_list(IndexOf(name)) = value
            End Set
        End Property

        Public Overloads Overrides Function Add(ByVal value As Object) As Integer
            m_list.Add(CType(value, OleDbParameter))
            Return m_list.Count - 1
        End Function

        Public Overrides Sub AddRange(ByVal values As Array)
            For Each v As Object In values
                Add(v)
            Next
        End Sub

        Public Overrides Sub Clear()
            m_list.Clear()
        End Sub

        Public Overrides Function Contains(ByVal value As Object) As Boolean
            Return m_list.Contains(TryCast(value, OleDbParameter))
        End Function

        Public Overrides Function Contains(ByVal value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(ByVal array As Array, ByVal index As Integer)
            CType(m_list, Collections.ICollection).CopyTo(array, index)
        End Sub

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Public Overrides Function GetEnumerator() As Collections.IEnumerator
            Return m_list.GetEnumerator()
        End Function

        Protected Overrides Function GetParameter(ByVal index As Integer) As DbParameter
            Return m_list(index)
        End Function

        Protected Overrides Function GetParameter(ByVal parameterName As String) As DbParameter
            Return m_list(IndexOf(parameterName))
        End Function

        Public Overrides Function IndexOf(ByVal value As Object) As Integer
            Return m_list.IndexOf(TryCast(value, OleDbParameter))
        End Function

        Public Overrides Function IndexOf(ByVal parameterName As String) As Integer
            Return m_list.FindIndex(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            m_list.Insert(index, CType(value, OleDbParameter))
        End Sub

        Public Overrides Sub Remove(ByVal value As Object)
            m_list.Remove(TryCast(value, OleDbParameter))
        End Sub

        Public Overrides Sub RemoveAt(ByVal index As Integer)
            m_list.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(ByVal parameterName As String)
            m_list.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Sub SetParameter(ByVal index As Integer, ByVal value As DbParameter)
            m_list(index) = CType(value, OleDbParameter)
        End Sub

        Protected Overrides Sub SetParameter(ByVal parameterName As String, ByVal value As DbParameter)
            m_list(IndexOf(parameterName)) = CType(value, OleDbParameter)
        End Sub

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return m_list
            End Get
        End Property
    End Class

    Public Class OleDbDataAdapter
        Inherits DbDataAdapter
        Public Event RowUpdating As EventHandler(Of RowUpdatingEventArgs)

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Shadows Property SelectCommand As OleDbCommand
            Get
                Return CType(MyBase.SelectCommand, OleDbCommand)
            End Get
            Set(ByVal value As OleDbCommand)
                MyBase.SelectCommand = value
            End Set
        End Property

        Public Shadows Property InsertCommand As OleDbCommand
            Get
                Return CType(MyBase.InsertCommand, OleDbCommand)
            End Get
            Set(ByVal value As OleDbCommand)
                MyBase.InsertCommand = value
            End Set
        End Property

        Public Shadows Property UpdateCommand As OleDbCommand
            Get
                Return CType(MyBase.UpdateCommand, OleDbCommand)
            End Get
            Set(ByVal value As OleDbCommand)
                MyBase.UpdateCommand = value
            End Set
        End Property

        Public Shadows Property DeleteCommand As OleDbCommand
            Get
                Return CType(MyBase.DeleteCommand, OleDbCommand)
            End Get
            Set(ByVal value As OleDbCommand)
                MyBase.DeleteCommand = value
            End Set
        End Property

        Protected Overrides Sub OnRowUpdating(ByVal value As RowUpdatingEventArgs)
            RaiseEvent RowUpdating(Me, value)
        End Sub
    End Class

    Public Class OleDbCommandBuilder
        Inherits DbCommandBuilder

        Public Sub New()
            QuotePrefix = "["
            QuoteSuffix = "]"
        End Sub

        Public Sub New(ByVal adapter As OleDbDataAdapter)
            Me.New()
            DataAdapter = adapter
        End Sub

        ''' <summary>
        ''' Empty here, so parameters keep what the builder gave them, while the real builder sets
        ''' their OleDbType from the schema.
        ''' </summary>
        Protected Overrides Sub ApplyParameterInfo(ByVal parameter As DbParameter, ByVal row As DataRow, ByVal statementType As StatementType, ByVal whereClause As Boolean)
        End Sub

        Protected Overrides Function GetParameterName(ByVal parameterOrdinal As Integer) As String
            Return "p" & parameterOrdinal
        End Function

        Protected Overrides Function GetParameterName(ByVal parameterName As String) As String
            Return parameterName
        End Function

        Protected Overrides Function GetParameterPlaceholder(ByVal parameterOrdinal As Integer) As String
            Return "?"
        End Function

        Private Sub Adapter_RowUpdating(ByVal sender As Object, ByVal e As RowUpdatingEventArgs)
            RowUpdatingHandler(e)
        End Sub

        Protected Overrides Sub SetRowUpdatingHandler(ByVal adapter As DbDataAdapter)
            If adapter Is DataAdapter Then
                RemoveHandler CType(adapter, OleDbDataAdapter).RowUpdating, AddressOf Adapter_RowUpdating
            Else
                AddHandler CType(adapter, OleDbDataAdapter).RowUpdating, AddressOf Adapter_RowUpdating
            End If
        End Sub
    End Class

    ''' <summary>
    ''' What SqlDataSource finds through DbProviderFactories for the invariant name System.Data.OleDb.
    ''' </summary>
    Public NotInheritable Class OleDbFactory
        Inherits DbProviderFactory
        Public Shared ReadOnly Instance As New OleDbFactory

        Public Overrides Function CreateConnection() As DbConnection
            Return New OleDbConnection
        End Function

        Public Overrides Function CreateCommand() As DbCommand
            Return New OleDbCommand
        End Function

        Public Overrides Function CreateParameter() As DbParameter
            Return New OleDbParameter
        End Function

        Public Overrides Function CreateDataAdapter() As DbDataAdapter
            Return New OleDbDataAdapter
        End Function

        Public Overrides Function CreateCommandBuilder() As DbCommandBuilder
            Return New OleDbCommandBuilder
        End Function
    End Class

    ''' <summary>
    ''' What a site's asp:SqlDataSource is (web.config's tagMapping): Mono's DbProviderFactories keeps
    ''' the invariant System.Data.OleDb on its own OleDb whatever web.config adds, so the factory is given here.
    ''' </summary>
    Public Class OleDbDataSource
        Inherits Web.UI.WebControls.SqlDataSource

        Protected Overrides Function GetDbProviderFactory() As DbProviderFactory
            Return OleDbFactory.Instance
        End Function
    End Class

    ''' <summary>
    ''' Rewrites what Jet and SQL Server read otherwise than SQLite; dates go in as sortable text.
    ''' </summary>
    Friend Module OleDbSql
        Private Const DateText As String = "\d{1,4}[-/.]\d{1,2}[-/.]\d{1,4}(?:\s+\d{1,2}:\d{1,2}(?::\d{1,2})?(?:\s*[AaPp][Mm])?)?"

        ''' <summary>Text that is a four-digit year, month and day (by - or /, with or without a time) and a date in the site culture becomes sortable text; any other text stays as given.</summary>
        Function SortableDate(ByVal text As String) As String
            Dim value As Date
            If Not Regex.IsMatch(text, "^\s*\d{4}([-/])\d{1,2}\1\d{1,2}(\s+\d{1,2}:\d{2}(:\d{2})?)?\s*$") OrElse Not Date.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, value) Then Return text
            Return value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The real provider sends values as given. Here Date values and date-like strings become
        ''' yyyy-MM-dd HH:mm:ss text, and Nothing becomes DBNull.
        ''' </summary>
        Function ToDb(ByVal value As Object) As Object
            If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            If TypeOf value Is String Then Return SortableDate(CStr(value))
            If value Is Nothing Then Return DBNull.Value
            Return value
        End Function

        ''' <summary>
        ''' Unlike the real provider, this rewrites the SQL. For example, "SELECT TOP 5 * FROM t;"
        ''' becomes "SELECT * FROM t LIMIT 5;", "DELETE t WHERE ..." gains FROM, x.from becomes
        ''' x.[from], and #date# turns into quoted sortable text.
        ''' </summary>
        Function Translate(ByVal sql As String) As String
            sql = Regex.Replace(sql, "^\s*DELETE\s+(?!FROM\b)", "DELETE FROM ", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "(?<=\.)(from|to)\b", "[$1]", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "#(" & DateText & ")#", Function(m) "'" & SortableDate(m.Groups(1).Value) & "'")
            sql = Regex.Replace(sql, "'(" & DateText & ")'", Function(m) "'" & SortableDate(m.Groups(1).Value) & "'")
            Dim top As Match = Regex.Match(sql, "\bSELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If top.Success Then
                sql = sql.Remove(top.Index, top.Length).Insert(top.Index, "SELECT ").TrimEnd(";"c, " "c, vbCr, vbLf) & " LIMIT " & top.Groups(1).Value & ";"
            End If
            Return sql
        End Function
    End Module

End Namespace
