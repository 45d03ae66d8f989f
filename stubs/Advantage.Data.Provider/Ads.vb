' Stand-in for the Advantage database client (Advantage.Data.Provider), which is not to be had here.
' It hands every call on to Npgsql, so that a PostgreSQL server stands in for the database server.
' The SQL is passed on as the code sends it; TSql.Translate rewrites only the T-SQL forms that
' PostgreSQL does not take.
Imports System.Data
Imports System.Data.Common
Imports Npgsql

Namespace Advantage.Data.Provider

    Public Class AdsConnection
        Inherits DbConnection

        Friend ReadOnly Inner As New NpgsqlConnection()
        Private mConnectionString As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal AConnectionString As String)
            ConnectionString = AConnectionString
        End Sub

        ' Takes the string that SystemConfig.SetDBConnectionstring builds (Data Source, Initial
        ' Catalog, User ID, Password) and gives Npgsql its own keys.
        Public Overrides Property ConnectionString As String
            Get
                Return mConnectionString
            End Get
            Set(value As String)
                mConnectionString = If(value, "")
                Dim csb As New NpgsqlConnectionStringBuilder()
                ' Only the keys below reach Npgsql; any other setting in the string, and any part
                ' without "=", is ignored here instead of being acted on as the library's own
                ' connection would.
                For Each part As String In mConnectionString.Split(";"c)
                    Dim pos As Integer = part.IndexOf("="c)
                    If pos < 0 Then Continue For
                    Dim key As String = part.Substring(0, pos).Replace(" ", "").ToLowerInvariant()
                    Dim val As String = part.Substring(pos + 1).Trim()
                    Select Case key
                        Case "datasource", "server", "host"
                            If val.Contains("\") Then val = val.Substring(0, val.IndexOf("\"c))
                            If val.Contains(",") Then
                                csb.Port = CInt(val.Substring(val.IndexOf(","c) + 1))
                                val = val.Substring(0, val.IndexOf(","c))
                            End If
                            If val.ToUpperInvariant() = "(LOCAL)" OrElse val = "" Then val = "localhost"
                            csb.Host = val
                        Case "initialcatalog", "database"
                            csb.Database = val
                        Case "userid", "username", "uid"
                            csb.Username = val
                        Case "password", "pwd"
                            csb.Password = val
                    End Select
                Next
                Inner.ConnectionString = csb.ConnectionString
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return Inner.Database
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Inner.DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Inner.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Overrides Sub Open()
            Inner.Open()
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Inner.ChangeDatabase(databaseName)
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Return New AdsTransaction(Me, Inner.BeginTransaction(isolationLevel))
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New AdsCommand("", Me)
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class AdsTransaction
        Inherits DbTransaction

        Private ReadOnly mConnection As AdsConnection
        Friend ReadOnly Inner As NpgsqlTransaction

        Friend Sub New(ByVal AConnection As AdsConnection, ByVal AInner As NpgsqlTransaction)
            mConnection = AConnection
            Inner = AInner
        End Sub

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return mConnection
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return Inner.IsolationLevel
            End Get
        End Property

        Public Overrides Sub Commit()
            Inner.Commit()
        End Sub

        Public Overrides Sub Rollback()
            Inner.Rollback()
        End Sub
    End Class

    Public Class AdsCommand
        Inherits DbCommand

        Friend ReadOnly Inner As New NpgsqlCommand()
        Private mConnection As AdsConnection
        Private mTransaction As AdsTransaction
        Private mCommandText As String = ""

        Public Sub New()
            Inner.CommandTimeout = 6000
        End Sub

        Public Sub New(ByVal ACommandText As String, ByVal AConnection As AdsConnection)
            Me.New()
            CommandText = ACommandText
            DbConnection = AConnection
        End Sub

        Public Overrides Property CommandText As String
            Get
                Return mCommandText
            End Get
            Set(value As String)
                mCommandText = If(value, "")
            End Set
        End Property

        Public Overrides Property CommandTimeout As Integer
            Get
                Return Inner.CommandTimeout
            End Get
            Set(value As Integer)
                Inner.CommandTimeout = value
            End Set
        End Property

        Public Overrides Property CommandType As CommandType
            Get
                Return Inner.CommandType
            End Get
            Set(value As CommandType)
                Inner.CommandType = value
            End Set
        End Property

        Public Overrides Property DesignTimeVisible As Boolean

        Public Overrides Property UpdatedRowSource As UpdateRowSource
            Get
                Return Inner.UpdatedRowSource
            End Get
            Set(value As UpdateRowSource)
                Inner.UpdatedRowSource = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return mConnection
            End Get
            Set(value As DbConnection)
                mConnection = CType(value, AdsConnection)
                Inner.Connection = If(mConnection Is Nothing, Nothing, mConnection.Inner)
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return Inner.Parameters
            End Get
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return mTransaction
            End Get
            Set(value As DbTransaction)
                mTransaction = CType(value, AdsTransaction)
                Inner.Transaction = If(mTransaction Is Nothing, Nothing, mTransaction.Inner)
            End Set
        End Property

        Public Overrides Sub Cancel()
            Inner.Cancel()
        End Sub

        ''' <summary>
        ''' Empty in this stub: the statement is not prepared on the server, as DbCommand.Prepare
        ''' does in ADO.NET providers, and each execution sends the text again.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New AdsParameter()
        End Function

        ' Hands the translated text and the parameters to Npgsql. Text values go untyped, so that
        ' PostgreSQL compares them with number and date columns as SQL Server would.
        Private Sub PrepareInner()
            Dim positional As Boolean = False
            Inner.CommandText = TSql.Translate(mCommandText, positional)
            For Each p As NpgsqlParameter In Inner.Parameters
                If positional Then p.ParameterName = ""
                If TypeOf p.Value Is String AndAlso p.DbType = DbType.String Then
                    p.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown
                End If
            Next
        End Sub

        ' Runs the call on Npgsql; a failed statement comes back as AdsException. Inside a
        ' transaction each statement runs under a savepoint, so that a failed one is undone alone and
        ' the transaction goes on, as on the database server the code was written for. A reader's
        ' savepoint stays until the transaction ends, as the reader still holds the connection.
        Private Function Run(Of T)(ByVal ACall As Func(Of T), Optional ByVal AKeepSavepoint As Boolean = False) As T
            PrepareInner()
            Dim tr As NpgsqlTransaction = If(mTransaction Is Nothing, Nothing, mTransaction.Inner)
            If tr IsNot Nothing AndAlso tr.Connection Is Nothing Then tr = Nothing
            If tr IsNot Nothing Then tr.Save("ads_statement")
            Try
                Dim result As T = ACall()
                If tr IsNot Nothing AndAlso Not AKeepSavepoint Then tr.Release("ads_statement")
                Return result
            Catch ex As PostgresException
                If tr IsNot Nothing Then tr.Rollback("ads_statement")
                Throw New AdsException(ex)
            End Try
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Return Run(Function() Inner.ExecuteNonQuery())
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return Run(Function() Inner.ExecuteScalar())
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return Run(Of DbDataReader)(Function() Inner.ExecuteReader(behavior), True)
        End Function
    End Class

    ' A parameter of a command, named as the SQL text reads it (@name).
    Public Class AdsParameter
        Inherits NpgsqlParameter

        Public Sub New()
        End Sub

        Public Sub New(ByVal AName As String, ByVal AType As DbType)
            ParameterName = AName
            DbType = AType
        End Sub
    End Class

    Public Class AdsDataAdapter
        Inherits DbDataAdapter

        Public Sub New(ByVal ASelectCommand As AdsCommand)
            SelectCommand = ASelectCommand
        End Sub
    End Class

    Public Class AdsCommandBuilder
        Inherits DbCommandBuilder

        Public Sub New(ByVal AAdapter As AdsDataAdapter)
            DataAdapter = AAdapter
        End Sub

        ''' <summary>
        ''' Ignores the schema row in this stub, so generated parameters keep only what
        ''' DbCommandBuilder sets itself; ADO.NET command builders use this hook to add their
        ''' provider's own type, precision and scale.
        ''' </summary>
        Protected Overrides Sub ApplyParameterInfo(ByVal parameter As DbParameter, ByVal row As DataRow, ByVal statementType As System.Data.StatementType, ByVal whereClause As Boolean)
        End Sub

        Protected Overrides Function GetParameterName(ByVal parameterOrdinal As Integer) As String
            Return "@p" & parameterOrdinal.ToString()
        End Function

        Protected Overrides Function GetParameterName(ByVal parameterName As String) As String
            Return "@" & parameterName
        End Function

        Protected Overrides Function GetParameterPlaceholder(ByVal parameterOrdinal As Integer) As String
            Return "@p" & parameterOrdinal.ToString()
        End Function

        ''' <summary>
        ''' Empty in this stub, so assigning DataAdapter hooks nothing to the adapter; ADO.NET
        ''' command builders subscribe here to the adapter's RowUpdating event to supply missing
        ''' insert, update and delete commands during Update.
        ''' </summary>
        Protected Overrides Sub SetRowUpdatingHandler(ByVal adapter As DbDataAdapter)
        End Sub
    End Class

    ' A failed statement. Number carries the SQL Server error number of the same condition, which
    ' is what the code tests: 2627 duplicate key, 515 missing value, 1205 deadlock.
    Public Class AdsException
        Inherits DbException

        Public ReadOnly Property Number As Integer
        Public ReadOnly Property SqlState As String

        Public Sub New(ByVal AInner As PostgresException)
            MyBase.New(AInner.Message, AInner)
            SqlState = AInner.SqlState
            Select Case AInner.SqlState
                Case "23505" : Number = 2627
                Case "23502" : Number = 515
                Case "40P01" : Number = 1205
            End Select
        End Sub
    End Class

End Namespace
