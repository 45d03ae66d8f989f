' Shared helpers open and close ADO.NET connections of three provider kinds, chosen by a type
' string ("SQL", "OLEDB" or "ADV"), and build commands, data adapters and parameters against the
' shared SysVar.DBCon. ExecuteSql and GetDataCSql both take SQL text from GetSql and pass a
' Nothing command to CreateDataAdapterSql, which builds an unexecuted command plus adapter. They
' then add parameters named after the field collections before executing or filling. SQLDirect
' runs raw SQL text with logging controlled by SysVar.G_LogSql and retries on deadlocks. Most
' failures are reported through the shared OnError and OnLog events or returned as text rather
' than thrown, so callers must inspect return values.
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Advantage.Data.Provider



Partial Public Class ContentFormatter


    Public DA_Menue As SqlClient.SqlDataAdapter         ' DataAdapter 
    Public DS_Menue As DataSet                          'DataSet für Button-Menue

    Public C_Menue As Collection



    ''' <summary>
    ''' Shared events, so a handler attached once receives reports from every shared method here;
    ''' OnError gets the sender name, the exception, the SQL text and extra text, and OnLog gets the
    ''' arguments each raise site passes.
    ''' </summary>
    Public Shared Event OnError As OnErrorEventHandler
    Public Shared Event OnLog As OnLogEventHandler


    '-------------------------------------------------------------------------------
    ' Add-Info : Open Data-Base
    '-------------------------------------------------------------------------------
    Public Shared Function DBOpen(ByRef ADBCon As IDbConnection, ByVal ADBConnection As String, ByVal ADBConTyp As String) As String
        ' An empty return means the connection ended up open; any text is an error message.
        Dim ret As String = ""

        Try
            ' An existing connection is reused as it stands unless it is broken or closed; a
            ' broken one is closed first, then any closed one is disposed and dropped so a fresh
            ' object is built from the connection string below.
            If Not ADBCon Is Nothing Then
                If ADBCon.State = ConnectionState.Broken Then ADBCon.Close()
                If ADBCon.State = ConnectionState.Closed Then
                    ADBCon.Dispose()
                    ADBCon = Nothing
                End If
            End If
            ' A type string other than the three cases leaves ADBCon Nothing, so the Open call
            ' below throws and the error text is returned.
            If ADBCon Is Nothing Then
                Select Case ADBConTyp.ToUpper
                    Case "SQL"
                        ADBCon = New System.Data.SqlClient.SqlConnection(ADBConnection)
                    Case "OLEDB"
                        ADBCon = New System.Data.OleDb.OleDbConnection(ADBConnection)
                    Case "ADV"
                        ADBCon = New Advantage.Data.Provider.AdsConnection(ADBConnection)
                End Select
            End If

            ' A connection that is already open is kept, so repeated calls with a live connection
            ' do nothing.
            If ADBCon.State <> ConnectionState.Open Then ADBCon.Open()

        Catch ex As Exception
            ret = "Error in DBOpen " & ADBConTyp & ":" & ex.Message
            Call DBClose(ADBCon)
        End Try

        ' A first failure leads to exactly one more attempt; DBClose has set ADBCon to Nothing, so
        ' the retry always builds a new connection object.
        If ret.Length > 0 Then
            Try
                If ADBCon Is Nothing Then
                    Select Case ADBConTyp.ToUpper
                        Case "SQL"
                            ADBCon = New System.Data.SqlClient.SqlConnection(ADBConnection)
                        Case "OLEDB"
                            ADBCon = New System.Data.OleDb.OleDbConnection(ADBConnection)
                        Case "ADV"
                            ADBCon = New Advantage.Data.Provider.AdsConnection(ADBConnection)
                    End Select
                End If

                If ADBCon.State <> ConnectionState.Open Then ADBCon.Open()

            Catch ex As Exception
                ' If the retry fails too, ret is replaced by the retry's bare message without the
                ' "Error in DBOpen" prefix, and the connection is closed and set to Nothing again.
                ret = ex.Message
                Call DBClose(ADBCon)
            End Try
        End If

        Return ret
    End Function
    '-------------------------------------------------------------------------------
    ' Add-Info : Close Data-Base
    '-------------------------------------------------------------------------------
    Public Shared Sub DBClose(ByRef ADBCon As IDbConnection)
        ' ADBCon is ByRef, so the caller's variable becomes Nothing; DBOpen relies on this to
        ' rebuild the connection in its retry.
        Try
            If Not ADBCon Is Nothing Then
                ADBCon.Close()
                ADBCon.Dispose()
                ADBCon = Nothing
            End If
        Catch ex As Exception
            ' A failing Close shows a message box, but the connection is still disposed and
            ' cleared so the caller never keeps a half-closed object.
            MsgBox(ex.Message)
            If Not ADBCon Is Nothing Then
                ADBCon.Dispose()
                ADBCon = Nothing
            End If
        End Try
    End Sub

    '----------------------------------------------------------//-------------
    ' Kreieren eines Sql-Command-Objects
    '----------------------------------------------------------------------
    Public Shared Function CreateSqlCon(Optional ByRef ASqlTrans As Object = Nothing) As IDbCommand
        ' Returns a command, not a connection: an empty command of the provider kind in
        ' SysVar.DBConTyp, bound to SysVar.DBCon, with its text left for the caller. An unknown
        ' type leaves ret Nothing, and the Connection assignment then throws.
        Dim ret As IDbCommand = Nothing

        Select Case SysVar.DBConTyp.ToUpper
            Case "SQL"
                ret = New System.Data.SqlClient.SqlCommand
            Case "OLEDB"
                ret = New System.Data.OleDb.OleDbCommand
            Case "ADV"
                ret = New Advantage.Data.Provider.AdsCommand
        End Select

        ret.Connection = SysVar.DBCon
        ' The transaction is passed as Object and assigned late-bound, so it must be the
        ' transaction type of the same provider.
        If Not ASqlTrans Is Nothing Then ret.Transaction = ASqlTrans

        Return ret
    End Function


    ''' <summary>
    ''' Works in two modes. When ASqlCmd is Nothing, it builds a command holding ASql and does not
    ''' execute it, which is how ExecuteSql and GetDataCSql get a command they can add parameters
    ''' to. When a command is passed in, its text is replaced by ASql and run once with
    ''' ExecuteNonQuery before the adapter is wrapped around it.
    ''' </summary>
    Private Shared Sub CreateDataAdapterSql(ByRef ASqlCmd As Object, ByRef ADa As Object, ByRef ASql As String)
        Dim NoSqlExecute As Boolean = False

        If ASqlCmd Is Nothing Then
            NoSqlExecute = True
            Select Case SysVar.DBConTyp.ToUpper
                Case "SQL"
                    ASqlCmd = New SqlClient.SqlCommand(ASql, SysVar.DBCon)
                Case "OLEDB"
                    ASqlCmd = New System.Data.OleDb.OleDbCommand(ASql, SysVar.DBCon)
                Case "ADV"
                    ASqlCmd = New Advantage.Data.Provider.AdsCommand(ASql, SysVar.DBCon)
            End Select
        End If
        Try
            ' The runtime type of the command, not DBConTyp, picks the adapter class, so a
            ' passed-in command of any of the three kinds gets a matching adapter.
            If TypeOf (ASqlCmd) Is System.Data.SqlClient.SqlCommand Then
                If Not NoSqlExecute Then
                    ASqlCmd.CommandText = ASql
                    ASqlCmd.ExecuteNonQuery()
                End If
                ADa = New SqlClient.SqlDataAdapter(ASqlCmd)
                ' The timeout of 6000 seconds is set after the adapter exists, but the adapter
                ' holds the same command object, so the timeout still applies to its Fill; only
                ' the SqlClient branch sets it.
                ASqlCmd.CommandTimeout = 6000
            End If

            If TypeOf (ASqlCmd) Is System.Data.OleDb.OleDbCommand Then
                If Not NoSqlExecute Then
                    ASqlCmd.CommandText = ASql
                    ASqlCmd.ExecuteNonQuery()
                End If
                ADa = New System.Data.OleDb.OleDbDataAdapter(ASqlCmd)
            End If
            If TypeOf (ASqlCmd) Is Advantage.Data.Provider.AdsCommand Then
                If Not NoSqlExecute Then
                    ASqlCmd.CommandText = ASql
                    ASqlCmd.ExecuteNonQuery()
                End If
                ADa = New Advantage.Data.Provider.AdsDataAdapter(ASqlCmd)
            End If


        Catch ex As Exception
            ' Exceptions are reported and swallowed, so ADa can come back Nothing and the caller
            ' continues.
            RaiseEvent OnError("CreateDataAdapterSql", ex, ASql, "")

        End Try
    End Sub
    ''' <summary>
    ''' Same two modes as the overload above, but the connection and provider type come from the
    ''' arguments instead of SysVar. There is no Try, so execution errors propagate to the caller.
    ''' </summary>
    Private Shared Sub CreateDataAdapterSql(ByRef ASqlCmd As Object, ByRef ADa As Object, ByRef ASql As String, ByRef ADBCon As Object, ADBContyp As String)
        Dim NoSqlExecute As Boolean = False

        If ASqlCmd Is Nothing Then
            NoSqlExecute = True
            Select Case ADBContyp.ToUpper
                Case "SQL"
                    ASqlCmd = New System.Data.SqlClient.SqlCommand(ASql, ADBCon)
                Case "OLEDB"
                    ASqlCmd = New System.Data.OleDb.OleDbCommand(ASql, ADBCon)
                Case "ADV"
                    ASqlCmd = New Advantage.Data.Provider.AdsCommand(ASql, ADBCon)
            End Select
        End If
        If TypeOf (ASqlCmd) Is System.Data.SqlClient.SqlCommand Then
            If Not NoSqlExecute Then
                ASqlCmd.CommandText = ASql
                ASqlCmd.ExecuteNonQuery()
            End If
            ADa = New SqlClient.SqlDataAdapter(ASqlCmd)
            ASqlCmd.CommandTimeout = 6000
        End If

        If TypeOf (ASqlCmd) Is System.Data.OleDb.OleDbCommand Then
            If Not NoSqlExecute Then
                ASqlCmd.CommandText = ASql
                ASqlCmd.ExecuteNonQuery()
            End If
            ADa = New System.Data.OleDb.OleDbDataAdapter(ASqlCmd)
        End If
        If TypeOf (ASqlCmd) Is Advantage.Data.Provider.AdsCommand Then
            If Not NoSqlExecute Then
                ASqlCmd.CommandText = ASql
                ASqlCmd.ExecuteNonQuery()
            End If
            ADa = New Advantage.Data.Provider.AdsDataAdapter(ASqlCmd)
        End If

    End Sub

    '-------------------------------------------------------------------------------
    ' Execute SQL-COmmand (Creates SQL, Fills Parameter and Executes The Command
    '-------------------------------------------------------------------------------
    Public Shared Function ExecuteSql(ByVal ASqlType As String, _
                        ByVal AClTable As Collection, _
                        ByRef AClFields As Collection, _
                        ByRef AClValues As Collection, _
                        ByRef AClWhereField As Collection, _
                        ByRef AClWhereVal As Collection, _
                        ByRef AClOrder As Collection _
                        ) As Integer

        Dim CmdSql As IDbCommand = Nothing      ' Native Sql-Command 
        Dim DaSql As Object = Nothing          ' Native DataAdapter for Sql-Command
        Dim SqlExeret As Integer
        Dim sql As String = ""
        Dim i As Integer
        Dim whexp1 As String


        ' CreateSql-Text
        sql = GetSql(ASqlType, AClTable, AClFields, AClValues, AClWhereField, AClWhereVal, Nothing, Nothing, AClOrder)
        ' CmdSql goes in as Nothing, so the statement is only prepared here and runs once, at
        ' ExecuteNonQuery below, after all parameters are attached.
        Call CreateDataAdapterSql(CmdSql, DaSql, sql)



        ' Add-Parameters for Fields (if in Collection)
        If Not AClFields Is Nothing Then
            For i = 1 To AClFields.Count
                ' The name is "@p" and the field name, as the SQL text reads it, e.g. "@pName".
                ' AClValues needs at least as many items as AClFields.
                Dim p As IDbDataParameter = CmdSql.CreateParameter() : p.ParameterName = "@p" & AClFields.Item(i).ToString : CmdSql.Parameters.Add(p)
                CmdSql.Parameters.Item("@p" & AClFields.Item(i).ToString).Value = AClValues.Item(i)
            Next
        End If

        ' Add Parameter for Where-Part (if in Collection
        If Not AClWhereField Is Nothing Then
            ' Where-parameter names carry the position as well as the field, e.g. a second where
            ' field "Id" gives "@pw2Id". The same field can therefore appear twice with distinct
            ' names; where fields beyond the count of AClWhereVal get no parameter.
            For i = 1 To AClWhereField.Count
                If AClWhereVal.Count >= i Then
                    Dim pw As IDbDataParameter = CmdSql.CreateParameter() : pw.ParameterName = "@pw" & i.ToString & AClWhereField.Item(i).ToString : CmdSql.Parameters.Add(pw)
                    whexp1 = AClWhereVal(i).ToString
                    CmdSql.Parameters.Item("@pw" & i.ToString & AClWhereField.Item(i).ToString).Value = AClWhereVal.Item(i)
                End If
            Next
        End If

        Try
            ' Returns the affected row count; on failure OnError is raised and the function
            ' returns 0, because SqlExeret keeps its default.
            SqlExeret = CmdSql.ExecuteNonQuery

        Catch ex As Exception
            RaiseEvent OnError("ExecuteSql", ex, sql, "")

        End Try

        ' The command and the helper adapter are disposed whether or not execution failed.
        CmdSql.Dispose()
        CmdSql = Nothing
        DaSql.dispose()

        Return SqlExeret

    End Function

    '-------------------------------------------------------------------------------
    ' Execute SQL-COmmand - Old Version -  (in UP000, UP100, ....)
    '-------------------------------------------------------------------------------
    Public Shared Function SQLDirect(ByVal ASql As String, ByVal ASender As String, Optional ByRef ASqlCmd As Object = Nothing, Optional ByVal AAddErrText As String = "", Optional ByVal AErrLogSuppress As Boolean = False) As String
        ' Returns "" on success, "Error ..." or "Deadlock-Error" on failure, or, in read-logging
        ' mode, the first column of the first row of the result.
        Dim retcode As String = ""
        Dim LocCmd As IDbCommand = Nothing
        Dim LocFreeCmd As Boolean = False
        Dim logSql As Boolean = False
        Dim sqlex As Object
        Dim RetryCount = 0
        Dim Finished As Boolean = False

        Dim myRandom As New Random
        Dim RandomWait As Integer = 0
        Dim LogShowError As Boolean = True
        Dim myRetDaten As Object = Nothing
        Dim retdaten As Boolean = False


        ' A command supplied by the caller is reused and left undisposed; otherwise one is created
        ' from SysVar.DBCon and flagged for disposal at the end.
        If Not ASqlCmd Is Nothing Then
            If TypeOf (ASqlCmd) Is System.Data.IDbCommand Then
                LocCmd = ASqlCmd
            End If
        End If
        If LocCmd Is Nothing Then
            If Not SysVar.DBCon Is Nothing Then
                LocCmd = SysVar.DBCon.CreateCommand
                LocFreeCmd = True
            Else
                MsgBox("Sql-Direkt   - Keine DB-Connection!")
                Return "Error"
            End If
        End If
        ' A closed or broken connection is reopened here, before any logging decision.
        If LocCmd.Connection.State = ConnectionState.Closed Or LocCmd.Connection.State = ConnectionState.Broken Then LocCmd.Connection.Open()

        If Not LocCmd Is Nothing Then

            ' Keywords are matched anywhere in the upper-cased text, so a column such as
            ' "UPDATED_AT" also counts as an UPDATE. Only the read mode sets retdaten, which makes
            ' a SELECT run a second time through ExecuteScalar to produce the return value.
            Select Case SysVar.G_LogSql
                Case SysVar.cLogSqlNone
                    'No Logging
                Case SysVar.cLogSqlWrite
                    If InStr(ASql.ToUpper, "INSERT") > 0 Then logSql = True
                    If InStr(ASql.ToUpper, "UPDATE") > 0 Then logSql = True
                    If InStr(ASql.ToUpper, "DELETE") > 0 Then logSql = True
                Case SysVar.cLogSqlRead
                    If InStr(ASql.ToUpper, "SELECT") > 0 Then
                        logSql = True
                        retdaten = True
                    End If
                Case SysVar.cLogSqlRW
                    If InStr(ASql.ToUpper, "INSERT") > 0 Then logSql = True
                    If InStr(ASql.ToUpper, "UPDATE") > 0 Then logSql = True
                    If InStr(ASql.ToUpper, "DELETE") > 0 Then logSql = True
                    If InStr(ASql.ToUpper, "SELECT") > 0 Then logSql = True
                Case SysVar.cLogSqlAll
                    logSql = True
            End Select
            ' Only the first 8 characters are checked, so "DROP TABLE x" turns off both logging
            ' and error events, but a DROP later in a batch does not.
            If InStr(Mid(ASql, 1, 8).ToUpper, "DROP") > 0 Then
                logSql = False
                LogShowError = False
                'Logging Off for Drop Command
            End If
            ' The suppress flag only silences error events for statements containing INSERT;
            ' others still report.
            If AErrLogSuppress = True Then
                If InStr(ASql.ToUpper, "INSERT") > 0 Then LogShowError = False
            End If
            If logSql Then
                RaiseEvent OnLog(ASender & " SqlDirect ", "SQL", ASql)
            End If
            LocCmd.CommandText = ASql
            LocCmd.CommandTimeout = 6000




            Do Until Finished
                Try
                    LocCmd.ExecuteNonQuery()
                    If retdaten Then
                        myRetDaten = LocCmd.ExecuteScalar
                        If Not myRetDaten Is Nothing Then
                            If IsDBNull(myRetDaten) Then
                                retcode = ""
                            Else
                                retcode = myRetDaten
                                ' A scalar of "0" is returned as "", the same as NULL or no row.
                                If retcode = "0" Then retcode = ""
                            End If
                        End If
                    End If
                    Finished = True
                Catch ex As Exception
                    retcode = ""
                    'Important: DeadLock -> frequent updates/DELETE would cause a Deadlock in the Program (if the SAP-Programms are working in parallel .... 
                    'So that 2 Processes which are concurrently updating/ starting  with the same table/key-value would appear an SQL-Exeception: ERR-1204 or 1205
                    ' In that case-> the sql-update will be repeated 5-6 times with a wait-period. before an error will appear

                    SystemConfig.GCLV_Msg.Put(ASql, "_Msg1")
                    ' This raise happens on every failure; the non-deadlock paths below raise
                    ' OnError again, so subscribers can get two events for one error.
                    If LogShowError Then
                        RaiseEvent OnError(ASender, ex, ASql, AAddErrText)
                    End If

                    If TypeOf (ex) Is SqlClient.SqlException OrElse TypeOf (ex) Is AdsException Then
                        sqlex = ex
                        ' Numbers 1204 and 1205 are read late-bound, which works for both
                        ' SqlException and AdsException. RetryCount grows from 0 while it is at
                        ' most 5, giving up to six waits and seven executions in total; the
                        ' seventh failure sees RetryCount 6 and stops.
                        If sqlex.Number = 1204 Or sqlex.Number = 1205 Then
                            ' DeadLock
                            If RetryCount > 5 Then
                                Finished = True
                                retcode = "Deadlock-Error"
                                RaiseEvent OnLog(ex, "ErrDeadLock", ASender & vbCrLf & ex.Message & vbCrLf & ASql)

                            Else
                                RetryCount += 1
                                ' Each wait is between 1000 and 2999 ms (the upper bound of Next
                                ' is exclusive), so a full retry run can sleep about 18 seconds.
                                RandomWait = myRandom.Next(1000, 3000)
                                Threading.Thread.Sleep(RandomWait)

                            End If
                        Else
                            Finished = True
                            retcode = "Error"
                            retcode &= " " & sqlex.Number.ToString & " " & sqlex.Message

                            If LogShowError Then
                                RaiseEvent OnError(ASender & " SqlDirect", ex, ASql, "")
                            End If

                        End If
                    Else
                        ' Any other exception type, e.g. an OleDbException, ends the loop at once
                        ' without retry.
                        retcode = "Error"
                        retcode &= " " & ex.Message
                        Finished = True
                        If LogShowError Then
                            RaiseEvent OnError(ASender & " SqlDirect", ex, ASql, "")
                        End If
                    End If


                End Try

            Loop

        End If

        ' Only a command created here is disposed; a caller's command stays usable.
        If LocFreeCmd Then
            If Not LocCmd Is Nothing Then
                LocCmd.Dispose()
                LocCmd = Nothing

            End If
        End If

        Return retcode

    End Function

    'SQL-Command Retrieve   : GetDataSql - for adapting old Functions....
    '-------------------------------------------------------------------------------
    ' GetData from SQL-Table
    '-------------------------------------------------------------------------------
    Public Shared Function GetDataCSql(ATable As String, _
                                 ByRef ADa As Object, _
                                 ByRef AClTable As Collection, _
                                 ByRef AClFields As Collection, _
                                 ByRef AClValues As Collection, _
                                 ByRef AClWhereField As Collection, _
                                 ByRef AClWhereVal As Collection, _
                                 ByRef AClWhereOpt As Collection, _
                                 ByRef AClWhereLog As Collection, _
                                 ByRef AClOrder As Collection) As System.Data.DataSet

        ' Builds a SELECT from the collections, including operator and logic options, fills it
        ' into a new DataSet under the table name ATable, and hands the adapter back through ADa.
        Dim CmdSql As IDbCommand = Nothing
        Dim Ds As System.Data.DataSet
        Dim ASql As String
        Dim i As Integer
        Dim LogSql As Boolean = False

        ASql = GetSql("SELECT", AClTable, AClFields, AClValues, AClWhereField, AClWhereVal, AClWhereOpt, AClWhereLog, AClOrder)

        ' Two Select Cases combine: the first sets logging for the parameter and all modes, the
        ' second adds the read and read-write modes; write and none leave it false.
        Select Case SysVar.G_LogSql
            Case SysVar.cLogSqlParam
                LogSql = True
            Case SysVar.cLogSqlAll
                LogSql = True
        End Select
        Select Case SysVar.G_LogSql
            Case SysVar.cLogSqlNone
                'No Logging
            Case SysVar.cLogSqlWrite
            Case SysVar.cLogSqlRead
                LogSql = True
            Case SysVar.cLogSqlRW
                LogSql = True
            Case SysVar.cLogSqlAll
                LogSql = True
        End Select

        If LogSql Then
            RaiseEvent OnLog("GetDataCSql", "SQL", "GetDataCSql SQL  --- " & vbCr & ASql)
        End If


        ' As in ExecuteSql, CmdSql starts as Nothing, so the command is created unexecuted and its
        ' where parameters are attached before Fill runs it.
        Call CreateDataAdapterSql(CmdSql, ADa, ASql)

        If Not AClWhereField Is Nothing Then
            For i = 1 To AClWhereField.Count
                If AClWhereVal.Count >= i Then
                    Select Case SysVar.DBConTyp.ToUpper
                        Case "SQL"
                            ' Every where parameter is typed as text and given the value's
                            ' ToString, so e.g. 42 is sent as "42" and compared as a string value.
                            CmdSql.Parameters.Add(New SqlClient.SqlParameter("@pw" & i.ToString & AClWhereField.Item(i).ToString, SqlDbType.VarChar))
                        Case "OLEDB"
                            CmdSql.Parameters.Add(New System.Data.OleDb.OleDbParameter("@pw" & i.ToString & AClWhereField.Item(i).ToString, OleDb.OleDbType.VarChar))
                        Case "ADV"
                            CmdSql.Parameters.Add(New AdsParameter("@pw" & i.ToString & AClWhereField.Item(i).ToString, DbType.String))
                    End Select

                    CmdSql.Parameters.Item("@pw" & i.ToString & AClWhereField.Item(i).ToString).Value = AClWhereVal(i).ToString
                End If
            Next
        End If


        Ds = New Data.DataSet
        ' With constraints off, the key loaded by AddWithKey does not make Fill reject duplicate
        ' or null rows.
        Ds.EnforceConstraints = False

        ADa.MissingSchemaAction = MissingSchemaAction.AddWithKey
        Try
            ADa.Fill(Ds, ATable)

        Catch ex As Exception
            ' A failed Fill raises OnError and returns Nothing, so callers must check for
            ' Nothing.
            RaiseEvent OnError("GetDataCSql", ex, ASql, "")
            Ds = Nothing
        End Try

        Return Ds

    End Function


End Class
