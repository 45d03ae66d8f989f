' Shared data-access routines for time-recording maintenance: deleting time records and group
' assignments, looking up cost-centre, terminal and port configuration, backing up the database,
' keeping per-message display counters and install parameters in SVER_Version, building a yearly
' holiday list and reading help texts. Nearly every statement is scoped to the current company
' through SystemConfig.G_Comp.Nr. Writes go through commands created on SysVar.DBCon, with caller
' strings bound by AddParam. Reads go through ContentFormatter.GetDataSql or GetSqlRef and hand
' back the first row or the table. Failures are mostly reported through the OnErrorMsg or OnLog
' events and a False or Nothing result rather than rethrown. SVCntMsgGet and SVCntMsgWrite share
' the "version,count" layout of the MSG_ rows, and SVER_InsertLine with AReset deletes those rows,
' which restarts that counting.
Imports System.Data.SqlClient

Partial Public Class TimeRecordData


    ''' <summary>
    ''' Builds the parameter through the command's own CreateParameter, so it works for whatever
    ''' provider SysVar.DBCon is; the name must match a placeholder already written into
    ''' CommandText, and the value is bound unchanged.
    ''' </summary>
    Private Shared Sub AddParam(ACmd As IDbCommand, AName As String, AValue As Object)
        Dim p As IDbDataParameter = ACmd.CreateParameter()
        p.ParameterName = AName
        p.Value = AValue
        ACmd.Parameters.Add(p)
    End Sub



    ''' <summary>
    ''' Löschen aus TA60
    ''' </summary>
    Public Shared Function TA60Delete(ATable As String,
                                      AKst As String, ASchicht As Integer, APersNr As Long,
                                      AEFG As String,
                                      ADateVon As Date, ADateBis As Date,
                                      AStatus As Object) As Boolean

        ' The result is True unless the command throws; a delete that matches no rows still
        ' reports success, since the affected-row count is not checked.
        Dim iRet As Boolean = True
        Dim SqlStmt As String = ""
        Dim ADatVarV As String = ""
        Dim ADatVarB As String = ""

        Dim cmdDel As IDbCommand = Nothing

        ' Both range ends are turned into strings by the date helper and bound as parameters; the
        ' range is inclusive at both ends (>= and <=).
        ADatVarV = DaltetecHelper.GetDate(5, ADateVon, SysVar.G_SepDate, SysVar.G_SepTime, True)
        ADatVarB = DaltetecHelper.GetDate(5, ADateBis, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' The table name comes from the caller, so the same delete serves any table that carries
        ' the TA60_ columns.
        SqlStmt = "Delete "
        SqlStmt &= " FROM  " & ATable
        SqlStmt &= " WHERE TA60_FirmaNr='" & SystemConfig.G_Comp.Nr & "'"
        ' An empty AKst leaves TA60_ArbMasch unfiltered, so every machine within the other filters
        ' is deleted; the same length test is repeated before binding so placeholder and parameter
        ' stay paired.
        If AKst.Length > 0 Then
            SqlStmt &= " AND TA60_ArbMasch=@Kst "
        End If
        SqlStmt &= " AND TA60_Datum>=@DatVon "
        SqlStmt &= " AND TA60_Datum<=@DatBis "

        ' Personnel number and shift are always part of the filter and are written in as numeric
        ' text, not bound.
        SqlStmt &= " and TA60_PersNr = " & APersNr.ToString
        SqlStmt &= " and TA60_Schicht = " & ASchicht.ToString

        If AEFG.Length > 0 Then
            SqlStmt &= " AND TA60_EFG=@EFG"
        End If
        ' With AStatus Nothing there is no status filter; otherwise rows whose TA60_Status equals
        ' the given value are kept and only the others are deleted.
        If AStatus IsNot Nothing Then
            SqlStmt &= " AND TA60_Status <>@Status"
        End If

        Try
            cmdDel = SysVar.DBCon.CreateCommand
            cmdDel.CommandText = SqlStmt
            If AKst.Length > 0 Then
                AddParam(cmdDel, "@Kst", AKst)
            End If
            AddParam(cmdDel, "@DatVon", ADatVarV)
            AddParam(cmdDel, "@DatBis", ADatVarB)
            If AEFG.Length > 0 Then
                AddParam(cmdDel, "@EFG", AEFG)
            End If
            If AStatus IsNot Nothing Then
                AddParam(cmdDel, "@Status", AStatus.ToString)
            End If

            cmdDel.ExecuteNonQuery()
        Catch ex As Exception
            iRet = False
            SystemConfig.GCLV_Msg.Put(SqlStmt, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.TA60Delete", ex, "ks001.TA60Delete", "", SqlStmt, "", Nothing)
        End Try
        cmdDel.Dispose()

        Return iRet
    End Function


    ''' <summary>
    ''' Lesen TA66_EFG_Kst letzten Satz / Datum
    ''' </summary>
    ''' <param name="APlatz"></param>
    ''' <param name="AEFG"></param>
    ''' <param name="ADate"></param>
    ''' <returns></returns>
    Public Shared Function TA66Get(APlatz As String, AEFG As String, ADate As String) As DataRow
        ' Returns the TA66_EFG_Kst row in force on ADate: the one with the newest TA66_GueltigAb
        ' that is not later than ADate, or Nothing when there is none.
        Dim R1 As DataRow = Nothing
        Dim Da As Object = Nothing
        Dim T7 As DataTable = Nothing
        Dim iSelStmt As String
        Dim S1 As DataSet = Nothing

        iSelStmt = "Select * "
        iSelStmt = iSelStmt & " FROM TA66_EFG_Kst "
        iSelStmt = iSelStmt & " WHERE TA66_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        ' String arguments pass through SqlLiteral before being placed inside quotes; ADate is
        ' compared as text, so its format must be one the database reads as a date.
        iSelStmt = iSelStmt & " And TA66_ArbMasch = '" & SqlLiteral(APlatz) & "' "
        iSelStmt = iSelStmt & " And TA66_EFG = '" & SqlLiteral(AEFG) & "' "
        iSelStmt = iSelStmt & " And TA66_GueltigAb <= '" & SqlLiteral(ADate) & "' "

        ' The subquery finds the latest valid-from date not after ADate and the outer query keeps
        ' only rows with exactly that date. Example: entries valid from days A and C with A < B <
        ' C, and ADate = B, yield the entry for A.
        iSelStmt = iSelStmt & " AND TA66_GueltigAb =(SELECT top 1 TA66_GueltigAb "
        iSelStmt = iSelStmt & " FROM TA66_EFG_Kst "
        iSelStmt = iSelStmt & " WHERE TA66_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        iSelStmt = iSelStmt & " And TA66_ArbMasch = '" & SqlLiteral(APlatz) & "' "
        iSelStmt = iSelStmt & " And TA66_EFG = '" & SqlLiteral(AEFG) & "' "
        iSelStmt = iSelStmt & " And TA66_GueltigAb <= '" & SqlLiteral(ADate) & "' "
        ' Grouping collapses rows that share the same valid-from date, so TOP 1 with the
        ' descending order returns a single date value for the outer comparison.
        iSelStmt = iSelStmt & " GROUP BY TA66_FirmaNr, TA66_ArbMasch,  TA66_GueltigAb "
        iSelStmt = iSelStmt & " order by TA66_GueltigAb desc)"

        S1 = ContentFormatter.GetDataSql("TA66_EFG_Kst", iSelStmt, Da, Nothing, "", Nothing)
        If S1 IsNot Nothing Then
            T7 = S1.Tables("TA66_EFG_Kst")
            ' When several rows carry that date, only the first one returned is used.
            If T7.Rows.Count > 0 Then
                R1 = T7.Rows(0)
            End If
        End If


        Return R1
    End Function


    ''' <summary>
    ''' Lesen aus TA71_MaPraemienGrp mit Join auf T903
    ''' </summary>
    ''' <param name="APersNr">Personennummer</param>
    ''' <returns></returns>
    Public Shared Function TA71GetTable(APersNr As Long) As DataTable

        ' Returns every bonus-group row of the person joined to its T903_Gruppen entry on company
        ' and group number; because the join is inner, assignments without a matching group row
        ' are left out. Nothing is returned when the read yields no dataset.
        Dim AccessT As DataTable = Nothing
        Dim iSelStmt As String
        Dim Da As Object = Nothing
        Dim S1 As DataSet = Nothing


        iSelStmt = "Select * from TA71_MaPraemienGrp"
        iSelStmt = iSelStmt & " inner join T903_Gruppen on t903_firmanr = ta71_firmanr and t903_nr = ta71_Gruppe "
        iSelStmt = iSelStmt & " where "
        iSelStmt = iSelStmt & " TA71_FirmaNr ='" & SystemConfig.G_Comp.Nr & "'"
        iSelStmt = iSelStmt & " and TA71_PersnR = " & APersNr.ToString

        S1 = ContentFormatter.GetDataSql("TA71_MaPraemienGrp", iSelStmt, Da, Nothing, "", Nothing)

        If S1 IsNot Nothing Then
            AccessT = S1.Tables("TA71_MaPraemienGrp")
        End If

        Return AccessT
    End Function

    ''' <summary>
    ''' Einfügen TA71_MaPraemienGrp mit Gruppe
    ''' </summary>
    ''' <param name="APersNr">Personennummer</param>
    ''' <param name="AGruppe">Gruppenkurzbez</param>
    ''' <returns></returns>
    Public Shared Function TA71Insert(APersNr As Long, AGruppe As String) As Boolean
        ' Adds one group assignment for the person; creation and change time are both set to the
        ' same current timestamp and the current user id is stored.
        Dim iRet As Boolean = True
        Dim iSqlStmt As String
        Dim CurrDate As String
        Dim cmdIns As IDbCommand = Nothing

        ' Now is formatted once, so TA71_Anlage and TA71_Aenderung receive identical values.
        CurrDate = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        iSqlStmt = ""

        iSqlStmt = "INSERT INTO TA71_MaPraemienGrp ("
        iSqlStmt = iSqlStmt & "TA71_FirmaNR"
        iSqlStmt = iSqlStmt & " ,TA71_PersNr"
        iSqlStmt = iSqlStmt & " ,TA71_Gruppe"
        iSqlStmt = iSqlStmt & " ,TA71_Anlage"
        iSqlStmt = iSqlStmt & " ,TA71_Aenderung"
        iSqlStmt = iSqlStmt & " ,TA71_User"
        iSqlStmt = iSqlStmt & ") VALUES ('"
        iSqlStmt = iSqlStmt & SystemConfig.G_Comp.Nr & "', "
        iSqlStmt = iSqlStmt & APersNr.ToString & ", "       'ta71_persNr
        ' Only the group is bound as a parameter; company, personnel number, timestamps and user
        ' are written into the text.
        iSqlStmt = iSqlStmt & "@Gruppe, "          'TA71_Gruppe
        iSqlStmt = iSqlStmt & "'" & CurrDate & "', "          'TA71_Anlage
        iSqlStmt = iSqlStmt & "'" & CurrDate & "', "          'TA71_Aenderung
        iSqlStmt = iSqlStmt & "'" & SystemConfig.G_User.UserId & "'"        'TA71_User
        iSqlStmt = iSqlStmt & ")"

        Try
            cmdIns = SysVar.DBCon.CreateCommand
            cmdIns.CommandText = iSqlStmt
            AddParam(cmdIns, "@Gruppe", AGruppe)
            ' No existence check is made first; if the database rejects the row, the Catch logs
            ' the statement with the message through OnLog under "ErrLog" and False is returned.
            cmdIns.ExecuteNonQuery()
        Catch ex As Exception
            RaiseEvent OnLog("ks001.TA71Insert", "ErrLog", Now.ToString & "  --  Fehler bei Einfügen von TA71_MaPraemienGrp Nr>" & APersNr.ToString & iSqlStmt & " MSG:" & ex.Message)
            iRet = False
        End Try
        cmdIns.Dispose()

        Return iRet
    End Function

    ''' <summary>
    ''' Löschen TA71_MaPraemienGrp Personennummer
    ''' </summary>
    ''' <param name="APersnr">Personennummer</param>
    ''' <returns></returns>
    Public Shared Function TA71Delete(APersnr As Long) As Object

        ' Removes all bonus-group assignments of the person for the current company; the Boolean
        ' result comes back boxed as Object.
        Dim iRet As Boolean = True
        Dim iSqlStmt As String
        Dim cmdDel As IDbCommand = Nothing

        iSqlStmt = "Delete from TA71_MaPraemienGrp where "
        iSqlStmt = iSqlStmt & " TA71_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        iSqlStmt = iSqlStmt & " and TA71_PersNr = " & APersnr.ToString

        Try
            cmdDel = SysVar.DBCon.CreateCommand
            cmdDel.CommandText = iSqlStmt
            ' Deleting zero rows is not an error; only an exception turns the result to False
            ' after it is logged through OnLog.
            cmdDel.ExecuteNonQuery()
        Catch ex As Exception
            RaiseEvent OnLog("ks001.TA71Delete", "ErrLog", Now.ToString & "  --  Fehler bei Löschen von TA71_MaPraemienGrp Nr>" & APersnr.ToString & iSqlStmt & " MSG:" & ex.Message)
            iRet = False
        End Try
        cmdDel.Dispose()
        Return iRet
    End Function


    ''' <summary>
    ''' Selektieren über alle Einträge in TI05 zum Typ
    ''' </summary>
    ''' <param name="ATyp">Konstanter Wert in TI05.TI05_Typ</param>
    ''' <param name="ACl_TI05">Struktur</param>
    ''' <remarks></remarks>
    Public Shared Function TI05Read(ATyp As String, ByRef ACl_TI05 As Collection) As Integer
        ' Reads every TI05 entry of the given type for the current company from a table-valued
        ' function and returns TI05_Intervall of the first row, or 0 when nothing is read or the
        ' read fails.
        Dim iRet As Integer = 0
        Dim S1 As DataSet
        Dim T7 As DataTable
        Dim R1 As DataRow
        Dim iZ As Integer
        Dim Da As Object
        Dim iSelStmt As String
        Dim iSubCltTI05 As Collection

        Const csSel As String = "Select * from ksmaster.dbo.kstf_TI05Read ("

        iSelStmt = csSel
        iSelStmt = iSelStmt & "'" & SystemConfig.G_Comp.Nr & "' "
        iSelStmt = iSelStmt & ",'" & SqlLiteral(ATyp) & "'"
        iSelStmt = iSelStmt & ")"

        Try
            S1 = ContentFormatter.GetDataSql("TI05", iSelStmt, Da, Nothing, "", Nothing)

            If S1 IsNot Nothing Then
                T7 = S1.Tables("TI05")
                If T7 IsNot Nothing Then
                    If T7.Rows.Count > 0 Then
                        ' ACl_TI05 is replaced only when rows exist; with no rows or on failure
                        ' the caller's collection is left as it was.
                        ACl_TI05 = New Collection
                        R1 = T7.Rows(0)
                        ' iRet is still 0 here, so the first branch is taken and the first row's
                        ' interval becomes the result.
                        If iRet = 0 Then
                            iRet = R1("TI05_Intervall")
                        Else
                            If iRet > R1("TI05_Intervall") Then iRet = R1("TI05_Intervall")
                        End If

                        ' The loop runs backwards, so the collection holds the rows in reverse
                        ' order. Example: rows r0, r1, r2 become items 1, 2, 3 = r2, r1, r0.
                        For iZ = T7.Rows.Count - 1 To 0 Step -1
                            R1 = T7.Rows(iZ)

                            ' Each row becomes a sub-collection keyed by column name, so callers
                            ' read values as item("TI05_Path") rather than by position.
                            iSubCltTI05 = New Collection
                            iSubCltTI05.Add(R1("TI05_Typ"), "TI05_Typ")
                            iSubCltTI05.Add(R1("TI05_Bez"), "TI05_Bez")
                            iSubCltTI05.Add(R1("TI05_Art"), "TI05_Art") 'P/E 
                            iSubCltTI05.Add(R1("TI05_Path"), "TI05_Path")   'x:\.... 
                            iSubCltTI05.Add(R1("TI05_Ext"), "TI05_Ext")
                            iSubCltTI05.Add(R1("TI05_Sep"), "TI05_Sep")     '; , oder leer
                            iSubCltTI05.Add(R1("TI05_Intervall"), "TI05_Intervall")
                            iSubCltTI05.Add(R1("TI05_LogPath"), "TI05_LogPath")
                            iSubCltTI05.Add(R1("TI05_DelFiles"), "TI05_DelFiles")
                            iSubCltTI05.Add(R1("TI05_SumLog"), "TI05_SumLog")
                            iSubCltTI05.Add(R1("TI05_TopDirOnly"), "TI05_TopDirOnly")
                            iSubCltTI05.Add(R1("TI05_Platz"), "TI05_Platz")

                            iSubCltTI05.Add(R1("TI05_Aenderung"), "TI05_Aenderung")
                            iSubCltTI05.Add(R1("Readed"), "Readed")
                            ' LastImport is not read from the database; it is stamped with the
                            ' moment of this read.
                            iSubCltTI05.Add(Now(), "LastImport")


                            ACl_TI05.Add(iSubCltTI05)

                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are logged with the type and statement, and the method returns whatever
            ' interval was set before the failure.
            RaiseEvent OnLog("ks001.TI05Read", "ErrLog", Now.ToString & "  --  Fehler bei Lesen TI05 >" & ATyp & iSelStmt & " MSG:" & ex.Message)
        End Try

        Return iRet
    End Function

    ''' <summary>
    ''' Lesen Kopfdaten-Terminal-Konfiguration /-Datei
    ''' </summary>
    ''' <param name="ADate"></param>
    ''' <param name="ATerminal"></param>
    ''' <returns></returns>
    Public Shared Function X998Export(ADate As Date, ATerminal As String) As DataTable
        ' Returns the terminal's configuration rows newest change first, or Nothing when the
        ' newest X998_Aenderung is earlier than ADate, meaning nothing changed since that point.
        Dim Da As Object = Nothing
        Dim S1 As DataSet = Nothing
        Dim SN As DataTable = Nothing
        Dim R1 As DataRow = Nothing
        Dim sSelStmt As String = ""

        sSelStmt = "Select * from X998_ConfigTerm where "
        sSelStmt = sSelStmt & "X998_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sSelStmt = sSelStmt & " and X998_Nr = '" & SqlLiteral(ATerminal) & "'"

        ' The descending order puts the latest change in row 0, which is the only row compared
        ' with ADate.
        sSelStmt &= " order by X998_Aenderung Desc"

        If GetSqlRef("X998_ConfigTerm", sSelStmt, S1, Da, Nothing) Then

            SN = S1.Tables("X998_ConfigTerm")
            If SN IsNot Nothing Then
                If SN.Rows.Count > 0 Then
                    R1 = SN.Rows(0)
                    ' Example: with the newest change earlier than ADate the result is Nothing;
                    ' with ADate earlier, the whole table is returned. An empty table is returned
                    ' as is, and a failed read returns Nothing.
                    If ADate > R1("X998_Aenderung") Then
                        SN = Nothing
                    End If
                End If
            End If
        End If

        Return SN
    End Function

    ''' <summary>
    ''' Returns the first X998_ConfigTerm row for the terminal and current company, or Nothing when
    ''' the read fails or finds no row.
    ''' </summary>
    Public Shared Function X998Get(ATerminal As String) As DataRow
        Dim R1 As DataRow = Nothing
        Dim Da As Object = Nothing
        Dim S1 As DataSet = Nothing
        Dim SN As DataTable
        Dim sSelStmt As String = ""

        sSelStmt = "Select * from X998_ConfigTerm where "
        sSelStmt = sSelStmt & " X998_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sSelStmt = sSelStmt & " and X998_Nr = '" & SqlLiteral(ATerminal) & "' "

        If GetSqlRef("X998_ConfigTerm", sSelStmt, S1, Da, Nothing) Then

            SN = S1.Tables("X998_ConfigTerm")
            If SN IsNot Nothing Then
                If SN.Rows.Count > 0 Then
                    R1 = SN.Rows(0)
                End If
                ' The table and dataset are disposed before the row taken from them is returned.
                SN.Dispose()
            End If
            S1.Dispose()
        End If

        Return R1
    End Function


    ''' <summary>
    ''' Lesen Komm-Parameter-Terminal
    ''' </summary>
    ''' <param name="ADate"></param>
    ''' <param name="ATerminal"></param>
    ''' <returns></returns>
    Public Shared Function X999Export(ADate As Date, ATerminal As String) As DataTable
        ' Same change check as X998Export, applied to the terminal's COM port rows: Nothing when
        ' the newest X999_Aenderung is earlier than ADate, otherwise all rows newest first.
        Dim Da As Object = Nothing
        Dim S1 As DataSet = Nothing
        Dim SN As DataTable = Nothing
        Dim R1 As DataRow = Nothing
        Dim sSelStmt As String = ""

        sSelStmt = "Select * from X999_COMPort where "
        sSelStmt = sSelStmt & "X999_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sSelStmt = sSelStmt & " and X999_Nr = '" & SqlLiteral(ATerminal) & "'"

        sSelStmt &= " order by X999_Aenderung Desc"

        If GetSqlRef("X999_COMPort", sSelStmt, S1, Da, Nothing) Then

            SN = S1.Tables("X999_COMPort")
            If SN IsNot Nothing Then
                If SN.Rows.Count > 0 Then
                    R1 = SN.Rows(0)
                    If ADate > R1("X999_Aenderung") Then
                        SN = Nothing
                    End If
                End If
            End If
        End If

        Return SN
    End Function


    ''' <summary>
    ''' Returns the first X999_COMPort row for the terminal and port name, or Nothing when the read
    ''' fails or nothing matches.
    ''' </summary>
    Public Shared Function X999Get(ATerminal As String, APortName As String) As DataRow
        Dim R1 As DataRow = Nothing
        Dim Da As Object = Nothing
        Dim S1 As DataSet = Nothing
        Dim SN As DataTable
        Dim sSelStmt As String = ""

        sSelStmt = "Select * from X999_COMPort where "
        sSelStmt = sSelStmt & " X999_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sSelStmt = sSelStmt & " and X999_Nr = '" & SqlLiteral(ATerminal) & "' "
        sSelStmt = sSelStmt & " and X999_PortName = '" & SqlLiteral(APortName) & "' "

        If GetSqlRef("X999_COMPort", sSelStmt, S1, Da, Nothing) Then

            SN = S1.Tables("X999_COMPort")
            If SN IsNot Nothing Then
                If SN.Rows.Count > 0 Then
                    R1 = SN.Rows(0)
                End If
                SN.Dispose()
            End If
            S1.Dispose()
        End If

        Return R1
    End Function


    ''' <summary>
    ''' Backup der Master-Datenbank
    ''' </summary>
    ''' <param name="APath"></param>
    ''' <returns></returns>
    Public Shared Function DBBackup(APath As String) As String
        ' Backs up the configured database to a weekday-named file in APath and then truncates and
        ' shrinks its log. Returns an empty string on success or the error text of the backup
        ' step.
        Dim ErrMsg As String = ""
        ' A separate SqlConnection is opened from SysVar.DBConnectionString for the backup
        ' statements instead of using SysVar.DBCon.
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand
        Dim DBName As String
        Dim sBackupFile As String
        Dim iLogCmd As String = ""
        Dim VarFileName As String
        Dim sBakExt As String = ".bak"

        DBName = CStr(SystemConfig.GCLV_Global.GetValue("DBNAME"))
        cn.ConnectionString = SysVar.DBConnectionString
        cn.Open()
        cmd.Connection = cn
        cmd.CommandType = CommandType.Text

        ' The file name is the database name, an underscore and the value GetWeekDay returns for
        ' today, so backups taken on the same weekday reuse the same file.
        VarFileName = DBName & "_" & DaltetecHelper.GetWeekDay(Now).ToString

        ' APath is concatenated directly, so it has to end with a path separator. Example:
        ' database "KS" with weekday value 3 gives "KS_3.bak" inside APath.
        sBackupFile = APath & VarFileName & sBakExt
        ' WITH INIT overwrites any earlier backup sets in the file instead of appending to it.
        cmd.CommandText = "BACKUP DATABASE @DBName TO DISK = @BackupFile with init"
        cmd.Parameters.AddWithValue("@DBName", DBName)
        cmd.Parameters.AddWithValue("@BackupFile", sBackupFile)
        Try
            cmd.ExecuteNonQuery()
            SystemConfig.GCLV_Msg.Put(sBackupFile, "_Msg1")
        Catch
            ' Only a failure of the backup itself reaches the caller; Err.Description holds its
            ' text.
            ErrMsg = Err.Description
        End Try
        ' The parameters are removed so the following log statements, which have no placeholders,
        ' run on the same command.
        cmd.Parameters.Clear()

        ' Errors from the log truncation and shrink are swallowed and do not change the returned
        ' text.
        Try
            iLogCmd = "backup log " & DBName & " with truncate_only"
            cmd.CommandText = iLogCmd
            cmd.ExecuteNonQuery()
            ' The database is switched within the same batch so that shrinkfile acts on the
            ' logical file named after the database with "_log" appended.
            iLogCmd = "use " & DBName & " dbcc shrinkfile (" & DBName & "_log,0)"
            cmd.CommandText = iLogCmd
            cmd.ExecuteNonQuery()

        Catch ex As Exception

        End Try
        cmd.Dispose()
        cn.Dispose()
        cn.Close()
        Return ErrMsg
    End Function


    ''' <summary>
    ''' Decides whether the message identified by ABen should be shown, from the SVER_Version row
    ''' "MSG_" + ABen whose SVER_Nr holds "version,count".
    ''' </summary>
    Public Shared Function SVCntMsgGet(ABen As String) As Boolean
        Dim iRet As Boolean = False
        Dim Da As Object = Nothing
        Dim sSelStmt As String = ""
        Dim S1 As DataSet
        Dim T7 As DataTable = Nothing
        Dim R1 As DataRow = Nothing
        Dim D_Update As Date
        Dim sVar As String = ""
        Dim aVar(2) As String
        Dim sKndNr As Integer = 0
        Dim iCnt As Integer = 0
        Dim BenKz As String = "MSG_" & ABen
        Dim sCurrVers As Integer

        ' The value ISN_Pers returns is the current version the stored version is compared
        ' against.
        sCurrVers = ISN_Pers()

        sSelStmt = "Select * from SVER_Version"
        sSelStmt = sSelStmt & " where SVER_NAME = '" & SqlLiteral(BenKz) & "'"

        S1 = ContentFormatter.GetDataSql("SVER", sSelStmt, Da, Nothing, "", Nothing)
        If S1 IsNot Nothing Then
            T7 = S1.Tables("SVER")
            If T7 IsNot Nothing Then
                If T7.Rows.Count > 0 Then
                    R1 = T7.Rows(0)
                    sVar = R1("SVER_Nr")
                    ' Without a row or with a null SVER_Update, D_Update keeps the Date default of
                    ' 1 Jan 0001, so the 30-day test below is met.
                    If IsDBNull(R1("SVER_Update")) = False Then D_Update = R1("SVER_Update")
                End If
            End If
        End If

        If sVar.Length > 0 Then
            ' The stored text is split at the comma into version (index 0) and count (index 1).
            aVar = Split(sVar, ",")
            If IsNumeric(aVar(0)) Then sKndNr = CInt(aVar(0))
            If IsNumeric(aVar(1)) Then
                iCnt = CInt(aVar(1))
                ' The stored count is raised by one here, so the test below judges the showing
                ' about to happen.
                iCnt += 1
            End If
        End If

        ' A stored version different from the current one starts the count over at 0.
        If sKndNr <> sCurrVers Then
            iCnt = 0
        End If

        ' Nothing is shown when the stored version is newer than the current one. Examples at
        ' current version 5: "5,1" gives count 2 and True; "5,2" gives 3 and False unless the last
        ' update is over 30 days old; "4,7" resets to 0 and gives True; no row gives True.
        If sCurrVers >= sKndNr Then

            If iCnt < 3 Then
                iRet = True
            End If

            If DateDiff(DateInterval.Day, D_Update, Now) > 30 Then
                iRet = True
            End If
        End If

        Return iRet


    End Function

    ''' <summary>
    ''' Records one showing of the message ABen in its SVER_Version row, creating the row with "0,0"
    ''' when it is missing.
    ''' </summary>
    Public Shared Sub SVCntMsgWrite(ABen As String)
        Dim Da As Object = Nothing
        Dim sSelStmt As String = ""
        Dim S1 As DataSet
        Dim T7 As DataTable
        Dim R1 As DataRow = Nothing
        Dim S_Update As String
        Dim D_Update As Date
        Dim sVar As String = ""
        Dim aVar(2) As String
        Dim sKndNr As Integer = 0
        Dim iCnt As Integer = 0
        Dim BenKz As String = "MSG_" & ABen
        Dim sCurrVers As Integer
        Dim bRet As Boolean = False

        sCurrVers = ISN_Pers()

        sSelStmt = "Select * from SVER_Version"
        sSelStmt = sSelStmt & " where SVER_NAME = '" & SqlLiteral(BenKz) & "'"

        S1 = ContentFormatter.GetDataSql("SVER", sSelStmt, Da, Nothing, "", Nothing)
        If S1 IsNot Nothing Then
            T7 = S1.Tables("SVER")
            If T7 IsNot Nothing Then
                If T7.Rows.Count > 0 Then
                    R1 = T7.Rows(0)
                    sVar = R1("SVER_Nr")
                    If IsDBNull(R1("SVER_Update")) = False Then D_Update = R1("SVER_Update")
                End If
            End If
        End If

        If sVar.Length > 0 Then
            aVar = Split(sVar, ",")
            If IsNumeric(aVar(0)) Then sKndNr = CInt(aVar(0))
            If IsNumeric(aVar(1)) Then iCnt = CInt(aVar(1))
        End If

        ' After the insert sVar is still empty, so the version and count stay 0 and the first
        ' update writes "current version,1".
        If R1 Is Nothing Then
            sSelStmt = "Insert into SVER_Version (SVER_Name,SVER_Nr)"
            sSelStmt = sSelStmt & " Values ('" & SqlLiteral(BenKz) & "','0,0')"
            ContentFormatter.SQLDirect(sSelStmt, "SVCntMsgWrite", Nothing, "", False)
        End If

        If sKndNr <> sCurrVers Then
            iCnt = 0
        End If
        ' Here the count is raised after the version check, unlike SVCntMsgGet, which is why the
        ' limit below is 4 instead of 3.
        iCnt += 1

        ' Example at current version 5: stored "5,2" becomes "5,3"; stored "5,3" gives 4 and is
        ' written only when the last update is over 30 days old, and that write also refreshes
        ' SVER_Update, starting a new 30-day period.
        If sCurrVers >= sKndNr Then

            If iCnt < 4 Then
                bRet = True
            End If

            If DateDiff(DateInterval.Day, D_Update, Now) > 30 Then
                bRet = True
            End If
        End If

        If bRet Then
            S_Update = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)
            sSelStmt = "update SVER_Version set SVER_Nr='"
            ' The current version is written back together with the count, so an older stored
            ' version is replaced by the current one.
            sSelStmt &= sCurrVers.ToString & "," & iCnt.ToString & "'"
            sSelStmt &= ",SVER_Update ='" & S_Update & "'"
            sSelStmt &= " where SVER_NAME = '" & SqlLiteral(BenKz) & "'"
            ContentFormatter.SQLDirect(sSelStmt, "SVCntMsgWrite", Nothing, "", False)
        End If

        Return

    End Sub

    ''' <summary>
    ''' Returns SVER_Nr of the "DB" row and passes its SVER_Update back through ADate; without a row
    ''' the result is empty and ADate is unchanged.
    ''' </summary>
    Public Shared Function SVER_GetVersion(ByRef ADate As Date) As String
        Dim RetVal As String = ""
        Dim S1 As DataSet
        Dim T7 As DataTable
        Dim R1 As DataRow
        Dim sSelStmt As String
        Dim Da As Object = Nothing

        sSelStmt = "Select * from SVER_Version"
        sSelStmt = sSelStmt & " where SVER_NAME = 'DB'"


        S1 = ContentFormatter.GetDataSql("SVER", sSelStmt, Da, Nothing, "", Nothing)
        If S1 IsNot Nothing Then
            T7 = S1.Tables("SVER")
            If T7 IsNot Nothing Then
                If T7.Rows.Count > 0 Then
                    R1 = T7.Rows(0)
                    RetVal = R1("SVER_Nr")
                    ADate = R1("SVER_Update")
                End If
            End If
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns SVER_Nr of the "KUNDENKN" row, or an empty string when that row is missing.
    ''' </summary>
    Public Shared Function SVER_GetKundenKn() As String
        Dim RetVal As String = ""
        Dim S1 As DataSet
        Dim T7 As DataTable
        Dim R1 As DataRow
        Dim sSelStmt As String
        Dim Da As Object = Nothing

        sSelStmt = "Select * from SVER_Version"
        sSelStmt = sSelStmt & " where SVER_NAME = 'KUNDENKN'"


        S1 = ContentFormatter.GetDataSql("SVER", sSelStmt, Da, Nothing, "", Nothing)
        If S1 IsNot Nothing Then
            T7 = S1.Tables("SVER")
            If T7 IsNot Nothing Then
                If T7.Rows.Count > 0 Then
                    R1 = T7.Rows(0)
                    RetVal = R1("SVER_Nr")
                End If
            End If
        End If
        Return RetVal
    End Function


    ''' <summary>
    ''' Lesen der letzten Installationszeile 
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function SVER_GetLine() As String
        ' Returns the SVER_Text of the "PARAMS" row, or an empty string when the row is missing or
        ' the text is null.
        Dim RetVal As String = ""
        Dim S1 As DataSet
        Dim T7 As DataTable
        Dim R1 As DataRow
        Dim sSelStmt As String
        Dim Da As Object = Nothing

        sSelStmt = "Select * from SVER_Version"
        sSelStmt = sSelStmt & " where SVER_NAME = 'PARAMS'"


        S1 = ContentFormatter.GetDataSql("SVER", sSelStmt, Da, Nothing, "", Nothing)
        If S1 IsNot Nothing Then
            T7 = S1.Tables("SVER")
            If T7 IsNot Nothing Then
                If T7.Rows.Count > 0 Then
                    R1 = T7.Rows(0)
                    If IsDBNull(R1("SVER_text")) = False Then RetVal = R1("SVER_text")
                End If
            End If
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Speichern der Datenbankinstallationszeile
    ''' </summary>
    ''' <param name="ALine">String</param>
    ''' <param name="ADate"></param>
    ''' <returns></returns>
    Public Shared Function SVER_InsertLine(ALine As String,
                                           ADate As Date, AReset As Boolean) As Boolean
        ' Stores ALine in the "PARAMS" row by trying an insert first and falling back to an
        ' update; with AReset it also clears the stored number, the PRT counters and every MSG_
        ' row.
        Dim iRet As Boolean = True
        Dim SqlStmt As String
        Dim cmdIns As IDbCommand = Nothing
        Dim CurrDate As String

        ' ADate is only used for SVER_Update on the insert; the update path leaves the stored
        ' SVER_Update as it is.
        CurrDate = DaltetecHelper.GetDate(5, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

        SqlStmt = ""

        SqlStmt = "INSERT INTO SVER_Version  ("
        SqlStmt = SqlStmt & "SVER_NAME, "
        SqlStmt = SqlStmt & "SVER_Nr, "
        SqlStmt = SqlStmt & "SVER_Update, "
        SqlStmt = SqlStmt & "SVER_Text "
        SqlStmt = SqlStmt & ") VALUES ("
        SqlStmt = SqlStmt & "'PARAMS'"
        SqlStmt = SqlStmt & ",''"
        SqlStmt = SqlStmt & ",'" & CurrDate & "'"
        SqlStmt = SqlStmt & ",@Line"
        SqlStmt = SqlStmt & ")"

        Try
            cmdIns = SysVar.DBCon.CreateCommand
            cmdIns.CommandText = SqlStmt
            AddParam(cmdIns, "@Line", ALine)
            cmdIns.ExecuteNonQuery()
        Catch ex As Exception
            iRet = False
        End Try

        If iRet Then
            ' The S995 install entry is written only when a new PARAMS row was inserted, not when
            ' an existing one is updated.
            S995Write("INSTALL", "INSERT", "Install", "Installation", Nothing, Nothing, "")
        End If

        ' Any insert failure, whether from an existing row or another cause, leads to the update;
        ' the result then depends only on the update.
        If iRet = False Then
            'update if insert fails
            iRet = True
            SqlStmt = ""
            SqlStmt = "Update SVER_Version  Set"
            SqlStmt = SqlStmt & " SVER_Text = @Line "
            If AReset Then
                SqlStmt = SqlStmt & ",SVER_Nr = ''"
            End If
            SqlStmt = SqlStmt & " where "
            SqlStmt = SqlStmt & " SVER_NAME = 'PARAMS' "
            Try
                ' The command may still be Nothing if creating it failed during the insert
                ' attempt.
                If cmdIns Is Nothing Then
                    cmdIns = SysVar.DBCon.CreateCommand
                End If
                ' The insert already added @Line, so the collection is emptied before the same
                ' parameter is added again.
                cmdIns.Parameters.Clear()
                cmdIns.CommandText = SqlStmt
                AddParam(cmdIns, "@Line", ALine)
                cmdIns.ExecuteNonQuery()
            Catch ex As Exception
                iRet = False
            End Try

        End If

        ' The reset deletes run whether or not the insert or update succeeded, and their outcome
        ' does not affect the returned value.
        If AReset Then
            If cmdIns IsNot Nothing Then
                ' The command is handed to SQLDirect below, so its leftover @Line parameter is
                ' removed first.
                cmdIns.Parameters.Clear()
            End If
            SqlStmt = "Delete S000_Counter "
            SqlStmt = SqlStmt & " where "
            SqlStmt = SqlStmt & " S000_Typ  = 'PRT' "
            ContentFormatter.SQLDirect(SqlStmt, "SVER_InsertLine", cmdIns, "", False)

            SqlStmt = "Delete SVER_Version "
            SqlStmt = SqlStmt & " where "
            ' Removing every MSG_ row makes SVCntMsgGet and SVCntMsgWrite start their counts
            ' afresh.
            SqlStmt = SqlStmt & " SVER_NAME like 'MSG_%' "
            ContentFormatter.SQLDirect(SqlStmt, "SVER_InsertLine", cmdIns, "", False)
        End If

        If cmdIns IsNot Nothing Then
            cmdIns.Dispose()
        End If

        Return iRet
    End Function


    ''' <summary>
    ''' Lesen der Feiertage
    ''' </summary>
    ''' <param name="AYear">Jahr</param>
    ''' <param name="ACountry">Land</param>
    Public Shared Function GetFeiertageCLA(ByRef AYear As String, Optional ACountry As String = "") As CollectionVars

        ' Builds the holiday list for AYear and the given state code, keyed by the formatted date,
        ' or returns Nothing when anything fails.
        Dim S1 As DataSet
        Dim T7 As DataTable
        Dim R1 As DataRow
        Dim iSQLSel As String
        Dim Da As Object = Nothing
        Dim sDat As String
        Dim ii As Integer
        Dim lNr As Double
        Dim FT As CLA_Feiertag
        Dim iFeierTagCl As CollectionVars = New CollectionVars("")

        iSQLSel = "Select *  " &
                  "from S933_Feiertage " &
                  "WHERE S933_BundKz = '" & SqlLiteral(ACountry) & "'"

        S1 = ContentFormatter.GetDataSql("S933_Feiertage", iSQLSel, Da, Nothing, "", Nothing)
        Try
            ' A missing dataset makes this line throw, so a failed read also ends in the Catch and
            ' a Nothing result.
            T7 = S1.Tables("S933_Feiertage")
            For ii = 0 To T7.Rows.Count - 1
                R1 = T7.Rows(ii)
                sDat = R1("S933_Datum")
                ' A value containing a dot is a fixed day and month read by position. Example:
                ' "25.12" gives day "25" and month "12", combined with AYear.
                If InStr(sDat, ".") > 0 Then
                    sDat = DaltetecHelper.SetDate(Mid(sDat, 1, 2), Mid(sDat, 4, 2), AYear, SysVar.G_SepDate, SysVar.G_SepTime, False)
                Else
                    ' Any other value is a day offset from the date GetDateOstern returns for
                    ' AYear. Example: "-2" is two days before it and "39" is 39 days after it.
                    lNr = sDat
                    sDat = DaltetecHelper.GetDate(5, DateAdd(DateInterval.Day, lNr, DaltetecHelper.GetDateOstern(AYear)), SysVar.G_SepDate, SysVar.G_SepTime, False)
                End If


                FT = New CLA_Feiertag
                FT.Number = R1("S933_NR")
                FT.Description = R1("S933_Bez")
                FT.BundKz = R1("S933_BundKz")
                FT.Datum = sDat
                FT.ExternalId = R1("S933_Feiertag")
                FT.RecordId = R1("S933_Id")
                FT.TextId = R1("S933_TextId")

                ' The formatted date is the key, so callers look up a holiday by the same date
                ' string format.
                iFeierTagCl.Put(FT, sDat)
            Next
        Catch ex As Exception
            ' Any error, including a non-numeric offset, raises OnErrorMsg and discards the partly
            ' built list.
            RaiseEvent OnErrorMsg("GetFeiertageCLA", ex, "GetFeiertageCLA", "", "", "Fehler bei ks001.GetFeiertageCLA", Nothing)
            iFeierTagCl = Nothing
        End Try

        Return iFeierTagCl
    End Function

    ''' <summary>
    ''' Lesen Text aus S990
    ''' </summary>
    ''' <param name="ALang"></param>
    ''' <param name="AHlpNr"></param>
    ''' <param name="ABenRecht"></param>
    ''' <returns></returns>
    Public Shared Function S990_Get(ALang As String, AHlpNr As String, Optional ABenRecht As Integer = 99999) As DataRow

        ' Returns a help-text row for the language and help number whose S990_BenRecht does not
        ' exceed ABenRecht; the default of 99999 admits every level up to that value.
        Dim S1 As DataSet
        Dim T7 As DataTable
        Dim iSelStmt As String
        Dim Da = Nothing
        Dim RetRow As DataRow = Nothing


        iSelStmt = "Select * from S990_Hilfe"
        iSelStmt = iSelStmt & " where S990_Sprachkz = '" & SqlLiteral(ALang) & "'"
        iSelStmt = iSelStmt & " and S990_BenRecht <= " & ABenRecht.ToString
        iSelStmt = iSelStmt & " and S990_HelpNr='" & SqlLiteral(AHlpNr) & "'"


        S1 = ContentFormatter.GetDataSql("S990_Hilfe", iSelStmt, Da, Nothing, "", Nothing)
        Try
            If S1 IsNot Nothing Then
                T7 = S1.Tables("S990_Hilfe")
                If T7 IsNot Nothing Then
                    ' With no matching row, Rows(0) throws and the empty Catch leaves the result
                    ' Nothing; with several rows the first one returned is used, as the query has
                    ' no ORDER BY.
                    RetRow = T7.Rows(0)
                End If
            End If
        Catch

        End Try

        Return RetRow

    End Function

End Class
