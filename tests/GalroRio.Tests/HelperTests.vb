' Date, number and text helpers, named values, the formula evaluator and the logic classes, called
' as a calling program does after the library's start. None of them needs rows in the database.
Public Class HelperTests
    ''' <summary>
    ''' Each instance starts the library first, so SysVar holds the date and time separators read
    ''' below.
    ''' </summary>
    Public Sub New()
        TestLib.Start()
    End Sub

    ''' <summary>
    ''' One fixed timestamp with milliseconds 123 is the input for the tests. It falls on a Thursday
    ''' in ISO week 10.
    ''' </summary>
    Private Shared ReadOnly D As New Date(2026, 3, 5, 7, 8, 9, 123)

    <Fact>
    Public Sub DateTextForScreensAndSql()
        Dim ds As String = SysVar.G_SepDate, ts As String = SysVar.G_SepTime
        ' Array index i is the format code passed to GetDate, so the loop checks codes 0 to 22.
        ' Codes 8, 9, 10 and 22 give an empty text. Code 11 spells out the month name, and codes
        ' 20 and 21 append the milliseconds after a colon.
        Dim expected() As String = {"2026.03.05 07:08:09", "2026.03.05 07:08", "2026.03.05", "05.03.2026 07:08:09",
            "05.03.2026 07:08", "05.03.2026", "07:08", "070809", "", "", "", "05 März, 2026", "2026", "03", "03.2026",
            "202603", "07:08:09", "05", "20260305", "260305", "05.03.2026 07:08:09:123", "2026.03.05 07:08:09:123", ""}
        For code As Integer = 0 To expected.Length - 1
            Assert.Equal(expected(code), DaltetecHelper.GetDate(code, D, ds, ts))
        Next
        ' The SQL form is day-first with '.' whatever separator is asked for; DBNull gives "".
        Assert.Equal("05.03.2026 07:08:09", DaltetecHelper.GetDate(3, D, "-", ts, True))
        ' Without the SQL flag, the separator that is passed in is used, here in year-first order.
        Assert.Equal("2026-03-05", DaltetecHelper.GetDate(2, D, "-", ts))
        Assert.Equal("", DaltetecHelper.GetDate(3, DBNull.Value, ds, ts, True))
        Assert.Equal("", DaltetecHelper.GetDatumFmt(9, ds, ts))

        ' SetDate builds the text from day, month and year parts. Its order and separator follow
        ' the current culture unless the last argument asks for the day-first SQL form.
        Assert.Equal("05.03.2026", DaltetecHelper.SetDate("05", "03", "2026", ds, ts, False))
        Assert.Equal(New Date(2026, 3, 5), DaltetecHelper.ConvertDate("05.03.2026 10:00"))
        ' The culture is restored in Finally, so a failing assertion cannot leave en-US behind for
        ' later code on this thread.
        Dim saved = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
            Assert.Equal("03/05/2026", DaltetecHelper.SetDate("05", "03", "2026", "/", ts, False))
            Assert.Equal("05.03.2026", DaltetecHelper.SetDate("05", "03", "2026", "/", ts, True))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try

        Assert.True(DaltetecHelper.CheckDateValid("05.03.2026"))
        ' A blank text counts as a valid date, while a day that does not exist in its month is
        ' rejected.
        Assert.True(DaltetecHelper.CheckDateValid("  "))
        Assert.False(DaltetecHelper.CheckDateValid("31.02.2026"))
        ' A valid time gives "". Otherwise CheckTimeValid returns one of three texts: minute 61 is
        ' out of range, a letter is not numeric, and when a mask is given, input shorter than the
        ' mask is incomplete.
        Assert.Equal("", DaltetecHelper.CheckTimeValid("12:30:45", ""))
        Assert.Equal("Nicht im gültigen bereich", DaltetecHelper.CheckTimeValid("12:61", ""))
        Assert.Equal("Muss numerischer Wert sein", DaltetecHelper.CheckTimeValid("1x:30", ""))
        Assert.Equal("Der Wert muß komplett ausgefüllt werden!", DaltetecHelper.CheckTimeValid("12:3", "##:##"))
    End Sub

    <Fact>
    Public Sub CalendarArithmetic()
        Assert.Equal(3, DaltetecHelper.GetMonth(D))
        ' GetDate_FirstDay moves by whole months and lands on the first day, so March minus three
        ' months is the first of December of the previous year.
        Assert.Equal(New Date(2025, 12, 1), DaltetecHelper.GetDate_FirstDay(D, -3))
        Assert.Equal(New Date(2026, 3, 1), DaltetecHelper.GetDate_FirstDayInMonth(D))
        ' 2028 is a leap year, so its February ends on the 29th. GetDayInMonth returns the day
        ' count as text, 28 for February 2026.
        Assert.Equal(New Date(2028, 2, 29), DaltetecHelper.GetDate_LastDayInMonth(New Date(2028, 2, 10)))
        Assert.Equal("28", DaltetecHelper.GetDayInMonth(New Date(2026, 2, 10)))
        ' Weekdays count from Monday as 1, so the Thursday gives 4 and a Sunday gives 7.
        Assert.Equal(4, DaltetecHelper.GetWeekDay(D))
        Assert.Equal(7, DaltetecHelper.GetWeekDay(New Date(2026, 3, 8)))
        ' GetWeekStart with 1 goes back to the Monday of that week. GetDayFromKW returns the
        ' Monday of the given week.
        Assert.Equal(New Date(2026, 3, 2), DaltetecHelper.GetWeekStart(D.Date, 1))
        Assert.Equal(New Date(2026, 1, 12), DaltetecHelper.GetDayFromKW(2, 2026))
        ' 1 January 2024 is a Monday, so week 1 starts on it.
        Assert.Equal(New Date(2024, 1, 1), DaltetecHelper.GetDayFromKW_WD(1, 2024, 1))

        ' ISO weeks: 30.12.2024 is in week 1 of 2025, 31.12.2026 in week 53, 01.01.2027 still in week 53 of 2026.
        Assert.Equal(10, DaltetecHelper.GetWeekNumber(D))
        Assert.Equal(1, DaltetecHelper.GetWeekNumber(New Date(2024, 12, 30)))
        Assert.Equal(202501, DaltetecHelper.GetWeekNumberYear(New Date(2024, 12, 30)))
        Assert.Equal(53, DaltetecHelper.GetWeekNumber(New Date(2026, 12, 31)))
        Assert.Equal(202653, DaltetecHelper.GetWeekNumberYear(New Date(2027, 1, 1)))
        ' GetWeekNumberYear packs year * 100 + week, so week 10 of 2026 is 202610.
        Assert.Equal(202610, DaltetecHelper.GetWeekNumberYear(D))
        Assert.Equal("Donnerstag", DaltetecHelper.GetWeekDayName(D))
        Assert.Equal("März", DaltetecHelper.GetMonthname(D))
        ' Under another week rule (SetWeekRule sets it from CALWEEKRULE) the .NET number stands.
        Dim saved = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' A clone is changed because the culture in use may be read-only. The clone differs
            ' only in its week rule.
            Dim c As Globalization.CultureInfo = CType(saved.Clone(), Globalization.CultureInfo)
            c.DateTimeFormat.CalendarWeekRule = Globalization.CalendarWeekRule.FirstDay
            Threading.Thread.CurrentThread.CurrentCulture = c
            ' Under FirstDay the week holding 1 January is week 1, so these two days get 53 and 1
            ' where ISO gives 1 and 53.
            Assert.Equal(53, DaltetecHelper.GetWeekNumber(New Date(2024, 12, 30)))
            Assert.Equal(1, DaltetecHelper.GetWeekNumber(New Date(2026, 1, 1)))
            ' Month-first dates: Easter stays in April.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
            Assert.Equal(New Date(2026, 4, 5), DaltetecHelper.GetDateOstern(2026))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try

        ' Quarters are year * 10 + quarter. Mid-May is quarter 2, giving 20262. Quarter 1 of 2026
        ' minus one is 20254. Quarter 2 plus three is quarter 1 of 2027, giving 20271.
        Assert.Equal(20262, DaltetecHelper.GetQuartalNumber(New Date(2026, 5, 15)))
        Assert.Equal(20254, DaltetecHelper.GetQuartal_Date(2026, 1, -1))
        Assert.Equal(20271, DaltetecHelper.GetQuartal_Date(New Date(2026, 5, 15), 3))

        ' These years put Easter both early in March and late in April.
        Assert.Equal(New Date(2026, 4, 5), DaltetecHelper.GetDateOstern(2026))
        Assert.Equal(New Date(2025, 4, 20), DaltetecHelper.GetDateOstern(2025))
        Assert.Equal(New Date(2008, 3, 23), DaltetecHelper.GetDateOstern(2008))
        Assert.Equal(New Date(2038, 4, 25), DaltetecHelper.GetDateOstern(2038))
        ' There are 18 holidays for 2026. The movable ones keep fixed distances from Easter on 5
        ' April: Rosenmontag is 48 days before, Karfreitag 2 days before, Christi Himmelfahrt 39
        ' days after and Fronleichnam 60 days after.
        Dim h As CollectionVars = DaltetecHelper.GetFeiertagex(2026)
        Assert.Equal(18, h.Countx)
        ' Keyed by the date text, as the holiday lists of the library are.
        Assert.Equal("ROSENMONTAG", h.GetValue("16.02.2026"))
        Assert.Equal("KARFREITAG", h.GetValue("03.04.2026"))
        Assert.Equal("CHRISTHIMMELFAHRT", h.GetValue("14.05.2026"))
        Assert.Equal("FRONLEICHNAM", h.GetValue("04.06.2026"))
        Assert.Equal("NEUJAHR", h.GetValue("01.01.2026"))
        ' GetKey searches by value and returns the date text. A day without a holiday gives ""
        ' from GetValue.
        Assert.Equal("03.10.2026", h.GetKey("TAGDTEINHEIT"))
        Assert.Equal("", h.GetValue("05.03.2026"))
    End Sub

    <Fact>
    Public Sub TimeArithmeticAndRounding()
        Dim von As Date = New Date(2026, 3, 5, 22, 0, 0), bis As Date = New Date(2026, 3, 6, 6, 30, 0)
        ' 22:00 to 06:30 on the next day is 8.5 hours. The default unit is minutes, giving 510,
        ' and swapping the two times makes the result negative.
        Assert.Equal(510.0, DaltetecHelper.GetTimediff(von, bis))
        Assert.Equal(8.5, DaltetecHelper.GetTimediff(von, bis, TimeUnit.tuHours))
        Assert.Equal(-510.0 * 60000, DaltetecHelper.GetTimediff(bis, von, TimeUnit.tuMilliSeconds))

        Dim r As Double = 15
        ' RoundDate snaps to an r-minute grid counted from midnight: 10:07 goes up to 10:15 or
        ' down to 10:00, and 10:52 goes down to 10:45.
        Assert.Equal(New Date(2026, 3, 5, 10, 15, 0), DaltetecHelper.RoundDate(New Date(2026, 3, 5, 10, 7, 0), r, True))
        Assert.Equal(New Date(2026, 3, 5, 10, 0, 0), DaltetecHelper.RoundDate(New Date(2026, 3, 5, 10, 7, 0), r, False))
        Assert.Equal(New Date(2026, 3, 5, 10, 45, 0), DaltetecHelper.RoundDate(New Date(2026, 3, 5, 10, 52, 0), r, False))
        Assert.Equal(New Date(2026, 3, 5, 11, 0, 0), DaltetecHelper.RoundDate(New Date(2026, 3, 5, 10, 50, 0), r, True))
        ' Seconds count as past the grid point, so 10:45:30 rounds up to 11:00, while exactly
        ' 10:45 stays as it is.
        Assert.Equal(New Date(2026, 3, 5, 11, 0, 0), DaltetecHelper.RoundDate(New Date(2026, 3, 5, 10, 45, 30), r, True))
        Assert.Equal(New Date(2026, 3, 5, 10, 45, 0), DaltetecHelper.RoundDate(New Date(2026, 3, 5, 10, 45, 0), r, True))
        ' Rounding may cross the day boundary: 23:50 rounded up gives the next midnight, and 00:07
        ' rounded down gives the day's own midnight.
        Assert.Equal(New Date(2026, 3, 6), DaltetecHelper.RoundDate(New Date(2026, 3, 5, 23, 50, 0), r, True))
        Assert.Equal(New Date(2026, 3, 5), DaltetecHelper.RoundDate(New Date(2026, 3, 5, 0, 7, 0), r, False))
        Dim zero As Double = 0
        ' A step of 0 returns the time unchanged, seconds included.
        Assert.Equal(New Date(2026, 3, 5, 10, 7, 3), DaltetecHelper.RoundDate(New Date(2026, 3, 5, 10, 7, 3), zero, True))

        ' RoundKfm rounds halves away from zero, to two places by default. 1.125 gives 1.13 and
        ' -1.125 gives -1.13; 2.5 with 0 places gives 3, not 2.
        Assert.Equal(1.13, DaltetecHelper.RoundKfm(1.125))
        Assert.Equal(3.0, DaltetecHelper.RoundKfm(2.5, 0))
        Assert.Equal(-1.13, DaltetecHelper.RoundKfm(-1.125))
    End Sub

    <Fact>
    Public Sub NumbersAndInputChecks()
        ' In the mask, '&' is a digit padded with zero and '#' a digit without padding. The mask's
        ' '.' sets the number of decimals. Input may use '.' or ',', and the output uses ','.
        Assert.Equal("00012,500", DaltetecHelper.StrNumFmt("12,5", "&&&&&.&&&"))
        Assert.Equal("03", DaltetecHelper.StrNumFmt("3", "&&"))
        Assert.Equal("000042", DaltetecHelper.StrNumFmt("42", "&&&&&&"))
        Assert.Equal("000,50", DaltetecHelper.StrNumFmt(" .5", "&&&.&&"))
        ' The integer part is never cut to fit the mask: "###.##" keeps 1234 and rounds the
        ' decimals to 57, and "####" rounds the whole value to 1235.
        Assert.Equal("1234,57", DaltetecHelper.StrNumFmt("1234.567", "###.##"))
        Assert.Equal("1235", DaltetecHelper.StrNumFmt("1234,567", "####"))
        ' An empty mask only turns the decimal point into a comma.
        Assert.Equal("7,25", DaltetecHelper.StrNumFmt("7.25", ""))
        ' A negative value keeps all its digits; the sign takes one place of the mask.
        Assert.Equal("-012", DaltetecHelper.StrNumFmt("-12", "&&&&"))
        Assert.Equal("-12,50", DaltetecHelper.StrNumFmt("-12,5", "&&&.&&"))

        Dim s As String = "ab"
        ' s is passed by reference and comes back padded. The second call, with a smaller count,
        ' finds it long enough and leaves it alone.
        Assert.Equal("abxxx", DaltetecHelper.StrExpand(s, "x", 4))
        Assert.Equal("abxxx", s)
        Assert.Equal("abxxx", DaltetecHelper.StrExpand(s, "x", 3))
        ' DeleteToSign cuts the text at '#' and keeps the space before it. Text without '#' comes
        ' back whole.
        Assert.Equal("abc ", DaltetecHelper.DeleteToSign("abc # x"))
        Assert.Equal("Key=Wert", DaltetecHelper.DeleteToSign("Key=Wert"))
        Assert.Equal("DE 42", DaltetecHelper.GetLangById("42", "DE"))

        Dim v As String = " 12 "
        ' v is passed by reference, so CheckType trims it and formats it by the mask, turning " 12
        ' " into "012". The return value is "" when the value is accepted, or a message key
        ' otherwise: MSG0014 for an invalid value, MSG0040 for an empty double.
        Assert.Equal("", ValueConverter.CheckType(VariType.vtInteger, v, "&&&"))
        Assert.Equal("012", v)
        v = "x1" : Assert.Equal("MSG0014", ValueConverter.CheckType(VariType.vtNumeric, v))
        v = "" : Assert.Equal("MSG0040", ValueConverter.CheckType(VariType.vtDouble, v))
        ' A mask of a single space lets an empty double pass. An empty date passes unless the
        ' fourth argument is True.
        v = "" : Assert.Equal("", ValueConverter.CheckType(VariType.vtDouble, v, " "))
        v = "05.03.2026" : Assert.Equal("", ValueConverter.CheckType(VariType.vtDate, v))
        v = "31.02.2026" : Assert.Equal("MSG0014", ValueConverter.CheckType(VariType.vtDateTime, v))
        v = "" : Assert.Equal("", ValueConverter.CheckType(VariType.vtDate, v))
        v = "" : Assert.Equal("MSG0014", ValueConverter.CheckType(VariType.vtDate, v, "", True))
        v = "12:30" : Assert.Equal("", ValueConverter.CheckType(VariType.vtTime, v, "##:##"))
        ' Times are checked against their mask, so minute 75 fails.
        v = "12:75" : Assert.Equal("MSG0014", ValueConverter.CheckType(VariType.vtTime, v, "##:##"))
        v = "anything" : Assert.Equal("", ValueConverter.CheckType(VariType.vtString, v, "", True))
        Assert.True(ValueConverter.CheckNumeric(VariType.vtInteger))
        Assert.False(ValueConverter.CheckNumeric(VariType.vtDate))
        Assert.True(ValueConverter.CheckVtDate(VariType.vtTime))
        Assert.False(ValueConverter.CheckVtDate(VariType.vtString))
        Dim n As Object = " 7,5 "
        ' CheckNumericValid also trims the value it receives by reference.
        Assert.True(DaltetecHelper.CheckNumericValid(n))
        Assert.Equal("7,5", n)
    End Sub

    <Fact>
    Public Sub CsvListsAndTableViewParameters()
        ' With trimming on, each item is trimmed, and a trailing separator adds a last empty item.
        ' "a; b ;" gives three items, indexed from 1 as in a VB Collection. An empty text still
        ' gives one item.
        Dim c As Collection = DaltetecHelper.CsvToList("a; b ;", ";", True)
        Assert.Equal(3, c.Count)
        Assert.Equal("a", c(1)) : Assert.Equal("b", c(2)) : Assert.Equal("", c(3))
        Assert.Equal(" b ", DaltetecHelper.CsvToList("a; b ")(2))
        Assert.Equal(1, DaltetecHelper.CsvToList("").Count)
        ' The separator may be longer than one character.
        Assert.Equal("x", DaltetecHelper.CsvToList("w||x||y", "||")(2))
        ' ListToCsv writes ';' after every item, including the last.
        Assert.Equal("a;b;", DaltetecHelper.ListToCsv(DaltetecHelper.CsvToList("a,b", ",")))
        Assert.Equal("b", DaltetecHelper.CsvItem("a;b;c", 2))
        Assert.Equal("", DaltetecHelper.CsvItem("a;b;c", 5))

        ' GetParam_Config maps a job view name, in any case, to its table prefix. A name it does
        ' not map comes back unchanged.
        Assert.Equal("T951", ParamMapper.GetParam_Config("job_t951_kg"))
        Assert.Equal("T950_LISTE", ParamMapper.GetParam_Config("T950_LISTE"))
        ' GetParam_Masks maps view names to the mask they use: T950_LISTE to T950, T940_DG1K150 to
        ' T910 and T946_Urlaubskonto-Admin to T946_ADMIN. Other names come back as given.
        Assert.Equal("T950", ParamMapper.GetParam_Masks("T950_LISTE"))
        Assert.Equal("MASK_JAHRESWECHSEL", ParamMapper.GetParam_Masks("MASK_JAHRESWECHSEL"))
        Assert.Equal("T951_ManuellKG", ParamMapper.GetParam_Masks("T951_ManuellKG"))
        Assert.Equal("T910", ParamMapper.GetParam_Masks("T940_DG1K150"))
        Assert.Equal("T946_ADMIN", ParamMapper.GetParam_Masks("T946_Urlaubskonto-Admin"))

        Dim tv As New CLA_TableView
        tv.ConfigParam = "alt"
        ' Setting Tableview sets both ConfigParam and ConfigMasks, replacing the earlier "alt".
        tv.Tableview = "JOB_T951_KG"
        Assert.Equal("JOB_T951_KG", tv.ConfigMasks)
        Assert.Equal("T951", tv.ConfigParam)
        tv.Tableview = "T910_Personalliste"
        Assert.Equal("T910", tv.ConfigMasks)
        Assert.Equal("T910_Personalliste", tv.ConfigParam)
        ' SqlGroup is split at commas into Cl_SqlGroup, indexed from 1. An empty text leaves the
        ' previous list in place.
        tv.SqlGroup = "T910_Abt,T910_Kst"
        Assert.Equal(2, tv.Cl_SqlGroup.Count)
        Assert.Equal("T910_Kst", tv.Cl_SqlGroup(2))
        tv.SqlGroup = ""
        Assert.Equal(2, tv.Cl_SqlGroup.Count)
    End Sub

    <Fact>
    Public Sub NamedValues()
        Dim cv As New CollectionVars("Test")
        cv.Put(3, "Anzahl")
        cv.Put("Text", "Name")
        ' Keys match without regard to case, so "ANZAHL" replaces the value of "Anzahl". The
        ' original spelling of the key stays, and the count stays at 2.
        cv.Put(4, "ANZAHL")
        Assert.Equal(2, cv.Countx)
        Assert.Equal(4, cv.GetValue("anzahl"))
        Assert.Equal("Anzahl", cv.GetItemKey(0))
        ' Each entry records the type name of its value in upper case.
        Assert.Equal("SYSTEM.INT32", cv.GetVars("Anzahl").DataType)
        Assert.Equal("Text", cv.GetItemVal(1))
        ' Index access is 0-based, and an index without an entry gives "" instead of an exception.
        ' A missing key gives "" from GetValue but Nothing from GetObject.
        Assert.Equal("", cv.GetItemVal(5))
        Assert.Equal("", cv.GetItemKey(5))
        Assert.Equal("", cv.GetValue("Fehlt"))
        Assert.Equal("", cv.GetValue(Nothing))
        Assert.Null(cv.GetObject("Fehlt"))
        Assert.Equal("Text", cv.GetObject(1))
        Assert.Equal(1, cv.FindItembyKey("name"))
        Assert.Equal(0, cv.FindItembyKey("Fehlt"))
        ' GetKey returns the key whose value, as text, equals the argument.
        Assert.Equal("Anzahl", cv.GetKey("4"))
        Assert.Null(cv.GetVars(7))
        ' Deleting a missing key does nothing. After "Anzahl" is removed, the remaining entry
        ' moves to index 0.
        cv.Del("ANZAHL")
        cv.Del("Fehlt")
        Assert.Equal(1, cv.Countx)
        Assert.Equal("Name", cv.GetItemKey(0))
        cv.Clear()
        Assert.Equal(0, cv.Countx)

        Dim a As New CollectionVars("A"), b As New CollectionVars("B"), all As New Collection
        a.Put("1", "x") : a.Put(2, "y") : b.Put("z", "w")
        all.Add(a) : all.Add(b)
        ' GetGCLV writes one line per entry, as set name, key and value, in the order of the sets
        ' and of their entries.
        Assert.Equal("A: x = 1" & vbCrLf & "A: y = 2" & vbCrLf & "B: w = z" & vbCrLf, DaltetecHelper.GetGCLV(all))
    End Sub

    <Fact>
    Public Sub VariablesAndFormulas()
        ' ParseVar replaces the name without regard to case and writes the number with '.' as the
        ' decimal point.
        Assert.Equal("Wert 2.5 und 2.5;", DaltetecHelper.ParseVar("Wert $x und $X;", "$x", 2.5))
        Assert.Equal("ohne", DaltetecHelper.ParseVar("ohne", "$x", 1))

        ' Sets are applied in order, so a value holding a later set's name is replaced again.
        Dim first As New CollectionVars("Global"), second As New CollectionVars("Msg"), vars As New Collection
        first.Put("$B", "$A") : first.Put(3, "$N")
        second.Put(2.5, "$B")
        vars.Add(first) : vars.Add(second)
        ' The first set turns $A into $B and $N into 3. The second set then turns $B into 2.5.
        ' With Nothing as the set list, the text stays unchanged.
        Assert.Equal("select 2.5 * 3", DaltetecHelper.ParseVar("select $A * $N", vars))
        Assert.Equal("unchanged $A", DaltetecHelper.ParseVar("unchanged $A", Nothing))

        Dim err As String = ""
        ' ParseVarCalc first substitutes the variables and then runs the text as a function body,
        ' so 2.5 * 3 gives 7.5. err stays "" on success.
        Assert.Equal(7.5, DaltetecHelper.ParseVarCalc("Return $A * $N", vars, err))
        Assert.Equal("", err)
        Dim r As Object = DaltetecHelper.ParseVarCalc("Return ""K"" & $N", vars, err)
        Assert.Equal("K3", r)
        ' A comparison comes back as the text "True".
        Assert.Equal("True", DaltetecHelper.ParseVarCalc("Return $N > 2", vars, err))
        ' A compiler warning (not every path returns) does not stop the formula.
        Assert.Equal(1, DaltetecHelper.ParseVarCalc("If $N > 2 Then Return 1", vars, err))
        ' An undeclared name gives Nothing, and err carries the error code together with that
        ' name.
        Assert.Null(DaltetecHelper.ParseVarCalc("Return $A * Unbekannt", vars, err))
        Assert.Contains("BC30451", err)
        Assert.Contains("Unbekannt", err)

        Dim p As New DALTETECParser
        ' A successful evaluation leaves err "" and CompilerErrors Nothing.
        Assert.Equal(12, p.Eval("Return 3 * 4", err))
        Assert.Equal("", err)
        Assert.Null(p.CompilerErrors)
        ' One evaluation per instance: a second one gives Nothing and an error text.
        Assert.Null(p.Eval("Return 1", err))
        Assert.NotEqual("", err)
        p = New DALTETECParser
        Assert.Null(p.Eval("Return Foo * 4", err))
        ' For a formula that does not compile, err starts with "Line number " and CompilerErrors
        ' holds the errors, one in this case.
        Assert.StartsWith("Line number ", err)
        Assert.Contains("BC30451", err)
        Assert.Equal(1, p.CompilerErrors.Count)
        ' An exception inside the formula gives Nothing and the exception text.
        p = New DALTETECParser
        ' Integer division by the zero variable compiles and throws only when run, so it is
        ' reported through err.
        Assert.Null(p.Eval("Dim z As Integer = 0" & vbCrLf & "Return 1 \ z", err))
        Assert.NotEqual("", err)
    End Sub

    <Fact>
    Public Sub TextToFlagAndEnumAndFilePaths()
        ' StrToBoolean reads "0" and "FALSE" as False and "ja" as True. StrToBool takes "True" and
        ' "1" as True but reads "ja" as False.
        Assert.False(ValueConverter.StrToBoolean("0"))
        Assert.False(ValueConverter.StrToBoolean("FALSE"))
        Assert.True(ValueConverter.StrToBoolean("ja"))
        Assert.True(ValueConverter.StrToBool("True"))
        Assert.True(ValueConverter.StrToBool("1"))
        Assert.False(ValueConverter.StrToBool("ja"))
        Assert.Equal(1, ValueConverter.BooleanToInt(True))
        Assert.Equal(0, ValueConverter.BooleanToInt(False))
        ' StrToVarType ignores case: "Float" maps to vtNumeric, "TEXT" to vtBlob, and an unknown
        ' name to vtString. Unknown names also fall back for window style and position.
        Assert.Equal(VariType.vtInteger, ValueConverter.StrToVarType("int"))
        Assert.Equal(VariType.vtNumeric, ValueConverter.StrToVarType("Float"))
        Assert.Equal(VariType.vtBlob, ValueConverter.StrToVarType("TEXT"))
        Assert.Equal(VariType.vtString, ValueConverter.StrToVarType("xyz"))
        Assert.Equal(ProcessWindowStyle.Hidden, ValueConverter.StrToWindowStyle("hidden"))
        Assert.Equal(ProcessWindowStyle.Normal, ValueConverter.StrToWindowStyle("x"))
        Assert.Equal(IPPosition.ipRightL, ValueConverter.GetIPPositionFromString("ipRightL"))
        Assert.Equal(IPPosition.ipNone, ValueConverter.GetIPPositionFromString("links"))
        Assert.Equal("MTWARNUNG", ValueConverter.MsgTypetoStr(MsgType.mtWarning))
        Assert.Equal("MTINFO", ValueConverter.MsgTypetoStr(MsgType.mtInfo))
        Assert.Equal("MTERROR", ValueConverter.MsgTypetoStr(MsgType.mtError))
        ' Each CheckTyp, written and then lowered, reads back to itself, so StrToCheckType ignores
        ' case.
        For Each ct As CheckTyp In {CheckTyp.ctNone, CheckTyp.ctCheck, CheckTyp.ctStrong}
            Assert.Equal(ct, ValueConverter.StrToCheckType(ValueConverter.CheckTypeToStr(ct).ToLower))
        Next
        Assert.Equal(CheckTyp.ctNone, ValueConverter.StrToCheckType("x"))

        Dim root As String = IO.Path.Combine(IO.Path.GetTempPath(), "helpertests_B")
        ' A folder left from an earlier run is removed, so the first CreateDirectory really
        ' creates it. The second call returns True for an existing folder.
        If IO.Directory.Exists(root) Then IO.Directory.Delete(root, True)
        Dim folder As String = root & "/sub"
        Assert.True(ValueConverter.CreateDirectory(folder))
        Assert.True(IO.Directory.Exists(folder))
        Assert.True(ValueConverter.CreateDirectory(folder))
        Dim file As String = folder & "/a.txt"
        IO.File.WriteAllText(file, "x")
        Assert.True(ValueConverter.CheckFile(file))
        Assert.False(ValueConverter.CheckFile(folder & "/b.txt"))
        ' GetAbsolutePath gives a file's folder without a trailing slash. GetFileFromPath takes
        ' the part after the last '\' or '/', and a bare name gives "".
        Assert.Equal(folder, ValueConverter.GetAbsolutePath(file))
        Assert.Equal("b.txt", ValueConverter.GetFileFromPath("C:\Daten\b.txt"))
        Assert.Equal("", ValueConverter.GetFileFromPath("b.txt"))
        Assert.Equal("a.txt", ValueConverter.GetFileFromPath(file))
        ' ComparePath is True when the file lies directly in the given folder. For the parent
        ' folder it is False, and without the copy flag nothing is copied.
        Assert.True(ValueConverter.ComparePath(folder & "/", file))
        Assert.False(ValueConverter.ComparePath(root & "/", file))
        Assert.False(IO.File.Exists(root & "/a.txt"))
        ' With ACopyByFalse the file is copied into the other folder, and a copy there is replaced.
        Assert.False(ValueConverter.ComparePath(root & "/", file, True))
        IO.File.WriteAllText(file, "neu")
        Assert.False(ValueConverter.ComparePath(root & "/", file, True))
        Assert.Equal("neu", IO.File.ReadAllText(root & "/a.txt"))
        IO.Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub BreakMinutesOfADay()
        Dim day As New Date(2026, 3, 5)
        Dim p As New CLA_Pausen
        ' A new CLA_Pausen holds five empty break slots, numbered from 1.
        Assert.Equal(5, p.Count)
        Assert.Equal(0.0, p.GetPausenSpanAll())
        ' The arguments are number, id, start, end, minutes and auto. Break 1 has the same start
        ' and end but 30 minutes, so its end reads back as 12:30. Break 2 runs from 09:00 to 09:15
        ' and is marked automatic.
        p.SetPause(1, 7, day.AddHours(12), day.AddHours(12), 30, 0)
        p.SetPause(2, 8, day.AddHours(9), day.AddHours(9.25), 0, 1)
        Assert.Equal(30.0, p.GetPauseSpan(1))
        Assert.Equal(15.0, p.GetPauseSpan(2))
        Assert.Equal(0.0, p.GetPauseSpan(3))
        ' A number beyond the slots gives 0 for both span and id.
        Assert.Equal(0.0, p.GetPauseSpan(9))
        ' GetPausenSpan sums the breaks not marked automatic (30) and GetPausenAutoSpan the
        ' automatic ones (15). GetPausenSpanAll adds both (45).
        Assert.Equal(30.0, p.GetPausenSpan())
        Assert.Equal(15.0, p.GetPausenAutoSpan())
        Assert.Equal(45.0, p.GetPausenSpanAll())
        Assert.Equal(7, p.GetPaId(1))
        Assert.Equal(0, p.GetPaId(9))
        Dim anf As Date, ende As Date, auto As Boolean
        p.GetPause(1, anf, ende, auto)
        Assert.Equal(day.AddHours(12.5), ende)
        Assert.False(auto)

        ' Number 0 finds the break by its start (here 09:00) and keeps its stored minutes when 0 are given.
        p.SetPause(0, 9, day.AddHours(9), day.AddHours(9.5), 0, 0)
        ' The break at 09:00 in slot 2 now has id 9 and ends at 09:30. With auto 0 it counts as
        ' manual, giving 30 + 30 = 60.
        Assert.Equal(5, p.Count)
        Assert.Equal(9, p.GetPaId(2))
        Assert.Equal(60.0, p.GetPausenSpan())
        ' No break starts at 15:00, so number 0 adds a sixth slot. Slot 2 is no longer automatic,
        ' so the automatic sum is just these 6 minutes.
        p.SetPause(0, 10, day.AddHours(15), day.AddHours(15).AddMinutes(6), 0, 1)
        Assert.Equal(6, p.Count)
        Assert.Equal(6.0, p.GetPausenAutoSpan())
        p.Clear()
        Assert.Equal(5, p.Count)
        Assert.Equal(0.0, p.GetPausenSpanAll())
    End Sub

    <Fact>
    Public Sub WeekModelAndShiftTimes()
        Dim zm As New CLA_Zeitmodell
        ' Before any SetZM, a day's start time reads "0".
        Assert.Equal("0", zm.GetZeitAnf(1))
        ' The arguments are day, model name, booking type, start, end and target minutes. Day 7
        ' runs over midnight.
        zm.SetZM(1, "ZM1", "K", "06:00", "14:00", 480)
        zm.SetZM(7, "ZM7", "N", "22:00", "06:00", 450)
        ' SetPAID stores five break ids for a day, read back by position 0 to 4. A day without
        ' them gives 0.
        zm.SetPAID(2, 1, 2, 3, 4, 5)
        zm.SetPAID(7, 31, 32, 33, 34, 35)
        Assert.Equal("ZM1", zm.GetZM(1))
        Assert.Equal("N", zm.GetBuArt(7))
        Assert.Equal("22:00", zm.GetZeitAnf(7))
        Assert.Equal("06:00", zm.GetZeitEnd(7))
        Assert.Equal(450, zm.GetSollzeit(7))
        Assert.Equal(1, zm.GetPAID(2, 0))
        Assert.Equal(5, zm.GetPAID(2, 4))
        Assert.Equal(35, zm.GetPAID(7, 4))
        Assert.Equal(0, zm.GetPAID(1, 0))
        ' GetAll numbers the days from 0, so day 7 is "6 = ZM7". Each line ends with CR only, and
        ' days not set have an empty name.
        Assert.StartsWith("0 = ZM1" & ChrW(13) & "1 = " & ChrW(13), CStr(zm.GetAll()))
        Assert.Contains("6 = ZM7", CStr(zm.GetAll()))

        Dim day As New Date(2026, 3, 5)
        ' GetDateEnd moves the end to the next day when it is earlier than the start, so 22:00 to
        ' 06:00 ends the next morning. Equal start and end stay on the same day.
        Assert.Equal(day.AddHours(22), zm.GetDateAnfang(day, zm.GetZeitAnf(7)))
        Assert.Equal(day.AddDays(1).AddHours(6), zm.GetDateEnd(day, zm.GetZeitAnf(7), zm.GetZeitEnd(7)))
        Assert.Equal(day.AddHours(14), zm.GetDateEnd(day, zm.GetZeitAnf(1), zm.GetZeitEnd(1)))
        Assert.Equal(day.AddHours(6), zm.GetDateEnd(day, "06:00", "06:00"))
        zm.Clear()
        Assert.Equal("", zm.GetZM(1))
        Assert.Equal(0, zm.GetPAID(7, 4))
    End Sub

    <Fact>
    Public Sub SortByComparer()
        Dim l As New List(Of CLA_Sort)
        For Each v In {5, 1, 3, 1}
            l.Add(New CLA_Sort With {.Name = "n" & v, .Sort = v})
        Next
        ' The comparer orders numbers by value, so the two equal values end up side by side.
        l.Sort(New ComparerCLA_Sort)
        Assert.Equal({1, 1, 3, 5}, l.Select(Function(x) CInt(x.Sort)).ToArray())
        Dim t As New List(Of CLA_Sort) From {New CLA_Sort With {.Sort = "b"}, New CLA_Sort With {.Sort = "B"}, New CLA_Sort With {.Sort = "a"}}
        t.Sort(New ComparerCLA_Sort)
        ' Strings are compared by character code, so upper-case "B" comes before "a".
        Assert.Equal({"B", "a", "b"}, t.Select(Function(x) CStr(x.Sort)).ToArray())
    End Sub
End Class
