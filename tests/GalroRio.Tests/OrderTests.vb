' Orders: transport orders and colli, production orders, operation steps in TA06_FAD1/2/3, the field
' sets in memory and the surcharges. Rows of company 01 with numbers starting with E1, persons 5000-5499.
Public Class OrderTests
    ''' <summary>
    ''' Fixed timestamp that the stored DatumTS and StartTerm/EndTerm columns are compared against.
    ''' A constant keeps these asserts exact to the second, where Now would drift between the call
    ''' and the check.
    ''' </summary>
    Private Shared ReadOnly TS As New DateTime(2026, 12, 15, 8, 0, 0)

    ''' <summary>
    ''' xUnit builds a new instance for every Fact, so this cleanup runs before each test. Every
    ''' test therefore starts without E1 rows left over from an earlier run or from another test.
    ''' </summary>
    Public Sub New()
        TestLib.Start()
        ' Each entry is a table name followed by "where" and its key column, so appending the like
        ' clause gives a complete statement. For example, the first entry becomes delete from
        ' TA01_AUK0 where TA01_KD_AufNr like 'E1%'. FAD2, FAD3 and TA07 are matched on the
        ' document number, and the other tables on their order, colli or article number.
        For Each t As String In {"TA01_AUK0 where TA01_KD_AufNr", "TA02_Colli where TA02_Nr", "TA03_FAS01 where TA03_FA_Nr",
                                 "TA05_FAK1 where TA05_FA_Nr", "TA06_FAD1 where TA06_FA_Nr", "TA06_FAD2 where TA06_BelegNr",
                                 "TA06_FAD3 where TA06_BelegNr", "TA07_FAD1Zus where TA07_BelegNr", "TA20_Artikel where TA20_Nr"}
            ' Only keys that start with E1 are removed, so rows outside this range stay.
            ' TA50_FAErfassung is not in the list; StepStatusFromBookings clears its own booking
            ' rows.
            Exec("delete from " & t & " like 'E1%'")
        Next
    End Sub

    ''' <summary>
    ''' Short alias for Scalar. The asserts compare its raw object against Long literals or pass it
    ''' through CDec, because Assert.Equal on boxed values also compares types: a boxed Integer
    ''' never equals 1L.
    ''' </summary>
    Private Shared Function Q(ByVal ASql As String) As Object
        Return Scalar(ASql)
    End Function

    ' A step built from the library's field set and written with TA06Insert (FAD1, FAD2, FAD3).
    Private Shared Function AddStep(ByVal AFaNr As String, ByVal AAgNr As String, ByVal ABelegNr As String,
                                    ByVal APlatz As String, Optional ByVal ASollMe As String = "10") As Boolean
        ' Starts from the library's default field set, so every column not set below keeps its
        ' default value.
        Dim clv As CollectionVars = TimeRecordData.TA06_GetClv()
        clv.Put(AFaNr, "TA06_FA_NR")
        clv.Put(AAgNr, "TA06_FA_AGNR")
        ' The sort is always "01". As a result, TA06Get(order, step, "01") finds these steps, and
        ' "02" finds only the add-on step created in OperationStepInThreeTablesReadAndUpdated.
        clv.Put("01", "TA06_FA_SORT")
        clv.Put(ABelegNr, "TA06_BELEGNR")
        clv.Put(APlatz, "TA06_PLATZ_SOLL")
        ' The quantity goes in as text like every other field. The default "10" is what FAD2 reads
        ' back as planned quantity, and what TA06_UpdateStatusFini later books as good quantity.
        clv.Put(ASollMe, "TA06_SOLL_ME")
        Return TimeRecordData.TA06Insert(clv, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' ANr picks the table by its suffix; for example, Fad(2, "TA06_Soll_Me", "E1B3") reads
    ''' TA06_FAD2. The document number is pasted into the SQL as it stands, so callers pass numbers
    ''' without apostrophes.
    ''' </summary>
    Private Shared Function Fad(ByVal ANr As Integer, ByVal ACol As String, ByVal ABelegNr As String) As Object
        Return Q("select " & ACol & " from TA06_FAD" & ANr & " where TA06_FirmaNr = '01' and TA06_BelegNr = '" & ABelegNr & "'")
    End Function

    <Fact>
    Public Sub TransportOrderAndColliScan()
        Dim clv As CollectionVars = TimeRecordData.TA01_GetClv("")
        clv.Put("E1T1", "TA01_KD_AUFNR")
        ' The apostrophe must come back unchanged, which shows the insert does not break on quotes
        ' in text fields.
        clv.Put("Kunde's Lager", "TA01_LIEF_NAME")
        ' The weight uses a decimal point and reads back as 12.5.
        clv.Put("12.5", "TA01_GEWICHT")
        Assert.True(TimeRecordData.TA01Insert(clv, Nothing, Nothing))
        Assert.Equal("Kunde's Lager", Q("select TA01_Lief_Name from TA01_AUK0 where TA01_FirmaNr = '01' and TA01_KD_AufNr = 'E1T1'"))
        Assert.Equal(12.5D, CDec(Q("select TA01_Gewicht from TA01_AUK0 where TA01_KD_AufNr = 'E1T1'")))
        ' TA01_User was never put into the field set, yet it reads "demo", so the user column is
        ' filled by the field set or the insert itself.
        Assert.Equal("demo", Q("select TA01_User from TA01_AUK0 where TA01_KD_AufNr = 'E1T1'"))
        ' The same key again, and a field that is no number: False, nothing more written.
        Assert.False(TimeRecordData.TA01Insert(clv, Nothing, Nothing))
        Dim bad As CollectionVars = TimeRecordData.TA01_GetClv("")
        bad.Put("E1T2", "TA01_KD_AUFNR")
        ' "1,5" uses a decimal comma and is refused here, making the insert return False.
        ' TA05_MASS01 and TA06_ME_MINPRO later accept the same text as 1.5.
        bad.Put("1,5", "TA01_VOLUMEN")
        Assert.False(TimeRecordData.TA01Insert(bad, Nothing, Nothing))
        ' A count of 1 shows that neither failed insert wrote anything: there is no second E1T1
        ' and no E1T2.
        Assert.Equal(1L, Q("select count(*) from TA01_AUK0 where TA01_KD_AufNr like 'E1%'"))

        ' The update set comes from the insert set. The null status shows the copy drops
        ' TA01_AUF_STAT, so this update cannot reset the order status.
        Dim upd As CollectionVars = TimeRecordData.TA01_CopyUpdate(clv)
        Assert.Null(upd.GetObject("TA01_AUF_STAT"))
        upd.Put("T9", "TA01_TOURNUMMER")
        upd.Put("Nord", "TA01_LIEF_NAME")
        upd.Put("O'Neil-Str. 5", "TA01_LIEF_STRASSE")
        Assert.True(TimeRecordData.TA01Update(upd, Nothing, Nothing))
        Assert.Equal("T9", Q("select TA01_TourNummer from TA01_AUK0 where TA01_KD_AufNr = 'E1T1'"))
        Assert.Equal("Nord", Q("select TA01_Lief_Name from TA01_AUK0 where TA01_KD_AufNr = 'E1T1'"))
        Assert.Equal("O'Neil-Str. 5", Q("select TA01_Lief_Strasse from TA01_AUK0 where TA01_KD_AufNr = 'E1T1'"))

        ' An order with one step and two colli, a second order's step that no scan may touch.
        Exec("insert into TA05_FAK1 (TA05_FirmaNr, TA05_FA_Nr, TA05_PulkNr) values ('01', 'E1F1', 'E1PULK'), ('01', 'E1F2', 'E1PULK')")
        Assert.True(AddStep("E1F1", "0010", "E1B1", "PL1"))
        ' Both steps share the step number 0010 and workplace PL1, so only the order number tells
        ' them apart.
        Assert.True(AddStep("E1F2", "0010", "E1B2", "PL1"))
        Exec("insert into TA02_Colli (TA02_FirmaNr, TA02_Nr, TA02_FA_AgNr, TA02_FA_Nr) values " &
             "('01', 'E1C1', '0010', 'E1F1'), ('01', 'E1C2', '0010', 'E1F1'), ('01', 'E1C3', '0010', 'E1F2')")
        Assert.Equal("E1F1", TimeRecordData.TA02Get("E1C1", "0010")("TA02_FA_Nr"))
        ' With an empty step number, the colli is still found.
        Assert.NotNull(TimeRecordData.TA02Get("E1C1", ""))
        ' Resolves a colli to the FAD1 row of its step at the given workplace. The second assert
        ' shows that a workplace the step does not use gives Nothing.
        Assert.Equal("E1B1", TimeRecordData.TA02GetT905("E1C1", "PL1")("TA06_BelegNr"))
        Assert.Null(TimeRecordData.TA02GetT905("E1C1", "PL9"))

        ' First scan. The colli row takes status, person and timestamp. Its step E1B1 moves to
        ' "1", is started by 5001 at PLX, and gets actual quantity 1.
        TimeRecordData.TA02UpdateStatus(TS, "E1C1", "0010", "E1F1", 5001, "3", "S05", "PLX", "SCAN", Nothing)
        Assert.Equal("3", Q("select TA02_Auf_Stat from TA02_Colli where TA02_Nr = 'E1C1'"))
        Assert.Equal(5001L, Q("select TA02_PersNr from TA02_Colli where TA02_Nr = 'E1C1'"))
        Assert.Equal(TS, Q("select TA02_DatumTS from TA02_Colli where TA02_Nr = 'E1C1'"))
        Assert.Equal("0", Q("select TA02_Auf_Stat from TA02_Colli where TA02_Nr = 'E1C2'"))
        Assert.Equal("1", Fad(1, "TA06_Auf_Stat", "E1B1"))
        Assert.Equal("PLX", Fad(1, "TA06_Platz_Ist", "E1B1"))
        Assert.Equal(5001L, Fad(1, "TA06_StartPersNr", "E1B1"))
        ' The step's actual quantity counts its finished colli: after this scan, 1 of its 2 colli
        ' (E1C1, E1C2) is done.
        Assert.Equal(1D, CDec(Fad(1, "TA06_Ist_Me", "E1B1")))
        ' E1B2 stays at "0" with quantity 0, even though it has the same step number, workplace
        ' and batch.
        Assert.Equal("0", Fad(1, "TA06_Auf_Stat", "E1B2"))
        Assert.Equal(0D, CDec(Fad(1, "TA06_Ist_Me", "E1B2")))
        ' The last colli ends the step.
        TimeRecordData.TA02UpdateStatus(TS.AddMinutes(5), "E1C2", "0010", "E1F1", 5002, "3", "S07", "PLX", "", Nothing)
        ' Both colli of E1F1 are now at "3". The step takes status "3", end person 5002, the scan
        ' time as end, and quantity 2.
        Assert.Equal("3", Fad(1, "TA06_Auf_Stat", "E1B1"))
        Assert.Equal(5002L, Fad(1, "TA06_EndPersNr", "E1B1"))
        Assert.Equal(TS.AddMinutes(5), Fad(1, "TA06_EndTerm_Ist", "E1B1"))
        Assert.Equal(2D, CDec(Fad(1, "TA06_Ist_Me", "E1B1")))
        Assert.Equal("0", Fad(1, "TA06_Auf_Stat", "E1B2"))
        ' Returns S07 from the second scan, five minutes later, not S05 from the first.
        Assert.Equal("S07", TimeRecordData.TA02GetLastStellplatz("E1F1"))
        ' A colli number with an apostrophe is scanned like any other.
        Exec("insert into TA02_Colli (TA02_FirmaNr, TA02_Nr, TA02_FA_AgNr, TA02_FA_Nr) values ('01', 'E1C''4', '0010', 'E1F2')")
        TimeRecordData.TA02UpdateStatus(TS, "E1C'4", "0010", "E1F2", 5003, "3", "S09", "PLY", "", Nothing)
        Assert.Equal("3", Q("select TA02_Auf_Stat from TA02_Colli where TA02_Nr = 'E1C''4'"))
        ' E1F2's step now shows PLY and quantity 1, one of its two colli (E1C3 and E1C'4).
        Assert.Equal("PLY", Fad(1, "TA06_Platz_Ist", "E1B2"))
        Assert.Equal(1D, CDec(Fad(1, "TA06_Ist_Me", "E1B2")))

        ' Two TA03 rows for the same order, told apart only by TA03_Schleuse 1 and 2.
        Exec("insert into TA03_FAS01 (TA03_FirmaNr, TA03_FA_Nr, TA03_Schleuse) values ('01', 'E1F1', 1), ('01', 'E1F1', 2)")
        ' Targets order plus Schleuse. The asserts show that row 2 changes and row 1 keeps its
        ' "0".
        Assert.True(TimeRecordData.TA03UpdateStatus("E1F1", 2, "3"))
        Assert.Equal("3", Q("select TA03_Auf_Stat from TA03_FAS01 where TA03_FA_Nr = 'E1F1' and TA03_Schleuse = 2"))
        Assert.Equal("0", Q("select TA03_Auf_Stat from TA03_FAS01 where TA03_FA_Nr = 'E1F1' and TA03_Schleuse = 1"))
    End Sub

    <Fact>
    Public Sub ProductionOrderInsertUpdateAndStatus()
        ' A new order copied from an existing one: the builder's text fields filled from its row.
        Exec("insert into TA05_FAK1 (TA05_FirmaNr, TA05_FA_Nr, TA05_AufArt, TA05_ArtikelNr) values ('01', 'E1P0', 'M', 'ART1')")
        Dim src As DataRow = TimeRecordData.TA05Get("E1P0")
        Dim clv As CollectionVars = TimeRecordData.TA05_GetClv("15.12.2026 08:00:00")
        ' Copies into the field set only the text values of columns whose name matches a key.
        ' Dates, numbers and DBNull fail the String test and keep their defaults, so AufArt "M"
        ' and ArtikelNr "ART1" carry over. Keys are upper case, such as TA05_FA_NR, and still
        ' match TA05_FA_Nr, because DataColumnCollection.Contains ignores case.
        For i As Integer = 0 To clv.Countx - 1
            Dim key As String = clv.GetItemKey(i)
            If src.Table.Columns.Contains(key) AndAlso TypeOf src(key) Is String Then clv.Put(src(key), key)
        Next
        ' Set after the loop on purpose. Set before it, the loop would overwrite the key with E1P0
        ' from the source row, and the insert would collide.
        clv.Put("E1P1", "TA05_FA_NR")
        clv.Put("Herkunft", "TA05_HERKUNFT")
        clv.Put("Kunde's Schrank", "TA05_ARTIKELBEZ")
        Assert.True(TimeRecordData.TA05Insert(clv, Nothing, Nothing))
        Dim row As DataRow = TimeRecordData.TA05Get("E1P1")
        Assert.Equal("M", row("TA05_AufArt"))
        Assert.Equal("Kunde's Schrank", row("TA05_ArtikelBez"))
        Assert.Equal("ART1", row("TA05_ArtikelNr"))
        Assert.Equal(TS, row("TA05_StartTermin"))
        Assert.Equal("demo", row("TA05_User"))
        ' The same key a second time gives False.
        Assert.False(TimeRecordData.TA05Insert(clv, Nothing, Nothing))

        ' The copy for an update leaves out status, quantities and prices; the update keeps them.
        Exec("update TA05_FAK1 set TA05_Auf_Stat = '2', TA05_Preis = 9, TA05_MengeIst = 5 where TA05_FA_Nr = 'E1P1'")
        Dim upd As CollectionVars = TimeRecordData.TA05_CopyUpdate(clv)
        Assert.Null(upd.GetObject("TA05_PREIS"))
        upd.Put("neu", "TA05_ARTIKELBEZ")
        upd.Put("1,5", "TA05_MASS01")
        ' Kept in a variable instead of passing Nothing, so the same command object goes to all
        ' three TA05Update calls below.
        Dim cmd As IDbCommand = Nothing
        Assert.True(TimeRecordData.TA05Update(upd, cmd, Nothing))
        Assert.Equal("neu", Q("select TA05_ArtikelBez from TA05_FAK1 where TA05_FA_Nr = 'E1P1'"))
        Assert.Equal(1.5D, CDec(Q("select TA05_Mass01 from TA05_FAK1 where TA05_FA_Nr = 'E1P1'")))
        Assert.Equal("2", Q("select TA05_Auf_Stat from TA05_FAK1 where TA05_FA_Nr = 'E1P1'"))
        Assert.Equal("M", Q("select TA05_AufArt from TA05_FAK1 where TA05_FA_Nr = 'E1P1'"))
        Assert.Equal(5D, CDec(Q("select TA05_MengeIst from TA05_FAK1 where TA05_FA_Nr = 'E1P1'")))
        ' The same command again: its parameters are cleared first. A field that is no number fails.
        upd.Put("2", "TA05_MASS01")
        Assert.True(TimeRecordData.TA05Update(upd, cmd, Nothing))
        Assert.Equal(2D, CDec(Q("select TA05_Mass01 from TA05_FAK1 where TA05_FA_Nr = 'E1P1'")))
        upd.Put("x", "TA05_MASS02")
        ' "x" is no number, so the update returns False.
        Assert.False(TimeRecordData.TA05Update(upd, cmd, Nothing))

        ' Status "1" with zero quantities sets the start date to the current day. Only the Date
        ' part is compared, since the time of day varies.
        Assert.True(TimeRecordData.TA05UpdateStatus("E1P1", "1", 0, 0, Nothing))
        Assert.Equal("1", Q("select TA05_Auf_Stat from TA05_FAK1 where TA05_FA_Nr = 'E1P1'"))
        Assert.Equal(Today, CDate(Q("select TA05_StartTermin from TA05_FAK1 where TA05_FA_Nr = 'E1P1'")).Date)
        ' Status "3" stores MengeIst 8.5 and MengeAus 2 as given, and sets the end date to the
        ' current day.
        Assert.True(TimeRecordData.TA05UpdateStatus("E1P1", "3", 8.5, 2, Nothing))
        Assert.Equal(8.5D, CDec(Q("select TA05_MengeIst from TA05_FAK1 where TA05_FA_Nr = 'E1P1'")))
        Assert.Equal(2D, CDec(Q("select TA05_MengeAus from TA05_FAK1 where TA05_FA_Nr = 'E1P1'")))
        Assert.Equal(Today, CDate(Q("select TA05_EndTermin from TA05_FAK1 where TA05_FA_Nr = 'E1P1'")).Date)

        Assert.True(TimeRecordData.TA05UpdateSysStat("E1P1", "E1"))
        Assert.Equal("E1", Q("select TA05_Sys_Stat from TA05_FAK1 where TA05_FA_Nr = 'E1P1'"))
        Assert.Equal("0", Q("select TA05_Sys_Stat from TA05_FAK1 where TA05_FA_Nr = 'E1P0'"))
        ' The asserts show E1P1 going from "E1" to "E2".
        Assert.True(TimeRecordData.TA05UpdateSys_Stat("E1", "E2"))
        Assert.Equal("E2", Q("select TA05_Sys_Stat from TA05_FAK1 where TA05_FA_Nr = 'E1P1'"))
    End Sub

    <Fact>
    Public Sub OperationStepInThreeTablesReadAndUpdated()
        Assert.True(AddStep("E1F3", "0010", "E1B3", "PL3"))
        ' E1F4 gets a step with the same step number and workplace, so the lookups below must also
        ' tell orders apart.
        Assert.True(AddStep("E1F4", "0010", "E1B4", "PL3"))
        For i As Integer = 1 To 3
            Assert.Equal(1L, Q("select count(*) from TA06_FAD" & i & " where TA06_FirmaNr = '01' and TA06_BelegNr = 'E1B3'"))
        Next
        Assert.Equal(10D, CDec(Fad(2, "TA06_Soll_Me", "E1B3")))
        Assert.Equal("E1F3", TimeRecordData.TA06Get("E1B3")("TA06_FA_Nr"))
        Assert.Equal("E1B3", TimeRecordData.TA06Get("E1F3", "0010", "01")("TA06_BelegNr"))
        Assert.Null(TimeRecordData.TA06Get("E1F3", "0010", "02"))
        Assert.Equal("E1B3", TimeRecordData.TA06GetT905("E1F3", "PL3")("TA06_BelegNr"))
        Assert.Null(TimeRecordData.TA06GetT905("E1F3", "PL9"))
        ' TA06Find gives the same row as TA06Get for the same order, step and sort.
        Assert.Equal("E1B3", TimeRecordData.TA06Find("E1F3", "0010", "01")("TA06_BelegNr"))
        ' E1F3 has only step 0010. At its workplace PL3 the result is 0010, and at PL4, a
        ' workplace it lacks, it is 0020. For the unknown order E1F9 the test expects 0010.
        Assert.Equal("0010", TimeRecordData.TA06GetAgNrLast("E1F3", "PL3"))
        Assert.Equal("0020", TimeRecordData.TA06GetAgNrLast("E1F3", "PL4"))
        Assert.Equal("0010", TimeRecordData.TA06GetAgNrLast("E1F9", "PL3"))
        Assert.Equal(1, TimeRecordData.GetFaStatusRows("E1F3").Rows.Count)
        Dim st As New Microsoft.VisualBasic.Collection
        st.Add("3")
        ' The collection limits the rows to the listed statuses. The step is still at "0", so
        ' listing only "3" leaves none.
        Assert.Equal(0, TimeRecordData.GetFaStatusRows("E1F3", st).Rows.Count)

        ' Start and finishing persons as given; FAD2 status and quantities; FAD1 copied from both.
        Assert.True(TimeRecordData.TA06UpdateBelegNr(5001, "E1B3", "1", TS, DBNull.Value, 5002, 5003, 8, 2, "PL9", True, Nothing, Nothing))
        Assert.Equal(5002L, Fad(3, "TA06_StartPersNr", "E1B3"))
        Assert.Equal(TS, Fad(3, "TA06_StartTerm_Ist", "E1B3"))
        Assert.Equal("1", Fad(2, "TA06_Auf_Stat", "E1B3"))
        Assert.Equal(10D, CDec(Fad(2, "TA06_Ist_Me", "E1B3")))
        Assert.Equal("PL9", Fad(1, "TA06_Platz_Ist", "E1B3"))
        Assert.Equal("1", Fad(1, "TA06_Auf_Stat", "E1B3"))
        Assert.Equal(5002L, Fad(1, "TA06_StartPersNr", "E1B3"))
        Assert.Equal(5001L, Fad(1, "TA06_Ist_PersNr", "E1B3"))
        ' E1B4 at the same workplace stays untouched, with status "0" and start person 0.
        Assert.Equal("0", Fad(1, "TA06_Auf_Stat", "E1B4"))
        Assert.Equal(0L, Fad(1, "TA06_StartPersNr", "E1B4"))
        ' Finishing with quantities 0 and the flag False sets end person 5003 and the end time.
        ' FAD2 keeps its actual quantity of 10.
        Assert.True(TimeRecordData.TA06UpdateBelegNr(5001, "E1B3", "3", TS, TS.AddHours(1), 5002, 5003, 0, 0, "", False, Nothing, Nothing))
        Assert.Equal(5003L, Fad(1, "TA06_EndPersNr", "E1B3"))
        Assert.Equal(TS.AddHours(1), Fad(1, "TA06_EndTerm_Ist", "E1B3"))
        Assert.Equal("3", Fad(1, "TA06_Auf_Stat", "E1B3"))
        Assert.Equal(10D, CDec(Fad(2, "TA06_Ist_Me", "E1B3")))

        Assert.True(TimeRecordData.TA06UpdateStatSys("E1B3", "X"))
        Assert.Equal("X", Fad(1, "TA06_Sys_Stat", "E1B3"))

        ' An add-on step copied from the step.
        Assert.True(TimeRecordData.TA06_InsertZus(TimeRecordData.TA06Get("E1B3"), 5004, "02", "E1B3Z", 1.5, 0, 0, 0, 2.5, "Z1", "Zusatz", Nothing, Nothing))
        Dim zus As DataRow = TimeRecordData.TA06Get("E1F3", "0010", "02")
        Assert.Equal("07", zus("TA06_FA_Art"))
        Assert.Equal(2.5D, CDec(zus("TA06_Ist_Me_Gut")))
        Assert.Equal(1.5D, CDec(zus("TA06_TE")))
        Assert.Equal("PL3", zus("TA06_Platz_Soll"))

        ' Planning data: the step in FAD1, its planning part in FAD3, seen by GetFaStatusRows.
        Dim clv As CollectionVars = TimeRecordData.TA06_GetClv()
        clv.Put("E1F4", "TA06_FA_NR") : clv.Put("0010", "TA06_FA_AGNR") : clv.Put("01", "TA06_FA_SORT")
        clv.Put("E1B4", "TA06_BELEGNR") : clv.Put("PL3", "TA06_PLATZ_SOLL")
        Dim upd As CollectionVars = TimeRecordData.TA06_CopyUpdate(clv)
        upd.Put("neu", "TA06_AGBEZ")
        upd.Put("12", "TA06_SOLL_ME")
        upd.Put("E9", "TA06_ERPNR1")
        upd.Put("1.5", "TA06_ME_MINPRO")
        ' Both calls are needed. TA06Update writes FAD1 and FAD2, giving planned quantity 12 in
        ' both. TA06Update3 writes FAD3, and ErpNr1 is checked only there.
        Assert.True(TimeRecordData.TA06Update(upd, Nothing, Nothing))
        Assert.True(TimeRecordData.TA06Update3(upd, Nothing, Nothing))
        Assert.Equal("neu", Fad(1, "TA06_AgBez", "E1B4"))
        Assert.Equal(12D, CDec(Fad(1, "TA06_Soll_Me", "E1B4")))
        Assert.Equal(12D, CDec(Fad(2, "TA06_Soll_Me", "E1B4")))
        Assert.Equal(1.5D, CDec(Fad(1, "TA06_Soll_ME_MinPro", "E1B4")))
        Assert.Equal("E9", Fad(3, "TA06_ErpNr1", "E1B4"))
        Assert.Equal(1.5D, CDec(Fad(3, "TA06_Soll_ME_MinPro", "E1B4")))
        ' GetFaStatusRows also returns FAD3 columns such as TA06_ErpNr1.
        Assert.Equal("E9", TimeRecordData.GetFaStatusRows("E1F4").Rows(0)("TA06_ErpNr1"))

        ' A text with an apostrophe and a quantity with a decimal comma go into all three tables as
        ' given. A document number already taken fails in FAD2 and FAD3, and so the insert fails.
        Dim ins As CollectionVars = TimeRecordData.TA06_GetClv()
        ins.Put("E1F4", "TA06_FA_NR") : ins.Put("0020", "TA06_FA_AGNR") : ins.Put("01", "TA06_FA_SORT")
        ins.Put("E1B41", "TA06_BELEGNR") : ins.Put("O'Neil's Platte", "TA06_AGBEZ") : ins.Put("1,5", "TA06_ME_MINPRO")
        ' The asserts read "1,5" back as 1.5 in both FAD1 and FAD3.
        Assert.True(TimeRecordData.TA06Insert(ins, Nothing, Nothing))
        Assert.Equal("O'Neil's Platte", Fad(1, "TA06_AgBez", "E1B41"))
        Assert.Equal("O'Neil's Platte", Fad(2, "TA06_AgBez", "E1B41"))
        Assert.Equal(1.5D, CDec(Fad(1, "TA06_Soll_ME_MinPro", "E1B41")))
        Assert.Equal(1.5D, CDec(Fad(3, "TA06_Soll_ME_MinPro", "E1B41")))
        ins.Put("0030", "TA06_FA_AGNR")
        Assert.False(TimeRecordData.TA06Insert(ins, Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub StepStatusFromBookings()
        Assert.True(AddStep("E1F5", "0010", "E1B5", "PL5"))
        Dim cmd As IDbCommand = Nothing
        ' Booking code "10" starts the step: FAD1 goes to "1", with start time TS and actual
        ' workplace PL5X.
        TimeRecordData.TA06SetStatusBelegNr(TS, 5001, "E1B5", "10", "PL5X", cmd)
        Assert.Equal("1", Fad(1, "TA06_Auf_Stat", "E1B5"))
        Assert.Equal(TS, Fad(1, "TA06_StartTerm_Ist", "E1B5"))
        Assert.Equal("PL5X", Fad(1, "TA06_Platz_Ist", "E1B5"))
        TimeRecordData.TA06SetStatusBelegNr(TS.AddMinutes(1), 5002, "E1B5", "20", "", cmd)
        Assert.Equal("2", Fad(1, "TA06_Auf_Stat", "E1B5"))
        ' Resumed: the first start stays.
        TimeRecordData.TA06SetStatusBelegNr(TS.AddMinutes(2), 5002, "E1B5", "10", "", cmd)
        Assert.Equal("1", Fad(1, "TA06_Auf_Stat", "E1B5"))
        Assert.Equal(TS, Fad(1, "TA06_StartTerm_Ist", "E1B5"))
        ' A resumed booking makes 5002 the recorded person.
        Assert.Equal(5002L, Fad(1, "TA06_Ist_PersNr", "E1B5"))
        TimeRecordData.TA06SetStatusBelegNr(TS.AddMinutes(3), 5003, "E1B5", "30", "", cmd)
        Assert.Equal("3", Fad(1, "TA06_Auf_Stat", "E1B5"))
        Assert.Equal(TS.AddMinutes(3), Fad(1, "TA06_EndTerm_Ist", "E1B5"))
        Assert.Equal(5003L, Fad(1, "TA06_EndPersNr", "E1B5"))
        ' Code "11" after the finish leaves "3". GetFAStatus maps "11" to "1", yet a finished step
        ' is not reopened.
        TimeRecordData.TA06SetStatusBelegNr(TS.AddMinutes(4), 5003, "E1B5", "11", "", cmd)
        Assert.Equal("3", Fad(1, "TA06_Auf_Stat", "E1B5"))

        ' The same taken from the step's capture bookings: started by 5006, finished by 5007.
        Assert.True(AddStep("E1FA", "0010", "E1B9", "PL9"))
        ' TA50 is not in the constructor's cleanup list, so old bookings for E1B9 are removed
        ' here.
        Exec("delete from TA50_FAErfassung where TA50_BelegNr = 'E1B9'")
        ' A start booking by 5006 at TS and a finish booking by 5007 one hour later.
        Exec("insert into TA50_FAErfassung (TA50_FirmaNr, TA50_DatumTS, TA50_BelegNr, TA50_PersNr, TA50_Auf_Stat) values " &
             "('01', '15.12.2026 08:00:00', 'E1B9', 5006, '10'), ('01', '15.12.2026 09:00:00', 'E1B9', 5007, '30')")
        ' Only person and document are passed. Status, times and persons must come from the TA50
        ' bookings: start from the "10" row, end from the "30" row.
        TimeRecordData.TA06SetStatusBelegNrx(5007, "E1B9", Nothing, Nothing)
        Assert.Equal("3", Fad(1, "TA06_Auf_Stat", "E1B9"))
        Assert.Equal((TS, TS.AddHours(1)), (CDate(Fad(1, "TA06_StartTerm_Ist", "E1B9")), CDate(Fad(1, "TA06_EndTerm_Ist", "E1B9"))))
        Assert.Equal((5006L, 5007L), (CLng(Fad(1, "TA06_StartPersNr", "E1B9")), CLng(Fad(1, "TA06_EndPersNr", "E1B9"))))

        ' The same through the server routine, which keeps FAD2 and FAD3 too.
        Assert.True(AddStep("E1F6", "0010", "E1B6", "PL6"))
        TimeRecordData.TA06SetStatusBelegNrN(TS, 5004, "E1B6", "10", "", Nothing)
        Assert.Equal("1", Fad(1, "TA06_Auf_Stat", "E1B6"))
        Assert.Equal("PL6", Fad(1, "TA06_Platz_Ist", "E1B6"))
        Assert.Equal("1", Fad(2, "TA06_Auf_Stat", "E1B6"))
        Assert.Equal(5004L, Fad(3, "TA06_StartPersNr", "E1B6"))
        ' Code "31" finishes the step in FAD2, and FAD3 takes the end time.
        TimeRecordData.TA06SetStatusBelegNrN(TS.AddHours(1), 5005, "E1B6", "31", "", Nothing)
        Assert.Equal("3", Fad(2, "TA06_Auf_Stat", "E1B6"))
        Assert.Equal(TS.AddHours(1), Fad(3, "TA06_EndTerm_Ist", "E1B6"))

        ' "1" sets TA06_Inaktiv to 1 in FAD1 and FAD2. The column comes back as Integer, hence the
        ' Integer literal.
        TimeRecordData.TA06SetInaktivBelegNr("E1B6", "1", Nothing)
        Assert.Equal(1, Fad(1, "TA06_Inaktiv", "E1B6"))
        Assert.Equal(1, Fad(2, "TA06_Inaktiv", "E1B6"))
        ' "x" sets TA06_Inaktiv back to 0.
        TimeRecordData.TA06SetInaktivBelegNr("E1B6", "x", Nothing)
        Assert.Equal(0, Fad(2, "TA06_Inaktiv", "E1B6"))

        ' Good quantity 7.5 goes to FAD1. FAD2's actual quantity becomes 8 = 7.5 + 0.5.
        Assert.True(TimeRecordData.TA06UpdateMenge("E1B6", 7.5, 0.5))
        Assert.Equal(7.5D, CDec(Fad(1, "TA06_Ist_Me_Gut", "E1B6")))
        Assert.Equal(8D, CDec(Fad(2, "TA06_Ist_Me", "E1B6")))

        ' Maps booking codes to step status as asserted: "11" gives "1", "21" gives "2", "30"
        ' gives "3", and "40" gives "0".
        Assert.Equal("1", TimeRecordData.GetFAStatus("11"))
        Assert.Equal("2", TimeRecordData.GetFAStatus("21"))
        Assert.Equal("3", TimeRecordData.GetFAStatus("30"))
        Assert.Equal("0", TimeRecordData.GetFAStatus("40"))
    End Sub

    <Fact>
    Public Sub StepStatusOverFad2AndFad3()
        Assert.True(AddStep("E1F7", "0010", "E1B71", "PL7"))
        Assert.True(AddStep("E1F7", "0020", "E1B72", "PL7"))
        Assert.True(AddStep("E1F7", "0030", "E1B73", "PL8"))
        ' E1F8 shares workplace PL7 with E1F7 and must not be touched by the order-wide calls.
        Assert.True(AddStep("E1F8", "0010", "E1B81", "PL7"))
        ' Raise the open steps of the order; the end time goes to FAD3 and all is copied to FAD1.
        Dim st As New Microsoft.VisualBasic.Collection
        st.Add("0")
        ' E1B73 is set to "3" in FAD2 only, so the "0" filter leaves it out.
        Exec("update TA06_FAD2 set TA06_Auf_Stat = '3' where TA06_BelegNr = 'E1B73'")
        ' Raises E1F7's steps at status "0" to "1", with person 5011. E1B71 and E1B72 change;
        ' E1B73 keeps "3", and its FAD3 end person stays 0.
        Assert.True(TimeRecordData.TA06Update_Status("E1F7", st, "1", 5011, 0, 0, True))
        Assert.Equal("1", Fad(2, "TA06_Auf_Stat", "E1B71"))
        Assert.Equal("3", Fad(2, "TA06_Auf_Stat", "E1B73"))
        Assert.Equal(5011L, Fad(3, "TA06_EndPersNr", "E1B72"))
        Assert.Equal(0L, Fad(3, "TA06_EndPersNr", "E1B73"))
        Assert.Equal("1", Fad(1, "TA06_Auf_Stat", "E1B72"))
        Assert.Equal(Today, CDate(Fad(1, "TA06_EndTerm_Ist", "E1B72")).Date)
        Assert.Equal("0", Fad(1, "TA06_Auf_Stat", "E1B81"))

        ' Finish the steps before 0020 that are at '1'.
        TimeRecordData.TA06_UpdateStatusFini("E1F7", "0020", 5012, "3", "1")
        Assert.Equal("3", Fad(2, "TA06_Auf_Stat", "E1B71"))
        Assert.Equal(10D, CDec(Fad(2, "TA06_Ist_Me_Gut", "E1B71")))
        Assert.Equal(5012L, Fad(3, "TA06_EndPersNr", "E1B71"))
        Assert.Equal("3", Fad(1, "TA06_Auf_Stat", "E1B71"))
        Assert.Equal(5012L, Fad(1, "TA06_EndPersNr", "E1B71"))
        Assert.Equal("1", Fad(2, "TA06_Auf_Stat", "E1B72"))

        ' Finish what runs at a workplace: only the steps there at that status, FAD1 included.
        Exec("update TA06_FAD2 set TA06_Platz_Ist = 'E1W' where TA06_BelegNr in ('E1B72', 'E1B73', 'E1B81')")
        ' Of the steps at E1W, only E1B72 is at "1" and gets finished. E1B73 is already at "3",
        ' and E1B81 stays "0".
        TimeRecordData.TA06_UpdateStatusFiniT905("E1W", 5013, "3", "1")
        Assert.Equal("3", Fad(2, "TA06_Auf_Stat", "E1B72"))
        Assert.Equal(5013L, Fad(3, "TA06_EndPersNr", "E1B72"))
        Assert.Equal("3", Fad(1, "TA06_Auf_Stat", "E1B72"))
        Assert.Equal("E1W", Fad(1, "TA06_Platz_Ist", "E1B72"))
        Assert.Equal(5013L, Fad(1, "TA06_EndPersNr", "E1B72"))
        Assert.Equal("0", Fad(2, "TA06_Auf_Stat", "E1B81"))
        Assert.Equal("0", Fad(1, "TA06_Auf_Stat", "E1B81"))
    End Sub

    <Fact>
    Public Sub FieldSetsInMemory()
        ' The split-off and planning field sets make insertable FAD2 and FAD3 rows.
        Dim c2 As CollectionVars = TimeRecordData.TA06_GetClv2()
        c2.Put("E1B90", "TA06_BELEGNR") : c2.Put("E1F9", "TA06_FA_NR") : c2.Put("0010", "TA06_FA_AGNR")
        c2.Put("O'Neil", "TA06_AGBEZ")
        ' The FAD2-only field set is enough for an insert into TA06_FAD2.
        Assert.True(TimeRecordData.TA06Insert2(c2, Nothing, Nothing))
        Assert.Equal("E1F9", Fad(2, "TA06_FA_Nr", "E1B90"))
        Assert.Equal("O'Neil", Fad(2, "TA06_AgBez", "E1B90"))
        Dim c3 As CollectionVars = TimeRecordData.TA06_GetClv3()
        c3.Put("E1B90", "TA06_BELEGNR")
        ' The key TA06_ME_PLUS lands in the column TA06_Soll_ME_Plus.
        c3.Put("2", "TA06_ME_PLUS")
        c3.Put("Kunde's Wunsch", "TA06_KOMMENTAR")
        Assert.True(TimeRecordData.TA06Insert3(c3, Nothing, Nothing))
        Assert.Equal(2D, CDec(Fad(3, "TA06_Soll_ME_Plus", "E1B90")))
        Assert.Equal("Kunde's Wunsch", Fad(3, "TA06_Kommentar", "E1B90"))
        ' MatBuch was never set, yet it reads "1", a default of the FAD3 field set.
        Assert.Equal("1", Fad(3, "TA06_MatBuch", "E1B90"))
        ' The update copy of the default set lacks actual quantity, actual start and end person,
        ' so an update built from it does not touch booked data.
        Dim cp As CollectionVars = TimeRecordData.TA06_CopyUpdate(TimeRecordData.TA06_GetClv())
        Assert.Null(cp.GetObject("TA06_IST_ME"))
        Assert.Null(cp.GetObject("TA06_STARTTERM_IST"))
        Assert.Null(cp.GetObject("TA06_ENDPERSNR"))

        Dim a As CollectionVars = TimeRecordData.TA20_GetClv()
        a.Put("E1A1", "TA20_NR") : a.Put("Schrank", "TA20_BEZ")
        Assert.True(TimeRecordData.TA20Insert(a, Nothing, Nothing))
        Assert.Equal("Schrank", TimeRecordData.TA20Get("E1A1")("TA20_Bez"))
        ' The copy drops TA20_ANLAGE. Inserting it under the same number fails, and the stored
        ' name stays "Schrank".
        Dim a2 As CollectionVars = TimeRecordData.TA20_CopyUpdate(a)
        Assert.Null(a2.GetObject("TA20_ANLAGE"))
        a2.Put("Tisch", "TA20_BEZ")
        Assert.False(TimeRecordData.TA20Insert(a2, Nothing, Nothing))
        Assert.Equal("Schrank", TimeRecordData.TA20Get("E1A1")("TA20_Bez"))
        Assert.Null(TimeRecordData.TA20Get("E1A2"))

        ' A fresh TA08 set already holds company "01" and user "demo".
        Dim v As CollectionVars = TimeRecordData.TA08_GetClv()
        Assert.Equal("01", v.GetValue("TA08_FIRMANR"))
        Assert.Equal("demo", v.GetValue("TA08_USER"))
        Dim v2 As CollectionVars = TimeRecordData.TA08_CopyUpdate(v)
        Assert.Null(v2.GetObject("TA08_ANLAGE"))
        Assert.Equal("0", v2.GetValue("TA08_VALUENUM"))
        ' The copy has one entry fewer than the source, which matches the dropped TA08_ANLAGE.
        ' TA08_VALUENUM reads "0".
        Assert.Equal(v.Countx - 1, v2.Countx)
    End Sub

    <Fact>
    Public Sub SurchargeInsertOrUpdate()
        ' Person 5001, document E1B7, type "Z", kind "ZA", surcharge 1.5, and 5002 as creating
        ' person.
        Assert.True(TimeRecordData.TA07_Insert(5001, "E1B7", "Z", "ZA", 1.5, 2, 0, 1, 5002, Nothing, Nothing))
        Dim r As DataRow = TimeRecordData.TA07Get("E1B7", "Z")
        Assert.Equal(1.5D, CDec(r("TA07_Zuschlag")))
        Assert.Equal(5001L, r("TA07_PersNr"))
        Assert.Equal("demo", r("TA07_User"))
        ' A second type of the same document is a row of its own; the same type again updates.
        Assert.True(TimeRecordData.TA07_Insert(5001, "E1B7", "Y", "ZB", 3, 0, 0, 0, 5002, Nothing, Nothing))
        ' Same document and type "Z" again, so the row is updated: the count stays 2. Kind,
        ' surcharge and creating person change to ZC, 4.25 and 5003, while TA07_PersNr keeps 5001
        ' and ignores 5009.
        Assert.True(TimeRecordData.TA07_Insert(5009, "E1B7", "Z", "ZC", 4.25, 0, 0, 0, 5003, Nothing, Nothing))
        Assert.Equal(2L, Q("select count(*) from TA07_FAD1Zus where TA07_BelegNr = 'E1B7'"))
        r = TimeRecordData.TA07Get("E1B7", "Z")
        Assert.Equal("ZC", r("TA07_ZusArt"))
        Assert.Equal(4.25D, CDec(r("TA07_Zuschlag")))
        Assert.Equal(5001L, r("TA07_PersNr"))
        Assert.Equal(5003L, r("TA07_AnlPersNr"))
        Assert.True(TimeRecordData.TA07_Update_Zus(5001, "E1B8", "Z", "ZA", 1, 0, 0, 0, 5002, Nothing, Nothing))
        Assert.Null(TimeRecordData.TA07Get("E1B8", "Z"))
    End Sub
End Class
