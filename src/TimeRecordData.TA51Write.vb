' Writes rows of the TA51 time-record tables: two inserts, an update of a booking's times,
' quantities and targets by ID, and narrower status updates by person and day, by document number
' and start time, by ID, or by day range. Each method builds one complete SQL statement as text.
' Strings are quoted through SqlStr and doubles are turned into point-decimal text. The statement
' then runs either through ContentFormatter.SQLDirect, where a non-empty return counts as failure,
' or directly on a command from SysVar.DBCon. Every insert writes, and every update filters on,
' the company number in SystemConfig.G_Comp.Nr. Failures are reported through OnErrorMsg or OnLog
' and come back to the caller as False.
Partial Public Class TimeRecordData

    ''' <summary>
    ''' Text value for a quoted SQL literal (single quotes doubled)
    ''' </summary>
    Private Shared Function SqlStr(ByVal AValue As Object) As String
        ' Nothing and DBNull both become an empty string, so a caller that wraps the result in
        ' quotes writes the empty literal '' rather than failing.
        If AValue Is Nothing OrElse AValue Is DBNull.Value Then
            Return ""
        End If
        ' Doubling each quote keeps the value inside its literal: a value A'B becomes A''B, which
        ' the database reads back as A'B.
        Return AValue.ToString().Replace("'", "''")
    End Function



#Region " SQL TA51 FAB " ' Fabrikpersonal

    ''' <summary>
    ''' Insert TA51 in Table (for TA50-Copy TA51_InsertTA50)
    ''' </summary>
    ''' <param name="AMengeIst">Menge</param>
    ''' <param name="AAufStat">Gesamtstatus (A/E)</param>
    Public Shared Function TA51Insert(ByVal ATable As String, ByVal ATagId As Date, ByVal APersNr As Long, ByVal ABelegNr As String, ByVal AZeitart As String,
                                      ByVal AFATyp As String,
                               ByVal AAnfangTS As Object, ByVal AEndeTS As Object, ByVal ADauerTS As Double,
                               ByVal AAnfang As Object, ByVal AEnde As Object, ByVal ADauer As Double,
                               ByVal AMengeIst As Double, ByVal AMengeAus As Double, ByVal AAufStat As String, ByVal AZusArt As String,
                               ByVal ASollTE As Double, ByVal ASollTELohn As Double, ByVal ASollTR As Double, ByVal ASollZus As Double,
                               ByVal ATR As Double, ByVal ATA11Nr As String, ByVal ACharge As String,
                               ByVal AVal1 As Double, ByVal AVal2 As Double, ByVal AVal3 As Double, ByVal AVal4 As Double, ByVal AVal5 As Double,
                               ByVal ASB As Int64, ByVal AHerkunft As String, ByVal APlatzIst As String, ByVal AEntlohnung As String, ByVal ABuArt As String,
                               ByVal ARefId As Long, ByVal AIdTA55 As Long, ByVal AUA51ID As Long, ByVal ATerminal As String,
                               ByRef Axmld_S903 As Xml.XmlDocument) As Boolean

        ' Stays True unless SQLDirect reports an error text.
        Dim retbool As Boolean = True

        Dim Sqlcmd As String, DateNow As String, DateTag As String, DateVon As String, DateBis As String, TimeVon As String, TimeBis As String
        Dim RetStr As String

        ' The local machine name is the default terminal; a non-empty ATerminal replaces it.
        Dim xLCHostName As String = SysVar.G_HostName ' use real existing pc-Name

        ' Each date goes through the same helper with the global date and time separators. The
        ' first argument selects the output format, and the day id uses a different format code
        ' from the timestamps.
        DateNow = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)
        DateTag = DaltetecHelper.GetDate(5, ATagId, SysVar.G_SepDate, SysVar.G_SepTime, True)
        DateVon = DaltetecHelper.GetDate(3, AAnfangTS, SysVar.G_SepDate, SysVar.G_SepTime, True)
        DateBis = DaltetecHelper.GetDate(3, AEndeTS, SysVar.G_SepDate, SysVar.G_SepTime, True)
        TimeVon = DaltetecHelper.GetDate(3, AAnfang, SysVar.G_SepDate, SysVar.G_SepTime, True)
        TimeBis = DaltetecHelper.GetDate(3, AEnde, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' Both Nothing and an empty string keep the host name, so only a real terminal name is
        ' written.
        If Not ATerminal Is Nothing Then
            If ATerminal.Length > 0 Then
                xLCHostName = ATerminal
            End If
        End If


        Sqlcmd = ""
        ' ATable selects the target table, so this one routine serves any table that has the TA51
        ' column layout used below.
        Sqlcmd = "INSERT INTO " & ATable & " ("

        Sqlcmd += "TA51_FirmaNR, "
        Sqlcmd += "TA51_RefNr, "
        Sqlcmd += "TA51_Typ, "
        Sqlcmd += "TA51_BelegNr, "
        Sqlcmd += "TA51_RueckNr, "
        Sqlcmd += "TA51_PersNr, "
        Sqlcmd += "TA51_TagId, "
        Sqlcmd += "TA51_Zeitart, "
        Sqlcmd += "TA51_ZusArt, "
        Sqlcmd += "TA51_AnfangTS, "
        Sqlcmd += "TA51_EndeTS, "
        Sqlcmd += "TA51_DauerTS, "
        Sqlcmd += "TA51_Anfang, "
        Sqlcmd += "TA51_RundAnf, "
        ' TA51_Ende is listed only when AEnde is given. The matching value at the second AEnde
        ' test must follow the same rule, or the column and value counts differ.
        If Not AEnde Is Nothing Then
            Sqlcmd += "TA51_Ende, "
        End If
        Sqlcmd += "TA51_RundEnd, "
        Sqlcmd += "TA51_Dauer, "
        Sqlcmd += "TA51_Soll_TE, "
        Sqlcmd += "TA51_TE, "
        Sqlcmd += "TA51_Soll_TR, "
        Sqlcmd += "TA51_TR, "
        Sqlcmd += "TA51_Soll_Zus, "
        Sqlcmd += "TA51_MengeIstGut, "
        Sqlcmd += "TA51_MengeIstAus, "
        Sqlcmd += "TA51_Satzart, "
        Sqlcmd += "TA51_Auf_Stat, "
        Sqlcmd += "TA51_Status, "
        Sqlcmd += "TA51_JobBegin, "
        Sqlcmd += "TA51_SB, "
        Sqlcmd += "TA51_Sys_Stat, "
        Sqlcmd += "TA51_Herkunft, "
        Sqlcmd += "TA51_Platz_Ist, "
        Sqlcmd += "TA51_Entlohnung, "
        Sqlcmd += "TA51_Terminal, "
        Sqlcmd += "TA51_Bemerkung, "
        Sqlcmd += "TA51_Zoom, "
        Sqlcmd += "TA51_BuArt, "
        Sqlcmd += "TA51_IdTA55,"
        ' TA51_RefId is listed only for a positive id. The value branch further down uses the same
        ' test, so zero or negative ids supply no value for this column.
        If ARefId > 0 Then
            Sqlcmd += "TA51_RefId, "
        End If
        Sqlcmd += "TA51_UA51ID,"
        Sqlcmd += "TA51_Lagerplatz,"
        Sqlcmd += "TA51_Charge,"
        Sqlcmd += "TA51_Wert1,"
        Sqlcmd += "TA51_Wert2,"
        Sqlcmd += "TA51_Wert3,"
        Sqlcmd += "TA51_Wert4,"
        Sqlcmd += "TA51_Wert5,"
        Sqlcmd += "TA51_Gen_Stat,"
        Sqlcmd += "TA51_Anlage, "
        Sqlcmd += "TA51_Aenderung, "
        Sqlcmd += "TA51_User "
        ' The VALUES clause already opens the first quote, which the company-number value closes.
        Sqlcmd += ") VALUES ('"

        ' No leading quote here, because the line above already opened it.
        Sqlcmd = Sqlcmd & SqlStr(SystemConfig.G_Comp.Nr) & "', "  'TA51_FirmaNR
        ' TA51_RefNr and, two lines down, TA51_RueckNr are always written as empty strings by this
        ' insert.
        Sqlcmd = Sqlcmd & "'" & "', " 'TA51_RefNr
        Sqlcmd = Sqlcmd & "'" & SqlStr(AFATyp) & "', " 'TA51_Typ
        Sqlcmd = Sqlcmd & "'" & SqlStr(ABelegNr) & "', " 'TA51_BelegNr
        Sqlcmd = Sqlcmd & "'" & "', " 'TA51_RueckNr
        ' Numeric columns are appended without quotes via ToString.
        Sqlcmd = Sqlcmd & APersNr.ToString + ", " 'TA51_PersNr
        Sqlcmd = Sqlcmd & "'" & DateTag & "', " 'TA51_TagId 
        Sqlcmd = Sqlcmd & "'" & SqlStr(AZeitart) & "', " ' TA51_Zeitart
        Sqlcmd = Sqlcmd & "'" & SqlStr(AZusArt) & "', " 'TA51_ZusArt
        Sqlcmd = Sqlcmd & "'" & DateVon & "', " 'TA51_AnfangTS
        Sqlcmd = Sqlcmd & "'" & DateBis & "', " 'TA51_EndeTS
        ' Replace converts the Double to text in the current culture and then swaps comma for
        ' point. Under a comma-decimal culture, 2.5 becomes "2,5" and then "2.5", so SQL always
        ' sees a point decimal.
        Sqlcmd = Sqlcmd & Replace(ADauerTS, ",", ".").ToString + ", " 'TA51_DauerTS

        Sqlcmd = Sqlcmd & "'" & TimeVon & "', " 'TA51_Anfang
        ' Both rounding columns receive the fixed code 'LET'. TA51_RundEnd is written even when
        ' TA51_Ende is left out.
        Sqlcmd += "'LET', " ' Nicht Runden
        If Not AEnde Is Nothing Then
            Sqlcmd = Sqlcmd & "'" & TimeBis & "', " 'TA51_Ende
        End If
        Sqlcmd += "'LET', " ' Nicht Runden
        Sqlcmd = Sqlcmd & Replace(ADauer, ",", ".").ToString + ", " 'TA51_Dauer
        Sqlcmd = Sqlcmd & Replace(ASollTE, ",", ".").ToString + ", " 'TA51_Soll_TE
        Sqlcmd = Sqlcmd & Replace(ASollTELohn, ",", ".").ToString + ", " 'TA51_TE
        Sqlcmd = Sqlcmd & Replace(ASollTR, ",", ".").ToString + ", " 'TA51_Soll_TR
        Sqlcmd = Sqlcmd & Replace(ATR, ",", ".").ToString + ", " 'TA51_TR
        Sqlcmd = Sqlcmd & Replace(ASollZus, ",", ".").ToString + ", " 'TA51_Soll_Zus
        Sqlcmd = Sqlcmd & Replace(AMengeIst, ",", ".").ToString + ", " 'TA51_MengeIstGut
        Sqlcmd = Sqlcmd & Replace(AMengeAus, ",", ".").ToString + ", " 'TA51_MengeIstAus
        ' This insert marks rows with record type 'A' and status 'UE'; the TA50 copy writes status
        ' 'VA' instead.
        Sqlcmd += "'A', " 'TA51_Satzart 
        Sqlcmd = Sqlcmd & "'" & SqlStr(AAufStat) & "', " 'TA51_Auf_Stat
        Sqlcmd += "'UE', "  'TA51_Status
        ' JobBegin, Anlage and Aenderung all reuse the single DateNow taken at the start, so they
        ' carry the same moment.
        Sqlcmd = Sqlcmd & "'" & DateNow & "', " 'TA51_JobBegin
        Sqlcmd = Sqlcmd & ASB.ToString + ", " 'TA51_SB
        Sqlcmd += "'0', " 'TA51_Sys_Stat
        Sqlcmd = Sqlcmd & "'" & SqlStr(AHerkunft) & "', " 'TA51_Herkunft
        Sqlcmd = Sqlcmd & "'" & SqlStr(APlatzIst) & "', " 'TA51_Platz_Ist
        Sqlcmd = Sqlcmd & "'" & SqlStr(AEntlohnung) & "', " 'TA51_Entlohnung
        Sqlcmd = Sqlcmd & "'" & SqlStr(xLCHostName) & "', " 'TA51_Terminal
        ' The remark is always empty and TA51_Zoom is always 1 for rows created here.
        Sqlcmd = Sqlcmd & "'" & "" & "', " 'TA51_Bemerkung
        Sqlcmd += "1, " 'TA51_Zoom
        Sqlcmd = Sqlcmd & "'" & SqlStr(ABuArt) & "', " 'TA51_BuArt
        Sqlcmd = Sqlcmd & AIdTA55.ToString + ", " 'TA51_IdTa55
        If ARefId > 0 Then
            Sqlcmd = Sqlcmd & ARefId.ToString + ", " 'TA51_RefId
        End If
        Sqlcmd = Sqlcmd & AUA51ID.ToString + ", " 'TA51_UA51ID
        ' The ATA11Nr parameter is stored in the TA51_Lagerplatz column.
        Sqlcmd = Sqlcmd & "'" & SqlStr(ATA11Nr) & "', " 'TA51_Lagerplatz
        Sqlcmd = Sqlcmd & "'" & SqlStr(ACharge) & "', " 'TA51_Charge
        Sqlcmd = Sqlcmd & Replace(AVal1, ",", ".").ToString + ", " 'TA51_Wert1
        Sqlcmd = Sqlcmd & Replace(AVal2, ",", ".").ToString + ", " 'TA51_Wert2
        Sqlcmd = Sqlcmd & Replace(AVal3, ",", ".").ToString + ", " 'TA51_Wert3
        Sqlcmd = Sqlcmd & Replace(AVal4, ",", ".").ToString + ", " 'TA51_Wert4
        Sqlcmd = Sqlcmd & Replace(AVal5, ",", ".").ToString + ", " 'TA51_Wert5
        ' Gen_Stat is written as the unquoted number 0 here; the other statements in this file
        ' write the string '0'.
        Sqlcmd += "0, " 'TA51_Gen_Stat
        Sqlcmd = Sqlcmd & "'" & DateNow & "', " 'TA51_Anlage
        Sqlcmd = Sqlcmd & "'" & DateNow & "', " 'TA51_Aenderung
        Sqlcmd = Sqlcmd & "'" & SqlStr(SysVar.Gs_User) & "'" 'TA51_User
        Sqlcmd += ")"

        ' SQLDirect returns an empty string on success. Any other text marks failure: the
        ' statement is saved under "_Msg1", OnErrorMsg receives the statement, the error text and
        ' the caller's XML document, and the method returns False.
        RetStr = ContentFormatter.SQLDirect(Sqlcmd, "TimeRecordData.TA51Insert", Nothing, "", False)
        If RetStr.Length > 0 Then
            retbool = False
            SystemConfig.GCLV_Msg.Put(Sqlcmd, "_Msg1")
            RaiseEvent OnErrorMsg("TimeRecordData.TA51Insert", Nothing, "TimeRecordData.TA51Insert", "MSG00xx", Sqlcmd, RetStr, Axmld_S903)
        End If

        Return retbool

    End Function


    ''' <summary>
    ''' Insert TA51 in Table
    ''' </summary>
    Public Shared Function TA51Insert_TA50(ByRef Adr_TA50 As DataRow, _
                                           ByVal AZeitart As String, _
                                           ByVal ARefNr As String, _
                                           ByVal AFATyp As String,
                               ByVal AAnfangTS As Object, ByVal AEndeTS As Object, ByVal ADauerTS As Double, _
                               ByVal AAnfang As Object, ByVal AEnde As Object, ByVal ADauer As Double, _
                               ByVal AMengeIst As Double, ByVal AMengeAus As Double, ByVal AAufStat As String, ByVal AZusArt As String, _
                               ByVal ASollTE As Double, ByVal ASollTE_Lohn As Double, ByVal ASollTR As Double, ByVal ASollZus As Double, _
                               ByRef Axmld_S903 As Xml.XmlDocument) As Boolean

        ' Stays True unless SQLDirect reports an error text.
        Dim retbool As Boolean = True

        Dim Sqlcmd As String, DateNow As String, DateTag As String, DateVon As String, DateBis As String, TimeVon As String, TimeBis As String
        Dim RetStr As String

        ' Here the current time uses the same format code as the day id, and it is reused for
        ' JobBegin, Anlage and Aenderung.
        DateNow = DaltetecHelper.GetDate(5, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)
        ' The day id comes from the source TA50 row, not from a parameter.
        DateTag = DaltetecHelper.GetDate(5, Adr_TA50("TA50_TagId"), SysVar.G_SepDate, SysVar.G_SepTime, True)
        DateVon = DaltetecHelper.GetDate(3, AAnfangTS, SysVar.G_SepDate, SysVar.G_SepTime, True)
        DateBis = DaltetecHelper.GetDate(3, AEndeTS, SysVar.G_SepDate, SysVar.G_SepTime, True)
        TimeVon = DaltetecHelper.GetDate(3, AAnfang, SysVar.G_SepDate, SysVar.G_SepTime, True)
        TimeBis = DaltetecHelper.GetDate(3, AEnde, SysVar.G_SepDate, SysVar.G_SepTime, True)


        Sqlcmd = ""
        ' Unlike TA51Insert, the target table is fixed to TA51_FAB1.
        Sqlcmd = "INSERT INTO TA51_FAB1 ("

        Sqlcmd += "TA51_FirmaNR, "
        Sqlcmd += "TA51_RefNr, "
        Sqlcmd += "TA51_Typ, "
        Sqlcmd += "TA51_BelegNr, "
        Sqlcmd += "TA51_RueckNr, "
        Sqlcmd += "TA51_PersNr, "
        Sqlcmd += "TA51_TagId, "
        Sqlcmd += "TA51_Zeitart, "
        Sqlcmd += "TA51_ZusArt, "
        Sqlcmd += "TA51_AnfangTS, "
        Sqlcmd += "TA51_EndeTS, "
        Sqlcmd += "TA51_DauerTS, "
        Sqlcmd += "TA51_Anfang, "
        Sqlcmd += "TA51_RundAnf, "
        ' The same paired rule as in TA51Insert applies: the column is listed only when AEnde is
        ' given, matching the value branch below.
        If Not AEnde Is Nothing Then
            Sqlcmd += "TA51_Ende, "
        End If
        Sqlcmd += "TA51_RundEnd, "
        Sqlcmd += "TA51_Dauer, "
        Sqlcmd += "TA51_Soll_TE, "
        Sqlcmd += "TA51_TE, "
        Sqlcmd += "TA51_Soll_TR, "
        ' This column list has no TA51_TR, terminal, remark, storage place, batch, value or
        ' reference columns, so those get no value from this insert.
        Sqlcmd += "TA51_Soll_Zus, "
        Sqlcmd += "TA51_MengeIstGut, "
        Sqlcmd += "TA51_MengeIstAus, "
        Sqlcmd += "TA51_Satzart, "
        Sqlcmd += "TA51_Auf_Stat, "
        Sqlcmd += "TA51_Status, "
        Sqlcmd += "TA51_JobBegin, "
        Sqlcmd += "TA51_SB,"
        Sqlcmd += "TA51_Sys_Stat, "
        Sqlcmd += "TA51_Gen_Stat, "
        Sqlcmd += "TA51_Herkunft, "
        Sqlcmd += "TA51_Platz_Ist, "
        Sqlcmd += "TA51_Entlohnung, "
        Sqlcmd += "TA51_Anlage, "
        Sqlcmd += "TA51_Aenderung, "
        Sqlcmd += "TA51_User "
        Sqlcmd += ") VALUES ('"

        Sqlcmd = Sqlcmd & SqlStr(SystemConfig.G_Comp.Nr) & "', "  'TA51_FirmaNR
        ' The caller's reference number is written here, where TA51Insert writes an empty string.
        Sqlcmd = Sqlcmd & "'" & SqlStr(ARefNr) & "', " 'TA51_RefNr
        Sqlcmd = Sqlcmd & "'" & SqlStr(AFATyp) & "', " 'TA51_Typ
        ' Document number, feedback number, origin, actual place and wage type are copied from the
        ' TA50 row. SqlStr turns DBNull fields into ''.
        Sqlcmd = Sqlcmd & "'" & SqlStr(Adr_TA50("TA50_BelegNr")) & "', " 'TA51_BelegNr
        Sqlcmd = Sqlcmd & "'" & SqlStr(Adr_TA50("TA50_RueckNr")) & "', " 'TA51_RueckNr
        ' The person number is taken from the row's ToString without quotes, so the row must hold
        ' a numeric value.
        Sqlcmd = Sqlcmd & Adr_TA50("TA50_PersNr").ToString + ", " 'TA51_PersNr
        Sqlcmd = Sqlcmd & "'" & DateTag & "', " 'TA51_TagId 
        Sqlcmd = Sqlcmd & "'" & SqlStr(AZeitart) & "', " ' TA51_Zeitart
        Sqlcmd = Sqlcmd & "'" & SqlStr(AZusArt) & "', " 'TA51_ZusArt
        Sqlcmd = Sqlcmd & "'" & DateVon & "', " 'TA51_AnfangTS
        Sqlcmd = Sqlcmd & "'" & DateBis & "', " 'TA51_EndeTS
        Sqlcmd = Sqlcmd & Replace(ADauerTS, ",", ".").ToString + ", " 'TA51_DauerTS
        Sqlcmd = Sqlcmd & "'" & TimeVon & "', " 'TA51_Anfang
        Sqlcmd += "'LET', " ' Nicht Runden
        If Not AEnde Is Nothing Then
            Sqlcmd = Sqlcmd & "'" & TimeBis & "', " 'TA51_Ende
        End If
        Sqlcmd += "'LET', " ' Nicht Runden
        Sqlcmd = Sqlcmd & Replace(ADauer, ",", ".").ToString + ", " 'TA51_Dauer
        Sqlcmd = Sqlcmd & Replace(ASollTE, ",", ".").ToString + ", " 'TA51_Soll_TE
        Sqlcmd = Sqlcmd & Replace(ASollTE_Lohn, ",", ".").ToString + ", " 'TA51_TE
        Sqlcmd = Sqlcmd & Replace(ASollTR, ",", ".").ToString + ", " 'TA51_Soll_TR
        Sqlcmd = Sqlcmd & Replace(ASollZus, ",", ".").ToString + ", " 'TA51_Soll_Zus
        Sqlcmd = Sqlcmd & Replace(AMengeIst, ",", ".").ToString + ", " 'TA51_MengeIstGut
        Sqlcmd = Sqlcmd & Replace(AMengeAus, ",", ".").ToString + ", " 'TA51_MengeIstAus
        Sqlcmd += "'A', " 'TA51_Satzart 
        Sqlcmd = Sqlcmd & "'" & SqlStr(AAufStat) & "', " 'TA51_Auf_Stat
        ' Copied rows get status 'VA', while TA51Insert uses 'UE'.
        Sqlcmd += "'VA', "  'TA51_Status
        Sqlcmd = Sqlcmd & "'" & DateNow & "', " 'TA51_JobBegin
        ' A DBNull TA50_SB is written as 0, so the numeric column never receives empty text.
        If Not Adr_TA50("TA50_SB") Is DBNull.Value Then
            Sqlcmd = Sqlcmd & Adr_TA50("TA50_SB").ToString + ", " 'TA51_SB
        Else
            Sqlcmd = Sqlcmd & "0, " 'TA51_SB
        End If
        Sqlcmd += "'0', " 'TA51_Sys_Stat
        ' Both system and general status start at '0'.
        Sqlcmd += "'0', " 'TA51_Gen_Stat
        Sqlcmd = Sqlcmd & "'" & SqlStr(Adr_TA50("TA50_Herkunft")) & "', " 'TA51_Herkunft
        Sqlcmd = Sqlcmd & "'" & SqlStr(Adr_TA50("TA50_Platz_Ist")) & "', " 'TA51_Platz_Ist
        Sqlcmd = Sqlcmd & "'" & SqlStr(Adr_TA50("TA50_Entlohnung")) & "', " 'TA51_Entlohnung
        Sqlcmd = Sqlcmd & "'" & DateNow & "', " 'TA51_Anlage
        Sqlcmd = Sqlcmd & "'" & DateNow & "', " 'TA51_Aenderung
        Sqlcmd = Sqlcmd & "'" & SqlStr(SysVar.Gs_User) & "'" 'TA51_User
        Sqlcmd += ")"

        ' Failure handling matches TA51Insert: a non-empty SQLDirect result saves the statement,
        ' raises OnErrorMsg and makes the method return False.
        RetStr = ContentFormatter.SQLDirect(Sqlcmd, "TimeRecordData.TA51Insert_TA50", Nothing, "", False)
        If RetStr.Length > 0 Then
            retbool = False
            SystemConfig.GCLV_Msg.Put(Sqlcmd, "_Msg1")
            RaiseEvent OnErrorMsg("TimeRecordData.TA51Insert_TA50", Nothing, "TimeRecordData.TA51Insert_TA50", "MSG00xx", Sqlcmd, RetStr, Axmld_S903)
        End If

        Return retbool

    End Function

    ''' <summary>
    ''' Update TA51, set OrderData
    ''' </summary>
    ''' <param name="AAufStat">Gesamtstatus (A/E)</param>
    Public Shared Function TA51Update(ByVal ATA51_ID As Int64, ByVal APersNr As Int64, ByVal ABelegNr As String, ByVal AZeitart As String, ByVal ARefNr As String,
                               ByVal AAnfangTS As Object, ByVal AEndeTS As Object, ByVal ADauerTS As Double,
                               ByVal AAnfang As Object, ByVal AEnde As Object, ByVal ADauer As Double,
                               ByVal AMengeIst As Double, ByVal AMengeAus As Double, ByVal AAufStat As String, ByVal AZusArt As String,
                               ByVal ASollTE As Double, ByVal ASollTR As Double, ByVal ASollZus As Double, ByVal AUA51id As Int64,
                               ByRef Axmld_S903 As Xml.XmlDocument) As Boolean
        ' Stays True unless SQLDirect reports an error text.
        Dim retbool As Boolean = True
        Dim Sqlcmd As String
        Dim RetStr As String
        Dim DateNow As String
        Dim DateVon As String
        Dim DateBis As String
        Dim TimeVon As String
        Dim TimeBis As String

        DateNow = DaltetecHelper.GetDate(5, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)
        DateVon = DaltetecHelper.GetDate(3, AAnfangTS, SysVar.G_SepDate, SysVar.G_SepTime, True)
        DateBis = DaltetecHelper.GetDate(3, AEndeTS, SysVar.G_SepDate, SysVar.G_SepTime, True)
        TimeVon = DaltetecHelper.GetDate(3, AAnfang, SysVar.G_SepDate, SysVar.G_SepTime, True)
        TimeBis = DaltetecHelper.GetDate(3, AEnde, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' Overwrites person, document, time types, both time pairs, durations, targets and
        ' quantities of a single row. Type, day id, origin and the other columns set by the
        ' inserts are left as they are.
        Sqlcmd = "Update TA51_FAB1 set "
        Sqlcmd = Sqlcmd & "TA51_PersNr = " & APersNr.ToString()
        Sqlcmd = Sqlcmd & ",TA51_BelegNr = '" & SqlStr(ABelegNr) & "'"
        Sqlcmd = Sqlcmd & " ,TA51_Zeitart = '" & SqlStr(AZeitart) & "' "
        Sqlcmd = Sqlcmd & " ,TA51_ZusArt = '" & SqlStr(AZusArt) & "'"
        Sqlcmd = Sqlcmd & ",TA51_AnfangTS = '" & DateVon & "'"
        Sqlcmd = Sqlcmd & ",TA51_EndeTS = '" & DateBis & "'"
        Sqlcmd = Sqlcmd & ",TA51_DauerTS=" & Replace(ADauerTS.ToString(), ",", ".").ToString()
        Sqlcmd = Sqlcmd & ",TA51_Anfang = '" & TimeVon & "'"
        ' The end time is only overwritten when AEnde is given. Otherwise the stored TA51_Ende
        ' keeps its previous value.
        If Not AEnde Is Nothing Then
            Sqlcmd = Sqlcmd & ",TA51_Ende = '" & TimeBis & "'"
        End If
        Sqlcmd = Sqlcmd & ",TA51_Dauer =" & Replace(ADauer, ",", ".").ToString
        Sqlcmd = Sqlcmd & ",TA51_Soll_TE = " & Replace(ASollTE, ",", ".").ToString()
        ' There is no separate wage target parameter here, unlike the inserts, so the target value
        ' ASollTE is written to both columns.
        Sqlcmd = Sqlcmd & ",TA51_TE = " & Replace(ASollTE, ",", ".").ToString() ' Lege die Sollzeit in TE gleich wie in Sollte
        Sqlcmd = Sqlcmd & ",TA51_Soll_TR = " & Replace(ASollTR, ",", ".").ToString()
        Sqlcmd = Sqlcmd & ",TA51_Soll_Zus = " & Replace(ASollZus, ",", ".").ToString()
        Sqlcmd = Sqlcmd & ",TA51_MengeIstGut = " & Replace(AMengeIst, ",", ".").ToString()
        Sqlcmd = Sqlcmd & ",TA51_MengeIstAus = " & Replace(AMengeAus, ",", ".").ToString()
        Sqlcmd = Sqlcmd & ",TA51_Auf_Stat = '" & SqlStr(AAufStat) & "'"
        ' Every update resets TA51_Gen_Stat to '0' and records TA51_UA51Id from the caller.
        Sqlcmd = Sqlcmd & ",TA51_Gen_Stat = '0'"
        Sqlcmd = Sqlcmd & ",TA51_UA51Id = " & AUA51id.ToString()
        Sqlcmd = Sqlcmd & ",TA51_Aenderung = '" & DateNow & "'"
        Sqlcmd = Sqlcmd & ",TA51_User = '" & SqlStr(SysVar.Gs_User) & "'"
        ' Company number plus TA51_ID restricts the change to one row.
        Sqlcmd = Sqlcmd & " where "
        Sqlcmd = Sqlcmd & "TA51_FirmaNR = '" & SqlStr(SystemConfig.G_Comp.Nr) & "'"
        Sqlcmd = Sqlcmd & " and TA51_ID =" + ATA51_ID.ToString()
        RetStr = ContentFormatter.SQLDirect(Sqlcmd, "TimeRecordData.TA51Update", Nothing, "", False)
        If RetStr.Length > 0 Then
            retbool = False
            SystemConfig.GCLV_Msg.Put(Sqlcmd, "_Msg1")
            RaiseEvent OnErrorMsg("TimeRecordData.TA51Update", Nothing, "TimeRecordData.TA51Update", "MSG00xx", Sqlcmd, RetStr, Axmld_S903)  'error output
        End If
        Return retbool
    End Function


    ''' <summary>
    ''' Set Status for Person/Day
    ''' </summary>
    ''' <param name="ADay">Only the Day</param>
    ''' <param name="AFromDay">Yes - From This Day in the future (set Status temp online) / No Insert Status on this day</param>
    Public Shared Function TA51Update_StatusDay(ByRef APersnr As Int64, ByRef ADay As Date, ByVal AStatusTmp As String, ByVal AFromDay As Boolean) As Object
        ' Reported back as the Object result, holding a Boolean.
        Dim retbool As Boolean = True
        Dim SqlCmd As String = ""
        Dim tcmd As IDbCommand = Nothing
        Dim DateTag As String
        ' By default the WHERE clause compares the day id with "=", so only ADay is affected.
        Dim Tag As String = "="
        Dim StatusFilter As String = ""
        Dim DateNow As String = DaltetecHelper.GetDate(3, Now.AddMinutes(-5), SysVar.G_SepDate, SysVar.G_SepTime, True) ' 5 Minuten Rückverstellen 

        DateTag = DaltetecHelper.GetDate(5, ADay, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' With AFromDay the comparison becomes ">=", covering ADay and every later day. Rows
        ' already holding AStatusTmp are excluded, so they are not rewritten.
        If AFromDay Then
            Tag = ">="
            StatusFilter = " and TA51_Status <> '" & SqlStr(AStatusTmp) & "' "
        End If

        Try
            ' The intent is only logged when the global log level is 40 or higher.
            If SysVar.G_Log >= 40 Then
                RaiseEvent OnLog("TimeRecordData.TA51Update_StatusDay", "IztProt", "Status für die Person an dem Tag " & DateTag & " auf " & AStatusTmp & " setzen ")
            End If

            SqlCmd = "update TA51_FAB1"
            SqlCmd = SqlCmd & " Set TA51_Status = '" & SqlStr(AStatusTmp) & "'" 'TA51_Status
            SqlCmd = SqlCmd & " ,TA51_Gen_Stat = '0'" 'TA51_Gen_Stat
            SqlCmd = SqlCmd & " where "
            SqlCmd = SqlCmd & " TA51_FirmaNR = '" & SqlStr(SystemConfig.G_Comp.Nr) & "' "
            SqlCmd = SqlCmd & " and TA51_PersNr = " & APersnr.ToString()
            ' Tag supplies the operator, so the clause reads either TA51_TagId = 'day' or
            ' TA51_TagId >= 'day'.
            SqlCmd = SqlCmd & " and TA51_TagId " & Tag & "'" & DateTag & "' "
            SqlCmd += StatusFilter


            ' Runs directly on the shared connection instead of through SQLDirect, so failures
            ' arrive as exceptions caught below.
            tcmd = SysVar.DBCon.CreateCommand
            tcmd.CommandText = SqlCmd
            tcmd.ExecuteNonQuery()


        Catch ex As Exception
            ' The error goes to the "IztErrLog" log with the host name, the exception message and
            ' the statement, and the result becomes False. No OnErrorMsg is raised here.
            RaiseEvent OnLog("TimeRecordData.TA51Update_StatusDay", "IztErrLog", Now.ToString & "  --  Fehler bei Update Status Tag TA51_Status = '" & AStatusTmp & "'>" & SysVar.G_HostName &
                   "< Tag >" & Now.ToString & "<" & vbNewLine & ex.Message & vbNewLine & SqlCmd)
            retbool = False
        End Try
        ' The command is disposed after both success and a caught failure.
        If tcmd IsNot Nothing Then tcmd.Dispose()
        Return retbool
    End Function

    ''' <summary>
    ''' Update TA51, set Aufstat in Field (necessary for beginnenden Tagen)
    ''' </summary>
    Public Shared Function TA51UpdateAufStat(ByVal ABelegnr As String, ByVal APersNr As Int64, ByVal AAnfangTS As Date,
                                             ByVal AStatus As String) As Boolean
        ' Stays True unless SQLDirect reports an error text.
        Dim retbool As Boolean = True
        Dim Sqlcmd As String
        Dim DateNow As String
        Dim DateVon As String
        Dim RetStr As String

        DateNow = DaltetecHelper.GetDate(5, Date.Now, SysVar.G_SepDate, SysVar.G_SepTime, True)
        DateVon = DaltetecHelper.GetDate(3, AAnfangTS, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' Sets the overall order status and resets both TA51_Status and TA51_Gen_Stat to '0' while
        ' stamping the change time and user.
        Sqlcmd = "Update TA51_FAB1 set "
        Sqlcmd = Sqlcmd & " TA51_Auf_Stat = '" & SqlStr(AStatus) & "'"
        Sqlcmd = Sqlcmd & " ,TA51_Status = '0'"
        Sqlcmd = Sqlcmd & " ,TA51_Gen_Stat = '0'"
        Sqlcmd = Sqlcmd & ",TA51_Aenderung = '" & DateNow & "'"
        Sqlcmd = Sqlcmd & ",TA51_User = '" & SqlStr(SysVar.Gs_User) & "'"
        Sqlcmd = Sqlcmd & " where "
        Sqlcmd = Sqlcmd & "TA51_FirmaNR = '" & SqlStr(SystemConfig.G_Comp.Nr) & "'"
        ' Rows are matched by start timestamp, document number and person rather than by id, so
        ' every row sharing those three values is updated together.
        Sqlcmd = Sqlcmd & " and TA51_AnfangTS = '" & DateVon & "' "
        Sqlcmd = Sqlcmd & " and TA51_Belegnr = '" & SqlStr(ABelegnr) & "' "
        Sqlcmd = Sqlcmd & " and TA51_Persnr  =" & APersNr.ToString()
        ' The caller name passed to SQLDirect is empty here, unlike the other SQLDirect calls in
        ' this file.
        RetStr = ContentFormatter.SQLDirect(Sqlcmd, "", Nothing, "", False)
        If RetStr.Length > 0 Then
            retbool = False
            SystemConfig.GCLV_Msg.Put(Sqlcmd, "_Msg1")
            ' No XML document is available in this method, so Nothing is passed to the error
            ' event.
            RaiseEvent OnErrorMsg("TimeRecordData.TA51UpdateAufStat", Nothing, "TimeRecordData.TA51UpdateAufStat", "MSG00xx", Sqlcmd, RetStr, Nothing)
        End If

        Return retbool

    End Function

    ''' <summary>
    ''' Update TA51, Set Stat_Sys (Access from Gnr. = 5)
    ''' </summary>
    Public Shared Function TA51UpdateStatSys(ByVal ATable As String, ByVal ATA51_ID As Int64, ByVal ASysStat As String) As Boolean
        ' Stays True unless executing the command throws.
        Dim retbool As Boolean = True
        Dim Sqlcmd As String
        Dim tcmd As IDbCommand = Nothing
        Dim DateNow As String

        DateNow = DaltetecHelper.GetDate(5, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' ATable selects which TA51-layout table is changed; only TA51_Sys_Stat is set, without
        ' change time or user.
        Sqlcmd = "Update " & ATable & " set "
        Sqlcmd = Sqlcmd & " TA51_Sys_Stat = '" & SqlStr(ASysStat) & "'"
        Sqlcmd = Sqlcmd & " where "
        Sqlcmd = Sqlcmd & "TA51_FirmaNR = '" & SqlStr(SystemConfig.G_Comp.Nr) & "'"
        ' Company number plus TA51_ID limits the change to one row.
        Sqlcmd = Sqlcmd & " and TA51_ID =" + ATA51_ID.ToString()
        ' A thrown exception saves the statement under "_Msg1", passes the exception to OnErrorMsg
        ' and makes the method return False.
        Try
            tcmd = SysVar.DBCon.CreateCommand
            tcmd.CommandText = Sqlcmd
            tcmd.ExecuteNonQuery()
        Catch ex As Exception
            retbool = False
            SystemConfig.GCLV_Msg.Put(Sqlcmd, "_Msg1")
            RaiseEvent OnErrorMsg("TimeRecordData.TA51UpdateStatSys", ex, "TimeRecordData.TA51UpdateStatSys", "MSG00xx", Sqlcmd, "", Nothing)
        End Try
        ' The command is disposed after both success and a caught failure.
        If tcmd IsNot Nothing Then tcmd.Dispose()
        Return retbool
    End Function


    ''' <summary>
    ''' Update TA51, Set Stat_Sys (Access from Visual Basic)
    ''' </summary>
    Public Shared Function TA51UpdateStatSysVB(ByVal ATable As String, ByVal ATagVon As String, ByVal ATagBis As String, ByVal ASysStat As String) As Boolean
        ' Stays True unless executing the command throws.
        Dim retbool As Boolean = True
        Dim Sqlcmd As String
        Dim tcmd As IDbCommand = Nothing
        Dim DateNow As String

        DateNow = DaltetecHelper.GetDate(5, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' Sets only TA51_Sys_Stat, for every row of the company whose day id lies in the given
        ' range.
        Sqlcmd = "Update " & ATable & " set "
        Sqlcmd = Sqlcmd & " TA51_Sys_Stat = '" & SqlStr(ASysStat) & "'"
        Sqlcmd = Sqlcmd & " where "
        Sqlcmd = Sqlcmd & "TA51_FirmaNR = '" & SqlStr(SystemConfig.G_Comp.Nr) & "'"
        ' Both bounds are inclusive and are passed as quoted text, so they must already be in the
        ' day-id format stored in the table; a start later than the end matches no rows.
        Sqlcmd = Sqlcmd & " and (TA51_Tagid >= '" & SqlStr(ATagVon) & "' "
        Sqlcmd = Sqlcmd & " and TA51_TagId <= '" & SqlStr(ATagBis) & "' )"
        ' Error handling and disposal match TA51UpdateStatSys: a caught exception saves the
        ' statement, raises OnErrorMsg and makes the method return False.
        Try
            tcmd = SysVar.DBCon.CreateCommand
            tcmd.CommandText = Sqlcmd
            tcmd.ExecuteNonQuery()
        Catch ex As Exception
            retbool = False
            SystemConfig.GCLV_Msg.Put(Sqlcmd, "_Msg1")
            RaiseEvent OnErrorMsg("TimeRecordData.TA51UpdateStatSysVB", ex, "TimeRecordData.TA51UpdateStatSysVB", "MSG00xx", Sqlcmd, "", Nothing)
        End Try
        If tcmd IsNot Nothing Then tcmd.Dispose()
        Return retbool
    End Function

#End Region ' SQL TA51 FAB



End Class
