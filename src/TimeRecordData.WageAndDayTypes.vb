' Reads and updates company-scoped lookup rows with SQL built from strings, and every query
' filters on SystemConfig.G_Comp.Nr. Reads go through ContentFormatter.GetDataSql or GetSqlRef and
' return the first matching DataRow, a filled WageTypeRecord, a Collection of SpecialTimeRule, a
' count or a flag. Writes run one UPDATE, either on a command created from SysVar.DBCon or through
' ContentFormatter.SQLDirect. Wage-type lookups chain: T915FindLohnart and T928KstZulageLA each
' resolve a key and then delegate to T914Get. T918Get prefers per-person day rows and falls back
' to dated rows by number, and the self-created update commands report failures through the shared
' OnLog event instead of throwing.
Partial Public Class TimeRecordData


    ''' <summary>
    ''' Shared event, so one handler subscription receives failures from every caller; each raise
    ''' site passes a method label, the log name "IztErrLog" and a message that ends with the
    ''' failing SQL text.
    ''' </summary>
    Public Shared Event OnLog As OnLogEventHandler

    ''' <summary>
    ''' Returns the first matching S998_ConfigTerm row, which carries only S998_ConfXML and
    ''' S998_Aenderung, or Nothing when the DataSet is Nothing or no row matches. Single quotes in
    ''' ATerminal are doubled so that a quote in the name stays inside the SQL literal.
    ''' </summary>
    Public Shared Function S998Read(ByRef ATerminal As String) As DataRow
        S998Read = Nothing
        Dim da As Object = Nothing
        Dim ds As DataSet
        Dim dt As DataTable
        Dim sql As String

        sql = "Select S998_ConfXML,S998_Aenderung from S998_ConfigTerm"
        sql = sql & " where S998_FirmaNr ='" & SystemConfig.G_Comp.Nr & "' "
        sql = sql & " and S998_Nr = '" & Replace(ATerminal, "'", "''") & "' "

        ds = ContentFormatter.GetDataSql("S998_ConfigTerm", sql, da, Nothing, "", Nothing)

        If Not (ds Is Nothing) Then
            dt = ds.Tables("S998_ConfigTerm")
            If (dt.Rows.Count > 0) Then
                S998Read = dt.Rows(0)
            End If
            dt.Dispose()
            ds.Dispose()
        End If


    End Function

    ''' <summary>
    ''' Writes the terminal version and the current timestamp to X998_ConfigTerm and returns a
    ''' Boolean boxed as Object. The result is True whenever ExecuteNonQuery does not throw,
    ''' including when no row matches, because the affected-row count is not checked.
    ''' </summary>
    Public Shared Function S998UpdateTerm(ATermName As String, AVersion As String) As Object
        Dim ret As Boolean

        ret = True

        Dim sql As String
        Dim sqlcmd As IDbCommand = Nothing
        Dim MyValue As String

        ' Formatted with format code 3 and the system date and time separators, the same code that
        ' the T939 update methods use for their timestamps.
        MyValue = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sql = "update X998_ConfigTerm"
        sql = sql & " Set X998_TermVersion = '" & Replace(AVersion, "'", "''") & "'"
        sql = sql & " ,X998_LastStart = '" & MyValue & "'"
        sql = sql & " where "
        sql = sql & " X998_FirmaNR = '" & SystemConfig.G_Comp.Nr & "' "
        sql = sql & " and X998_Nr = '" & Replace(ATermName, "'", "''") & "'"

        Try
            sqlcmd = SysVar.DBCon.CreateCommand
            sqlcmd.CommandText = sql
            sqlcmd.ExecuteNonQuery()
        Catch ex As Exception

            ' The log text holds the terminal name, the time, the exception message and the full
            ' SQL, so a failed statement can be rerun by hand.
            RaiseEvent OnLog("ks001.S998UpdateTerm", "IztErrLog", Now.ToString & "  --  Fehler bei Update ks001.S998UpdateTerm = >" & ATermName & "< Tag >" & Now.ToString & "<" + vbCrLf + ex.Message + vbCrLf + sql)
            ret = False
        End Try

        ' Runs after both success and failure; the Nothing check covers the case where
        ' CreateCommand itself threw and no command exists.
        If sqlcmd IsNot Nothing Then sqlcmd.Dispose()

        S998UpdateTerm = ret
    End Function

    ''' <summary>
    ''' Maps the first T914_Lohnarten row for the key onto a new WageTypeRecord, or returns Nothing
    ''' when the DataSet or table is missing or no row matches. Column values are copied unchanged
    ''' into the record's properties.
    ''' </summary>
    Public Shared Function T914Get(ByRef ALohnart As String) As WageTypeRecord
        T914Get = Nothing
        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing
        Dim sql As String

        sql = "Select * from T914_Lohnarten where "
        sql = sql & " T914_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        sql = sql & " T914_Nr = '" & Replace(ALohnart, "'", "''") & "'"

        ds = ContentFormatter.GetDataSql("T914_Lohnarten", sql, da, Nothing, "", Nothing)
        If Not (ds Is Nothing) Then
            dt = ds.Tables("T914_Lohnarten")
            If Not (dt Is Nothing) Then
                If (dt.Rows.Count > 0) Then
                    dr = dt.Rows(0)
                    T914Get = New WageTypeRecord()
                    T914Get.Lohnart = dr("T914_Nr")
                    T914Get.LAKonto = dr("T914_LAKonto")
                    T914Get.Bez = dr("T914_Bez")
                    T914Get.Einheit = dr("T914_Einheit")
                    T914Get.Sort = dr("T914_Sort")
                    T914Get.Funktion = dr("T914_funktion")
                    T914Get.Par1 = dr("T914_Param1")
                    T914Get.Par2 = dr("T914_Param2")
                    T914Get.Par3 = dr("T914_Param3")
                    T914Get.Par4 = dr("T914_Param4")
                    T914Get.Par5 = dr("T914_Param5")
                    T914Get.Datev = dr("T914_NrDatev")
                    T914Get.Verrechnung = dr("T914_Verrechnung")
                    T914Get.Vorzeichen = dr("T914_Vorzeichen")
                    ' Sollzeit does not come from the table; every record built here starts with
                    ' 0, and callers must set it themselves.
                    T914Get.Sollzeit = 0
                End If
            End If
        End If


    End Function

    ''' <summary>
    ''' Resolves a wage-type key from T915_LAErmittlung by AZeitart and AArg, falls back to ALaZa,
    ''' then loads the record through T914Get. This never returns Nothing: for example, with no T915
    ''' row, ALaZa "100" and no T914 row "100", the result is a new record whose Lohnart is AZeitart
    ''' and whose other fields are defaults.
    ''' </summary>
    Public Shared Function T915FindLohnart(ByRef AZeitart As String, ByRef AArg As String, Optional ByRef ALaZa As String = "") As WageTypeRecord
        T915FindLohnart = Nothing
        Dim LA As String = ""
        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing
        Dim sql As String

        sql = "Select * from T915_LAErmittlung where "
        sql = sql & " T915_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        sql = sql & " T915_Zeitart = '" & Replace(AZeitart, "'", "''") & "'"
        sql = sql & " and T915_Arg = '" & Replace(AArg, "'", "''") & "'"

        ds = ContentFormatter.GetDataSql("T915_LAErmittlung", sql, da, Nothing, "", Nothing)
        If Not (ds Is Nothing) Then
            dt = ds.Tables("T915_LAErmittlung")
            If Not (dt Is Nothing) Then
                If (dt.Rows.Count > 0) Then
                    dr = dt.Rows(0)
                    LA = dr("T915_Lohnart")
                End If
            End If
        End If

        ' Also covers a T915 row whose T915_Lohnart is an empty string, which is handled the same
        ' as no row.
        If LA.Length = 0 Then
            LA = ALaZa
        End If

        T915FindLohnart = T914Get(LA)
        If T915FindLohnart Is Nothing Then
            T915FindLohnart = New WageTypeRecord()
            T915FindLohnart.Lohnart = AZeitart
        End If

    End Function

    ''' <summary>
    ''' Returns the T917_Tagestyp row with the latest T917_GueltigAb for the day type. No date
    ''' filter is applied, so a row valid from a future date wins over older ones. The result is
    ''' Nothing when nothing matches.
    ''' </summary>
    Public Shared Function T917Get(ByRef ATagesTyp As String) As DataRow
        T917Get = Nothing
        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing
        Dim sql As String

        sql = "Select * from T917_Tagestyp where "
        sql = sql & " T917_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sql = sql & " and T917_NR = '" & Replace(ATagesTyp, "'", "''") & "'"

        sql = sql & " order by T917_GueltigAb DESC "

        ds = ContentFormatter.GetDataSql("T917_Tagestyp", sql, da, Nothing, "", Nothing)
        If Not (ds Is Nothing) Then
            dt = ds.Tables("T917_Tagestyp")
            If Not (dt Is Nothing) Then
                If (dt.Rows.Count > 0) Then
                    dr = dt.Rows(0)
                    T917Get = dr
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Person-and-date entries from T944 take priority. Only when T944GetTypen yields Nothing,
    ''' because there are no rows or the query failed, are the dated T918 entries for ANr used.
    ''' T918GetTypen always returns a Collection, so this never returns Nothing.
    ''' </summary>
    Public Shared Function T918Get(ANr As String, AGueltigAb As Date, APersNr As Long) As Collection
        T918Get = Nothing

        'T944_Tagestypen
        T918Get = T944GetTypen(APersNr, AGueltigAb)

        If T918Get Is Nothing Then
            T918Get = T918GetTypen(ANr, AGueltigAb, APersNr)
        End If

    End Function
    ''' <summary>
    ''' Builds SpecialTimeRule objects for one person on one exact date, ordered by T944_LfdNr, and
    ''' stamps each with ADay as GueltigAb. The Collection is created only when at least one row
    ''' exists, so zero rows or a failed query returns Nothing, which is the signal T918Get uses to
    ''' fall back.
    ''' </summary>
    Private Shared Function T944GetTypen(APersNr As Long, ADay As Date) As Collection
        T944GetTypen = Nothing
        Dim col As Collection = Nothing
        Dim tmp As New SpecialTimeRule
        Dim dr As DataRow = Nothing
        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable
        Dim sql As String = ""
        Dim i As Integer
        Dim LastDate As Date = Nothing
        Dim DatumVon As String = ""
        Dim DatumBis As String = ""
        DatumVon = DaltetecHelper.GetDate(5, ADay, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sql = "Select * from T944_Tagestypen where "
        sql = sql & "T944_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        sql = sql & " and T944_NR = " & APersNr.ToString
        sql = sql & " and T944_Datum = '" & DatumVon & "'"
        sql = sql & " order by t944_lfdnr asc"

        ' The query reads T944_Tagestypen, but the DataSet table is named "T918_Tagestypen". The
        ' name passed here and the name read on the next line must stay identical, or Tables
        ' returns Nothing.
        If GetSqlRef("T918_Tagestypen", sql, ds, da, Nothing) Then
            dt = ds.Tables("T918_Tagestypen")
            If dt.Rows.Count > 0 Then
                col = New Collection
            End If

            For i = 0 To dt.Rows.Count - 1
                dr = dt.Rows(i)
                tmp = New SpecialTimeRule
                tmp.PersNr = APersNr
                tmp.GueltigAb = ADay
                tmp.LfdNr = dr("T944_LfdNr")
                tmp.Bez = dr("T944_Bez")
                tmp.Lohnart = dr("T944_Lohnart")
                tmp.KontoKn = dr("T944_KontoKn")
                tmp.IstZeitKn = dr("T944_IstZeitKn")
                tmp.Typ = dr("T944_Typ")
                ' A NULL UlKonto leaves the property at the SpecialTimeRule default instead of
                ' assigning DBNull.
                If Not dr("T944_UlKonto") Is DBNull.Value Then
                    tmp.UlKonto = dr("T944_UlKonto")
                End If
                tmp.DauerVon = dr("T944_DauerVon")
                tmp.DauerBis = dr("T944_DauerBis")
                If Not (dr("T944_ZeitVon") Is DBNull.Value) Then
                    ' A stored time of "00:00:00" is treated like NULL and leaves ZeitVon unset;
                    ' for example, 06:30:00 is copied and 00:00:00 is not. ZeitBis below follows
                    ' the same rule.
                    If Not (dr("T944_ZeitVon") = "00:00:00") Then
                        tmp.ZeitVon = dr("T944_ZeitVon")
                    End If
                End If
                If Not (dr("T944_ZeitBis") Is DBNull.Value) Then
                    If Not (dr("T944_ZeitBis") = "00:00:00") Then
                        tmp.ZeitBis = dr("T944_ZeitBis")
                    End If
                End If

                tmp.Genehmigung = dr("T944_Genehmigung")
                tmp.Aktiv = dr("T944_Aktiv")
                tmp.Anlage = dr("T944_Anlage")
                tmp.Aenderung = dr("T944_Aenderung")
                tmp.User = dr("T944_User")
                col.Add(tmp)
            Next

        End If
        T944GetTypen = col

    End Function

    ''' <summary>
    ''' Reads all T918 rows for ANr, newest GueltigAb first, and keeps only the rows of the single
    ''' newest GueltigAb that is not after AGueltigAb. For example, with groups valid from D3 &gt;
    ''' D2 &gt; D1 and AGueltigAb between D2 and D3, the D3 rows are skipped, the D2 rows are
    ''' collected in LfdNr order, and the first D1 row ends the loop. The result is an empty
    ''' Collection when nothing qualifies or the query fails.
    ''' </summary>
    Private Shared Function T918GetTypen(ANr As String, AGueltigAb As Date, APersNr As Long) As Collection
        T918GetTypen = Nothing
        Dim col As New Collection
        Dim tmp As New SpecialTimeRule
        Dim dr As DataRow = Nothing
        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable
        Dim sql As String = ""
        Dim i As Integer
        Dim LastDate As Date = Nothing
        Dim DatumVon As String = ""
        Dim DatumBis As String = ""

        sql = "Select * from T918_Tagestypen where "
        sql = sql & "T918_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        sql = sql & " and T918_NR = '" & Replace(ANr, "'", "''") & "'"
        sql = sql & " order by T918_GueltigAb DESC,t918_lfdnr asc"


        DatumVon = DaltetecHelper.GetDate(5, AGueltigAb, SysVar.G_SepDate, SysVar.G_SepTime, True)

        If GetSqlRef("T918_Tagestypen", sql, ds, da, Nothing) Then
            dt = ds.Tables("T918_Tagestypen")
            For i = 0 To dt.Rows.Count - 1
                dr = dt.Rows(i)
                If dr("T918_GueltigAb") <= AGueltigAb Then
                    ' LastDate starts at the Date default, so the first qualifying row pins the
                    ' validity date that all later rows must share.
                    If LastDate = Nothing Then
                        LastDate = dr("T918_GueltigAb")
                    End If
                    If LastDate = dr("T918_GueltigAb") Then
                        tmp = New SpecialTimeRule
                        tmp.PersNr = APersNr
                        tmp.Nr = dr("T918_Nr")
                        tmp.GueltigAb = dr("T918_GueltigAb")
                        tmp.LfdNr = dr("T918_LfdNr")
                        tmp.Bez = dr("T918_Bez")
                        tmp.Lohnart = dr("T918_Lohnart")
                        tmp.KontoKn = dr("T918_KontoKn")
                        tmp.IstZeitKn = dr("T918_IstZeitKn")
                        tmp.Typ = dr("T918_Typ")
                        If Not dr("T918_UlKonto") Is DBNull.Value Then
                            tmp.UlKonto = dr("T918_UlKonto")
                        End If
                        tmp.DauerVon = dr("T918_DauerVon")
                        tmp.DauerBis = dr("T918_DauerBis")
                        If Not (dr("T918_ZeitVon") Is DBNull.Value) Then
                            If Not (dr("T918_ZeitVon") = "00:00:00") Then
                                tmp.ZeitVon = dr("T918_ZeitVon")
                            End If
                        End If
                        If Not (dr("T918_ZeitBis") Is DBNull.Value) Then
                            If Not (dr("T918_ZeitBis") = "00:00:00") Then
                                tmp.ZeitBis = dr("T918_ZeitBis")
                            End If
                        End If

                        tmp.Genehmigung = dr("T918_Genehmigung")
                        col.Add(tmp)
                    Else
                        ' Depends on the DESC ordering: once a qualifying row carries a different
                        ' date, every remaining row is older and belongs to a superseded group.
                        Exit For
                    End If
                End If
            Next

        End If
        T918GetTypen = col

    End Function

    ''' <summary>
    ''' Looks up the T928_LA key for the person, AKst and AZeitart, then loads it through T914Get.
    ''' Unlike T915FindLohnart, no fallback record is built, so the result is Nothing whenever
    ''' T914Get finds no row for the key.
    ''' </summary>
    Public Shared Function T928KstZulageLA(APersNr As Long, AKst As String, AZeitart As String) As WageTypeRecord
        T928KstZulageLA = Nothing
        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing
        Dim sql As String
        Dim LA As String = ""


        sql = "Select * from T928_KstZulagen where "
        sql = sql & " T928_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        sql = sql & " and T928_PersNr = " & APersNr.ToString
        sql = sql & " and T928_Kst = '" & Replace(AKst, "'", "''") & "'"
        sql = sql & " and T928_Zeitart = '" & Replace(AZeitart, "'", "''") & "'"


        ds = ContentFormatter.GetDataSql("T928_KstZulagen", sql, da, Nothing, "", Nothing)
        If Not (ds Is Nothing) Then
            dt = ds.Tables("T928_KstZulagen")
            If Not (dt Is Nothing) Then
                If (dt.Rows.Count > 0) Then
                    dr = dt.Rows(0)
                    LA = dr("T928_LA")
                End If
            End If
        End If

        ' With no T928 row, LA is still empty and is passed to T914Get unchanged.
        T928KstZulageLA = T914Get(LA)

    End Function

    ''' <summary>
    ''' Returns the T930_PraStamGauss row for group AKst with the newest T930_AbDat on or before
    ''' AAbDatum. For example, with AbDat values D1 &lt; D2 &lt; D3 and AAbDatum between D2 and D3,
    ''' the D2 row is returned. The result is Nothing when no row starts on or before that date.
    ''' </summary>
    Public Shared Function T930Read(AKst As String, AAbDatum As Date) As DataRow
        T930Read = Nothing
        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing
        Dim sql As String
        Dim DatumVon As String = ""

        'T930_PrastamGauss
        DatumVon = DaltetecHelper.GetDate(5, AAbDatum, SysVar.G_SepDate, SysVar.G_SepTime, True)
        sql = "SELECT * FROM T930_PraStamGauss "
        sql = sql & " WHERE (((T930_FirmaNr) = '" & SystemConfig.G_Comp.Nr & "') "
        sql = sql & " And ((T930_GRNR) = '" & Replace(AKst, "'", "''") & "') "
        sql = sql & " And ((T930_AbDat) <= '" & DatumVon & "')) "
        sql = sql & " ORDER BY T930_AbDat DESC"

        ds = ContentFormatter.GetDataSql("T930_PraStamGauss", sql, da, Nothing, "", Nothing)
        If Not (ds Is Nothing) Then
            dt = ds.Tables("T930_PraStamGauss")
            If Not (dt Is Nothing) Then
                If (dt.Rows.Count > 0) Then
                    dr = dt.Rows(0)
                    T930Read = dr
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns True when at least one T939_PauseDyn row exists for the person on that date.
    ''' DISTINCT reduces the result to at most one row. A failed query yields False, the same as no
    ''' rows.
    ''' </summary>
    Public Shared Function T939CheckBuchung(ByRef APersNr As Long, ByRef ADate As Date) As Boolean
        T939CheckBuchung = False

        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing
        Dim sql As String
        Dim DatVon As String

        DatVon = DaltetecHelper.GetDate(5, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sql = "Select distinct T939_PersNr from T939_PauseDyn where "
        sql = sql & " T939_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sql = sql & " and T939_PersNr = " & APersNr.ToString
        sql = sql & " and T939_Datum = '" & DatVon & "' "

        ds = ContentFormatter.GetDataSql("T939_PauseDyn", sql, da, Nothing, "", Nothing)
        If Not (ds Is Nothing) Then
            dt = ds.Tables("T939_PauseDyn")

            If Not (dt Is Nothing) Then
                If (dt.Rows.Count > 0) Then
                    T939CheckBuchung = True
                End If
            End If
        End If
    End Function


    ''' <summary>
    ''' Returns True when the chosen calendar has any row for ANr within calendar year AYear, and
    ''' returns False for ANr 0 without querying. Column names are built as the first four
    ''' characters of ATableView plus a suffix, so ATableView must begin with the column prefix of
    ''' the table that is selected.
    ''' </summary>
    Public Shared Function T940_CheckKalender(ByRef ATableView As String, ByRef ANr As Long, ByRef AYear As String) As Boolean
        Dim sql As String = ""
        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow
        Dim datvon, datbis, ft, bas, tbl As String

        Dim ReturnValue As Boolean = False

        If ANr = 0 Then
            Return False
        End If

        ' Both bounds are used inclusively below, so the range spans the whole year AYear.
        datvon = DaltetecHelper.SetDate("01", "01", AYear, SysVar.G_SepDate, SysVar.G_SepTime, True)
        datbis = DaltetecHelper.SetDate("31", "12", AYear, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ft = Mid(ATableView, 1, 4).ToUpper
        ' The prefix is upper-cased before comparison, so "t940…" also selects T940_Kalender; any
        ' other prefix selects T942_BasKal.
        If ft = "T940" Then
            bas = "T940_Kalender"
            tbl = "T940_Kalender"
        Else
            bas = "T942_BasKal"
            tbl = "T942_BasKal"
        End If

        sql = ""
        sql = "Select count(*) as xret from " & bas & " where "
        sql = sql & ft & "_FirmaNR = '" & SystemConfig.G_Comp.Nr & "' AND "
        sql = sql & ft & "_Nr = " & ANr.ToString & " and "
        sql = sql & ft & "_Datum >= '" & datvon & "' and "
        sql = sql & ft & "_Datum <= '" & datbis & "'"

        ds = ContentFormatter.GetDataSql(tbl, sql, da, Nothing, "", Nothing)
        If ds Is Nothing Then
            ReturnValue = False
        Else
            dt = ds.Tables(tbl)
            If dt.Rows.Count > 0 Then
                dr = dt.Rows(0)
                ' COUNT(*) always yields one row, so the result depends only on whether xret is
                ' above zero.
                If dr("xret") > 0 Then
                    ReturnValue = True
                End If
            End If
        End If

        T940_CheckKalender = ReturnValue

    End Function

    ''' <summary>
    ''' erg: Anzahl der Arbeitstage
    ''' </summary>
    ''' <param name="APersNr">Personalnummer</param>
    ''' <param name="AVon">Datum von</param>
    ''' <param name="ABis">Datum bis</param>
    Public Shared Function T940GetAT(ByRef APersNr As Long, ByRef AVon As Date, ByRef ABis As Date) As Integer
        T940GetAT = 0
        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing
        Dim sql As String

        Dim zaArbeit As String
        Dim anfvon As String
        Dim anfBis As String
        Dim cntAT As Integer = 0

        ' Only calendar rows whose T940_Zeitart equals this configured value are counted.
        zaArbeit = T900GetValue("ZeitartArbeit")

        ' Both ends are formatted with the same code and compared inclusively, so AVon and ABis
        ' themselves count when they qualify.
        anfvon = DaltetecHelper.GetDate(5, AVon, SysVar.G_SepDate, SysVar.G_SepTime, True)
        anfBis = DaltetecHelper.GetDate(5, ABis, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sql = "Select Count(T940_FeiertagID) as CNTAT from T940_Kalender where "
        sql = sql & " T940_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sql = sql & " and T940_Nr = " & APersNr.ToString
        sql = sql & " and T940_Datum >= '" & anfvon & "'"
        sql = sql & " and T940_Datum <= '" & anfBis & "'"

        sql = sql & " and T940_Zeitart = '" & zaArbeit & "' "

        ' Rows with T940_TagKn of 6 or more are excluded from the count.
        sql = sql & " and T940_TagKn < 6"

        ds = ContentFormatter.GetDataSql("T940_Kalender", sql, da, Nothing, "", Nothing)
        If Not (ds Is Nothing) Then
            dt = ds.Tables("T940_Kalender")
            If Not (dt Is Nothing) Then
                If (dt.Rows.Count > 0) Then
                    dr = dt.Rows(0)
                    cntAT = dr("CNTAT")
                End If
            End If
        End If
        ' Stays 0 when the query fails or no row is returned, which is indistinguishable from a
        ' period with no counted days.
        T940GetAT = cntAT

    End Function

    ''' <summary>
    ''' Clears T939_Anfang and T939_Ende and sets T939_Dauer to 0 on the person's rows for the date,
    ''' matched by T939_Datum. Rows whose T939_AE is 'MN' keep their values. T939UpdateGrid in this
    ''' class writes T939_AE. The SQL runs through ContentFormatter.SQLDirect with the caller's
    ''' ASqlCmd, so the caller decides which command or connection is used.
    ''' </summary>
    Public Shared Sub T939PrepareDay(ADate As Date, APersNr As Long, ByRef ASqlCmd As Object)
        Dim ret As Boolean = True
        Dim sql As String
        Dim MyValue As String = ""

        MyValue = DaltetecHelper.GetDate(3, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sql = "Update T939_PauseDyn"
        sql = sql & " set T939_Anfang = NULL, T939_Ende = NULL, T939_Dauer=0"
        sql = sql & " where "
        sql = sql & " T939_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sql = sql & " and T939_Datum = '" & MyValue & "'"
        sql = sql & " and T939_PersNr = " & APersNr.ToString
        sql = sql & " and T939_AE <> 'MN'"

        ContentFormatter.SQLDirect(sql, "T939PrepareDay", ASqlCmd, "", False)

    End Sub

    ''' <summary>
    ''' Writes start, end and duration to the row matched by T939_DatumTS and the person, while
    ''' T939PrepareDay matches on T939_Datum. Failures are only logged through OnLog; nothing
    ''' reports them to the caller.
    ''' </summary>
    Public Shared Sub T939UpdateAnfEnd(APersNr As Long, ADatumTS As Date, AAnfang As Date, AEnde As Date, ADauer As Double)
        Dim ret As Boolean = True
        Dim sql As String
        Dim sqlcmd As IDbCommand = Nothing
        Dim MyValue As String = ""
        MyValue = DaltetecHelper.GetDate(3, ADatumTS, SysVar.G_SepDate, SysVar.G_SepTime, True)
        Dim Beginn As String = DaltetecHelper.GetDate(3, AAnfang, SysVar.G_SepDate, SysVar.G_SepTime, True)
        Dim Ende As String = DaltetecHelper.GetDate(3, AEnde, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sql = "Update T939_PauseDyn"
        sql = sql & " set T939_Anfang = '" & Beginn & "', T939_Ende = '" & Ende & "'"
        ' Double.ToString follows the current culture, so a decimal comma is replaced to make a
        ' valid SQL number; for example, 0,75 becomes 0.75.
        sql = sql & ", T939_Dauer = " & Replace(ADauer.ToString, ",", ".")
        sql = sql & " where "
        sql = sql & " T939_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sql = sql & " and T939_DatumTS = '" & MyValue & "'"
        sql = sql & " and T939_PersNr = " & APersNr.ToString


        Try
            sqlcmd = SysVar.DBCon.CreateCommand
            sqlcmd.CommandText = sql
            sqlcmd.ExecuteNonQuery()
        Catch ex As Exception

            RaiseEvent OnLog("ks001.T939UpdateAnfEnd", "IztErrLog", Now.ToString & "  --  Fehler bei ks001.T939UpdateAnfEnd  Nr>" & APersNr.ToString & " Tag: " & MyValue & "  " & sql)
            ret = False
        End Try

        If sqlcmd IsNot Nothing Then sqlcmd.Dispose()

    End Sub

    ''' <summary>
    ''' Writes the grid-edited duration, active flag, part, remark and AE code, and stamps the
    ''' current user and the change time. The row is matched by T939_DatumTS and the person, and
    ''' failures are logged through OnLog only.
    ''' </summary>
    Public Shared Sub T939UpdateGrid(APersNr As Long, ADatumTS As Date, ADauer As Integer, AAktiv As Boolean, APart As Integer, ABem As String, AAE As String)
        Dim ret As Boolean = True
        Dim sql As String
        Dim sqlcmd As IDbCommand = Nothing
        Dim MyValue As String = ""
        MyValue = DaltetecHelper.GetDate(3, ADatumTS, SysVar.G_SepDate, SysVar.G_SepTime, True)
        Dim DatumAe As String = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)
        Dim bAktiv As Integer = 0
        ' The Boolean is written as 1 or 0 because it is concatenated into the SQL text as a
        ' number.
        If AAktiv Then
            bAktiv = 1
        End If

        sql = "Update T939_PauseDyn"
        ' ADauer is an Integer, so unlike T939UpdateAnfEnd, no decimal-separator replacement is
        ' needed here.
        sql = sql & " set T939_Dauer = " & ADauer.ToString
        sql = sql & ", T939_Aktiv = " & bAktiv.ToString
        sql = sql & ", T939_Part = " & APart.ToString
        sql = sql & ", T939_Bem = '" & Replace(ABem, "'", "''") & "'"
        sql = sql & ", T939_AE = '" & Replace(AAE, "'", "''") & "'"
        sql = sql & ", T939_User = '" & SystemConfig.G_User.UserId & "'"
        sql = sql & ", T939_Aenderung = '" & DatumAe & "'"
        sql = sql & " where "
        sql = sql & " T939_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sql = sql & " and T939_DatumTS = '" & MyValue & "'"
        sql = sql & " and T939_PersNr = " & APersNr.ToString


        Try
            sqlcmd = SysVar.DBCon.CreateCommand
            sqlcmd.CommandText = sql
            sqlcmd.ExecuteNonQuery()
        Catch ex As Exception

            RaiseEvent OnLog("ks001.T939UpdateGrid", "IztErrLog", Now.ToString & "  --  Fehler bei ks001.T939UpdateGrid  Nr>" & APersNr.ToString & " Tag: " & MyValue & "  " & sql)
            ret = False
        End Try

        If sqlcmd IsNot Nothing Then sqlcmd.Dispose()

    End Sub

End Class
