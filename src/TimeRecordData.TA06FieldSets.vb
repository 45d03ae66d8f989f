' Holds the shared database helpers for the TA06 work-step tables TA06_FAD1, TA06_FAD2 and
' TA06_FAD3, plus small helpers for TA20 and TA07_FAD1Zus. Each method builds its SQL as a literal
' string, doubling single quotes in text arguments, and runs it through ContentFormatter.SQLDirect
' or reads it through ContentFormatter.GetDataSql or GetSqlRef. A failed statement is stored in
' GCLV_Msg under "_Msg1" and reported through the OnErrorMsg event. The CollectionVars builders
' supply default field values for new records, and the CopyUpdate functions strip the fields a
' copied record must not inherit.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Globalization
Imports Advantage.Data.Provider

Partial Public Class TimeRecordData

    ''' <summary>
    ''' Writes actual times and persons to FAD3, then status, place and quantities to FAD2, then
    ''' copies both into FAD1 through a join. The order is required because the FAD1 statement reads
    ''' the values the two earlier statements have just written. On the first failing statement it
    ''' logs, raises OnErrorMsg and returns False without running the remaining ones; no rollback is
    ''' issued here.
    ''' </summary>
    Public Shared Function TA06UpdateBelegNr(ByVal APersNr As Long, ByVal ABelegNr As String, AStatus As String, ByVal ADateAnf As Object, ByVal ADateEnd As Object, APersnr_Start As Long, APersNr_End As Long, AMengeGut As Double, AMengeAus As Double, AArbPlatz As String, ByVal AChanged As Boolean, ByRef Axmld_S903 As XmlDocument, ByRef ASqlCmd As IDbCommand) As Boolean
        Dim lRetB As Boolean = True
        Dim lWhere As String
        Dim lSql As String

        Dim lStartDatum As String = ""
        Dim lEndDatum As String = ""
        Dim lAenderung As String
        Dim corrEUSind As Boolean = False
        ' A DateTime set to Nothing holds its default value, so a date argument equal to that
        ' default is treated like DBNull and written as NULL instead of as a real time.
        Dim lNullDat As DateTime = Nothing

        Dim lMengeIst As Double = 0

        ' One timestamp serves the whole call: it is written to FAD2 and then used as the join
        ' filter in the FAD1 statement, so that statement matches only the FAD2 row stamped by
        ' this call.
        lAenderung = DaltetecHelper.GetDate(3, Now, G_SepDate, G_SepTime, True)

        'Datumsformat ermitteln 
        If ADateAnf Is DBNull.Value = False Then
            lStartDatum = DaltetecHelper.GetDate(3, ADateAnf, G_SepDate, G_SepTime, True)
            If ADateAnf = lNullDat Then lStartDatum = ""
        End If
        If ADateEnd Is DBNull.Value = False Then
            lEndDatum = DaltetecHelper.GetDate(3, ADateEnd, G_SepDate, G_SepTime, True)
            If ADateEnd = lNullDat Then lEndDatum = ""
        End If

        ' The self-assignment of TA06_Anlage changes nothing; it only gives the SET list a first
        ' item so every later clause can start with a comma.
        lSql = "Update TA06_FAD3 set TA06_Anlage = TA06_Anlage "
        '2021-11-18 geändert da StartTerminIst immer gesetzt wurde
        If lStartDatum.Length > 0 Then
            lSql &= ", TA06_StartTerm_Ist = '" & lStartDatum & "' "
            lSql &= ", TA06_StartPersNr = " & APersnr_Start.ToString
        Else
            ' Without a start date, both the actual start time and the start person are cleared,
            ' so a stale start is not kept; the end fields below follow the same rule.
            lSql &= ", TA06_StartTerm_Ist = NULL"
            lSql &= ", TA06_StartPersNr = 0"
        End If


        '2021-11-18 geändert da EndTerminIst immer gesetzt wurde
        If lEndDatum.Length > 0 Then
            lSql &= ", TA06_EndTerm_Ist = '" & lEndDatum & "' "
            lSql &= ", TA06_EndPersNr = " & APersNr_End.ToString
        Else
            lSql &= ", TA06_EndTerm_Ist = NULL"
            lSql &= ", TA06_EndPersNr = 0"
        End If

        ' The actual person is written on every call, whether AChanged is set or not.
        lSql &= ", TA06_Ist_PersNr = " & APersNr.ToString
        ' In FAD3 the change stamp and user are written only for a change; in FAD2 the stamp is
        ' written on every call.
        If AChanged Then
            lSql &= ", TA06_Aenderung = '" & lAenderung & "' "
            lSql &= ", TA06_User = '" & G_User.UserId & "' "
        End If
        lSql &= " where "
        lSql &= "TA06_FirmaNR ='" & G_Comp.Nr & "' "
        lSql &= "and TA06_BelegNr = '" & Replace(ABelegNr, "'", "''") & "' "
        Dim lMsg As String = "MSG0029"
        ' A non-empty result from SQLDirect is treated as failure; an empty string means the
        ' statement ran.
        lMsg = ContentFormatter.SQLDirect(lSql, "ks001.TA06UpdateBelegNr TA06_FAD3", ASqlCmd, lMsg, False)
        If lMsg.Length > 0 Then
            lRetB = False
            GCLV_Msg.Put(lSql, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.TA06UpdateBelegNr", Nothing, "ks001.TA06UpdateBelegNr FAD3", "MSG0029", lSql, "", Axmld_S903)
            Return lRetB
        End If

        ' FAD2 status is reset to 0, and the order status only ever rises: the CASE keeps the
        ' stored value unless it sorts below AStatus, compared as text, so stored '3' with AStatus
        ' '5' becomes '5', while stored '7' stays '7'.
        lSql = "Update TA06_FAD2 set TA06_Status= 0 "
        lSql &= " ,TA06_Auf_Stat = "
        lSql &= " Case when (Ta06_Auf_Stat < '" & Replace(AStatus, "'", "''") & "' ) then '" & Replace(AStatus, "'", "''") & "' else ta06_auf_stat  end"
        If lStartDatum.Length > 0 Then
            ' The actual workplace is written only when a start date exists and a place was
            ' passed; otherwise the stored place is kept.
            If AArbPlatz.Length > 0 Then lSql &= ", TA06_Platz_ist = '" & Replace(AArbPlatz, "'", "''") & "'"
        End If
        ' Quantities are written only when good plus scrap is above zero, so a call with 0 and 0
        ' leaves booked quantities untouched. For 8 good and 2 scrap, TA06_Ist_Me becomes 10.
        If AMengeGut + AMengeAus > 0 Then
            lMengeIst = AMengeGut + AMengeAus
            ' Replace turns the Double into text using the current culture and then swaps a
            ' decimal comma for a dot, so 2,5 becomes the SQL number 2.5.
            lSql &= ", TA06_Ist_Me =" & Replace(lMengeIst, ",", ".").ToString
            lSql &= ", TA06_Ist_Me_Gut =" & Replace(AMengeGut, ",", ".").ToString
            lSql &= ", TA06_Ist_Me_Aus =" & Replace(AMengeAus, ",", ".").ToString
        End If
        ' This stamp is written unconditionally because the FAD1 statement joins on
        ' b.TA06_Aenderung equal to this value; without it FAD1 would never be updated.
        lSql &= ", TA06_Aenderung = '" & lAenderung & "' "
        If AChanged Then
            lSql &= ", TA06_User = '" & G_User.UserId & "' "
        End If
        lSql &= " where "
        lSql &= "TA06_FirmaNR ='" & G_Comp.Nr & "' "
        lSql &= "and TA06_BelegNr = '" & Replace(ABelegNr, "'", "''") & "' "
        lMsg = "MSG0029"
        lMsg = ContentFormatter.SQLDirect(lSql, "ks001.TA06UpdateBelegNr", ASqlCmd, lMsg, False)
        If lMsg.Length > 0 Then
            lRetB = False
            GCLV_Msg.Put(lSql, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.TA06UpdateBelegNr", Nothing, "ks001.TA06UpdateBelegNr FAD2", "MSG0029", lSql, "", Axmld_S903)
            Return lRetB
        End If

        ' FAD1 takes order status, status and actual place from FAD2 and the actual persons and
        ' times from FAD3. If the FAD2 update matched no row, the join finds nothing and FAD1
        ' stays unchanged.
        lSql = "Update TA06_FAD1 set TA06_Auf_Stat = b.TA06_Auf_Stat "
        lSql &= " ,TA06_Status = b.TA06_Status"
        lSql &= " ,TA06_Platz_Ist = b.TA06_Platz_Ist "
        lSql &= " ,TA06_Ist_PersNr = c.TA06_Ist_PersNr"
        lSql &= " ,TA06_StartPersNr = c.TA06_StartPersNr"
        lSql &= " ,TA06_StartTerm_Ist = c.TA06_StartTerm_Ist"
        lSql &= " ,TA06_EndPersNr = c.TA06_EndPersNr"
        lSql &= " ,TA06_EndTerm_Ist = c.TA06_EndTerm_Ist"
        lSql &= " from TA06_FAD1 as a "
        lSql &= " inner join TA06_FAD2 as b on b.TA06_FirmaNr = a.TA06_FirmaNr and b.TA06_BelegNr = a.TA06_BelegNr "
        lSql &= " and b.TA06_FirmaNr = '" & G_Comp.Nr & "'"
        lSql &= " and b.TA06_BelegNr = '" & Replace(ABelegNr, "'", "''") & "' "
        lSql &= " and b.TA06_Aenderung ='" & lAenderung & "'"
        lSql &= " inner join TA06_FAD3 as c on c.TA06_FirmaNr = b.TA06_FirmaNr and c.TA06_BelegNr = b.TA06_BelegNr "
        lMsg = "MSG0029"
        lMsg = ContentFormatter.SQLDirect(lSql, "ks001.TA06UpdateBelegNr TA06_FAD1", ASqlCmd, lMsg, False)
        If lMsg.Length > 0 Then
            lRetB = False
            GCLV_Msg.Put(lSql, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.TA06UpdateBelegNr", Nothing, "ks001.TA06UpdateBelegNr FAD1", "MSG0029", lSql, "", Axmld_S903)
            Return lRetB
        End If

        Return lRetB

    End Function

    ''' <summary>
    ''' Builds one UPDATE for the table behind Adr. Every column gets its new value from ACl by
    ''' column name, and the WHERE clause uses the primary-key columns with the row's current
    ''' values. It returns False for a Nothing row, for a numeric value that cannot be parsed, or
    ''' when SQLDirect reports an error.
    ''' </summary>
    Public Shared Function TA06UpdateClxxx(ByRef Adr As DataRow, ByRef ACl As CollectionVars) As Boolean

        Dim lRetB As Boolean = True
        Dim li As Integer

        Dim lSql As String
        Dim lWhere As String = ""
        Dim lFields As String = ""
        Dim lPart2 As String = ""
        Dim lPart3 As String
        Dim lSqlCmd As IDbCommand = Nothing

        Dim lDt As DataTable
        Dim lDc As DataColumn
        Dim lDc_Key As DataColumn
        Dim lStr2 As String
        Dim lFieldV As String
        Dim lFieldD As String = ""
        Dim lAenderung As String = DaltetecHelper.GetDate(3, Now, G_SepDate, G_SepTime, True)

        If Adr Is Nothing Then Return False

        lDt = Adr.Table
        For li = 0 To lDt.Columns.Count - 1
            lDc = lDt.Columns(li)
            lStr2 = ACl.GetValue(lDc.ColumnName)
            ' lFieldD holds the row's current value and is used only for the key condition, never
            ' for the new value.
            If Adr.Item(lDc.ColumnName) Is DBNull.Value = False Then lFieldD = Adr.Item(lDc.ColumnName)
            ' Any column whose name contains AENDERUNG gets the current timestamp, and any column
            ' whose name contains USER gets the current user id, whatever ACl holds for it.
            If InStr(lDc.ColumnName.ToUpper, "AENDERUNG") > 0 Then
                lStr2 = lAenderung
            End If
            If InStr(lDc.ColumnName.ToUpper, "USER") > 0 Then
                lStr2 = G_User.UserId
            End If
            lFieldV = lDc.ColumnName & " = "
            ' Numeric columns are recognised from the text of the type name: Decimal, Double,
            ' Int64, Int32 and Int16 are written unquoted. Every other type, including Single,
            ' Byte and DateTime, goes through the quoted branch.
            If InStr(lDc.DataType.ToString.ToUpper, "DECIMAL") > 0 = True Or
                InStr(lDc.DataType.ToString.ToUpper, "DOUBLE") > 0 = True Or
                InStr(lDc.DataType.ToString.ToUpper, "INT64") > 0 = True Or
                InStr(lDc.DataType.ToString.ToUpper, "INT32") > 0 = True Or
                InStr(lDc.DataType.ToString.ToUpper, "INT16") > 0 = True Then
                ' A blank numeric value becomes 0 rather than an empty literal.
                If Trim(lStr2).Length = 0 Then lStr2 = "0"
                Dim lNum As String = SqlNumLiteral(lStr2)
                ' An unparseable number stops the method before any SQL is run, and the column
                ' name is passed as the event detail.
                If lNum Is Nothing Then
                    RaiseEvent OnErrorMsg("ks001.TA06UpdateCl", Nothing, "ks001.TA06UpdateBelegNr", "MSG0029", lDc.ColumnName, "", Nothing)
                    Return False
                End If
                lFieldV &= lNum
                ' A key value that cannot be parsed leaves the condition as "column = " with
                ' nothing after it.
                Dim lKeyNum As String = SqlNumLiteral(lFieldD)
                If lKeyNum Is Nothing Then lKeyNum = ""
                lPart3 = lFieldV & lKeyNum
            Else
                ' In the text branch, both the key value and the new value are quoted with their
                ' single quotes doubled.
                lPart3 = lFieldV & "'" & Replace(lFieldD, "'", "''") & "'"
                lFieldV &= "'" & Replace(lStr2, "'", "''") & "'"
            End If

            lFields &= lFieldV

            ' Each primary-key column adds its condition, and the conditions are joined with " and
            ' " in column order.
            For Each lDc_Key In lDt.PrimaryKey
                If lDc.ColumnName = lDc_Key.ColumnName Then
                    If lWhere.Length > 0 Then lWhere &= " and "
                    lWhere &= lPart3
                End If
            Next

            ' A comma follows every assignment except the last one.
            If li < lDt.Columns.Count - 1 Then lFields &= ","

        Next

        lSql = " Update " & lDt.TableName & " Set "
        lSql &= lFields
        lSql &= " where "
        lSql &= lWhere
        Dim lMsg = "MSG0029"
        lMsg = ContentFormatter.SQLDirect(lSql, "ks001.TA06UpdateCl", Nothing, lMsg, False)
        If lMsg.Length > 0 Then
            lRetB = False
            GCLV_Msg.Put(lSql, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.TA06UpdateCl", Nothing, "ks001.TA06UpdateBelegNr", "MSG0029", lSql, "", Nothing)
        End If

        Return lRetB

    End Function

    ''' <summary>
    ''' Turns a numeric string into an invariant-culture SQL literal, or returns Nothing. A comma
    ''' becomes a dot first, so "1,5" gives "1.5". Decimal parsing is tried first to keep exact
    ''' digits; Double is the fallback for values out of Decimal range and is written with "R" so it
    ''' round-trips. NaN and infinity are rejected, so "1e400" gives Nothing. "1.234,5" becomes
    ''' "1.234.5", which fails both parsers.
    ''' </summary>
    Private Shared Function SqlNumLiteral(AValue As String) As String
        Dim lText As String = Replace(AValue, ",", ".")
        Dim lDec As Decimal
        If Decimal.TryParse(lText, NumberStyles.Float, CultureInfo.InvariantCulture, lDec) Then
            Return lDec.ToString(CultureInfo.InvariantCulture)
        End If
        Dim lDbl As Double
        If Double.TryParse(lText, NumberStyles.Float, CultureInfo.InvariantCulture, lDbl) AndAlso Not Double.IsNaN(lDbl) AndAlso Not Double.IsInfinity(lDbl) Then
            Return lDbl.ToString("R", CultureInfo.InvariantCulture)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets only the system status of the FAD1 row for the current company and document number.
    ''' FAD2 and FAD3 are not touched.
    ''' </summary>
    Public Shared Function TA06UpdateStatSys(ABelegNr As String, ASysStat As String) As Boolean
        Dim lRetB As Boolean = True

        Dim lSql As String
        Dim lSqlCmd As IDbCommand = Nothing

        Dim lAenderung As String = DaltetecHelper.GetDate(5, Now, G_SepDate, G_SepTime, True)

        lSql = "Update TA06_FAD1 set "
        lSql &= " TA06_Sys_Stat = '" & Replace(ASysStat, "'", "''") & "'"
        lSql &= " where "
        lSql &= "TA06_FirmaNR = '" & G_Comp.Nr & "'"
        lSql &= " and TA06_BelegNR = '" & Replace(ABelegNr, "'", "''") & "' "

        Dim lMsg = "MSG00xx"
        lMsg = ContentFormatter.SQLDirect(lSql, "ks001.TA06UpdateStatSys", Nothing, lMsg, False)
        If lMsg.Length > 0 Then
            lRetB = False
            GCLV_Msg.Put(lSql, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.TA06UpdateStatSys", Nothing, "ks001.TA06UpdateStatSys", "MSG0029", lSql, "", Nothing)
        End If

        Return lRetB
    End Function

    ''' <summary>
    ''' Returns the operation number for a new step of order AFANr, defaulting to "0010" when the
    ''' order has no rows. The top row by descending TA06_FA_AgNr is the last step. If its target
    ''' place equals APlatz, that number is reused. Otherwise it is increased by 10 and formatted
    ''' with a mask as long as the old value, so "0030" gives 40 with mask "&amp;&amp;&amp;&amp;". A
    ''' non-numeric last number leaves the result at "0010".
    ''' </summary>
    Public Shared Function TA06GetAgNrLast(AFANr As String, APlatz As String) As String
        Dim lRet As String = "0010"
        Dim lDA As Object = Nothing
        Dim lDsTA06 As DataSet = Nothing
        Dim lDtTA06 As DataTable = Nothing
        Dim lDr As DataRow = Nothing
        Dim lSql As String = ""
        Dim lStrX As String = ""
        Dim lLen As Integer = 0
        ' The mask has seven characters, so Mid can shorten it to at most seven.
        Dim lFmt As String = "&&&&&&&"

        lSql = "Select Top 1 TA06_FA_AgNr,TA06_Platz_Soll from TA06_FAD1 where "
        lSql &= " TA06_FirmaNr = '" & G_Comp.Nr & "' "
        lSql &= " and TA06_FA_Nr = '" & Replace(AFANr, "'", "''") & "' "
        lSql &= " order by TA06_FA_AgNr desc "
        lDsTA06 = ContentFormatter.GetDataSql("TA06", lSql, lDA, Nothing, "", Nothing)

        If lDsTA06 IsNot Nothing Then
            lDtTA06 = lDsTA06.Tables("TA06")
            If lDtTA06 IsNot Nothing Then
                If lDtTA06.Rows.Count > 0 Then
                    lDr = lDtTA06.Rows(0)
                    lStrX = lDr("TA06_FA_AgNr")
                    lLen = lStrX.Length
                    If lDr("TA06_Platz_Soll") = APlatz Then
                        lStrX = ""
                        lRet = lDr("TA06_FA_AgNr")
                    End If
                End If
            End If
        End If
        If lStrX.Length > 0 Then
            If IsNumeric(lStrX) Then
                lStrX = CInt(lStrX) + 10
                lFmt = Mid(lFmt, 1, lLen)
                lRet = DaltetecHelper.StrNumFmt(lStrX, lFmt)
            End If
        End If

        Return lRet

    End Function

    ''' <summary>
    ''' Finds the highest TA06_FA_Sort among FAD1 rows whose document number starts with ABelegNr
    ''' and returns it plus one, formatted with "&amp;&amp;". An empty stored value counts as 0, and
    ''' when no row matches the result is "01".
    ''' </summary>
    Public Shared Function TA06GetSortNrxxx(ABelegNr As String) As String

        Dim lRet As String = ""

        Dim lDA As Object = Nothing
        Dim lDsTA06 As DataSet = Nothing
        Dim lDtTA06 As DataTable = Nothing
        Dim lDrTA06 As DataRow = Nothing
        Dim lCmdTA06 As IDbCommand = Nothing
        Dim lSql As String = ""
        Dim lLong As Long
        Dim lStr As String

        lSql = "Select Top 1 TA06_FA_Sort from TA06_FAD1 where "
        lSql &= "TA06_FirmaNr = '" & G_Comp.Nr & "' "
        lSql &= " and TA06_Belegnr like '" & Replace(ABelegNr, "'", "''") & "%' "
        lSql &= " order by TA06_FA_Sort desc "
        If GetSqlRef("TA06_FAD1", lSql, lDsTA06, lDA, lCmdTA06) = True Then
            If lDsTA06 IsNot Nothing Then
                lDtTA06 = lDsTA06.Tables("TA06_FAD1")
                If lDtTA06 IsNot Nothing Then
                    If lDtTA06.Rows.Count > 0 Then
                        lDrTA06 = lDtTA06.Rows(0)
                        lRet = lDrTA06("TA06_FA_Sort")
                        If lRet.Length = 0 Then lRet = "0"
                        lLong = CInt(lRet)
                        lLong += 1
                        lStr = lLong.ToString
                        lRet = DaltetecHelper.StrNumFmt(lStr, "&&")
                    End If
                End If
            End If
        End If
        If lRet.Length = 0 Then lRet = "01"

        Return lRet

    End Function

    ''' <summary>
    ''' Builds the default field set for a complete TA06 record: the company number and current user
    ''' are filled in, numeric fields start at "0", text and date fields are empty, and TA06_MATBUCH
    ''' starts at "1".
    ''' </summary>
    Public Shared Function TA06_GetClv() As CollectionVars
        Dim lCVx As New CollectionVars("")
        lCVx.Put(G_Comp.Nr, "TA06_FIRMANR")
        lCVx.Put("", "TA06_FA_ART")
        lCVx.Put("0", "TA06_FA_SORT")
        lCVx.Put("", "TA06_AGBEZ")
        lCVx.Put("", "TA06_KOMMENTAR")
        lCVx.Put("", "TA06_ERPNR")
        lCVx.Put("", "TA06_PLATZ_SOLL")
        lCVx.Put("", "TA06_PLATZ_IST")
        lCVx.Put("", "TA06_GRUPPENR")
        lCVx.Put("", "TA06_ARTIKELNR")
        lCVx.Put("", "TA06_VAR1")
        lCVx.Put("", "TA06_VAR1BEZ")
        lCVx.Put("", "TA06_RUECKART")
        lCVx.Put("", "TA06_MEEINHEIT")
        lCVx.Put("0", "TA06_MEFAKTOR")
        lCVx.Put("0", "TA06_SOLL_ME")
        lCVx.Put("0", "TA06_ME_MINPRO")
        lCVx.Put("0", "TA06_ME_PLUS")
        lCVx.Put("0", "TA06_IST_ME")
        lCVx.Put("0", "TA06_IST_ME_GUT")
        lCVx.Put("0", "TA06_IST_ME_AUS")
        lCVx.Put("0", "TA06_IST_PERSNR")
        lCVx.Put("0", "TA06_ISTZEIT")
        lCVx.Put("", "TA06_ZUSART")
        lCVx.Put("0", "TA06_TE_SOLL")
        lCVx.Put("0", "TA06_TE")
        lCVx.Put("0", "TA06_TE1")
        lCVx.Put("0", "TA06_TR")
        lCVx.Put("0", "TA06_TR1")
        lCVx.Put("", "TA06_TRGRWECHSEL")
        lCVx.Put("", "TA06_TRGRNR")
        lCVx.Put("0", "TA06_ZYKLZEIT")
        lCVx.Put("", "TA06_QSKN")
        lCVx.Put("", "TA06_STARTTERM_PLAN")
        lCVx.Put("", "TA06_ENDTERM_PLAN")
        lCVx.Put("", "TA06_STARTTERM_IST")
        lCVx.Put("0", "TA06_STARTPERSNR")
        lCVx.Put("", "TA06_ENDTERM_IST")
        lCVx.Put("0", "TA06_ENDPERSNR")
        lCVx.Put("", "TA06_WERKZEUGNR")
        lCVx.Put("", "TA06_MAT01")
        lCVx.Put("", "TA06_MAT02")
        lCVx.Put("1", "TA06_MATBUCH")
        lCVx.Put("", "TA06_NC_PROG")
        lCVx.Put("", "TA06_NC_STATUS")
        lCVx.Put("", "TA06_LAGERPLATZ")
        lCVx.Put("", "TA06_WAGENNR")
        lCVx.Put("0", "TA06_FREIGABE")
        lCVx.Put("0", "TA06_GEN_STAT")
        lCVx.Put("0", "TA06_AUF_STAT")
        lCVx.Put("0", "TA06_SYS_STAT")
        lCVx.Put("0", "TA06_STATUS")
        lCVx.Put("0", "TA06_INAKTIV")
        lCVx.Put("", "TA06_HERKUNFT")
        lCVx.Put("", "TA06_LOHNGRP")
        lCVx.Put("0", "TA06_TEZB")
        lCVx.Put("0", "TA06_TRZB")
        lCVx.Put("0", "TA06_TE2")
        lCVx.Put("0", "TA06_TE2ZB")
        lCVx.Put("0", "TA06_TE2_SOLL")
        lCVx.Put("0", "TA06_PRKN1")
        lCVx.Put("0", "TA06_PRKN2")
        lCVx.Put("", "TA06_TVLT")
        lCVx.Put("", "TA06_TVLTGrp")
        lCVx.Put("", "TA06_ErpNr1")
        lCVx.Put("", "TA06_ErpNr2")
        lCVx.Put("", "TA06_ANLAGE")
        lCVx.Put("", "TA06_AENDERUNG")
        lCVx.Put(G_User.UserId, "TA06_USER")
        Return lCVx

    End Function

    ''' <summary>
    ''' Returns a new CollectionVars with every field of AClv_TA06 except the three empty Case
    ''' groups. These cover creation, order and system status, inactive flag, actual time, actual
    ''' place and quantities, actual person, and actual start and end with their persons. A copied
    ''' record therefore starts without the source's progress or creation stamp.
    ''' </summary>
    Public Shared Function TA06_CopyUpdate(ByRef AClv_TA06 As CollectionVars) As CollectionVars

        Dim lCvX As New CollectionVars("")      'temp.Collectionvars
        Dim li As Integer
        Dim lVar As Vars
        Dim lFn As String


        For li = 0 To AClv_TA06.Countx - 1
            lVar = AClv_TA06.GetVars(li)
            lFn = lVar.FieldName.ToUpper
            Select Case lFn
                Case "TA06_ANLAGE",
                    "TA06_AUF_STAT",
                    "TA06_SYS_STAT",
                    "TA06_INAKTIV",
                    "TA06_ISTZEIT"
                Case "TA06_PLATZ_IST",
                    "TA06_IST_ME",
                    "TA06_IST_ME_GUT",
                    "TA06_IST_ME_AUS",
                    "TA06_IST_PERSNR"
                Case "TA06_STARTTERM_IST",
                    "TA06_STARTPERSNR",
                    "TA06_ENDTERM_IST",
                    "TA06_ENDPERSNR"

                Case Else
                    lCvX.Put(lVar.Value, lVar.FieldName)
            End Select
        Next

        Return lCvX
    End Function

    ''' <summary>
    ''' GetClv2 and GetClv3 split the fields of TA06_GetClv between them with the same defaults, and
    ''' share only company, creation, change and user. This set holds the planning, quantity,
    ''' time-element and status fields.
    ''' </summary>
    Public Shared Function TA06_GetClv2() As CollectionVars
        Dim lCVx As New CollectionVars("")
        lCVx.Put(G_Comp.Nr, "TA06_FIRMANR")
        'Aufspaltung
        lCVx.Put("0", "TA06_FA_SORT")
        lCVx.Put("", "TA06_FA_ART")
        lCVx.Put("", "TA06_RUECKART")
        lCVx.Put("", "TA06_AGBEZ")
        lCVx.Put("", "TA06_PLATZ_SOLL")
        lCVx.Put("", "TA06_ERPNR")
        lCVx.Put("", "TA06_QSKN")
        lCVx.Put("0", "TA06_SOLL_ME")
        lCVx.Put("0", "TA06_MEFAKTOR")
        lCVx.Put("", "TA06_PLATZ_IST") 'muss leer sein
        lCVx.Put("0", "TA06_IST_ME") 'muss leer sein 
        lCVx.Put("0", "TA06_IST_ME_GUT") 'muss leer sein 
        lCVx.Put("0", "TA06_IST_ME_AUS") 'muss leer sein

        lCVx.Put("0", "TA06_TE_SOLL")
        lCVx.Put("0", "TA06_TE")
        lCVx.Put("0", "TA06_TEZB") 'meldungsgleich
        lCVx.Put("0", "TA06_TE1")
        lCVx.Put("0", "TA06_TR")
        lCVx.Put("0", "TA06_TRZB") 'meldungsgleich
        lCVx.Put("0", "TA06_TR1")
        lCVx.Put("", "TA06_HERKUNFT") 'meldungsgleich
        lCVx.Put("0", "TA06_INAKTIV")
        lCVx.Put("0", "TA06_GEN_STAT")
        lCVx.Put("0", "TA06_STATUS")
        lCVx.Put("0", "TA06_FREIGABE")
        lCVx.Put("0", "TA06_AUF_STAT")
        lCVx.Put("0", "TA06_SYS_STAT")
        lCVx.Put("", "TA06_ANLAGE")
        lCVx.Put("", "TA06_AENDERUNG")
        lCVx.Put(G_User.UserId, "TA06_USER")
        Return lCVx

    End Function

    ''' <summary>
    ''' This set holds the remaining TA06 fields: plan and actual dates and persons, article and
    ''' variant, materials, tools, NC data and comment.
    ''' </summary>
    Public Shared Function TA06_GetClv3() As CollectionVars
        Dim lCVx As New CollectionVars("")
        lCVx.Put(G_Comp.Nr, "TA06_FIRMANR")
        lCVx.Put("", "TA06_ErpNr1")
        lCVx.Put("", "TA06_ErpNr2")
        lCVx.Put("", "TA06_STARTTERM_PLAN")
        lCVx.Put("", "TA06_ENDTERM_PLAN")
        lCVx.Put("0", "TA06_IST_PERSNR")
        lCVx.Put("0", "TA06_ISTZEIT")
        lCVx.Put("", "TA06_STARTTERM_IST")
        lCVx.Put("0", "TA06_STARTPERSNR")
        lCVx.Put("", "TA06_ENDTERM_IST")
        lCVx.Put("0", "TA06_ENDPERSNR")
        lCVx.Put("", "TA06_GRUPPENR")
        lCVx.Put("", "TA06_ARTIKELNR")
        lCVx.Put("", "TA06_VAR1")
        lCVx.Put("", "TA06_VAR1BEZ")
        lCVx.Put("", "TA06_MEEINHEIT")
        lCVx.Put("0", "TA06_TE2")
        lCVx.Put("0", "TA06_TE2ZB")
        lCVx.Put("0", "TA06_TE2_SOLL")
        lCVx.Put("0", "TA06_ME_MINPRO")
        lCVx.Put("0", "TA06_ME_PLUS")
        lCVx.Put("", "TA06_TRGRWECHSEL")
        lCVx.Put("", "TA06_TRGRNR")
        lCVx.Put("", "TA06_TVLT")
        lCVx.Put("", "TA06_TVLTGrp")
        lCVx.Put("", "TA06_ZUSART")
        lCVx.Put("", "TA06_LOHNGRP")
        lCVx.Put("0", "TA06_PRKN1")
        lCVx.Put("0", "TA06_PRKN2")
        lCVx.Put("1", "TA06_MATBUCH")
        lCVx.Put("", "TA06_MAT01")
        lCVx.Put("", "TA06_MAT02")
        lCVx.Put("", "TA06_LAGERPLATZ")
        lCVx.Put("", "TA06_WAGENNR")
        lCVx.Put("", "TA06_WERKZEUGNR")
        lCVx.Put("0", "TA06_ZYKLZEIT")
        lCVx.Put("", "TA06_NC_PROG")
        lCVx.Put("", "TA06_NC_STATUS")
        lCVx.Put("", "TA06_KOMMENTAR")
        lCVx.Put("", "TA06_AENDERUNG")
        lCVx.Put("", "TA06_ANLAGE")
        lCVx.Put(G_User.UserId, "TA06_USER")
        Return lCVx

    End Function

    ''' <summary>
    ''' Builds the default field set for a TA20 record, with company and current user filled in and
    ''' the price starting at "0".
    ''' </summary>
    Public Shared Function TA20_GetClv() As CollectionVars
        Dim lCVx As New CollectionVars("")
        lCVx.Put(G_Comp.Nr, "TA20_FIRMANR")
        lCVx.Put("", "TA20_NR")
        lCVx.Put("", "TA20_BEZ")
        lCVx.Put("", "TA20_ARTGR")
        lCVx.Put("", "TA20_ZEICHNR")
        lCVx.Put("", "TA20_NR")
        lCVx.Put("", "TA20_NR")
        lCVx.Put("", "TA20_ARTGR2")
        lCVx.Put("", "TA20_RUECKART")
        lCVx.Put("0", "TA20_Preis")
        lCVx.Put("", "TA20_ANLAGE")
        lCVx.Put("", "TA20_AENDERUNG")
        lCVx.Put(G_User.UserId, "TA20_USER")
        Return lCVx

    End Function

    ''' <summary>
    ''' Copies every field of AClv_TA20 except TA20_ANLAGE, so the copy does not take over the
    ''' source's creation value.
    ''' </summary>
    Public Shared Function TA20_CopyUpdate(ByRef AClv_TA20 As CollectionVars) As CollectionVars

        Dim lCvX As New CollectionVars("")
        Dim li As Integer
        Dim lVar As Vars
        Dim lFn As String


        For li = 0 To AClv_TA20.Countx - 1
            lVar = AClv_TA20.GetVars(li)
            lFn = lVar.FieldName.ToUpper
            Select Case lFn
                Case "TA20_ANLAGE"
                Case Else
                    lCvX.Put(lVar.Value, lVar.FieldName)
            End Select
        Next

        Return lCvX
    End Function

    ''' <summary>
    ''' Returns the first TA07_FAD1Zus row for the current company, document number and type, or
    ''' Nothing when the query returns no data or no rows. ABelegNr is passed ByRef but is only
    ''' read.
    ''' </summary>
    Public Shared Function TA07Get(ByRef ABelegNr As String, ATyp As String) As DataRow
        Dim lRet As DataRow = Nothing
        Dim lSql As String
        Dim lDA As Object = Nothing
        Dim lDsTA07 As DataSet = Nothing
        Dim lDtTA07 As DataTable = Nothing
        Dim lDrTA07 As DataRow = Nothing

        lSql = "Select * from TA07_FAD1Zus where "
        lSql &= " TA07_FirmaNr = '" & G_Comp.Nr & "' "
        lSql &= " and  TA07_BelegNr = '" & Replace(ABelegNr, "'", "''") & "'"
        lSql &= " and  TA07_Typ = '" & Replace(ATyp, "'", "''") & "'"
        lDsTA07 = ContentFormatter.GetDataSql("TA07_FAD1Zus", lSql, lDA, Nothing, "", Nothing)
        If lDsTA07 IsNot Nothing Then
            lDtTA07 = lDsTA07.Tables("TA07_FAD1Zus")
            If lDtTA07 IsNot Nothing Then
                If lDtTA07.Rows.Count > 0 Then
                    lRet = lDtTA07.Rows(0)
                End If
            End If
        End If

        Return lRet

    End Function


End Class
