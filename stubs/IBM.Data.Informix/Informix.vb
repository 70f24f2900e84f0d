' STAND-IN for IBM's Informix .NET provider (IBM.Data.Informix). The real provider and its server
' cannot be had here. This small replacement holds only the members the project calls and runs
' the Informix SQL on a SQLite database file through Mono.Data.Sqlite. The connection string
' names that file: "Database=/path/to/file.db" (other Informix keys are ignored).
' It turns what the project's Informix SQL needs into SQLite: "?" markers bind by position, the
' owner prefix "root." is dropped, "FROM a, b, outer c" becomes a LEFT JOIN whose ON clause takes
' the WHERE conditions on the outer table (Informix applies them before the join), and a literal
' 0 into the first column this_id of an INSERT asks for the next serial number. SQLite errors
' come back as IfxException.
Imports System.Data.Common
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace IBM.Data.Informix

    Public Class IfxConnection
        Implements IDbConnection

        Private mConnectionString As String = ""
        Friend Inner As SqliteConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal connString As String)
            ConnectionString = connString
        End Sub

        Public Property ConnectionString As String Implements IDbConnection.ConnectionString
            Get
                Return mConnectionString
            End Get
            Set(ByVal value As String)
                mConnectionString = value
            End Set
        End Property

        Public ReadOnly Property ConnectionTimeout As Integer Implements IDbConnection.ConnectionTimeout
            Get
                Return 15
            End Get
        End Property

        Public ReadOnly Property Database As String Implements IDbConnection.Database
            Get
                Dim builder As New DbConnectionStringBuilder()
                builder.ConnectionString = mConnectionString
                If builder.ContainsKey("Database") Then Return CStr(builder("Database"))
                Return ""
            End Get
        End Property

        Public ReadOnly Property State As ConnectionState Implements IDbConnection.State
            Get
                If Inner Is Nothing Then Return ConnectionState.Closed
                Return Inner.State
            End Get
        End Property

        Public Sub Open() Implements IDbConnection.Open
            Try
                ' This opens the SQLite file named by the connection string's Database key. The
                ' real provider instead connects to an Informix server.
                If Inner Is Nothing Then Inner = New SqliteConnection("Data Source=" & Database & ";Version=3")
                Inner.Open()
                Using pragma As New SqliteCommand("PRAGMA busy_timeout = 10000; PRAGMA case_sensitive_like = 1", Inner)
                    pragma.ExecuteNonQuery()
                End Using
            Catch ex As SqliteException
                Throw New IfxException(ex)
            End Try
        End Sub

        Public Sub Close() Implements IDbConnection.Close
            If Inner IsNot Nothing Then Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Inner IsNot Nothing Then Inner.Dispose()
            Inner = Nothing
        End Sub

        Public Function BeginTransaction() As IDbTransaction Implements IDbConnection.BeginTransaction
            ' This returns the SQLite transaction itself, where the real provider returns an
            ' IfxTransaction.
            Return Inner.BeginTransaction()
        End Function

        Public Function BeginTransaction(ByVal il As IsolationLevel) As IDbTransaction Implements IDbConnection.BeginTransaction
            Return Inner.BeginTransaction(il)
        End Function

        Public Sub ChangeDatabase(ByVal databaseName As String) Implements IDbConnection.ChangeDatabase
            ' This always throws in the stub, whereas the real connection switches to the named
            ' database.
            Throw New NotSupportedException()
        End Sub

        Public Function CreateCommand() As IDbCommand Implements IDbConnection.CreateCommand
            Return New IfxCommand("", Me)
        End Function
    End Class

    Public Class IfxParameter
        Public Property ParameterName As String
        Public Property Value As Object

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String, ByVal value As Object)
            ParameterName = name
            Me.Value = value
        End Sub
    End Class

    ''' <summary>The parameters of a command, bound in the order they were added.</summary>
    Public Class IfxParameterCollection
        Inherits ArrayList
        Implements IDataParameterCollection

        Default Public Overloads Property Item(ByVal parameterName As String) As Object Implements IDataParameterCollection.Item
            Get
                Return MyBase.Item(IndexOf(parameterName))
            End Get
            Set(ByVal value As Object)
                MyBase.Item(IndexOf(parameterName)) = value
            End Set
        End Property

        Public Overloads Function Contains(ByVal parameterName As String) As Boolean Implements IDataParameterCollection.Contains
            Return IndexOf(parameterName) >= 0
        End Function

        Public Overloads Function IndexOf(ByVal parameterName As String) As Integer Implements IDataParameterCollection.IndexOf
            For i As Integer = 0 To Count - 1
                If CType(MyBase.Item(i), IfxParameter).ParameterName = parameterName Then Return i
            Next
            Return -1
        End Function

        Public Overloads Sub RemoveAt(ByVal parameterName As String) Implements IDataParameterCollection.RemoveAt
            RemoveAt(IndexOf(parameterName))
        End Sub
    End Class

    Public Class IfxCommand
        Implements IDbCommand

        Private mConnection As IfxConnection
        Private ReadOnly mParameters As New IfxParameterCollection()

        Public Sub New(ByVal commandText As String)
            Me.CommandText = commandText
        End Sub

        Public Sub New(ByVal commandText As String, ByVal conn As IfxConnection)
            Me.CommandText = commandText
            mConnection = conn
        End Sub

        Public Property CommandText As String Implements IDbCommand.CommandText
        ''' <summary>
        ''' The stub stores this value but never applies it. The real command stops waiting for a
        ''' statement after this many seconds.
        ''' </summary>
        Public Property CommandTimeout As Integer Implements IDbCommand.CommandTimeout
        Public Property CommandType As CommandType = CommandType.Text Implements IDbCommand.CommandType
        Public Property Transaction As IDbTransaction Implements IDbCommand.Transaction
        Public Property UpdatedRowSource As UpdateRowSource Implements IDbCommand.UpdatedRowSource

        Public Property Connection As IDbConnection Implements IDbCommand.Connection
            Get
                Return mConnection
            End Get
            Set(ByVal value As IDbConnection)
                mConnection = CType(value, IfxConnection)
            End Set
        End Property

        Public ReadOnly Property Parameters As IfxParameterCollection
            Get
                Return mParameters
            End Get
        End Property

        Private ReadOnly Property DataParameters As IDataParameterCollection Implements IDbCommand.Parameters
            Get
                Return mParameters
            End Get
        End Property

        ''' <summary>The SQLite command for the translated text, with the parameters bound by position.</summary>
        Friend Function CreateSqliteCommand() As SqliteCommand
            If mConnection Is Nothing OrElse mConnection.State <> ConnectionState.Open Then
                Throw New InvalidOperationException("The connection is not open.")
            End If
            Dim cmd As New SqliteCommand(Translate(CommandText), mConnection.Inner)
            For i As Integer = 0 To mParameters.Count - 1
                Dim value As Object = CType(mParameters(i), IfxParameter).Value
                cmd.Parameters.AddWithValue("@p" & (i + 1), If(value, DBNull.Value))
            Next
            Return cmd
        End Function

        Public Function ExecuteNonQuery() As Integer Implements IDbCommand.ExecuteNonQuery
            Try
                Using cmd As SqliteCommand = CreateSqliteCommand()
                    Return cmd.ExecuteNonQuery()
                End Using
            Catch ex As SqliteException
                Throw New IfxException(ex)
            End Try
        End Function

        Public Function ExecuteScalar() As Object Implements IDbCommand.ExecuteScalar
            Try
                Using cmd As SqliteCommand = CreateSqliteCommand()
                    Return cmd.ExecuteScalar()
                End Using
            Catch ex As SqliteException
                Throw New IfxException(ex)
            End Try
        End Function

        Public Function ExecuteReader() As IfxDataReader
            Return New IfxDataReader(ExecuteSqliteReader(CommandBehavior.Default))
        End Function

        Private Function ExecuteDataReader(ByVal behavior As CommandBehavior) As IDataReader Implements IDbCommand.ExecuteReader
            Return ExecuteSqliteReader(behavior)
        End Function

        Private Function ExecuteDataReader() As IDataReader Implements IDbCommand.ExecuteReader
            Return ExecuteSqliteReader(CommandBehavior.Default)
        End Function

        Friend Function ExecuteSqliteReader(ByVal behavior As CommandBehavior) As SqliteDataReader
            Try
                Return CreateSqliteCommand().ExecuteReader(behavior)
            Catch ex As SqliteException
                Throw New IfxException(ex)
            End Try
        End Function

        ''' <summary>
        ''' This does nothing in the stub, whereas a real provider's Cancel tries to stop a running
        ''' command.
        ''' </summary>
        Public Sub Cancel() Implements IDbCommand.Cancel
        End Sub

        ''' <summary>
        ''' This is empty in the stub, whereas the real provider prepares the statement on the
        ''' server.
        ''' </summary>
        Public Sub Prepare() Implements IDbCommand.Prepare
        End Sub

        Public Function CreateParameter() As IDbDataParameter Implements IDbCommand.CreateParameter
            ' This throws in the stub, whereas the real command returns a new IfxParameter. Here,
            ' parameters have to be built with New IfxParameter.
            Throw New NotSupportedException()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ' ---- Informix SQL to SQLite ----

        Friend Shared Function Translate(ByVal sql As String) As String
            ' The real provider sends the command text to the server as written. This stub
            ' rewrites it for SQLite on every run, so SQL outside the rewrites it handles can
            ' behave differently here.
            sql = NumberMarkers(sql)
            sql = Regex.Replace(sql, "\broot\.", "", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "^(\s*insert\s+into\s+\w+\s*\(\s*this_id\s*,.*?\)\s*values\s*\(\s*)0(\s*,)", "$1NULL$2", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Return OuterToLeftJoin(sql)
        End Function

        ''' <summary>Each ? outside a string literal becomes @p1, @p2, ... in order.</summary>
        Private Shared Function NumberMarkers(ByVal sql As String) As String
            Dim result As New StringBuilder()
            Dim inQuote As Boolean = False
            Dim n As Integer = 0
            For Each c As Char In sql
                If c = "'"c Then inQuote = Not inQuote
                If c = "?"c AndAlso Not inQuote Then
                    n += 1
                    result.Append("@p" & n)
                Else
                    result.Append(c)
                End If
            Next
            Return result.ToString()
        End Function

        Private Shared Function OuterToLeftJoin(ByVal sql As String) As String
            Dim m As Match = Regex.Match(sql, "\bfrom\b(?<from>.*?)\bwhere\b(?<where>.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success OrElse Not Regex.IsMatch(m.Groups("from").Value, "\bouter\s", RegexOptions.IgnoreCase) Then Return sql
            Dim fromText As New List(Of String)
            Dim outerTables As New List(Of String)
            For Each table As String In m.Groups("from").Value.Split(","c)
                Dim outerMatch As Match = Regex.Match(table, "^\s*outer\s+(.*?)\s*$", RegexOptions.IgnoreCase)
                If outerMatch.Success Then outerTables.Add(outerMatch.Groups(1).Value) Else fromText.Add(table.Trim())
            Next
            Dim conditions As List(Of String) = SplitAnd(m.Groups("where").Value)
            Dim joined As String = String.Join(", ", fromText)
            For Each outerTable As String In outerTables
                Dim pattern As String = "\b" & Regex.Escape(outerTable) & "\."
                Dim onConditions As List(Of String) = conditions.FindAll(Function(c) Regex.IsMatch(c, pattern, RegexOptions.IgnoreCase))
                conditions.RemoveAll(Function(c) Regex.IsMatch(c, pattern, RegexOptions.IgnoreCase))
                If onConditions.Count = 0 Then onConditions.Add("1=1")
                joined &= " LEFT JOIN " & outerTable & " ON " & String.Join(" AND ", onConditions)
            Next
            Dim result As String = sql.Substring(0, m.Index) & "FROM " & joined
            If conditions.Count > 0 Then result &= " WHERE " & String.Join(" AND ", conditions)
            Return result
        End Function

        ''' <summary>The top-level AND terms of a condition (an AND inside brackets stays).</summary>
        Private Shared Function SplitAnd(ByVal condition As String) As List(Of String)
            Dim terms As New List(Of String)
            Dim current As String = Nothing
            For Each piece As String In Regex.Split(condition, "\s+and\s+", RegexOptions.IgnoreCase)
                current = If(current Is Nothing, piece, current & " AND " & piece)
                If current.Split("("c).Length = current.Split(")"c).Length Then
                    terms.Add(current.Trim())
                    current = Nothing
                End If
            Next
            If current IsNot Nothing Then terms.Add(current.Trim())
            Return terms
        End Function
    End Class

    Public Class IfxDataAdapter
        Inherits DataAdapter

        Private ReadOnly mCommand As IfxCommand

        Public Sub New(ByVal command As IfxCommand)
            mCommand = command
        End Sub

        Public Overrides Function Fill(ByVal dataSet As DataSet) As Integer
            Return Fill(dataSet, "Table")
        End Function

        ''' <summary>Runs the select and loads its rows into the named table, opening a closed connection for the time.</summary>
        Public Overloads Function Fill(ByVal dataSet As DataSet, ByVal tableName As String) As Integer
            Dim conn As IDbConnection = mCommand.Connection
            Dim wasClosed As Boolean = conn.State <> ConnectionState.Open
            If wasClosed Then conn.Open()
            Try
                Using reader As SqliteDataReader = mCommand.ExecuteSqliteReader(CommandBehavior.Default)
                    Return Fill(dataSet, tableName, reader, 0, 0)
                End Using
            Catch ex As SqliteException
                Throw New IfxException(ex)
            Finally
                If wasClosed Then conn.Close()
            End Try
        End Function
    End Class

    ''' <summary>
    ''' This reader offers only these few members and does not implement IDataReader, unlike the
    ''' real IfxDataReader, which is a full data reader.
    ''' </summary>
    Public Class IfxDataReader
        Private ReadOnly mReader As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            mReader = reader
        End Sub

        Public Function Read() As Boolean
            Return mReader.Read()
        End Function

        Public ReadOnly Property FieldCount As Integer
            Get
                Return mReader.FieldCount
            End Get
        End Property

        Public Function GetName(ByVal i As Integer) As String
            Return mReader.GetName(i)
        End Function

        Public Function GetDataTypeName(ByVal i As Integer) As String
            Return mReader.GetDataTypeName(i)
        End Function

        Default Public ReadOnly Property Item(ByVal i As Integer) As Object
            Get
                Return mReader(i)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return mReader(name)
            End Get
        End Property

        Public Sub Close()
            mReader.Close()
        End Sub
    End Class

    Public Class IfxError
        Public Property NativeError As Integer
        Public Property Message As String
        Public Property SQLState As String
    End Class

    ''' <summary>The errors of one IfxException, read by index or enumerated.</summary>
    Public Class IfxErrorCollection
        Implements IEnumerable

        Private ReadOnly mErrors As New List(Of IfxError)

        Friend Sub Add(ByVal err As IfxError)
            mErrors.Add(err)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mErrors.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As IfxError
            Get
                Return mErrors(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mErrors.GetEnumerator()
        End Function
    End Class

    Public Class IfxException
        Inherits DbException

        Public ReadOnly Property Errors As New IfxErrorCollection()

        ''' <summary>A SQLite error, with its result code as a negative native error as Informix gives.</summary>
        Friend Sub New(ByVal ex As SqliteException)
            MyBase.New(ex.Message, ex)
            Dim err As New IfxError()
            ' The native error here is the SQLite result code negated, not an Informix error
            ' number, and SQLState is always IX000. Code that branches on particular Informix
            ' error codes therefore sees different values in this stub.
            err.NativeError = -CInt(ex.ErrorCode)
            err.Message = ex.Message
            err.SQLState = "IX000"
            Errors.Add(err)
            HResult = err.NativeError
        End Sub
    End Class

End Namespace
