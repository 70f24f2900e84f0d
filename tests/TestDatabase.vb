Imports System.Configuration
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Tests

    ''' <summary>The test database: made once from the shipped schema, emptied before each test.</summary>
    Public Module TestDatabase

        ''' <summary>The database file the tests use: the test configuration's, or the started host's.</summary>
        Public Property FilePath As String = ConfigurationManager.ConnectionStrings("DefaultIFX").ConnectionString.Split("="c)(1)

        ''' <summary>
        ''' Deletes any old file so the schema script, run as one command, starts from nothing; the
        ''' script is read from the test output directory.
        ''' </summary>
        Public Sub Create()
            If File.Exists(FilePath) Then File.Delete(FilePath)
            Exec(File.ReadAllText(Path.Combine(TestContext.CurrentContext.TestDirectory, "schema.sql")))
        End Sub

        Public Sub Clear()
            ' Deletes the rows of every table listed in sqlite_master but keeps the schema, so
            ' Create runs once per run rather than once per test.
            For Each table As DataRow In Query("select name from sqlite_master where type = 'table'").Rows
                Exec("delete from " & table("name").ToString)
            Next
        End Sub

        ''' <summary>Runs SQL with @p1, @p2, ... bound to the values in order.</summary>
        Public Sub Exec(ByVal sql As String, ByVal ParamArray values() As Object)
            ' Each call opens and disposes its own connection, so no open transaction or
            ' connection state lasts from one call to the next.
            Using conn As SqliteConnection = Open(), cmd As SqliteCommand = Command(conn, sql, values)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Using conn As SqliteConnection = Open(), cmd As SqliteCommand = Command(conn, sql, values)
                Dim table As New DataTable
                ' The reader is loaded while the connection is still open; the rows stay in the
                ' DataTable after Using closes it.
                table.Load(cmd.ExecuteReader())
                Return table
            End Using
        End Function

        Public Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
            Using conn As SqliteConnection = Open(), cmd As SqliteCommand = Command(conn, sql, values)
                ' SQLite returns integer results such as count(*) as Long, which is why the tests
                ' compare them with 0L and 1L.
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Private Function Open() As SqliteConnection
            ' FilePath is the text after the first "=" of the DefaultIFX connection string, so
            ' that string must hold a single key and value.
            Dim conn As New SqliteConnection("Data Source=" & FilePath & ";Version=3")
            conn.Open()
            Return conn
        End Function

        Private Function Command(ByVal conn As SqliteConnection, ByVal sql As String, ByVal values() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                ' Parameters are numbered from one, so the first value binds to @p1, as the tests'
                ' SQL expects.
                cmd.Parameters.AddWithValue("@p" & (i + 1), values(i))
            Next
            Return cmd
        End Function

    End Module

    ''' <summary>Makes the test database once for the whole run, and starts the SQL Server stand-in on it.</summary>
    <SetUpFixture()> _
    Public Class TestRun

        ''' <summary>
        ''' OneTimeSetUp in a SetUpFixture runs once, before any fixture in the namespace.
        ''' </summary>
        <OneTimeSetUp()> _
        Public Sub MakeDatabase()
            ' The database is built before the server starts, and the server is given the same
            ' file path that TestDatabase writes.
            TestDatabase.Create()
            ' The port is the part after the comma in the DefaultSQL data source, as in host,port;
            ' a data source without a comma and a numeric port makes this line throw.
            Dim server As String = New SqlClient.SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("DefaultSQL").ConnectionString).DataSource
            SqlServerStandIn.TdsServer.Start(Integer.Parse(server.Split(","c)(1)), TestDatabase.FilePath)
        End Sub

    End Class

End Namespace
