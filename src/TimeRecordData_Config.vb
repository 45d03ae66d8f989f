Option Explicit On


Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO


Partial Public Class TimeRecordData


    ''' <summary>
    ''' Looks up the day-group row for the current company by its number and returns the first
    ''' matching row. It returns Nothing when the query gives no DataSet or no row matches.
    ''' Apostrophes in ATagGrp are doubled, so a value such as O'K stays one SQL literal.
    ''' </summary>
    Public Shared Function T990Get(ByRef ATagGrp As String) As DataRow
        Dim ldrT990 As DataRow = Nothing
        Dim lsSql As String
        Dim lobjTA As Object = Nothing
        Dim lds As DataSet = Nothing
        Dim ldt As DataTable = Nothing

        lsSql = "Select * from T990_Tagesgruppen"
        lsSql = lsSql & " where T990_FirmaNR='" & SystemConfig.G_Comp.Nr & "' and"
        lsSql = lsSql & " T990_Nr = '" & Replace(ATagGrp, "'", "''") & "'"
        lds = ContentFormatter.GetDataSql("T990_Tagesgruppen", lsSql, lobjTA, Nothing, "", Nothing)
        If lds Is Nothing Then Return ldrT990
        ldt = lds.Tables("T990_Tagesgruppen")
        If ldt.Rows.Count > 0 Then
            ldrT990 = ldt.Rows(0)
        End If

        Return ldrT990
    End Function

    ''' <summary>
    ''' Runs the same day-group lookup and reads one of the columns T990_1 to T990_7, chosen by
    ''' ATagKn. For example, ATagKn = 3 reads T990_3 and converts it with CBool. The result is False
    ''' when no DataSet or row comes back, or when ATagKn is outside 1 to 7.
    ''' </summary>
    Public Shared Function T990FindGrp(ByRef ATagGrp As String, ByRef ATagKn As Integer) As Boolean
        Dim lbOK As Boolean = False
        Dim lsSql As String
        Dim lobjTA As Object = Nothing
        Dim lds As DataSet = Nothing
        Dim ldt As DataTable = Nothing
        Dim ldrT990 As DataRow = Nothing

        lsSql = "Select * from T990_Tagesgruppen"
        lsSql = lsSql & " where T990_FirmaNR='" & SystemConfig.G_Comp.Nr & "' and"
        lsSql = lsSql & " T990_Nr = '" & Replace(ATagGrp, "'", "''") & "'"
        lds = ContentFormatter.GetDataSql("T990_Tagesgruppen", lsSql, lobjTA, Nothing, "", Nothing)
        If lds Is Nothing Then Return lbOK
        ldt = lds.Tables("T990_Tagesgruppen")
        If ldt.Rows.Count > 0 Then
            ldrT990 = ldt.Rows(0)
            ' The range check keeps the built column name within T990_1..T990_7. A value of 0 or 8
            ' returns False without reading the row.
            If ATagKn >= 1 And ATagKn <= 7 Then
                lbOK = CBool(ldrT990("T990_" & ATagKn.ToString))
            End If
        End If
        Return lbOK
    End Function

    ''' <summary>
    ''' Maps a person's ZM code to the replacement stored in T991_ZMNew for the current company.
    ''' When there is no DataSet, no table or no matching row, AZM itself is returned unchanged.
    ''' </summary>
    Public Shared Function T991Find(ByRef APersNr As Long, ByVal AZM As String) As String
        Dim lsZMNew As String = AZM
        Dim lsSql As String
        Dim lobjTA As Object = Nothing
        Dim lds As DataSet = Nothing
        Dim ldt As DataTable = Nothing
        Dim ldrT991 As DataRow = Nothing

        lsSql = "Select * from T991_ZMPerson"
        lsSql = lsSql & " where T991_FirmaNR='" & SystemConfig.G_Comp.Nr & "'"
        lsSql = lsSql & " and T991_PersNr = " & APersNr.ToString
        lsSql = lsSql & " and T991_ZM = '" & Replace(AZM, "'", "''") & "'"
        lds = ContentFormatter.GetDataSql("T991_ZMPerson", lsSql, lobjTA, Nothing, "", Nothing)
        If Not lds Is Nothing Then
            ldt = lds.Tables("T991_ZMPerson")
            If Not ldt Is Nothing Then
                If ldt.Rows.Count > 0 Then
                    ldrT991 = ldt.Rows(0)
                    ' If several rows match, only the first one's T991_ZMNew is used.
                    lsZMNew = CStr(ldrT991("T991_ZMNew"))
                End If
            End If
        End If

        Return lsZMNew
    End Function

    ''' <summary>
    ''' Collapses the two-digit statuses into one digit. For example, "21" gives "2", while "40", an
    ''' empty string or any other value gives the default "0".
    ''' </summary>
    Public Shared Function GetFAStatus(ByVal ATA50Status As String) As String
        Dim lsFAStatus As String = "0"

        Select Case ATA50Status
            Case "10", "11"
                lsFAStatus = "1"    ' offen Schein geht in den Status 1 Offen.
            Case "20", "21"
                lsFAStatus = "2" ' In Arbeit Schein geht in den Status 2 In Arbeit.
            Case "30", "31"
                lsFAStatus = "3" ' Abgeschlossen Schein geht in den Status 3 Abgeschlossen.
        End Select
        Return lsFAStatus
    End Function

    ''' <summary>
    ''' Exports the rows of ATableName to two files, APath &amp; ATableName &amp; ".xml" and a
    ''' matching ".xsd" schema. APath is concatenated directly, so it must already end with a path
    ''' separator.
    ''' </summary>
    Public Shared Sub BackupTable(ByVal APath As String, ByVal ATableName As String,
                                  Optional ByVal AAbAenderung As String = "", Optional ByVal ABisAenderung As String = "")
        Dim lobjTA As Object = Nothing
        Dim lds As DataSet
        Dim ldt As DataTable
        Dim lsSql As String

        lsSql = "Select * from " & ATableName
        ' The change-stamp column name comes from the first five characters of the table name. For
        ' example, "U952_Stunden" gives "U952_Aenderung". Both bounds are compared as text and are
        ' inclusive.
        If AAbAenderung.Length > 0 Then
            Dim lsAen As String
            lsAen = Mid(ATableName, 1, 5)
            lsSql = lsSql & " where " & lsAen & "Aenderung >= '" & Replace(AAbAenderung, "'", "''") & "'"
        End If
        If ABisAenderung.Length > 0 Then
            Dim lsAen As String
            lsAen = Mid(ATableName, 1, 5)
            ' When only the upper bound is given, it has to open the where clause itself. When
            ' both are given, it is joined with "and".
            If AAbAenderung.Length > 0 Then
                lsSql = lsSql & " and "
            Else
                lsSql = lsSql & " where "
            End If
            lsSql = lsSql & lsAen & "Aenderung <= '" & Replace(ABisAenderung, "'", "''") & "'"
        End If
        lds = ContentFormatter.GetDataSql(ATableName, lsSql, lobjTA, Nothing, "", Nothing)
        ' No files are written when the query gives no DataSet.
        If lds Is Nothing Then
            Exit Sub
        End If

        ldt = lds.Tables(ATableName)
        ldt.WriteXml(APath & ATableName & ".xml")
        ldt.WriteXmlSchema(APath & ATableName & ".xsd")
        ldt.Dispose()
        lds.Dispose()
        lobjTA.Dispose()
    End Sub

    ''' <summary>
    ''' Restores a table from APath &amp; ATableName &amp; ".xml" and returns False only when
    ''' reading the file or writing the rows fails. Each error is appended to AMsgError on a new
    ''' vbCr line, prefixed with the table name. A missing file counts as success.
    ''' </summary>
    Public Shared Function RestoreTable(ByVal AApplKz As String, ByRef APath As String, ByRef ATableName As String,
                                            ByVal ADeleteAll As Boolean, ByVal AInsertOnly As Boolean,
                                            ByRef AMsgError As String) As Boolean
        Dim lobjTa As Object = Nothing
        Dim lds As DataSet
        Dim ldt As DataTable

        Dim lsSql As String = ""
        Dim ldbcmd As IDbCommand = Nothing
        Dim lbOk As Boolean = True
        Dim lbOverwrite As Boolean = False
        Dim lsSQLErr As String = ""

        If IO.File.Exists(APath & ATableName & ".xml") = False Then
            Return True
        End If

        ' The delete runs before the file is read, so a read failure further down leaves the table
        ' without its previous rows.
        If ADeleteAll = True Then
            lsSql = "delete from " & ATableName
            ContentFormatter.SQLDirect(lsSql, "RestoreTable", ldbcmd, "", False)
        End If

        RaiseEvent OnLog("ks001.Restore", "XMLImp", "Read TableFile " & ATableName & ".xml")

        lsSql = "Select * from " & ATableName
        ' With neither delete nor insert-only requested, the file goes straight to XMLInsert row
        ' by row. Rows whose key already exists are updated.
        If ADeleteAll = False And AInsertOnly = False Then
            If AInsertOnly = False Then
                lbOverwrite = True
            End If
            XMLInsert(ATableName, APath & ATableName & ".xml", lsSql, Nothing, lbOverwrite)
        Else
            RaiseEvent OnLog("ks001.Restore", "XMLImp", "SQL: " & lsSql)
            ' The current rows are loaded into a DataTable so that ReadXml can add the file's rows
            ' to it. UpdateData then writes that table back through the same adapter object.
            lds = ContentFormatter.GetDataSql(ATableName, lsSql, lobjTa, ldbcmd, "", Nothing)
            If Not lds Is Nothing Then
                ldt = lds.Tables(ATableName)

                Try
                    RaiseEvent OnLog("ks001.RestoreTable", "XMLImp", "Read TableFile " & ATableName & ".xml")
                    ldt.ReadXml(APath & ATableName & ".xml")
                Catch ex As Exception
                    lbOk = False
                    AMsgError = AMsgError & vbCr & ATableName & " - Read -  " & ex.Message
                    RaiseEvent OnLog("ks001.RestoreTable", "XMLImp", "Error Reading TableFile " & ATableName & ".xml   " & ex.Message)
                End Try
                If lbOk = True Then
                    Try
                        lsSQLErr = ContentFormatter.UpdateData(ldt, lobjTa)
                    Catch ex As Exception
                        lsSQLErr = ex.Message
                    End Try
                    ' A non-empty result from UpdateData, or an exception message, means the bulk
                    ' write failed.
                    If lsSQLErr.Length > 0 Then
                        RaiseEvent OnLog("ks001.RestoreTable", "XMLImp", "Protokoll Checdk " & ATableName & ".xml   ")
                        ' Text starting with "2627" (the duplicate-key number that XML_Insert also
                        ' handles) is not reported as an error; it triggers the row-by-row import
                        ' below. For example, "547 ..." is reported and not retried.
                        If Mid(lsSQLErr, 1, 4) <> "2627" Then
                            lbOk = False
                            AMsgError = AMsgError & vbCr & ATableName & " - Update -  " & lsSQLErr
                        End If
                        ' The IsNumeric check keeps CInt from throwing on messages that start with
                        ' words, such as "Time".
                        If IsNumeric(Mid(lsSQLErr, 1, 4)) = True Then
                            If CInt(Mid(lsSQLErr, 1, 4)) = 2627 Then
                                ' In insert-only mode rows that already exist are left alone;
                                ' otherwise XMLInsert overwrites them.
                                If AInsertOnly = False Then
                                    lbOverwrite = True
                                End If
                                XMLInsert(ATableName, APath & ATableName & ".xml", lsSql, Nothing, lbOverwrite)
                            End If
                        End If
                    End If
                End If
                ldt.Dispose()
                lds.Dispose()
                lobjTa.Dispose()
            Else
                ' When the current table cannot be loaded, the file is still imported through
                ' XMLInsert instead of ReadXml/UpdateData.
                RaiseEvent OnLog("ks001.Restore", "XMLImp", "no Records selected " & lsSql)
                If AInsertOnly = False Then
                    lbOverwrite = True
                End If
                XMLInsert(ATableName, APath & ATableName & ".xml", lsSql, Nothing, lbOverwrite)
            End If
        End If

        ' Results returned by XMLInsert are not inspected, so lbOk reflects only read and
        ' bulk-update failures.
        Return lbOk
    End Function

    ''' <summary>
    ''' Builds a period key by concatenating the helper's year text followed by its month text for
    ''' ADate.
    ''' </summary>
    Public Shared Function GetPerioId(ByRef ADate As Date) As String
        Dim lsMonat As String = DaltetecHelper.GetDate(13, ADate, SysVar.G_SepDate, SysVar.G_SepTime, False)
        Dim lsJahr As String = DaltetecHelper.GetDate(12, ADate, SysVar.G_SepDate, SysVar.G_SepTime, False)
        Return lsJahr & lsMonat
    End Function

