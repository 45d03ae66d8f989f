' Shared data-access functions of TimeRecordData that read the numbered master-data tables (T903
' to T920 and S933) and write the T906 assignment rows. Every query is built as SQL text, limited
' to the current SystemConfig.G_Comp.Nr through the table's FirmaNr column, with single quotes in
' text arguments doubled. Reads go through ContentFormatter.GetDataSql or GetSqlRef, and the table
' is then taken by name from the returned DataSet. Lookups hand back the first row or a default
' value. The Export functions hand back a whole table only if its newest change is not older than
' a given date. The two T906 writers run directly on SysVar.DBCon and report failures through the
' OnLog event.
Option Strict Off
Option Explicit On

Imports System.Data
Imports Advantage.Data.Provider

Partial Public Class TimeRecordData

    ''' <summary>
    ''' Returns False when some other T903 group of the company already has T903_PrErg = 1, and True
    ''' otherwise. So at most one group can carry the flag. Example: when checking group "A" while
    ''' group "B" has the flag, the count is 1 and the result is False.
    ''' </summary>
    Public Shared Function T903CheckBetriebsErg(ByVal AGruppe As String) As Boolean
        T903CheckBetriebsErg = True
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable = Nothing
        Dim DR As DataRow = Nothing
        Dim SQL As String = ""

        SQL = "Select Count(T903_Nr) as Anzahl from T903_Gruppen where "
        SQL = SQL & "T903_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        SQL = SQL & " and T903_PrErg = 1"
        ' Excludes the group being checked, so a group that already holds the flag does not block
        ' itself when it is saved again.
        SQL = SQL & " and T903_Nr <> '" & Replace(AGruppe, "'", "''") & "'"
        Ds = ContentFormatter.GetDataSql("T903_Gruppen", SQL, Da, Nothing, "", Nothing)
        If Ds IsNot Nothing Then
            Dt = Ds.Tables("T903_Gruppen")
            If Dt.Rows.Count > 0 Then
                DR = Dt.Rows(0)
                ' With Option Strict Off, the Anzahl value is compared late-bound. True is also
                ' kept when no DataSet comes back.
                If DR("Anzahl") > 0 Then
                    T903CheckBetriebsErg = False
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the T904 row whose T904_NR equals AKst for the current company, or Nothing if there
    ''' is none. AKst is an Object and is converted to text implicitly by Replace.
    ''' </summary>
    Public Shared Function T904Get(ByRef AKst As Object) As DataRow
        T904Get = Nothing
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable
        Dim SQL As String = ""

        SQL = "Select * from T904_Kostenstellen where "
        SQL = SQL & "T904_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        SQL = SQL + "T904_NR = '" & Replace(AKst, "'", "''") & "' "
        If GetSqlRef("T904_Kostenstellen", SQL, Ds, Da, Nothing) Then
            Dt = Ds.Tables("T904_Kostenstellen")
            If Dt IsNot Nothing Then
                If Dt.Rows.Count > 0 Then
                    T904Get = Dt.Rows(0)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns every T904 row of the company, newest T904_Aenderung first, unless ADate is later
    ''' than that newest change. In that case it returns Nothing, meaning nothing has changed since
    ''' ADate. Example: the newest change is 10 March and ADate is 12 March, so the result is
    ''' Nothing. If ADate equals the newest change, the table is returned.
    ''' </summary>
    Public Shared Function T904Export(ADate As Date) As DataTable
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable = Nothing
        Dim DR As DataRow = Nothing
        Dim SQL As String = ""

        SQL = "Select * from T904_Kostenstellen where "
        SQL = SQL & "T904_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        ' The descending order puts the newest change in row 0, which is the only row the date
        ' test reads.
        SQL = SQL & " order by T904_Aenderung Desc"
        If GetSqlRef("T904_Kostenstellen", SQL, Ds, Da, Nothing) Then
            Dt = Ds.Tables("T904_Kostenstellen")
            If Dt IsNot Nothing Then
                ' An empty table skips the date test and is returned as it is, with zero rows.
                If Dt.Rows.Count > 0 Then
                    DR = Dt.Rows(0)
                    If ADate > DR("T904_Aenderung") Then
                        Dt = Nothing
                    End If
                End If
            End If
        End If
        Return Dt
    End Function

    ''' <summary>
    ''' Same change-detection export as T904Export, applied to T905_ArbMasch and its T905_Aenderung
    ''' column.
    ''' </summary>
    Public Shared Function T905Export(ADate As Date) As DataTable
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable = Nothing
        Dim DR As DataRow = Nothing
        Dim SQL As String = ""

        SQL = "Select * from T905_ArbMasch where "
        SQL = SQL & "T905_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        SQL = SQL & " order by T905_Aenderung Desc"
        If GetSqlRef("T905_ArbMasch", SQL, Ds, Da, Nothing) Then
            Dt = Ds.Tables("T905_ArbMasch")
            If Dt IsNot Nothing Then
                If Dt.Rows.Count > 0 Then
                    DR = Dt.Rows(0)
                    If ADate > DR("T905_Aenderung") Then
                        Dt = Nothing
                    End If
                End If
            End If
        End If
        Return Dt
    End Function

    ''' <summary>
    ''' Returns the full T905 row for workstation AArbPlatz, or Nothing. ASqlCmd is passed on to
    ''' GetDataSql so the lookup can use the caller's command.
    ''' </summary>
    Public Shared Function GetWorkStation(ByVal AArbPlatz As String, ByRef ada As Object, ByRef ASqlCmd As IDbCommand) As DataRow
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable = Nothing
        Dim DR As DataRow = Nothing
        Dim SQL As String = ""

        SQL = "Select * from dbo.T905_ArbMasch where "
        SQL = SQL & "T905_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        SQL = SQL & " and T905_Nr = '" & Replace(AArbPlatz, "'", "''") & "' "
        Ds = ContentFormatter.GetDataSql("T905_ArbMasch", SQL, Da, ASqlCmd, "", Nothing)
        If Ds IsNot Nothing Then
            Dt = Ds.Tables("T905_ArbMasch")
            ' Only the first match is returned. Rows.Count is read without a null check on Dt, so
            ' the named table must be present in the DataSet.
            If Dt.Rows.Count > 0 Then
                DR = Dt.Rows(0)
            End If
        End If
        Return DR
    End Function

    ''' <summary>
    ''' The same lookup as GetWorkStation, but it selects a fixed list of T905 columns instead of
    ''' all of them. Callers may read only the fields listed here.
    ''' </summary>
    Public Shared Function T905Terminal(ByVal AArbPlatz As String, ByRef ada As Object, ByRef ASqlCmd As IDbCommand) As DataRow
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable = Nothing
        Dim DR As DataRow = Nothing
        Dim SQL As String = ""

        SQL = "Select " &
            " T905_Nr,T905_Bez,T905_Bez2,T905_ArbGrNr,T905_AgSum,T905_Buart " &
            ",T905_CreateFA,T905_Freigabe " &
            ",T905_KstNr " &
            ",T905_Schleuse " &
            ",T905_Sort " &
            ",T905_Split " &
            ",T905_StartScreen " &
            ",T905_Stellplatz " &
            ",T905_TA25Kn " &
            ",T905_TaetGrp " &
            ",T905_Terminal " &
            ",T905_Typ" &
            ",T905_Aenderung " &
            ",T905_ZG " &
            " from dbo.T905_ArbMasch where "
        SQL = SQL & "T905_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        SQL = SQL & " and T905_Nr = '" & Replace(AArbPlatz, "'", "''") & "' "
        Ds = ContentFormatter.GetDataSql("T905_ArbMasch", SQL, Da, ASqlCmd, "", Nothing)
        If Ds IsNot Nothing Then
            Dt = Ds.Tables("T905_ArbMasch")
            If Dt.Rows.Count > 0 Then
                DR = Dt.Rows(0)
            End If
        End If
        Return DR
    End Function

    ''' <summary>
    ''' Returns T905_KstNr of workstation AArbPlatz, or an empty string when no row matches. The
    ''' value is converted to String implicitly.
    ''' </summary>
    Public Shared Function GetWorkStationCostCenter(ByVal AArbPlatz As String, ByRef ASqlCmd As IDbCommand) As String
        GetWorkStationCostCenter = ""
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable = Nothing
        Dim DR As DataRow = Nothing
        Dim SQL As String = ""

        SQL = "Select T905_KstNr from dbo.T905_ArbMasch where "
        SQL = SQL & "T905_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        SQL = SQL & " and T905_Nr = '" & Replace(AArbPlatz, "'", "''") & "' "
        Ds = ContentFormatter.GetDataSql("T905_ArbMasch", SQL, Da, ASqlCmd, "", Nothing)
        If Ds IsNot Nothing Then
            Dt = Ds.Tables("T905_ArbMasch")
            If Dt.Rows.Count > 0 Then
                DR = Dt.Rows(0)
                GetWorkStationCostCenter = DR("T905_KstNr")
            End If
            ' The table and DataSet are released here because only the scalar value leaves the
            ' function.
            Dt.Dispose()
            Ds.Dispose()
            DR = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns True when both workstations resolve to the same T903 group. The path is workstation
    ''' T905_KstNr, then the T904 row with that number, then the T904_GruppeNr group. If either
    ''' station has no group, its number stays empty, so two unresolved stations also compare equal.
    ''' Example: Ist resolves to "G1" and Soll to "G2", so the result is False.
    ''' </summary>
    Public Shared Function T905CheckT903(ByVal APlatzIst As String, ByVal APlatzSoll As String, ByRef ASqlCmd As IDbCommand) As Boolean
        T905CheckT903 = True
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable = Nothing
        Dim DR As DataRow = Nothing
        Dim SQL As String = ""
        Dim IstGrpNr As String = ""
        Dim SollGrpNr As String = ""

        SQL = "Select T903_Nr from T903_Gruppen"
        SQL = SQL & " inner join T904_Kostenstellen on T904_FirmaNr = T903_FirmaNr and T904_GruppeNr = T903_Nr"
        SQL = SQL & " inner join T905_ArbMasch on T904_FirmaNr = T905_FirmaNr and T904_Nr = T905_KstNr"
        SQL = SQL & " where T905_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        SQL = SQL & " and T905_Nr = '" & Replace(APlatzIst, "'", "''") & "'"
        ' Group by collapses duplicate joins to one row per group. Only row 0 is used, and no
        ' order is given.
        SQL = SQL & " group by T903_Nr"
        Ds = ContentFormatter.GetDataSql("T905_ArbMasch", SQL, Da, ASqlCmd, "", Nothing)
        If Ds IsNot Nothing Then
            Dt = Ds.Tables("T905_ArbMasch")
            If Dt.Rows.Count > 0 Then
                DR = Dt.Rows(0)
                IstGrpNr = DR("T903_Nr")
            End If
            Dt.Dispose()
            Ds.Dispose()
            DR = Nothing
        End If

        ' The same resolution repeated for the target station. The DataSet and table from the
        ' first query were disposed above before the variables are reused.
        SQL = "Select T903_Nr from T903_Gruppen"
        SQL = SQL & " inner join T904_Kostenstellen on T904_FirmaNr = T903_FirmaNr and T904_GruppeNr = T903_Nr"
        SQL = SQL & " inner join T905_ArbMasch on T904_FirmaNr = T905_FirmaNr and T904_Nr = T905_KstNr"
        SQL = SQL & " where T905_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        SQL = SQL & " and T905_Nr = '" & Replace(APlatzSoll, "'", "''") & "'"
        SQL = SQL & " group by T903_Nr"
        Ds = ContentFormatter.GetDataSql("T905_ArbMasch", SQL, Da, ASqlCmd, "", Nothing)
        If Ds IsNot Nothing Then
            Dt = Ds.Tables("T905_ArbMasch")
            If Dt.Rows.Count > 0 Then
                DR = Dt.Rows(0)
                SollGrpNr = DR("T903_Nr")
            End If
            Dt.Dispose()
            Ds.Dispose()
            DR = Nothing
        End If
        If IstGrpNr <> SollGrpNr Then
            T905CheckT903 = False
        End If
    End Function

    ''' <summary>
    ''' Lists the active workstations of the company, sorted by T905_Sort and then T905_Nr. When
    ''' AGrpPlatz is given, the list is instead limited to the stations that G905_TermPlatz assigns
    ''' to that G905_Nr, in G905_Lfdnr order. Both modes exclude rows with T905_Inaktiv = 1. An
    ''' empty result is returned as Nothing, not as an empty table.
    ''' </summary>
    Public Shared Function T905GetAll(Optional AGrpPlatz As String = "") As DataTable
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable = Nothing
        Dim SQL As String = ""

        SQL = "Select T905_Nr,T905_bez,T905_Bez2,T905_KstNr,T905_Art,T905_Typ,T905_Akkord,T905_Leist,T905_Freigabe,T905_ArbGrNr,T905_Img,T905_StartScreen,T905_Schleuse,T905_TaetGrp from T905_ArbMasch where "
        SQL = SQL & "T905_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        SQL = SQL & " and T905_Inaktiv <> 1"
        SQL = SQL & " order by T905_Sort,T905_Nr "
        If AGrpPlatz.Length > 0 Then
            ' This column list matches the default query so callers get the same shape in both
            ' modes. The result is still read under the table name T905_ArbMasch.
            SQL = "Select T905_Nr,T905_bez,T905_Bez2,T905_KstNr,T905_Art,T905_Typ,T905_Akkord,T905_Leist,T905_Freigabe,T905_ArbGrNr,T905_Img,T905_StartScreen,T905_Schleuse,T905_TaetGrp "
            SQL = SQL & " from G905_TermPlatz"
            SQL = SQL & " inner Join T905_ArbMasch"
            SQL = SQL & " on G905_Platz = T905_nr"
            SQL = SQL & " and G905_FirmaNr = T905_FirmaNr"
            SQL = SQL & " where "
            SQL = SQL & " G905_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
            SQL = SQL & " and G905_Nr = '" & Replace(AGrpPlatz, "'", "''") & "'"
            SQL = SQL & " and T905_Inaktiv <>1"
            SQL = SQL & " order by G905_Lfdnr"
        End If
        If GetSqlRef("T905_ArbMasch", SQL, Ds, Da, Nothing) Then
            If Ds IsNot Nothing Then
                Dt = Ds.Tables("T905_ArbMasch")
                If Dt.Rows.Count = 0 Then
                    Dt.Dispose()
                    Dt = Nothing
                End If
            End If
        End If
        Return Dt
    End Function

    ''' <summary>
    ''' Builds a CollectionVars of holiday dates for year AYear, keyed by S933_Nr. Each S933_Datum
    ''' is either a fixed day and month, or an offset in days from Easter Sunday of that year. Any
    ''' failure in the loop, including a missing DataSet or unparsable text, makes the whole result
    ''' Nothing, and entries already added are dropped.
    ''' </summary>
    Public Shared Function GetFeiertage(AYear As String, Optional ACountry As String = "") As CollectionVars
        Dim Da As Object = Nothing
        Dim Ds As DataSet
        Dim Dt As DataTable
        Dim DR As DataRow
        Dim CV As New CollectionVars("")
        Dim I As Integer
        Dim Tag As Double
        Dim Datum As String
        Dim Nr As String
        Dim SQL As String
        ' Only the country code filters here. The year comes from AYear when each date is
        ' computed.
        SQL = "Select S933_Nr,S933_Datum,S933_TextId from S933_Feiertage WHERE S933_BundKz = '" & Replace(ACountry, "'", "''") & "'"
        Ds = ContentFormatter.GetDataSql("S933_Feiertage", SQL, Da, Nothing, "", Nothing)
        Try
            Dt = Ds.Tables("S933_Feiertage")
            For I = 0 To Dt.Rows.Count - 1
                DR = Dt.Rows(I)
                Datum = DR("S933_Datum")
                ' A fixed date is expected with two-digit fields. Example: "25.12" gives day "25"
                ' from characters 1 to 2 and month "12" from characters 4 to 5.
                If InStr(Datum, ".") > 0 Then
                    ' Feiertag als festes Datum angegeben TT.MM
                    Datum = DaltetecHelper.SetDate(Mid(Datum, 1, 2), Mid(Datum, 4, 2), AYear, SysVar.G_SepDate, SysVar.G_SepTime, False)
                Else
                    ' Tag relativ zu Ostersonntag (float)
                    Tag = Datum
                    ' Example: a value of -2 moves two days back from the Easter Sunday that the
                    ' helper computes for AYear. The result is then formatted as text with the
                    ' helper's format 5.
                    Datum = DaltetecHelper.GetDate(5, DateAdd(DateInterval.Day, Tag, DaltetecHelper.GetDateOstern(AYear)), SysVar.G_SepDate, SysVar.G_SepTime, False)
                End If
                Nr = DR("S933_NR")
                ' The stored value is a formatted date string, not a Date.
                CV.Put(Nr, Datum)
            Next
        Catch
            CV = Nothing
        End Try

        Return CV
    End Function

    ''' <summary>
    ''' Returns the T906 rows of group AGruppe, each joined with its T905 workstation through
    ''' T906_Kst = T905_nr. The table may be empty. Nothing is returned only when no DataSet comes
    ''' back.
    ''' </summary>
    Public Shared Function T906GetTable(ByVal AGruppe As String) As DataTable
        T906GetTable = Nothing
        Dim SQL As String
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing

        SQL = "Select * from T906_GruppeKst"
        SQL = SQL & " inner join T905_ArbMasch on t905_firmanr = t906_firmanr and T905_nr = T906_Kst "
        SQL = SQL & " where "
        SQL = SQL & " T906_FirmaNr ='" & SystemConfig.G_Comp.Nr & "'"
        SQL = SQL & " and T906_Gruppe = '" & Replace(AGruppe, "'", "''") & "'"
        Ds = ContentFormatter.GetDataSql("T906_GruppeKst", SQL, Da, Nothing, "", Nothing)
        If Ds IsNot Nothing Then
            T906GetTable = Ds.Tables("T906_GruppeKst")
        End If
    End Function

    ''' <summary>
    ''' Inserts one T906 row linking AGruppe to AKst, with both flags stored as 0 or 1. Returns
    ''' False and logs through OnLog if execution throws.
    ''' </summary>
    Public Shared Function T906Insert(ByVal AGruppe As String, ByVal AKst As String,
                                      ByVal AAktivLeistung As Boolean, ByVal AAktivQualität As Boolean) As Boolean
        T906Insert = True
        Dim SQL As String
        Dim SQLCmd As IDbCommand = Nothing
        Dim SQLDate As String
        Dim AL As Integer = 0
        Dim AQ As Integer = 0
        If AAktivLeistung Then
            AL = 1
        End If
        If AAktivQualität Then
            AQ = 1
        End If

        ' One timestamp in the helper's format 3 is written to both T906_Anlage and
        ' T906_Aenderung, so a new row starts with equal creation and change times.
        SQLDate = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)
        SQL = ""
        SQL = "INSERT INTO T906_GruppeKst ("
        SQL = SQL & "T906_FirmaNR"
        SQL = SQL & " ,T906_Gruppe"
        SQL = SQL & " ,T906_Kst"
        SQL = SQL & " ,T906_AktivLeistung"
        SQL = SQL & " ,T906_AktivQualitaet"
        SQL = SQL & " ,T906_Anlage"
        SQL = SQL & " ,T906_Aenderung"
        SQL = SQL & " ,T906_User"
        SQL = SQL & ") VALUES ("
        SQL = SQL & "'" & SystemConfig.G_Comp.Nr & "' "
        SQL = SQL & ",'" & Replace(AGruppe, "'", "''") & "' "
        SQL = SQL & ",'" & Replace(AKst, "'", "''") & "'"
        ' The flags go in unquoted as numeric literals. Example: AAktivLeistung = True and
        ' AAktivQualität = False give ",1,0".
        SQL = SQL & "," & AL.ToString
        SQL = SQL & "," & AQ.ToString
        SQL = SQL & ",'" & SQLDate & "' "
        SQL = SQL & ",'" & SQLDate & "' "
        SQL = SQL & ",'" & SystemConfig.G_User.UserId & "'"
        SQL = SQL & ")"
        Try
            SQLCmd = SysVar.DBCon.CreateCommand
            SQLCmd.CommandText = SQL
            SQLCmd.ExecuteNonQuery()
        Catch Ex As Exception
            ' The log entry carries the full SQL text and the exception message. The exception is
            ' not rethrown.
            RaiseEvent OnLog("ks001.T906Insert", "ErrLog", Now.ToString & "  --  Fehler bei Einfügen von T906_GruppeKst Gruppe/Kst>" & AGruppe & "/" & AKst & " " & SQL & " MSG:" & Ex.Message)
            T906Insert = False
        End Try
        ' Runs after both success and failure. SQLCmd is still Nothing only if CreateCommand
        ' itself threw.
        If SQLCmd IsNot Nothing Then SQLCmd.Dispose()

    End Function

    ''' <summary>
    ''' Deletes every T906 row of group AGruppe for the company in one statement. There is no
    ''' per-Kst delete here. The return type is undeclared, so it yields a Boolean through Object:
    ''' True on success, False after logging an error.
    ''' </summary>
    Public Shared Function T906Delete(ByVal AGruppe As String)
        T906Delete = True
        Dim SQL As String
        Dim SQLCmd As IDbCommand = Nothing

        SQL = "Delete from T906_GruppeKst where "
        SQL = SQL & " T906_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        SQL = SQL & " and T906_Gruppe = '" & Replace(AGruppe, "'", "''") & "' "
        Try
            SQLCmd = SysVar.DBCon.CreateCommand
            SQLCmd.CommandText = SQL
            SQLCmd.ExecuteNonQuery()
        Catch Ex As Exception
            RaiseEvent OnLog("ks001.T906Delete", "ErrLog", Now.ToString & "  --  Fehler bei Löschen von T906_GruppeKst Nr>" & AGruppe & "  " & SQL & " MSG:" & Ex.Message)

            T906Delete = False
        End Try
        If SQLCmd IsNot Nothing Then SQLCmd.Dispose()

    End Function

    ''' <summary>
    ''' Returns the T907 row whose T907_NR equals ASchleuse, or Nothing. The table and DataSet are
    ''' disposed before returning, and the returned row still belongs to that table.
    ''' </summary>
    Public Shared Function T907Get(ByRef ASchleuse As String) As DataRow
        T907Get = Nothing
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable
        Dim SQL As String = ""

        SQL = "Select * from T907_Schleuse where "
        SQL = SQL & "T907_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        SQL = SQL + "T907_NR = '" & Replace(ASchleuse, "'", "''") & "' "
        If GetSqlRef("T907_Schleuse", SQL, Ds, Da, Nothing) Then
            Dt = Ds.Tables("T907_Schleuse")
            If Dt IsNot Nothing Then
                If Dt.Rows.Count > 0 Then
                    T907Get = Dt.Rows(0)
                End If
                Dt.Dispose()
            End If
            Ds.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Returns all T907 rows of the company ordered by T907_Nr, or Nothing when there are none.
    ''' </summary>
    Public Shared Function T907GetAll() As DataTable
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable = Nothing
        Dim SQL As String = ""

        SQL = "Select * from T907_Schleuse where "
        SQL = SQL & "T907_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        SQL = SQL & " order by T907_Nr "
        If GetSqlRef("T907_Schleuse", SQL, Ds, Da, Nothing) Then
            If Ds IsNot Nothing Then
                Dt = Ds.Tables("T907_Schleuse")
                If Dt.Rows.Count = 0 Then
                    Dt.Dispose()
                    Dt = Nothing
                End If
            End If
        End If
        Return Dt
    End Function

    ''' <summary>
    ''' Returns T907_Spalte of the given T907 entry, converted implicitly to Integer, or 0 when no
    ''' row matches.
    ''' </summary>
    Public Shared Function T907_GetColumn(ByVal ASchleuseNr As String) As Integer
        T907_GetColumn = 0
        Dim SQL As String
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable = Nothing
        Dim DR As DataRow
        SQL = "Select T907_Spalte from T907_Schleuse"
        SQL = SQL & " where "
        SQL = SQL & " T907_FirmaNr ='" & SystemConfig.G_Comp.Nr & "'"
        SQL = SQL & " and T907_Nr = '" & Replace(ASchleuseNr, "'", "''") & "'"
        Ds = ContentFormatter.GetDataSql("T907_Schleuse", SQL, Da, Nothing, "", Nothing)
        If Ds IsNot Nothing Then
            Dt = Ds.Tables("T907_Schleuse")
            If Dt.Rows.Count > 0 Then
                DR = Dt.Rows(0)
                T907_GetColumn = DR("T907_Spalte")
            End If
        End If
    End Function

    ''' <summary>
    ''' True only if a T908 row exists that matches both the number and the group for the current
    ''' company, and False otherwise.
    ''' </summary>
    Public Shared Function T908CheckGruppe(ByVal AT908Nr As String, ByVal AT908_Gruppe As String) As Boolean
        T908CheckGruppe = False
        Dim SQL As String
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable = Nothing

        SQL = " Select T908_Nr,T908_Gruppe from T908_GruppePlatz "
        SQL = SQL & " where T908_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        SQL = SQL & " and T908_Nr = '" & Replace(AT908Nr, "'", "''") & "' "
        SQL = SQL & " and T908_Gruppe = '" & Replace(AT908_Gruppe, "'", "''") & "'"
        Ds = ContentFormatter.GetDataSql("T908_GruppePlatz", SQL, Da, Nothing, "", Nothing)
        If Ds IsNot Nothing Then
            Dt = Ds.Tables("T908_GruppePlatz")
            If Dt IsNot Nothing Then
                If Dt.Rows.Count > 0 Then
                    T908CheckGruppe = True
                End If
                Dt.Dispose()
            End If
            Ds.Dispose()
        End If
        Ds = Nothing
        Dt = Nothing
    End Function

    ''' <summary>
    ''' Looks up a T910 row by its numeric t910_nr. P_NR is inserted unquoted because it is a Long.
    ''' On success the row is placed in Adr and True is returned. Otherwise Adr is left as the
    ''' caller passed it and False is returned.
    ''' </summary>
    Public Shared Function T910Read(ByVal P_NR As Long, ByRef Adr As DataRow) As Boolean
        T910Read = False
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable = Nothing

        Ds = ContentFormatter.GetDataSql("T910_Personalliste", "Select * from T910_Personalliste where t910_nr =" & P_NR.ToString & " and T910_firmaNR='" & SystemConfig.G_Comp.Nr & "'", Da, Nothing, "", Nothing)
        If Ds IsNot Nothing Then
            Dt = Ds.Tables("T910_Personalliste")
            If Dt IsNot Nothing Then
                If Dt.Rows.Count > 0 Then
                    Adr = Dt.Rows(0)
                    T910Read = True
                End If
            End If
        End If
        If Dt IsNot Nothing Then Dt.Dispose()
        If Ds IsNot Nothing Then Ds.Dispose()
        ' Da is late-bound, so dispose is resolved at run time on whatever adapter GetDataSql
        ' returned.
        If Da IsNot Nothing Then Da.dispose()

    End Function

    ''' <summary>
    ''' A change-detection export like T904Export, but it reads the table-valued function
    ''' KSMaster.dbo.kstf_T910T912 for the company. It returns Nothing when ADate is later than the
    ''' newest T910_Aenderung.
    ''' </summary>
    Public Shared Function T910Export(ADate As Date) As DataTable
        Dim Dt As DataTable = Nothing
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim DR As DataRow = Nothing
        Dim SQL As String = ""

        SQL = "Select * from KSMaster.dbo.kstf_T910T912('" & SystemConfig.G_Comp.Nr & "')"
        SQL = SQL & " order by T910_Aenderung desc"
        Ds = ContentFormatter.GetDataSql("T910_Personalliste", SQL, Da, Nothing, "", Nothing)
        If Ds IsNot Nothing Then
            Dt = Ds.Tables("T910_Personalliste")
            If Dt IsNot Nothing Then
                If Dt.Rows.Count > 0 Then
                    DR = Dt.Rows(0)
                    If ADate > DR("T910_Aenderung") Then
                        Dt = Nothing
                    End If
                End If
            End If
        End If
        If Ds IsNot Nothing Then Ds.Dispose()
        If Da IsNot Nothing Then Da.dispose()
        Return Dt
    End Function

    ''' <summary>
    ''' A change-detection export over T912_PersCard. The table is returned unless ADate is later
    ''' than the newest T912_Aenderung.
    ''' </summary>
    Public Shared Function T912Export(ADate As Date) As DataTable
        Dim Dt As DataTable = Nothing
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim DR As DataRow = Nothing
        Dim SQL As String = ""

        SQL = "Select * "
        SQL = SQL & " from T912_PersCard"
        SQL = SQL & " where T912_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        SQL = SQL & " order by T912_Aenderung desc"
        Ds = ContentFormatter.GetDataSql("T912_PersCard", SQL, Da, Nothing, "", Nothing)
        If Ds IsNot Nothing Then
            Dt = Ds.Tables("T912_PersCard")
            If Dt IsNot Nothing Then
                If Dt.Rows.Count > 0 Then
                    DR = Dt.Rows(0)
                    If ADate > DR("T912_Aenderung") Then
                        Dt = Nothing
                    End If
                End If
            End If
        End If
        If Ds IsNot Nothing Then Ds.Dispose()
        If Da IsNot Nothing Then Da.dispose()
        Return Dt
    End Function

    ''' <summary>
    ''' Returns T912_PersNr for the card number ACardNr, or 0 when no card row exists. T912_Nr is
    ''' compared as an unquoted number.
    ''' </summary>
    Public Shared Function T912GetPersNr(ByVal ACardNr As Long) As Long
        T912GetPersNr = 0
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable = Nothing
        Dim DR As DataRow = Nothing

        Dim SQL As String
        SQL = "Select * from T912_PersCard"
        SQL = SQL & " where T912_FirmaNr='" & SystemConfig.G_Comp.Nr & "' "
        SQL = SQL & " and T912_Nr = " & ACardNr.ToString
        Ds = ContentFormatter.GetDataSql("T912_PersCard", SQL, Da, Nothing, "", Nothing)
        If Ds IsNot Nothing Then
            Dt = Ds.Tables("T912_PersCard")
            If Dt IsNot Nothing Then
                If Dt.Rows.Count > 0 Then
                    DR = Dt.Rows(0)
                    T912GetPersNr = DR("T912_PersNr")
                End If
                Dt.Dispose()
            End If
            Ds.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Rounds ATime to a time from T919_Runden for the given sequence and record-type pair. "AUF"
    ''' takes the earliest stored time at or after ATime, and "AB" takes the latest at or before it.
    ''' The found time is put on ATime's date. Any other direction, or no matching row, returns the
    ''' initial value #12:00:00 AM#.
    ''' </summary>
    Public Shared Function T919Round(ByVal ASFolge As Integer, ByVal ASa As String, ByVal ASaNext As String, ByVal ATime As Date, ByVal ARoundDir As String) As Date
        T919Round = #12:00:00 AM#
        Dim SQL As String

        Dim SQLTime As String
        Dim SQLDate As String
        Dim Da As Object = Nothing
        Dim Ds As DataSet
        Dim Dt As DataTable
        Dim DR As DataRow
        Dim VZ As String
        Dim SQLOrderDir As String

        ' ATime is rendered twice: once as a time, with the helper's format 16, for the
        ' comparison, and once as a date, with format 5, for building the result.
        SQLTime = DaltetecHelper.GetDate(16, ATime, SysVar.G_SepDate, SysVar.G_SepTime, True)
        SQLDate = DaltetecHelper.GetDate(5, ATime, SysVar.G_SepDate, SysVar.G_SepTime, False)

        Select Case ARoundDir
            Case "AUF"
                VZ = ">="
                SQLOrderDir = "ASC"
            Case "AB"
                VZ = "<="
                SQLOrderDir = "DESC"
            ' Exits before any query, so an unknown direction yields the default midnight value.
            Case Else
                Exit Function
        End Select

        SQL = "Select * from T919_Runden"
        SQL = SQL & " where "
        SQL = SQL & "T919_FirmaNr='" & SystemConfig.G_Comp.Nr & "'"
        SQL = SQL & " and T919_SFolge=" & ASFolge.ToString
        SQL = SQL & " and T919_Satzart = '" & Replace(ASa, "'", "''") & "'"
        SQL = SQL & " and T919_SatzartNext = '" & Replace(ASaNext, "'", "''") & "'"
        SQL = SQL & " and T919_Time " & VZ & "'" & SQLTime & "'"
        ' With ascending order for "AUF" and descending for "AB", row 0 is the nearest stored time
        ' on the requested side. Example: stored times 07:45 and 08:00 with ATime 07:52 give 08:00
        ' for "AUF" and 07:45 for "AB".
        SQL = SQL & " order by T919_SFolge,T919_Satzart,T919_Time " & SQLOrderDir
        Ds = ContentFormatter.GetDataSql("T919_Runden", SQL, Da, Nothing, "", Nothing)
        If Ds IsNot Nothing Then
            Dt = Ds.Tables("T919_Runden")
            If Dt IsNot Nothing Then
                If Dt.Rows.Count > 0 Then
                    DR = Dt.Rows(0)
                    ' Rechecks sequence and record type on the chosen row. T919_SatzartNext is
                    ' filtered only in the WHERE clause.
                    If DR("T919_SFolge") = ASFolge And DR("T919_Satzart") = ASa Then
                        ' The date text, a space and the stored time are concatenated, then
                        ' converted to Date implicitly under Option Strict Off.
                        T919Round = SQLDate + " " + DR("T919_Time")
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the T920 header row whose T920_Nr equals AZM for the current company, or Nothing
    ''' when it is not found.
    ''' </summary>
    Public Shared Function T920Read(ByRef AZM As String) As DataRow
        T920Read = Nothing
        Dim SQL As String
        Dim Da As Object = Nothing
        Dim Ds As DataSet = Nothing
        Dim Dt As DataTable = Nothing
        Dim DR As DataRow = Nothing

        SQL = "Select * from T920_Zeitmodell_Kopf where "
        SQL = SQL & " T920_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        SQL = SQL & " T920_Nr = '" & Replace(AZM, "'", "''") & "'"
        Ds = ContentFormatter.GetDataSql("T920_Zeitmodell_Kopf", SQL, Da, Nothing, "", Nothing)
        If Ds IsNot Nothing Then
            Dt = Ds.Tables("T920_Zeitmodell_Kopf")
            If Dt IsNot Nothing Then
                If Dt.Rows.Count > 0 Then
                    T920Read = Dt.Rows(0)
                End If
            End If
        End If

    End Function

End Class
