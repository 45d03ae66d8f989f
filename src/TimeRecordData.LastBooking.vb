' Partial class of shared functions that read booking rows from T951_Buchungsdaten and T951_BD1
' for one employee and the current company (SystemConfig.G_Comp.Nr), and work out the next
' T951_Satzart value and day for a new booking. Every query function follows the same order:
' format the date with the date helper, build SQL with quotes doubled, fetch through
' ContentFormatter.GetDataSql, scan the named result table, then dispose table, data set and
' adapter. Errors in each phase are raised through OnErrorMsg, not thrown, so a failure reads like
' an empty result. T951SACalc is the consumer: it calls T951LastSa once for the last K or G row
' and again for the last cost-center row.
Partial Public Class TimeRecordData


    '*************************************************************************************************************************
    ' Type	            : Procedure	
    ' Name	            : T951LastSA()	
    ' Parameter	        :	P_NR As Long,ADatumTS As DateTime,ByRef Adr_t951 as datarow, AType as ktBuchung,Optional ByRef ASqlCmd As IDbCommand
    ' Return-Werte	    : Boolean
    ' Beschreibung	    : letzten SA vor dem Übergabedatum T951_Buchungsdaten holen
    '***************************************************************************************************************************
    Public Shared Function T951LastSa(ByVal P_NR As Long, ByVal ADatumTS As DateTime, ByRef Adr_t951 As DataRow,
                              ByVal AType As ktBuchung, Optional ByRef ASqlCmd As IDbCommand = Nothing) As Boolean
        ' The result stays False whenever the fetch fails, no row comes back, or none of the
        ' fetched rows fits AType.
        T951LastSa = False
        Dim Da As Object = Nothing
        Dim Tmp_Ds As DataSet = Nothing
        Dim cTable As DataTable = Nothing
        Dim i As Integer

        Try
            Dim VDatum As String
            ' Format code 3 of the date helper renders ADatumTS as the string compared against
            ' T951_DatumTS below; the same call is used in the BD1 and Info variants so all three
            ' compare alike.
            VDatum = DaltetecHelper.GetDate(3, ADatumTS, SysVar.G_SepDate, SysVar.G_SepTime, True)
            Dim Sql As String = ""

            ' Only the 20 newest rows are read, so if none of those 20 qualifies for AType, older
            ' qualifying rows are never seen and the function returns False.
            Sql = Sql & " Select top 20 T951_Firmanr,T951_PersNr,T951_DatumTS,T951_TagId,T951_Arbist,T951_Kst,T951_Taetigkeit"
            Sql = Sql & ",T951_Zeitart,T951_Satzart,T951_Schicht,T951_Herkunft"
            Sql = Sql & " from dbo.T951_Buchungsdaten"
            Sql = Sql & "  where t951_Persnr =" & P_NR.ToString & " "
            ' The comparison is strict, so a booking stamped exactly at ADatumTS is not returned;
            ' only earlier ones are.
            Sql = Sql & " and T951_DatumTS < '" & Replace(VDatum, "'", "''") & "' "
            Sql = Sql & " and T951_firmaNR='" & Replace(SystemConfig.G_Comp.Nr, "'", "''") & "' "
            ' Rows with Satzart 'N' never reach the scan below, whatever AType is.
            Sql = Sql & " and T951_Satzart <> 'N'"
            ' Newest first, so the scan below returns the most recent qualifying row.
            Sql = Sql & " order by T951_DatumTS desc"
            ' ASqlCmd is handed on unchanged, letting the caller choose the command the query runs
            ' on; Nothing leaves that choice to GetDataSql.
            Tmp_Ds = ContentFormatter.GetDataSql("T951_Buchungsdaten", Sql, Da, ASqlCmd, "", Nothing)
        Catch ex As Exception
            ' After an error here Tmp_Ds stays Nothing, so the second block does nothing and the
            ' function returns False.
            RaiseEvent OnErrorMsg("ks001.T951LasSA", ex, "ks001.T951LasSA", "", "", "", Nothing)
        End Try

        Try

            If Not Tmp_Ds Is Nothing Then
                cTable = Tmp_Ds.Tables("T951_Buchungsdaten")
                If Not cTable Is Nothing Then
                    If cTable.Rows.Count > 0 Then
                        ' Adr_t951 is assigned before each test, so when no row qualifies it is
                        ' still left pointing at the last row examined even though False is
                        ' returned; callers must check the return value first.
                        For i = 0 To cTable.Rows.Count - 1
                            Adr_t951 = cTable.Rows(i)
                            Select Case AType
                                Case ktBuchung.CostCenter
                                    ' CostCenter accepts the first row whose Satzart is neither
                                    ' 'G' nor 'N'; e.g. rows G, K, A newest first stop at the K
                                    ' row.
                                    If Adr_t951("T951_Satzart") = "G" Or Adr_t951("T951_Satzart") = "N" Then
                                        ' weitersuchen
                                    Else
                                        T951LastSa = True
                                        Exit For
                                    End If
                                ' CostGroup accepts only 'K' or 'G'; rows A, A, G newest first
                                ' stop at the G row, and a window holding only 'A' rows returns
                                ' False.
                                Case ktBuchung.CostGroup
                                    If Adr_t951("T951_Satzart") = "K" Or Adr_t951("T951_Satzart") = "G" Then
                                        T951LastSa = True
                                        Exit For
                                    End If
                                ' ktbLast accepts the newest row regardless of its Satzart; any
                                ' other AType value never sets True and leaves Adr_t951 on the
                                ' last row.
                                Case ktBuchung.ktbLast
                                    T951LastSa = True
                                    Exit For
                            End Select
                        Next
                    End If
                End If
            Else
            End If
        Catch ex As Exception
            RaiseEvent OnErrorMsg("ks001.T951LastSA", ex, "ks001.T951LastSA", "", "", "", Nothing)
        End Try

        ' The table is disposed before its data set and the adapter last; Da is typed Object, so
        ' dispose is bound at run time.
        If Not cTable Is Nothing Then cTable.Dispose()
        If Not Tmp_Ds Is Nothing Then Tmp_Ds.Dispose()
        If Not Da Is Nothing Then Da.dispose()

    End Function

    '*************************************************************************************************************************
    ' Type	            : Procedure	
    ' Name	            : T951BD1LastSA()	
    ' Parameter	        :	P_NR As Long,ADatumTS As DateTime,ByRef Adr_t951 as datarow, AType as ktBuchung,Optional ByRef ASqlCmd As IDbCommand
    ' Return-Werte	    : Boolean
    ' Beschreibung	    : letzten SA vor dem Übergabedatum T951_BD1 holen
    '***************************************************************************************************************************
    Public Shared Function T951BD1LastSa(ByVal P_NR As Long, ByVal ADatumTS As DateTime, ByRef Adr_t951 As DataRow,
                              ByVal AType As ktBuchung, Optional ByRef ASqlCmd As IDbCommand = Nothing) As Boolean
        Dim Da As Object = Nothing
        Dim Tmp_Ds As DataSet = Nothing
        Dim cTable As DataTable = Nothing
        Dim i As Integer
        ' VTab names both the query target and the result table looked up later, so the two stay
        ' in step.
        Dim VTab As String = "T951_BD1"

        Try
            Dim VDatum As String
            VDatum = DaltetecHelper.GetDate(3, ADatumTS, SysVar.G_SepDate, SysVar.G_SepTime, True)

            Dim Sql As String = ""

            Sql = Sql & " Select top 20 T951_Firmanr,T951_PersNr,T951_DatumTS,T951_TagId,T951_Arbist,T951_Kst,T951_Taetigkeit"
            Sql = Sql & ",T951_Zeitart,T951_Satzart,T951_Schicht,T951_Herkunft"
            ' Same query as T951LastSa but against T951_BD1, with the same 20-row,
            ' strictly-earlier, non-'N' limits.
            Sql = Sql & " from dbo.T951_BD1 "
            Sql = Sql & "  where t951_Persnr =" & P_NR.ToString & " "
            Sql = Sql & " and T951_DatumTS < '" & Replace(VDatum, "'", "''") & "' "
            Sql = Sql & " and T951_firmaNR='" & Replace(SystemConfig.G_Comp.Nr, "'", "''") & "' "
            Sql = Sql & " and T951_Satzart <> 'N'"
            Sql = Sql & " order by T951_DatumTS desc"
            Tmp_Ds = ContentFormatter.GetDataSql(VTab, Sql, Da, ASqlCmd, "", Nothing)
        Catch ex As Exception
            RaiseEvent OnErrorMsg("ks001.T951LasSA", ex, "ks001.T951LasSA", "", "", "", Nothing)
        End Try

        Try

            If Not Tmp_Ds Is Nothing Then
                cTable = Tmp_Ds.Tables(VTab)
                If Not cTable Is Nothing Then
                    If cTable.Rows.Count > 0 Then
                        For i = 0 To cTable.Rows.Count - 1
                            Adr_t951 = cTable.Rows(i)
                            Select Case AType
                                Case ktBuchung.CostCenter
                                    ' Unlike T951LastSa this CostCenter test only skips 'G'; since
                                    ' the query already drops 'N' rows, both variants pick the
                                    ' same row.
                                    If Adr_t951("T951_Satzart") = "G" Then
                                        ' weitersuchen
                                    Else
                                        T951BD1LastSa = True
                                        Exit For
                                    End If
                                Case ktBuchung.CostGroup
                                    If Adr_t951("T951_Satzart") = "K" Or Adr_t951("T951_Satzart") = "G" Then
                                        T951BD1LastSa = True
                                        Exit For
                                    End If
                                Case ktBuchung.ktbLast
                                    T951BD1LastSa = True
                                    Exit For
                            End Select
                        Next
                    End If
                End If
            Else
            End If
        Catch ex As Exception
            RaiseEvent OnErrorMsg("ks001.T951BD1LastSA", ex, "ks001.T951BD1LastSA", "", "", "", Nothing)
        End Try

        If Not cTable Is Nothing Then cTable.Dispose()
        If Not Tmp_Ds Is Nothing Then Tmp_Ds.Dispose()
        If Not Da Is Nothing Then Da.dispose()

    End Function


    '*************************************************************************************************************************
    ' Type	            : Procedure	
    ' Name	            : T951LastSAInfo()	
    ' Parameter	        :	P_NR As Long,ADatumTS As DateTime,ByRef Adr_t951 as datarow, AType as ktBuchung,Optional ByRef ASqlCmd As IDbCommand
    ' Return-Werte	    : Boolean
    ' Beschreibung	    : letzten SA vor dem Übergabedatum T951_Buchungsdaten holen
    '***************************************************************************************************************************
    Public Shared Function T951LastSaInfo(ByVal P_NR As Long, ByVal ADatumTS As DateTime, ByRef Adr_t951 As DataRow,
                              ByVal AType As ktBuchung, Optional ByRef ASqlCmd As IDbCommand = Nothing) As Boolean
        T951LastSaInfo = False
        Dim Da As Object = Nothing
        Dim Tmp_Ds As DataSet = Nothing
        Dim cTable As DataTable = Nothing
        Dim i As Integer

        Try
            Dim VDatum As String
            VDatum = DaltetecHelper.GetDate(3, ADatumTS, SysVar.G_SepDate, SysVar.G_SepTime, True)
            Dim Sql As String = ""

            ' The row set comes from the table-valued function kstf_T951LastSAInfo in the ksmaster
            ' database, called with company number, personnel number and the formatted date in
            ' that order; the row order is whatever the function returns.
            Sql = "Select * from ksmaster.dbo.kstf_T951LastSAInfo ("
            Sql = Sql & "'" & Replace(SystemConfig.G_Comp.Nr, "'", "''") & "'"
            Sql = Sql & "," & P_NR.ToString
            Sql = Sql & ",'" & Replace(VDatum, "'", "''") & "' "
            Sql = Sql + ")"

            ' The result table is named T951_Buchungsdaten here, which is the name looked up
            ' below.
            Tmp_Ds = ContentFormatter.GetDataSql("T951_Buchungsdaten", Sql, Da, ASqlCmd, "", Nothing)
        Catch ex As Exception
            RaiseEvent OnErrorMsg("ks001.T951LasSA", ex, "ks001.T951LasSA", "", "", "", Nothing)
        End Try

        Try

            If Not Tmp_Ds Is Nothing Then
                cTable = Tmp_Ds.Tables("T951_Buchungsdaten")
                If Not cTable Is Nothing Then
                    If cTable.Rows.Count > 0 Then
                        ' The scan and the AType rules are the same as in T951LastSa, so the same
                        ' row is picked if the function delivers rows newest first.
                        For i = 0 To cTable.Rows.Count - 1
                            Adr_t951 = cTable.Rows(i)
                            Select Case AType
                                Case ktBuchung.CostCenter
                                    If Adr_t951("T951_Satzart") = "G" Or Adr_t951("T951_Satzart") = "N" Then
                                        ' weitersuchen
                                    Else
                                        T951LastSaInfo = True
                                        Exit For
                                    End If
                                Case ktBuchung.CostGroup
                                    If Adr_t951("T951_Satzart") = "K" Or Adr_t951("T951_Satzart") = "G" Then
                                        T951LastSaInfo = True
                                        Exit For
                                    End If
                                Case ktBuchung.ktbLast
                                    T951LastSaInfo = True
                                    Exit For
                            End Select
                        Next
                    End If
                End If
            Else
            End If
        Catch ex As Exception
            RaiseEvent OnErrorMsg("ks001.T951LastSAInfo", ex, "ks001.T951LastSAInfo", "", "", "", Nothing)
        End Try

        If Not cTable Is Nothing Then cTable.Dispose()
        If Not Tmp_Ds Is Nothing Then Tmp_Ds.Dispose()
        If Not Da Is Nothing Then Da.dispose()

    End Function

    '*************************************************************************************************************************
    ' Type	            : Procedure	
    ' Name	            : T951KGCount()	
    ' Parameter	        :	APersNr As Long, ATagId As DateTime
    ' Return-Werte	    : Integer
    ' Beschreibung	    : Anzahl der Satzarten K und G für einen Mitarbeiter an einem Tag ermitteln
    '***************************************************************************************************************************

    Public Shared Function T951KGCount(ByVal APersNr As Long, ByVal ATagId As DateTime) As Integer
        Dim Da As Object = Nothing
        Dim Tmp_Ds As DataSet = Nothing
        Dim Tmp_Dt As DataTable = Nothing
        Dim Tmp_Dr As DataRow = Nothing
        Dim Sql As String
        Dim VDatum As String

        ' Returns 0 when the fetch fails, the result is empty, or the day has no K or G rows.
        T951KGCount = 0

        Try

            ' Format code 5 is used here, as T951_TagId is compared by equality with this string
            ' rather than by order.
            VDatum = DaltetecHelper.GetDate(5, ATagId, SysVar.G_SepDate, SysVar.G_SepTime, True)
            Sql = " Select count(T951_Satzart) as cnt " & _
            " from dbo.T951_Buchungsdaten"
            Sql = Sql & "  where t951_Persnr =" & APersNr.ToString
            ' This extra filter ties the count to TagIds no older than five days before the
            ' database's current time, so asking about an older day yields 0 even if it has K or G
            ' rows.
            Sql = Sql & "  and T951_TagId >= dateadd(day,-5,current_timestamp)"
            Sql = Sql & " and T951_TagId =  '" & Replace(VDatum, "'", "''") & "' "
            Sql = Sql & " and T951_firmaNR='" & Replace(SystemConfig.G_Comp.Nr, "'", "''") & "' "
            ' 'K' and 'G' rows are counted together; a day with K, A, G gives 2.
            Sql = Sql & " and (T951_Satzart = 'K' or T951_Satzart = 'G')"

            Tmp_Ds = ContentFormatter.GetDataSql("T951_Buchungsdaten", Sql, Da, Nothing, "", Nothing)
        Catch ex As Exception
            RaiseEvent OnErrorMsg("ks001.T951KGCountA", ex, "ks001.T951KGCount", "", "", "", Nothing)
        End Try

        Try

            If Not Tmp_Ds Is Nothing Then
                Tmp_Dt = Tmp_Ds.Tables("T951_Buchungsdaten")
                If Not Tmp_Dt Is Nothing Then
                    If Tmp_Dt.Rows.Count > 0 Then
                        Tmp_Dr = Tmp_Dt.Rows(0)
                        ' count() always returns one row, so cnt is read from row 0 and converted
                        ' to Integer by the assignment.
                        T951KGCount = Tmp_Dr("cnt")
                    End If
                End If
            Else
            End If


        Catch ex As Exception
            RaiseEvent OnErrorMsg("ks001.T951LasSA", ex, "ks001.T951LasSA", "", "", "", Nothing)
        End Try

        If Not Tmp_Dt Is Nothing Then Tmp_Dt.Dispose()
        If Not Tmp_Ds Is Nothing Then Tmp_Ds.Dispose()
        If Not Da Is Nothing Then Da.dispose()

    End Function

    '*************************************************************************************************************************
    ' Type	            : Procedure	
    ' Name	            : T951BD1KGCount()	
    ' Parameter	        :	APersNr As Long, ATagId As DateTime
    ' Return-Werte	    : Integer
    ' Beschreibung	    : Anzahl der Satzarten K und G für einen Mitarbeiter an einem Tag ermitteln
    '***************************************************************************************************************************

    Public Shared Function T951BD1KGCount(ByVal APersNr As Long, ByVal ATagId As DateTime) As Integer
        Dim Da As Object = Nothing
        Dim Tmp_Ds As DataSet = Nothing
        Dim Tmp_Dt As DataTable = Nothing
        Dim Tmp_Dr As DataRow = Nothing
        Dim Sql As String
        Dim VDatum As String

        T951BD1KGCount = 0

        Try

            VDatum = DaltetecHelper.GetDate(5, ATagId, SysVar.G_SepDate, SysVar.G_SepTime, True)
            ' The BD1 count comes from the ksmaster function T951BD1KGCount with company,
            ' personnel number and day; no five-day filter appears in this SQL.
            Sql = " Select cnt from ksmaster.dbo.T951BD1KGCount ("
            Sql = Sql & "'" & Replace(SystemConfig.G_Comp.Nr, "'", "''") & "' "
            Sql = Sql & "," & APersNr.ToString
            Sql = Sql & ",'" & Replace(VDatum, "'", "''") & "' "
            Sql = Sql & ")"
            Tmp_Ds = ContentFormatter.GetDataSql("T951_BD1", Sql, Da, Nothing, "", Nothing)
        Catch ex As Exception
            RaiseEvent OnErrorMsg("ks001.T951BD1KGCountA", ex, "ks001.T951BD1KGCount", "", "", "", Nothing)
        End Try

        Try

            If Not Tmp_Ds Is Nothing Then
                Tmp_Dt = Tmp_Ds.Tables("T951_BD1")
                If Not Tmp_Dt Is Nothing Then
                    If Tmp_Dt.Rows.Count > 0 Then
                        Tmp_Dr = Tmp_Dt.Rows(0)
                        ' Only the cnt column of the first returned row is used.
                        T951BD1KGCount = Tmp_Dr("cnt")
                    End If
                End If
            Else
            End If


        Catch ex As Exception
            RaiseEvent OnErrorMsg("ks001.T951BD1KGCount", ex, "ks001.T951BD1KGCount", "", "", "", Nothing)
        End Try

        If Not Tmp_Dt Is Nothing Then Tmp_Dt.Dispose()
        If Not Tmp_Ds Is Nothing Then Tmp_Ds.Dispose()
        If Not Da Is Nothing Then Da.dispose()

    End Function

    '*************************************************************************************************************************
    ' Type	            : Procedure	
    ' Name	            : FindKgBooking()	
    ' Parameter	        :	P_NR As Long, ATagId As DateTime, AType As GroupKind
    ' Return-Werte	    : DataRow
    ' Beschreibung	    : ersten (K) bzw. letzten (G) SA des Tages aus T951_Buchungsdaten holen
    '***************************************************************************************************************************
    Public Shared Function FindKgBooking(ByVal P_NR As Long, ByVal ATagId As DateTime, AType As GroupKind) As DataRow

        Dim Da As Object = Nothing
        Dim Tmp_Ds As DataSet = Nothing
        Dim cTable As DataTable = Nothing
        Dim Sql As String
        Dim Sort As String = "ASC"
        Dim sMsg As String = "true"

        FindKgBooking = Nothing

        ' Cost sorts ascending to get the earliest booking of the day, Group sorts descending to
        ' get the latest; any other GroupKind keeps the ascending default.
        Select Case AType
            Case GroupKind.Cost
                Sort = "ASC"
            Case GroupKind.Group
                Sort = "DESC"
        End Select

        Try
            Dim VDatum As String

            VDatum = DaltetecHelper.GetDate(5, ATagId, SysVar.G_SepDate, SysVar.G_SepTime, True)
            Sql = ""

            ' Only four columns are fetched, so callers can read company, personnel number,
            ' timestamp and TagId from the returned row but not Satzart or cost center.
            Sql = Sql & " Select top (1) T951_FirmaNr,T951_PersNr,T951_DatumTS,T951_TagId from dbo.T951_Buchungsdaten"
            Sql = Sql & "  where t951_Persnr =" & P_NR.ToString & " "
            Sql = Sql & " and T951_TagId = '" & Replace(VDatum, "'", "''") & "' "
            Sql = Sql & " and T951_firmaNR='" & Replace(SystemConfig.G_Comp.Nr, "'", "''") & "' "
            Sql = Sql & " and T951_Satzart <> 'N'"
            ' Rows are matched by TagId, so a booking after midnight that belongs to the previous
            ' TagId still counts for that day.
            Sql = Sql & " order by T951_DatumTS " & Sort
            ' A failure here is reported through OnLog or OnErrorMsg. The result is then Nothing,
            ' the same as for a day without bookings.
            Tmp_Ds = ContentFormatter.GetDataSql("T951_Buchungsdaten", Sql, Da, Nothing, sMsg, Nothing)
            If Tmp_Ds Is Nothing Then RaiseEvent OnLog("ks001.T951KG", "IztErrLog", Now.ToString & "  --  " & sMsg & vbCrLf & Sql)
        Catch ex As Exception
            RaiseEvent OnErrorMsg("ks001.T951KG", ex, "ks001.T951KG", "", "", "", Nothing)
        End Try

        Try

            If Not Tmp_Ds Is Nothing Then
                cTable = Tmp_Ds.Tables("T951_Buchungsdaten")
                If Not cTable Is Nothing Then
                    If cTable.Rows.Count > 0 Then
                        ' The returned row belongs to cTable; Nothing means no booking that day or
                        ' a failed fetch.
                        FindKgBooking = cTable.Rows(0)
                    End If
                End If
            Else
            End If
        Catch ex As Exception
            RaiseEvent OnErrorMsg("ks001.T951KG", ex, "ks001.T951KG", "", "", "", Nothing)
        End Try

        If Not cTable Is Nothing Then cTable.Dispose()
        If Not Tmp_Ds Is Nothing Then Tmp_Ds.Dispose()
        If Not Da Is Nothing Then Da.dispose()

    End Function


    '*************************************************************************************************************************
    ' Type	            : Procedure	
    ' Name	            : T951SACalc()	
    ' Return-Werte	    : Boolean
    ' Beschreibung	    : 
    '   60 Minuten!!!!!!  hardcodiert
    '***************************************************************************************************************************
    Public Shared Function T951SACalc(ByVal ADatumTS As DateTime, ByVal APersNr As Long, ByVal AKst As String, ByRef Acla_T921 As ShiftDefinition, ByRef ASA As String, ByRef ATagId As DateTime, ByVal ATime As DateTime) As Boolean


        Dim dr As DataRow = Nothing
        Dim dr2 As DataRow = Nothing
        Dim TmpDate As String
        Dim VDate As String
        Dim VDateTS As DateTime
        Dim VDifferenz As TimeSpan
        Dim VBeginn As DateTime
        Dim VEnde As DateTime
        ' Grace in minutes after the end of an overnight shift; bookings later than that start a
        ' new day with 'K'.
        Dim VGrenze As Integer = 60
        Dim VKst As String
        Dim VTaet As String
        Dim VTagId As DateTime

        T951SACalc = False


        VDateTS = ADatumTS
        ' VDate is the formatted date of ADatumTS and is used both to compare days and to build
        ' shift start and end times.
        VDate = DaltetecHelper.GetDate(5, VDateTS, SysVar.G_SepDate, SysVar.G_SepTime, False)

        ' The decision hangs on the newest 'K' or 'G' row before ATime; with none found the
        ' booking becomes 'K' on its own day.
        If T951LastSa(APersNr, ATime, dr, ktBuchung.CostGroup) Then
            T951SACalc = True
            TmpDate = DaltetecHelper.GetDate(5, dr("T951_DatumTs"), SysVar.G_SepDate, SysVar.G_SepTime, False)
            VTagId = CDate(TmpDate)
            ' VTagId is the last booking's timestamp reduced by format 5 and parsed back, so Days
            ' counts whole days between that and ADatumTS.
            VDifferenz = VDateTS.Subtract(VTagId)

            ' 0 means same day, 1 means the day before, anything else (including negative values)
            ' starts a new 'K' on ADatumTS.
            Select Case VDifferenz.Days
                Case 0
                    VKst = ""
                    VTaet = ""
                    ' Same day: a last 'K' toggles to 'G', a last 'G' toggles to 'K'; for 'K' the
                    ' cost center comes from the newest row that is not 'G' or 'N'.
                    Select Case dr("T951_Satzart")
                        Case "K"
                            ASA = "G"
                            If T951LastSa(APersNr, ATime, dr2, ktBuchung.CostCenter) Then
                                VKst = CStr(dr2("T951_Kst"))
                                VTaet = CStr(dr2("T951_ArbIst"))
                            End If
                        Case "A"
                            ASA = "G"
                            VKst = CStr(dr("T951_Kst"))
                            VTaet = CStr(dr("T951_ArbIst"))
                        Case "G"
                            ASA = "K"
                    End Select
                    ' A cost center from the previous row plus a non-blank AKst overrides the
                    ' toggle: last cost center 100 and AKst 200 gives 'A', equal values give 'G';
                    ' after a 'G' VKst stays empty so 'K' remains.
                    If VKst.Length > 0 AndAlso Trim(AKst).Length > 0 Then
                        If AKst <> VKst Then
                            ASA = "A"
                        Else
                            ASA = "G"
                        End If
                    End If
                    ' Same-day bookings inherit the TagId of the last booking.
                    ATagId = dr("T951_TagId")
                Case 1
                    ' Without a shift definition a fixed 07:00 to 15:30 shift is assumed, which is
                    ' never overnight and so always takes the 14-hour rule below.
                    If Not Acla_T921 Is Nothing Then
                        VBeginn = CDate(VDate & " " & Acla_T921.StartTime1)
                        VEnde = CDate(VDate & " " & Acla_T921.EndTime1)
                    Else
                        VBeginn = CDate(VDate & " 07:00:00")
                        VEnde = CDate(VDate & " 15:30:00")
                    End If

                    ' Start after end marks an overnight shift, e.g. 22:00 to 06:00.
                    If VBeginn > VEnde Then
                        ' With end 06:00 and the 60-minute grace, ATime 07:30 starts a new 'K' on
                        ' the current date, while 06:45 still continues the previous day's
                        ' booking.
                        If ATime > VEnde.AddMinutes(VGrenze) Then
                            ASA = "K"
                            ATagId = CDate(VDate)
                        Else
                            ' Continuing an overnight shift keeps the previous booking's TagId and
                            ' toggles 'K' and 'G' as on the same day.
                            ATagId = CDate(dr("T951_TagId"))
                            Select Case dr("T951_Satzart")
                                Case "K"
                                    ASA = "G"
                                    If T951LastSa(APersNr, ATime, dr2, ktBuchung.CostCenter) Then
                                        VKst = CStr(dr2("T951_Kst"))
                                        VTaet = CStr(dr2("T951_ArbIst"))
                                    End If
                                Case "A"
                                    ASA = "G"
                                    VKst = CStr(dr("T951_Kst"))
                                    VTaet = CStr(dr("T951_ArbIst"))
                                Case "G"
                                    ASA = "K"
                            End Select

                        End If
                    Else
                        ' T951TagIdCheck derives the expected TagId from the last booking's
                        ' timestamp, Satzart and ATime.
                        VTagId = T951TagIdCheck(CDate(dr("T951_DatumTS")), CStr(dr("T951_Satzart")), ATime)

                        ' Here the gap is measured from the exact last timestamp, not from its
                        ' date.
                        VDifferenz = VDateTS.Subtract(dr("T951_DatumTS"))
                        ' ATagId is the value the caller passed in; the chain continues only if it
                        ' matches VTagId and the gap is under 14 hours, so 13 hours continues and
                        ' 15 hours starts a new 'K'.
                        If ATagId = VTagId And VDifferenz.TotalHours < 14 Then
                            Select Case dr("T951_Satzart")
                                Case "K"
                                    ASA = "G"
                                    If T951LastSa(APersNr, ATime, dr2, ktBuchung.CostCenter) Then
                                        VKst = CStr(dr2("T951_Kst"))
                                        VTaet = CStr(dr2("T951_ArbIst"))
                                    End If
                                Case "A"
                                    ASA = "G"
                                    VKst = CStr(dr("T951_Kst"))
                                    VTaet = CStr(dr("T951_ArbIst"))
                                Case "G"
                                    ASA = "K"
                            End Select

                        Else
                            ' A new 'K' takes the full timestamp as TagId; the final line reduces
                            ' it to a date.
                            ASA = "K"
                            ATagId = VDateTS
                        End If
                        T951SACalc = True
                    End If
                ' A gap of two or more days, or a last booking dated after ADatumTS, always yields
                ' 'K' on ADatumTS.
                Case Else
                    T951SACalc = True
                    ASA = "K"
                    ATagId = VDateTS
            End Select


        Else
            ' No earlier 'K' or 'G' row at all, so this is the first booking of a day.
            T951SACalc = True
            ASA = "K"
            ATagId = VDateTS
        End If

        ' Every path ends here, so ATagId is always returned in format 5 form regardless of which
        ' branch set it; every path that reaches it has set the result to True.
        ATagId = CDate(DaltetecHelper.GetDate(5, ATagId, SysVar.G_SepDate, SysVar.G_SepTime, False))

    End Function

End Class