#Region "Exec Sql Direct"
    ''' <summary>
    ''' Runs a script given as lines on the shared connection and returns a Collection of progress
    ''' texts. The connection is opened first if needed; if that fails, ADS is disposed and cleared
    ''' and the collection holds only the connection error. Batches are split on separator lines and
    ''' numbered from 1. Each completed batch is followed by a Chr(13) entry in the result.
    ''' </summary>
    Public Shared Function ExecSql(ByVal ALines As String(), ByRef ADS As Object) As Collection
        Dim lclInfo As New Collection
        Dim lsSql As String = ""
        Dim liLine As Integer = 0
        Dim lsSqlCom As String = ""
        If SysVar.DBCon.State <> ConnectionState.Open Then
            SysVar.DBCon.ConnectionString = SysVar.DBConnectionString
            Try
                SysVar.DBCon.Open()
            Catch ex As Exception
                If ADS Is Nothing = False Then
                    ADS.dispose()
                    ADS = Nothing
                End If
                lclInfo.Add("Could not connect to Database!" & vbCr & ex.Message)
                Return lclInfo
            End Try
        End If
        For Each lsSql In ALines
            ' A line counts as a batch separator only when it is shorter than 7 characters and
            ' contains "GO" in any case. So "go" ends a batch, while "UPDATE T SET GO = 1" is just
            ' appended to the current batch.
            If lsSql.Length < 7 Then
                If InStr(lsSql.ToUpper, "GO") > 0 Then
                    liLine += 1
                    ExecSql(lsSqlCom, liLine, lclInfo, ADS)
                    lclInfo.Add(Chr(13))
                    lsSqlCom = ""
                Else
                    lsSqlCom = lsSqlCom & If(lsSqlCom.Length > 0, vbCrLf, "") & lsSql
                End If
            Else
                lsSqlCom = lsSqlCom & If(lsSqlCom.Length > 0, vbCrLf, "") & lsSql
            End If
        Next

        ' Text after the last separator runs only if its trimmed length exceeds 5, so a few stray
        ' characters are ignored.
        If Trim(lsSqlCom).Length > 5 Then
            liLine += 1
            ExecSql(lsSqlCom, liLine, lclInfo, ADS)
        End If
        Return lclInfo
    End Function
    ''' <summary>
    ''' Sends a batch to SelectData when "SELECT" appears in the first ten characters of the
    ''' trimmed, upper-cased text. For example, "  select * from X" is treated as a query, but a
    ''' batch starting with a long WITH clause takes the non-query path.
    ''' </summary>
    Private Shared Sub ExecSql(ByVal ASql As String, ByVal ALine As Integer, ByRef AClInfo As Collection, ByRef ADS As Object)
        Dim lsSelect As String
        Dim lbSelect As Boolean = False

        lsSelect = Mid(Trim(ASql).ToUpper, 1, 10)
        If InStr(lsSelect, "SELECT") > 0 Then
            lbSelect = True
        End If

        If lbSelect = True Then
            SelectData(ASql, ALine, AClInfo, ADS)
        Else
            ' A non-query batch disposes and clears ADS, so the caller holds no earlier result
            ' table after it.
            If Not ADS Is Nothing Then
                ADS.dispose()
                ADS = Nothing
            End If
            If ExecuteSql(ASql, ALine, AClInfo) = False Then
                AClInfo.Add("FF0000")
            End If
            ' Every non-query batch is logged, successful or not, using its first 15 and first 50
            ' characters as short keys.
            S995Write("SQL", Mid(ASql, 1, 15), Mid(ASql, 1, 50), ASql, Now, Nothing, "")
        End If
    End Sub
    ''' <summary>
    ''' Executes one batch and reports the affected row count. For example, batch 2 changing 4 rows
    ''' adds "2. (4) Rows geändert". ExecuteNonQuery returns -1 for statements that report no row
    ''' count, which falls into the Case Else text. Any exception adds the "FF0000" marker and then
    ''' "n. message".
    ''' </summary>
    Private Shared Function ExecuteSql(ByVal ASql As String, ByVal ALine As String, ByRef AClInfo As Collection) As Boolean
        Dim lbOK As Boolean = True

        Dim ldbcmd As IDbCommand = Nothing
        Try
            ldbcmd = SysVar.DBCon.CreateCommand()
            ldbcmd.CommandText = ASql
            Dim liResp As Integer = ldbcmd.ExecuteNonQuery

            Select Case liResp
                Case 0
                    AClInfo.Add(ALine.ToString & ".  Successfull")
                Case Is > 0
                    AClInfo.Add(ALine.ToString & ". (" & liResp.ToString & ") Rows geändert")
                Case Else
                    AClInfo.Add(".  Successfull")
            End Select
        Catch ex As Exception
            lbOK = False
            AClInfo.Add("FF0000")
            AClInfo.Add(ALine.ToString & ". " & ex.Message)

        End Try

        Return lbOK
    End Function
    ''' <summary>
    ''' Runs a query batch and hands the resulting DataTable to the caller through ADataSource.
    ''' lsError starts as "true" and is cleared only when a DataSet comes back. Otherwise "FF0000"
    ''' and the remaining error text are added, and False is returned.
    ''' </summary>
    Private Shared Function SelectData(ByVal ASql As String, ByVal ALine As String, ByRef AClInfo As Collection, ByRef ADataSource As Object) As Boolean
        Dim lbOK As Boolean = True

        Dim lobjTa As Object = Nothing
        Dim lds As DataSet = Nothing
        Dim ldt As DataTable = Nothing
        Dim liCount As Integer = 0
        Dim lsError As String = "true"

        lds = ContentFormatter.GetDataSql("XSQL", ASql, lobjTa, Nothing, lsError, Nothing)
        If lds IsNot Nothing Then
            lsError = ""
            ldt = lds.Tables("XSQL")
            If ldt IsNot Nothing Then
                ADataSource = ldt
                liCount = ldt.Rows.Count
                For j As Integer = 0 To ldt.Columns.Count - 1
                    Dim ldc As DataColumn = ldt.Columns(j)
                Next
            End If
        End If

        If lsError.Length > 0 Then
            lbOK = False
            AClInfo.Add("FF0000")
            AClInfo.Add(lsError)
        End If

        Return lbOK
    End Function

