' Shared helpers for text substitution and expression evaluation, semicolon-separated lists, date
' formatting and parsing, calendar weeks and quarters, time rounding, holiday dates and
' fixed-width number formatting. Expression evaluation runs from ParseVarCalc through ParseVar
' over a Collection of CollectionVars, then ReadGCLV, then ParseVar for one variable, and finally
' hands the text to DALTETECParser. Most date helpers work through text. They get a format string
' from GetDatumFmt via GetDate, cut out year and month, rebuild a date string with SetDate in the
' current culture's day/month order, and let implicit conversion parse it back into a Date.
' Results therefore depend on the current thread culture and the SysVar separators. The
' custom-week functions chain GetDayFromKW_WD, GetWeekNumber with a start day, GetWeekStart and
' the culture-based GetWeekNumber. No state is kept between calls.
Imports System.Globalization
Imports System.Math

''' <summary>
''' Holds only Shared functions and no fields, so every call works solely from its arguments, the
''' current culture and SysVar.
''' </summary>
Public Class DaltetecHelper

#Region "Public Functions"

    ''' <summary>
    ''' Puts the language code before the id with one space, e.g. ("12", "DE") gives "DE 12".
    ''' </summary>
    Public Shared Function GetLangById(AsID As String, AsLangKz As String) As String

        Return AsLangKz & " " & AsID
    End Function

    ''' <summary>
    ''' Appends ASign until the length is strictly greater than ALength, so the result can pass
    ''' ALength: "ab", "*", 4 gives "ab***" (5 chars). ASrc is ByRef, so the caller's variable is
    ''' extended too. If ALength is not larger than the current length, the input is returned
    ''' unchanged.
    ''' </summary>
    Public Shared Function StrExpand(ByRef ASrc As String,
                                     ByRef ASign As String,
                                     ALength As Integer) As String

        Dim lenSrc As Integer

        lenSrc = ASrc.Length
        If ALength > lenSrc Then
            Do Until ASrc.Length > ALength
                ASrc = ASrc & ASign
            Loop
        End If

        Return ASrc
    End Function

    ''' <summary>
    ''' Substitutes the variables, then evaluates the expression with DALTETECParser. Returns Nothing
    ''' on compiler errors or on an exception; exception text goes to AErrors.
    ''' </summary>
    Public Shared Function ParseVarCalc(ASource As String,
                                        ByRef AGCL_Vars As Collection,
                                        ByRef AErrors As String) As Object

        ' A new parser is created for every call and closed on both exit paths below.
        Dim Parser As DALTETECParser = New DALTETECParser
        Dim Expression As String
        Dim result As Object = Nothing
        Dim rtype As String

        'parsen
        Expression = ParseVar(ASource, AGCL_Vars)

        ' By this point every variable name in ASource has already been replaced textually. Eval
        ' writes its own error text into AErrors.
        Try
            result = Parser.Eval(Expression, AErrors)

            ' Any compiler error returns Nothing. The caller then relies on the text Eval put into
            ' AErrors.
            If Parser.CompilerErrors IsNot Nothing Then
                If Parser.CompilerErrors.Count <> 0 Then
                    Parser.Close()
                    Parser = Nothing
                    Return Nothing
                End If
            End If

            ' String, Int32, Int64 and Double results keep their type. Every other type becomes
            ' its string form, e.g. a Decimal is formatted by the current culture. If that
            ' conversion throws, the raw object is returned.
            If result IsNot Nothing Then
                rtype = result.GetType.ToString
                Select Case rtype.ToUpper
                    Case "SYSTEM.STRING"
                        result = Convert.ToString(result)
                    Case "SYSTEM.INT32"
                        result = Convert.ToInt32(result)
                    Case "SYSTEM.INT64"
                        result = Convert.ToInt64(result)
                    Case "SYSTEM.DOUBLE"
                        result = Convert.ToDouble(result)
                    Case Else
                        Try
                            result = Convert.ToString(result)
                        Catch ex As Exception
                        End Try
                End Select
            End If
        Catch ex As Exception
            ' Exception messages are appended after a vbCr to any earlier error text. AErrors has
            ' to be a non-Nothing string here, because its Length is read.
            If AErrors.Length > 0 Then
                AErrors = AErrors & vbCr & String.Format("{0}", ex.Message)
            Else
                AErrors = String.Format("{0}", ex.Message)
            End If
        End Try

        ' If Eval threw, result is still Nothing at this point, so the caller gets Nothing plus
        ' the message in AErrors.
        Parser.Close()
        Parser = Nothing
        Return result
    End Function

    ''' <summary>
    ''' Applies each CollectionVars in the 1-based VB Collection in order. A later set sees text
    ''' already changed by earlier sets, so order matters when one value contains another variable's
    ''' name. A Nothing collection returns ASource unchanged.
    ''' </summary>
    Public Shared Function ParseVar(ASource As String,
                                    ByRef AGCL_Vars As Collection) As String

        Dim ix As Integer
        Dim colVars As CollectionVars

        If AGCL_Vars IsNot Nothing Then
            For ix = 1 To AGCL_Vars.Count
                colVars = AGCL_Vars(ix)
                ASource = ReadGCLV(ASource, colVars)
            Next
        End If

        Return ASource
    End Function

    ''' <summary>
    ''' Parse ASource for variables in AGCLV and replace them with corresponding values.
    ''' </summary>
    ''' <param name="ASource">String to parse.</param>
    ''' <param name="AGCLV">Collection with variables.</param>
    Private Shared Function ReadGCLV(ASource As String,
                                     ByRef AGCLV As CollectionVars) As String

        Dim ix As Integer

        ' CollectionVars is read here with 0-based indexes (0 to Countx - 1), unlike the 1-based
        ' outer Collection.
        For ix = 0 To AGCLV.Countx - 1
            ASource = ParseVar(ASource, AGCLV.GetItemKey(ix), AGCLV.GetItemVal(ix))
        Next

        Return ASource
    End Function

    ''' <summary>
    ''' Replaces every occurrence of AVariable case-insensitively, working left to right. Searching
    ''' resumes in the text after each match, so an inserted value is never searched again. Example:
    ''' "a+A*2" with "a" = 5 gives "5+5*2".
    ''' </summary>
    Public Shared Function ParseVar(byval ASrc As String,
                                    Byref AVariable As String,
                                    byVal AValue As Object) As String

        Dim strErg As String = ""
        Dim posSearch As integer
        Dim type As String

        ' CompareMethod.Text makes the match ignore case, so "x" also replaces "X".
        posSearch = InStr(ASrc, AVariable, CompareMethod.Text)

        Do While posSearch > 0
            strErg = strErg & Mid(ASrc, 1,  posSearch - 1)
            ASrc = Mid(ASrc, posSearch + AVariable.Length)

            ' AValue must not be Nothing, since GetType is called on it. Numeric values have any
            ' comma swapped for a dot, so a Double shown as "3,5" by the current culture is
            ' inserted as "3.5" for the expression parser.
            type = AValue.GetType.ToString
            Select Case type.ToUpper
                Case "SYSTEM.INT32", "SYSTEM.INT64", "SYSTEM.DOUBLE", "SYSTEM.DECIMAL"
                    AValue = Replace(AValue.ToString, ",", ".")
            End Select

            Try
                ' With late binding, + joins strings. The Catch falls back to ToString for values
                ' where + fails.
                strErg = strErg + AValue
            Catch ex As Exception
                strErg = strErg & AValue.ToString
            End Try

            posSearch = InStr(ASrc, AVariable, CompareMethod.Text)
        Loop

        ' The rest after the last match is appended unchanged.
        strErg = strErg & ASrc

        Return strErg
    End Function

    ''' <summary>
    ''' Builds a readable dump with one "Name: key = value" line per entry across all sets. It uses
    ''' late-bound access to Name, countx, GetItemKey and GetItemVal.
    ''' </summary>
    Public Shared Function GetGCLV(ByRef AGCLV As Collection) As String
        Dim strErg As String = ""
        Dim ix As Integer
        Dim ix_nxt As Integer

        For ix = 1 To AGCLV.Count
            For ix_nxt = 0 To AGCLV(ix).countx - 1
                strErg = strErg & AGCLV(ix).Name & ": " &
                                    AGCLV(ix).GetItemKey(ix_nxt) &
                                    " = " &
                                    AGCLV(ix).GetItemVal(ix_nxt) &
                                    vbCrLf
            Next
        Next

        Return strErg
    End Function

    ''' <summary>
    ''' Splits at each exact (binary-compare) occurrence of ASep and always returns at least one
    ''' item. "a;b;" gives "a", "b", "", and an empty string gives one empty item. Quotes have no
    ''' special meaning. ATrim trims every item, including the last.
    ''' </summary>
    Public Shared Function CsvToList(ASrc As String,
                                     Optional ASep As String = ";",
                                     Optional ATrim As Boolean = False) As Collection

        Dim prevPos As Integer
        Dim Wert As String
        Dim colItem As Collection

        colItem = New Collection
        prevPos = InStr(ASrc, ASep, CompareMethod.Binary)

        Do While prevPos > 0
            ' Takes the text before the separator, then cuts the separator away from ASrc below.
            Wert = Mid(ASrc, 1, prevPos - 1)

            If ATrim Then
                Wert = Trim(Wert)
            End If

            colItem.Add(Wert)
            ASrc = Mid(ASrc, prevPos + ASep.Length)
            prevPos = InStr(ASrc, ASep, CompareMethod.Binary)
        Loop

        If ATrim Then
            ASrc = Trim(ASrc)
        End If

        colItem.Add(ASrc)

        Return colItem
    End Function

    ''' <summary>
    ''' Writes a separator after every item, including the last, so ("a","b") gives "a;b;". Passing
    ''' that back to CsvToList adds an empty final item.
    ''' </summary>
    Public Shared Function ListToCsv(ASrc As Collection,
                                     Optional ASep As String = ";") As String

        Dim ix As Integer
        Dim sErg As String = ""

        For ix = 1 To ASrc.Count
            sErg = sErg & ASrc.Item(ix) & ASep
        Next

        Return sErg
    End Function

    ''' <summary>
    ''' AItem is 1-based. Values above the item count give "", but AItem must be at least 1 for
    ''' Collection.Item.
    ''' </summary>
    Public Shared Function CsvItem(ASrc As String,
                                   AItem As Integer,
                                   Optional ASep As String = ";") As String

        Dim sErg As String = ""
        Dim col As Collection

        col = CsvToList(ASrc, ASep)
        If AItem <= col.Count Then
            sErg = col.Item(AItem)
        End If

        Return sErg
    End Function

    ''' <summary>
    ''' Treats ADate as valid only when formatting it with AFmt reproduces exactly the same text.
    ''' </summary>
    Public Shared Function CheckDatumFmt(ADate As String,
                                         AFmt As String) As Boolean
        '"dd.MM.yy"
        Dim lRet As Boolean = True
        Dim ptestValue As String

        ptestValue = Format(ADate, AFmt)
        If ADate = ptestValue Then
            lRet = True
        Else
            lRet = False
        End If

        Return lRet
    End Function

    ''' <summary>
    ''' Adb forces "." as the date separator before the format is built. DBNull gives "", and an
    ''' AType unknown to GetDatumFmt also gives "" because the format string is empty. Example:
    ''' AType 12 maps to "yyyy", so a date in 2024 gives "2024".
    ''' </summary>
    Public Shared Function GetDate(AType As Integer,
                                   ADate As Object,
                                   ADateSep As String,
                                   ATimeSep As String,
                                   Optional Adb As Boolean = False) As String

        Dim sErg As String = ""
        Dim fmt As String

        If Adb Then
            ADateSep = "."
        End If

        If ADate Is DBNull.Value Then
            Return sErg
        End If

        fmt = GetDatumFmt(AType, ADateSep, ATimeSep, Adb)
        If fmt.Length > 0 Then
            sErg = Format(ADate, fmt)
        End If

        Return sErg
    End Function

    ''' <summary>
    ''' Reads fixed positions of AValue: day at 1-2, month at 4-5, year at 7-10. The separators and
    ''' any time part are ignored, e.g. "05.03.2024 10:00" uses "05", "03" and "2024". The parts are
    ''' then rebuilt in culture order and parsed by CType with the current culture.
    ''' </summary>
    Public Shared Function ConvertDate(ByVal AValue As String) As Date
        Dim sDatum As String
        sDatum = SetDate(Mid(AValue, 1, 2),
                         Mid(AValue, 4, 2),
                         Mid(AValue, 7, 4),
                         SysVar.G_SepDate,
                         SysVar.G_SepTime,
                         False)
        Return CType(sDatum, Date)
    End Function

    ''' <summary>
    ''' Chooses the field order from the first two characters of the culture's ShortDatePattern.
    ''' "dd" or "d" plus separator puts the day first; "MM" or "M" plus separator puts the month
    ''' first; anything else (e.g. "yy") puts the day first. Example: a pattern "M/d/yyyy" starts
    ''' with "M/", so SetDate("05","03","2024","/",...) gives "03/05/2024". The culture separator is
    ''' used only to recognise the pattern; the output uses ADateSep.
    ''' </summary>
    Public Shared Function SetDate(ATag As String,
                                   AMonat As String,
                                   AJahr As String,
                                   ADateSep As String,
                                   ATimeSep As String,
                                   ADB As Boolean) As String

        Dim cult As System.Globalization.DateTimeFormatInfo
        Dim sErg As String = ""
        Dim sDateSep As String
        Dim ZeichenTag As String

        cult = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat
        sDateSep = cult.DateSeparator

        ZeichenTag = Mid(cult.ShortDatePattern, 1, 2)
        ' With ADB the pattern check is bypassed, giving day first with "." as separator.
        If ADB Then
            ZeichenTag = ""
            ADateSep = "."
        End If

        Select Case ZeichenTag
            Case "dd", "d" & sDateSep
                sErg = ATag & ADateSep & AMonat & ADateSep & AJahr
            Case "MM", "M" & sDateSep
                sErg = AMonat & ADateSep & ATag & ADateSep & AJahr
            Case Else
                sErg = ATag & ADateSep & AMonat & ADateSep & AJahr
        End Select

        Return sErg
    End Function

    ''' <summary>
    ''' Maps a numeric code to a .NET custom date format. Codes 0-2 and 21 are year-first layouts
    ''' built from the given separators. Codes 3-6 and 20 use the culture patterns unless Adb, which
    ''' forces day-first "dd", "MM", "yyyy". Codes not listed return "". In custom formats "/" and
    ''' ":" stand for the culture's separators, while other separator characters are copied
    ''' literally.
    ''' </summary>
    Public Shared Function GetDatumFmt(AType As Integer,
                                       ADateSep As String,
                                       ATimeSep As String,
                                       Optional Adb As Boolean = False) As String

        Dim cult As System.Globalization.DateTimeFormatInfo
        Dim sErg As String = ""
        Dim sDateSep As String

        cult = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat

        '08.12.2006
        'yyyy.MM.dd HH:mm:ss
        'dd.MM.yyyy HH:mm:ss
        'dd.MM.yy HH:mm
        sDateSep = ADateSep

        Select Case AType
            Case 0
                sErg = "yyyy" & ADateSep & "MM" & ADateSep & "dd" & " " &
                         "HH" & ATimeSep & "mm" & ATimeSep & "ss"
            Case 1
                sErg = "yyyy" & ADateSep & "MM" & ADateSep & "dd" & " " &
                         "HH" & ATimeSep & "mm"
            Case 2
                sErg = "yyyy" & ADateSep & "MM" & ADateSep & "dd"
            Case 3
                sErg = cult.ShortDatePattern & " " & cult.LongTimePattern
                If Adb Then
                    sErg = "dd" & sDateSep & "MM" & sDateSep & "yyyy" & " " &
                            "HH" & ATimeSep & "mm" & ATimeSep & "ss"
                End If
            Case 4
                sErg = cult.ShortDatePattern & " " & cult.ShortTimePattern
                If Adb Then
                    sErg = "dd" & sDateSep & "MM" & sDateSep & "yyyy" & " " &
                            "HH" & ATimeSep & "mm"
                End If
            Case 5
                sErg = cult.ShortDatePattern
                If Adb Then
                    sErg = "dd" & sDateSep & "MM" & sDateSep & "yyyy"
                End If
            Case 6
                sErg = cult.ShortTimePattern
                If Adb Then
                    sErg = "HH" & ATimeSep & "mm"
                End If
            Case 7
                sErg = "HHmmss"
            Case 11
                sErg = "dd MMMM, yyyy"
            Case 12
                sErg = "yyyy"
            Case 13
                sErg = "MM"
            Case 14
                sErg = "MM" & ADateSep & "yyyy"
            Case 15
                sErg = "yyyyMM"
            Case 16
                sErg = "HH" & ATimeSep & "mm" & ATimeSep & "ss"
            Case 17
                sErg = "dd"
            Case 18
                sErg = "yyyyMMdd"
            Case 19
                sErg = "yyMMdd"
            Case 20
                ' Appends milliseconds after the culture's long time pattern, joined with
                ' ATimeSep.
                sErg = cult.ShortDatePattern & " " & cult.LongTimePattern & ATimeSep & "fff"
                If Adb Then
                    sErg = "dd" & sDateSep & "MM" & sDateSep & "yyyy" & " " &
                            "HH" & ATimeSep & "mm" & ATimeSep & "ss" & ATimeSep & "fff"
                End If
            Case 21
                sErg = "yyyy" & ADateSep & "MM" & ADateSep & "dd" & " " &
                         "HH" & ATimeSep & "mm" & ATimeSep & "ss" & ATimeSep & "fff"
        End Select

        Return sErg
    End Function

    ''' <summary>
    ''' Returns the month number 1-12 of ADay.
    ''' </summary>
    Public Shared Function GetMonth(ADay As Date) As Integer
        GetMonth = DateAndTime.Month(ADay)
    End Function

    ''' <summary>
    ''' Function to get the date of the first day in any month through input date.
    ''' As month you can pass negativ and positive values.
    ''' Withoud month you will get the first day in this month and year.
    ''' </summary>
    ''' <param name="ADay">Date to calculed</param>
    ''' <param name="AMonth">Monat to add to month of date</param>
    ''' <returns>Date</returns>
    Public Shared Function GetDate_FirstDay(ADay As Date,
                                            AMonth As Integer) As Date

        Dim sDt1 As String
        Dim sYear As String
        Dim sMonth As String

        GetDate_FirstDay = ADay.AddMonths(AMonth)

        sYear = GetDate(12, GetDate_FirstDay, SysVar.G_SepDate, SysVar.G_SepTime)
        sMonth = GetDate(13, GetDate_FirstDay, SysVar.G_SepDate, SysVar.G_SepTime)
        sDt1 = SetDate("01", sMonth, sYear, SysVar.G_SepDate, SysVar.G_SepTime, False)

        GetDate_FirstDay = sDt1
    End Function

    ''' <summary>
    ''' Function get the date of the first day in the month of pass date
    ''' </summary>
    ''' <param name="ADay">Date</param>
    Public Shared Function GetDate_FirstDayInMonth(ADay As Date) As Date
        Dim sDt1 As String
        Dim sYear As String
        Dim sMonth As String

        sYear = GetDate(12, ADay, SysVar.G_SepDate, SysVar.G_SepTime)
        sMonth = GetDate(13, ADay, SysVar.G_SepDate, SysVar.G_SepTime)

        sDt1 = SetDate("01", sMonth, sYear, SysVar.G_SepDate, SysVar.G_SepTime, False)
        GetDate_FirstDayInMonth = sDt1
    End Function

    ''' <summary>
    ''' Uses the month's day count as the day, e.g. "29" for February in a leap year, and rebuilds
    ''' the date in culture order.
    ''' </summary>
    Public Shared Function GetDate_LastDayInMonth(ADay As Date) As Date
        Dim sLastDay As String
        Dim sDt1 As String
        Dim sYear As String
        Dim sMonth As String

        sYear = GetDate(12, ADay, SysVar.G_SepDate, SysVar.G_SepTime)
        sMonth = GetDate(13, ADay, SysVar.G_SepDate, SysVar.G_SepTime)
        sLastDay = GetDayInMonth(ADay)
        sDt1 = SetDate(sLastDay.ToString, sMonth, sYear, SysVar.G_SepDate, SysVar.G_SepTime, False)

        GetDate_LastDayInMonth = sDt1
    End Function

    ''' <summary>
    ''' The month name comes from the current culture.
    ''' </summary>
    Public Shared Function GetMonthname(ADay As Date) As String
        GetMonthname = DateAndTime.MonthName(DateAndTime.Month(ADay))
    End Function

    ''' <summary>
    ''' Liefert bei übergabe eines Datums die
    ''' Anzahl der Tage des Monatasteht mit
    ''' Februar = 29 Tage bei Schaltjahr
    ''' </summary>
    ''' <param name="ADay">Datum</param>
    ''' <returns>string</returns>
    Public Shared Function GetDayInMonth(ADay As Date) As String

        Dim sIntDayInMonth As String
        Dim iNrday As Integer
        Dim sMonat As String
        Dim sJahr As String

        sJahr = GetDate(12, ADay, SysVar.G_SepDate, SysVar.G_SepTime)
        sMonat = GetDate(13, ADay, SysVar.G_SepDate, SysVar.G_SepTime)

        iNrday = Date.DaysInMonth(CInt(sJahr), CInt(sMonat))
        sIntDayInMonth = iNrday

        GetDayInMonth = sIntDayInMonth
    End Function

    ''' <summary>
    ''' Finds the first Monday (GetWeekDay = 1) among the first seven days of January, then moves
    ''' forward AKW - 1 weeks. Only one of seven consecutive days is a Monday, so Start is set once.
    ''' The date text "01.01." plus the year is parsed by the current culture. Example: if the first
    ''' Monday falls on day 6, AKW 2 lands on day 13.
    ''' </summary>
    Public Shared Function GetDayFromKW(AKW As Integer,
                                        AYear As Integer) As Date

        Dim iLoop As Integer
        Dim Start As Date = Nothing
        Dim StartDate As Date
        Try
            StartDate = CDate("01.01." & AYear.ToString)
            For iLoop = 0 To 6
                If GetWeekDay(StartDate.AddDays(iLoop)) = 1 Then
                    Start = StartDate.AddDays((iLoop + (AKW * 7) - 7))
                    ' Start is already a Monday here, so Weekday with Monday first returns 1 and
                    ' the shift is zero.
                    Start = Start.AddDays(-(Weekday(Start, FirstDayOfWeek.Monday) - 1))
                End If
            Next
        Catch ex As Exception
            ' On a parse error the message is shown and Start stays the default Date.
            MsgBox(ex.Message)
        End Try

        GetDayFromKW = Start
    End Function

    ''' <summary>
    ''' Liefert den ersten Tag der übergabeWoche anhand des ersten Wochentags
    ''' </summary>
    ''' <param name="AKW">Kalenderwoche zum ermitteln</param>
    ''' <param name="AYear">Jahr der Kalenderwoche</param>
    ''' <param name="AStartWD">Wochentagnummer als Wochenstart</param>
    Public Shared Function GetDayFromKW_WD(AKW As Integer,
                                           AYear As Integer,
                                           AStartWD As Integer) As Date

        ' Arguments outside week 1-54 or year 1800-2100 jump to ExitFunc with Day still at the
        ' default Date. Otherwise, if no weekly sample matches, Day holds the last sampled date,
        ' 54 weeks after the start.
        Dim iStartMonth As Integer = 1
        'zum Anfang der Kalenderwoche
        Dim Day As Date
        Dim snKalenderTag As Integer
        Dim iKW As Integer
        Dim iYear As Integer
        Dim bGefunden As Boolean = False

        If Not IsNumeric(AKW) Then
            GoTo ExitFunc
        End If
        If Not IsNumeric(AYear) Then
            GoTo ExitFunc
        End If

        iKW = AKW
        iYear = AYear

        If iKW > 54 Or iKW < 1 Then
            GoTo ExitFunc
        End If
        If iYear < 1800 Or iYear > 2100 Then
            GoTo ExitFunc
        End If

        ' Weeks above 25 are searched from 1 June instead of 1 January, which shortens the weekly
        ' scan. The start day itself is tested first, then one day a week.
        If iKW > 25 Then
            iStartMonth = 6
        End If
        ' The SetDate string is assigned to a Date, so it is parsed by the current culture.
        Day = SetDate("01", iStartMonth.ToString, iYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, False)
        'Start

        For snKalenderTag = 0 To 54
            ' The first pass tests the start date itself; each later pass moves one week.
            If snKalenderTag > 0 Then Day = Day.AddDays(7)

            ' On a match the date moves forward by AStartWD / 2 with Math.Round's default to-even
            ' rounding. Start days 1, 3, 5 and 7 give shifts 0, 2, 2 and 4.
            If GetWeekNumber(Day, AStartWD) = iKW Then
                'Wenn die gefundene KW die übergabeKW ist
                'dann iKW raus
                Day = Day.AddDays(Round(AStartWD / 2, 0))
                bGefunden = True
                Exit For
            End If
        Next

ExitFunc:
        'wenn nicht gefunden oder falsches argument: Leer
        GetDayFromKW_WD = Day
    End Function

    ''' <summary>
    ''' Takes the culture week number and adds one when ADay is more than six days after the custom
    ''' week start from GetWeekStart. In that case ADay lies past the end of the week that starts
    ''' there.
    ''' </summary>
    Private Shared Function GetWeekNumber(ADay As Date,
                                          AStartWD As Integer) As Integer

        Dim iKW As Integer
        Dim dtFirst As Date
        Dim dtCheck As Date

        iKW = GetWeekNumber(ADay)
        dtFirst = GetWeekStart(ADay, AStartWD)
        dtCheck = dtFirst.AddDays(6)

        If dtCheck < ADay Then
            iKW += 1
        End If

        Return iKW
    End Function

    ''' <summary>
    ''' Walks back from ADay one day at a time, up to seven days, until the culture week number
    ''' changes. The day after that change is the culture week start, which is then moved to
    ''' AStartWeekDay. A default (Nothing) Date returns at once with the default Date.
    ''' </summary>
    Public Shared Function GetWeekStart(ADay As Date,
                                        AStartWeekDay As Integer) As Date

        Dim dtStart As Date = ADay
        Dim iKW As Integer
        Dim iWD As Integer
        Dim iLoop As Integer
        Dim dtTesttag As Date = ADay

        If ADay = Nothing Then Exit Function

        iKW = GetWeekNumber(ADay)
        iWD = GetWeekDay(ADay)
        'gefundenen tag vergleichen als KaleonderJahrGesamt

        For iLoop = 1 To 7
            dtTesttag = dtTesttag.AddDays(-1)
            If GetWeekNumber(dtTesttag) <> iKW Then
                dtStart = dtTesttag.AddDays(1)
                ' Start day 1 keeps the culture start. Days 2-4 move forward AStartWeekDay - 1
                ' days. Days 5-7 move back 7 - (AStartWeekDay - 1) days, e.g. 5 moves back 3 and 7
                ' moves back 1.
                If AStartWeekDay <> 1 Then
                    If AStartWeekDay > 4 Then
                        dtStart = dtStart.AddDays((7 - (AStartWeekDay - 1)) * -1)
                    Else
                        dtStart = dtStart.AddDays((AStartWeekDay - 1))
                    End If
                End If
                Exit For
            Else
                ' If no boundary was hit on this step and ADay itself is already the requested
                ' weekday, ADay is the start.
                If iWD = AStartWeekDay Then
                    dtStart = ADay
                    Exit For
                End If
            End If
        Next

        GetWeekStart = dtStart
    End Function

    ''' <summary>
    ''' Liefert den Wochentag zurück mit Montag als Tagesreihenfolge 1
    ''' </summary>
    ''' <param name="ADay">EIn Datum</param>
    ''' <returns>Integer</returns>
    Public Shared Function GetWeekDay(ADay As Date) As Integer
        ' VB Weekday counts Sunday as 1 by default. Subtracting 1 and mapping Sunday's 0 to 7
        ' gives Monday = 1 through Sunday = 7.
        Dim iWD As Integer
        iWD = Weekday(ADay) - 1
        If iWD < 1 Then iWD = 7
        GetWeekDay = iWD
    End Function

    Public Shared Function GetWeekDayName(ADay As Date) As String
        Dim iWD As Integer
        ' WeekdayName reads the index relative to the system's first day of week, so 1 names
        ' Monday only where the system week starts on Monday.
        iWD = Weekday(ADay) - 1
        If iWD < 1 Then iWD = 7
        GetWeekDayName = WeekdayName(iWD)
    End Function

    ''' <summary>
    ''' Uses GregorianCalendar.GetWeekOfYear with the current culture's week rule and first day.
    ''' Only the FirstFourDayWeek rule is post-processed; the other rules return the raw value.
    ''' </summary>
    Public Shared Function GetWeekNumber(ADay As Date) As Integer

        'Die Inhalte der Funktion habe ich hier aus dem O2000 Kalendar übernommen und
        'in dieses Function abgewandelt

        Dim iTage As Integer
        Dim sJahr As String
        Dim dtTest As System.DateTime

        Dim objCal As New Globalization.GregorianCalendar
        Dim objCalWeekRule As Globalization.CalendarWeekRule = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.CalendarWeekRule
        Dim FirstDayOfWeek As DayOfWeek = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
        Dim aktWoY As Integer  ' Aktuelle Kalenderwoche

        aktWoY = objCal.GetWeekOfYear(ADay, objCalWeekRule, FirstDayOfWeek)

        Select Case objCalWeekRule
            Case CalendarWeekRule.FirstDay

            Case CalendarWeekRule.FirstFourDayWeek
                ' GetWeekOfYear can report 53 for the last days of December. The check uses 31
                ' December of ADay's own year: Tuesday gives 2 Mod 7 = 2 and becomes week 1,
                ' Sunday gives 7 Mod 7 = 0 and also becomes 1, and Thursday gives 4 and stays 53.
                If aktWoY = 53 Then
                    sJahr = GetDate(12, ADay, SysVar.G_SepDate, SysVar.G_SepTime)
                    dtTest = SetDate("31", "12", sJahr, SysVar.G_SepDate, SysVar.G_SepTime, False)
                    iTage = GetWeekDay(dtTest)
                    'Kalenderwoche 1 wenn 31.12 Sonntag, Montag, Dienstag oder Mittwoch ist
                    'sonst bleibts bei der 53. Kalender Woche
                    If (iTage Mod 7) <= 3 Then aktWoY = 1
                End If
            Case CalendarWeekRule.FirstFullWeek

        End Select

        GetWeekNumber = aktWoY
    End Function

    ''' <summary>
    ''' Returns year and week as one number yyyyww, e.g. week 5 of 2024 gives 202405. The year
    ''' follows the week the day belongs to, not its calendar year.
    ''' </summary>
    Public Shared Function GetWeekNumberYear(ADay As Date) As Integer
        Dim iTage As Integer
        Dim iM As Integer
        Dim sJahrgesamt As String
        Dim dtTest As DateTime
        Dim sm As String = ""

        Dim objCal As New Globalization.GregorianCalendar
        Dim objCalWeekRule As Globalization.CalendarWeekRule = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.CalendarWeekRule
        Dim FirstDayOfWeek As DayOfWeek = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
        Dim aktWoY As Integer  ' Aktuelle Kalenderwoche

        aktWoY = objCal.GetWeekOfYear(ADay, objCalWeekRule, FirstDayOfWeek)
        sJahrgesamt = GetDate(12, ADay, SysVar.G_SepDate, SysVar.G_SepTime)
        ' The month text from format code 13 is converted implicitly to an Integer.
        iM = GetDate(13, ADay, SysVar.G_SepDate, SysVar.G_SepTime)
        Select Case objCalWeekRule
            Case CalendarWeekRule.FirstDay
            Case CalendarWeekRule.FirstFourDayWeek
                If aktWoY = 53 Then
                    'Kalenderwoche 1 wenn 31.12 Sonntag, Montag, Dienstag oder Mittwoch ist
                    'sonst bleibts bei der 53. Kalender Woche
                    dtTest = SetDate("31", "12", sJahrgesamt, SysVar.G_SepDate, SysVar.G_SepTime, False)
                    iTage = GetWeekDay(dtTest)
                    If (iTage Mod 7) <= 3 Then
                        aktWoY = 1
                        ' A string plus an Integer is added numerically, so "2024" + 1 gives 2025,
                        ' matching the late-December days that are moved to week 1.
                        sJahrgesamt = (sJahrgesamt + 1).ToString
                    End If
                End If
            Case CalendarWeekRule.FirstFullWeek
        End Select

        ' A January day still in week 52 or 53 belongs to the previous year's week, e.g. year 2021
        ' week 53 becomes 202053.
        If aktWoY > 51 And iM = 1 Then
            sJahrgesamt = ((CInt(sJahrgesamt)) - 1).ToString
        End If
        If aktWoY < 10 Then
            aktWoY = CInt(sJahrgesamt & "0" & aktWoY.ToString)
        Else
            aktWoY = CInt(sJahrgesamt & aktWoY.ToString)
        End If
        GetWeekNumberYear = aktWoY
    End Function

    ''' <summary>
    ''' Joins the year and quarter digits: month 11 gives Ceiling(11/3) = 4, so a date in 2024 gives
    ''' 20244.
    ''' </summary>
    Public Shared Function GetQuartalNumber(ADay As Date) As Integer

        Dim iQuartal As Integer

        iQuartal = ADay.Month
        iQuartal = CInt(Ceiling(iQuartal / 3))

        GetQuartalNumber = CInt(ADay.Year.ToString & iQuartal.ToString)
    End Function

    ''' <summary>
    ''' Starts at the first month of the quarter (quarter 3 gives month 7) and moves AStep quarters;
    ''' negative steps go back. The month therefore stays 1, 4, 7 or 10, and month / 3 + 0.5 rounded
    ''' away from zero maps these to 1-4 (10 gives 3.83 and then 4). Example: (2024, 4, 1) reaches
    ''' January 2025 and returns 20251.
    ''' </summary>
    Public Shared Function GetQuartal_Date(AYear As Integer,
                                           AQuartal As Integer,
                                           AStep As Integer) As Integer

        Dim iQuartal As Double
        Dim dtQuartal As Date
        Dim rnd As MidpointRounding = MidpointRounding.AwayFromZero
        Dim m As Integer

        m = (AQuartal - 1) * 3 + 1
        dtQuartal = DateSerial(AYear, m, 1)
        dtQuartal = dtQuartal.AddMonths(AStep * 3)
        iQuartal = dtQuartal.Month
        iQuartal = iQuartal / 3 + 0.5
        iQuartal = Round(iQuartal, rnd)
        GetQuartal_Date = CInt(dtQuartal.Year.ToString & iQuartal.ToString)

    End Function

    Public Shared Function GetQuartal_Date(ADate As Date,
                                           AStep As Integer) As Integer

        Dim iQuartal As Double
        Dim dtQuartal As Date
        Dim rnd As MidpointRounding = MidpointRounding.AwayFromZero
        Dim iM As Integer
        Dim iYear As Integer
        Dim sL As String

        ' Splits the yyyyq number by position, which assumes a four-digit year. iQuartal then
        ' holds the quarter's first month before it is reused for the result quarter.
        sL = GetQuartalNumber(ADate).ToString
        iYear = CInt(Mid(sL, 1, 4))
        iM = CInt(Mid(sL, 5, 1))
        iQuartal = (iM - 1) * 3 + 1
        dtQuartal = DateSerial(iYear, iQuartal, 1)
        dtQuartal = dtQuartal.AddMonths(AStep * 3)
        iQuartal = dtQuartal.Month
        iQuartal = iQuartal / 3 + 0.5
        iQuartal = Round(iQuartal, rnd)
        GetQuartal_Date = CInt(dtQuartal.Year.ToString & iQuartal.ToString)

    End Function

    ''' <summary>
    ''' AValue is ByRef, so the caller's value is replaced by its trimmed string form before
    ''' IsNumeric is applied.
    ''' </summary>
    Public Shared Function CheckNumericValid(ByRef AValue As Object) As Boolean
        AValue = Trim(AValue)
        CheckNumericValid = IsNumeric(AValue)
    End Function

    ''' <summary>
    ''' Empty or whitespace-only input counts as valid. Otherwise the result is IsDate under the
    ''' current culture, and On Error Resume Next keeps any error from leaving the function.
    ''' </summary>
    Public Shared Function CheckDateValid(AValue As String,
                                          Optional ByRef ADate As Date = Nothing) As Boolean
        CheckDateValid = True

        On Error Resume Next
        If Trim(AValue).Length = 0 Then
            Exit Function
        End If

        CheckDateValid = IsDate(AValue)
    End Function

    ''' <summary>
    ''' Returns "" when valid, otherwise a German message. When a mask is given, the length must
    ''' match it exactly. The time is read as two-digit groups every three characters, assuming one
    ''' separator between groups: "12:30:45" checks 12, 30 and 45, and each must lie between 0 and
    ''' 60.
    ''' </summary>
    Public Shared Function CheckTimeValid(ATime As String,
                                          ByRef AMask As String) As String

        Dim iWert As Integer
        Dim erg As String = ""

        If AMask.Length > 0 Then
            If ATime.Length <> AMask.Length Then
                erg = "Der Wert muß komplett ausgefüllt werden!"
                CheckTimeValid = erg
                Exit Function
            End If
        End If

        Do While ATime.Length > 1
            Try
                iWert = CInt(Mid(ATime, 1, 2))
            Catch ex As Exception
                erg = "Muss numerischer Wert sein"
            End Try
            If erg.Length = 0 Then
                If iWert < 0 Or iWert > 60 Then
                    erg = "Nicht im gültigen bereich"
                End If
            End If
            If erg.Length > 0 Then
                Exit Do
            End If
            If ATime.Length > 1 Then
                ' Drops the checked group and its separator, e.g. "12:30" leaves "30", and "30"
                ' then leaves "" and ends the loop. A single trailing character is never checked.
                ATime = Mid(ATime, 4, ATime.Length - 2)
            End If
        Loop

        CheckTimeValid = erg
    End Function

    ''' <summary>
    ''' Returns the difference from datets as minutes. 
    ''' ADateVon must be a valid date and time. ADateBis can only be a date value.
    ''' </summary>
    ''' <param name="ADateVon">from date</param>
    ''' <param name="ADateBis">to date</param>
    ''' <returns>Double minutes</returns>
    Public Shared Function GetTimediff(ByRef ADateVon As Date,
                                       ByRef ADateBis As Date,
                                       Optional AUnit As TimeUnit = TimeUnit.tuMinutes) As Double

        Dim erg As Double = 0
        Dim ts As TimeSpan

        ' ADateBis minus ADateVon, so the result is negative when ADateBis is earlier. Example:
        ' 08:00 to 09:30 gives 90 minutes. A unit not handled below returns 0.
        ts = ADateBis.Subtract(ADateVon)

        Select Case AUnit
            Case TimeUnit.tuMilliSeconds
                erg = ts.TotalMilliseconds
            Case TimeUnit.tuMinutes
                erg = ts.TotalMinutes
            Case TimeUnit.tuHours
                erg = ts.TotalHours
            Case TimeUnit.tuDays
                erg = ts.TotalDays
        End Select

        Return erg
    End Function

    ''' <summary>
    ''' Rounds the minutes of ADate up (AAuf) or down to a multiple of ARound and drops the seconds.
    ''' ARound 0 returns ADate unchanged. A time of exactly midnight returns only the date part.
    ''' </summary>
    Public Shared Function RoundDate(ByVal ADate As Date,
                                     ByRef ARound As Double,
                                     ByRef AAuf As Boolean) As Date

        Dim strwk As String
        Dim time, r As String
        Dim stmin, sthour, intsec, intwert, first, uebertrag As Integer
        ' Format code 3 uses the culture patterns, so the midnight test below expects the long
        ' time to end in "00:00:00".
        strwk = GetDate(3, ADate, SysVar.G_SepDate, ":")
        'Uhrzeit checken 00:00:00
        If ARound = 0 Then
            Return ADate
        End If
        r = Right(strwk, 8)
        If r = "00:00:00" Then
            Return DateValue(CStr(CDate(strwk)))
        End If

        ' A string form of fewer than 11 characters has no time part, and the date is returned as
        ' it is.
        If Len(CStr(ADate)) < 11 Then
            'nur ein Datum ohne Uhrzeit
            If AAuf Then
                Return ADate
            Else
                Return ADate
            End If
        End If
        ' These positions assume CStr(ADate) has the layout dd.MM.yyyy HH:mm:ss: the date is in
        ' chars 1-10, the hour at 12, the minute at 15 and the second at 18.
        strwk = Mid(ADate, 1, 10)
        sthour = CInt(Mid(ADate, 12, 2))
        stmin = CInt(Mid(ADate, 15, 2))
        intsec = CInt(Mid(ADate, 18, 2))
        ' Rounding up, traced: 10:17 with step 15 gives intwert 32, then Int(32/15) = 2, so 30 and
        ' the result 10:30. For 10:50, 50 + 15 > 60 sets a one-hour carry, and intwert 5 gives
        ' Int(5/15) = 0, so the result is 11:00.
        If AAuf Then
            If ((stmin + ARound) > 60) Then
                uebertrag = 1
            Else
                uebertrag = 0
            End If
            If (stmin Mod ARound = 0) And intsec = 0 Then
                intwert = 0
            Else
                If intsec = 0 And stmin Mod ARound = 0 Then
                    intwert = 0
                Else
                    If ((stmin + ARound) = 60) Then
                        uebertrag = 1
                        stmin = 0
                    Else
                        intwert = (stmin + ARound) Mod 60
                    End If
                End If
            End If
            If intwert <> ARound Then
                If intwert = 0 Then
                    intwert = stmin
                    first = Int(intwert / ARound)
                Else
                    first = Int(intwert / ARound)
                End If
            Else
                first = 1
            End If

            intwert = first * ARound
        Else
            'abrunden
            If stmin <> ARound Then
                If (stmin - ARound) < (ARound * -1) Then
                    uebertrag = -1
                Else
                    uebertrag = 0
                End If
                If (stmin Mod ARound) = 0 Then
                    intwert = 0
                Else
                    intwert = (stmin - ARound) Mod 60
                    If intwert < 0 Then intwert = 0
                End If

                If intwert <> ARound Then
                    If intwert = 0 Then
                        intwert = stmin
                        first = Int(intwert / ARound)
                    Else
                        first = Int(intwert / ARound) + 1
                    End If
                Else
                    'Ergebnis ist 0
                    first = 0
                End If
                intwert = first * ARound

            Else
                intwert = ARound
            End If
        End If

        'Zusammenbauen
        If intwert = 60 And sthour < 23 Then
            sthour = sthour + 1
            intwert = 0
        End If
        time = Right("0" & (sthour + uebertrag).ToString, 2) & ":" &
               Right("0" & intwert.ToString, 2)
        ' A result of 24:00 (e.g. 23:50 rounded up) moves to the next day at midnight. 00:00 gives
        ' the bare date when rounding down.
        If time = "24:00" Or time = "00:00" Then
            If AAuf Then
                Return CDate(DateAdd("d", 1, strwk))
            Else
                Return CDate(strwk).Date
            End If
        Else
            Return CDate(strwk.ToString & " " & Right("0" & (sthour + uebertrag).ToString, 2) & ":" &
                   Right("0" & intwert.ToString, 2) & ":00")
        End If

    End Function

    ''' <summary>
    ''' Scales by 10^ADigit, rounds half away from zero and scales back: 1.125 with 2 digits gives
    ''' 112.5, then 113, then 1.13, and -1.125 gives -1.13. quotient is an Integer, so ADigit must
    ''' be 9 or less.
    ''' </summary>
    Public Shared Function RoundKfm(AValue As Double,
                                    Optional ByRef ADigit As Integer = 2) As Double

        Dim quotient As Integer

        quotient = 10 ^ ADigit
        RoundKfm = Round(AValue * quotient, MidpointRounding.AwayFromZero) / quotient
    End Function

    'Ostern Berechnung (immer Sonntag)
    Public Shared Function GetDateOstern(AYear As Integer) As Date

        Dim SYC, NMAX, DMOND, NT, GB As Integer
        Dim K1 As Integer
        Dim WTAG, TAG As Integer
        Dim UHRS As Integer

        ' Integer steps that produce UHRS, the number of days after 1 March. For 2024 they give
        ' 30, i.e. 31 March.
        SYC = AYear \ 100
        NMAX = 15 + Int((3 * SYC + 3) / 4) - Int((8 * SYC + 13) / 25)
        K1 = 2 - Int((3 * SYC + 3) / 4)
        GB = AYear Mod 19
        DMOND = (19 * GB + NMAX) Mod 30
        NT = Int(DMOND / 29) + (Int(DMOND / 28) - Int(DMOND / 29)) * Int(GB / 11)
        WTAG = 21 + DMOND - NT
        TAG = 7 - (AYear + Int(AYear / 4) + K1) Mod 7
        UHRS = 7 - (WTAG - TAG) Mod 7
        UHRS = WTAG + UHRS - 1

        Dim stDatum As String

        ' SetDate puts day and month in the culture's order, so CDate reads 1 March.
        stDatum = SetDate("01", "03", AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, False)
        ' The date text is parsed and turned back into a string by the current culture before it
        ' is parsed again below.
        stDatum = CDate(stDatum)

        Dim d As Date = Nothing
        d = CDate(stDatum)
        Dim D2 As Double
        ' The day offset is added through the OLE Automation day count, where one unit is one day.
        D2 = d.ToOADate
        D2 = D2 + UHRS

        GetDateOstern = Date.FromOADate(D2)

    End Function

    ''' <summary>
    ''' Fills a CollectionVars with date strings under fixed keys. The movable entries are day
    ''' offsets from GetDateOstern, which is recomputed for each one; e.g. the -2 entry for 2024 is
    ''' 29 March. The fixed entries are built with SetDate. CStr formats every date with the current
    ''' culture.
    ''' </summary>
    Public Shared Function GetFeiertagex(ByRef AYear As Integer) As CollectionVars

        Dim c As CollectionVars = New CollectionVars("")

        c.Put("ROSENMONTAG", CStr(DateAdd(DateInterval.Day, -48, GetDateOstern(AYear))))
        c.Put("ASCHERMITTWOCH", CStr(DateAdd(DateInterval.Day, -46, GetDateOstern(AYear))))
        c.Put("KARFREITAG", CStr(DateAdd(DateInterval.Day, -2, GetDateOstern(AYear))))
        c.Put("OSTERSONNTAG", CStr(DateAdd(DateInterval.Day, 1, GetDateOstern(AYear))))
        c.Put("PFINGSTEN", CStr(DateAdd(DateInterval.Day, 50, GetDateOstern(AYear))))
        c.Put("CHRISTHIMMELFAHRT", CStr(DateAdd(DateInterval.Day, 39, GetDateOstern(AYear))))
        c.Put("FRONLEICHNAM", CStr(DateAdd(DateInterval.Day, 60, GetDateOstern(AYear))))
        c.Put("NEUJAHR", CStr(CDate(SetDate("01", "01", AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, False))))
        c.Put("HEDRKOE", CStr(CDate(SetDate("06", "01", AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, False))))
        c.Put("MAI", CStr(CDate(SetDate("01", "05", AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, False))))
        c.Put("MARIAHIM", CStr(CDate(SetDate("15", "08", AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, False))))
        c.Put("TAGDTEINHEIT", CStr(CDate(SetDate("03", "10", AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, False))))
        c.Put("REFTAG", CStr(CDate(SetDate("31", "10", AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, False))))
        c.Put("ALLERHEILIGEN", CStr(CDate(SetDate("01", "11", AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, False))))
        c.Put("WEIHN0", CStr(CDate(SetDate("24", "12", AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, False))))
        c.Put("WEIHN1", CStr(CDate(SetDate("25", "12", AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, False))))
        c.Put("WEIHN2", CStr(CDate(SetDate("26", "12", AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, False))))
        c.Put("SILVESTER", CStr(CDate(SetDate("31", "12", AYear.ToString, SysVar.G_SepDate, SysVar.G_SepTime, False))))

        GetFeiertagex = c
    End Function

    ''' <summary>
    ''' Cuts the line at the first exact occurrence of ASign and keeps text before it with trailing
    ''' spaces, e.g. "abc # note" gives "abc ". Without a match the line is unchanged.
    ''' </summary>
    Public Shared Function DeleteToSign(ALine As String,
                                        Optional ASign As String = "#") As String

        Dim iPos As Integer

        iPos = InStr(ALine, ASign, CompareMethod.Binary)
        If iPos > 0 Then
            ALine = Mid(ALine, 1, iPos - 1)
        End If

        DeleteToSign = ALine
    End Function

    'BEISPIEL: Format "&&&&&.&&&"
    Public Shared Function StrNumFmt(ByRef AValue As String,
                                     ByRef AFormat As String) As String

        Dim snZahl As String    'Zahl vor den Kommastellen
        Dim snStell As String   'Kommastellen
        Dim snCount As Integer  'Schleifenzähler
        Dim snOK As Integer     'In Ordnung Flag
        Dim snKomma As Integer  'Kommastellen
        Dim snBlank As Integer  'Anzahl der Leerstellen
        Dim snPos As Integer    'position des Kommas
        Dim snFmtLen As Integer 'länge des Formates
        Dim snStr0 As String    'anfang int Format
        Dim snStr1 As String
        Dim snStr As String     'Zahl vor den Kommastellen
        Dim frmVorz As String   'Vorzeichen
        Dim frmAuto As Boolean  'Format beginnt mit &
        Dim ret As String = "" 'Return Value

        StrNumFmt = ""

        ' Adds a leading "0" to a bare separator, then makes both "." and "," the SysVar
        ' separator.
        AValue = CorrectNumValue(AValue)

        AValue = Replace(AValue, ".", SysVar.G_SepNum)

        AValue = Replace(AValue, ",", SysVar.G_SepNum)

        If AFormat.Length = 0 Then
            StrNumFmt = AValue
            Exit Function
        End If

        ' The string is converted by the current culture, so the separator set above is read as a
        ' decimal point only when it matches the culture's.
        Dim dbl As Double = AValue

        'Finde die Zahl vor den Kommastellen
        snZahl = Format(dbl, "f20")
        frmVorz = ","
        snStr0 = ""
        snStell = ""
        snCount = 0

        Dim ix As Integer

        ' Drops leading "0" and "+" characters until another character appears, e.g. 12.5 gives
        ' "12.5000..." and 0.5 gives ".5000...".
        For ix = 0 To snZahl.Length - 1
            snStr = snZahl(ix)

            If snCount = 0 And (snStr = "0" Or snStr = "+") Then
                Continue For
            End If
            snStell = snStell & snZahl(ix)
            snCount = 1
        Next

        snZahl = snStell

        ' Finds the last "." or "," in the format. If none is found the loop ends at -1; that,
        ' like a separator at index 0, counts as no decimals.
        For ix = AFormat.Length - 1 To 0 Step -1
            If AFormat(ix) = "." Then Exit For
            If AFormat(ix) = "," Then Exit For
        Next

        ' For "&&&&&.&&&" the separator is at index 5, giving 3 decimals (snKomma) and 5 integer
        ' places (snPos).
        If ix > 0 Then
            frmVorz = AFormat(ix)
            snKomma = AFormat.Length - (ix + 1)
            snPos = ix
        Else
            frmVorz = ""
            snPos = AFormat.Length
        End If

        snFmtLen = AFormat.Length
        snStr1 = Mid(AFormat, 1, 1)
        If snFmtLen > 0 Then
            snStr0 = AFormat(0)
        End If

        If snStr0 = "&" Then frmAuto = True

        If frmAuto Then
            snOK = -1

            ' snOK becomes the position of the last separator in the digits, or their length when
            ' there is none, i.e. the count of integer characters.
            For ix = 0 To snZahl.Length - 1
                snStr = snZahl(ix)
                If snStr = "," Or snStr = "." Then
                    snOK = ix
                End If
            Next

            If snOK = -1 Then
                snOK = snZahl.Length
            End If
            If dbl < 0 Then
                ret = "-"
                ' For negative values the first character, the minus sign, is removed from the
                ' digits and written once at the front instead.
                snZahl = Mid(snZahl, 2, snZahl.Length - 1)
            End If

            ' Left-pads zeros to fill snPos integer places. With 12.5 and "&&&&&.&&&", snOK 2 and
            ' snPos 5 add "000", giving "00012.5000...".
            If snOK <= snPos Then
                For ix = 1 To snPos - snOK
                    ret = ret & "0"
                Next
                ret = ret & snZahl
            Else
                ret = snZahl
            End If
            ' Appends snKomma + 1 zeros so short fractions reach the width, then cuts to the
            ' format length, e.g. "00012.500". The separator is the one Format produced, not the
            ' one in the format string.
            For ix = 0 To snKomma
                ret = ret & "0"
            Next
            ret = Mid(ret, 1, AFormat.Length)
        Else
            ' Without a separator the value is rounded to an integer; otherwise "f" with snKomma
            ' decimals rounds to that many places.
            If frmVorz.Length = 0 Then
                ret = Format(dbl, "0")
            Else
                ret = Format(dbl, "f" & snKomma.ToString)
            End If
        End If

        ' Only non-"&" formats are padded, with leading spaces, e.g. 3.14159 with "####.##" gives
        ' "   3.14".
        If ret.Length < AFormat.Length Then
            If snStr0 <> "&" Then
                snBlank = AFormat.Length - ret.Length
                snZahl = ""
                For ix = 0 To snBlank - 1
                    snZahl = snZahl & " "
                Next
                ret = snZahl & ret
            End If
        End If

        ' RTrim removes only trailing spaces, so the left padding stays.
        ret = RTrim(ret)
        Return ret
    End Function

    'Helper
    Private Shared Function CorrectNumValue(ByVal AValue As String) As String

        Dim pkpos As Integer
        Dim erg As String
        Dim s1, s2 As String

        erg = AValue
        pkpos = InStr(AValue, ".", CompareMethod.Binary)
        If pkpos = 0 Then
            pkpos = InStr(AValue, ",", CompareMethod.Binary)
        End If

        If pkpos > 0 Then
            s1 = Trim(Mid(AValue, 1, pkpos - 1))
            ' s2 keeps the separator and everything after it.
            s2 = Trim(Mid(AValue, pkpos, AValue.Length - pkpos + 1))
            If s1.Length = 0 Then s1 = "0"
            erg = s1 & s2
        End If

        Return erg
    End Function

#End Region

End Class
