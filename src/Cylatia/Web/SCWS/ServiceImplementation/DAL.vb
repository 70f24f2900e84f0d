Option Explicit On
Option Strict On

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Xml
Imports IBM.Data.Informix



Namespace Cylatia.Web.SCWS.ServiceImplementation
'Purpose of this class is to execute SQL queries. It uses Factory pattern. Based on the type of Dataprovider, it selects ojects,
'creates connections and executes commands.
Public Class DAL
    ''' <summary>
    ''' Both fields live across calls. The connection is created once per instance and reused, while
    ''' every public Execute call replaces the command, so one instance must not run two statements
    ''' at the same time.
    ''' </summary>
    Private wConnection As IDbConnection
    Private wCommand As IDbCommand

    
   
    ''' <summary>
    ''' A connection is only built while wConnection is Nothing, so the provider and connection
    ''' string of the first Config given to this instance stay in use for later calls, whatever
    ''' Config those pass. Provider must be one of the four cases, or wConnection stays Nothing when
    ''' State is read.
    ''' </summary>
    Private Sub Connect(ByVal Config As ConfigSettings)
        'Creates a Connection object. Then Opens up the connection
        'and sets to be used for executing queries.
        Try
            If IsNothing(wConnection) Then
                'Create connection based on DataProvder
                Select Case Config.Provider
                    Case DataProviderType.Sql
                        wConnection = New SqlConnection(Config.ConnectionString)
                    Case DataProviderType.Informix
                        wConnection = New IBM.Data.Informix.IfxConnection(Config.ConnectionString)
                    Case DataProviderType.OleDb
                        wConnection = New OleDbConnection(Config.ConnectionString)
                    Case DataProviderType.Odbc
                        wConnection = New Odbc.OdbcConnection(Config.ConnectionString)
                End Select
            End If
            If wConnection.State <> ConnectionState.Open Then
                ' Open Connection if it is not Open
                wConnection.Open()
            End If
        Catch ex As SqlException
            ' Each provider exception goes back to the caller. Nothing is handled or retried here.
            Throw ex
        Catch ex As IfxException
            Throw ex
        Catch ex As OleDbException
            Throw ex
        Catch ex As Odbc.OdbcException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub CreateCommand(ByVal Config As ConfigSettings, ByVal CommandText As String, ByVal CommandType As CommandType, ByVal ParamArray Params() As Pair)

        'Create command based on the CommandText using the Provider
        Select Case Config.Provider
            Case DataProviderType.Sql
                'Create a Sqlcommand and set the parameter objects.
                wCommand = (New SqlCommand(CommandText))
                For Each p As Pair In Params
                    Dim prm As New SqlParameter(p.First.ToString(), p.Second)
                    wCommand.Parameters.Add(prm)
                Next

            Case DataProviderType.OleDb
                'Create OleDbCommand and set the parameter objects.
                wCommand = (New OleDbCommand(CommandText))
                For Each p As Pair In Params
                    Dim prm As New OleDbParameter(p.First.ToString(), p.Second)
                    wCommand.Parameters.Add(prm)
                Next
            Case DataProviderType.Informix
                'Create IfxCommand and set the parameter objects.
                wCommand = (New IfxCommand(CommandText))
                For Each p As Pair In Params
                    Dim prm As New IfxParameter(p.First.ToString(), p.Second)
                    wCommand.Parameters.Add(prm)
                Next

            Case DataProviderType.Odbc
                'Create Odbc Command
                wCommand = (New System.Data.Odbc.OdbcCommand(CommandText))
                For Each p As Pair In Params
                    Dim prm As New System.Data.Odbc.OdbcParameter(p.First.ToString(), p.Second)
                    wCommand.Parameters.Add(prm)
                Next
        End Select

        'Set other properties of Command object
        wCommand.CommandType = CommandType
    End Sub

    ''' <summary>
    ''' Each cast succeeds only when wCommand was built for the same provider, which holds when the
    ''' same Config went to CreateCommand just before.
    ''' </summary>
    Private Function CreateAdapter(ByVal config As ConfigSettings) As IDataAdapter
        'Create DataAdapter object based on the DataProvider
        Select Case config.Provider
            Case DataProviderType.Sql
                Return New SqlDataAdapter(CType(wCommand, SqlCommand))
            Case DataProviderType.OleDb
                Return New OleDbDataAdapter(CType(wCommand, OleDbCommand))
            Case DataProviderType.Informix
                Return New IfxDataAdapter(CType(wCommand, IfxCommand))
            Case DataProviderType.Odbc
                Return New Odbc.OdbcDataAdapter(CType(wCommand, Odbc.OdbcCommand))
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Shared by both public ExecuteQuery overloads, which call CreateCommand first so that
    ''' wCommand is ready.
    ''' </summary>
    Private Function ExecuteQuery(ByVal config As ConfigSettings, ByVal resulttype As ReturnType) As Object
        'Opens connection and executes the command.
        Connect(config)
        'Set command's connection property
        wCommand.Connection = wConnection

        If resulttype = ReturnType.DataReaderType Then
            ' The reader keeps the connection open. With CloseConnection, closing the reader also
            ' closes the connection, so the caller must close it. The command is not disposed on
            ' this path.
            Return wCommand.ExecuteReader(CommandBehavior.CloseConnection)
        ElseIf resulttype = ReturnType.StringType Then
            Try
                ' The Finally closes the connection and disposes the command even when
                ' ExecuteScalar throws.
                Return Cylatia.SystemBase.sysFunction.nz(wCommand.ExecuteScalar, "")
            Finally
                wConnection.Close()
                wCommand.Dispose()
            End Try
        Else
            ' Fill runs the command on the connection opened above and loads every result set into
            ' ds. The connection is closed in the Finally whether or not Fill succeeds.
            Dim da As IDataAdapter = CreateAdapter(config)
            Dim ds As New DataSet
            Try
                da.Fill(ds)
            Finally
                wConnection.Close()
            End Try

            If resulttype = ReturnType.DataSetType Then
                wCommand.Dispose()
                Return ds
            Else
                wCommand.Dispose()
                ' Any ReturnType other than DataReaderType, StringType and DataSetType ends here
                ' and gets the DataSet wrapped in an XmlDataDocument, which exposes the same rows
                ' as XML.
                Dim dd As XmlDataDocument = New XmlDataDocument(ds)
                Return dd
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs CommandText as plain SQL text with no parameters.
    ''' </summary>
    Public Function ExecuteQuery(ByVal Config As ConfigSettings, ByVal ResultType As ReturnType, ByVal CommandText As String) As Object
        'If user does not request a command type , then the CommandType.Text is assumed
        'by default.
        CreateCommand(Config, CommandText, CommandType.Text)
        Return ExecuteQuery(Config, ResultType)
    End Function

    ''' <summary>
    ''' With CommandType.StoredProcedure, CommandText is the procedure name and the Pairs become its
    ''' parameters.
    ''' </summary>
    Public Function ExecuteQuery(ByVal Config As ConfigSettings, ByVal ResultType As ReturnType, ByVal CommandText As String, ByVal CommandType As CommandType, ByVal ParamArray Params() As Pair) As Object
        CreateCommand(Config, CommandText, CommandType, Params)

        Return ExecuteQuery(Config, ResultType)
    End Function


    ''' <summary>
    ''' The connection is closed in the Finally even if the statement fails. Unlike the query paths,
    ''' this path leaves the command undisposed.
    ''' </summary>
    Private Sub ExecuteNonQuery(ByVal Config As ConfigSettings)
        Connect(Config)
        wCommand.Connection = wConnection
        Try
            wCommand.ExecuteNonQuery()
        Finally
            wConnection.Close()
        End Try

    End Sub

    Public Sub ExecuteNonQuery(ByVal Config As ConfigSettings, ByVal CommandText As String)
        CreateCommand(Config, CommandText, CommandType.Text)
        ExecuteNonQuery(Config)
    End Sub

    Public Sub ExecuteNonQuery(ByVal Config As ConfigSettings, ByVal CommandText As String, ByVal CommandType As CommandType, ByVal ParamArray Params() As Pair)
        CreateCommand(Config, CommandText, CommandType, Params)
        ExecuteNonQuery(Config)
    End Sub

    ''' <summary>
    ''' Builds the SELECT by plain concatenation, so where must be a complete condition. For
    ''' example, Dlookup(cfg, "Name", "Customer", "Id = 7") runs "Select Name from Customer where Id
    ''' = 7". Through the scalar path, only the first column of the first row comes back, as a
    ''' string.
    ''' </summary>
    Public Function Dlookup(ByVal Config As ConfigSettings, ByVal fieldname As String, ByVal table As String, ByVal where As String) As String
        Dim cmdtext As String
        cmdtext = "Select " & fieldname & " from " & table & " where " & where
        Return CStr(ExecuteQuery(Config, ReturnType.StringType, cmdtext, CommandType.Text))
    End Function

    ''' <summary>
    ''' Uses the same concatenation as Dlookup, wrapping the field in Sum(). Dmax below differs only
    ''' in the aggregate.
    ''' </summary>
    Public Function Dsum(ByVal Config As ConfigSettings, ByVal fieldname As String, ByVal table As String, ByVal where As String) As String
        Dim cmdtext As String
        cmdtext = "Select Sum(" & fieldname & ") from " & table & " where " & where
        Return CStr(ExecuteQuery(Config, ReturnType.StringType, cmdtext, CommandType.Text))
    End Function

    Public Function Dmax(ByVal Config As ConfigSettings, ByVal fieldname As String, ByVal table As String, ByVal where As String) As String
        Dim cmdtext As String
        cmdtext = "Select Max(" & fieldname & ") from " & table & " where " & where
        Return CStr(ExecuteQuery(Config, ReturnType.StringType, cmdtext, CommandType.Text))
    End Function

    Public Function Dcount(ByVal Config As ConfigSettings, ByVal fieldname As String, ByVal table As String, ByVal where As String) As String
        Dim cmdtext As String
        ' For Informix the field name is ignored and Count(*) counts every matching row. Other
        ' providers use Count(field), which in SQL skips rows where that field is NULL, so the two
        ' can differ on the same data.
        If Config.Provider = DataProviderType.Informix Then
            cmdtext = "Select Count(*) from " & table & " where " & where
        Else
            cmdtext = "Select Count(" & fieldname & ") from " & table & " where " & where
        End If
        Return CStr(ExecuteQuery(Config, ReturnType.StringType, cmdtext, CommandType.Text))
    End Function

End Class

End Namespace