#End Region

#Region "Update Record"
    ''' <summary>
    ''' Sets the status, change stamp and user on every U952_Stunden row of the current company
    ''' matching ADate and APersNr. A failure is not thrown: the SQL is stored in the message store
    ''' under "_Msg1" and OnErrorMsg is raised.
    ''' </summary>
    Public Shared Sub U952_UpdateStatus(ByVal ADate As Date, ByVal APersNr As Long, ByVal AStatus As Integer)
        Dim lbOk As Boolean = True
        Dim lsSql As String
        Dim ldbCmd As IDbCommand = Nothing
        Dim lsDate As String = DaltetecHelper.GetDate(3, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)
        Dim lsDTime As String = DaltetecHelper.GetDate(5, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        lsSql = "Update  U952_Stunden Set "
        lsSql = lsSql & " U952_Status = " & AStatus.ToString
        lsSql = lsSql & " ,U952_Aenderung = '" & lsDTime & "'"
        lsSql = lsSql & " ,U952_User = '" & SysVar.Gs_User & "'"
        lsSql = lsSql & " where "
        lsSql = lsSql & "U952_FirmaNR = '" & SystemConfig.G_Comp.Nr & "'"
        lsSql = lsSql & " and U952_Datum = '" & lsDate & "'"
        lsSql = lsSql & " and U952_PersNr = " & APersNr.ToString
        Try
            ldbCmd = SysVar.DBCon.CreateCommand()
            ldbCmd.CommandText = lsSql
            ldbCmd.ExecuteNonQuery()
        Catch ex As Exception
            lbOk = False
            SystemConfig.GCLV_Msg.Put(lsSql, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.U952_UpdateStatu", ex, "ks001.U952_UpdateStatu", "MSG00xx", lsSql, "", Nothing)
        End Try
        ldbCmd.Dispose()
    End Sub


#End Region


#Region "Write Records"
    ''' <summary>
    ''' Imports one record given as XML text (Axxml) and logs the outcome with S995Write. The log
    ''' key is the first four characters of the table name, for example "U952". When the insert
    ''' reports "2" and AUpdate is set, Axxmlupd is applied in overwrite mode. Only an exception
    ''' message is returned; import error texts go to the "KSErr" log.
    ''' </summary>
    Public Shared Function XML_InsertRecord(ByVal ATable As String, ByVal AKey As String, ByVal Axxml As String, ByVal Axxmlupd As String,
                                         ByVal ADateImport As String, ByVal AUpdate As Boolean, ByRef ASqlCmd As IDbCommand, ByVal ALogWrite As Boolean) As String
        Dim lsError As String = ""
        Dim lsResult As String = ""
        Dim lsProc As String
        Dim lsSql As String = ""

        lsProc = Mid(ATable, 1, 4)
        Try
            ' XMLInsert receives lsSql ByRef, so after the call lsSql holds the last statement
            ' built, which is used in the log entries below.
            lsResult = XMLInsert(ATable, Axxml, lsSql, ASqlCmd, False, True)
            If lsResult.Length > 0 Then
                If lsResult = "2" Then
                    If AUpdate = True Then
                        lsResult = XMLInsert(ATable, Axxmlupd, lsSql, ASqlCmd, True, True)
                        If lsResult.Length > 0 Then
                            S995Write("KSErr", "ERROR UPDATE " & lsProc, AKey, lsResult & vbCr & lsSql, Nothing, ASqlCmd, ADateImport)
                        Else
                            If ALogWrite = True Then
                                S995Write("KS", "UPDATE " & lsProc, AKey, lsSql, Nothing, ASqlCmd, ADateImport)
                            End If
                        End If
                    End If
                Else
                    ' Any non-empty result other than "2" is an insert error and is logged even
                    ' when AUpdate is set.
                    S995Write("KSErr", "ERROR INSERT " & lsProc, AKey, lsResult & vbCr & lsSql, Nothing, ASqlCmd, ADateImport)
                End If
            Else
                If ALogWrite = True Then
                    S995Write("KS", "INSERT " & lsProc, AKey, lsSql, Nothing, ASqlCmd, ADateImport)
                End If

            End If
        Catch ex As Exception
            lsError = ex.Message
            S995Write("KSErr", "ERROR INSERT" & lsProc, AKey, ex.Message & vbCr & lsSql, Nothing, ASqlCmd, ADateImport)
        End Try

        Return lsError

    End Function

    ''' <summary>
    ''' Loads XML from a file path, or from text when ALoadXML is True. Each child of the first
    ''' NewDataSet element is treated as one row, and its element name is the table name. Each row
    ''' goes to XML_Insert; a result of "2" leads to XML_Update when AOverwrite is set. The return
    ''' value is the last non-empty result, so a later successful row does not clear an earlier
    ''' error.
    ''' </summary>
    Public Shared Function XMLInsert(ByVal ATable As String, ByVal ASrc As String, ByRef ASql As String, ByRef ASqlCmd As IDbCommand, ByVal AOverwrite As Boolean,
                                     Optional ByVal ALoadXML As Boolean = False) As String
        Dim lsError As String = ""
        Dim ldoc As New XmlDocument()
        Dim lnodelist As XmlNodeList
        Dim lnode As XmlNode
        Dim lsTable As String = ""
        Dim ldt As DataTable = Nothing
        Dim lsSql As String
        Dim lds As DataSet = Nothing
        Dim lobjTa As Object = Nothing
        Dim ldr As DataRow = Nothing
        Dim lsResinsert As String = ""
        Dim liMsg As Integer = 2

        ' With no XmlResolver, external resources referenced by the XML are not fetched while
        ' loading.
        ldoc.XmlResolver = Nothing
        RaiseEvent OnLog("ks001.XMLInsert", "XMLImp", lsError)
        If ALoadXML = False Then
            ldoc.Load(ASrc)
        Else
            ldoc.LoadXml(ASrc)
        End If

        lnodelist = ldoc.GetElementsByTagName("NewDataSet")
        ' Without a NewDataSet element the list from GetElementsByTagName stays empty, so nothing
        ' is imported.
        If lnodelist.Count > 0 Then
            lnode = lnodelist.Item(0)
            lnodelist = lnode.ChildNodes
        End If

        RaiseEvent OnLog("ks001.XMLInsert Loaded " & ASrc, "XMLImp", lsError)
        For Each lnode In lnodelist
            ' The template row is refetched only when the element name changes, so consecutive
            ' rows of the same table share one template. Resources from the previous table are
            ' released first.
            If lnode.Name <> lsTable Then
                If Not lds Is Nothing Then
                    lds.Dispose()
                    lds = Nothing
                End If
                If Not lobjTa Is Nothing Then
                    lobjTa.dispose()
                    lobjTa = Nothing
                End If
                If Not ldt Is Nothing Then
                    ldt.Dispose()
                    ldt = Nothing
                End If
                ldr = Nothing
                ' Top 1 is enough because the row serves only to carry the table's columns. For an
                ' empty table, a blank row is added to provide one.
                lsSql = "Select Top 1 * from " & lnode.Name
                lds = ContentFormatter.GetDataSql(lnode.Name, lsSql, lobjTa, ASqlCmd, "", Nothing)
                If Not lds Is Nothing Then
                    ldt = lds.Tables(lnode.Name)
                    If Not ldt Is Nothing Then
                        If ldt.Rows.Count > 0 Then
                            ldr = ldt.Rows(0)
                        Else
                            ldr = ldt.Rows.Add()
                        End If
                        ldt.Dispose()
                    End If
                    lds.Dispose()
                End If
                lsTable = lnode.Name
            End If
            ' These are cleared so that the next table switch does not dispose them a second time.
            ' ldr stays set for the following rows.
            ldt = Nothing
            lds = Nothing
            ' If the table could not be read, ldr stays Nothing and all of that table's elements
            ' are skipped without an error.
            If ldr Is Nothing = False Then
                lsResinsert = XML_Insert(ldr, lnode, liMsg, ASql, ASqlCmd)
                If lsResinsert.Length > 0 Then
                    If lsResinsert = "2" Then
                        If AOverwrite = True Then
                            lsResinsert = XML_Update(ldr, lnode, ASql, ASqlCmd)
                            If lsResinsert.Length > 0 Then
                                lsError = lsResinsert
                                RaiseEvent OnLog("ks001.XMLInsert", "XMLImp", lsError)
                            End If
                        Else
                            lsError = lsResinsert
                        End If
                    Else
                        lsError = lsResinsert
                        RaiseEvent OnLog("ks001.XMLInsert", "XMLImp", lsResinsert)
                    End If
                End If
            End If
        Next
        If Not lobjTa Is Nothing Then lobjTa.dispose()

        lnodelist = Nothing
        ldoc.RemoveAll()
        ldoc = Nothing
        Return lsError
    End Function
    ''' <summary>
    ''' Builds and runs an Insert from the child elements of Axmlnd whose names match columns of
    ''' Adr's table. Unknown elements and AutoIncrement columns are skipped. Returns "" on success,
    ''' "2" for a duplicate key (only when AMsg is 2) or a null in a required field,
    ''' "Deadlock-Error" after the retries run out, and otherwise error text or SQL.
    ''' </summary>
    Private Shared Function XML_Insert(ByRef Adr As DataRow, ByRef Axmlnd As XmlNode, ByVal AMsg As Integer,
                                       ByRef ASql As String, ByRef ASqlCmd As IDbCommand) As String
        Dim lsError As String = ""
        Dim lsSql As String
        Dim lsFields As String = ""
        Dim lsValues As String = ""
        Dim lsResinsert As String = ""
        Dim ldbcmd As IDbCommand = ASqlCmd
        Dim lbIntern As Boolean = False
        Dim ldt As DataTable
        Dim ldc As DataColumn
        Dim lsValue As String
        Dim lsChanged As String
        Dim lxnd As XmlNode
        Dim sqlex As Object
        Dim lbMsg As Boolean = False
        Dim lsMsg As String = ""
        Dim liTry As Integer = 0
        Dim lbReadOk As Boolean = False
        Dim lrnd As New Random
        Dim liWait As Integer = 0

        lsChanged = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        If Adr Is Nothing Then
            Return False
        End If
        ldt = Adr.Table
        Try
            For Each lxnd In Axmlnd.ChildNodes
                ldc = ldt.Columns(lxnd.Name)
                If ldc Is Nothing = False Then
                    If ldc.AutoIncrement = False Then
                        lsValue = lxnd.InnerText
                        lsValue = GetFieldValue(lsValue, ldc)
                        ' These name checks override the XML content and are substring tests. For
                        ' example, a column "U952_User" gets the current user id, and any column
                        ' containing ANLAGE or AENDERUNG gets the current stamp.
                        If InStr(ldc.ColumnName.ToUpper, "ANLAGE") > 0 Then
                            lsValue = "'" & lsChanged & "'"
                        End If
                        If InStr(ldc.ColumnName.ToUpper, "AENDERUNG") > 0 Then
                            lsValue = "'" & lsChanged & "'"
                        End If
                        If InStr(ldc.ColumnName.ToUpper, "USER") > 0 Then
                            lsValue = "'" & SystemConfig.G_User.UserId & "'"
                        End If
                        If lsFields.Length > 0 Then
                            lsFields = lsFields & "," & ldc.ColumnName
                        Else
                            lsFields = ldc.ColumnName
                        End If
                        If lsValues.Length > 0 Then
                            lsValues = lsValues & "," & lsValue
                        Else
                            lsValues = lsValue
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' An exception while collecting columns is only kept in lsMsg. The insert still runs
            ' with the columns gathered up to that point.
            lsMsg = ex.Message
        End Try

        lsSql = " Insert into " & ldt.TableName & " ( "
        lsSql = lsSql & lsFields & " ) Values ( "
        lsSql = lsSql & lsValues
        lsSql = lsSql & " ) "
        Try
            ' A command passed in by the caller is reused as is. Otherwise one is created on the
            ' shared connection and disposed at the end.
            If ldbcmd Is Nothing Then
                ldbcmd = SysVar.DBCon.CreateCommand()
                lbIntern = True
            End If
            If SysVar.G_LogSql >= 31 Then RaiseEvent OnLog("XMLInsert", "Prot", "XML_Insert" & vbCrLf & lsSql)
            ldbcmd.CommandTimeout = 6000
            ldbcmd.CommandText = lsSql
            ASql = lsSql

            ' The loop retries only on deadlock numbers 1204/1205, sleeping a random 1000–3000 ms
            ' so concurrent callers do not retry in step. Because liTry must exceed 5 to stop, the
            ' statement runs at most 7 times.
            Do While lbReadOk = False
                Try
                    ldbcmd.ExecuteNonQuery()
                    lbReadOk = True
                Catch ex As Exception
                    lsResinsert = lsSql

                    If ex IsNot Nothing Then
                        If ex.Message Is Nothing = False Then
                            lsError = ex.Message
                        End If
                    End If
                    If AMsg = 1 Then lbMsg = True
                    ' Number is read late-bound through sqlex, so the same Select Case covers both
                    ' provider exception types.
                    If TypeOf ex Is SqlException OrElse TypeOf ex Is Advantage.Data.Provider.AdsException Then
                        sqlex = ex
                        lsError = sqlex.Message
                        Select Case sqlex.Number
                            Case 1204, 1205
                                lbMsg = False
                                RaiseEvent OnLog(ex, "ErrDeadLock", "XML_Insert" & vbCrLf & ex.Message & vbCrLf & lsSql)
                                If liTry > 5 Then
                                    lbReadOk = True
                                    lsResinsert = "Deadlock-Error"
                                Else
                                    liTry = liTry + 1
                                    lsResinsert = ""
                                    liWait = lrnd.Next(1000, 3000)
                                    System.Threading.Thread.Sleep(liWait)
                                End If
                            Case 2627       ' Key Verlet
                                ' With AMsg 1 a duplicate key keeps the SQL text set above as the
                                ' result, and an error message is raised instead of returning "2".
                                If AMsg = 2 Then lsResinsert = "2"
                                lbReadOk = True
                            Case 515        ' Value null in a Num Field
                                lsResinsert = "2"
                                lbReadOk = True
                            Case Else
                                If AMsg = 2 Then lbMsg = True
                                lbReadOk = True
                                lsResinsert = lsError & " " & vbCrLf & lsSql
                        End Select
                    Else
                        If AMsg = 2 Then lbMsg = True
                        lbReadOk = True
                        lsResinsert = lsError & " " & vbCrLf & lsSql
                    End If
                    ' Deadlocks reset lbMsg, so retries raise no message. Other failures raise one
                    ' when AMsg is 1 or 2.
                    If lbMsg Then
                        SystemConfig.GCLV_Msg.Put(lsSql, "_Msg1")
                        RaiseEvent OnErrorMsg("XMLInsert", ex, "XMLInsert", "MSG0029", lsSql, lsError, Nothing)
                    End If
                End Try
            Loop
        Catch ex As Exception
        End Try
        If lbIntern = True Then
            If Not ldbcmd Is Nothing Then
                ldbcmd.Dispose()
            End If
        End If
        Return lsResinsert
    End Function


