' Reads time-model shift versions, time types and flexitime settings from company-scoped tables
' and maps the rows into ShiftDefinition, CLA_T925Zeitart and CLA_Gleitzeit objects. Every query
' filters on SystemConfig.G_Comp.Nr and doubles single quotes in string inputs before building the
' SQL text. The T921 readers sort by T921_GueltigAb descending, so the first qualifying row is the
' newest version in force on the requested date. T921Comb stacks fallbacks on top of T921Get:
' first the split combined model, then the caller's standard model with group "N", then model
' "NO", and finally hard-coded times. T925GetZeitart caches resolved time types in a
' caller-supplied Collection and adds group defaults from T926; LoadTimeTypes passes every T925
' row through it.
Partial Public Class TimeRecordData
#Region "Zeitmodell"
    ''' <summary>
    ''' Read Zeitmodelldetail by Gültig am
    ''' </summary>
    ''' <param name="AZM">Zeitmodell Nr</param>
    ''' <param name="ATagKz">Tagesgruppe Zm</param>
    ''' <param name="ASchicht">Schichtnummer</param>
    ''' <param name="AGueltig">Gültigkeitsdatum</param>
    ''' <returns>ShiftDefinition</returns>
    Public Shared Function T921Get(ByVal AZM As String, ByVal ATagKz As String, ByVal ASchicht As Integer, ByVal AGueltig As Date) As ShiftDefinition
        ' The result object is created up front, so the caller gets an object even when no row
        ' qualifies. Its fields then keep their defaults, and T921Comb tests Nr on this result to
        ' decide whether to try its next fallback.
        Dim R_T921 As New ShiftDefinition
        Dim Drow As DataRow = Nothing
        Dim Da As Object = Nothing
        Dim MyDataSet As DataSet = Nothing
        Dim MyDataTable As DataTable
        Dim Sql As String = ""
        Dim I As Integer
        Dim sGueltig As String

        ' The validity date is converted to text with GetDate mode 5 and the configured date and
        ' time separators, so it can be placed in the SQL string and compared against
        ' T921_GueltigAb.
        sGueltig = DaltetecHelper.GetDate(5, AGueltig, SysVar.G_SepDate, SysVar.G_SepTime, True)

        Sql = "Select * from T921_Zeitmodell_Details where "
        Sql = Sql & "T921_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        Sql = Sql & " and T921_NR = '" & Replace(AZM, "'", "''") & "'"
        Sql = Sql & " and T921_TagesGruppe = '" & Replace(ATagKz, "'", "''") & "'"
        ' Only versions valid from the requested date or earlier are returned. Combined with the
        ' DESC order, row 0 is the version in force. Example: with versions starting on days A and
        ' B, where A is before B, a date between them returns only A, and a date after B returns B
        ' first.
        Sql = Sql & " and T921_GueltigAb <= '" & sGueltig & "'"
        Sql = Sql & " and T921_Schicht = " & ASchicht.ToString
        Sql = Sql & " order by T921_GueltigAb DESC"
        If GetSqlRef("T921_Zeitmodell_Details", Sql, MyDataSet, Da, Nothing) Then
            MyDataTable = MyDataSet.Tables("T921_Zeitmodell_Details")

            For I = 0 To MyDataTable.Rows.Count - 1
                Drow = MyDataTable.Rows(I)
                ' Compares the stored date with AGueltig again using late-bound comparison.
                ' Because rows are newest first, the first row that passes is copied and Exit For
                ' ends the search.
                If Drow("T921_GueltigAb") <= AGueltig Then
                    R_T921.Nr = Drow("T921_Nr")
                    R_T921.TagesGruppe = Drow("T921_TagesGruppe")
                    R_T921.Schicht = Drow("T921_Schicht")
                    R_T921.Bez = Drow("T921_Bez")
                    R_T921.BuArt = Drow("T921_BuArt")
                    R_T921.StartTime1 = Drow("T921_Beginn_01")
                    R_T921.EndTime1 = Drow("T921_Ende_01")
                    R_T921.StartTime2 = Drow("T921_Beginn_02")
                    R_T921.EndTime2 = Drow("T921_Ende_02")
                    R_T921.BreakParameter1 = Drow("T921_PA1")
                    R_T921.PA1_Auto = Drow("T921_PA1_Auto")
                    R_T921.BreakParameter2 = Drow("T921_PA2")
                    R_T921.PA2_Auto = Drow("T921_PA2_Auto")
                    R_T921.BreakParameter3 = Drow("T921_PA3")
                    R_T921.PA3_Auto = Drow("T921_PA3_Auto")
                    R_T921.BreakParameter4 = Drow("T921_PA4")
                    R_T921.PA4_Auto = Drow("T921_PA4_Auto")
                    R_T921.BreakParameter5 = Drow("T921_PA5")
                    R_T921.PA5_Auto = Drow("T921_PA5_Auto")

                    R_T921.SollZeit = Drow("T921_SollZeit")
                    R_T921.NormalZeit = Drow("T921_NormalZeit")
                    R_T921.RoundingValue1 = Drow("T921_RundWert_01")
                    R_T921.RoundingValue2 = Drow("T921_RundWert_02")
                    ' Toleranz is copied only when the column holds a numeric value; NULL or
                    ' non-numeric content leaves the ShiftDefinition default in place.
                    If IsNumeric(Drow("T921_Toleranz")) Then R_T921.Toleranz = Drow("T921_Toleranz")
                    Exit For
                End If
            Next
        End If
        Return R_T921
    End Function
    ''' <summary>
    ''' Zeitmodell Schichten bei gegebener Tagesgruppe finden
    ''' </summary>
    ''' <param name="AZM">Zeitmodell Nr</param>
    ''' <param name="ATagKn">Tagkennzeichen</param> 
    ''' <param name="AGueltig"> Gültig ab </param>
    ''' <returns>ShiftDefinition</returns>
    ''' <remarks>
    ''' Es wird zuerst nach einem T921 eintrag gesucht daz Tagkennzeichen in der TagGrp vorhanden ist.
    ''' Dann wird für diese TagGrp nach der Schicht gesucht 
    ''' </remarks>
    Public Shared Function T921Find(ByVal AZM As String, ByVal AGueltig As Date,
        ByVal ATagKn As Integer, ByVal ASchicht As Integer) As ShiftDefinition
        ' Starts as Nothing, so unlike T921Get this function returns Nothing when no version
        ' matches both the day code and the shift.
        Dim R_T921 As ShiftDefinition = Nothing
        Dim Drow As DataRow = Nothing
        Dim Da As Object = Nothing
        Dim MyDataSet As DataSet = Nothing
        Dim MyDataTable As DataTable
        Dim Sql As String = ""
        Dim I As Integer
        Dim ChkAktiv As Boolean
        Dim DtNow As Date = Now
        Dim sGueltig As String

        sGueltig = DaltetecHelper.GetDate(5, AGueltig, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' The query does not filter on day group. Group membership is tested per row below, so
        ' every group of the model with versions up to AGueltig is fetched, newest first.
        Sql = "Select * from T921_Zeitmodell_Details where "
        Sql = Sql & "T921_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        Sql = Sql & "and T921_NR = '" & Replace(AZM, "'", "''") & "'"
        Sql = Sql & "and T921_Schicht = '" & ASchicht.ToString & "'"
        Sql = Sql & "and T921_GueltigAb <= '" & sGueltig & "'"
        Sql = Sql & " order by T921_GueltigAb DESC"
        If GetSqlRef("T921_Zeitmodell_Details", Sql, MyDataSet, Da, Nothing) Then
            MyDataTable = MyDataSet.Tables("T921_Zeitmodell_Details")
            For I = 0 To MyDataTable.Rows.Count - 1
                Drow = MyDataTable.Rows(I)
                ChkAktiv = False
                ' T990FindGrp decides whether day code ATagKn belongs to the row's
                ' T921_TagesGruppe, and the row is accepted only if its shift also equals
                ' ASchicht. Since rows arrive newest first, the newest valid version whose group
                ' contains the day wins.
                If T990FindGrp(Drow("T921_TagesGruppe"), ATagKn) Then
                    If ASchicht = Drow("T921_Schicht") Then
                        ChkAktiv = True
                    Else
                        ChkAktiv = False
                    End If
                End If
                If ChkAktiv Then
                    R_T921 = New ShiftDefinition
                    R_T921.Nr = Drow("T921_Nr")
                    R_T921.TagesGruppe = Drow("T921_TagesGruppe")
                    R_T921.Schicht = Drow("T921_Schicht")
                    R_T921.Bez = Drow("T921_Bez")
                    R_T921.BuArt = Drow("T921_BuArt")
                    R_T921.StartTime1 = Drow("T921_Beginn_01")
                    R_T921.EndTime1 = Drow("T921_Ende_01")
                    R_T921.StartTime2 = Drow("T921_Beginn_02")
                    R_T921.EndTime2 = Drow("T921_Ende_02")
                    R_T921.BreakParameter1 = Drow("T921_PA1")
                    R_T921.PA1_Auto = Drow("T921_PA1_Auto")
                    R_T921.BreakParameter2 = Drow("T921_PA2")
                    R_T921.PA2_Auto = Drow("T921_PA2_Auto")
                    R_T921.BreakParameter3 = Drow("T921_PA3")
                    R_T921.PA3_Auto = Drow("T921_PA3_Auto")
                    R_T921.BreakParameter4 = Drow("T921_PA4")
                    R_T921.PA4_Auto = Drow("T921_PA4_Auto")
                    R_T921.BreakParameter5 = Drow("T921_PA5")
                    R_T921.PA5_Auto = Drow("T921_PA5_Auto")
                    R_T921.SollZeit = Drow("T921_SollZeit")
                    R_T921.RoundingValue1 = Drow("T921_RundWert_01")
                    R_T921.RoundingValue2 = Drow("T921_RundWert_02")

                    R_T921.SollZeit = Drow("T921_Sollzeit")
                    R_T921.NormalZeit = Drow("T921_NormalZeit")
                    ' As in T921Get, Toleranz is taken only when numeric. The Exit For keeps the
                    ' first, newest, accepted row.
                    If IsNumeric(Drow("T921_Toleranz")) Then R_T921.Toleranz = Drow("T921_Toleranz")
                    Exit For
                End If
            Next
        End If
        Return R_T921
    End Function
    ''' <summary>
    ''' Schichten für Zeitmodell finden
    ''' </summary>
    ''' <param name="AZM">Zeitmodell Nr</param>
    ''' <param name="AGueltig">Gültig ab </param>
    ''' <returns>Collection Schichten </returns>
    Public Shared Function T921FindSchichten(ByVal AZM As String,
      ByVal AGueltig As Date) As Collection
        ' A 1-based VB Collection that ends up holding one ShiftDefinition per distinct shift
        ' number, added without keys, so callers read entries by position.
        Dim Result As New Collection
        Dim R_T921 As ShiftDefinition = Nothing
        Dim R_Existing As ShiftDefinition
        Dim Drow As DataRow = Nothing
        Dim Da As Object = Nothing
        Dim MyDataSet As DataSet = Nothing
        Dim MyDataTable As DataTable
        Dim Sql As String = ""
        Dim I As Integer
        Dim J As Integer

        Dim ChkBest As Boolean
        Dim DtNow As Date = Now
        Dim sGueltig As String

        sGueltig = DaltetecHelper.GetDate(5, AGueltig, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' Neither day group nor shift is filtered here. All versions of the model valid up to
        ' AGueltig are read, newest first, and shift uniqueness is enforced in the loop.
        Sql = "Select * from T921_Zeitmodell_Details where "
        Sql = Sql & " T921_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        Sql = Sql & " and T921_NR = '" & Replace(AZM, "'", "''") & "'"
        Sql = Sql & " and T921_GueltigAb <= '" & sGueltig & "'"
        Sql = Sql & " order by T921_GueltigAb DESC"
        If GetSqlRef("T921_Zeitmodell_Details", Sql, MyDataSet, Da, Nothing) Then
            MyDataTable = MyDataSet.Tables("T921_Zeitmodell_Details")
            For I = 0 To MyDataTable.Rows.Count - 1
                Drow = MyDataTable.Rows(I)
                ChkBest = False
                ' Linear scan of the shifts already collected. Since rows come newest first, the
                ' first row seen for a shift number is kept and later, older rows with that number
                ' are skipped whatever their day group. Example: rows shift 1 (newer), shift 2,
                ' shift 1 (older) give a result of shift 1 (newer) and shift 2.
                For J = 1 To Result.Count
                    R_Existing = Result(J)
                    If R_Existing.Schicht = Drow("T921_Schicht") Then
                        ChkBest = True
                    End If
                Next
                If Not ChkBest Then
                    R_T921 = New ShiftDefinition
                    R_T921.Nr = Drow("T921_Nr")
                    R_T921.TagesGruppe = Drow("T921_TagesGruppe")
                    R_T921.Schicht = Drow("T921_Schicht")
                    R_T921.Bez = Drow("T921_Bez")
                    R_T921.BuArt = Drow("T921_BuArt")
                    R_T921.StartTime1 = Drow("T921_Beginn_01")
                    R_T921.EndTime1 = Drow("T921_Ende_01")
                    R_T921.StartTime2 = Drow("T921_Beginn_02")
                    R_T921.EndTime2 = Drow("T921_Ende_02")
                    R_T921.BreakParameter1 = Drow("T921_PA1")
                    R_T921.PA1_Auto = Drow("T921_PA1_Auto")
                    R_T921.BreakParameter2 = Drow("T921_PA2")
                    R_T921.PA2_Auto = Drow("T921_PA2_Auto")
                    R_T921.BreakParameter3 = Drow("T921_PA3")
                    R_T921.PA3_Auto = Drow("T921_PA3_Auto")
                    R_T921.BreakParameter4 = Drow("T921_PA4")
                    R_T921.PA4_Auto = Drow("T921_PA4_Auto")
                    R_T921.BreakParameter5 = Drow("T921_PA5")
                    R_T921.PA5_Auto = Drow("T921_PA5_Auto")
                    ' Toleranz and NormalZeit are not read in this method, so entries from this
                    ' collection carry the ShiftDefinition defaults for those two fields.
                    R_T921.SollZeit = Drow("T921_Sollzeit")
                    R_T921.RoundingValue1 = Drow("T921_RundWert_01")
                    R_T921.RoundingValue2 = Drow("T921_RundWert_02")
                    Result.Add(R_T921, Nothing, Nothing, Nothing)
                End If
            Next
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Read ZM Schicht 
    ''' </summary>
    ''' <param name="AZM">Zeitmodell Nr</param>
    ''' <param name="ATagGrp">Tagesgruppe</param>
    ''' <param name="AGueltig">Gültig ab </param>
    ''' <returns>TagesGruppe collection </returns>
    Public Shared Function T921GetSchichten(ByVal AZM As String, ByVal ATagGrp As String, ByVal AGueltig As Date) As Collection
        ' Unlike T921FindSchichten, the returned collection holds the raw T921_Schicht values, not
        ' ShiftDefinition objects.
        Dim Result As New Collection
        Dim I As Integer
        Dim Drow As DataRow = Nothing
        Dim Da As Object = Nothing
        Dim MyDataSet As DataSet = Nothing
        Dim MyDataTable As DataTable
        Dim Sql As String = ""
        Dim DtNow As Date = Now
        Dim sGueltig As String
        Dim DtLast As Date
        sGueltig = DaltetecHelper.GetDate(5, AGueltig, SysVar.G_SepDate, SysVar.G_SepTime, True)

        Sql = "Select * from T921_Zeitmodell_Details where "
        Sql = Sql & " T921_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        Sql = Sql & " and T921_NR = '" & Replace(AZM, "'", "''") & "'"
        Sql = Sql & " and T921_TagesGruppe = '" & Replace(ATagGrp, "'", "''") & "'"
        Sql = Sql & " and T921_GueltigAb <= '" & sGueltig & "'"
        Sql = Sql & " order by T921_GueltigAb DESC"
        If GetSqlRef("T921_Zeitmodell_Details", Sql, MyDataSet, Da, Nothing) Then
            MyDataTable = MyDataSet.Tables("T921_Zeitmodell_Details")
            ' DtLast takes the newest T921_GueltigAb. With no rows it keeps the Date default, the
            ' loop does not run, and an empty collection is returned.
            If MyDataTable.Rows.Count > 0 Then
                Drow = MyDataTable.Rows(0)
                DtLast = Drow("T921_GueltigAb")
            End If
            For I = 0 To MyDataTable.Rows.Count - 1

                Drow = MyDataTable.Rows(I)
                ' Stops at the first row with a different date, so only the shifts of the newest
                ' version date are returned. Example: rows dated B, B, A give two shift numbers;
                ' the older A row is ignored.
                If DtLast <> Drow("T921_GueltigAb") Then
                    Exit For
                End If
                'Schicht übernehmen
                Result.Add(Drow("T921_Schicht"), Nothing, Nothing, Nothing)
            Next
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Read Zeitmodell details by Combimodell
    ''' </summary>
    ''' <param name="AZMComb">Combimodell</param>
    ''' <param name="ASchicht">Schicht</param>
    ''' <param name="AZM">Standard Zeitmodell</param>
    ''' <param name="Adr_t940"> Tagesdaten lesen </param>
    ''' <param name="AIstZm"> wenn true  ist komb. Nr. invalid </param>
    ''' <returns> ZM oder Nothing </returns>
    Public Shared Function T921Comb(ByRef AZMComb As String, ByVal ASchicht As Integer,
         ByRef AZM As String, Optional ByRef Adr_t940 As DataRow = Nothing, Optional ByRef AIstZm As Boolean = False) As ShiftDefinition
        Dim sZM As String = ""
        Dim sTg As String = ""
        Dim Bereich(3) As String
        Dim aZMDetail As ShiftDefinition = Nothing
        ' Without a day record the versions valid today are read.
        Dim dGueltig As Date = Now
        ' A day record's T940_DAtum sets the validity date, so the model versions in force on that
        ' day are used instead of today's.
        If Adr_t940 IsNot Nothing Then dGueltig = Adr_t940("T940_DAtum")

        'ZM aus combinierter Angabe aufsplitten
        ZMCombSplit(AZMComb, sZM, sTg)
        'ZM Details Holen
        aZMDetail = T921Get(sZM, sTg, ASchicht, dGueltig)
        ' Only when a day record is supplied and AIstZm is True are the booking type and the five
        ' break parameters overwritten with the day record's values. In that case the day-level
        ' settings take precedence over the model's own.
        If Adr_t940 IsNot Nothing Then
            If AIstZm = True Then

                If Not aZMDetail Is Nothing Then
                    aZMDetail.BuArt = Adr_t940("T940_BuArt")
                    aZMDetail.BreakParameter1 = Adr_t940("T940_PAId01")
                    aZMDetail.BreakParameter2 = Adr_t940("T940_PAId02")
                    aZMDetail.BreakParameter3 = Adr_t940("T940_PAId03")
                    aZMDetail.BreakParameter4 = Adr_t940("T940_PAId04")
                    aZMDetail.BreakParameter5 = Adr_t940("T940_PAId05")
                End If
            End If
        End If
        ' Wenn kein ZM gefunden - dann den Standard versuchen
        If aZMDetail.Nr.Length = 0 Then

            ' If the split produced no model number, the caller's standard AZM is used. An empty
            ' day group becomes "N", and the lookup is repeated for the same shift and date.
            If sZM.Length = 0 Then sZM = AZM
            If sTg.Length = 0 Then sTg = "N"
            aZMDetail = T921Get(sZM, sTg, ASchicht, dGueltig)
        End If

        ' The remaining fallbacks first try model "NO", shift 0. The Nothing branch uses day group
        ' "10", and the other branch uses group "N" when the previous lookup found no Nr.
        If aZMDetail Is Nothing Then
            'NO - die Tagesgruppe 10, Schicht 0 verwenden
            aZMDetail = T921Get("NO", "10", 0, dGueltig)
        Else
            'Standardwerte verwenden, Tagesgruppre N, Schichtnr 0 => allgemeiner Arbeitsplan
            If aZMDetail.Nr.Length = 0 Then aZMDetail = T921Get("NO", "N", 0, dGueltig)
            'Wenn in NO keine Detailwerte gefunden, Standardwerte setzen
            If aZMDetail.Nr.Length = 0 Then
                ' Last resort when even model "NO" has no matching version: a shift from 07:00:00
                ' to 15:00:00 with Nr "10" and group "N". All other fields keep their defaults.
                aZMDetail.StartTime1 = "07:00:00"
                aZMDetail.EndTime1 = "15:00:00"
                aZMDetail.Nr = "10"
                aZMDetail.TagesGruppe = "N"
            End If
        End If
        Return aZMDetail
    End Function
    ''' <summary>
    ''' Check if Zeitmodell used 
    ''' </summary>
    ''' <param name="AZM">Zeitmodell Nr</param>
    ''' <param name="ATagKz">Tages Gruppe</param>
    ''' <param name="ASchicht">Schichtnummer</param>
    ''' <param name="AGueltigBis">Gültigkeit </param>
    ''' <returns>True -> Zeitmodell anlegen / ändern  möglich </returns>
    Public Shared Function T921CheckUsed(ByRef AZM As String, ByVal ATagKz As String, ByVal ASchicht As Integer, ByVal AGueltigBis As Date) As Boolean
        Dim RetValue As Boolean = True
        Dim Drow As DataRow = Nothing
        Dim Da As Object = Nothing
        Dim MyDataSet As DataSet = Nothing
        Dim MyDataTable As DataTable
        Dim Sql As String = ""
        Dim I As Integer
        Dim DtNow As Date = Now


        ' Unlike the date-bound readers, this query has no T921_GueltigAb condition. Every version
        ' of the model, group and shift is read, newest first.
        Sql = "Select * from T921_Zeitmodell_Details where "
        Sql = Sql & "T921_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        Sql = Sql & " and T921_NR = '" & Replace(AZM, "'", "''") & "'"
        Sql = Sql & " and T921_TagesGruppe = '" & Replace(ATagKz, "'", "''") & "'"
        Sql = Sql & " and T921_Schicht = " & ASchicht.ToString
        Sql = Sql & " order by T921_GueltigAb DESC"
        If GetSqlRef("T921_Zeitmodell_Details", Sql, MyDataSet, Da, Nothing) Then
            MyDataTable = MyDataSet.Tables("T921_Zeitmodell_Details")
            For I = 0 To MyDataTable.Rows.Count - 1
                Drow = MyDataTable.Rows(I)

                If Drow("T921_GueltigAb") <= DtNow Then
                Else
                End If
            Next
        End If
        Return RetValue
    End Function
    ''' <summary>
    ''' Zeitmodell Aktivieren 
    ''' </summary>
    ''' <param name="AIstAzm">Zeitmodell Nr</param>
    ''' <param name="ATagGrp">Tagesgruppe</param>
    ''' <param name="ASchicht">Schichtnummer</param>
    ''' <param name="ATagID">buchungstag</param>
    ''' <returns>True Aktiv </returns>
    Public Shared Function T921CheckZM(ByVal AIstAzm As String, ByVal ATagGrp As String,
                              ByVal ASchicht As Integer, ByVal ATagID As String) As Boolean
        ' True as soon as at least one version of the model, group and shift exists that is valid
        ' on or before ATagID; otherwise False, including when the query returns no dataset or
        ' table.
        Dim RetValue As Boolean = False
        Dim W_Str As String

        W_Str = "Select * from T921_Zeitmodell_Details where "
        W_Str = W_Str & "T921_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        W_Str = W_Str & " and T921_NR = '" & Replace(AIstAzm, "'", "''") & "'"
        W_Str = W_Str & " and T921_TagesGruppe = '" & Replace(ATagGrp, "'", "''") & "'"
        W_Str = W_Str & " and T921_Schicht =" & ASchicht.ToString
        ' ATagID is inserted as text, with quotes doubled, without the GetDate conversion used by
        ' the other readers. Its format must therefore already match how T921_GueltigAb is
        ' compared in SQL.
        W_Str = W_Str & " and T921_GueltigAb <= '" & Replace(ATagID, "'", "''") & "'"
        W_Str = W_Str & " order by T921_GueltigAb DESC"
        ' Reads through ContentFormatter.GetDataSql instead of GetSqlRef, so both the dataset and
        ' the "T921" table are checked for Nothing before rows are counted.
        Dim MyDataSet As DataSet = ContentFormatter.GetDataSql("T921", W_Str, Nothing, Nothing, "", Nothing)
        If Not MyDataSet Is Nothing Then
            Dim MyTable As DataTable = MyDataSet.Tables("T921")
            If Not MyTable Is Nothing Then
                If MyTable.Rows.Count > 0 Then
                    RetValue = True
                End If
            End If
        End If
        Return RetValue
    End Function
#End Region
#Region "Zeitarten"
    ''' <summary>
    ''' Get a Zeitart defintion from Table
    ''' </summary>
    ''' <param name="AZeitart">Zeitart Nr</param>
    ''' <param name="ACl_Zeitart">Record with zeitart</param>
    ''' <returns>CLA_T925Zeitart</returns>
    Public Shared Function T925GetZeitart(ByVal AZeitart As String, ByRef ACl_Zeitart As Collection) As CLA_T925Zeitart
        Dim I As Integer
        Dim R_T925Zeitart As CLA_T925Zeitart = Nothing
        Dim Cl_T925Zeitart As CLA_T925Zeitart = Nothing
        Dim Drow, Drow3 As DataRow
        ' Looks in the cache first. The scan has no Exit For, so if the collection holds the same
        ' number twice, the last match is returned.
        If Not ACl_Zeitart Is Nothing Then
            'Suchen, ob Zeitart bereits im CL
            For I = 1 To ACl_Zeitart.Count
                Cl_T925Zeitart = ACl_Zeitart(I)
                If Cl_T925Zeitart.Nr = AZeitart Then R_T925Zeitart = Cl_T925Zeitart
            Next
        End If
        ' Only on a cache miss is T925 queried. If the number is unknown, the global parameter
        ' "ZeitartArbeit" read through T900Get provides the time-type number to load instead.
        If R_T925Zeitart Is Nothing Then
            'Wenn Zeitart nicht im CL gefunden - aus Tabelle lesen
            Drow = T925_Get(AZeitart)
            'Wenn KEINE Zeitart gefunden - ZeitartArbeit lesen
            If Drow Is Nothing Then
                Dim GLOk As CLA_GlobalPar = T900Get("ZeitartArbeit")
                Drow = T925_Get(GLOk.Value)
            End If
            'Wenn jetzt eine Zeitart gefunden, diese verwenden
            If Not Drow Is Nothing Then
                ' Required columns are copied directly. Kategorie and LAZuschl are optional and
                ' are set only when their columns are not DBNull.
                R_T925Zeitart = New CLA_T925Zeitart
                R_T925Zeitart.Nr = Drow("T925_Nr")
                R_T925Zeitart.Gruppe = Drow("T925_Gruppe")
                R_T925Zeitart.RoundGrp = Drow("T925_RundGrp")
                R_T925Zeitart.RoundVal = Drow("T925_RundWert")
                R_T925Zeitart.GLRel = Drow("t925_GLRel")
                R_T925Zeitart.Lohnart = Drow("t925_la")
                R_T925Zeitart.Anzeige = Drow("T925_Anzeige")
                R_T925Zeitart.AnzeigeBasKal = Drow("T925_AnzeigeBasKal")
                R_T925Zeitart.Farbe = Drow("T925_Farbe")
                R_T925Zeitart.Bez = Drow("T925_Bez")
                R_T925Zeitart.RegelAz = Drow("T925_RegelAz")
                R_T925Zeitart.Arbeitstag = Drow("T925_Arbeitstag")
                R_T925Zeitart.FAVerteilung = Drow("T925_FAVerteilung")
                If Not Drow("T925_Kategorie") Is DBNull.Value Then R_T925Zeitart.Kategorie = Drow("T925_Kategorie")
                If Not Drow("T925_LAZuschl") Is DBNull.Value Then R_T925Zeitart.LAZuschl = Drow("T925_LAZuschl")
            End If
            ' If neither the requested nor the fallback time type exists, a stub with Nr "000000",
            ' group "30" and rounding group "A" is used, so the method never returns Nothing.
            If R_T925Zeitart Is Nothing Then
                R_T925Zeitart = New CLA_T925Zeitart
                R_T925Zeitart.Nr = "000000"
                R_T925Zeitart.Gruppe = "30"
                R_T925Zeitart.RoundGrp = "A"
            End If
            'Nachsehen, ob ZG Defaults da sind
            Drow3 = T926_Get(R_T925Zeitart.Gruppe)
            ' Defaults of the time-type group come from T926 for Gruppe: short code, type, kind,
            ' five function and parameter pairs, rounding values, target time and actual-time
            ' relevance. Without a T926 row these fields keep their defaults.
            If Not Drow3 Is Nothing Then
                R_T925Zeitart.KurzKn = Drow3("T926_KurzKn")
                R_T925Zeitart.Typ = Drow3("T926_Typ")
                R_T925Zeitart.Art = Drow3("T926_Art")
                R_T925Zeitart.Fkt1 = Drow3("T926_FunkAuf_01")
                R_T925Zeitart.Fkt1Par = Drow3("T926_FunkPar_01")
                R_T925Zeitart.Fkt2 = Drow3("T926_FunkAuf_02")
                R_T925Zeitart.Fkt2Par = Drow3("T926_FunkPar_02")
                R_T925Zeitart.Fkt3 = Drow3("T926_FunkAuf_03")
                R_T925Zeitart.Fkt3Par = Drow3("T926_FunkPar_03")
                R_T925Zeitart.Fkt4 = Drow3("T926_FunkAuf_04")
                R_T925Zeitart.Fkt4Par = Drow3("T926_FunkPar_04")
                R_T925Zeitart.Fkt5 = Drow3("T926_FunkAuf_05")
                R_T925Zeitart.Fkt5Par = Drow3("T926_FunkPar_05")

                R_T925Zeitart.RundG = Drow3("T926_Rund_G")
                R_T925Zeitart.RundK = Drow3("T926_Rund_K")
                R_T925Zeitart.SollZeit = Drow3("T926_Sollzeit")
                R_T925Zeitart.IstZeitRel = Drow3("T926_IstZeitRel")
            End If
            ' The resolved entry is cached, so later calls with the same number return this object
            ' without a query. A fallback entry is cached under its own Nr, so a later call for
            ' the missing number misses the cache and queries again. With ACl_Zeitart Nothing,
            ' every call goes to the database.
            If Not ACl_Zeitart Is Nothing Then
                ACl_Zeitart.Add(R_T925Zeitart, Nothing, Nothing, Nothing)
            End If
        End If
        Return R_T925Zeitart
    End Function
    ''' <summary>
    ''' Read Zeitartdaten in datarow
    ''' </summary>
    ''' <param name="AZeitart">Zeitart</param>
    ''' <returns>Datarow</returns>
    Private Shared Function T925_Get(ByRef AZeitart As String) As DataRow
        ' Returns the first row for the company and time-type number, or Nothing when there is no
        ' row or GetSqlRef reports failure.
        Dim R_Datarow As DataRow = Nothing
        Dim Da As Object = Nothing
        Dim MyDatas As DataSet = Nothing
        Dim MyDataTable As DataTable
        Dim Sql As String = ""

        Sql = "Select * from T925_Zeitarten where "
        Sql = Sql & "T925_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        Sql = Sql & "T925_NR = '" & Replace(AZeitart, "'", "''") & "' "
        If GetSqlRef("T925_Zeitarten", Sql, MyDatas, Da, Nothing) Then
            MyDataTable = MyDatas.Tables("T925_Zeitarten")
            If MyDataTable.Rows.Count > 0 Then R_Datarow = MyDataTable.Rows(0)
        End If
        Return R_Datarow
    End Function
    ''' <summary>
    ''' Alle Zeitarten lesen
    ''' </summary>
    ''' <returns>Collection Zeitarten</returns>
    Public Shared Function LoadTimeTypes() As CollectionVars
        Dim Cls As New CollectionVars("")
        Dim Da As Object = Nothing
        Dim MyDatas As DataSet
        Dim MyDataTable As DataTable
        Dim Drow As DataRow
        ' The list query has no company condition and is ordered by group, then number. Each
        ' number is then resolved through T925GetZeitart, whose T925_Get query filters by company.
        Dim Sql As String = "Select *  from T925_Zeitarten ORDER BY T925_Gruppe,T925_NR"
        Dim ZA As CLA_T925Zeitart
        Dim I As Integer
        ZA = New CLA_T925Zeitart
        ' Passed to T925GetZeitart as its cache, so each resolved time type is stored for the rest
        ' of this loop.
        Dim Cl_T925Zeitart As New Collection
        MyDatas = ContentFormatter.GetDataSql("T925_Zeitarten", Sql, Da, Nothing, "", Nothing)
        MyDataTable = MyDatas.Tables("T925_Zeitarten")
        For I = 0 To MyDataTable.Rows.Count - 1
            Drow = MyDataTable.Rows(I)
            ZA = T925GetZeitart(Drow("T925_Nr"), Cl_T925Zeitart)
            ' Stored in CollectionVars under the resolved Nr, which is the fallback's number when
            ' the row's own number could not be resolved.
            Cls.Put(ZA, ZA.Nr)
        Next
        Return Cls
    End Function
    ''' <summary>
    ''' read a single Zeitartgruppe by ID
    ''' </summary>
    ''' <param name="AZAGruppe">ID</param>
    ''' <returns>Datarow</returns>
    Private Shared Function T926_Get(ByRef AZAGruppe As String) As DataRow
        ' Returns the first T926 group row for the company and group number, or Nothing when there
        ' is none or the query fails.
        Dim R_Datarow As DataRow = Nothing
        Dim Da As Object = Nothing
        Dim MyDatas As DataSet = Nothing
        Dim MyDataTable As DataTable
        Dim Sql As String = ""

        Sql = "Select * from T926_Zeitarten_GR where "
        Sql = Sql & "T926_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        Sql = Sql & "T926_NR = '" & Replace(AZAGruppe, "'", "''") & "' "
        If GetSqlRef("T926_Zeitarten_GR", Sql, MyDatas, Da, Nothing) Then
            MyDataTable = MyDatas.Tables("T926_Zeitarten_GR")
            If MyDataTable.Rows.Count > 0 Then R_Datarow = MyDataTable.Rows(0)
        End If
        Return R_Datarow
    End Function
#End Region
#Region "Gleitzeit"
    ''' <summary>
    ''' Data for a Gleitzeit
    ''' </summary>
    ''' <param name="AGlKtoTyp">Typ </param>
    ''' <param name="AGlMinMax">MinMaxNr</param>
    ''' <param name="AGlStdGeh">Gleitzeit Nr Stdgehalt</param>
    ''' <returns>Gleitzeitdefinition</returns>
    Public Shared Function T948_GetCLAGleitZeit(ByRef AGlKtoTyp As String, ByRef AGlMinMax As String, ByRef AGlStdGeh As String) As CLA_Gleitzeit
        ' The three identifiers are always copied into the result. The limit values and rate
        ' settings are filled only when their T947 and T948 rows exist.
        Dim CLA_Gleitzeit As New CLA_Gleitzeit
        Dim Drow As DataRow
        CLA_Gleitzeit.GlKontoTyp = AGlKtoTyp
        CLA_Gleitzeit.GlMinMaxNr = AGlMinMax
        CLA_Gleitzeit.GlStdGehNr = AGlStdGeh
        ' The min/max row supplies minimum, maximum and reduction values. When it is missing,
        ' those fields keep the CLA_Gleitzeit defaults.
        Drow = T947Get(AGlMinMax)
        If Not Drow Is Nothing Then
            CLA_Gleitzeit.GlMin = Drow("T947_GlMin")
            CLA_Gleitzeit.GlMax = Drow("T947_GlMax")
            CLA_Gleitzeit.GlRed = Drow("T947_GlRed")
        End If
        Drow = T948Get(AGlStdGeh)
        If Not Drow Is Nothing Then
            CLA_Gleitzeit.Stg = Drow("T948_Stg")
            ' An empty Stg from T948 is replaced by "T", so callers never see an empty value here
            ' once a T948 row was found.
            If CLA_Gleitzeit.Stg.Length = 0 Then
                CLA_Gleitzeit.Stg = "T"
            End If
            CLA_Gleitzeit.GlStdGeh = Drow("T948_StdGeh")
            CLA_Gleitzeit.GlSchwell = Drow("T948_StdSchwell")
            CLA_Gleitzeit.GlFunktion = Drow("T948_Funktion")
        End If
        Return CLA_Gleitzeit
    End Function
#End Region
End Class
