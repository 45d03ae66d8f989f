Partial Public Class TimeRecordData

    ''' <summary>
    ''' Returns the S990_Text of one help entry for a language and help number. Only rows whose
    ''' S990_BenRecht is at or below ABenRecht are eligible, so the default of 99999 admits every
    ''' level up to that value. Single quotes in ALang and AHlpNr are doubled to keep them inside
    ''' the SQL literals. When no row matches, or the text is NULL and cannot become a String, the
    ''' Catch returns "".
    ''' </summary>
    Public Shared Function S990_GetHlpNr(ByVal ALang As String, ByVal AHlpNr As String,
                                                Optional ByVal ABenRecht As Integer = 99999) As String
        Dim Lret As String = ""
        Dim lDA As Object = Nothing
        Dim lDSHist As DataSet
        Dim lDTHist As DataTable
        Dim lDRHist As DataRow
        Dim Lsql As String
        Lsql = "Select S990_Text from S990_Hilfe"
        Lsql += " where S990_Sprachkz = '" & Replace(ALang, "'", "''") & "'"
        Lsql &= " and S990_BenRecht <= " & ABenRecht.ToString
        Lsql &= " and S990_HelpNr='" & Replace(AHlpNr, "'", "''") & "'"
        ' The call sits outside the Try, so an exception thrown here reaches the caller. The name
        ' "S990_Hilfe" must match the table name read on the next lines.
        lDSHist = ContentFormatter.GetDataSql("S990_Hilfe", Lsql, lDA, Nothing, "", Nothing)
        Try
            If Not (lDSHist Is Nothing) Then
                lDTHist = lDSHist.Tables("S990_Hilfe")
                If Not (lDTHist Is Nothing) Then
                    ' On an empty result, Rows(0) throws, and the Catch below turns this into an
                    ' empty return value.
                    lDRHist = lDTHist.Rows(0)
                    Lret = lDRHist.Item("S990_Text")
                End If
            End If
        Catch
            Lret = ""
        End Try
        Return Lret
    End Function
    ''' <summary>
    ''' Returns the first S990_HelpNr in the column's ascending sort order among the entries for the
    ''' language and permission level, or "" when there are none. The language and permission
    ''' filters are the same as in S990_GetHlpNr.
    ''' </summary>
    Public Shared Function S990_GetHlpNrFirst(ByVal ALang As String,
                                                Optional ByVal ABenRecht As Integer = 99999) As String
        Dim Lret As String = ""
        Dim lDA As Object = Nothing
        Dim lDSHist As DataSet
        Dim lDTHist As DataTable
        Dim lDRHist As DataRow
        Dim Lsql As String
        Lsql = "Select Top 1 S990_HelpNr from S990_Hilfe"
        Lsql += " where S990_Sprachkz = '" & Replace(ALang, "'", "''") & "'"
        Lsql &= " and S990_BenRecht <= " & ABenRecht.ToString
        Lsql &= " order by S990_HelpNr asc "
        lDSHist = ContentFormatter.GetDataSql("S990_Hilfe", Lsql, lDA, Nothing, "", Nothing)
        Try
            If Not (lDSHist Is Nothing) Then
                lDTHist = lDSHist.Tables("S990_Hilfe")
                If Not (lDTHist Is Nothing) Then
                    lDRHist = lDTHist.Rows(0)
                    Lret = lDRHist.Item("S990_HelpNr")
                End If
            End If
        Catch
            Lret = ""
        End Try
        Return Lret
    End Function
    ''' <summary>
    ''' Same lookup as S990_GetHlpNr but reads S990_FileName. It gives "" for a missing entry or a
    ''' value that cannot be converted.
    ''' </summary>
    Public Shared Function S990_GetHlpFileName(ByVal ALang As String, ByVal AHlpNr As String,
                                                Optional ByVal ABenRecht As Integer = 99999) As String
        Dim Lret As String = ""
        Dim lDA As Object = Nothing
        Dim lDSHist As DataSet
        Dim lDTHist As DataTable
        Dim lDRHist As DataRow
        Dim Lsql As String
        Lsql = "Select S990_FileName from S990_Hilfe"
        Lsql += " where S990_Sprachkz = '" & Replace(ALang, "'", "''") & "'"
        Lsql &= " and S990_BenRecht <= " & ABenRecht.ToString
        Lsql &= " and S990_HelpNr='" & Replace(AHlpNr, "'", "''") & "'"
        lDSHist = ContentFormatter.GetDataSql("S990_Hilfe", Lsql, lDA, Nothing, "", Nothing)
        Try
            If Not (lDSHist Is Nothing) Then
                lDTHist = lDSHist.Tables("S990_Hilfe")
                If Not (lDTHist Is Nothing) Then
                    lDRHist = lDTHist.Rows(0)
                    Lret = lDRHist.Item("S990_FileName")
                End If
            End If
        Catch
            Lret = ""
        End Try
        Return Lret
    End Function
    ''' <summary>
    ''' Same lookup as S990_GetHlpNr but reads S990_Bez.
    ''' </summary>
    Public Shared Function S990_GetHlpBez(ByVal ALang As String, ByVal AHlpNr As String,
                                                Optional ByVal ABenRecht As Integer = 99999) As String
        Dim Lret As String = ""
        Dim lDA As Object = Nothing
        Dim lDSHist As DataSet
        Dim lDTHist As DataTable
        Dim lDRHist As DataRow
        Dim Lsql As String
        Lsql = "Select S990_Bez from S990_Hilfe"
        Lsql += " where S990_Sprachkz = '" & Replace(ALang, "'", "''") & "'"
        Lsql &= " and S990_BenRecht <= " & ABenRecht.ToString
        Lsql &= " and S990_HelpNr='" & Replace(AHlpNr, "'", "''") & "'"
        lDSHist = ContentFormatter.GetDataSql("S990_Hilfe", Lsql, lDA, Nothing, "", Nothing)
        Try
            If Not (lDSHist Is Nothing) Then
                lDTHist = lDSHist.Tables("S990_Hilfe")
                If Not (lDTHist Is Nothing) Then
                    lDRHist = lDTHist.Rows(0)
                    Lret = lDRHist.Item("S990_Bez")
                End If
            End If
        Catch
            Lret = ""
        End Try
        Return Lret
    End Function
    ''' <summary>
    ''' The S990_Main value also serves as a text id in S903_Sprache. If a 'TABLE' translation
    ''' exists for the same language, that text is returned instead of the raw value. The alias
    ''' keeps the column name S990_Main, so the read below works either way.
    ''' </summary>
    Public Shared Function S990_GetHlpMain(ByVal ALang As String, ByVal AHlpNr As String,
                                                Optional ByVal ABenRecht As Integer = 99999) As String
        Dim Lret As String = ""
        Dim lDA As Object = Nothing
        Dim lDSHist As DataSet
        Dim lDTHist As DataTable
        Dim lDRHist As DataRow
        Dim Lsql As String
        Lsql = "Select case when S903_Text is null then S990_Main else S903_Text end as S990_Main from S990_Hilfe"
        Lsql += " left join S903_Sprache on S903_Id = S990_Main and S903_Sprachkn = S990_Sprachkz and S903_TextTyp = 'TABLE'"
        Lsql += " where S990_Sprachkz = '" & Replace(ALang, "'", "''") & "'"
        Lsql &= " and S990_BenRecht <= " & ABenRecht.ToString
        Lsql &= " and S990_HelpNr='" & Replace(AHlpNr, "'", "''") & "'"
        lDSHist = ContentFormatter.GetDataSql("S990_Hilfe", Lsql, lDA, Nothing, "", Nothing)
        Try
            If Not (lDSHist Is Nothing) Then
                lDTHist = lDSHist.Tables("S990_Hilfe")
                If Not (lDTHist Is Nothing) Then
                    lDRHist = lDTHist.Rows(0)
                    Lret = lDRHist.Item("S990_Main")
                End If
            End If
        Catch
            Lret = ""
        End Try
        Return Lret
    End Function
    ''' <summary>
    ''' Same translation fallback as S990_GetHlpMain, applied to S990_Detail.
    ''' </summary>
    Public Shared Function S990_GetHlpDetail(ByVal ALang As String, ByVal AHlpNr As String,
                                             Optional ByVal ABenRecht As Integer = 99999) As String
        Dim Lret As String = ""
        Dim lDA As Object = Nothing
        Dim lDSHist As DataSet
        Dim lDTHist As DataTable
        Dim lDRHist As DataRow
        Dim Lsql As String
        Lsql = "Select case when S903_Text is null then S990_Detail else S903_Text end as S990_Detail from S990_Hilfe"
        Lsql += " left join S903_Sprache on S903_Id = S990_Detail and S903_Sprachkn = S990_Sprachkz and S903_TextTyp = 'TABLE'"
        Lsql += " where S990_Sprachkz = '" & Replace(ALang, "'", "''") & "'"
        Lsql &= " and S990_BenRecht <= " & ABenRecht.ToString
        Lsql &= " and S990_HelpNr='" & Replace(AHlpNr, "'", "''") & "'"
        lDSHist = ContentFormatter.GetDataSql("S990_Hilfe", Lsql, lDA, Nothing, "", Nothing)
        Try
            If Not (lDSHist Is Nothing) Then
                lDTHist = lDSHist.Tables("S990_Hilfe")
                If Not (lDTHist Is Nothing) Then
                    lDRHist = lDTHist.Rows(0)
                    Lret = lDRHist.Item("S990_Detail")
                End If
            End If
        Catch
            Lret = ""
        End Try
        Return Lret
    End Function

    ''' <summary>
    ''' Stamps audit columns on every row of ADataTable before it is saved: creation time (Anlage),
    ''' change time (Aenderung) and user. Now is evaluated separately for each assignment, so the
    ''' two times can differ slightly. On any error, OnErrorMsg is raised, and rows handled before
    ''' the failing one keep their stamps.
    ''' </summary>
    Public Shared Sub Setdbdate(ByRef ADataTable As DataTable)
        Dim lDataRow As DataRow
        Dim lRowNr As Integer
        ' The column prefix is the first four characters of the table name plus "_". For example,
        ' "T946_Urlaubskonto" gives "T946_", so the table must have T946_Anlage, T946_Aenderung
        ' and T946_User.
        Dim lTabPrefix As String = Mid(ADataTable.TableName, 1, 4) & "_"
        Try
            For lRowNr = 0 To ADataTable.Rows.Count - 1
                lDataRow = ADataTable.Rows(lRowNr)
                ' Deleted rows are skipped because reading their current values throws.
                If lDataRow.RowState = DataRowState.Deleted Then Continue For
                ' A row whose creation time is empty gets all three stamps, whatever its state.
                If lDataRow.Item(lTabPrefix & "Anlage") Is DBNull.Value Then
                    lDataRow.Item(lTabPrefix & "Anlage") = Now
                    lDataRow.Item(lTabPrefix & "Aenderung") = Now
                    lDataRow.Item(lTabPrefix & "User") = SystemConfig.G_User.UserId
                End If
                ' New or detached rows always get a fresh creation time, even if one was already
                ' set. Their change time is filled only through the empty-Anlage branch above.
                If lDataRow.RowState = DataRowState.Added Or
                    lDataRow.RowState = DataRowState.Detached Then
                    lDataRow.Item(lTabPrefix & "Anlage") = Now
                    lDataRow.Item(lTabPrefix & "User") = SystemConfig.G_User.UserId
                End If
                ' A modified row that also had an empty Anlage passes both branches and ends with
                ' all three columns set.
                If lDataRow.RowState = DataRowState.Modified Then
                    lDataRow.Item(lTabPrefix & "Aenderung") = Now
                    lDataRow.Item(lTabPrefix & "User") = SystemConfig.G_User.UserId
                End If
            Next

        Catch ex As Exception
            RaiseEvent OnErrorMsg("ks001.SetDBDate", ex, "ks001.SetDBDate",
                                 "MSG0003", "", "", Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the field value implicitly converted to String. A missing column, a DBNull or any
    ''' other failure returns "0" instead.
    ''' </summary>
    Public Shared Function GetFieldRow(ByRef Adr As DataRow, ByRef AFieldName As String) As String
        Try
            Return Adr.Item(AFieldName)
        Catch ex As Exception
            Return "0"
        End Try
    End Function
    ''' <summary>
    ''' AReferenz is a complete SQL statement and is run as given. The name "xy" ties the query to
    ''' the table lookup, and Nothing is returned when no DataSet comes back.
    ''' </summary>
    Public Shared Function GetDataSource(ByVal AReferenz As String) As DataTable
        Dim lDA As Object = Nothing
        Dim ldataset As DataSet = Nothing
        Dim lDT As DataTable = Nothing
        ldataset = ContentFormatter.GetDataSql("xy",
                 AReferenz, lDA, Nothing, "", Nothing)
        If ldataset IsNot Nothing Then lDT = ldataset.Tables("xy")
        Return lDT
    End Function

    ''' <summary>
    ''' Returns True when at least one row in ATableView matches the key values. GetWhereByView
    ''' supplies the filter, and GetWhereFields names its key fields. Each key's value is taken from
    ''' AClv_Keys, and False is returned when no DataSet comes back.
    ''' </summary>
    Public Shared Function CheckRecordKey(ByRef ATableView As String, ByRef AClv_Keys As CollectionVars) As Boolean
        Dim lret As Boolean = False
        Dim lDS1 As DataSet
        Dim lDA As Object = Nothing
        Dim lDT1 As DataTable
        Dim Lview As String

        Dim lCol As Collection = Nothing
        Dim lCol1 As New Collection
        Dim i As Integer

        Lview = ContentFormatter.GetWhereByView(ATableView)
        lCol = ContentFormatter.GetWhereFields(Lview, True)
        '2.Key-Werte abtragen
        For i = 1 To lCol.Count
            ' Collection is 1-based, and values are appended in key-field order, so the n-th value
            ' belongs to the n-th key field of the filter.
            lCol1.Add(AClv_Keys.GetValue(lCol.Item(i)))
        Next
        lDS1 = ContentFormatter.GetData(ATableView, "",
                          Lview, lCol1, Nothing, lDA)
        If Not lDS1 Is Nothing Then
            lDT1 = lDS1.Tables(ATableView)
            If lDT1.Rows.Count > 0 Then lret = True
            lDT1.Dispose()
            lDS1.Dispose()
        End If
        Return lret
    End Function

    ''' <summary>
    ''' Recreates a scratch table with a fixed layout: all column names are the table name plus a
    ''' suffix, e.g. "PRT_X" gives PRT_X_LfdNr and PRT_X_Num1. Errors from the drop are ignored, so
    ''' a missing table is fine. A create error shows a message box and returns False.
    ''' </summary>
    Public Shared Function CreateTableTmp(ByRef ATabName As String, Optional ByRef ADelTab As Boolean = True) As Boolean
        Dim lret As Boolean = True
        Dim lsql As String
        Dim lDBComm As System.Data.IDbCommand = Nothing
        lDBComm = SysVar.DBCon.CreateCommand
        Dim i As Integer
        If ADelTab Then
            lsql = "Drop Table " & ATabName
            Try
                lDBComm.CommandText = lsql
                lDBComm.ExecuteNonQuery()
            Catch ex As Exception
            End Try
        End If
        lsql = "Create Table " & ATabName
        lsql += "("
        lsql += ATabName & "_LfdNr [bigint] IDENTITY(1,1) NOT NULL,"
        lsql += ATabName & "_User varchar(20),"
        lsql += ATabName & "_ID int, "
        lsql += ATabName & "_Num float, "
        lsql += ATabName & "_Text varchar(30), "
        ' Each pass adds a number, text and date column, giving Num1..Num4, Text1..Text4 and
        ' Date1..Date4.
        For i = 1 To 4
            lsql += ATabName & "_Num" & i.ToString & " float, "
            lsql += ATabName & "_Text" & i.ToString & " varchar(30), "
            lsql += ATabName & "_Date" & i.ToString & " datetime, "
        Next
        ' The Pic column has no trailing comma because the primary-key clause, when added, brings
        ' its own leading comma.
        lsql += ATabName & "_Pic image NULL "

        ' The name is compared in upper case, so these two tables are created without a primary
        ' key whatever their casing.
        Select Case ATabName.ToUpper
            Case "PRT_TA06T940VF",
                "PRT_TA06T940EF"
            Case Else
                lsql += " ,Primary Key (" & ATabName & "_LfdNr)"
        End Select

        lsql += ")"
        Try
            lDBComm.CommandText = lsql
            lDBComm.ExecuteNonQuery()
        Catch ex As Exception
            lret = False
            MsgBox(ex.Message)
        End Try
        ' The command is disposed on both paths because neither Catch rethrows.
        lDBComm.Dispose()

        Return lret
    End Function
    ''' <summary>
    ''' Creates ATabName from AClv_fields, using each key as a column name and each value as its SQL
    ''' type. Key fields from AClv_Key form a composite primary key. If the table already exists and
    ''' ADelTab is False, it is kept and only rows matching the key values are removed. The result
    ''' is False only when the create fails: drop errors are shown but do not change it, and the
    ''' delete result is ignored.
    ''' </summary>
    Public Shared Function CreateTable(ByRef ATabName As String, ByRef AClv_fields As CollectionVars,
                                       ByRef AClv_Key As CollectionVars,
                                       Optional ByRef ADelTab As Boolean = True) As Boolean
        Dim lret As Boolean = True
        Dim lsql As String
        Dim lDBComm As System.Data.IDbCommand = Nothing
        Dim lField As String
        Dim lType As String
        Dim i As Integer
        Dim lcreat As Boolean = True

        If ADelTab Then
            lDBComm = SysVar.DBCon.CreateCommand
            lsql = "Drop Table " & ATabName
            Try
                lDBComm.CommandText = lsql
                lDBComm.ExecuteNonQuery()
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            lDBComm.Dispose()
            lcreat = False
        End If
        If Not ContentFormatter.TableExists(ATabName) Then
            lDBComm = SysVar.DBCon.CreateCommand
            lsql = "Create Table " & ATabName
            lsql += "("

            ' Fields are joined in index order with ", " between them. For example, three fields
            ' give "A int, B varchar(10), C float".
            For i = 0 To CInt(AClv_fields.Countx - 1)
                lField = AClv_fields.GetItemKey(i)
                lType = AClv_fields.GetItemVal(i)
                lsql += lField & " " & lType
                If i < AClv_fields.Countx - 1 Then lsql += ", "
            Next

            ' With no key fields, the primary-key clause is left out entirely.
            If AClv_Key.Countx > 0 Then
                lsql += ", Primary Key ("
                For i = 0 To CInt(AClv_Key.Countx - 1)
                    lField = AClv_Key.GetItemKey(i)
                    lsql += lField
                    If i < AClv_Key.Countx - 1 Then lsql += ", "
                Next
                lsql += ") "
            End If
            lsql += ") "
            Try
                lDBComm.CommandText = lsql
                lDBComm.ExecuteNonQuery()
            Catch ex As Exception
                lret = False
                MsgBox(ex.Message)
            End Try
            lDBComm.Dispose()
            lcreat = False
        End If
        ' lcreat stays True only when no drop was requested and the table already existed.
        If lcreat Then DeleteTable(ATabName, AClv_Key)
        Return lret
    End Function
    ''' <summary>
    ''' Deletes rows from ATabName, filtering on each key whose value is non-empty and joining the
    ''' conditions with and. With no keys, or only empty values, every row in the table is deleted.
    ''' Returns False and shows a message box if the statement fails.
    ''' </summary>
    Public Shared Function DeleteTable(ByRef ATabName As String, ByRef AClv_Key As CollectionVars) As Boolean
        Dim lret As Boolean = True
        Dim lsql As String
        Dim lDBComm As System.Data.IDbCommand = Nothing
        Dim lWhere As String = " where "
        lDBComm = SysVar.DBCon.CreateCommand
        lsql = "Delete from " & ATabName
        If AClv_Key.Countx > 0 Then
            Dim lField As String
            Dim lValue As Object
            Dim i As Integer
            For i = 0 To CInt(AClv_Key.Countx - 1)
                lField = AClv_Key.GetItemKey(i)
                lValue = AClv_Key.GetItemVal(i)
                ' Empty values are skipped, so they do not narrow the delete.
                If lValue.ToString.Length > 0 Then
                    ' Numeric values go in unquoted, with commas turned into dots, so "1,5"
                    ' becomes 1.5. Other values are wrapped in quotes. For example, PersNr=123 and
                    ' Name="Ab" give "where PersNr=123 and Name='Ab'".
                    If IsNumeric(lValue) Then
                        lValue = Replace(lValue.ToString, ",", ".")
                    Else
                        lValue = "'" + lValue + "'"
                    End If
                    lsql += lWhere & lField & "=" + lValue
                    ' Only the first condition uses " where "; every later one is joined with "
                    ' and ".
                    lWhere = " and "
                End If
            Next
        End If
        Try
            lDBComm.CommandText = lsql
            lDBComm.ExecuteNonQuery()
        Catch ex As Exception
            lret = False
            MsgBox(ex.Message)
        End Try
        lDBComm.Dispose()
        Return lret
    End Function

    ''' <summary>
    ''' Maps a BookingKind to its one-letter code: "S" for Saldo and "B" for everything else.
    ''' T946SetBuArt reverses this.
    ''' </summary>
    Public Shared Function T945GetBuArt(ByRef ABuArt As BookingKind) As String
        Dim lret As String = ""
        Select Case ABuArt
            Case BookingKind.Saldo
                lret = "S"
            Case BookingKind.Buchung
                lret = "B"
            Case Else
                lret = "B"
        End Select
        Return lret
    End Function

    ''' <summary>
    ''' Returns the first T946_Urlaubskonto row for this company, person and exact day whose
    ''' category is the ulkTarif code and whose entry kind is the ulaGenommen code. Returns Nothing
    ''' when no row exists.
    ''' </summary>
    Public Shared Function T946Get(ByRef APersNr As Long,
                                   ByVal ADay As Date) As DataRow
        Dim lret As DataRow = Nothing
        Dim Lsql As String
        Dim lDA As Object = Nothing
        Dim lDS As DataSet = Nothing
        Dim lDT As DataTable = Nothing
        ' The day is formatted with the same GetDate call used in T946GetGepl, and the result is
        ' compared to T946_Datum as a quoted literal.
        Dim lFromDay As String = DaltetecHelper.GetDate(5, ADay,
                                    SysVar.G_SepDate, SysVar.G_SepTime, True)
        Lsql = "Select * from T946_Urlaubskonto where "
        Lsql &= " T946_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        Lsql &= " and T946_PersNr = " & APersNr.ToString
        Lsql &= " and T946_Datum = '" & lFromDay & "'"
        Lsql &= " and T946_Kategorie = '" & T967GetKat(LeaveCategory.ulkTarif) & "'"
        Lsql &= " and T946_UlArt = '" & T966GetArt(LeaveEntryKind.ulaGenommen) & "'"
        lDS = ContentFormatter.GetDataSql("T946_Urlaubskonto", Lsql, lDA, Nothing, "", Nothing)
        If Not lDS Is Nothing Then
            lDT = lDS.Tables("T946_Urlaubskonto")
            If Not lDT Is Nothing Then
                If lDT.Rows.Count > 0 Then
                    lret = lDT.Rows(0)
                End If
            End If
        End If
        Return lret
    End Function
    ''' <summary>
    ''' Returns the person's number and names together with two sums over leave entries after ADay
    ''' in ADay's year: days (T946V_Gepl) and hours (T946V_GeplStd). Only booking-kind "B" entries
    ''' count, and the Sonder and Unpaid categories are excluded. A sum is NULL when no entry
    ''' qualifies. Nothing is returned when the query gives no row.
    ''' </summary>
    Public Shared Function T946GetGepl(ByVal APersNr As Long,
                                        ByVal ADay As Date) As DataRow
        Dim lret As DataRow = Nothing
        Dim Lsql As String
        Dim lDA As Object = Nothing
        Dim lDS As DataSet = Nothing
        Dim lDT As DataTable = Nothing
        Dim lFromDay As String = DaltetecHelper.GetDate(5, ADay,
                                               SysVar.G_SepDate, SysVar.G_SepTime, True)
        ' lJahr is inserted into the SQL without quotes, so it must be a plain number.
        Dim lJahr As String = DaltetecHelper.GetDate(12, ADay,
                              SysVar.G_SepDate, SysVar.G_SepTime, True)

        Lsql = "Select T910_Nr,T910_Vorname,T910_Name,"
        ' Both subqueries must keep identical filters, or the day and hour totals describe
        ' different entries.
        Lsql &= " T946V_Gepl = (Select Sum(T946_Ultage) from "
        Lsql &= "T946_Urlaubskonto,T966_Urlaubsart"
        Lsql &= " where "
        Lsql += " T946_firmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        Lsql &= " and T946_FirmaNr=T966_Firmanr"
        Lsql &= " and T946_persnr = T910_nr "
        Lsql &= " and T946_Ulart=T966_nr "
        Lsql &= " and T946_Jahr = " & lJahr
        ' The comparison is strict, so entries on ADay itself are not counted as planned.
        Lsql &= " and T946_Datum > '" & lFromDay & "'"
        Lsql &= " and T966_BuArt ='" & T945GetBuArt(BookingKind.Buchung) & "'"
        Lsql &= " and T946_Kategorie not in (  '" & T967GetKat(LeaveCategory.ulkSonder) &
                                            "','" & T967GetKat(LeaveCategory.Unpaid) & "')"
        Lsql &= "), "
        Lsql &= " T946V_GeplStd = (Select Sum(T946_UlStd) from "
        Lsql &= "T946_Urlaubskonto,T966_Urlaubsart"
        Lsql &= " where "
        Lsql += " T946_firmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        Lsql &= " and T946_FirmaNr=T966_Firmanr"
        Lsql &= " and T946_persnr = T910_nr "
        Lsql &= " and T946_Ulart=T966_nr "
        Lsql &= " and T946_Jahr = " & lJahr
        Lsql &= " and T946_Datum > '" & lFromDay & "'"
        Lsql &= " and T966_BuArt ='" & T945GetBuArt(BookingKind.Buchung) & "'"
        Lsql &= " and T946_Kategorie not in (  '" & T967GetKat(LeaveCategory.ulkSonder) &
                                        "','" & T967GetKat(LeaveCategory.Unpaid) & "')"
        Lsql &= ") "
        ' The WHERE clause filters on T946 columns, so the right outer join still yields rows only
        ' for persons who have T946 entries. Each entry repeats the same sums, and only the first
        ' row is used.
        Lsql &= " from T946_Urlaubskonto right outer join "
        Lsql &= "T910_Personalliste on T946_FirmaNr = T910_FirmaNr"
        Lsql &= " and T946_Persnr = T910_Nr"
        Lsql &= " where "
        Lsql &= " T946_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        Lsql &= " and T946_PersNr = " & APersNr.ToString
        lDS = ContentFormatter.GetDataSql("T946_Urlaubskonto", Lsql, lDA, Nothing, "", Nothing)
        If Not lDS Is Nothing Then
            lDT = lDS.Tables("T946_Urlaubskonto")
            If Not lDT Is Nothing Then
                If lDT.Rows.Count > 0 Then
                    lret = lDT.Rows(0)
                End If
            End If
        End If
        Return lret
    End Function

    ''' <summary>
    ''' Reverses T945GetBuArt, ignoring case. Nothing gives undefined, and any letter other than "S"
    ''' gives Buchung.
    ''' </summary>
    Public Shared Function T946SetBuArt(ByRef ABuArt As String) As BookingKind
        Dim lret As BookingKind = BookingKind.undefined
        If ABuArt Is Nothing Then Return lret
        Select Case ABuArt.ToUpper
            Case "S"
                lret = BookingKind.Saldo
            Case "B"
                lret = BookingKind.Buchung
            Case Else
                lret = BookingKind.Buchung
        End Select
        Return lret
    End Function
    ''' <summary>
    ''' Maps a leave entry kind to the code stored in T946_UlArt and T966_nr. An unmapped kind gives
    ''' "". This table must stay in step with T966SetArt.
    ''' </summary>
    Public Shared Function T966GetArt(ByRef AArt As LeaveEntryKind) As String
        Dim lret As String = ""
        Select Case AArt
            Case LeaveEntryKind.ulaSaldoVorjahr
                lret = "200000"
            Case LeaveEntryKind.ulaSaldoTarif
                lret = "200010"
            Case LeaveEntryKind.ulaSaldoBeh
                lret = "200020"
            Case LeaveEntryKind.ulaSaldoSonder
                lret = "200030"
            Case LeaveEntryKind.ulaGenommen
                lret = "200100"
            Case LeaveEntryKind.ulaKorrektur
                lret = "200120"
            Case LeaveEntryKind.Paid
                lret = "200110"
            Case LeaveEntryKind.ulaVerfallen
                lret = "200130"
            Case Else
                lret = ""
        End Select
        Return lret
    End Function
    ''' <summary>
    ''' Reverses T966GetArt. Nothing gives ulaundefined, while any unrecognised string, including
    ''' "", gives ulaGenommen.
    ''' </summary>
    Public Shared Function T966SetArt(ByRef AArt As String) As LeaveEntryKind
        Dim lret As LeaveEntryKind = LeaveEntryKind.ulaundefined
        If AArt Is Nothing Then Return lret
        Select Case AArt.ToUpper
            Case "200000"
                lret = LeaveEntryKind.ulaSaldoVorjahr
            Case "200010"
                lret = LeaveEntryKind.ulaSaldoTarif
            Case "200020"
                lret = LeaveEntryKind.ulaSaldoBeh
            Case "200030"
                lret = LeaveEntryKind.ulaSaldoSonder
            Case "200100"
                lret = LeaveEntryKind.ulaGenommen
            Case "200120"
                lret = LeaveEntryKind.ulaKorrektur
            Case "200110"
                lret = LeaveEntryKind.Paid
            Case "200130"
                lret = LeaveEntryKind.ulaVerfallen
            Case Else
                lret = LeaveEntryKind.ulaGenommen
        End Select
        Return lret
    End Function

    ''' <summary>
    ''' Maps a leave category to the code stored in T946_Kategorie. An unmapped category gives "".
    ''' This table must stay in step with T967SetKat.
    ''' </summary>
    Public Shared Function T967GetKat(ByRef AKategorie As LeaveCategory) As String
        Dim lret As String = ""
        Select Case AKategorie
            Case LeaveCategory.PriorYear
                lret = "010"
            Case LeaveCategory.ulkTarif
                lret = "020"
            Case LeaveCategory.ulkBehindert
                lret = "030"
            Case LeaveCategory.ulkSonder
                lret = "040"
            Case LeaveCategory.Unpaid
                lret = "050"
            Case Else
                lret = ""
        End Select
        Return lret
    End Function
    ''' <summary>
    ''' Reverses T967GetKat. Nothing gives ulkundefined, while any unrecognised code falls back to
    ''' ulkTarif.
    ''' </summary>
    Public Shared Function T967SetKat(ByRef AKategorie As String) As LeaveCategory
        Dim lret As LeaveCategory = LeaveCategory.ulkundefined

        If AKategorie Is Nothing Then Return lret
        Select Case AKategorie.ToUpper
            Case "010"
                lret = LeaveCategory.PriorYear
            Case "020"
                lret = LeaveCategory.ulkTarif
            Case "030"
                lret = LeaveCategory.ulkBehindert
            Case "040"
                lret = LeaveCategory.ulkSonder
            Case "050"
                lret = LeaveCategory.Unpaid
            Case Else
                lret = LeaveCategory.ulkTarif
        End Select
        Return lret
    End Function

End Class
