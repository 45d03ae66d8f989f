' Shared data-access helpers on TimeRecordData that build SQL statements by concatenating strings,
' each limited to the current company number from SystemConfig.G_Comp.Nr. Lookup functions read
' master or planning tables through ContentFormatter.GetDataSql or GetSqlRef and return the first
' matching row, one column value, or Nothing or an empty string when nothing matches. Write
' functions insert, update or delete rows in surcharge, article, pause and capture tables, pass
' text parameters through QuoteSqlText, and stamp the change columns with the current time from
' DaltetecHelper.GetDate. The write methods catch exceptions and report them through the
' OnErrorMsg or OnLog events instead of rethrowing them, and TA07_Insert hands a failed insert to
' TA07_Update_Zus. A command the method creates from SysVar.DBCon is disposed before it returns,
' while a command the caller passes in is reused and left open.
Imports SBSXMLTools
Imports System.Xml.XPath
Imports System.Xml
Imports Advantage.Data.Provider
Imports GalroRio.DALTETECTool
Imports GalroRio.PZDProcs

Partial Public Class TimeRecordData

    ''' <summary>
    ''' Inserts one surcharge row into TA07_FAD1Zus for the current company, receipt number and
    ''' type. If the insert throws for any reason, the same values go to TA07_Update_Zus, which
    ''' rewrites the row matched by company, BelegNr and Typ. The Boolean result is b, which this
    ''' method never sets to False, so the outcome of the fallback update is not passed back to the
    ''' caller.
    ''' </summary>
    Public Shared Function TA07_Insert(ByVal APersNr As Long, ByVal ABelegNr As String, ByVal ATyp As String,
                                ByVal AZusArt As String, ByVal ASollZus As Double, ByVal ATR As Double, ByVal ATR1 As Double,
                                     ByVal ATRKn As Integer, ByVal AAnlPersNr As Long, ByRef ASqlCmd As IDbCommand,
                                ByRef Axmld_S903 As System.Xml.XmlDocument) As Boolean


        Dim b As Boolean = True
        Dim sSql As String
        Dim ts As String
        Dim xSqlCMD As Boolean = False
        ' One timestamp is taken once and reused, so TA07_AnlDatum, TA07_Anlage and TA07_Aenderung
        ' all get exactly the same value for this row.
        ts = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sSql = ""
        sSql = "INSERT INTO TA07_FAD1Zus ("
        sSql += "TA07_FirmaNR, "
        sSql += "TA07_BelegNr, "
        sSql += "TA07_Typ, "
        sSql += "TA07_PersNr, "
        sSql += "TA07_ZusArt,"
        sSql += "TA07_Zuschlag,"
        sSql += "TA07_TR,"
        sSql += "TA07_TR1,"
        sSql += "TA07_TRKn,"
        sSql += "TA07_AnlPersnr, "
        sSql += "TA07_AnlDatum, "
        sSql += "TA07_Herkunft, "
        sSql += "TA07_Anlage, "
        sSql += "TA07_Aenderung, "
        sSql += "TA07_User "
        sSql += ") VALUES ('"
        sSql = sSql & SystemConfig.G_Comp.Nr & "', "
        ' Text parameters are escaped by QuoteSqlText, which doubles each single quote so the
        ' value stays inside its SQL literal, for example A'1 becomes A''1.
        sSql = sSql & "'" & QuoteSqlText(ABelegNr) & "', "
        sSql = sSql & "'" & QuoteSqlText(ATyp) & "', "
        sSql = sSql & APersNr.ToString & ", "
        sSql = sSql & "'" & QuoteSqlText(AZusArt) & "', "
        ' Replace turns the Double into a string using the current culture and then swaps a comma
        ' for a point, so the SQL always has a point decimal separator: 1.5 formatted as "1,5"
        ' under a comma culture becomes "1.5". The same call on the Integer ATRKn leaves the
        ' digits unchanged.
        sSql = sSql & Replace(ASollZus, ",", ".") & ","
        sSql = sSql & Replace(ATR, ",", ".") & ","
        sSql = sSql & Replace(ATR1, ",", ".") & ","
        sSql = sSql & Replace(ATRKn, ",", ".") & ","
        sSql = sSql & AAnlPersNr.ToString & ", "
        sSql = sSql & "'" & ts & "', "
        ' TA07_Herkunft is always written as an empty string by this insert.
        sSql = sSql & "'" & "" & "', "
        sSql = sSql & "'" & ts & "', "
        sSql = sSql & "'" & ts & "', "
        sSql = sSql & "'" & SysVar.Gs_User & "'"
        sSql += ")"
        Try
            ' When the caller passes Nothing, a command is created from SysVar.DBCon, and xSqlCMD
            ' records that this method owns it and must dispose it at the end. A command passed in
            ' is only given new CommandText and stays with the caller.
            If ASqlCmd Is Nothing Then
                ' DB-Objekt erzeugen
                ASqlCmd = SysVar.DBCon.CreateCommand
                xSqlCMD = True
            End If
            ASqlCmd.CommandText = sSql
            ASqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            ' ASqlCmd is already non-null here, so TA07_Update_Zus reuses it and does not dispose
            ' it; if this method created it, the block below still disposes it after the update.
            ' Any error from the update is reported by TA07_Update_Zus itself.
            Call TA07_Update_Zus(APersNr, ABelegNr, ATyp,
                                AZusArt, ASollZus, ATR, ATR1,
                                ATRKn, AAnlPersNr, ASqlCmd,
                                Axmld_S903)
        End Try

        ' Only an owned command is disposed, and the ByRef parameter is reset to Nothing so the
        ' caller does not keep a reference to a disposed command.
        If xSqlCMD Then
            ASqlCmd.Dispose()
            ASqlCmd = Nothing
        End If
        Return b
    End Function
    ''' <summary>
    ''' Rewrites the surcharge columns of the TA07_FAD1Zus row matched by company, BelegNr and Typ,
    ''' and refreshes TA07_AnlDatum, TA07_Aenderung and TA07_User with the current time and user.
    ''' TA07_Anlage is left as it was. An update that matches no rows is not treated as an error;
    ''' only an exception makes the result False.
    ''' </summary>
    Public Shared Function TA07_Update_Zus(ByVal APersNr As Long, ByVal ABelegNr As String, ByVal ATyp As String,
                                ByVal AZusArt As String, ByVal ASollZus As Double, ByVal ATR As Double, ByVal ATR1 As Double,
                                     ByVal ATRKn As Integer, ByVal AAnlPersNr As Long, ByRef ASqlCmd As IDbCommand,
                                ByRef Axmld_S903 As System.Xml.XmlDocument) As Boolean

        Dim b As Boolean = True
        Dim sSql As String
        Dim ts As String = ""
        Dim xSqlCMD As Boolean = False
        ts = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sSql = "Update  TA07_FAD1Zus Set "
        sSql += " TA07_ZusArt = " & "'" & QuoteSqlText(AZusArt) & "'"
        sSql += " ,TA07_Zuschlag =" & Replace(ASollZus, ",", ".").ToString
        sSql += " ,TA07_TR =" & Replace(ATR, ",", ".").ToString
        sSql += " ,TA07_TR1 =" & Replace(ATR1, ",", ".").ToString
        sSql += " ,TA07_TRKn =" & Replace(ATRKn, ",", ".").ToString
        sSql += " ,TA07_AnlPersNr = " & AAnlPersNr.ToString
        sSql += " ,TA07_AnlDatum = " & "'" & ts & "'"
        sSql += " ,TA07_Aenderung = " & "'" & ts & "'"
        sSql += " ,TA07_User = " & "'" & SysVar.Gs_User & "'"
        sSql += " where "
        sSql += "TA07_FirmaNR = " & "'" & SystemConfig.G_Comp.Nr & "'"
        sSql += " and TA07_BelegNr = " & "'" & QuoteSqlText(ABelegNr) & "'"
        sSql += " and TA07_Typ = " & "'" & QuoteSqlText(ATyp) & "'"
        Try
            If ASqlCmd Is Nothing Then
                ' DB-Objekt erzeugen
                ASqlCmd = SysVar.DBCon.CreateCommand
                xSqlCMD = True
            End If
            ASqlCmd.CommandText = sSql
            ASqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            b = False
            ' On failure, the SQL text is stored in SystemConfig.GCLV_Msg under the key "_Msg1"
            ' before the error event is raised with the same statement and the caller's XML
            ' document.
            SystemConfig.GCLV_Msg.Put(sSql, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.TA07_Update_Zus", ex, "ks001.TA07_Update_Zus", "MSG00xx", sSql, "", Axmld_S903)
        End Try

        If xSqlCMD Then
            ASqlCmd.Dispose()
            ASqlCmd = Nothing
        End If

        Return b
    End Function

    ''' <summary>
    ''' Builds a CollectionVars template for a TA08 row: the company number and the current user id
    ''' are filled in, TA08_VALUENUM starts as "0", and every other field starts as an empty string.
    ''' </summary>
    Public Shared Function TA08_GetClv() As CollectionVars
        Dim x As New CollectionVars("")

        x.Put(SystemConfig.G_Comp.Nr, "TA08_FIRMANR")
        x.Put("", "TA08_FA_NR")
        x.Put("", "TA08_VAR")
        x.Put("", "TA08_VARBEZ")
        x.Put("", "TA08_VALUE")
        x.Put("0", "TA08_VALUENUM")
        x.Put("", "TA08_VALUEBEZ")
        x.Put("", "TA08_VAR")
        x.Put("", "TA08_ANLAGE")
        x.Put("", "TA08_AENDERUNG")
        x.Put(SystemConfig.G_User.UserId, "TA08_USER")
        Return x
    End Function
    ''' <summary>
    ''' Copies every field of the given collection into a new one except TA08_ANLAGE, which the
    ''' empty Case branch skips, so the result carries no creation stamp. The name comparison uses
    ''' ToUpper, so a field named ta08_anlage is skipped as well.
    ''' </summary>
    Public Shared Function TA08_CopyUpdate(ByRef AClv_TA08 As CollectionVars) As CollectionVars
        Dim x As New CollectionVars("")
        Dim i As Integer
        Dim cVar As Vars

        For i = 0 To AClv_TA08.Countx - 1
            cVar = AClv_TA08.GetVars(i)
            Select Case cVar.FieldName.ToUpper
                Case "TA08_ANLAGE"
                Case Else
                    x.Put(cVar.Value, cVar.FieldName)
            End Select
        Next
        Return x
    End Function

    ''' <summary>
    ''' Returns the TA18_Verfahren table for the current company and the given number, using the
    ''' caller's command. The result is Nothing only when GetDataSql returns no DataSet; a DataSet
    ''' with no matching rows gives a table with zero rows.
    ''' </summary>
    Public Shared Function TA18GetTable(ByVal ATA18Nr As String, ByRef ASqlCmd As System.Data.IDbCommand) As DataTable
        Dim tbl_TA18_Verfahren As DataTable = Nothing

        Dim sSql As String
        Dim oDA As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim sTbl As String = "TA18_Verfahren"

        sSql = "Select * from " & sTbl
        sSql += " where "
        sSql += " TA18_FirmaNr " & "='" & SystemConfig.G_Comp.Nr & "'"
        sSql += " and TA18_Nr = " & "'" & QuoteSqlText(ATA18Nr) & "'"


        ds = ContentFormatter.GetDataSql(sTbl, sSql, oDA, ASqlCmd, "", Nothing)
        If Not ds Is Nothing Then
            tbl_TA18_Verfahren = ds.Tables(sTbl)
        End If

        Return tbl_TA18_Verfahren
    End Function

    ''' <summary>
    ''' Returns the first TA20_Artikel row for the current company and article number, or Nothing
    ''' when there is no DataSet, no table or no row. ADA is handed to GetDataSql by reference, so
    ''' whatever GetDataSql assigns to it reaches the caller.
    ''' </summary>
    Public Shared Function TA20Get(ByVal AArtikelNr As String, Optional ByRef ADA As Object = Nothing) As DataRow
        Dim row_TA20_Artikel As DataRow = Nothing
        Dim sSql As String
        Dim ds As DataSet = Nothing
        Dim tbl_TA20_Artikel As DataTable = Nothing
        Dim oRow As DataRow = Nothing

        sSql = "Select * from TA20_Artikel where "
        sSql += " TA20_FirmaNr = " & "'" & SystemConfig.G_Comp.Nr & "' and "
        sSql += " TA20_Nr = " & "'" & QuoteSqlText(AArtikelNr) & "'"

        ds = ContentFormatter.GetDataSql("TA20_Artikel", sSql, ADA, Nothing, "", Nothing)
        If Not ds Is Nothing Then
            tbl_TA20_Artikel = ds.Tables("TA20_Artikel")
            If Not tbl_TA20_Artikel Is Nothing Then
                If tbl_TA20_Artikel.Rows.Count > 0 Then
                    row_TA20_Artikel = tbl_TA20_Artikel.Rows(0)
                End If
            End If
        End If

        Return row_TA20_Artikel
    End Function

    ''' <summary>
    ''' Inserts one article into TA20_Artikel from the values in AClv, with TA20_Anlage and
    ''' TA20_Aenderung set to the same current timestamp and TA20_User set to SysVar.Gs_User. Unlike
    ''' TA07_Insert, a failure is logged and returns False, with no fallback to an update.
    ''' </summary>
    Public Shared Function TA20Insert(ByRef AClv As CollectionVars, ByRef ASqlCmd As System.Data.IDbCommand, ByRef Axmld_S903 As System.Xml.XmlDocument) As Boolean

        Dim b As Boolean = True
        Dim sSql As String
        Dim ts As String
        Dim xSqlCMD As Boolean = False
        ts = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sSql = ""
        sSql = "INSERT INTO TA20_Artikel ("
        sSql += "TA20_FirmaNR "
        sSql += ",TA20_NR"
        sSql += ",TA20_BEZ"
        sSql += ",TA20_ARTGR"
        sSql += ",TA20_ZEICHNR"
        sSql += ",TA20_Anlage "
        sSql += ",TA20_Aenderung "
        sSql += ",TA20_User "
        sSql += ") VALUES ('"
        sSql = sSql & SystemConfig.G_Comp.Nr & "' "
        ' If GetValue yields Nothing, concatenating with an empty string turns it into an empty
        ' string, so a missing field is stored as an empty column.
        sSql += "," & "'" & QuoteSqlText(AClv.GetValue("TA20_NR") & "") & "' "
        sSql += "," & "'" & QuoteSqlText(AClv.GetValue("TA20_BEZ") & "") & "' "
        sSql += "," & "'" & QuoteSqlText(AClv.GetValue("TA20_ARTGR") & "") & "' "
        sSql += "," & "'" & QuoteSqlText(AClv.GetValue("TA20_ZEICHNR") & "") & "' "
        sSql += "," & "'" & ts & "'"
        sSql += "," & "'" & ts & "' "
        sSql += "," & "'" & SysVar.Gs_User & "'"
        sSql += ")"

        ' A failed insert is logged and gives False.
        Try
            ' Command ownership follows the same pattern as TA07_Insert: a command created here is
            ' flagged, then disposed and reset to Nothing after the statement runs.
            If ASqlCmd Is Nothing Then
                ' DB-Objekt erzeugen
                ASqlCmd = SysVar.DBCon.CreateCommand
                xSqlCMD = True
            End If
            ASqlCmd.CommandText = sSql
            ASqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            RaiseEvent OnLog("ks001.TA20Insert", "IztErrLog", Now.ToString & "  --  Fehler bei ks001.TA20Insert " & ex.Message & vbNewLine & sSql)
            b = False
        End Try
        If xSqlCMD Then
            ASqlCmd.Dispose()
            ASqlCmd = Nothing
        End If
        Return b
    End Function

    ''' <summary>
    ''' Returns the first TA21_AuArt row for the current company and the given number, or Nothing
    ''' when the lookup gives no DataSet, no table or no row. ANr is passed ByRef but is only read.
    ''' </summary>
    Public Shared Function TA21Get(ByRef ANr As String) As DataRow
        Dim row_TA21_AuArt As DataRow = Nothing

        Dim sSql As String
        Dim oDA As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim tbl_TA21_AuArt As DataTable = Nothing

        sSql = "Select * from TA21_AuArt where "
        sSql += " TA21_FirmaNr = " & "'" & SystemConfig.G_Comp.Nr & "' and "
        sSql += " TA21_Nr = " & "'" & QuoteSqlText(ANr) & "'"

        ds = ContentFormatter.GetDataSql("TA21_AuArt", sSql, oDA, Nothing, "", Nothing)
        If Not ds Is Nothing Then
            tbl_TA21_AuArt = ds.Tables("TA21_AuArt")
            If Not tbl_TA21_AuArt Is Nothing Then
                If tbl_TA21_AuArt.Rows.Count > 0 Then
                    row_TA21_AuArt = tbl_TA21_AuArt.Rows(0)
                End If
            End If
        End If

        Return row_TA21_AuArt
    End Function
    ''' <summary>
    ''' Maps an order type and a pay-form code to a key name, not to a looked-up value. TA21Get
    ''' supplies TA21_Typ for AAuArt. Type "1" maps akk, ea, gk and zl to ZeitartAkkord,
    ''' ZeitartEinarbeitung, ZeitartGK and ZeitartZeitlohn. Type "2" is the same except that akk
    ''' gives ZeitartZeitlohn. Type "3" gives ZeitartGK for all four codes. For example, type "2"
    ''' with "akk" returns "ZeitartZeitlohn". A missing row, any other type or any other code
    ''' returns "".
    ''' </summary>
    Public Shared Function TA21GetZ(ByVal AAuArt As String, ByVal AEntlForm As String) As String
        Dim ret As String = ""
        Dim oDA As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim tbl_TA21_AuArt As DataTable = Nothing
        Dim row_TA21_AuArt As DataRow = Nothing
        Dim x As String = ""
        Dim Typ As String = ""

        row_TA21_AuArt = TA21Get(AAuArt)
        If Not row_TA21_AuArt Is Nothing Then
            ' Item returns an Object, which is converted implicitly to String here, so TA21_Typ
            ' must hold a value for that conversion to succeed.
            Typ = row_TA21_AuArt.Item("TA21_Typ")
        End If

        ' Each case checks all four codes one after another, and at most one of them matches, so x
        ' keeps the empty default when AEntlForm is none of akk, ea, gk or zl.
        Select Case Typ
            Case "1"
                If AEntlForm = "akk" Then
                    x = "ZeitartAkkord"
                End If
                If AEntlForm = "ea" Then
                    x = "ZeitartEinarbeitung"
                End If
                If AEntlForm = "gk" Then
                    x = "ZeitartGK"
                End If
                If AEntlForm = "zl" Then
                    x = "ZeitartZeitlohn"
                End If
            Case "2"
                If AEntlForm = "akk" Then
                    x = "ZeitartZeitlohn"
                End If
                If AEntlForm = "ea" Then
                    x = "ZeitartEinarbeitung"
                End If
                If AEntlForm = "gk" Then
                    x = "ZeitartGK"
                End If
                If AEntlForm = "zl" Then
                    x = "ZeitartZeitlohn"
                End If
            Case "3"
                If AEntlForm = "akk" Then
                    x = "ZeitartGK"
                End If
                If AEntlForm = "ea" Then
                    x = "ZeitartGK"
                End If
                If AEntlForm = "gk" Then
                    x = "ZeitartGK"
                End If
                If AEntlForm = "zl" Then
                    x = "ZeitartGK"
                End If
        End Select
        Return x
    End Function
    ''' <summary>
    ''' Returns the first TA22_AuRueck row for the current company and the given number, or Nothing
    ''' when nothing is found. The lookup follows the same steps as TA21Get.
    ''' </summary>
    Public Shared Function TA22Get(ByRef ANr As String) As DataRow
        Dim row_TA22_AuRueck As DataRow = Nothing

        Dim sSql As String
        Dim oDA As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim tbl_TA22__AuRueck As DataTable = Nothing

        sSql = "Select * from TA22_AuRueck where "
        sSql += " TA22_FirmaNr = " & "'" & SystemConfig.G_Comp.Nr & "' and "
        sSql += " TA22_Nr = " & "'" & QuoteSqlText(ANr) & "'"

        ds = ContentFormatter.GetDataSql("TA22_AuRueck", sSql, oDA, Nothing, "", Nothing)
        If Not ds Is Nothing Then
            tbl_TA22__AuRueck = ds.Tables("TA22_AuRueck")
            If Not tbl_TA22__AuRueck Is Nothing Then
                If tbl_TA22__AuRueck.Rows.Count > 0 Then
                    row_TA22_AuRueck = tbl_TA22__AuRueck.Rows(0)
                End If
            End If
        End If

        Return row_TA22_AuRueck
    End Function
    ''' <summary>
    ''' Reads the time type for an order type and pay form from TA25_Zeitartermittlung. A matching
    ''' row returns its TA25_Zeitart. An existing table with no match returns "".
    ''' </summary>
    Public Shared Function TA25Get(ByVal AAuTyp As String, ByVal AEntlForm As String) As String
        Dim ret As String = ""
        Dim sSql As String
        Dim oDA As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim tbl_TA25_Zeitartermittlung As DataTable = Nothing
        Dim row_TA25_Zeitartermittlung As DataRow = Nothing
        Dim x As String = ""

        sSql = "Select * from TA25_Zeitartermittlung where "
        sSql += " TA25_FirmaNr = " & "'" & SystemConfig.G_Comp.Nr & "'"
        sSql += " and TA25_AuArt = " & "'" & QuoteSqlText(AAuTyp) & "'"
        sSql += " and TA25_EntlForm = " & "'" & QuoteSqlText(AEntlForm) & "'"

        ds = ContentFormatter.GetDataSql("TA25_Zeitartermittlung", sSql, oDA, Nothing, "", Nothing)
        If Not ds Is Nothing Then
            tbl_TA25_Zeitartermittlung = ds.Tables("TA25_Zeitartermittlung")
            If Not tbl_TA25_Zeitartermittlung Is Nothing Then
                If tbl_TA25_Zeitartermittlung.Rows.Count > 0 Then
                    row_TA25_Zeitartermittlung = tbl_TA25_Zeitartermittlung.Rows(0)
                    ret = row_TA25_Zeitartermittlung.Item("TA25_Zeitart")
                End If
            End If
        Else
            x = "ZeitartZeitlohn"
            ret = T900GetValue(x)
        End If

        Return ret
    End Function
    ''' <summary>
    ''' Returns TA27_Bez of the first TA27_Zuschlaege row for the surcharge type, or "" when there
    ''' is none. The table and the DataSet are disposed after reading because only the string is
    ''' returned.
    ''' </summary>
    Public Shared Function TA27GetBez(ByVal AZusArt As String) As String
        Dim bez As String = ""
        Dim sSql As String
        Dim oDA As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim tbl_TA27_Zuschlaege As DataTable = Nothing
        Dim row_TA27_Zuschlaege As DataRow = Nothing

        sSql = "Select * from TA27_Zuschlaege where "
        sSql += " TA27_FirmaNr = " & "'" & SystemConfig.G_Comp.Nr & "'"
        sSql += " and TA27_Nr = " & "'" & QuoteSqlText(AZusArt) & "'"

        ds = ContentFormatter.GetDataSql("TA27_Zuschlaege", sSql, oDA, Nothing, "", Nothing)
        If Not ds Is Nothing Then
            tbl_TA27_Zuschlaege = ds.Tables("TA27_Zuschlaege")
            If Not tbl_TA27_Zuschlaege Is Nothing Then
                If tbl_TA27_Zuschlaege.Rows.Count > 0 Then
                    row_TA27_Zuschlaege = tbl_TA27_Zuschlaege.Rows(0)
                    bez = row_TA27_Zuschlaege.Item("TA27_Bez")
                End If
                tbl_TA27_Zuschlaege.Dispose()
            End If
            ds.Dispose()
        End If
        Return bez
    End Function
    ''' <summary>
    ''' Selects only TA28_Bez for the given absence reason and returns it, or "" when no row
    ''' matches. The same read-then-dispose steps are used as in TA27GetBez.
    ''' </summary>
    Public Shared Function TA28GetBez(ByVal AAusGrund As String) As String
        Dim ret As String = ""
        Dim oDA As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim tbl_TA28_AusGrund As DataTable = Nothing
        Dim row_TA28_AusGrund As DataRow

        Dim sSql As String = ""

        sSql = "Select TA28_Bez from TA28_AusGrund"
        sSql += " where TA28_FirmaNr = " & "'" & SystemConfig.G_Comp.Nr & "' "
        sSql += " and TA28_NR = " & "'" & QuoteSqlText(AAusGrund) & "' "

        ds = ContentFormatter.GetDataSql("TA28_AusGrund", sSql, oDA, Nothing, "", Nothing)
        If Not ds Is Nothing Then
            tbl_TA28_AusGrund = ds.Tables("TA28_AusGrund")
            If Not tbl_TA28_AusGrund Is Nothing Then
                If tbl_TA28_AusGrund.Rows.Count > 0 Then
                    row_TA28_AusGrund = tbl_TA28_AusGrund.Rows(0)
                    ret = row_TA28_AusGrund.Item("TA28_Bez")
                End If
                tbl_TA28_AusGrund.Dispose()
            End If
            ds.Dispose()
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Selects only TA29_Zeitart for the given activity number and returns it, or "" when there is
    ''' no match. Table and DataSet are disposed before returning.
    ''' </summary>
    Public Shared Function TA29GetZeitart(ByVal ATA29Nr As String) As String
        Dim ret As String = ""
        Dim oDA As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim tbl_TA29_Taetigkeit As DataTable = Nothing
        Dim row_TA29_Taetigkeit As DataRow

        Dim sSql As String = ""

        sSql = "Select TA29_Zeitart from TA29_Taetigkeit"
        sSql += " where TA29_FirmaNr = " & "'" & SystemConfig.G_Comp.Nr & "' "
        sSql += " and TA29_NR = " & "'" & QuoteSqlText(ATA29Nr) & "' "

        ds = ContentFormatter.GetDataSql("TA29_Taetigkeit", sSql, oDA, Nothing, "", Nothing)
        If Not ds Is Nothing Then
            tbl_TA29_Taetigkeit = ds.Tables("TA29_Taetigkeit")
            If Not tbl_TA29_Taetigkeit Is Nothing Then
                If tbl_TA29_Taetigkeit.Rows.Count > 0 Then
                    row_TA29_Taetigkeit = tbl_TA29_Taetigkeit.Rows(0)
                    ret = row_TA29_Taetigkeit.Item("TA29_Zeitart")
                End If
                tbl_TA29_Taetigkeit.Dispose()
            End If
            ds.Dispose()
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Inserts one active dynamic pause row into T939_PauseDyn. T939_Datum gets ATagId in date
    ''' format 5, and T939_DatumTS gets ADate in format 3. Dauer, DauerDef and PZMId are 0, Aktiv is
    ''' 1, and Bez, Bem and PCon are empty. On failure it raises OnErrorMsg with code MSG0078 and
    ''' returns False.
    ''' </summary>
    Public Shared Function T939Insert(ByVal ADate As [DateTime], ByVal ATagId As [DateTime], ByVal APersNr As System.Int64,
                        ByVal ASatzArt As String, ByVal AHerkunft As String, ByRef ASql_T939 As System.Data.IDbCommand) As Boolean

        Dim b As Boolean = True
        Dim sSql As String
        Dim xSqlT939 As IDbCommand = Nothing
        Dim sTagId As String
        Dim sDatum As String
        Dim sDatumTS As String
        Dim PartId As Integer = 0

        ' A local variable holds the command, so the caller's ByRef argument is never replaced. At
        ' the end, the local command is disposed only when the caller passed Nothing.
        If ASql_T939 Is Nothing Then
            xSqlT939 = SysVar.DBCon.CreateCommand
        Else
            xSqlT939 = ASql_T939
        End If
        sDatumTS = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)
        sDatum = DaltetecHelper.GetDate(3, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)
        sTagId = DaltetecHelper.GetDate(5, ATagId, SysVar.G_SepDate, SysVar.G_SepTime, True)
        ' T939_Part is the second character of ASatzArt, converted implicitly to Integer: "P2"
        ' gives 2, while a one-character or empty ASatzArt leaves 0. This conversion runs before
        ' the Try block, so ASatzArt must not be Nothing and its second character must be a digit,
        ' otherwise the exception reaches the caller.
        If ASatzArt.Length > 1 Then
            PartId = Mid(ASatzArt, 2, 1)
        End If

        sSql = ""
        sSql = "INSERT INTO T939_PauseDyn ("
        sSql += "T939_FirmaNR"
        sSql += " ,T939_PersNr"
        sSql += " ,T939_Datum"
        sSql += " ,T939_DatumTS"
        sSql += " ,T939_Dauer"
        sSql += " ,T939_DauerDef"
        sSql += " ,T939_Aktiv"
        sSql += " ,T939_Part"
        sSql += " ,T939_PZMId"
        sSql += " ,T939_Bez"
        sSql += " ,T939_Bem"
        sSql += " ,T939_PCon"
        sSql += " ,T939_Anlage"
        sSql += " ,T939_Aenderung"
        sSql += " ,T939_User"
        sSql += ") VALUES ('"

        sSql = sSql & SystemConfig.G_Comp.Nr & "', "
        sSql = sSql & APersNr.ToString & ", "
        sSql = sSql & "'" & sTagId & "', "
        sSql = sSql & "'" & sDatum & "', "
        sSql += "0, "
        sSql += "0, "
        sSql += "1, "
        sSql = sSql & PartId.ToString & ", "
        sSql += "0, "
        sSql = sSql & "'" & "" & "', "
        sSql = sSql & "'" & "" & "', "
        sSql = sSql & "'" & "" & "', "
        sSql = sSql & "'" & sDatumTS & "', "
        sSql = sSql & "'" & sDatumTS & "', "
        ' This insert stamps the user from SystemConfig.G_User.UserId, whereas the TA07 and TA20
        ' writes use SysVar.Gs_User.
        sSql = sSql & "'" & SystemConfig.G_User.UserId & "'"
        sSql += ")"
        Try
            xSqlT939.CommandText = sSql
            xSqlT939.ExecuteNonQuery()
        Catch ex As Exception
            RaiseEvent OnErrorMsg("ks001.T939Insert", ex, "ks001.T939Insert", "MSG0078", sSql, "", Nothing)
            b = False
        End Try
        If ASql_T939 Is Nothing Then
            xSqlT939.Dispose()
        End If
        Return b
    End Function

    ''' <summary>
    ''' Returns every TA40_Planung_01 row for the person on the given day, or Nothing when the query
    ''' fails or finds no rows. Callers therefore have to test for Nothing, because an empty
    ''' Collection is never returned.
    ''' </summary>
    Public Shared Function TA40GetTage(ByVal ADate As [DateTime], ByVal APersNr As System.Int64) As Collection
        Dim ret As Collection = Nothing

        Dim oDA As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim tblTA40 As DataTable = Nothing
        Dim sSql As String = ""
        Dim sDatum As String = ""
        Dim i As Integer

        ' Date format 5 is used for the day key, the same format T939Insert uses for T939_Datum.
        sDatum = DaltetecHelper.GetDate(5, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sSql = "select * from TA40_Planung_01 where TA40_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        sSql += "TA40_datum = '" & sDatum & "' and "
        sSql += " TA40_Nr = " & APersNr.ToString & ""

        If GetSqlRef("TA40_Planung_01", sSql, ds, oDA, Nothing) Then
            tblTA40 = ds.Tables("TA40_Planung_01")
            If tblTA40.Rows.Count > 0 Then
                ret = New Collection
            End If
            ' With zero rows, the range 0 To -1 is empty, so ret.Add is never reached while ret is
            ' still Nothing.
            For i = 0 To tblTA40.Rows.Count - 1
                ret.Add(tblTA40.Rows(i))
            Next
        End If

        Return ret
    End Function
    ''' <summary>
    ''' Returns the first planning row for the person and day, optionally narrowed by shift and
    ''' machine, ordered by date and then shift. An empty string means that filter is skipped:
    ''' ASchicht "" with AMaschNr "M1" filters by machine only and returns the earliest shift. Both
    ''' strings must not be Nothing, because their Length is read.
    ''' </summary>
    Public Shared Function TA40GetTag(ByVal ADate As [DateTime], ByVal APersNr As System.Int64, ByVal AMaschNr As String, ByVal ASchicht As String) As DataRow
        Dim Row As DataRow = Nothing
        Dim oDA As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim tblTA40 As DataTable = Nothing
        Dim sSql As String = ""
        Dim sDatum As String = ""

        sDatum = DaltetecHelper.GetDate(5, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sSql = "select * from TA40_Planung_01 where TA40_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        sSql += " and TA40_datum = '" & sDatum & "' "
        sSql += " and TA40_Nr = " & APersNr.ToString & ""
        If ASchicht.Length > 0 Then
            sSql += " and TA40_Schicht = '" & QuoteSqlText(ASchicht) & "' "
        End If
        If AMaschNr.Length > 0 Then
            sSql += " and TA40_ArbMasch = '" & QuoteSqlText(AMaschNr) & "' "
        End If
        sSql += " order by TA40_Datum,TA40_Schicht"
        If GetSqlRef("TA40_Planung_01", sSql, ds, oDA, Nothing) Then
            tblTA40 = ds.Tables("TA40_Planung_01")
            If tblTA40.Rows.Count > 0 Then
                Row = tblTA40.Rows(0)
            End If
        End If
        Return Row
    End Function
    ''' <summary>
    ''' Deletes the TA50_FAErfassung rows whose DatumTS equals ADateTS formatted with format 3, for
    ''' the given person and receipt number. The match is exact, so the stored timestamp must be in
    ''' the same format. Errors are only logged through OnLog, because this Sub returns nothing.
    ''' </summary>
    Public Shared Sub TA50Delete(ByVal ADateTS As DateTime, ByVal APersNr As Int64, ByVal ABelegNr As String)
        Dim b As Boolean = True

        Dim sSql As String
        Dim xSqlCmd As IDbCommand = Nothing
        Dim ts As String = ""

        ts = DaltetecHelper.GetDate(3, ADateTS, SysVar.G_SepDate, SysVar.G_SepTime, True)
        sSql = "Delete from TA50_FAErfassung where "
        sSql += " TA50_FirmaNr = " & "'" & SystemConfig.G_Comp.Nr & "' "
        sSql += " and TA50_DatumTS = " & "'" & ts & "'"
        sSql += " and TA50_PersNr = " & APersNr.ToString
        sSql += " and TA50_Belegnr  = " & "'" & QuoteSqlText(ABelegNr) & "'"

        Try
            ' A new command is always created and then disposed after the statement runs. The
            ' IsNot Nothing check covers a CreateCommand call that throws before assigning the
            ' command.
            xSqlCmd = SysVar.DBCon.CreateCommand
            xSqlCmd.CommandText = sSql
            xSqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            RaiseEvent OnLog("ks001.TA50Delete", "IztErrLog", "" & Now.ToString & "  --  ks001.TA50Delete - Fehler bei Löschen von TA50_Erfassung  Nr>" & APersNr.ToString & " Tag: " & ts & "  " & sSql)
            b = False
        End Try
        If xSqlCmd IsNot Nothing Then xSqlCmd.Dispose()
    End Sub
    ''' <summary>
    ''' Overload that deletes capture rows by reference id and exact timestamp, without checking
    ''' person or receipt. Failures are logged with the reference id.
    ''' </summary>
    Public Shared Sub TA50Delete(ByVal ARefID As Int64, ByVal ADateTS As DateTime)
        Dim b As Boolean = True

        Dim sSql As String
        Dim xSqlCmd As IDbCommand = Nothing
        Dim ts As String = ""
        ts = DaltetecHelper.GetDate(3, ADateTS, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sSql = "Delete from TA50_FAErfassung where "
        sSql += " TA50_FirmaNr = " & "'" & SystemConfig.G_Comp.Nr & "' "
        sSql += " and TA50_DatumTS = " & "'" & ts & "'"
        sSql += " and TA50_RefId = " & ARefID.ToString

        Try
            xSqlCmd = SysVar.DBCon.CreateCommand
            xSqlCmd.CommandText = sSql
            xSqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            RaiseEvent OnLog("ks001.TA50Delete", "IztErrLog", "" & Now.ToString & "  --  ks001.TA50Delete - Fehler bei Löschen von TA50_Erfassung  RefID-Nr>" & ARefID.ToString & " Tag: " & ts & "  " & sSql)
            b = False
        End Try
        If xSqlCmd IsNot Nothing Then xSqlCmd.Dispose()
    End Sub

    ''' <summary>
    ''' Deletes the person's capture rows for the given TagId whose TA50_Auf_Stat is '21' or '31';
    ''' rows with any other status are kept.
    ''' </summary>
    Public Shared Sub TA50DeleteAutomatikCreatedx(ByVal ADate As DateTime, ByVal APersNr As Int64)
        Dim b As Boolean = True

        Dim sSql As String
        Dim xSqlCmd As IDbCommand = Nothing
        Dim ts As String = ""
        ts = DaltetecHelper.GetDate(3, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sSql = "Delete from TA50_FAErfassung where "
        sSql += " TA50_FirmaNr = " & "'" & SystemConfig.G_Comp.Nr & "' "
        sSql += " and TA50_Tagid = " & "'" & ts & "'"
        sSql += " and TA50_PersNr = " & APersNr.ToString
        sSql += " and (TA50_Auf_Stat = '21'"
        sSql += " or TA50_Auf_Stat = '31')"

        Try
            xSqlCmd = SysVar.DBCon.CreateCommand
            xSqlCmd.CommandText = sSql
            xSqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            RaiseEvent OnLog("ks001.TA50DeleteAutomatikCreatedx", "IztErrLog", "" & Now.ToString & "  --  ks001.TA50DeleteAutomatikCreated - Fehler bei Löschen von TA50_Erfassung  Nr>" & APersNr.ToString & " Tag: " & ts & "  " & sSql)
            b = False
        End Try
        If xSqlCmd IsNot Nothing Then xSqlCmd.Dispose()
    End Sub

    ''' <summary>
    ''' Doubles every single quote, so the value can sit inside a '...' SQL literal: A'B becomes
    ''' A''B. Every text parameter in this file is escaped this way.
    ''' </summary>
    Private Shared Function QuoteSqlText(ByVal AValue As String) As String
        Return Replace(AValue, "'", "''")
    End Function

End Class
