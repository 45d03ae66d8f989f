' Holds the booking-write logic for the T951_Buchungsdaten table: T951BD1SACalc chooses the
' Satzart letter and day id for a new booking by comparing it with the person's last booking, and
' the insert and update methods write rows by building SQL text and running it directly or through
' stored procedures in KSMaster. Text values go through SqlLiteralText before being placed between
' quotes, and dates go through GetDate with format code 3 for timestamps and 5 for day ids. Most
' failures are reported through the OnLog event rather than thrown. Several methods take an
' optional IDbCommand so a caller can run a sequence of writes on one command it owns.
Partial Public Class TimeRecordData


    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. O'Neil
    ''' becomes O''Neil; Nothing becomes an empty string, so the literal is written as ''.
    ''' </summary>
    Private Shared Function SqlLiteralText(ByVal AValue As String) As String
        If AValue Is Nothing Then Return ""
        Return AValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Sets ASA to the Satzart letter K, G or A for a booking at ATime and sets ATagId to the day
    ''' the booking belongs to. It first looks up the person's last booking with T951BD1LastSa, then
    ''' branches on the whole days between the new booking's date and that booking's date. ATagId is
    ''' read as input in the next-day branch before it is overwritten, so callers must pass the day
    ''' id they expect there.
    ''' </summary>
    Public Shared Function T951BD1SACalc(ByVal ADatumTS As Date, ByVal APersNr As Long, ByVal AKst As String, ByRef Acla_T921 As ShiftDefinition, ByRef ASA As String, ByRef ATagId As Date, ByVal ATime As Date) As Boolean
        Dim ret As Boolean = False
        Dim lastRow As DataRow = Nothing
        Dim prevRow As DataRow = Nothing
        Dim lastDay, dat_Day As String
        Dim lastDate, dayDate As Date
        Dim diff As TimeSpan
        Dim shiftBegin, shiftEnd As Date
        Dim kst, arbIst As String
        Dim tagIdCheck As Date
        ' Minutes after a night shift's end within which a booking still belongs to the previous
        ' day's shift.
        Dim tolerance As Integer = 60

        dayDate = ADatumTS
        ' Date text of the new booking, used below to build the shift start and end times on that
        ' day.
        dat_Day = GetDate(5, dayDate, G_SepDate, G_SepTime, False)

        ' When no last booking is found, the Else branch starts a new day with K on the booking's
        ' own date.
        If T951BD1LastSa(APersNr, ATime, lastRow, ktBuchung.ktbLast, Nothing) Then
            ret = True
            lastDay = GetDate(5, lastRow("T951_DatumTs"), G_SepDate, G_SepTime, False)
            ' The last booking's timestamp is turned into text and parsed back, so diff.Days
            ' compares it as a date with the new booking.
            lastDate = CDate(lastDay)
            diff = dayDate.Subtract(lastDate)
            ' 0 means same day as the last booking, 1 the following day; any other value,
            ' including a negative one, starts a fresh day.
            Select Case diff.Days
                Case 0
                    kst = ""
                    arbIst = ""
                    ' Same-day sequence: after G comes K, after K or A comes G, so bookings
                    ' alternate within the day.
                    Select Case lastRow("T951_Satzart")
                        Case "K"
                            ASA = "G"
                            ' After K the next booking is G. Its cost centre is taken from a
                            ' second search with ktBuchung.CostCenter.
                            If T951BD1LastSa(APersNr, ATime, prevRow, ktBuchung.CostCenter, Nothing) Then
                                kst = CStr(prevRow("T951_Kst"))
                                arbIst = CStr(prevRow("T951_ArbIst"))
                            End If
                        Case "A"
                            ASA = "G"
                            kst = CStr(lastRow("T951_Kst"))
                            arbIst = CStr(lastRow("T951_ArbIst"))
                        Case "G"
                            ASA = "K"
                    End Select
                    ' A cost centre given with the booking overrides the letter chosen above: if
                    ' the last cost centre is "100" and AKst is "200" the result is A, and if AKst
                    ' is "100" it is G. A blank AKst leaves the letter unchanged.
                    If kst.Length > 0 Then
                        If Trim(AKst).Length > 0 Then
                            If AKst <> kst Then
                                ASA = "A"
                            Else
                                ASA = "G"
                            End If
                        End If
                    End If
                    ' A same-day booking keeps the day id of the booking before it.
                    ATagId = CDate(lastRow("T951_TagId"))

                Case 1
                    ' Without a shift definition the shift is taken as 07:00:00 to 15:30:00 on the
                    ' booking's date.
                    If Acla_T921 IsNot Nothing Then
                        shiftBegin = CDate(dat_Day & " " & Acla_T921.StartTime1)
                        shiftEnd = CDate(dat_Day & " " & Acla_T921.EndTime1)
                    Else
                        shiftBegin = CDate(dat_Day & " 07:00:00")
                        shiftEnd = CDate(dat_Day & " 15:30:00")
                    End If

                    ' A start later than the end means the shift runs past midnight, e.g. 22:00 to
                    ' 06:00. Bookings up to shiftEnd plus tolerance still belong to the previous
                    ' day's shift: with an end of 06:00, a booking at 06:45 continues the last
                    ' booking's day, while one at 07:30 starts a new day with K.
                    If shiftBegin > shiftEnd Then
                        If ATime > shiftEnd.AddMinutes(tolerance) Then
                            ASA = "K"
                            ATagId = CDate(dat_Day)
                        Else
                            ATagId = CDate(lastRow("T951_TagId"))
                            Select Case lastRow("T951_Satzart")
                                Case "K"
                                    ASA = "G"
                                    If T951BD1LastSa(APersNr, ATime, prevRow, ktBuchung.CostCenter, Nothing) Then
                                        kst = CStr(prevRow("T951_Kst"))
                                        arbIst = CStr(prevRow("T951_ArbIst"))
                                    End If
                                Case "A"
                                    ASA = "G"
                                    kst = CStr(lastRow("T951_Kst"))
                                    arbIst = CStr(lastRow("T951_ArbIst"))
                                Case "G"
                                    ASA = "K"
                            End Select
                        End If
                    Else
                        ' Day shift on the following day: the sequence only continues if the
                        ' caller's ATagId equals the day id T951TagIdCheck derives from the last
                        ' booking and less than 14 hours have passed since that booking; otherwise
                        ' a new day starts with K.
                        tagIdCheck = T951TagIdCheck(CDate(lastRow("T951_DatumTS")), CStr(lastRow("T951_Satzart")), ATime)
                        ' Measured from the last booking's full timestamp, so a booking at 06:00
                        ' after one at 20:00 the day before gives 10 hours and can continue the
                        ' sequence.
                        diff = dayDate.Subtract(lastRow("T951_DatumTS"))
                        If ATagId = tagIdCheck And diff.TotalHours < 14 Then
                            Select Case lastRow("T951_Satzart")
                                Case "K"
                                    ASA = "G"
                                    If T951BD1LastSa(APersNr, ATime, prevRow, ktBuchung.CostCenter, Nothing) Then
                                        kst = CStr(prevRow("T951_Kst"))
                                        arbIst = CStr(prevRow("T951_ArbIst"))
                                    End If
                                Case "A"
                                    ASA = "G"
                                    kst = CStr(lastRow("T951_Kst"))
                                    arbIst = CStr(lastRow("T951_ArbIst"))
                                Case "G"
                                    ASA = "K"
                            End Select
                        Else
                            ASA = "K"
                            ATagId = dayDate
                        End If
                        ret = True
                    End If

                Case Else
                    ' Gaps of two or more days, or a booking dated before the last one, always
                    ' open a new day.
                    ret = True
                    ASA = "K"
                    ATagId = dayDate
            End Select
        Else
            ret = True
            ASA = "K"
            ATagId = dayDate
        End If

        ' Runs the chosen day id through GetDate and back, so the caller gets it in the same form
        ' as the other day ids.
        ATagId = CDate(GetDate(5, ATagId, G_SepDate, G_SepTime, False))
        Return ret
    End Function

    ''' <summary>
    ''' Writes a booking with order data for a person at ADate. If no row exists yet for that
    ''' company, person and exact timestamp, a full row is inserted through T951Insert. If a row
    ''' exists and its Satzart is neither G nor N, only its RueckNr and Zeitart are updated.
    ''' </summary>
    Public Shared Function T951FABuchungCreate(ByVal ADate As Date, ByVal ATagId As Date, ByVal APersNr As Long, ByVal ASatzArt As String,
                   ByVal AKst As String, ByVal AArbPlatz As String, ByVal ARueckNr As String, ByVal AMengeIst As Double, ByVal AZeitart As String, ByVal ATA29Nr As String, ByVal AHerkunft As String, ByVal AStatus As String, ByRef ASql_T951 As IDbCommand) As Boolean
        Dim dummy As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim row As DataRow = Nothing
        Dim sSql, dat_T951 As String
        Dim isNew As Boolean = True

        ' Format code 3 matches the format T951Insert and T951Update_RueckNr use for T951_DatumTS,
        ' so the lookup, the insert and the update all address the same row.
        dat_T951 = GetDate(3, ADate, G_SepDate, G_SepTime, True)

        sSql = "Select T951_DatumTS,T951_Satzart from T951_Buchungsdaten"
        sSql = sSql & " where "
        sSql = sSql & " T951_Firmanr = '" & G_Comp.Nr & "'"
        sSql = sSql & " and T951_Persnr = " & APersNr.ToString
        sSql = sSql & " and T951_datumts = '" & dat_T951 & "'"

        ' The caller's ASql_T951 command is passed on, so the lookup and the following write run
        ' on the same command.
        ds = GetDataSql("T951_Buchungsdaten", sSql, dummy, ASql_T951, "", Nothing)
        If ds IsNot Nothing Then
            dt = ds.Tables("T951_Buchungsdaten")
            If dt IsNot Nothing Then
                ' Only the first matching row is examined; the timestamp and person identify the
                ' booking.
                If dt.Rows.Count > 0 Then
                    row = dt.Rows(0)
                    isNew = False
                End If
            End If
        End If

        If isNew Then
            T951Insert(ADate, ATagId, APersNr, ASatzArt, AKst, AArbPlatz, ARueckNr, AMengeIst, AZeitart, AHerkunft, AStatus, ATA29Nr, ASql_T951)
        Else
            If row("T951_Satzart") = "G" Or row("T951_Satzart") = "N" Then
                ' Satzart G und N bleiben unverändert
            Else
                T951Update_RueckNr(APersNr, ADate, ARueckNr, AZeitart, ASql_T951)
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Inserts one booking row with a plain INSERT and then calls the stored procedure
    ''' kspr_T951_MKG with the same company, timestamp, day id, person and booking values. The
    ''' procedure is called even when the insert reported an error. Errors from either statement are
    ''' logged and not thrown.
    ''' </summary>
    Public Shared Function T951Insert(ByVal ADate As Date, ByVal ATagId As Date, ByVal APersNr As Long,
                                       ByVal ASatzArt As String, ByVal AKst As String, ByVal AArbPlatz As String, ByVal ARueckNr As String, ByVal AMengeIst As Double, ByVal AZeitart As String, ByVal AHerkunft As String, ByVal AStatus As String, ByVal ATA29Nr As String, ByRef ASql_T951 As IDbCommand) As Boolean
        Dim ret As Boolean = True
        Dim sSql As String
        Dim dat_T951, dat_T951_Tagid As String
        Dim upd As Integer = 0
        Dim tmp As String
        Dim cKorZeit As String

        Dim ATZart As String

        ' A Zeitart of Nothing or an empty string both fall back to the configured value
        ' "ZeitartArbeit".
        If AZeitart Is Nothing Then AZeitart = T900GetValue("ZeitartArbeit")
        If AZeitart.Length = 0 Then
            ATZart = T900GetValue("ZeitartArbeit")
        Else
            ATZart = AZeitart
        End If

        ' Timestamp written to both T951_Anlage and T951_Aenderung.
        cKorZeit = GetDate(3, Now, G_SepDate, G_SepTime, True)
        dat_T951 = GetDate(3, ADate, G_SepDate, G_SepTime, True)
        dat_T951_Tagid = GetDate(5, ATagId, G_SepDate, G_SepTime, True)

        ' An empty Satzart stores 1 in T951_KGAuto, any other Satzart stores 0.
        If ASatzArt.Length = 0 Then upd = 1
        sSql = ""
        ' The column list and the VALUES list are matched by position only; any column added here
        ' needs a value at the same place below.
        sSql = "INSERT INTO dbo.T951_Buchungsdaten ("
        sSql = sSql & "T951_FirmaNR, "
        sSql = sSql & "T951_DatumTS, "
        sSql = sSql & "T951_RundAnf, "
        sSql = sSql & "T951_RundEnd, "
        sSql = sSql & "T951_TagId,"

        sSql = sSql & "T951_PersNr, "
        sSql = sSql & "T951_Satzart, "
        sSql = sSql & "T951_Zeitart, "
        sSql = sSql & "T951_Kst, "

        sSql = sSql & "T951_Pause, "
        sSql = sSql & "T951_PauseAbw, "
        sSql = sSql & "T951_IstZeit, "
        sSql = sSql & "T951_KorZeit, "

        sSql = sSql & "T951_Status, "
        sSql = sSql & "T951_PruefStatus, "
        sSql = sSql & "T951_Herkunft, "

        sSql = sSql & "T951_Terminal, "

        sSql = sSql & " T951_Bemerkung, "     '20.04.07
        sSql = sSql & " T951_AE, "            '20.04.07
        sSql = sSql & " T951_AEA, "           '05.10.11
        sSql = sSql & " T951_AEE, "           '05.10.11
        sSql = sSql & " T951_KGAuto, "        '20.04.07
        sSql = sSql & " T951_ArbIst, "        '20.04.07
        sSql = sSql & " T951_RueckNr, "        '20.04.07
        sSql = sSql & " T951_IstMenge, "        '20.04.07
        sSql = sSql & " T951_Taetigkeit, "        '20.04.07

        sSql = sSql & "T951_Anlage, "
        sSql = sSql & "T951_Aenderung, "
        sSql = sSql & "T951_User "

        sSql = sSql & ") VALUES ('"
        sSql = sSql & G_Comp.Nr & "', "
        sSql = sSql & "'" & dat_T951 & "', "
        ' Empty text for T951_RundAnf and T951_RundEnd.
        sSql = sSql & "'" & "', "
        sSql = sSql & "'" & "', "
        sSql = sSql & "'" & dat_T951_Tagid & "', "

        sSql = sSql & APersNr.ToString & ", "
        sSql = sSql & "'" & SqlLiteralText(ASatzArt) & "', "                 ' ASatzart
        sSql = sSql & "'" & SqlLiteralText(ATZart) & "', "                   ' Zeitart
        sSql = sSql & "'" & SqlLiteralText(AKst) & "', "                     ' Kst

        sSql = sSql & "0, "       ' pause
        sSql = sSql & "0, "       ' pausa
        sSql = sSql & "0, "       ' Istzeit
        sSql = sSql & "0, "       ' KorrZeit
        sSql = sSql & "'" & SqlLiteralText(AStatus) & "', "       ' Status

        sSql = sSql & "'" & "', "                   ' pruefstatus
        sSql = sSql & "'" & SqlLiteralText(AHerkunft) & "', "       ' Herkunft
        sSql = sSql & "'" & SqlLiteralText(G_HostName) & "', "       ' Terminal

        ' Empty text for T951_Bemerkung and T951_AE, then 0 for T951_AEA and T951_AEE.
        sSql = sSql & "'" & "',"
        sSql = sSql & "'" & "',"

        sSql = sSql & "0,"
        sSql = sSql & "0,"

        sSql = sSql & upd.ToString & ", "
        ' AArbPlatz fills T951_ArbIst and ATA29Nr fills T951_Taetigkeit.
        sSql = sSql & "'" & SqlLiteralText(AArbPlatz) & "', "
        sSql = sSql & "'" & SqlLiteralText(ARueckNr) & "', "
        ' A decimal comma from the current culture is turned into a point for SQL, e.g. 2,5
        ' becomes 2.5.
        sSql = sSql & Replace(AMengeIst.ToString, ",", ".") & ", "
        sSql = sSql & "'" & SqlLiteralText(ATA29Nr) & "', "


        sSql = sSql & "'" & cKorZeit & "', "
        sSql = sSql & "'" & cKorZeit & "', "          ' T951_Aenderung
        sSql = sSql & "'" & SqlLiteralText(Gs_User) & "'"
        sSql = sSql & ")"
        ' SQLDirect returns an empty string on success; any returned text is logged together with
        ' the statement.
        tmp = SQLDirect(sSql, "T951Insert", ASql_T951)
        If tmp.Length > 0 Then
            RaiseEvent OnLog("ks001.T951Insert", "ErrLog", tmp & Chr(13) & sSql)
        End If

        ' The procedure arguments are positional and must stay in the order of its parameter list.
        sSql = "exec KSMaster.dbo.kspr_T951_MKG "
        sSql = sSql & "'" & G_Comp.Nr & "',"
        sSql = sSql & "'" & dat_T951 & "',"
        sSql = sSql & "'" & dat_T951_Tagid & "', "
        sSql = sSql & APersNr.ToString                     ' PersNr
        sSql = sSql & ",'" & SqlLiteralText(AKst) & "'"
        sSql = sSql & ",'" & SqlLiteralText(AArbPlatz) & "'"

        sSql = sSql & ",'" & SqlLiteralText(ASatzArt) & "'"       ' Satzart
        sSql = sSql & ",'" & SqlLiteralText(ATZart) & "'"         ' Zeitart1
        sSql = sSql & ",'" & SqlLiteralText(G_HostName) & "'"       ' Terminal
        sSql = sSql & ",'" & SqlLiteralText(AHerkunft) & "'"        ' CallTyp

        tmp = SQLDirect(sSql, "T951Insert-kspr_T951_MKG", ASql_T951)
        If tmp.Length > 0 Then
            RaiseEvent OnLog("ks001.T951Insert-kspr_T951_MKG - not found?", "ErrLog", tmp & Chr(13) & sSql)
        End If

        Return ret
    End Function


    ''' <summary>
    ''' Inserts a booking through the stored procedure kspr_T951BD1Insert instead of a direct
    ''' INSERT, passing AKGAuto as given. It runs SQLDirect without a caller's command, and errors
    ''' are only logged.
    ''' </summary>
    Public Shared Sub T951BD1Insert(ByVal ADate As Date, ByVal ATagId As Date, ByVal APersNr As Long, ByVal ASatzArt As String,
                    ByVal AKst As String, ByVal AArbPlatz As String, ByVal ARueckNr As String, ByVal AMengeIst As Double, ByVal AZeitart As String, ByVal AHerkunft As String, ByVal AStatus As String, ByVal ATA29Nr As String, ByVal AKGAuto As Integer)
        Dim sSql As String
        Dim dat_T951, dat_T951_Tagid As String
        Dim tmp As String
        Dim cKorZeit As String

        Dim ATZart As String

        ' An empty Zeitart is replaced by the configured "ZeitartArbeit".
        If AZeitart.Length = 0 Then
            ATZart = T900GetValue("ZeitartArbeit")
        Else
            ATZart = AZeitart
        End If

        cKorZeit = GetDate(3, Now, G_SepDate, G_SepTime, True)
        dat_T951 = GetDate(3, ADate, G_SepDate, G_SepTime, True)
        dat_T951_Tagid = GetDate(5, ATagId, G_SepDate, G_SepTime, True)

        ' The arguments are positional and must match the procedure's parameter order.
        sSql = "exec ksmaster.dbo.kspr_T951BD1Insert "
        sSql = sSql & "'" & G_Comp.Nr & "'"             ' AFirma
        sSql = sSql & ",'" & dat_T951 & "'"             ' ADateTS
        sSql = sSql & ",'" & dat_T951_Tagid & "'"       ' AtagId
        sSql = sSql & "," & APersNr.ToString            ' APersNr
        sSql = sSql & ",'" & SqlLiteralText(ASatzArt) & "'"             ' ASatzArt
        sSql = sSql & ",'" & SqlLiteralText(ATZart) & "'"               ' AZeitart1
        sSql = sSql & ",'" & SqlLiteralText(AKst) & "'"                 ' AKst
        sSql = sSql & ",'" & SqlLiteralText(AStatus) & "'"              ' AStatus
        sSql = sSql & ",'" & SqlLiteralText(AHerkunft) & "'"            ' AHerkunft
        sSql = sSql & ",'" & SqlLiteralText(G_HostName) & "'"           ' ATerminal
        sSql = sSql & "," & AKGAuto.ToString            ' AKGAuto
        sSql = sSql & ",'" & SqlLiteralText(AArbPlatz) & "'"            ' AArbeitsplatz
        sSql = sSql & ",'" & SqlLiteralText(ARueckNr) & "'"             ' ARrueckNr
        ' Decimal comma turned into a point, as in T951Insert.
        sSql = sSql & "," & Replace(AMengeIst.ToString, ",", ".")            ' AMengeIst  13.4.11

        sSql = sSql & ",'" & SqlLiteralText(ATA29Nr) & "'"              ' ATA29Nr

        sSql = sSql & ",'" & SqlLiteralText(Gs_User) & "'"               ' AErfass


        tmp = SQLDirect(sSql, "T951BD1Insert")
        If tmp.Length > 0 Then
            RaiseEvent OnLog("ks001.T951BD1Insert", "ErrLog", tmp & Chr(13) & sSql)
        End If


    End Sub

    ' 17.08.15
    Public Shared Sub T951BD1InsertN(ByVal ADate As Date, ByVal ATagId As Date, ByVal APersNr As Long, ByVal ASatzArt As String,
                   ByVal AKst As String, ByVal AArbPlatz As String, ByVal ARueckNr As String, ByVal AMengeIst As Double, ByVal AZeitart As String, ByVal AHerkunft As String, ByVal AStatus As String, ByVal ATA29Nr As String, ByVal AKGAuto As Integer, ByVal AT909Platz As String)
        ' Same as T951BD1Insert but calls kspr_T951BD1InsertN and passes AT909Platz as an extra
        ' argument before the user.
        Dim sSql As String
        Dim dat_T951, dat_T951_Tagid As String
        Dim tmp As String
        Dim cKorZeit As String

        Dim ATZart As String

        If AZeitart.Length = 0 Then
            ATZart = T900GetValue("ZeitartArbeit")
        Else
            ATZart = AZeitart
        End If

        cKorZeit = GetDate(3, Now, G_SepDate, G_SepTime, True)
        dat_T951 = GetDate(3, ADate, G_SepDate, G_SepTime, True)
        dat_T951_Tagid = GetDate(5, ATagId, G_SepDate, G_SepTime, True)

        ' Argument order must match kspr_T951BD1InsertN, with AT909Platz directly before the user.
        sSql = "exec ksmaster.dbo.kspr_T951BD1InsertN "
        sSql = sSql & "'" & G_Comp.Nr & "'"             ' AFirma
        sSql = sSql & ",'" & dat_T951 & "'"             ' ADateTS
        sSql = sSql & ",'" & dat_T951_Tagid & "'"       ' AtagId
        sSql = sSql & "," & APersNr.ToString            ' APersNr
        sSql = sSql & ",'" & SqlLiteralText(ASatzArt) & "'"             ' ASatzArt
        sSql = sSql & ",'" & SqlLiteralText(ATZart) & "'"               ' AZeitart1
        sSql = sSql & ",'" & SqlLiteralText(AKst) & "'"                 ' AKst
        sSql = sSql & ",'" & SqlLiteralText(AStatus) & "'"              ' AStatus
        sSql = sSql & ",'" & SqlLiteralText(AHerkunft) & "'"            ' AHerkunft
        sSql = sSql & ",'" & SqlLiteralText(G_HostName) & "'"           ' ATerminal
        sSql = sSql & "," & AKGAuto.ToString            ' AKGAuto
        sSql = sSql & ",'" & SqlLiteralText(AArbPlatz) & "'"            ' AArbeitsplatz
        sSql = sSql & ",'" & SqlLiteralText(ARueckNr) & "'"             ' ARrueckNr
        sSql = sSql & "," & Replace(AMengeIst.ToString, ",", ".")            ' AMengeIst  13.4.11

        sSql = sSql & ",'" & SqlLiteralText(ATA29Nr) & "'"              ' ATA29Nr
        sSql = sSql & ",'" & SqlLiteralText(AT909Platz) & "'"           ' AT909Platz

        sSql = sSql & ",'" & SqlLiteralText(Gs_User) & "'"               ' AErfass

        tmp = SQLDirect(sSql, "T951BD1InsertN")
        If tmp.Length > 0 Then
            RaiseEvent OnLog("ks001.T951BD1InsertN", "ErrLog", tmp & Chr(13) & sSql)
        End If


    End Sub

    ' 11.04.15 nicht mehr änderbar / Returncode erneuert
    Public Shared Function T951Update_StatusTmp(ByVal AStatusUE As String, ByVal AStatusTmp As String) As Boolean
        ' Moves every booking of the current company whose status is AStatusUE to AStatusTmp and
        ' stamps T951_JobBegin with the current time. Returns False only when the update throws,
        ' after logging it.
        Dim ret As Boolean = True
        Dim sqlUpd As String
        Dim sqlcmd As IDbCommand = Nothing
        Dim cNow As String

        If G_Log >= cDebugIzt Then
            RaiseEvent OnLog("ks001.T951Update_StatusTmp", "IztProt", "Status von " & AStatusUE & " auf " & AStatusTmp & " setzen ")
        End If
        cNow = GetDate(3, Now, G_SepDate, G_SepTime, True)

        sqlUpd = "update T951_Buchungsdaten"
        sqlUpd = sqlUpd & " Set T951_Status = '" & SqlLiteralText(AStatusTmp) & "'"
        ' All rows moved in this one statement get the same T951_JobBegin value.
        sqlUpd = sqlUpd & " ,T951_JobBegin = '" & cNow & "'"

        sqlUpd = sqlUpd & " where "
        sqlUpd = sqlUpd & " T951_FirmaNR = '" & G_Comp.Nr & "' "
        ' No person or date filter: the status match alone selects the rows.
        sqlUpd = sqlUpd & " and T951_Status = '" & SqlLiteralText(AStatusUE) & "'"

        Try
            If G_Log = cDebugIzt Or G_Log = cDebugAll Then
                RaiseEvent OnLog("ks001.T951Update_StatusTmp", "IztProt", G_HostName & "--  ks001.T951Update_StatusTmp ")
            End If
            ' A new command is created on DBCon for this update and disposed at the end.
            sqlcmd = DBCon.CreateCommand
            sqlcmd.CommandText = sqlUpd
            sqlcmd.ExecuteNonQuery()
        Catch ex As Exception
            RaiseEvent OnLog("ks001.T951Update_StatusTmp", "IztProt", Now.ToString & "  --  Fehler bei Update T951_Status = '" & AStatusTmp & "'>" & G_HostName & "< Tag >" & Now.ToString & "<" & vbNewLine & ex.Message & vbNewLine & sqlUpd)
            ret = False
        End Try
        If G_Log = cDebugIzt Or G_Log = cDebugAll Then
            RaiseEvent OnLog("ks001.T951Update_StatusTmp", "IztProt", G_HostName & "--  ks001.T951Update_StatusTmp END ")
        End If
        If sqlcmd IsNot Nothing Then sqlcmd.Dispose()
        Return ret
    End Function

    Public Shared Function T951Update_StatusErrP(ByVal AStatusUE As String)

        ' Sets the status to AStatusUE on bookings of the current company entered by the current
        ' user whose calendar entry in T940_Kalender, matched by company, person and day id, has
        ' PruefStatus '91'. Returns False when the update throws.
        Dim ret As Boolean = True
        Dim sqlUpd As String
        Dim sqlcmd As IDbCommand = Nothing
        Dim cNow As String

        If G_Log >= cDebugIzt Then
            RaiseEvent OnLog("ks001.T951Update_StatusErrP", "IztProt", "Status von UE auf " & AStatusUE & " setzen ")
        End If
        cNow = GetDate(3, Now, G_SepDate, G_SepTime, True)


        sqlUpd = "update T951_Buchungsdaten"
        sqlUpd = sqlUpd & " Set T951_Status = '" & SqlLiteralText(AStatusUE) & "'"

        sqlUpd = sqlUpd & " from T951_Buchungsdaten"
        ' The join limits the update to bookings that have a calendar row for their day; bookings
        ' without one are left unchanged.
        sqlUpd = sqlUpd & " inner join T940_Kalender on T940_FirmaNr = T951_FirmaNr and T940_Datum = T951_TagId and T940_Nr = T951_Persnr"

        sqlUpd = sqlUpd & " where "
        sqlUpd = sqlUpd & " T951_FirmaNR = '" & G_Comp.Nr & "' "
        sqlUpd = sqlUpd & " and T951_User = '" & SqlLiteralText(G_User.UserId) & "'"

        sqlUpd = sqlUpd & " and T940_PruefStatus = '91'"

        Try
            sqlcmd = DBCon.CreateCommand
            sqlcmd.CommandText = sqlUpd
            sqlcmd.ExecuteNonQuery()
        Catch ex As Exception
            RaiseEvent OnLog("ks001.T951Update_StatusErrP", "IztErrLog", Now.ToString & "  --  ks001.T951Update_StatusErrP - Fehler bei Update T940_Status = 'UX'>" & G_HostName & "< Tag >" & Now.ToString & "<" & vbNewLine & ex.Message & vbNewLine & sqlUpd)
            ret = False
        End Try
        If sqlcmd IsNot Nothing Then sqlcmd.Dispose()
        Return ret
    End Function

    Public Shared Function T951Update_StatusDay(ByRef APersnr As Long, ByRef ADay As Date, ByVal AStatusTmp As String, ByVal AFromDay As Boolean, ByRef ASqlCmd As Object, Optional ADBis As Object = Nothing)
        ' Sets the status of a person's bookings for one day, or from a day onward when AFromDay
        ' is True, optionally up to ADBis. Then, in a second statement over the same range, it
        ' sets bookings with Satzart N to VA. Errors returned by SQLDirect are collected and
        ' logged together after both statements.
        Dim ret As Boolean = True
        Dim sqlUpd As String = ""
        Dim dat_T951_Tagid As String
        Dim dat_T951_TagidBis As String = ""
        Dim Groesser As String = "="
        Dim cdArb As String = ""
        Dim cNow As String
        Dim tmp As String = ""

        cNow = GetDate(3, Now.AddMinutes(-5), G_SepDate, G_SepTime, True)
        dat_T951_Tagid = GetDate(5, ADay, G_SepDate, G_SepTime, True)
        If Not ADBis Is Nothing Then
            dat_T951_TagidBis = GetDate(5, ADBis, G_SepDate, G_SepTime, True)
        End If

        ' With AFromDay True and ADBis on the 5th, a call for the 3rd covers day ids from the 3rd
        ' to the 5th; without ADBis it covers the 3rd and all later days.
        If AFromDay = True Then
            Groesser = ">="
        End If

        Try
            If G_Log >= cDebugIzt Then
                RaiseEvent OnLog("ks001.T951Update_StatusDay", "IztProt", "Status für die Person " & APersnr.ToString & " an dem Tag " & dat_T951_Tagid & " auf " & AStatusTmp & " setzen ")
            End If

            sqlUpd = "update T951_Buchungsdaten"
            sqlUpd = sqlUpd & " Set T951_Status = '" & SqlLiteralText(AStatusTmp) & "'"

            sqlUpd = sqlUpd & " where "
            sqlUpd = sqlUpd & " T951_FirmaNR = '" & G_Comp.Nr & "' "
            sqlUpd = sqlUpd & " and T951_PersNr = " & APersnr.ToString
            sqlUpd = sqlUpd & " and T951_TagId " & Groesser & "'" & dat_T951_Tagid & "' "
            If Not ADBis Is Nothing Then
                sqlUpd = sqlUpd & " and T951_TagId <= '" & dat_T951_TagidBis & "' "
            End If
            sqlUpd = sqlUpd & cdArb

            tmp = SQLDirect(sqlUpd, "T951Update_StatusDay", ASqlCmd)

            ' Artikelzeilen rücksetzen
            sqlUpd = "update T951_Buchungsdaten"
            sqlUpd = sqlUpd & " Set T951_Status = 'VA'"

            sqlUpd = sqlUpd & " where "
            sqlUpd = sqlUpd & " T951_FirmaNR = '" & G_Comp.Nr & "' "
            sqlUpd = sqlUpd & " and T951_PersNr = " & APersnr.ToString & " "
            sqlUpd = sqlUpd & " and T951_TagId " & Groesser & "'" & dat_T951_Tagid & "' "
            If Not ADBis Is Nothing Then
                sqlUpd = sqlUpd & " and T951_TagId <= '" & dat_T951_TagidBis & "' "
            End If
            sqlUpd = sqlUpd & " and T951_Satzart = 'N' "
            ' The second result is appended, so an error from either statement makes the method
            ' return False.
            tmp &= SQLDirect(sqlUpd, "T951Update_StatusDay", ASqlCmd)

        Catch ex As Exception
            RaiseEvent OnLog("ks001.T951Update_StatusDay", "IztErrLog", Now.ToString & "  --  Fehler bei Update Status Tag T951_Status = '" & AStatusTmp & "'>" & G_HostName & "< Tag >" & Now.ToString & "<" & vbNewLine & ex.Message & vbNewLine & sqlUpd)
            ret = False
        End Try
        If tmp.Length > 0 Then
            RaiseEvent OnLog("ks001.T951Update_StatusDay", "IztErrLog", Now.ToString & "  --  Fehler bei Update Status Tag T951_Status = '" & AStatusTmp & "'>" & G_HostName & "< Tag >" & Now.ToString & "<" & vbNewLine & tmp & vbNewLine & sqlUpd)
            ret = False
        End If

        Return ret
    End Function

    '  09.01.13 neu
    Public Shared Function T951Update_RueckNr(ByVal APersNr As Long, ByVal ADatumTS As Date, ByVal ARuecknr As String, ByVal AZeitart As String, ByRef ASql_T951 As IDbCommand) As Object
        ' Sets T951_RueckNr and T951_Zeitart on the person's booking at exactly ADatumTS. The
        ' timestamp uses format code 3, as in T951FABuchungCreate, so the row found there is the
        ' one updated.
        Dim ret As Boolean = True
        Dim sqlUpd As String
        Dim sqlcmd As IDbCommand = Nothing
        Dim cNow As String
        Dim psp As String = GetDate(3, ADatumTS, G_SepDate, G_SepTime, True)

        If G_Log >= cDebugIzt Then
            RaiseEvent OnLog("ks001.T951Update_RueckNr", "IztProt", "PersNr = " & APersNr.ToString & " DatumTS = " & ADatumTS.ToString & " RueckNr = " & ARuecknr)
        End If
        cNow = GetDate(3, Now, G_SepDate, G_SepTime, True)

        sqlUpd = "update T951_Buchungsdaten"
        sqlUpd = sqlUpd & " Set T951_Ruecknr = '" & SqlLiteralText(ARuecknr) & "'"
        sqlUpd = sqlUpd & " ,T951_Zeitart = '" & SqlLiteralText(AZeitart) & "'"

        sqlUpd = sqlUpd & " where "
        sqlUpd = sqlUpd & " T951_FirmaNR = '" & G_Comp.Nr & "' "
        sqlUpd = sqlUpd & " and T951_PersNr = " & APersNr.ToString
        sqlUpd = sqlUpd & " and T951_DatumTS = '" & psp & "'"


        Try
            ' The caller's command is used when given and is then not disposed; only a command
            ' created here is disposed below.
            If ASql_T951 Is Nothing Then
                sqlcmd = DBCon.CreateCommand
            Else
                sqlcmd = ASql_T951
            End If
            sqlcmd.CommandText = sqlUpd
            ' The row count is not checked, so a timestamp with no matching booking still returns
            ' True.
            sqlcmd.ExecuteNonQuery()

        Catch ex As Exception
            RaiseEvent OnLog("ks001_T951Update_RueckNr", "IztErrLog", Now.ToString & "  --  Fehler bei Update T951_RueckNr = " & ARuecknr & ">" & G_HostName & "< Tag >" & Now.ToString & "<" & vbNewLine & ex.Message & vbNewLine & sqlUpd)
            ret = False
        End Try
        If ASql_T951 Is Nothing Then
            If sqlcmd IsNot Nothing Then sqlcmd.Dispose()
        End If

        Return ret
    End Function


End Class
