' Reads and writes rows of the TA06_FAD1 and TA06_FAD3 tables for the current company by building
' SQL text and running it on a command or through ContentFormatter.GetDataSql. Values are written
' straight into the text. QuoteSqlValue escapes text, SqlNumberValue formats the update's numbers,
' and the insert formats its own Double arguments. The two write methods use the command the
' caller passes in, or create one from SysVar.DBCon and dispose it afterwards. If running the
' statement fails, they return False and raise an event. The readers restrict every query to
' SystemConfig.G_Comp.Nr and return the first row found, or Nothing.
Option Strict Off
Option Explicit On

Imports SBSXLS.Excel
Imports SBSUNI
Imports Advantage.Data.Provider
Imports DALTETEC.Language
Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Public Class TimeRecordData


    ''' <summary>
    ''' Writes the editable columns of the TA06_FAD3 row named by the company number and AClv's
    ''' TA06_BELEGNR. Key names in AClv don't always match the column names: TA06_ME_MINPRO and
    ''' TA06_ME_PLUS fill TA06_Soll_ME_MinPro and TA06_Soll_ME_Plus. Returns True whenever the
    ''' statement ran, even if no row matched.
    ''' </summary>
    Public Shared Function TA06Update3(ByRef AClv As CollectionVars, ByRef ASqlCmd As System.Data.IDbCommand, ByRef Axmld_S903 As System.Xml.XmlDocument) As Boolean
        Dim RetVal As Boolean = True
        Dim SqlStmLoc As String
        Dim sDateLoc As String
        Dim OwnSqlCmds As Boolean = False

        sDateLoc = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        SqlStmLoc = ""
        Try
        ' The statement is assembled inside the Try, so a conversion error from SqlNumberValue on
        ' an empty or non-numeric field is caught and logged like a database error.
        SqlStmLoc = "Update TA06_FAD3 set "
        SqlStmLoc = SqlStmLoc & "TA06_ErpNr1 = '" & QuoteSqlValue(AClv.GetValue("TA06_ERPNR1")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_ErpNr2 = '" & QuoteSqlValue(AClv.GetValue("TA06_ERPNR2")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_StartTerm_Plan = '" & QuoteSqlValue(AClv.GetValue("TA06_STARTTERM_PLAN")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_EndTerm_Plan = '" & QuoteSqlValue(AClv.GetValue("TA06_ENDTERM_PLAN")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_GruppeNr = '" & QuoteSqlValue(AClv.GetValue("TA06_GRUPPENR")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_ArtikelNR = '" & QuoteSqlValue(AClv.GetValue("TA06_ARTIKELNR")) & "'"

        SqlStmLoc = SqlStmLoc & ",TA06_VAR1 = '" & QuoteSqlValue(AClv.GetValue("TA06_VAR1")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_VAR1BEZ = '" & QuoteSqlValue(AClv.GetValue("TA06_VAR1BEZ")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_MeEinheit = '" & QuoteSqlValue(AClv.GetValue("TA06_MEEINHEIT")) & "'"

        ' Numeric fields go in without quotes; SqlNumberValue turns a stored "12,5" into 12.5, so
        ' a decimal comma cannot split the SET list into an extra column.
        SqlStmLoc = SqlStmLoc & ",TA06_TE2 = " & SqlNumberValue(AClv.GetValue("TA06_TE2"))
        SqlStmLoc = SqlStmLoc & ",TA06_TE2ZB = " & SqlNumberValue(AClv.GetValue("TA06_TE2ZB"))
        SqlStmLoc = SqlStmLoc & ",TA06_TE2_SOLL = " & SqlNumberValue(AClv.GetValue("TA06_TE2_SOLL"))

        SqlStmLoc = SqlStmLoc + ",TA06_Soll_ME_MinPro = " + SqlNumberValue(AClv.GetValue("TA06_ME_MINPRO"))
        SqlStmLoc = SqlStmLoc + ",TA06_Soll_ME_Plus = " + SqlNumberValue(AClv.GetValue("TA06_ME_PLUS"))

        SqlStmLoc = SqlStmLoc & ",TA06_TrGrWechsel = '" & QuoteSqlValue(AClv.GetValue("TA06_TRGRWECHSEL")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_TRGrNR = '" & QuoteSqlValue(AClv.GetValue("TA06_TRGRNR")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_TVLT = '" & QuoteSqlValue(AClv.GetValue("TA06_TVLT")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_TVLTGrp = '" & QuoteSqlValue(AClv.GetValue("TA06_TVLTGRP")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_ZusArt = '" & QuoteSqlValue(AClv.GetValue("TA06_ZUSART")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_LohnGrp = '" & QuoteSqlValue(AClv.GetValue("TA06_LOHNGRP")) & "'"

        SqlStmLoc = SqlStmLoc & ",TA06_PrKn1 = '" & QuoteSqlValue(AClv.GetValue("TA06_PRKN1")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_PrKn2 = '" & QuoteSqlValue(AClv.GetValue("TA06_PRKN2")) & "'"

        SqlStmLoc = SqlStmLoc & ",TA06_MatBuch = '" & QuoteSqlValue(AClv.GetValue("TA06_MATBUCH")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_Mat01 = '" & QuoteSqlValue(AClv.GetValue("TA06_MAT01")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_Mat02 = '" & QuoteSqlValue(AClv.GetValue("TA06_MAT02")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_LagerPlatz = '" & QuoteSqlValue(AClv.GetValue("TA06_LAGERPLATZ")) & "'"

        SqlStmLoc = SqlStmLoc & ",TA06_WagenNr = '" & QuoteSqlValue(AClv.GetValue("TA06_WAGENNR")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_WerkzeugNr = '" & QuoteSqlValue(AClv.GetValue("TA06_WERKZEUGNR")) & "'"
        SqlStmLoc = SqlStmLoc + ",TA06_ZyklZeit = " + SqlNumberValue(AClv.GetValue("TA06_ZYKLZEIT"))
        SqlStmLoc = SqlStmLoc & ",TA06_NC_Prog = '" & QuoteSqlValue(AClv.GetValue("TA06_NC_PROG")) & "'"
        SqlStmLoc = SqlStmLoc & ",TA06_NC_Status ='" & QuoteSqlValue(AClv.GetValue("TA06_NC_STATUS")) & "'"

        SqlStmLoc = SqlStmLoc & ",TA06_Kommentar = '" & QuoteSqlValue(AClv.GetValue("TA06_KOMMENTAR")) & "'"
        ' The WHERE clause uses only company and document number, so every row sharing that pair
        ' receives the same values.
        SqlStmLoc = SqlStmLoc & " where "

        SqlStmLoc = SqlStmLoc & " TA06_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        SqlStmLoc = SqlStmLoc & " and TA06_BelegNr = '" & QuoteSqlValue(AClv.GetValue("TA06_BELEGNR")) & "' "

            ' A caller can pass a command to reuse it across calls; with Nothing, a new one is
            ' created on SysVar.DBCon and marked as owned so it is disposed below.
            If ASqlCmd Is Nothing Then
                ASqlCmd = SysVar.DBCon.CreateCommand
                OwnSqlCmds = True
            End If
            ' The values stand in the text, so a reused command's parameters must not go along.
            ASqlCmd.Parameters.Clear()
            ASqlCmd.CommandText = SqlStmLoc
            ASqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Any failure, duplicates included, makes the result False; only whether it is logged
            ' differs.
            RetVal = False
            If TypeOf (ex) Is SqlException Then
                Dim Srcex As SqlException = DirectCast(ex, SqlException)
                Select Case Srcex.Number
                    ' 2627 is SQL Server's unique-key violation number; such errors are left out
                    ' of the log.
                    Case 2627
                        'ignore Doubles
                    Case Else
                        ' The log entry holds the error message, a carriage return, then the full
                        ' statement text.
                        RaiseEvent OnLog("ks001.TA06Update3", "ErrLog", ex.Message & Chr(13) & SqlStmLoc)
                End Select
            Else
                ' Errors of any other type, for example a FormatException from SqlNumberValue, are
                ' always logged.
                RaiseEvent OnLog("ks001.TA06Update3", "ErrLog", ex.Message & Chr(13) & SqlStmLoc)
            End If
        End Try
        ' Only a command created here is disposed, and the ByRef argument is reset to Nothing.
        If OwnSqlCmds Then
            ASqlCmd.Dispose()
            ASqlCmd = Nothing
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Inserts a new TA06_FAD1 row of kind "07" based on Adr_TA06. Company, order, operation,
    ''' location, group, article, unit, setup-group and QS columns are copied from it. Sort number,
    ''' document number, description, person, addition type, times and good quantity come from the
    ''' arguments. Planned quantities and cycle time are zeroed, tooling and NC fields emptied, and
    ''' every status set to '0'. Returns False and raises OnErrorMsg when the insert fails.
    ''' </summary>
    Public Shared Function TA06_InsertZus(ByRef Adr_TA06 As DataRow, ByVal APersNr As Long, ByVal ASortNrNew As String,
                                          ByVal ABelegNrNew As String, ByVal ATE As Double, ByVal ATE1 As Double,
                                          ByVal ATR As Double, ByVal ATR1 As Double, ByVal AMengeIstGut As Double,
                                          ByVal AZusArt As String, ByVal AAgBez As String, ByRef ASqlCmd As IDbCommand, ByRef Axmld_S903 As System.Xml.XmlDocument) As Boolean
        Dim RetVal As Boolean = True
        Dim SqlStmLoc As String
        Dim sDateLoc As String
        Dim OwnSqlCmds As Boolean = False
        Dim sArtLoc As String = "07" 'Zusatz

        ' The creation and change stamps both use this single value, so the two columns are equal
        ' on the new row.
        sDateLoc = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        SqlStmLoc = ""
        ' The column list and the VALUES list below must keep the same order and count; adding a
        ' value to one without the other shifts every later column.
        SqlStmLoc = "INSERT INTO TA06_FAD1 ("
        SqlStmLoc = SqlStmLoc & "TA06_FirmaNr"
        SqlStmLoc = SqlStmLoc & ",TA06_FA_NR"
        SqlStmLoc = SqlStmLoc & ",TA06_FA_AgNr"
        SqlStmLoc = SqlStmLoc & ",TA06_FA_Sort"
        SqlStmLoc = SqlStmLoc & ",TA06_BelegNr"
        SqlStmLoc = SqlStmLoc & ",TA06_FA_Art"
        SqlStmLoc = SqlStmLoc & ",TA06_AgBez"
        SqlStmLoc = SqlStmLoc & ",TA06_ErpNR"
        SqlStmLoc = SqlStmLoc & ",TA06_Platz_Soll"
        SqlStmLoc = SqlStmLoc & ",TA06_Platz_Ist"
        SqlStmLoc = SqlStmLoc & ",TA06_GruppeNr"
        SqlStmLoc = SqlStmLoc & ",TA06_ArtikelNR"
        SqlStmLoc = SqlStmLoc & ",TA06_RueckArt"
        SqlStmLoc = SqlStmLoc & ",TA06_MeEinheit"
        SqlStmLoc = SqlStmLoc & ",TA06_MeFaktor"
        SqlStmLoc = SqlStmLoc & ",TA06_Soll_Me"
        SqlStmLoc = SqlStmLoc & ",TA06_Soll_ME_MinPro"
        SqlStmLoc = SqlStmLoc & ",TA06_Soll_ME_Plus"
        SqlStmLoc = SqlStmLoc & ",TA06_Ist_Me"
        SqlStmLoc = SqlStmLoc & ",TA06_Ist_Me_Gut"
        SqlStmLoc = SqlStmLoc & ",TA06_Ist_Me_Aus"
        SqlStmLoc = SqlStmLoc & ",TA06_Ist_PersNr"
        SqlStmLoc = SqlStmLoc & ",TA06_ZusArt"
        SqlStmLoc = SqlStmLoc & ",TA06_TE_Soll"
        SqlStmLoc = SqlStmLoc & ",TA06_TE"
        SqlStmLoc = SqlStmLoc & ",TA06_TE1"
        SqlStmLoc = SqlStmLoc & ",TA06_TR"
        SqlStmLoc = SqlStmLoc & ",TA06_TR1"
        SqlStmLoc = SqlStmLoc & ",TA06_TrGrWechsel"
        SqlStmLoc = SqlStmLoc & ",TA06_TRGrNR"
        SqlStmLoc = SqlStmLoc & ",TA06_ZyklZeit"
        SqlStmLoc = SqlStmLoc & ",TA06_QsKN"
        SqlStmLoc = SqlStmLoc & ",TA06_WerkzeugNr"
        SqlStmLoc = SqlStmLoc & ",TA06_Mat01"
        SqlStmLoc = SqlStmLoc & ",TA06_Mat02"
        SqlStmLoc = SqlStmLoc & ",TA06_NC_Prog"
        SqlStmLoc = SqlStmLoc & ",TA06_NC_Status"
        SqlStmLoc = SqlStmLoc & ",TA06_Freigabe"
        SqlStmLoc = SqlStmLoc & ",TA06_Gen_Stat"
        SqlStmLoc = SqlStmLoc & ",TA06_Auf_Stat"
        SqlStmLoc = SqlStmLoc & ",TA06_Sys_Stat"
        SqlStmLoc = SqlStmLoc & ",TA06_Status"
        SqlStmLoc = SqlStmLoc & ",TA06_Herkunft"
        SqlStmLoc = SqlStmLoc & ",TA06_Anlage"
        SqlStmLoc = SqlStmLoc & ",TA06_Aenderung "
        SqlStmLoc = SqlStmLoc & ",TA06_User"
        SqlStmLoc = SqlStmLoc & ") VALUES ("
        ' The text is built outside the Try, so a column missing from Adr_TA06 throws to the
        ' caller instead of returning False.
        SqlStmLoc = SqlStmLoc & "'" & QuoteSqlValue(Adr_TA06.Item("TA06_FirmaNr")) & "'"
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(Adr_TA06.Item("TA06_FA_NR")) & "'"
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(Adr_TA06.Item("TA06_FA_AgNr")) & "'"
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(ASortNrNew) & "'"
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(ABelegNrNew) & "'"
        SqlStmLoc = SqlStmLoc & ",'" & sArtLoc & "'" 'TA06_FA_Art'
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(AAgBez) & "'" 'TA06_AgBez
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(Adr_TA06.Item("TA06_ErpNR")) & "'"
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(Adr_TA06.Item("TA06_Platz_Soll")) & "'"
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(Adr_TA06.Item("TA06_Platz_Ist")) & "'"
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(Adr_TA06.Item("TA06_GruppeNr")) & "'"
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(Adr_TA06.Item("TA06_ArtikelNR")) & "'"
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(Adr_TA06.Item("TA06_RueckArt")) & "'"
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(Adr_TA06.Item("TA06_MeEinheit")) & "'"
        SqlStmLoc = SqlStmLoc & ",1" 'TA06_MeFaktor'
        SqlStmLoc = SqlStmLoc & ",0" 'TA06_Soll_Me'
        SqlStmLoc = SqlStmLoc & ",0" 'TA06_Soll_ME_MinPro'
        SqlStmLoc = SqlStmLoc & ",0" 'TA06_Soll_ME_Plus'
        ' Under Option Strict Off the Double becomes text in the current culture, and replacing
        ' the comma yields a SQL literal: 12.5 gives "12,5" under a German culture, then "12.5".
        ' The same quantity fills both total and good, with scrap 0.
        SqlStmLoc = SqlStmLoc & "," & Replace(AMengeIstGut, ",", ".").ToString  'TA06_Ist_Me'
        SqlStmLoc = SqlStmLoc & "," & Replace(AMengeIstGut, ",", ".").ToString  'TA06_Ist_Me_Gut'
        SqlStmLoc = SqlStmLoc & ",0" 'TA06_Ist_Me_Aus'
        SqlStmLoc = SqlStmLoc & "," & APersNr.ToString  'TA06_Ist_PersNr'
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(AZusArt) & "'" 'TA06_ZusArt'
        ' ATE fills both the target and the actual TE column.
        SqlStmLoc = SqlStmLoc & "," & Replace(ATE, ",", ".").ToString 'TA06_TE_Soll'
        SqlStmLoc = SqlStmLoc & "," & Replace(ATE, ",", ".").ToString 'TA06_TE'
        SqlStmLoc = SqlStmLoc & "," & Replace(ATE1, ",", ".").ToString 'TA06_TE1'
        SqlStmLoc = SqlStmLoc & "," & Replace(ATR, ",", ".").ToString 'TA06_TR'
        SqlStmLoc = SqlStmLoc & "," & Replace(ATR1, ",", ".").ToString 'TA06_TR1'
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(Adr_TA06.Item("TA06_TrGrWechsel")) & "'"
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(Adr_TA06.Item("TA06_TRGrNR")) & "'"
        SqlStmLoc = SqlStmLoc & ",0" 'TA06_ZyklZeit'
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(Adr_TA06.Item("TA06_QsKN")) & "'"
        SqlStmLoc = SqlStmLoc & ",'" & "" & "'" 'TA06_WerkzeugNr'
        SqlStmLoc = SqlStmLoc & ",'" & "" & "'" 'TA06_Mat01'
        SqlStmLoc = SqlStmLoc & ",'" & "" & "'" 'TA06_Mat02'
        SqlStmLoc = SqlStmLoc & ",'" & "" & "'" 'TA06_NC_Prog'
        SqlStmLoc = SqlStmLoc & ",'" & "" & "'" 'TA06_NC_Status'
        SqlStmLoc = SqlStmLoc & ",0" 'TA06_Freigabe'
        SqlStmLoc = SqlStmLoc & ",'0'" 'TA06_Gen_Stat'
        SqlStmLoc = SqlStmLoc & ",'0'" 'TA06_Auf_Stat'
        SqlStmLoc = SqlStmLoc & ",'0'" 'TA06_Sys_Stat'
        SqlStmLoc = SqlStmLoc & ",'0'" 'TA06_Status'
        SqlStmLoc = SqlStmLoc & ",'AU'" 'TA06_Herkunft'
        SqlStmLoc = SqlStmLoc & ",'" & sDateLoc & "'" 'TA06_Anlage'
        SqlStmLoc = SqlStmLoc & ",'" & sDateLoc & "'" 'TA06_Aenderung '
        SqlStmLoc = SqlStmLoc & ",'" & QuoteSqlValue(SysVar.Gs_User) & "'" 'TA06_User'
        SqlStmLoc = SqlStmLoc & ")"

        Try
            ' Same ownership rule as TA06Update3: only a command created here is disposed and
            ' reset below.
            If ASqlCmd Is Nothing Then
                ASqlCmd = SysVar.DBCon.CreateCommand
                OwnSqlCmds = True
            End If
            ASqlCmd.CommandText = SqlStmLoc
            ASqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            RetVal = False
            ' Both the message store and the error event receive the full statement text.
            SystemConfig.GCLV_Msg.Put(SqlStmLoc, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.TA06_InsertZus", ex, "ks001.TA06_InsertZus", "MSG00xx", SqlStmLoc, "", Axmld_S903)
        End Try

        If OwnSqlCmds Then
            ASqlCmd.Dispose()
            ASqlCmd = Nothing
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Looks up one row by document number through the table-valued function kstf_TA06Belegnr,
    ''' restricted to the current company. Returns the first row, or Nothing when GetDataSql gives
    ''' no data set, no TA06_FAD1 table, or no rows. ADA is passed to GetDataSql unchanged.
    ''' </summary>
    Public Shared Function TA06Get(ByVal ABelegnummer As String, Optional ByRef ADA As Object = Nothing) As DataRow
        Dim rc As DataRow = Nothing
        Dim sSql As String
        Dim ds As DataSet = Nothing
        Dim tab As DataTable = Nothing
        Dim row As DataRow = Nothing

        sSql = "Select * from ksmaster.dbo.kstf_TA06Belegnr ( "
        sSql = sSql & "'" & SystemConfig.G_Comp.Nr & "'"
        sSql = sSql & ",'" & QuoteSqlValue(ABelegnummer) & "'"
        sSql = sSql & ")"

        ' The result is requested under the table name TA06_FAD1, which is the name looked up
        ' below.
        ds = ContentFormatter.GetDataSql("TA06_FAD1", sSql, ADA, Nothing, "", Nothing)

        If ds IsNot Nothing Then
            tab = ds.Tables("TA06_FAD1")
            If tab IsNot Nothing Then
                If tab.Rows.Count > 0 Then
                    rc = tab.Rows(0)
                End If
            End If
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Overload that looks up one row by order, operation and sort number through kstf_TA06FANr;
    ''' the handling of missing data and of ADA is the same as in the document-number overload.
    ''' </summary>
    Public Shared Function TA06Get(ByVal AFANr As String, ByVal AAGNr As String, ByVal ASortNr As String, Optional ByRef ADA As Object = Nothing) As DataRow
        Dim rc As DataRow = Nothing
        Dim sSql As String
        Dim ds As DataSet = Nothing
        Dim tab As DataTable = Nothing
        Dim row As DataRow = Nothing

        sSql = "Select * from ksmaster.dbo.kstf_TA06FANr("
        sSql = sSql & "'" & SystemConfig.G_Comp.Nr & "'"
        sSql = sSql & ",'" & QuoteSqlValue(AFANr) & "'"
        sSql = sSql & ",'" & QuoteSqlValue(AAGNr) & "'"
        sSql = sSql & ",'" & QuoteSqlValue(ASortNr) & "'"
        sSql = sSql & ")"

        ds = ContentFormatter.GetDataSql("TA06_FAD1", sSql, ADA, Nothing, "", Nothing)

        If ds IsNot Nothing Then
            tab = ds.Tables("TA06_FAD1")
            If tab IsNot Nothing Then
                If tab.Rows.Count > 0 Then
                    rc = tab.Rows(0)
                End If
            End If
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Fetches the first row that kstf_TA06T905 returns for a target location and an order number.
    ''' The function receives company, location, then order, which is the reverse of this method's
    ''' parameter order.
    ''' </summary>
    Public Shared Function TA06GetT905(ByVal AFANr As String, ByVal APlatzSoll As String, Optional ByRef ADA As Object = Nothing) As DataRow
        Dim rc As DataRow = Nothing
        Dim sSql As String
        Dim ds As DataSet = Nothing
        Dim tab As DataTable = Nothing
        Dim row As DataRow = Nothing

        sSql = "Select * from ksmaster.dbo.kstf_TA06T905("
        sSql = sSql & "'" & SystemConfig.G_Comp.Nr & "'"
        sSql = sSql & ",'" & QuoteSqlValue(APlatzSoll) & "'"
        ' The order number is sent with a trailing % wildcard, so "4711" goes out as '4711%'.
        sSql = sSql & ",'" & QuoteSqlValue(AFANr) & "%'"
        sSql = sSql & ")"

        ds = ContentFormatter.GetDataSql("TA06_FAD1", sSql, ADA, Nothing, "", Nothing)

        If ds IsNot Nothing Then
            tab = ds.Tables("TA06_FAD1")
            If tab IsNot Nothing Then
                If tab.Rows.Count > 0 Then
                    rc = tab.Rows(0)
                End If
            End If
        End If
        Return rc
    End Function


    'Finds TA06_FAD1 Rec
    Public Shared Function TA06Find(ByVal AFaNr As String, ByVal AAgNr As String, ByVal ASortNr As String) As DataRow
        ' Reads TA06_FAD1 directly rather than through a function, using a fresh local Da object,
        ' so nothing is shared with the caller. Without an ORDER BY, which row comes first when
        ' several match is up to the database.
        Dim rc As DataRow = Nothing
        Dim sSql As String
        Dim ds As DataSet = Nothing
        Dim tab As DataTable = Nothing
        Dim row As DataRow = Nothing
        Dim Da As Object = Nothing

        sSql = "Select * from TA06_FAD1 where "
        sSql = sSql & " TA06_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sSql = sSql & " and TA06_FA_Nr = '" & QuoteSqlValue(AFaNr) & "'"
        sSql = sSql & " and TA06_FA_AgNr = '" & QuoteSqlValue(AAgNr) & "'"
        sSql = sSql & " and TA06_FA_Sort = '" & QuoteSqlValue(ASortNr) & "'"

        ds = ContentFormatter.GetDataSql("TA06_FAD1", sSql, Da, Nothing, "", Nothing)

        If ds IsNot Nothing Then
            tab = ds.Tables("TA06_FAD1")
            If tab IsNot Nothing Then
                If tab.Rows.Count > 0 Then
                    rc = tab.Rows(0)
                End If
            End If
        End If
        Return rc

    End Function

    ''' <summary>
    ''' Returns the TA06_FAD2 rows of order AFANr joined with their TA06_FAD3 rows on company and
    ''' document number, optionally limited to the given TA06_Auf_Stat values. The result is stored
    ''' under the name TA06_FAD1 even though it holds the join. Returns Nothing when there is no
    ''' data set or no table of that name.
    ''' </summary>
    Public Shared Function GetFaStatusRows(ByRef AFANr As String, Optional ByVal ASrcStatus As Collection = Nothing) As DataTable
        Dim rc As DataTable = Nothing
        Dim sSql As String
        Dim Da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim tab As DataTable = Nothing

        ' Both tables are read WITH (NOLOCK), so rows that other sessions are changing can appear
        ' before they are committed.
        sSql = "Select * from TA06_FAD2 " & " with (nolock)  "
        sSql = sSql & " inner join TA06_FAD3" & " with (nolock) " & " on TA06_FAD3.TA06_FirmaNr = TA06_FAD2.TA06_FirmaNr and TA06_FAD3.Ta06_BelegNr = TA06_FAD2.TA06_BelegNr"
        sSql = sSql & " where TA06_FAD2.TA06_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        sSql = sSql & "  TA06_FA_Nr = '" & QuoteSqlValue(AFANr) & "'"


        ' With Nothing or an empty collection, rows of every status are returned. The parentheses
        ' keep the OR chain from escaping the company and order conditions. For {"1","2"} the
        ' filter is: and ( TA06_Auf_Stat = '1' or TA06_Auf_Stat = '2' ).
        If ASrcStatus IsNot Nothing AndAlso ASrcStatus.Count > 0 Then
            Dim ic As Integer
            sSql = sSql & " and ("
            ' Collection is 1-based, so the loop runs 1 To Count.
            For ic = 1 To ASrcStatus.Count
                ' Items are Objects; QuoteSqlValue turns a Nothing or DBNull item into an empty
                ' status ''.
                sSql = sSql & " TA06_Auf_Stat = '" & QuoteSqlValue(ASrcStatus.Item(ic)) & "' "
                ' The separator is left off after the last item, so a single status "1" gives (
                ' TA06_Auf_Stat = '1' ).
                If ic < ASrcStatus.Count Then
                    sSql = sSql & " or "
                End If
            Next
            sSql = sSql & " )"
        End If


        ds = ContentFormatter.GetDataSql("TA06_FAD1", sSql, Da, Nothing, "", Nothing)

        If ds IsNot Nothing Then
            rc = ds.Tables("TA06_FAD1")
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Turns a value into text for a quoted SQL literal. Nothing and DBNull give an empty string,
    ''' and each single quote is doubled, so A'B becomes A''B. Callers add the surrounding quotes
    ''' themselves.
    ''' </summary>
    Private Shared Function QuoteSqlValue(ByVal AValue As Object) As String
        If AValue Is Nothing OrElse IsDBNull(AValue) Then
            Return ""
        End If
        Return Replace(CStr(AValue), "'", "''")
    End Function

    ''' <summary>
    ''' Converts a value to an invariant-culture number literal. A decimal comma is read as a point,
    ''' so "12,5" becomes 12.5, and "R" formatting keeps every digit of the Double. An empty or
    ''' non-numeric value throws. So does one with both thousands and decimal marks such as
    ''' "1.234,5", which reaches Double.Parse as "1.234.5".
    ''' </summary>
    Private Shared Function SqlNumberValue(ByVal AValue As Object) As String
        Dim dValue As Double = Double.Parse(Replace(CStr(AValue), ",", "."), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
        Return dValue.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
    End Function


End Class
