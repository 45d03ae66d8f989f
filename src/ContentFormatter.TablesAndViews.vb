' Builds the SQL text behind the admin table views and reads table structure from the connected
' SQL Server database. GetTVWSql maps a view name to a builder, and the builder returns a SELECT
' that the caller runs; GetTVWSql returns False for names it does not know. Every builder takes
' the company number from SystemConfig.G_Comp.Nr. Most builders limit the persons returned by the
' current user's assignment, which GetUserPersNrZuo or GetUserPersNr derive from
' SystemConfig.G_User. GetPrimaryKey, GetMaxValue, TableExists and TableList run their own queries
' through GetDataSql and read the first table of the result by name; GetPrimaryKey gets its table
' name from TableList.
Partial Public Class ContentFormatter


#Region " public Methods "


  '*****************************************************************************************
  '  Datum        : 12.10.06
  '  Letzte Aend. : 12.10.06
  '  Sprache      : VB.NET
  '
  '  Function     : GetPrimaryKey
  '                 ermitteln der Primärschlüsselspalten einer Tabelle
  '  Parameter.   : string ATable
  '                    Tabellenname
  '  Rückgabew.   : Collection
  '                    Schlüsselspalten
  '*****************************************************************************************
  Public Shared Function GetPrimaryKey(ByVal ATable As String, _
                                       ByVal AWithAI As Boolean) As Collection
    ' Returns the primary key column names of ATable, or of the table chosen from TableList in its
    ' place. The result is Nothing when the chosen name starts with QRY, when GetDataSql returns
    ' no dataset, or when the dataset has no table under that name. The result is an empty
    ' collection when the table has no primary key. The collection is 1-based, as VB Collection
    ' always is.
    Dim i As Integer
    Dim Key As Collection = Nothing
    Dim aLogtable As String = ATable
    Dim A As Object = Nothing
    Dim RetVal As DataSet = Nothing
    Dim t As DataTable = Nothing
    '---------------------------------------------------------------------------------------
    Dim tabcol As Collection
    Dim AstrSel As String
    ' TableList does a prefix LIKE search on ATable and drops QRY, PRT_ and the GetWhiteTables
    ' names. Names come back in ascending order, so the last match that passes both checks below
    ' replaces ATable.
    tabcol = TableList(False, ATable)
    For i = 1 To tabcol.Count
      If Mid(ATable, 1, 4).ToUpper = Mid(tabcol(i), 1, 4).ToUpper Then
        ' Names that contain _LOG are never picked, so a log table cannot take the place of its
        ' base table. If every match contains _LOG, aLogtable stays ATable.
        If InStr(tabcol(i).toupper, "_LOG") = 0 Then
          aLogtable = tabcol(i)
        End If
      End If
    Next
    '=======================================================================================
    Select Case Mid(aLogtable, 1, 3).ToUpper
      ' TableList never returns QRY names, so this branch is reached only when ATable itself
      ' starts with QRY. Key then stays Nothing.
      Case "QRY"
        '---------
      Case Else
        ' One row is enough, because only the column schema of the returned DataTable is read. The
        ' same name is passed to GetDataSql and used to look up the result table, so the two must
        ' agree.
        AstrSel = "Select Top 1 * from " & aLogtable
        RetVal = GetDataSql(aLogtable, AstrSel, A)
        If RetVal IsNot Nothing Then
          t = RetVal.Tables(aLogtable)
          If t IsNot Nothing Then
            Key = New Collection
            Dim aKey As DataColumn()
            aKey = t.PrimaryKey
            For i = 0 To aKey.GetUpperBound(0)
              ' With AWithAI False, auto-increment key columns are left out. For a key of
              ' (FirmaNr, Id) where Id is an identity column, False gives only FirmaNr and True
              ' gives both, in key order.
              If Not AWithAI Then
                If Not aKey(i).AutoIncrement Then
                  Key.Add(aKey(i).ColumnName)
                End If
              Else
                Key.Add(aKey(i).ColumnName)
              End If
            Next
          End If
        End If
    End Select
    ' Callers must handle both a Nothing result and an empty collection.
    Return Key
  End Function


  '*****************************************************************************************
  '  Sprache      : VB.NET
  '
  '  Function     : GetMaxValue
  '                 ermitteln des aktuellen Spaltenwertes
  '*****************************************************************************************
  Public Shared Function GetMaxValue(ByRef ATable As String, ByRef AColumn As String) As Long
    '---------------------------------------------------------------------------------------
    Dim AstrSql As String
    ' aName serves both as the query name given to GetDataSql and as the key for finding the
    ' result table.
    Dim aName As String = "GetMaxValue"
    Dim A As Object = Nothing
    Dim RetVal As DataSet = Nothing
    Dim tabelle As DataTable = Nothing
    Dim arow As DataRow = Nothing
    '---------------------------------------------------------------------------------------
    GetMaxValue = 0
    ' ATable and AColumn are placed into the statement exactly as passed, so they must be plain
    ' table and column identifiers.
    AstrSql = "Select max(" & AColumn & ") from " & ATable
    RetVal = GetDataSql(aName, AstrSql, A)
    ' The result is 0 when no dataset or no row comes back.
    If RetVal IsNot Nothing Then
      tabelle = RetVal.Tables(aName)
      If tabelle.Rows.Count > 0 Then
        arow = tabelle.Rows(0)
        Try
          ' MAX over an empty table gives NULL, so the row holds DBNull. Converting DBNull to Long
          ' throws, and the catch then returns 1. An empty table therefore yields 1, and a table
          ' whose largest value is 41 yields 41.
          GetMaxValue = arow(0)
        Catch ex As Exception
          GetMaxValue = 1
        End Try
      End If
    End If
  End Function


  ''' <summary>
  ''' AValue is both input and output. On entry it holds a view name, compared case-insensitively
  ''' because both sides are upper-cased. On a match it is replaced by the built SQL and the
  ''' function returns True. An unknown name returns False and leaves AValue unchanged. ADateBis is
  ''' used only by the GetTVW_AdminGl branches.
  ''' </summary>
  Public Shared Function GetTVWSql(ByRef AValue As String,
                                           ByVal AParam As String,
                                           ByVal ADateBis As Object) As Boolean
    '---------------------------------------------------------------------------------------
    Dim RetVal As Boolean = False
    '========================================================================================
    Select Case AValue.ToUpper
      ' For this view AParam is read as a date string. Strings shorter than 8 characters mean
      ' today.
      Case "TVW_AdminUL".ToUpper
        AValue = GetTVW_AdminUl(AParam)
        RetVal = True
      Case "TVW_AdminULTF".ToUpper
        AValue = GetTVW_AdminULtf()
        RetVal = True
      ' GL, FLEX, VHZ and UEB all use the same builder. AParam becomes the T945_LAKonto account
      ' type being summed, so the view name itself does not pick the account.
      Case "TVW_AdminGL".ToUpper
        AValue = GetTVW_AdminGl(AParam, ADateBis)
        RetVal = True
      Case "TVW_AdminFLEX".ToUpper
        AValue = GetTVW_AdminGl(AParam, ADateBis)
        RetVal = True
      Case "TVW_AdminVHZ".ToUpper
        AValue = GetTVW_AdminGl(AParam, ADateBis)
        RetVal = True
      Case "TVW_AdminUEB".ToUpper
        AValue = GetTVW_AdminGl(AParam, ADateBis)
        RetVal = True
      ' For this view AParam is a date. The builder sums the FLEX, VHZ and UEB accounts side by
      ' side.
      Case "TVW_AdminKto".ToUpper
        AValue = GetTVW_AdminKto(AParam)
        RetVal = True
      ' This literal is already upper case, so it still matches the upper-cased AValue.
      Case "T910_PERSONALLISTE"
        AValue = GetTVWPersonal()
        RetVal = True
    End Select
    Return RetVal
  End Function

  '*****************************************************************************************
  '  Datum        : 25.11.08
  '  Letzte Aend. : 25.11.08
  '  Sprache      : VB.NET
  '
  '  Function     : GetTVW_AdminUL
  '                 Lesen der Urlaubskontensaldien 
  '*****************************************************************************************
  Public Shared Function GetTVW_AdminUl(ByVal Adate As String) As String
    ' Returns a call to the table-valued function kstf_T946Admin. Its three arguments are the
    ' company number, the reference date and the user's assignment.
    Dim MeDate As Date
    Dim AstrSelect As String = ""
    Dim aDatefrom As String
    Dim aUlJahr As String
    '----------------------------------------------------------------------------------------
    If Adate.Length < 8 Then
      ' Any string shorter than 8 characters, including an empty one, means today. Longer strings
      ' go to CDate and must parse as a date.
      MeDate = Now
    Else
      MeDate = CDate(Adate)
    End If
    ' The date is formatted through DaltetecHelper.GetDate with the configured separators, so it
    ' can be used as a quoted SQL literal.
    aDatefrom = DaltetecHelper.GetDate(5, MeDate, SysVar.G_SepDate, SysVar.G_SepTime, True)
    aUlJahr = DaltetecHelper.GetDate(12, MeDate, SysVar.G_SepDate, SysVar.G_SepTime, True)
    '=========================================================================================
    AstrSelect = "Select * from ksmaster.dbo.kstf_T946Admin("
    AstrSelect &= "'" & SystemConfig.G_Comp.Nr & "'"
    AstrSelect &= ", '" & aDatefrom & "'"
    ' Single quotes in the assignment are doubled so it stays one SQL string literal.
    AstrSelect &= ", '" & Replace(GetUserPersNrZuo(), "'", "''") & "'"
    AstrSelect &= ")"
    Return AstrSelect
  End Function
  ''' <summary>
  ''' Builds an inline query that gives one row per person, with day and hour sums from
  ''' T946_Urlaubskonto for the year in aUlJahr. The pairs are Anspr (entitlement), Gen (taken up to
  ''' the date), Gepl (planned after the date) and Rest (total). Each sum is a correlated subquery
  ''' on T910_nr.
  ''' </summary>
  Public Shared Function GetTVW_AdminUlxxxxdel(ByVal Adate As String) As String
    Dim MeDate As Date
    Dim AstrSelect As String = ""
    Dim aDatefrom As String
    Dim aUlJahr As String
    '----------------------------------------------------------------------------------------
    If Adate.Length < 8 Then
      MeDate = Now
    Else
      MeDate = CDate(Adate)
    End If
    aDatefrom = DaltetecHelper.GetDate(5, MeDate, SysVar.G_SepDate, SysVar.G_SepTime, True)
    aUlJahr = DaltetecHelper.GetDate(12, MeDate, SysVar.G_SepDate, SysVar.G_SepTime, True)
    '=========================================================================================
    AstrSelect = "Select T910_Nr,T910_Vorname,T910_Name,T910_Zuordnung,"
    ' Entitlement counts only entries whose leave type (T966) has the booking kind that
    ' T945GetBuArt returns for BookingKind.Saldo.
    AstrSelect &= " T946V_Anspr = (Select Sum(T946_Ultage) from "
    AstrSelect &= "T946_Urlaubskonto,T966_Urlaubsart"
    AstrSelect &= " where "
    AstrSelect &= " T946_firmaNr = '" & SystemConfig.G_Comp.Nr & "'"
    AstrSelect &= " and T946_FirmaNr=T966_Firmanr"
    AstrSelect &= " and T946_persnr = T910_nr "
    AstrSelect &= " and T946_Ulart=T966_nr "
    ' The year is added without quotes and is compared as a number.
    AstrSelect &= " and T946_Jahr = " & aUlJahr & " and "
    AstrSelect &= " T966_BuArt = '" & TimeRecordData.T945GetBuArt(BookingKind.Saldo) & "'), "
    AstrSelect &= " T946V_AnsprStd = (Select Sum(T946_UlStd) from "
    AstrSelect &= "T946_Urlaubskonto,T966_Urlaubsart"
    AstrSelect &= " where "
    AstrSelect &= " T946_firmaNr = '" & SystemConfig.G_Comp.Nr & "'"
    AstrSelect &= " and T946_FirmaNr=T966_Firmanr"
    AstrSelect &= " and T946_persnr = T910_nr "
    AstrSelect &= " and T946_Ulart=T966_nr "
    AstrSelect &= " and T946_Jahr = " & aUlJahr & " and "
    AstrSelect &= " T966_BuArt = '" & TimeRecordData.T945GetBuArt(BookingKind.Saldo) & "'), "
    '---------------------------------------------------------------------------------------------
    '--- aktuelle Urlaubstage
    '--- es dürfen nur von allen verbuchten Ul Tage (-)UlArt 040/50 nicht enthalten sein
    '---------------------------------------------------------------------------------------------
    AstrSelect &= " T946V_Gen = (Select Sum(T946_Ultage) from "
    AstrSelect &= "T946_Urlaubskonto,T966_Urlaubsart"
    AstrSelect &= " where "
    AstrSelect &= " T946_firmaNr = '" & SystemConfig.G_Comp.Nr & "'"
    AstrSelect &= " and T946_FirmaNr=T966_Firmanr"
    AstrSelect &= " and T946_persnr = T910_nr "
    AstrSelect &= " and T946_Ulart=T966_nr "
    AstrSelect &= " and T946_Jahr = " & aUlJahr
    ' Gen uses <= and Gepl uses >, so the two split the booked entries at aDatefrom without
    ' overlap. An entry dated exactly on aDatefrom counts as taken.
    AstrSelect &= " and T946_Datum <= '" & aDatefrom & "'"
    AstrSelect &= " and T966_BuArt ='" & TimeRecordData.T945GetBuArt(BookingKind.Buchung) & "'"
    AstrSelect &= " and T946_Kategorie not in (  '040','050')"
    AstrSelect &= "), "
    AstrSelect &= " T946V_GenStd = (Select Sum(T946_UlStd) from "
    AstrSelect &= "T946_Urlaubskonto,T966_Urlaubsart"
    AstrSelect &= " where "
    AstrSelect &= " T946_firmaNr = '" & SystemConfig.G_Comp.Nr & "'"
    AstrSelect &= " and T946_FirmaNr=T966_Firmanr"
    AstrSelect &= " and T946_persnr = T910_nr "
    AstrSelect &= " and T946_Ulart=T966_nr "
    AstrSelect &= " and T946_Jahr = " & aUlJahr
    AstrSelect &= " and T946_Datum <= '" & aDatefrom & "'"
    AstrSelect &= " and T966_BuArt ='" & TimeRecordData.T945GetBuArt(BookingKind.Buchung) & "'"
    AstrSelect &= " and T946_Kategorie not in (  '040','050')"
    AstrSelect &= "), "
    '---------------------------------------------------------------------------------------------
    '--- geplante Urlaubstage
    '--- es dürfen nur von allen verbuchten Ul Tage (-)UlArt 040/50 nicht enthalten sein
    '---------------------------------------------------------------------------------------------
    AstrSelect &= " T946V_Gepl = (Select Sum(T946_Ultage) from "
    AstrSelect &= "T946_Urlaubskonto,T966_Urlaubsart"
    AstrSelect &= " where "
    AstrSelect &= " T946_firmaNr = '" & SystemConfig.G_Comp.Nr & "'"
    AstrSelect &= " and T946_FirmaNr=T966_Firmanr"
    AstrSelect &= " and T946_persnr = T910_nr "
    AstrSelect &= " and T946_Ulart=T966_nr "
    AstrSelect &= " and T946_Jahr = " & aUlJahr
    AstrSelect &= " and T946_Datum > '" & aDatefrom & "'"
    AstrSelect &= " and T966_BuArt ='" & TimeRecordData.T945GetBuArt(BookingKind.Buchung) & "'"
    AstrSelect &= " and T946_Kategorie not in (  '040','050')"
    AstrSelect &= "), "
    AstrSelect &= " T946V_GeplStd = (Select Sum(T946_UlStd) from "
    AstrSelect &= "T946_Urlaubskonto,T966_Urlaubsart"
    AstrSelect &= " where "
    AstrSelect &= " T946_firmaNr = '" & SystemConfig.G_Comp.Nr & "'"
    AstrSelect &= " and T946_FirmaNr=T966_Firmanr"
    AstrSelect &= " and T946_persnr = T910_nr "
    AstrSelect &= " and T946_Ulart=T966_nr "
    AstrSelect &= " and T946_Jahr = " & aUlJahr
    AstrSelect &= " and T946_Datum > '" & aDatefrom & "'"
    AstrSelect &= " and T966_BuArt ='" & TimeRecordData.T945GetBuArt(BookingKind.Buchung) & "'"
    AstrSelect &= " and T946_Kategorie not in (  '040','050')"
    AstrSelect &= "), "
    '---------------------------------------------------------------------------------------------
    '--- Restanspruch alle verbuchten Tage
    '--- es dürfen nur von allen verbuchten Ul Tage (-)UlArt 040/50 nicht enthalten sein
    '---------------------------------------------------------------------------------------------
    AstrSelect &= " T946V_Rest = (Select Sum(T946_Ultage) from "
    AstrSelect &= "T946_Urlaubskonto"
    AstrSelect &= " where "
    AstrSelect &= " T946_firmaNr = '" & SystemConfig.G_Comp.Nr & "'"
    AstrSelect &= " and T946_persnr = T910_nr "
    AstrSelect &= " and T946_Jahr = " & aUlJahr
    AstrSelect &= " and T946_Kategorie not in (  '040','050')"
    AstrSelect &= "),"
    AstrSelect &= " T946V_RestStd = (Select Sum(T946_UlStd) from "
    AstrSelect &= "T946_Urlaubskonto"
    AstrSelect &= " where "
    AstrSelect &= " T946_firmaNr = '" & SystemConfig.G_Comp.Nr & "'"
    AstrSelect &= " and T946_persnr = T910_nr "
    AstrSelect &= " and T946_Jahr = " & aUlJahr
    AstrSelect &= " and T946_Kategorie not in (  '040','050')"
    AstrSelect &= ")"
    '---------------------------------------------------------------------------------------------
    AstrSelect &= " from T946_Urlaubskonto right outer join "
    AstrSelect &= "T910_Personalliste on T946_FirmaNr = T910_FirmaNr"
    AstrSelect &= " and T946_Persnr = T910_Nr"
    ' GetUserPersNr returns a condition, not a number. It limits the rows to active persons and to
    ' the user's assignment.
    AstrSelect &= " where " & GetUserPersNr()
    ' The join repeats each person once per T946 entry. GROUP BY on the selected T910 columns
    ' brings this back to one row per person.
    AstrSelect &= " GROUP BY T910_Nr, T910_Name, T910_Vorname,T910_Zuordnung"
    Return AstrSelect
  End Function

  '***********************************************************************************************
  '
  ' Name: GetTVW_AdminULtf
  '***********************************************************************************************
  Private Shared Function GetTVW_AdminULtf() As String
    ' Lists the kstf_T946List rows for the current company and excludes person number 0. No user
    ' assignment filter is applied.
    Dim AstrSelect As String = ""
    '==========================================================================================
    AstrSelect = "Select * from ksmaster.dbo.kstf_T946List('"
    AstrSelect &= SystemConfig.G_Comp.Nr & "') where T910_Nr not in (0)"
    Return AstrSelect
  End Function

  '***********************************************************************************************
  '
  ' Name: GetTVW_AdminGl
  '***********************************************************************************************
  Private Shared Function GetTVW_AdminGl(ByVal ATyp As String, ByVal ADateBis As Object) As String
    ' Builds per-person day and hour sums for account type ATyp, from the first of a month up to
    ' an end date. With no ADateBis the end date is yesterday and the month comes from today.
    ' Otherwise both come from ADateBis, which must convert with CDate.
    Dim AstrSelect As String = ""
    Dim aDateFrom As String
    Dim MeDate As Date
    Dim MeDateBis As Date
    Dim aShowDate As String
    Dim MeYear As String
    Dim MeMonth As String
    '---------------------------------------------------------------------------------------------
    MeDate = Now
    If ADateBis IsNot Nothing Then
      MeDate = CDate(ADateBis)
      MeDateBis = CDate(ADateBis)
    Else
      MeDateBis = DateAdd(DateInterval.Day, -1, Now)
    End If
    '=============================================================================================
    aShowDate = DaltetecHelper.GetDate(5, MeDateBis, SysVar.G_SepDate, SysVar.G_SepTime, False)
    MeYear = DaltetecHelper.GetDate(13, MeDate, SysVar.G_SepDate, SysVar.G_SepTime, False)
    MeMonth = DaltetecHelper.GetDate(12, MeDate, SysVar.G_SepDate, SysVar.G_SepTime, False)
    ' MeDate is rebuilt through SetDate with day "01" and the year and month parts that GetDate
    ' returns, giving the month start.
    MeDate = DaltetecHelper.SetDate("01", MeYear, MeMonth, SysVar.G_SepDate, SysVar.G_SepTime, False)
    ' This only triggers when no ADateBis is given and yesterday lies before the start built from
    ' today, which happens on the first of a month. The start is then rebuilt from the end date's
    ' month, so the range never begins after its end.
    If MeDateBis < MeDate Then
      ' aShowDate comes from GetDate and is parsed back here with CDate, so that format must parse
      ' under the current culture.
      MeDate = CDate(aShowDate)
      MeYear = DaltetecHelper.GetDate(13, MeDate, SysVar.G_SepDate, SysVar.G_SepTime, False)
      MeMonth = DaltetecHelper.GetDate(12, MeDate, SysVar.G_SepDate, SysVar.G_SepTime, False)
      MeDate = DaltetecHelper.SetDate("01", MeYear, MeMonth, SysVar.G_SepDate, SysVar.G_SepTime, False)
    End If
    ' The start date is the first of MeDate's month.
    MeMonth = DaltetecHelper.GetDate(12, MeDate, SysVar.G_SepDate, SysVar.G_SepTime, False)
    MeYear = DaltetecHelper.GetDate(13, MeDate, SysVar.G_SepDate, SysVar.G_SepTime, False)
    ' aDateFrom is a String, so the Date from CDate is converted to text here. It is converted
    ' back with CDate on the next line and then formatted for SQL.
    aDateFrom = CDate(DaltetecHelper.SetDate("01", MeYear, MeMonth, SysVar.G_SepDate, SysVar.G_SepTime, False))
    aDateFrom = DaltetecHelper.GetDate(5, CDate(aDateFrom), SysVar.G_SepDate, SysVar.G_SepTime, True)
    aShowDate = DaltetecHelper.GetDate(5, CDate(aShowDate), SysVar.G_SepDate, SysVar.G_SepTime, True)
    AstrSelect = "Select T910_Nr,T910_Vorname,T910_Name,T910_Zuordnung,"
    AstrSelect &= " T945V_TagGes = (Select Sum(T945_Tag) from "
    AstrSelect &= "T945_Gleitzeitkonto"
    AstrSelect &= " where T945_persnr = T910_nr "
    AstrSelect &= " and T945_LAKonto = '" & Replace(ATyp, "'", "''") & "'"
    ' Only active entries count. Both range ends are inclusive, so entries dated on aShowDate are
    ' included.
    AstrSelect &= " and T945_Inaktiv = 0"
    AstrSelect &= " and T945_Datum >= '" & aDateFrom & "'"
    AstrSelect &= " and T945_Datum <= '" & aShowDate & "'"
    AstrSelect &= " ), "
    AstrSelect &= " T945V_StdGes = (Select Sum(T945_Stunde) from "
    AstrSelect &= "T945_Gleitzeitkonto"
    AstrSelect &= " where T945_persnr = T910_nr "
    AstrSelect &= " and T945_LAKonto = '" & Replace(ATyp, "'", "''") & "'"
    AstrSelect &= " and T945_Inaktiv = 0"
    AstrSelect &= " and T945_Datum >= '" & aDateFrom & "'"
    AstrSelect &= " and T945_Datum <= '" & aShowDate & "'"
    AstrSelect &= " ) "
    AstrSelect &= " from T910_Personalliste"
    ' The inner join with kstf_T910Zuo keeps only the persons that the function returns for the
    ' company and the user's assignment.
    AstrSelect &= " inner join (Select PersNr from ksmaster.dbo.kstf_T910Zuo("
    AstrSelect &= "'" & SystemConfig.G_Comp.Nr & "'"
    AstrSelect &= ",'" & Replace(GetUserPersNrZuo(), "'", "''") & "'"
    AstrSelect &= ")) as tp on T910_Nr = PersNr"
    ' Persons whose T910_GlKontoTyp is '0' are excluded. If a person has no matching entries,
    ' their sums are NULL.
    AstrSelect &= " and T910_GlKontoTyp <> '0'"
    Return AstrSelect
  End Function


  '*******************************************************************************************
  '   GetTVW_AdminKto
  '*******************************************************************************************
  Private Shared Function GetTVW_AdminKto(ByVal ADatum As String) As String
    ' Builds one row per person with the FLEX, VHZ and UEB hour sums over the same
    ' month-start-to-date range. It uses the same person filter as GetTVW_AdminGl.
    Dim MeDate As Date
    Dim AstrSelect As String = ""
    Dim aDateFrom As String
    Dim MeMonth As String
    Dim MeYear As String
    Dim aShowDate As String
    Dim aFirstDate As Date
    '---------------------------------------------------------------------------------------------
    Try
      ' If the date fails to parse, the exception is caught and today is used. Bad input here does
      ' not throw, unlike GetTVW_AdminUl.
      MeDate = CDate(ADatum)
    Catch ex As Exception
      MeDate = Now
    End Try
    aShowDate = DaltetecHelper.GetDate(5, MeDate, SysVar.G_SepDate, SysVar.G_SepTime, False)
    MeYear = DaltetecHelper.GetDate(13, MeDate, SysVar.G_SepDate, SysVar.G_SepTime, False)
    MeMonth = DaltetecHelper.GetDate(12, MeDate, SysVar.G_SepDate, SysVar.G_SepTime, False)
    aFirstDate = DaltetecHelper.SetDate("01", MeYear, MeMonth, SysVar.G_SepDate, SysVar.G_SepTime, False)
    ' Here MeDate is compared to the start built from its own parts, unlike in GetTVW_AdminGl. The
    ' start is rebuilt from aShowDate only if that comparison finds MeDate earlier.
    If MeDate < aFirstDate Then
      aFirstDate = CDate(aShowDate)
      MeYear = DaltetecHelper.GetDate(13, aFirstDate, SysVar.G_SepDate, SysVar.G_SepTime, False)
      MeMonth = DaltetecHelper.GetDate(12, aFirstDate, SysVar.G_SepDate, SysVar.G_SepTime, False)
      aFirstDate = DaltetecHelper.SetDate("01", MeYear, MeMonth, SysVar.G_SepDate, SysVar.G_SepTime, False)
    End If
    ' The range runs from the first of the month to aShowDate.
    MeMonth = DaltetecHelper.GetDate(12, aFirstDate, SysVar.G_SepDate, SysVar.G_SepTime, False)
    MeYear = DaltetecHelper.GetDate(13, aFirstDate, SysVar.G_SepDate, SysVar.G_SepTime, False)
    aDateFrom = CDate(DaltetecHelper.SetDate("01", MeYear, MeMonth, SysVar.G_SepDate, SysVar.G_SepTime, False))
    aDateFrom = DaltetecHelper.GetDate(5, CDate(aDateFrom), SysVar.G_SepDate, SysVar.G_SepTime, True)
    aShowDate = DaltetecHelper.GetDate(5, CDate(aShowDate), SysVar.G_SepDate, SysVar.G_SepTime, True)
    '=============================================================================================
    AstrSelect = "Select T910_Nr,T910_Vorname,T910_Name,T910_Zuordnung"
    ' The three accounts are fixed literals here, so AParam from GetTVWSql only chooses the date,
    ' not the account.
    AstrSelect &= ", T945V_FLEX = (Select Sum(T945_Stunde) from "
    AstrSelect &= "T945_Gleitzeitkonto"
    AstrSelect &= " where T945_persnr = T910_nr "
    AstrSelect &= " and T945_LAKonto = 'FLEX'"
    AstrSelect &= " and T945_Inaktiv = 0"
    AstrSelect &= " and T945_Datum >= '" & aDateFrom & "'"
    AstrSelect &= " and T945_Datum <= '" & aShowDate & "'"
    AstrSelect &= ")"
    AstrSelect &= ", T945V_VHZ = (Select Sum(T945_Stunde) from "
    AstrSelect &= "T945_Gleitzeitkonto"
    AstrSelect &= " where T945_persnr = T910_nr "
    AstrSelect &= " and T945_LAKonto = 'VHZ'"
    AstrSelect &= " and T945_Inaktiv = 0"
    AstrSelect &= " and T945_Datum >= '" & aDateFrom & "'"
    AstrSelect &= " and T945_Datum <= '" & aShowDate & "'"
    AstrSelect &= " ) "
    AstrSelect &= ",T945V_UEB = (Select Sum(T945_Stunde) from "
    AstrSelect &= "T945_Gleitzeitkonto"
    AstrSelect &= " where T945_persnr = T910_nr "
    AstrSelect &= " and T945_LAKonto = 'UEB'"
    AstrSelect &= " and T945_Inaktiv = 0"
    AstrSelect &= " and T945_Datum >= '" & aDateFrom & "'"
    AstrSelect &= " and T945_Datum <= '" & aShowDate & "'"
    AstrSelect &= " ) "
    AstrSelect &= " from T910_Personalliste"
    AstrSelect &= " inner join (Select PersNr from ksmaster.dbo.kstf_T910Zuo("
    AstrSelect &= "'" & SystemConfig.G_Comp.Nr & "'"
    AstrSelect &= ",'" & Replace(GetUserPersNrZuo(), "'", "''") & "'"
    AstrSelect &= ")) as tp on T910_Nr = PersNr"
    AstrSelect &= " and T910_GlKontoTyp <> '0'"
    Return AstrSelect
  End Function


  '*******************************************************************************************
  '   GetTVWPersonal:
  '*******************************************************************************************
  Public Shared Function GetTVWPersonal() As String
    ' Returns all T910_Personalliste columns, limited to the persons that kstf_T910Zuo returns for
    ' the company and the user's assignment.
    Dim AstrSel As String = "Select a.* "
    AstrSel &= " from T910_Personalliste as a "
    AstrSel &= " inner join (Select PersNr from ksmaster.dbo.kstf_T910Zuo("
    AstrSel &= "'" & SystemConfig.G_Comp.Nr & "'"
    AstrSel &= ",'" & Replace(GetUserPersNrZuo(), "'", "''") & "'"
    AstrSel &= "))  as t on T910_Nr = PersNr"
    Return AstrSel
  End Function


  '*****************************************************************************************
  '  Datum        : 28.02.12
  '  Letzte Aend. : 28.02.12
  '  Sprache      : VB.NET
  '
  '  Function     : User Rechte
  '*****************************************************************************************
  Public Shared Function GetUserPersNr() As String
    ' Returns a WHERE condition with a leading space, made to follow " where ". With no user the
    ' condition is T910_Zuordnung >= '', which keeps every row with a non-null assignment and does
    ' not check the active flag.
    Dim eZue As String = " T910_Zuordnung >= ''"
    Dim ext As String = ""
    '----------------------------------------------------------------------------------------
    If SystemConfig.G_User IsNot Nothing Then
      ' With a user, only active persons are kept. An assignment of "*" or an empty assignment
      ' adds no further filter.
      eZue = " T910_Aktiv = 1"
      '-- Suche erweitern um Suchbegriff
      If SystemConfig.G_User.Zuordnung = "*" Or SystemConfig.G_User.Zuordnung.Length = 0 Then
        ext = ""
      Else
        ' Example: assignment O'B gives " T910_Aktiv = 1 and T910_Zuordnung = 'O''B'".
        ext = " and T910_Zuordnung = '" & Replace(SystemConfig.G_User.Zuordnung, "'", "''") & "'"
      End If
      eZue &= ext
    End If
    '----------------------------------------------------------------------------------------------
    Return eZue
  End Function

  ''' <summary>
  ''' Returns the raw assignment of the current user. It returns an empty string when there is no
  ''' user or when the assignment is "*" or empty. Callers double the quotes themselves before
  ''' putting the value into SQL.
  ''' </summary>
  Public Shared Function GetUserPersNrZuo() As String
    Dim RetVal As String = ""
    '------------------------------------------------------------------------------------------
    If SystemConfig.G_User IsNot Nothing Then
      If SystemConfig.G_User.Zuordnung = "*" Or SystemConfig.G_User.Zuordnung.Length = 0 Then
        RetVal = ""
      Else
        RetVal = SystemConfig.G_User.Zuordnung
      End If
    End If
    Return RetVal
  End Function


  '*****************************************************************************************
  '  Datum        : 12.10.06
  '  Letzte Aend. : 12.10.06
  '  Sprache      : VB.NET
  '
  '  Function     : TableExists
  '                 Feststellen, ob Table vorhanden ist.
  '  Parameter.   : string ATableName
  '                       Tabellenname
  '  Rückgabew.   : boolean
  '                    True=exists
  '*****************************************************************************************
  Public Shared Function TableExists(ByRef ATableName As Object) As Boolean
    ' Returns True only when sysobjects holds a user table (Type 'U') with this exact name.
    ' ATableName is used both in the SQL, converted with CStr and with quotes doubled, and as the
    ' name of the result table.
    Dim A As Object = Nothing
    Dim aText As String
    '------------------------------------------------------------------------------------
    Dim RetVal As DataSet = Nothing
    Dim DTable As DataTable
    Dim Drow As DataRow
    Dim found As Boolean = False
    '------------------------------------------------------------------------------------
    aText = "Select count(1) from sysobjects where Type='U' and Name='" & Replace(CStr(ATableName), "'", "''") & "'"
    RetVal = GetDataSql(ATableName, aText, A)
    Try
      If RetVal IsNot Nothing Then
        DTable = RetVal.Tables(ATableName)
        If DTable IsNot Nothing Then
          If DTable.Rows.Count > 0 Then
            Drow = DTable.Rows(0)
            ' Drow(0) is an Object, so the comparison is late-bound on the count value.
            If Drow(0) > 0 Then
              found = True
            End If
          End If
        End If
      End If
    Catch ex As Exception
      ' Any exception during the check is swallowed, and the function then returns False, the same
      ' as when the table is missing.
      RetVal = Nothing
    End Try
    Return found
  End Function


  '*******************************************************************************************
  '   TableList:
  '*******************************************************************************************
  Public Shared Function TableList(ByVal AFullDB As Boolean, ByVal ATabName As String) As Collection
    ' Returns table names from information_schema in ascending order. With AFullDB True every
    ' table is returned and ATabName is ignored. Otherwise names are filtered by the ATabName
    ' prefix, and QRY, PRT_ and GetWhiteTables names are dropped.
    Dim tableNames As Collection = New Collection
    Dim aDa As Object = Nothing
    Dim RetVal As DataSet
    Dim atable As DataTable = Nothing
    Dim Drow As DataRow = Nothing
    Dim aWrite As Boolean = True
    Dim i, j As Integer
    Dim aTabBez As String
    '----------------------------------------------------------------------------------------------
    tableNames.Clear()
    Dim f As Collection = GetWhiteTables()
    Dim AstrSql = "Select table_name from information_schema.tables"
    ' An empty ATabName gives no WHERE clause, so all tables are listed before the exclusions
    ' below.
    If ATabName.Length > 0 And Not AFullDB Then
      AstrSql &= " where "
      ' The trailing % makes this a prefix match. An underscore in ATabName is a LIKE wildcard for
      ' one character, so T910_ also matches T910X.
      AstrSql = AstrSql & " table_name  like '" & Replace(ATabName, "'", "''") & "%'"
    End If
    '-- besser ist es, nicht jede Tabelle einzeln zu überprüfen
    AstrSql &= " order by table_name"
    ' The literal informschema names both the query and the result table, which is read back under
    ' that name.
    RetVal = GetDataSql("informschema", AstrSql, aDa)
    If RetVal IsNot Nothing Then
      atable = RetVal.Tables("informschema")
      If atable IsNot Nothing Then
        For i = 0 To atable.Rows.Count - 1
          Drow = atable.Rows(i)
          aWrite = True
          '-- MDA-Datenbank: keine Logikdateien anzeigen
          If Not AFullDB Then
            ' The checks run on the upper-cased name, so entries from GetWhiteTables match only if
            ' they are upper case. The name added to the list keeps its database casing.
            aTabBez = Drow("table_name").toupper
            If Mid(aTabBez, 1, 3) = "QRY" Then
              aWrite = False
            End If
            If Mid(aTabBez, 1, 4) = "PRT_" Then
              aWrite = False
            End If
            If aWrite Then
              ' The loop does not stop at the first hit, but the outcome is the same because
              ' aWrite is only ever set to False.
              For j = 1 To f.Count
                If aTabBez = f(j) Then
                  aWrite = False
                End If
              Next
            End If
          End If
          '-------------------------------------------------------------
          If aWrite Then
            tableNames.Add(Drow("table_name"))
          End If
        Next
        ' The table and the dataset are disposed after the names have been copied into tableNames,
        ' which does not depend on them.
        atable.Dispose()
        atable = Nothing
      End If
      RetVal.Dispose()
      RetVal = Nothing
    End If
    Return tableNames
  End Function

#End Region


End Class
