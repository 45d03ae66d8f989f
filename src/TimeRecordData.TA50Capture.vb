Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Data

Partial Public Class TimeRecordData

    ''' <summary>
    ''' Finds the person's nearest booking in TA51_FAB1 on one side of ADatumTs, skipping rows whose
    ''' time type is '010500'. AOp is placed as-is between TA51_AnfangTS and the formatted date, so
    ''' it must be a SQL comparison operator. Only the exact text "&lt;" sorts descending, and every
    ''' other operator sorts ascending. Example: with bookings at 08:00 and 10:00, ADatumTs 11:00
    ''' and AOp "&lt;" give the 10:00 row, and AOp "&gt;" with ADatumTs 09:00 also gives the 10:00
    ''' row. Returns Nothing when nothing matches.
    ''' </summary>
    Shared Function TA51GetNextx(ByVal ADatumTs As Date, ByVal APersNr As Long, ByVal AOp As String) As DataRow
        ' ermittelt Buchung nach Datum 

        TA51GetNextx = Nothing
        Dim xSqlCmd As IDbCommand = Nothing

        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim sSql As String = ""
        Dim sDatumTs As String
        ' Übergabedatum formatieren
        sDatumTs = DaltetecHelper.GetDate(3, ADatumTs, G_SepDate, G_SepTime, True)
        sSql = "Select Top 1 * from dbo.TA51_FAB1 where "
        sSql = sSql & "TA51_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sSql = sSql & " and TA51_AnfangTS " & AOp & " '" & sDatumTs & "' "
        sSql = sSql & " and TA51_PersNr = " & APersNr.ToString
        sSql = sSql & " and ta51_zeitart <> '010500'"
        ' Top 1 plus this order picks the row closest to ADatumTs: the newest earlier one for "<",
        ' the oldest later one otherwise.
        If AOp = "<" Then
            sSql = sSql & " order by TA51_Anfangts desc"
        Else
            sSql = sSql & " order by TA51_Anfangts asc"
        End If

        ds = ContentFormatter.GetDataSql("TA51_FAB1", sSql, Nothing, xSqlCmd, "", Nothing)

        ' A missing DataSet, a missing table or an empty result all leave the return value at
        ' Nothing.
        If ds IsNot Nothing Then
            dt = ds.Tables("TA51_FAB1")
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    TA51GetNextx = dt.Rows(0)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Builds the same query as TA51GetNextx and returns its first row, or Nothing. AOp goes
    ''' verbatim into the WHERE clause. "&lt;" selects descending order and so the latest booking
    ''' before ADatumTs, while any other operator gives the earliest booking on the other side.
    ''' </summary>
    Shared Function TA51GetNext(ByVal ADatumTs As Date, ByVal APersNr As Long, ByVal AOp As String) As DataRow
        ' ermittelt Buchung nach Datum 

        TA51GetNext = Nothing
        Dim xSqlCmd As IDbCommand = Nothing

        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim sSql As String = ""
        Dim sDatumTs As String
        ' Übergabedatum formatieren
        sDatumTs = DaltetecHelper.GetDate(3, ADatumTs, G_SepDate, G_SepTime, True)
        sSql = "Select Top 1 * from dbo.TA51_FAB1 where "
        sSql = sSql & "TA51_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sSql = sSql & " and TA51_AnfangTS " & AOp & " '" & sDatumTs & "' "
        sSql = sSql & " and TA51_PersNr = " & APersNr.ToString
        ' Rows with this time type are never returned, so the neighbour found may lie further away
        ' than an excluded row.
        sSql = sSql & " and ta51_zeitart <> '010500'"
        If AOp = "<" Then
            sSql = sSql & " order by TA51_Anfangts desc"
        Else
            sSql = sSql & " order by TA51_Anfangts asc"
        End If

        ds = ContentFormatter.GetDataSql("TA51_FAB1", sSql, Nothing, xSqlCmd, "", Nothing)

        ' The row comes from the table named TA51_FAB1 inside the DataSet, and any missing level
        ' returns Nothing.
        If ds IsNot Nothing Then
            dt = ds.Tables("TA51_FAB1")
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    TA51GetNext = dt.Rows(0)
                End If
            End If
        End If

    End Function


    ''' <summary>
    ''' Returns a reference number made of a prefix and a counter, formatted through StrNumFmt with
    ''' an eight-position mask. When ARefNr is given, no query runs: its first 11 characters stay,
    ''' and characters 12 to 19 are read as the counter and raised by one. Without it, the prefix is
    ''' a date part of Now plus the user ID. The counter then follows the highest stored TA51_RefNr
    ''' starting with that prefix, or starts at 1.
    ''' </summary>
    Shared Function TA51GetRefNrx(Optional ByVal ARefNr As String = "") As String
        '-------------------------------------------------------Ermittelt Referenz Nummer
        TA51GetRefNrx = ""
        Dim lDA As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing
        Dim sSql As String = ""
        Dim sRefNr As String
        Dim lNum As Long
        Dim sDatumTs As String
        Dim sUser As String

        sDatumTs = DaltetecHelper.GetDate(18, Now, G_SepDate, G_SepTime, False)
        sUser = sDatumTs & SystemConfig.G_User.UserId
        ' Example: if characters 12 to 19 of ARefNr read 00000041, the result is its first 11
        ' characters followed by 42 in the mask. CInt raises when those characters are not
        ' numeric, and nothing here catches that.
        If ARefNr.Length > 0 Then
            sUser = Mid(ARefNr, 1, 11)
            lNum = CInt(Mid(ARefNr, 12, 8))
            lNum = lNum + 1
            TA51GetRefNrx = sUser & DaltetecHelper.StrNumFmt(lNum.ToString, "&&&&&&&&")
            Exit Function
        End If
        ' Descending text order finds the highest counter only while every stored number with this
        ' prefix has the same width.
        sSql = "Select Top 1 * from dbo.TA51_FAB1 where "
        sSql = sSql & "TA51_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sSql = sSql & " and TA51_RefNr like '" & sUser & "%' "
        sSql = sSql & " order by TA51_RefNr desc "

        ' A failed lookup, a missing table or no match leaves the result empty and falls through
        ' to counter 1 below.
        If GetSqlRef("TA51_FAB1", sSql, ds, lDA, Nothing) Then
            If ds IsNot Nothing Then
                dt = ds.Tables("TA51_FAB1")
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        dr = dt.Rows(0)
                        sRefNr = dr("TA51_RefNr")
                        ' The counter is read at the fixed positions 12 to 19 of the stored
                        ' number, the same positions used for ARefNr.
                        lNum = CInt(Mid(sRefNr, 12, 8))
                        lNum = lNum + 1
                        TA51GetRefNrx = sUser & DaltetecHelper.StrNumFmt(lNum.ToString, "&&&&&&&&")
                    End If
                End If
            End If
        End If

        ' Reached when no stored number matched, so this prefix gets its first number.
        If TA51GetRefNrx.Length = 0 Then
            TA51GetRefNrx = sUser & DaltetecHelper.StrNumFmt("1", "&&&&&&&&")
        End If
    End Function

    ''' <summary>
    ''' Sums TA51_Dauer for one person and document over TagId from ADayVon to ADayBis, with both
    ''' ends included. SUM over no rows yields NULL, which the IsDBNull check turns into 0. An empty
    ''' range, or ADayVon after ADayBis, therefore returns 0.
    ''' </summary>
    Shared Function TA51GetDauerSumx(ByVal APersNr As Long, ByVal ABelegNr As String, ByVal ADayVon As Date, ByVal ADayBis As Date) As Double
        TA51GetDauerSumx = 0
        Dim dr As DataRow = Nothing
        Dim xSqlCmd As IDbCommand = Nothing

        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim sSql As String = ""
        Dim sDatumVon As String
        Dim sDatumBis As String
        ' Übergabedatum formatieren
        sDatumVon = DaltetecHelper.GetDate(5, ADayVon, G_SepDate, G_SepTime, True)
        sDatumBis = DaltetecHelper.GetDate(5, ADayBis, G_SepDate, G_SepTime, True)
        sSql = "Select Sum(TA51_Dauer) as Dauer from dbo.TA51_FAB1 where "
        sSql = sSql & "TA51_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sSql = sSql & " and TA51_TagId >=  '" & sDatumVon & "' "
        sSql = sSql & " and TA51_TagId <=  '" & sDatumBis & "' "
        sSql = sSql & " and TA51_PersNr = " & APersNr.ToString
        ' The document number is bound through the positional ? parameter instead of being placed
        ' in the text.
        sSql = sSql & " and TA51_BelegNr = ?"

        ' A fresh command carries the one parameter into GetDataSql and is disposed right after
        ' the read. It is not handed back to any caller.
        xSqlCmd = DBCon.CreateCommand
        AddTextParameter(xSqlCmd, ABelegNr)
        ds = ContentFormatter.GetDataSql("TA51_FAB1", sSql, Nothing, xSqlCmd, "", Nothing)
        xSqlCmd.Dispose()

        If ds IsNot Nothing Then
            dt = ds.Tables("TA51_FAB1")
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    dr = dt.Rows(0)
                    If Not IsDBNull(dr("Dauer")) Then
                        TA51GetDauerSumx = CDbl(dr("Dauer"))
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Moves the person's TA50_FAErfassung rows from one timestamp to another by rewriting
    ''' TA50_DatumTS where it equals the formatted ADatevon exactly. With no declared type, the
    ''' result is an Object holding True, or False when the statement raised. Zero matched rows
    ''' still count as success.
    ''' </summary>
    Shared Function TA50UpdateTS(ByVal APersNr As Long, ByVal ADatevon As Date, ByVal ADateNach As Date)
        TA50UpdateTS = True
        Dim sSql As String
        Dim xSqlCmd As IDbCommand = Nothing
        Dim sDatum As String
        Dim sVon As String
        Dim sNach As String
        ' The same column is both set and matched, so only rows at the old timestamp move.
        ' Example: rows at 08:00:00 take the ADateNach value, while rows at 08:00:01 stay.
        Dim sField As String = "TA50_DatumTS"
        sDatum = DaltetecHelper.GetDate(3, Now, G_SepDate, G_SepTime, True)
        sVon = DaltetecHelper.GetDate(3, ADatevon, G_SepDate, G_SepTime, True)
        sNach = DaltetecHelper.GetDate(3, ADateNach, G_SepDate, G_SepTime, True)
        sSql = "update TA50_FAErfassung"
        sSql = sSql & " Set "
        sSql = sSql & sField & " = '" & sNach & "'"
        sSql = sSql & " where "
        sSql = sSql & " TA50_FirmaNR = '" & SystemConfig.G_Comp.Nr & "' "
        sSql = sSql & " and TA50_PersNr = " & APersNr.ToString
        sSql = sSql & " and " & sField & " = '" & sVon & "'"

        Try
            xSqlCmd = DBCon.CreateCommand
            xSqlCmd.CommandText = sSql
            xSqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            ' The error is logged with the SQL text and reaches the caller only through the False
            ' result.
            RaiseEvent OnLog("Update ks001.TA50UpdateTS", "IztErrLog", Now.ToString & "  --  Fehler bei Update ks001.TA50UpdateTS = >" & sField & "< Tag >" & Now.ToString & "<" & vbNewLine & ex.Message & vbNewLine & sSql)
            TA50UpdateTS = False
        End Try
        If xSqlCmd IsNot Nothing Then xSqlCmd.Dispose()
    End Function

    ''' <summary>
    ''' Sets TA50_Zeitart on the document's TA50 rows. APersNr = 0 drops the person filter, so every
    ''' person's rows with this BelegNr change. The result is an Object holding True, or False when
    ''' execution raised.
    ''' </summary>
    Shared Function TA50UpdateZA(ByVal APersNr As Long, ByVal ABelegNr As String, ByVal AZA As String)
        TA50UpdateZA = True
        Dim sSql As String
        Dim xSqlCmd As IDbCommand = Nothing

        sSql = "update TA50_FAErfassung"
        sSql = sSql & " Set "
        sSql = sSql & "TA50_Zeitart = ?"
        sSql = sSql & " where "
        sSql = sSql & " TA50_FirmaNR = '" & SystemConfig.G_Comp.Nr & "' "
        If APersNr <> 0 Then sSql = sSql & " and TA50_PersNr = " & APersNr.ToString
        sSql = sSql & " and TA50_BelegNr = ?"

        Try
            xSqlCmd = DBCon.CreateCommand
            xSqlCmd.CommandText = sSql
            ' Parameters are positional, so AZA must be added before ABelegNr to match the order
            ' of the two ? marks.
            AddTextParameter(xSqlCmd, AZA)
            AddTextParameter(xSqlCmd, ABelegNr)
            xSqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            RaiseEvent OnLog("ks001.TA50UpdateZA", "IztErrLog", Now.ToString & "  --  Fehler bei Update ks001.TA50UpdateZA BelegNr = >" & ABelegNr & "< Tag >" & Now.ToString & "<" & vbNewLine & ex.Message & vbNewLine & sSql)
            TA50UpdateZA = False
        End Try
        If xSqlCmd IsNot Nothing Then xSqlCmd.Dispose()
    End Function

    ''' <summary>
    ''' Books one order entry in two tables. For statuses above "10", an existing TA51_FAB1 booking
    ''' is looked up. When none is found, one is inserted with a time type from TA25Get; otherwise
    ''' the found booking is updated. A TA50_FAErfassung row is then inserted in either case, and
    ''' its result is returned. Exceptions in the update path and in TA50_Insert are reported
    ''' through OnErrorMsg rather than thrown.
    ''' </summary>
    Shared Function TA50Write(ByVal ADate As Date, ByVal APersNr As Long, ByVal ATagId As Date, ByVal ABelegNr As String,
                               ByVal ARueckNr As String, ByVal AEntlohnung As String, ByVal APlatzIst As String, ASollTE As Double, ASollTR As Double, ASollZus As Double,
                               ByVal AMengeGut As Double, ByVal AMengeAus As Double, ByVal AStatus As String,
                               ByVal AHerkunft As String, ByVal ASB As Long, ByVal ADauer As Double,
                                ByVal AFAArt As String, ByVal AZusArt As String, ByVal ABuArt As String,
                                ByVal AAnfangTS As Date, ByVal ATerminal As String, ByVal AUA51ID As Long,
                                ATRMan As Double, ATA11Nr As String, ACharge As String,
                                ByVal AVal1 As Double, ByVal AVal2 As Double, ByVal AVal3 As Double, ByVal AVal4 As Double, ByVal AVal5 As Double,
                                Optional ByRef ASqlCmd As IDbCommand = Nothing, Optional ByRef Axmld_S903 As XmlDocument = Nothing) As Boolean
        '----------------------------------------------------Buchen eines Eintrags für Fertigungsauftrag
        Dim bRet As Boolean = True
        Dim dr51 As DataRow = Nothing
        Dim dr As DataRow = Nothing
        Dim lRefId As Long = 0
        Dim drFab As DataRow = Nothing
        Dim sAuArt As String = ""
        Dim sZuArt As String = ""
        Dim tspan As TimeSpan

        Dim sHerkunft As String = AHerkunft
        Dim dAnfang As Date
        Dim dEnde As Date

        Try
            ' This only writes a log entry; an empty APlatzIst does not stop the booking.
            If (G_Log = 10 Or G_Log = 50) And String.IsNullOrEmpty(APlatzIst) Then
                RaiseEvent OnLog("ks001.TA50Write", "ErrLog", "DBNULL - TA50_Platz_Ist! - ks001.TA50Write " & APersNr.ToString & " " & ABelegNr & " " & ATagId)
            End If
        Catch ex As Exception

        End Try

        ' Buchung holen wenn vorhanden
        If AStatus > "10" Then
            ' Status codes are compared as text, which orders two-digit codes like numbers. "25" >
            ' "10" looks up an existing booking, while "10" and lower always insert a new one.
            ' ASqlCmd is passed ByRef into the lookup.
            dr51 = TA51Get(AAnfangTS, APersNr, ABelegNr, ASqlCmd, Nothing)
        End If
        'Prüfen ob es schon eine Buchungszeile gibt
        '-------------------------------------------------------------------------Buchungszeile schreiben
        dEnde = ADate
        If dr51 Is Nothing Then
            ' The time type comes from TA25Get for the order type and pay kind. If that yields
            ' nothing, the order type's TA21_Typ is tried and also kept as sAuArt. With no TA21
            ' row, both stay empty.
            drFab = TA21Get(AFAArt)
            If drFab IsNot Nothing Then
                sZuArt = TA25Get(AFAArt, AEntlohnung)
                ' A Nothing result is turned into "" so the fallback test below covers both cases.
                If sZuArt Is Nothing Then
                    sZuArt = ""
                End If
                If sZuArt = "" Then
                    sAuArt = CStr(drFab("TA21_Typ"))
                    sZuArt = TA25Get(CStr(drFab("TA21_Typ")), AEntlohnung)
                End If
            End If
            dAnfang = ADate
            ' Below "20", the booking starts and ends at ADate and the good quantity is cleared.
            ' tspan keeps its default of zero, so 0 minutes are stored.
            If AStatus < "20" Then
                AMengeGut = 0
            Else
                ' From "20" on, the span runs from AAnfangTS to ADate. Example: 08:00 to 09:30
                ' gives 90 minutes. An ADate of 07:50 is raised to 08:00 and gives 0.
                dAnfang = AAnfangTS
                If dEnde < dAnfang Then
                    dEnde = dAnfang
                End If
                tspan = dEnde.Subtract(dAnfang)
            End If
            ' This insert has no local handler, so an exception here leaves TA50Write before the
            ' TA50 row is written.
            TA51Insert("TA51_FAB1", ATagId, APersNr, ABelegNr, sZuArt, sAuArt, dAnfang, dEnde, tspan.TotalMinutes, dAnfang,
                        dEnde, 0, AMengeGut, AMengeAus, AStatus, AZusArt, ASollTE, ASollTE, ASollTR, ASollZus, ATRMan,
                        ATA11Nr, ACharge,
                        AVal1, AVal2, AVal3, AVal4, AVal5,
                        ASB, AHerkunft, APlatzIst, AEntlohnung, ABuArt, 0, 0, AUA51ID, ATerminal, Axmld_S903)
            dr51 = TA51Get(ADate, APersNr, ABelegNr, Nothing, Nothing)
            ' Status "30" gives the TA50 row the Herkunft "DB" instead of AHerkunft, and only on
            ' this insert path.
            If AStatus = "30" Then
                sHerkunft = "DB"
            End If
        Else
            Try
                ' For an existing booking, the stored start is kept and the duration is measured
                ' from it to ADate, again never negative.
                dAnfang = CDate(dr51("TA51_AnfangTS"))
                If dEnde < dAnfang Then
                    dEnde = dAnfang
                End If
                tspan = dEnde.Subtract(dAnfang)
                ' A change from stored status "20" or "21" to "25" only updates the status. Every
                ' other case rewrites times, quantities and targets, keeping the stored ID, time
                ' type and RefNr.
                If (dr51("TA51_Auf_Stat") = "20" Or dr51("TA51_Auf_Stat") = "21") And AStatus = "25" Then
                    TA51UpdateAufStat(ABelegNr, APersNr, dr51("TA51_AnfangTS"), AStatus)
                Else
                    TA51Update(CLng(dr51("TA51_ID")), APersNr, ABelegNr, CStr(dr51("TA51_Zeitart")), CStr(dr51("TA51_RefNr")),
                                                                    dAnfang, dEnde, tspan.TotalMinutes, dr51("TA51_Anfang"), dEnde, tspan.TotalMinutes,
                                AMengeGut, AMengeAus, AStatus, AZusArt, ASollTE, ASollTR, ASollZus, AUA51ID, Axmld_S903)
                End If
            Catch ex As Exception
                RaiseEvent OnErrorMsg("TA50Write", ex, "TA50Write", "", "", "TA51Get ", Nothing)
            End Try
        End If
        ' Runs after either branch, so a TA50 row is added even when the TA51 update failed.
        ' lRefId is still 0 here.
        Try
            bRet = TA50_Insert(ADate, APersNr, ATagId, ABelegNr, ARueckNr, AEntlohnung, APlatzIst, ASollTE, ASollTR, ASollZus,
                                AMengeGut, AMengeAus,
                                ATRMan,
                                ATA11Nr, ACharge, AVal1, AVal2, AVal3, AVal4, AVal5,
                                AStatus, sHerkunft, ASB, ADauer, lRefId,
                                AUA51ID,
                                ASqlCmd,
                                Axmld_S903)
        Catch ex As Exception
            RaiseEvent OnErrorMsg("TA50Write", ex, "TA50Write", "", "", "TA50Insert ", Nothing)
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Reads up to 20 of the person's TA50 rows dated up to ADate, joined with TA06_FAD1 and
    ''' TA21_AuArt and excluding order type '7', newest first. It then scans them while a status
    ''' rule holds, which depends on AOrderActivate.
    ''' </summary>
    Shared Function TA50OrderActivatexxx(ByVal ADate As Date,
                                       ByVal APersNr As Long,
                                       ByVal ATagId As Date,
                                       ByVal AOrderActivate As Boolean,
                                       ByRef Axmld_S903 As System.Xml.XmlDocument,
                                       ByRef ASqlCmd As IDbCommand) As String
        Dim sRet As String = ""
        Dim sSql As String
        Dim ds As DataSet
        Dim dt As DataTable = Nothing
        Dim dr As DataRow
        Dim i As Integer
        Dim sOrder As String = ""
        Dim sActStatus As String = ""
        Dim bOrder As Boolean = True
        Dim sTagId As String
        Dim sHoldField As String = ""
        Dim bStop As Boolean
        Dim bZeitOffen As Boolean = False

        ' The cut-off string is built from ADate, not ATagId. Rows with TA50_DatumTS at or before
        ' it are read.
        sTagId = DaltetecHelper.GetDate(3, ADate, G_SepDate, G_SepTime, True)
        '11 = fertig stellen 21 = nicht fertig stellen
        If AOrderActivate Then
            sActStatus = "11"
        End If
        If AOrderActivate = False Then
            sActStatus = "21"
        End If
        sSql = ""

        sSql = sSql & " select top 20 * from "
        sSql = sSql & "TA50_FAErfassung"
        sSql = sSql & " inner join TA06_FAD1 on ta50_FirmaNr = TA06_Firmanr and TA50_BelegNr = TA06_BelegNr "
        sSql = sSql & " inner join TA21_AuArt on TA06_FirmaNr = TA21_FirmaNr and TA06_FA_Art = TA21_Nr "

        sSql = sSql & " where TA50_FirmaNR  ='" & SystemConfig.G_Comp.Nr & "' "
        sSql = sSql & " and TA21_Typ <>'7'"

        sSql = sSql & "  and  TA50_PersNr = " & APersNr.ToString
        ' Datum <= Arbeitstag
        sSql = sSql & " and TA50_DatumTS <= '" & sTagId & "'"

        ' Activation reads only rows whose TA50_Status is below 1.
        If AOrderActivate Then
            sSql = sSql & " and TA50_Status < 1 "
        End If

        ' Within one timestamp, activation sees the higher TA50_Auf_Stat first and deactivation
        ' the lower one.
        sSql = sSql & " order by TA50_datumts desc"
        If AOrderActivate Then
            sSql = sSql & ", TA50_Auf_Stat desc"
        End If
        If AOrderActivate = False Then
            sSql = sSql & ", TA50_Auf_Stat"
        End If

        ds = ContentFormatter.GetDataSql("TA50_FAErfassung", sSql, Nothing, ASqlCmd, "", Nothing)

        If ds IsNot Nothing Then
            dt = ds.Tables("TA50_FAErfassung")
            If dt IsNot Nothing Then
                ' The scan stops at the first row that breaks its rule. For activation, that is a
                ' row whose TA50_Auf_Stat is not "21". For deactivation, it is a row whose status
                ' is neither "10" nor "11". bOrder is never set back to True, so the first such
                ' row ends the loop. Example: statuses 21, 21, 30 during activation pass two rows.
                For i = 0 To dt.Rows.Count - 1
                    dr = dt.Rows(i)
                    If AOrderActivate Then
                        If dr("TA50_Auf_Stat") <> "21" Then
                            bOrder = False
                        Else
                            ' bZeitOffen records that at least one row with status "21" was seen
                            ' during activation.
                            bZeitOffen = True
                        End If
                    End If
                    If AOrderActivate = False Then
                        bStop = False
                        If dr("TA50_Auf_Stat") = "10" Or dr("TA50_Auf_Stat") = "11" Then
                            bStop = True
                        End If
                        If bStop = False Then
                            bOrder = False
                        End If

                    End If
                    If bOrder Then
                        If Not dr("TA50_StatusAuto") Is DBNull.Value Then
                            ' This is only a log entry, written when G_Log is 10 or 50 and the row
                            ' has no TA50_Platz_Ist.
                            If (G_Log = 10 Or G_Log = 50) And dr("TA50_Platz_Ist") Is DBNull.Value Then
                                RaiseEvent OnLog("ks001.TA50OrderActivate", "ErrLog", "DBNULL - TA50_Platz_Ist! - ks001.TA50OrderActivate " + dr("TA50_Persnr").ToString + " " + dr("TA50_Belegnr") + " " + ATagId)
                            End If
                            If dr("TA50_StatusAuto") = 0 Then
                            End If
                        End If
                    Else
                        Exit For
                    End If
                Next
            End If
        End If

        If bZeitOffen Then
        End If
        Return sRet
    End Function

    ''' <summary>
    ''' Writes one TA50_FAErfassung row. Numbers, dates, company, host and user go into the SQL
    ''' text. The eight text values are bound to the ? marks in this order: BelegNr, RueckNr,
    ''' Auf_Stat (from AStatus), Herkunft, Entlohnung, Platz_Ist, Lagerplatz (from ATA11Nr) and
    ''' Charge. TA50_Status is written as 0, ZusArt and Zeitart as empty text, and Zuschlag as 0.0.
    ''' Returns False when execution raised.
    ''' </summary>
    Shared Function TA50_Insert(ByVal ADate As Date, ByVal APersNr As Long, ByVal ATagId As Date, ByVal ABelegNr As String,
                                ByVal ARueckNr As String, ByVal AEntlohnung As String, ByVal APlatzIst As String, ASollTE As Double, ASollTR As Double, ASollZus As Double,
                                ByVal AMengeGut As Double, ByVal AMengeAus As Double,
                                ATRMan As Double, ATA11Nr As String, ACharge As String,
                                ByVal AVal1 As Double,
                                ByVal AVal2 As Double, ByVal AVal3 As Double, ByVal AVal4 As Double, ByVal AVal5 As Double,
                                ByVal AStatus As String, ByVal AHerkunft As String,
                                ByVal ASB As Long, ByVal ADauer As Double, ByVal ARefId As Long, ByVal AUA51ID As Long,
                                ByRef ASqlCmd As IDbCommand,
                                ByRef Axmld_S903 As XmlDocument) As Boolean
        Dim sSql As String
        Dim bRet As Boolean = True
        Dim bDel As Boolean = False
        Dim sDatum As String
        Dim sTagId As String
        Dim sNow As String

        sDatum = DaltetecHelper.GetDate(3, ADate, G_SepDate, G_SepTime, False)
        sTagId = DaltetecHelper.GetDate(5, ATagId, G_SepDate, G_SepTime, False)
        sNow = DaltetecHelper.GetDate(20, Now, G_SepDate, G_SepTime, True)

        sSql = ""

        sSql = "INSERT INTO TA50_FAErfassung ("
        sSql = sSql & "TA50_FirmaNR, "
        sSql = sSql & "TA50_DatumTS, "
        sSql = sSql & "TA50_BelegNr, "
        sSql = sSql & "TA50_RueckNr, "
        sSql = sSql & "TA50_PersNr, "
        sSql = sSql & "TA50_TagId, "
        sSql = sSql & "TA50_MengeIstGut, "
        sSql = sSql & "TA50_MengeIstAus, "
        sSql = sSql & "TA50_Auf_Stat, "
        sSql = sSql & "TA50_Status, "
        sSql = sSql & "TA50_Herkunft, "
        sSql = sSql & "TA50_ZusArt,"
        sSql = sSql & "TA50_Zuschlag,"
        sSql = sSql & "TA50_Entlohnung,"
        sSql = sSql & "TA50_Platz_Ist,"
        sSql = sSql & "TA50_Zeitart,"
        sSql = sSql & "TA50_SB,"
        sSql = sSql & "TA50_Dauer,"
        sSql = sSql & "TA50_RefId,"
        sSql = sSql & "TA50_Terminal,"
        sSql = sSql & "TA50_UA51ID,"
        sSql = sSql & "TA50_TR, "
        sSql = sSql & "TA50_Lagerplatz, "
        sSql = sSql & "TA50_Charge, "
        sSql = sSql & "TA50_Anlage, "
        sSql = sSql & "TA50_Aenderung, "
        sSql = sSql & "TA50_User "
        sSql = sSql & ") VALUES ('"
        sSql = sSql & SystemConfig.G_Comp.Nr & "', "
        sSql = sSql & "'" & sDatum & "', "
        sSql = sSql & "?, "
        sSql = sSql & "?, "
        sSql = sSql & APersNr.ToString & ", "
        sSql = sSql & "'" & sTagId & "', "
        ' The Double becomes text in the current culture, and any comma becomes a dot. Example: a
        ' quantity of 0,75 is written as 0.75.
        sSql = sSql & Replace(AMengeGut, ",", ".").ToString & ", "
        sSql = sSql & Replace(AMengeAus, ",", ".").ToString & ", "
        sSql = sSql & "?, "
        sSql = sSql & "0, "
        sSql = sSql & "?, "
        sSql = sSql & "'" & "" & "', "
        sSql = sSql & "0.0,"
        sSql = sSql & "?, "
        sSql = sSql & "?, "
        sSql = sSql & "'" & "" & "', "
        sSql = sSql & ASB.ToString & ", "
        sSql = sSql & Replace(ADauer.ToString, ",", ".").ToString & ", "
        sSql = sSql & ARefId.ToString & ", "
        ' TA50_Terminal takes the host name rather than a passed terminal value.
        sSql = sSql & "'" & G_HostName & "', "
        sSql = sSql & AUA51ID.ToString & ", "
        sSql = sSql & Replace(ATRMan, ",", ".").ToString & ", "
        sSql = sSql & "?, "
        sSql = sSql & "?, "
        ' Creation and change time share one timestamp on insert.
        sSql = sSql & "'" & sNow & "', "
        sSql = sSql & "'" & sNow & "', "
        sSql = sSql & "'" & Gs_User & "'"
        sSql = sSql & ")"

        Try
            ' A command passed in is reused and stays with the caller. When Nothing is passed, one
            ' is created here, disposed below, and the ByRef argument is reset to Nothing.
            If ASqlCmd Is Nothing Then
                ASqlCmd = DBCon.CreateCommand
                bDel = True
            End If
            ASqlCmd.CommandText = sSql
            ' A reused command may still hold parameters from an earlier statement. Clearing them
            ' keeps the count matching the eight ? marks.
            ASqlCmd.Parameters.Clear()
            AddTextParameter(ASqlCmd, ABelegNr)
            AddTextParameter(ASqlCmd, ARueckNr)
            AddTextParameter(ASqlCmd, AStatus)
            AddTextParameter(ASqlCmd, AHerkunft)
            AddTextParameter(ASqlCmd, AEntlohnung)
            AddTextParameter(ASqlCmd, APlatzIst)
            AddTextParameter(ASqlCmd, ATA11Nr)
            AddTextParameter(ASqlCmd, ACharge)
            ASqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            bRet = False
            ' The failed SQL is kept in GCLV_Msg under "_Msg1" before OnErrorMsg carries the
            ' exception and Axmld_S903 to listeners.
            SystemConfig.GCLV_Msg.Put(sSql, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.TA50_Insert", ex, "ks001.TA50_Insert", "MSG00xx", sSql, "", Axmld_S903)
        End Try
        If bDel Then
            ASqlCmd.Dispose()
            ASqlCmd = Nothing
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Sets the surcharge type and amount on TA50 rows at the exact DatumTS of the person and
    ''' document, and only on rows whose TA50_Auf_Stat is '30'. Rows in any other status are
    ''' untouched. Zero matches still return True, and an exception returns False.
    ''' </summary>
    Public Shared Function TA50_Update_Zus(ByVal ADateTS As Date, ByVal APersNr As Long,
                                                ByVal ABelegNr As String,
                                                ByVal AZusArt As String,
                                                ByVal ASollZus As Double,
                                                ByRef ASqlCmd As IDbCommand,
                            ByRef Axmld_S903 As XmlDocument) As Boolean
        TA50_Update_Zus = True
        Dim sSql As String
        Dim sNow As String = ""
        Dim sDatumTS As String
        Dim bDel As Boolean = False

        sDatumTS = DaltetecHelper.GetDate(3, ADateTS, G_SepDate, G_SepTime, True)
        sNow = DaltetecHelper.GetDate(3, Now, G_SepDate, G_SepTime, True)

        sSql = "Update  TA50_FAErfassung Set "
        sSql = sSql & " TA50_ZusArt = ?"
        sSql = sSql & " ,TA50_Zuschlag =" & Replace(ASollZus, ",", ".").ToString
        sSql = sSql & " ,TA50_Aenderung = '" & sNow & "'"
        sSql = sSql & " ,TA50_User = '" & Gs_User & "'"
        sSql = sSql & " where "
        sSql = sSql & "TA50_FirmaNR = '" & SystemConfig.G_Comp.Nr & "'"
        sSql = sSql & " and TA50_DatumTS = '" & sDatumTS & "'"
        sSql = sSql & " and TA50_Persnr = " & APersNr.ToString
        sSql = sSql & " and TA50_BelegNr = ?"
        sSql = sSql & " and TA50_Auf_Stat = '30'"

        Try
            ' Same command ownership as TA50_Insert: a passed command is reused with its
            ' parameters cleared, while a created one is disposed and reset.
            If ASqlCmd Is Nothing Then
                ASqlCmd = DBCon.CreateCommand
                bDel = True
            End If
            ASqlCmd.CommandText = sSql
            ASqlCmd.Parameters.Clear()
            ' AZusArt fills the first ? in the SET part and ABelegNr the second one in the WHERE
            ' part.
            AddTextParameter(ASqlCmd, AZusArt)
            AddTextParameter(ASqlCmd, ABelegNr)
            ASqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            TA50_Update_Zus = False
            SystemConfig.GCLV_Msg.Put(sSql, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.TA50_Update_Zus", ex, "ks001.TA50_Update_Zus", "MSG00xx", sSql, "", Axmld_S903)
        End Try
        If bDel Then
            ASqlCmd.Dispose()
            ASqlCmd = Nothing
        End If

    End Function


    ''' <summary>
    ''' Deletes every TA50 row of the company with this TA50_RefId. Errors are only logged, and the
    ''' caller gets no result. Rows written through TA50Write carry RefId 0, so an ARefId of 0
    ''' removes all of them for the company.
    ''' </summary>
    Shared Sub TA50Delete(ByVal ARefId As Long)
        Dim bRet As Boolean = True
        Dim sSql As String
        Dim xSqlCmd As IDbCommand = Nothing
        sSql = "Delete from TA50_FAErfassung where "
        sSql = sSql & " TA50_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sSql = sSql & " and TA50_RefId = " & ARefId.ToString

        Try
            xSqlCmd = DBCon.CreateCommand
            xSqlCmd.CommandText = sSql
            xSqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            RaiseEvent OnLog("ks001.TA50Delete", "IztErrLog", Now.ToString & "  --  Fehler bei Löschen von TA50_Buchung >" & ARefId.ToString & sSql & " MSG:" & ex.Message)
            bRet = False
        End Try
        If xSqlCmd IsNot Nothing Then xSqlCmd.Dispose()
    End Sub

    ''' <summary>
    ''' Adds an unnamed parameter holding AValue, with Nothing stored as "". Parameters are matched
    ''' to ? marks by position, so callers must add them in the order the marks appear in the SQL.
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal ACmd As IDbCommand, ByVal AValue As String)
        Dim xParam As IDbDataParameter = ACmd.CreateParameter()
        xParam.Value = If(AValue Is Nothing, "", AValue)
        ACmd.Parameters.Add(xParam)
    End Sub

End Class
