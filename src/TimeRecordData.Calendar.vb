' Shared data-access helpers for calendar-related tables: the per-person day calendar (T940), the
' basis calendar and its header (T942, T941), planning periods (T943), the flexitime account
' (T945) and dynamic pauses merged with bookings (T939, T951). Nearly every method turns its dates
' into the same string day key with DaltetecHelper.GetDate, builds SQL filtered on
' SystemConfig.G_Comp.Nr, runs it through ContentFormatter.GetDataSql or GetSqlRef, and returns a
' row, a table, a count or a sum. T943Get chains T943_Read and T943Insert to create a missing
' period on demand, and T939SetDay hands each derived pause interval to T939UpdateAnfEnd. Failures
' in T939SetDay, T940PruefStatusFehler and T940WritePruefStatus are reported through the shared
' OnErrorMsg event.
Imports Advantage.Data.Provider
Imports System.Data.SqlClient
Imports System.Math



Partial Public Class TimeRecordData


    ''' <summary>
    ''' Shared event, so every handler attached here receives errors from all callers; it is raised
    ''' with the method name, the exception and, for writes, the failing SQL text.
    ''' </summary>
    Public Shared Event OnErrorMsg As OnErrorMsgEventHandler

    ''' <summary>
    ''' Escapes a value for use inside a single-quoted SQL literal by doubling each apostrophe, so
    ''' O'Neil becomes O''Neil; Nothing yields an empty string rather than an exception.
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal AValue As String) As String
        If AValue Is Nothing Then Return ""
        Return AValue.Replace("'", "''")
    End Function


    ''' <summary>
    ''' Rebuilds the start, end and duration of each active pause for one person and day by walking
    ''' bookings and pauses in timestamp order and passing every closed interval to
    ''' T939UpdateAnfEnd. ASqlCmd is passed through to the query.
    ''' </summary>
    Public Shared Sub T939SetDay(ByVal ADate As Date, ByVal APersNr As Long, ByRef ASqlCmd As Object)

        Dim Da As Object = Nothing
        Dim DsSql As DataSet = Nothing
        Dim TableT939 As DataTable = Nothing
        Dim RowT939 As DataRow = Nothing
        Dim Sql As String = ""

        Dim J As Integer
        Dim TagId As String
        Dim RowAlt As DataRow = Nothing
        Dim DatumVON As Date
        Dim DatumBis As Date
        Dim DoInsert As Boolean = False
        Dim tp As TimeSpan
        Dim Dauer As Integer

        ' Same day key format as the other methods, so the string compares equal to T951_TagId and
        ' T939_Datum.
        TagId = DaltetecHelper.GetDate(5, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' Both halves of the UNION ALL must return the same column list; BuArt marks the source
        ' ('B' booking, 'P' pause) and the constant columns fill the slots the other table lacks.
        Sql = "Select t951_datumts as TS,'B' as BuArt, T951_Zeitart,T951_Anfang as Anfang,T951_Ende as Ende,T951_Satzart,0 as PArt,0 as T939_Dauer"
        Sql = Sql & " from T951_Buchungsdaten"
        Sql = Sql & " where "
        Sql = Sql & " T951_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        Sql = Sql & " and T951_PersNr = " & APersNr.ToString
        Sql = Sql & " and T951_TagId = '" & TagId & "'"
        ' Bookings with Satzart 'N' never enter the walk, so they cannot close a pause.
        Sql = Sql & " and T951_Satzart <> 'N' "
        Sql = Sql & " UNION ALL "
        Sql = Sql & "Select t939_datumts as TS,'P' as BuArt,'',T939_Anfang as Anfang,T939_Ende as Ende,'' as Satzart,T939_Part as PArt,T939_Dauer"
        Sql = Sql & " from T939_PauseDyn"
        Sql = Sql & " where "
        Sql = Sql & " T939_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        Sql = Sql & " and T939_PersNr = " & APersNr.ToString
        Sql = Sql & " and T939_Datum = '" & TagId & "'"
        Sql = Sql & " and T939_Aktiv = 1"
        Sql = Sql & " order by ts"

        ' The unioned result is read into a table named T939_PauseDyn, which is the name looked up
        ' right after.
        DsSql = ContentFormatter.GetDataSql("T939_PauseDyn", Sql, Da, ASqlCmd, "", Nothing)
        If Not DsSql Is Nothing Then
            TableT939 = DsSql.Tables("T939_PauseDyn")
            ' A DataSet without that table ends the method early, and the DataSet is released
            ' first.
            If TableT939 Is Nothing Then
                DsSql.Dispose()
                DsSql = Nothing
                Return
            End If
        End If

        Try

            For J = 0 To TableT939.Rows.Count - 1

                RowT939 = TableT939.Rows(J)

                ' A pause row either opens an interval, when none is pending, or closes the
                ' pending one.
                If RowT939("BuArt") = "P" Then ' Pause

                    If RowAlt Is Nothing Then
                        RowAlt = RowT939
                        ' A pause that is the final row has nothing after it, so it is written as
                        ' a zero-length interval at its own timestamp.
                        If J = TableT939.Rows.Count - 1 Then ' letzter Satz
                            DatumVON = RowAlt("TS")
                            DatumBis = DatumVON
                            DoInsert = True
                        End If
                    Else
                        ' Two consecutive pauses: the later one's timestamp ends the earlier one.
                        ' The later row is used only as the end point and is not kept as a new
                        ' pending pause, because RowAlt is cleared after the write.
                        DatumVON = RowAlt("TS")
                        DatumBis = RowT939("TS")
                        ' Pauses of different PArt are not joined; the earlier one is written with
                        ' equal start and end instead.
                        If RowAlt("Part") <> RowT939("Part") Then
                            DatumBis = DatumVON
                        End If
                        DoInsert = True
                    End If

                End If

                ' A booking closes a pending pause at the booking's timestamp; a booking with no
                ' pending pause changes nothing.
                If RowAlt IsNot Nothing And RowT939("BuArt") = "B" Then

                    DatumVON = RowAlt("TS")
                    DatumBis = RowT939("TS")
                    DoInsert = True
                End If

                If DoInsert Then
                    If Not RowAlt Is Nothing Then

                        ' A stored duration of 0 means it is computed from the interval: a pause
                        ' at 12:00 closed by a booking at 12:30 gives 30 minutes. Any non-zero
                        ' stored duration is used unchanged.
                        If RowAlt("T939_Dauer") = 0 Then
                            tp = DatumBis - DatumVON
                            Dauer = CInt(tp.TotalMinutes)
                        Else
                            Dauer = RowAlt("T939_Dauer")
                        End If

                    End If

                    ' The start date is passed twice, once as the key of the pause row and once as
                    ' its new start.
                    T939UpdateAnfEnd(APersNr, DatumVON, DatumVON, DatumBis, Dauer)

                    ' Clearing the pending pause and the flag here keeps each pause from being
                    ' written more than once.
                    RowAlt = Nothing
                    DoInsert = False

                End If

            Next

        Catch ex As Exception
            RaiseEvent OnErrorMsg("TimeRecordData.T939SetDay", ex, "TimeRecordData.T939SetDay", "", "", "", Nothing)
        End Try

        ' Table and DataSet are released on both the normal and the error path, since the Try only
        ' covers the loop.
        If Not TableT939 Is Nothing Then
            TableT939.Dispose()
            TableT939 = Nothing
        End If

        If Not DsSql Is Nothing Then
            DsSql.Dispose()
            DsSql = Nothing
        End If

    End Sub


    ''' <summary>
    ''' Tag aus T940 lesen
    ''' </summary>
    Public Shared Function T940GetTag(ByVal ADate As Date, ByVal APersNr As Long) As DataRow

        ' Returns the first T940_Kalender row for the company, date and person number, or Nothing
        ' when no row matches or GetSqlRef reports failure. The table is not disposed, so the
        ' returned row still belongs to it.
        Dim RetRow As DataRow = Nothing
        Dim Da As Object = Nothing
        Dim DsSql As DataSet = Nothing
        Dim TableT940 As DataTable = Nothing
        Dim Sql As String = ""
        Dim Datum As String = DaltetecHelper.GetDate(5, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

        Sql = "select * from T940_Kalender where T940_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        Sql = Sql & "T940_datum = '" & Datum & "' and "
        Sql = Sql & " T940_Nr = " & APersNr.ToString & ""

        If GetSqlRef("T940_Kalender", Sql, DsSql, Da, Nothing) Then
            TableT940 = DsSql.Tables("T940_Kalender")
            If TableT940.Rows.Count > 0 Then
                RetRow = TableT940.Rows(0)
            End If
        End If


        Return RetRow


    End Function

    ''' <summary>
    ''' Reads all calendar rows of one number between two days, both bounds inclusive. ASrc "T942"
    ''' in any letter case selects the basis calendar; any other value selects T940_Kalender.
    ''' </summary>
    Public Shared Function T940GetTage(ByVal ASrc As String, ByVal APersNr As Long, ByVal ADateVon As Date, ByVal ADateBis As Date) As DataTable

        Dim RetTable As DataTable = Nothing
        Dim Da As Object = Nothing
        Dim DsSql As DataSet = Nothing
        Dim Sql As String = ""
        Dim TabName As String
        Dim Tag1, Tag2 As String

        TabName = "T940_Kalender"

        If ASrc.ToUpper = "T942" Then
            TabName = "T942_BasKal"
        End If
        ' ASrc is overwritten with the first four characters of the chosen table, giving the
        ' column prefix, for example T942_datum.
        ASrc = TabName.Substring(0, 4)

        Tag1 = DaltetecHelper.GetDate(5, ADateVon, SysVar.G_SepDate, SysVar.G_SepTime, True)
        Tag2 = DaltetecHelper.GetDate(5, ADateBis, SysVar.G_SepDate, SysVar.G_SepTime, True)
        Sql = "select * from " & TabName & " where " & ASrc & "_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        Sql = Sql & " and " & ASrc & "_datum >= '" & Tag1 & "'"
        Sql = Sql & " and " & ASrc & "_datum <= '" & Tag2 & "'"
        Sql = Sql & " and " & ASrc & "_Nr = " & APersNr.ToString & ""

        ' The DataSet table is named T940_Kalender in both cases, so the returned table is looked
        ' up by that name even for basis calendar rows.
        If GetSqlRef("T940_Kalender", Sql, DsSql, Da, Nothing) Then
            RetTable = DsSql.Tables("T940_Kalender")

        End If

        Return RetTable


    End Function

    ''' <summary>
    ''' Like T940GetTage, but over a date range it can add the caller's day-kind conditions and a
    ''' holiday filter. The items in ACl_TagKn are appended verbatim as SQL conditions joined with
    ''' OR.
    ''' </summary>
    Public Shared Function T940GetTageTagKn(ByVal ASrc As String, ByVal APersNr As Long, ByVal ADateVon As Date, ByVal ADateBis As Date, ByRef ACl_TagKn As Collection,
                                            ByVal AFTSelect As FTSelect) As DataTable

        Dim RetTable As DataTable = Nothing
        Dim Da As Object = Nothing
        Dim DsSql As DataSet = Nothing
        Dim Sql As String = ""
        Dim TabName As String
        Dim Tag1, Tag2 As String
        Dim J, K As Integer


        TabName = "T940_Kalender"

        If ASrc.ToUpper = "T942" Then
            TabName = "T942_BasKal"
        End If
        ASrc = TabName.Substring(0, 4)

        Tag1 = DaltetecHelper.GetDate(5, ADateVon, SysVar.G_SepDate, SysVar.G_SepTime, True)
        Tag2 = DaltetecHelper.GetDate(5, ADateBis, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' With Excl or Incl selected, an empty condition list and a range longer than one day, no
        ' query runs and Nothing is returned.
        If ACl_TagKn.Count = 0 And
           (AFTSelect = FTSelect.Excl Or AFTSelect = FTSelect.Incl) And
           (Tag1 <> Tag2) Then
            Return RetTable
        End If

        Sql = "select * from " & TabName & " where " & ASrc & "_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        Sql = Sql & " and " & ASrc & "_datum >= '" & Tag1 & "'"
        Sql = Sql & " and " & ASrc & "_datum <= '" & Tag2 & "'"
        Sql = Sql & " and " & ASrc & "_Nr = " & APersNr.ToString & ""

        ' For a single day (Tag1 equal to Tag2) neither the condition list nor the holiday filter
        ' is applied, so every row of that day comes back.
        If Tag1 <> Tag2 Then

            If ACl_TagKn.Count > 0 And (AFTSelect = FTSelect.Excl Or AFTSelect = FTSelect.Incl) Then

                Sql = Sql & " and ("
                K = ACl_TagKn.Count
                ' The VB Collection is 1-based; three items give " and ( a or b or c)".
                For J = 1 To K
                    Sql = Sql + " " + ACl_TagKn(J)
                    If J < ACl_TagKn.Count Then
                        Sql = Sql & " or "
                    End If
                Next
                Sql = Sql & ")"
            End If


            Select Case AFTSelect

                ' Rows whose FeiertagId is '*' are the ones treated as holidays here: Excl removes
                ' them, Only keeps just them, and Incl adds no filter.
                Case FTSelect.Excl

                    Sql = Sql & " and " & ASrc & "_FeiertagId <>'*'"

                Case FTSelect.Only

                    Sql = Sql & " and " & ASrc & "_FeiertagId ='*'"

            End Select

        End If



        If GetSqlRef("T940_Kalender", Sql, DsSql, Da, Nothing) Then
            RetTable = DsSql.Tables("T940_Kalender")

        End If

        Return RetTable


    End Function


    ''' <summary>
    ''' Returns True when at least one day for the person from the day key built in PTag up to, but
    ''' not including, the given day has check status '70' or '80'.
    ''' </summary>
    Public Shared Function T940PruefStatusFehler(ByVal ATagId As Date, ByVal APersNr As Long) As Boolean

        Dim sql As String
        Dim RetBln As Boolean = False
        Dim Da As Object = Nothing
        Dim DsSql As DataSet = Nothing
        Dim TableT940 As DataTable = Nothing
        Dim RowT940 As DataRow = Nothing
        Try
            Dim ATag, PTag As String
            ATag = DaltetecHelper.GetDate(5, ATagId, SysVar.G_SepDate, SysVar.G_SepTime, True)
            ' PTag keeps the day key from the third character on and replaces its first two
            ' characters with "01".
            PTag = "01" & Mid(ATag, 3)

            sql = " Select count(T940_PruefStatus) as cnt  from T940_Kalender"
            sql = sql & " where t940_nr =" & APersNr.ToString
            sql = sql & " and T940_DAtum <  '" & ATag & "' "
            sql = sql & " and T940_Datum >= '" & PTag & "' "
            sql = sql & " and T940_firmaNR='" & SystemConfig.G_Comp.Nr & "' "
            sql = sql & " and (T940_PruefStatus = '70' "
            sql = sql & " or T940_PruefStatus = '80')"

            ' A query failure is reported through OnErrorMsg and leaves DsSql Nothing, which the
            ' second block turns into False.
            DsSql = ContentFormatter.GetDataSql("T940_Kalender", sql, Da, Nothing, "", Nothing)
        Catch ex As Exception
            RaiseEvent OnErrorMsg("TimeRecordData.T940PruefStatusFehler", ex, "TimeRecordData.T940PruefStatusFehler", "", "", "", Nothing)
        End Try
        Try
            If Not DsSql Is Nothing Then
                TableT940 = DsSql.Tables("T940_Kalender")
                If Not TableT940 Is Nothing Then
                    If TableT940.Rows.Count > 0 Then
                        RowT940 = TableT940.Rows(0)
                        If RowT940("cnt") > 0 Then
                            RetBln = True
                        End If
                    End If
                End If
            Else
            End If
        Catch ex As Exception
            RaiseEvent OnErrorMsg("TimeRecordData.T940PruefStatusFehler", ex, "TimeRecordData.T940PruefStatusFehler", "", "", "", Nothing)
        End Try
        If Not TableT940 Is Nothing Then
            TableT940.Dispose()
        End If
        If Not DsSql Is Nothing Then
            DsSql.Dispose()
        End If
        ' The adapter is released as well, after the table and the DataSet.
        If Not Da Is Nothing Then
            Da.dispose()
        End If
        Return RetBln

    End Function

    ''' <summary>
    ''' Sets T940_PruefStatus for one person and day and returns an empty string after a successful
    ''' update. The status goes in as a bound parameter, while the key values are written into the
    ''' SQL text.
    ''' </summary>
    Public Shared Function T940WritePruefStatus(ByVal ADate As Date, ByVal APersNr As Long, ByVal APruefStatus As String, ByRef ASqlCmd As IDbCommand) As String

        Dim Sql As String = ""
        Dim RetError As String = ""
        Dim TagId As String
        Dim DidCreate As Boolean = False

        TagId = DaltetecHelper.GetDate(5, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

        Sql = "Update T940_Kalender SET "
        Sql = Sql & " T940_PruefStatus = :PruefStatus"
        Sql = Sql & " WHERE T940_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        Sql = Sql & " and T940_Datum = '" & TagId & "' "
        Sql = Sql & " and T940_Nr = " & APersNr.ToString

        Try
            ' Without a caller command, one is created on SysVar.DBCon and disposed afterwards,
            ' which also sets the caller's reference back to Nothing; a supplied command has its
            ' text and parameter list overwritten.
            If ASqlCmd Is Nothing Then
                ASqlCmd = SysVar.DBCon.CreateCommand
                DidCreate = True
            End If
            ASqlCmd.CommandText = Sql
            ASqlCmd.Parameters.Clear()
            Dim ParamStatus As IDbDataParameter = ASqlCmd.CreateParameter()
            ParamStatus.ParameterName = "PruefStatus"
            ' A Nothing status is stored as an empty string.
            ParamStatus.Value = If(APruefStatus, "")
            ASqlCmd.Parameters.Add(ParamStatus)
            ASqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            RetError = False
            ' The failing statement is also put into the message list under "_Msg1" when that list
            ' exists.
            If Not SystemConfig.GCLV_Msg Is Nothing Then SystemConfig.GCLV_Msg.Put(Sql, "_Msg1")
            RaiseEvent OnErrorMsg("TimeRecordData.T940WritePruefStatus", ex, "TimeRecordData.T940WritePruefStatus", "", Sql, "", Nothing)
        End Try
        If DidCreate Then
            ASqlCmd.Dispose()
            ASqlCmd = Nothing
        End If

        Return RetError

    End Function

    ''' <summary>
    ''' Counts days of basis calendar ABasNr from AVon to ABis inclusive whose time kind equals the
    ''' configured "ZeitartArbeit" value and whose T942_TagKn is below 6. Returns 0 when the query
    ''' yields no DataSet or no row.
    ''' </summary>
    Public Shared Function T942GetAT(ByRef ABasNr As Long, ByRef AVon As Date, ByRef ABis As Date) As Integer

        Dim AnzAT As Integer = 0
        Dim Sql As String
        Dim Da As Object = Nothing
        Dim DsSql As DataSet = Nothing
        Dim TabT942 As DataTable = Nothing
        Dim RowT942 As DataRow = Nothing
        Dim ZeitartArbeit, VonStr, bisStr As String

        ZeitartArbeit = T900GetValue("ZeitartArbeit")

        VonStr = DaltetecHelper.GetDate(5, AVon, SysVar.G_SepDate, SysVar.G_SepTime, True)
        bisStr = DaltetecHelper.GetDate(5, ABis, SysVar.G_SepDate, SysVar.G_SepTime, True)

        Sql = "Select Count(T942_FeiertagID) as CNTAT from T942_BasKal where "

        Sql = Sql & " T942_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        Sql = Sql & " and T942_Nr = " & ABasNr.ToString
        Sql = Sql & " and T942_Datum >= '" & VonStr & "'"
        Sql = Sql & " and T942_Datum <= '" & bisStr & "'"
        Sql = Sql & " and T942_Zeitart = '" & ZeitartArbeit & "' "
        ' The same day-number threshold as in T943Insert, where numbers above 5 are excluded from
        ' the working-day count.
        Sql = Sql & " and T942_TagKn < 6"


        DsSql = ContentFormatter.GetDataSql("T942_BasKal", Sql, Da, Nothing, "", Nothing)

        If Not DsSql Is Nothing Then
            TabT942 = DsSql.Tables("T942_BasKal")
            If Not TabT942 Is Nothing Then
                If TabT942.Rows.Count > 0 Then
                    RowT942 = TabT942.Rows(0)
                    AnzAT = RowT942("CNTAT")
                End If
            End If

        End If

        Return AnzAT

    End Function


    ''' <summary>
    ''' Reads the header row of basis calendar ANR for the current company, or Nothing if absent.
    ''' Table, DataSet and adapter are disposed before the row is returned.
    ''' </summary>
    Public Shared Function T941Read(ByVal ANR As Long) As DataRow

        Dim RetRow As DataRow = Nothing
        Dim Da As Object = Nothing
        Dim DsSql As DataSet = Nothing
        Dim TabT941 As DataTable = Nothing

        DsSql = ContentFormatter.GetDataSql("T941_BasKalKopf", "Select * from T941_BasKalKopf where t941_nr =" & ANR & " and T941_firmaNR='" & SystemConfig.G_Comp.Nr & "' ", Da, Nothing, "", Nothing)

        If Not DsSql Is Nothing Then
            TabT941 = DsSql.Tables("T941_BasKalKopf")
            If Not TabT941 Is Nothing Then
                If TabT941.Rows.Count > 0 Then
                    RetRow = TabT941.Rows(0)
                End If
            End If
        End If

        If Not TabT941 Is Nothing Then
            TabT941.Dispose()
        End If

        If Not DsSql Is Nothing Then
            DsSql.Dispose()
        End If

        If Not Da Is Nothing Then
            Da.dispose()
        End If

        Return RetRow

    End Function

    ''' <summary>
    ''' Tag aus T942 lesen
    ''' </summary>
    Public Shared Function T942GetTag(ByVal ADate As Date, ByVal ANr As Long) As DataRow

        ' Same lookup as T940GetTag, against T942_BasKal and a basis calendar number.
        Dim RetRow As DataRow = Nothing
        Dim Da As Object = Nothing
        Dim DsSql As DataSet = Nothing
        Dim TableT942 As DataTable = Nothing
        Dim Sql As String = ""
        Dim Datum As String = DaltetecHelper.GetDate(5, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

        Sql = "select * from T942_BasKal where T942_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        Sql = Sql & "T942_datum = '" & Datum & "' and "
        Sql = Sql & " T942_Nr = " & ANr.ToString & ""

        If GetSqlRef("T942_BasKal", Sql, DsSql, Da, Nothing) Then
            TableT942 = DsSql.Tables("T942_BasKal")
            If TableT942.Rows.Count > 0 Then
                RetRow = TableT942.Rows(0)
            End If
        End If


        Return RetRow


    End Function
    ''' <summary>
    ''' T942_BasKal Tag bestimmen Offset ist +- Arbeitstage
    ''' </summary>
    Public Shared Function T942_GetWorkDayOffSet(ByVal ADate As String, ByVal AOffSet As Integer) As String

        ' Returns the day key of the day that lies AOffSet non-holiday days of basis calendar 1
        ' away from ADate, or an empty string when the offset is 0 or not enough days exist. A
        ' negative offset searches backwards.
        Dim RetStr As String = ""
        Dim WorkDatum As Date
        Dim sql As String
        Dim ASort As String = "asc"
        Dim Datum As String
        Dim ATop As String
        Dim DsSql As DataSet
        Dim TabT942 As DataTable
        Dim RowT942 As DataRow
        Dim AbsOffset As Integer

        AbsOffset = Abs(AOffSet)
        ' Five rows more than the offset are fetched; only the row at index AbsOffset is used.
        ATop = (AbsOffset + 5).ToString

        If AOffSet < 0 Then
            ASort = "desc"
        End If

        Datum = ADate

        sql = " Select Top " & ATop & "  T942_Datum from T942_BasKal"
        sql = sql & " where "
        sql = sql & " T942_FirmaNr= '" & SystemConfig.G_Comp.Nr & "'"
        sql = sql & " and  T942_Nr = 1"
        ' ADate itself is included, so when it is a non-holiday day it sits at index 0: for offset
        ' 2 and a rows list Mon, Tue, Wed, the result is Wed. When ADate is a holiday, counting
        ' starts at the next non-holiday day in the search direction.
        sql = sql & " and T942_Datum " & If(AOffSet < 0, "<=", ">=") & " '" & SqlLiteral(Datum) & "'"
        ' Only days with an empty FeiertagId are counted as work days here.
        sql = sql & " and T942_FeiertagId = ''"
        sql = sql & " order by T942_Datum " & ASort

        DsSql = ContentFormatter.GetDataSql("T942_BasKal", sql, Nothing, Nothing, "", Nothing)

        If Not DsSql Is Nothing Then

            TabT942 = DsSql.Tables("T942_BasKal")
            If Not TabT942 Is Nothing Then
                ' Needs more than AbsOffset rows so that index AbsOffset exists; an offset of 0
                ' always returns an empty string.
                If TabT942.Rows.Count > AbsOffset And AbsOffset <> 0 Then
                    RowT942 = TabT942.Rows(AbsOffset)
                    WorkDatum = RowT942("T942_Datum")
                    RetStr = DaltetecHelper.GetDate(5, WorkDatum, SysVar.G_SepDate, SysVar.G_SepTime, True)
                End If
                TabT942.Dispose()
                TabT942 = Nothing
            End If
            DsSql.Dispose()
            DsSql = Nothing

        End If

        Return RetStr

    End Function


    ''' <summary>
    ''' Basis Kalender Planungstage anlegen
    ''' </summary>
    Public Shared Function T943Insert(ByVal AYear As Long, ByVal AMonth As Integer) As Boolean

        Dim RetBln As Boolean = True
        Dim sql As String = ""
        Dim SqlCom As IDbCommand = Nothing
        Dim Periodeid As String
        Dim J As Integer
        Dim AnzDayMonth As Integer
        Dim PerVon As String
        Dim PerBis As String
        Dim MonDat As String
        Dim ADate As Date
        Dim TagKn As Integer
        Dim KnStr As String
        Dim ATActive As Integer = 0
        Dim Anlage As String

        ' This first form of the first day is passed with False as the last argument and is only
        ' used to derive the period ID; PerVon is reassigned with True for the insert.
        PerVon = DaltetecHelper.SetDate("01", DaltetecHelper.StrNumFmt(AMonth.ToString, "&&"), AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, False)

        Dim CPeriodeDate As Date = PerVon
        Periodeid = GetPerioId(CPeriodeDate)
        AnzDayMonth = System.DateTime.DaysInMonth(AYear, AMonth)

        ATActive = 0

        PerVon = DaltetecHelper.SetDate("01", DaltetecHelper.StrNumFmt(AMonth.ToString, "&&"), AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, True)

        PerBis = DaltetecHelper.SetDate(AnzDayMonth.ToString, DaltetecHelper.StrNumFmt(AMonth.ToString, "&&"), AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' For a 30-day month with 8 days numbered above 5, ATActive ends at 22 and T943_KTage is
        ' 30.
        For J = 1 To AnzDayMonth

            MonDat = DaltetecHelper.SetDate(J.ToString, DaltetecHelper.StrNumFmt(AMonth.ToString, "&&"), AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, False)
            ADate = MonDat

            TagKn = DaltetecHelper.GetWeekDay(ADate)

            KnStr = ""
            If TagKn > 5 Then
                KnStr = "s"
            End If

            If KnStr.Length = 0 Then ATActive = ATActive + 1

        Next

        SqlCom = SysVar.DBCon.CreateCommand
        ' One timestamp fills both the creation and the change column.
        Anlage = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, False)


        Try
            sql = ""
            sql = "INSERT INTO T943_Periodenstamm ("
            sql = sql & "T943_FirmaNR, "
            sql = sql & "T943_NR, "
            sql = sql & "T943_PerVon, "
            sql = sql & "T943_PerBis, "
            sql = sql & "T943_ATage, "
            sql = sql & "T943_KTage, "
            sql = sql & "T943_Abschluss, "
            sql = sql & "T943_Archiv, "
            sql = sql & "T943_T6Pra, "
            sql = sql & "T943_Anlage, "
            sql = sql & "T943_Aenderung, "
            sql = sql & "T943_User "
            sql = sql & ") VALUES ( "

            sql = sql & "'" & SystemConfig.G_Comp.Nr & "', "
            sql = sql & "'" & Periodeid & "', "
            sql = sql & "'" & PerVon & "', "
            sql = sql & "'" & PerBis & "', "
            sql = sql & ATActive.ToString & ", "

            sql = sql & AnzDayMonth.ToString & ", "
            ' Closing, archive and T6Pra flags all start at 0.
            sql = sql & "0, "
            sql = sql & "0, "
            sql = sql & "0, "

            sql = sql & "'" & Anlage & "', "
            sql = sql & "'" & Anlage & "', "
            sql = sql & "'" & SqlLiteral(SystemConfig.G_User.UserId) & "'"
            sql = sql & ");"

            SqlCom.CommandText = sql
            SqlCom.ExecuteNonQuery()

        Catch ex As Exception
            RetBln = False

        End Try

        SqlCom.Dispose()

        Return RetBln
    End Function

    ''' <summary>
    ''' Planungsperiode anlegen wenn nicht vorhanden
    ''' </summary>
    Public Shared Function T943Get(ByVal APerioID As String) As DataRow

        Dim RowRet As DataRow
        Dim Jahr As Long = 0
        Dim Monat As Integer = 0

        RowRet = T943_Read(APerioID)
        If RowRet Is Nothing Then

            If IsNumeric(Mid(APerioID, 1, 4)) Then Jahr = CInt(Mid(APerioID, 1, 4))

            If IsNumeric(Mid(APerioID, 5, 2)) Then Monat = CInt(Mid(APerioID, 5, 2))

            If Jahr > 0 And Monat > 0 Then
                ' The row is read again after the insert, so the caller gets the stored values; a
                ' failed insert leaves Nothing.
                If T943Insert(Jahr, Monat) Then
                    RowRet = T943_Read(APerioID)
                End If
            End If
        End If

        Return RowRet

    End Function

    ''' <summary>
    ''' First T943_Periodenstamm row for the company and period ID, or Nothing.
    ''' </summary>
    Private Shared Function T943_Read(ByRef APerioID As String) As DataRow

        Dim RowRet As DataRow = Nothing
        Dim sql As String
        Dim Da As Object = Nothing
        Dim DsSql As DataSet = Nothing
        Dim TableT943 As DataTable = Nothing
        Dim RowT943 As DataRow = Nothing

        sql = "Select * from T943_Periodenstamm where "
        sql = sql & " T943_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        sql = sql & " T943_Nr = '" & SqlLiteral(APerioID) & "'"

        DsSql = ContentFormatter.GetDataSql("T943_Periodenstamm", sql, Da, Nothing, "", Nothing)

        If Not DsSql Is Nothing Then
            TableT943 = DsSql.Tables("T943_Periodenstamm")
            If Not TableT943 Is Nothing Then
                If TableT943.Rows.Count > 0 Then
                    RowRet = TableT943.Rows(0)
                End If
            End If
        End If

        Return RowRet

    End Function

    ''' <summary>
    ''' Returns False only when the period row exists and T943_Abschluss equals 1; a missing row or
    ''' any other value returns True.
    ''' </summary>
    Public Shared Function T943Abschluss(ByRef APerioID As String) As Boolean

        Dim Retbln As Boolean = True
        Dim rowT943 As DataRow = Nothing
        Dim sql As String
        Dim Da As Object = Nothing
        Dim DsSql As DataSet = Nothing
        Dim TableT943 As DataTable = Nothing

        sql = "Select T943_Abschluss from T943_Periodenstamm where "
        sql = sql & " T943_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        sql = sql & " T943_Nr = '" & SqlLiteral(APerioID) & "'"

        DsSql = ContentFormatter.GetDataSql("T943_Periodenstamm", sql, Da, Nothing, "", Nothing)

        If Not DsSql Is Nothing Then
            TableT943 = DsSql.Tables("T943_Periodenstamm")
            If Not TableT943 Is Nothing Then
                If TableT943.Rows.Count > 0 Then
                    rowT943 = TableT943.Rows(0)
                    If rowT943("T943_Abschluss") = 1 Then
                        Retbln = False
                    End If
                End If
            End If
        End If

        Return Retbln

    End Function

    ''' <summary>
    ''' Reads the first flexitime account row for a person, day and account type and copies it into
    ''' a new TimeEntry; returns Nothing when none matches.
    ''' </summary>
    Public Shared Function T945Get(ByRef APersNr As Long,
                                   ByVal AGlTyp As String,
                                   ByVal ADatum As Date,
                                   ByVal ALohnart As String,
                                   ByVal AVorgang As String) As TimeEntry

        Dim RetClass As TimeEntry = Nothing

        Dim sql As String
        Dim Da As Object = Nothing
        Dim DsSql As DataSet = Nothing
        Dim TableT945 As DataTable = Nothing
        Dim RowT945 As DataRow = Nothing
        Dim glt As String
        Dim Datum As String
        Dim LohnArt As String = ""

        glt = AGlTyp

        LohnArt = ""
        ' Type "0" returns Nothing without querying.
        If AGlTyp = "0" Then
            Return RetClass
        End If

        ' Types "1" and "2" both map to the FLEX account; any other value is used unchanged as
        ' T945_LAKonto.
        If AGlTyp = "1" Then glt = "FLEX"

        If AGlTyp = "2" Then glt = "FLEX"


        ' An empty wage type adds no filter, so rows of every wage type match.
        If ALohnart.Length = 0 Then
        Else
            LohnArt = " and T945_Lohnart = '" & SqlLiteral(ALohnart) & "' "
        End If

        Datum = DaltetecHelper.GetDate(5, ADatum, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sql = "Select * from T945_Gleitzeitkonto where "
        sql = sql & " T945_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        sql = sql & " and T945_PersNr = " & APersNr.ToString
        sql = sql & " and T945_Datum = '" & Datum & "' "
        sql = sql & " and T945_LAKonto = '" & glt & "' "

        If LohnArt.Length > 0 Then
            sql = sql & LohnArt
        End If
        ' The Vorgang filter is likewise added only for a non-empty value.
        If AVorgang.Length > 0 Then
            sql = sql & " and T945_Vorgang = '" & SqlLiteral(AVorgang) & "' "
        End If

        DsSql = ContentFormatter.GetDataSql("T945_Gleitzeitkonto", sql, Da, Nothing, "", Nothing)

        If Not DsSql Is Nothing Then
            TableT945 = DsSql.Tables("T945_Gleitzeitkonto")
            If Not TableT945 Is Nothing Then
                If TableT945.Rows.Count > 0 Then
                    RowT945 = TableT945.Rows(0)
                    ' Each column is assigned directly, so a row holding DBNull in one of these
                    ' columns makes the conversion throw.
                    RetClass = New TimeEntry
                    RetClass.PersNr = RowT945("T945_PersNr")
                    RetClass.Datum = RowT945("T945_Datum")
                    RetClass.Lohnart = RowT945("T945_Lohnart")
                    RetClass.Tag = RowT945("T945_Tag")
                    RetClass.Stunde = RowT945("T945_Stunde")
                    RetClass.BuArt = RowT945("T945_Buart")
                    RetClass.Vorgang = RowT945("T945_Vorgang")
                    RetClass.Bem = RowT945("T945_Bem")
                    RetClass.KzMan = RowT945("T945_man")
                End If
            End If
        End If

        Return RetClass

    End Function

    ''' <summary>
    ''' Sums T945_Stunde over all rows of the person and day, across every account type and wage
    ''' type.
    ''' </summary>
    Public Shared Function T945GetDayStd(ByRef APersNr As Long, ByVal ADatum As Date) As Double

        Dim RetStd As Double = 0

        Dim sql As String
        Dim Da As Object = Nothing
        Dim DsSql As DataSet = Nothing
        Dim TableT945 As DataTable = Nothing
        Dim RowT945 As DataRow = Nothing
        Dim Datum As String

        Datum = DaltetecHelper.GetDate(5, ADatum, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sql = "Select Sum(T945_Stunde) as T945_Stunde from T945_Gleitzeitkonto where "
        sql = sql & " T945_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        sql = sql & " T945_PersNr = " & APersNr.ToString & " and "
        sql = sql & " T945_Datum = '" & Datum & "' "

        DsSql = ContentFormatter.GetDataSql("T945_Gleitzeitkonto", sql, Da, Nothing, "", Nothing)

        If Not DsSql Is Nothing Then
            TableT945 = DsSql.Tables("T945_Gleitzeitkonto")
            If Not TableT945 Is Nothing Then
                If TableT945.Rows.Count > 0 Then
                    RowT945 = TableT945.Rows(0)
                    ' SUM over no rows yields DBNull, which leaves the result at 0.
                    If Not RowT945("T945_Stunde") Is System.DBNull.Value Then
                        RetStd = RowT945("T945_Stunde")
                    End If
                End If
            End If
        End If

        Return RetStd

    End Function


End Class