#Region "Update Records"
    ''' <summary>
    ''' Builds an Update that sets every column named by a child element to its XML value. The where
    ''' clause is made from the assignments of the table's PrimaryKey columns, for example "FirmaNr
    ''' = 'A' and PersNr = 5". Returns "" on success; on failure it stores the SQL under "_Msg1",
    ''' raises OnErrorMsg and returns the SQL text.
    ''' </summary>
    Private Shared Function XML_Update(ByRef Adr As DataRow, ByRef Axmlnd As XmlNode, ByRef ASql As String, ByRef ASqlCmd As IDbCommand) As String
        Dim lsSql As String
        Dim lsFields As String = ""
        Dim lsWhere As String = ""
        Dim lsResult As String = ""
        Dim lsUpd As String
        Dim ldbcmd As IDbCommand = ASqlCmd
        Dim lbIntern As Boolean = False
        Dim ldt As DataTable
        Dim ldc As DataColumn
        Dim ldcKey As DataColumn
        Dim lsValue As String
        Dim lsChanged As String
        Dim lxnd As XmlNode

        lsChanged = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        If Adr Is Nothing Then
            Return False
        End If
        ldt = Adr.Table
        For Each lxnd In Axmlnd.ChildNodes
            ldc = ldt.Columns(lxnd.Name)
            If ldc Is Nothing = False Then
                lsValue = lxnd.InnerText
                ' Here the stamp and user id are replaced before GetFieldValue formats them,
                ' whereas XML_Insert quotes them itself. Creation-stamp (ANLAGE) columns are not
                ' replaced, so they take the XML value.
                If InStr(ldc.ColumnName.ToUpper, "AENDERUNG") > 0 Then
                    lsValue = lsChanged
                End If
                If InStr(ldc.ColumnName.ToUpper, "USER") > 0 Then
                    lsValue = SystemConfig.G_User.UserId
                End If
                lsValue = GetFieldValue(lsValue, ldc)
                lsUpd = ldc.ColumnName & " = " & lsValue
                If lsFields.Length > 0 Then
                    lsFields = lsFields & "," & lsUpd
                Else
                    lsFields = lsFields & lsUpd
                End If
                ' If the table carries no primary key, lsWhere stays empty and the statement ends
                ' with a bare "where". The database rejects that, and the catch returns the SQL
                ' text.
                For Each ldcKey In ldt.PrimaryKey
                    If ldc.ColumnName = ldcKey.ColumnName Then
                        If lsWhere.Length > 0 Then
                            lsWhere = lsWhere & " and "
                        End If
                        lsWhere = lsWhere & lsUpd
                    End If
                Next

            End If
        Next

        lsSql = " Update " & ldt.TableName & " Set "
        lsSql = lsSql & lsFields
        lsSql = lsSql & " where "
        lsSql = lsSql & lsWhere
        Try
            If ldbcmd Is Nothing Then
                ldbcmd = SysVar.DBCon.CreateCommand()
                lbIntern = True
            End If
            ldbcmd.CommandTimeout = 6000
            ldbcmd.CommandText = lsSql
            ASql = lsSql
            ldbcmd.ExecuteNonQuery()
        Catch ex As Exception
            lsResult = lsSql
            SystemConfig.GCLV_Msg.Put(lsSql, "_Msg1")
            RaiseEvent OnErrorMsg("XMLUpdate", ex, "XMLUpdate", "MSG0029", lsSql, "", Nothing)
        End Try
        If lbIntern = True Then
            If Not ldbcmd Is Nothing Then
                ldbcmd.Dispose()
            End If
        End If
        Return lsResult
    End Function
#End Region
#End Region

End Class
