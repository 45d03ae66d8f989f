' Builds and runs SQL statements against the time-recording tables. It inserts, updates and
' deletes T944 day-type rows, deletes T945 flexitime-account rows, inserts T949 rows, reads one
' row from T947 or T948 by number, and fetches the latest TA50 entry or T951 booking of a day.
' Every statement is filtered or stamped with the current company number, and writes also store
' the current user and a timestamp text from DaltetecHelper.GetDate. The T951 day functions work
' together: T951GetTagId decides from the last booking and a new timestamp which working day a
' booking belongs to and hands boundary cases to T951TagIdCheck, while T951TagIdCalc decides from
' a timestamp alone. Each of these three re-reads the night-shift mode from the T900 settings into
' the shared SysVar.G_TagIdNS before using it. Option Strict Off is what lets Object values be
' compared with strings, day text be assigned to Date variables and Dispose be called on an
' Object-typed adapter.
Option Strict Off
Option Explicit On
Imports Advantage.Data.Provider


Partial Public Class TimeRecordData

    ''' <summary>
    ''' Text für SQL-Literal aufbereiten (Hochkomma verdoppeln)
    ''' </summary>
    Private Shared Function SqlText(ByVal AText As String) As String
        ' Doubling each single quote keeps text inside a quoted SQL literal, for example it's
        ' becomes it''s; every free-text argument below passes through here, while numbers and the
        ' company number are appended as they are.
        Return Replace(AText, "'", "''")
    End Function

    ''' <summary>
    ''' Feiertag Insert
    ''' </summary>
    Public Shared Function T944Insert(ByVal APersNr As Long, _
                          ByVal ADatum As Date, _
                          ByVal ALfdNr As Integer, _
                          ByVal ABez As String, _
                          ByVal ALohnart As String, _
                          ByVal AKontoKn As String, _
                          ByVal AIstZeitKn As String, _
                          ByVal ATyp As String, _
                          ByVal AUlKonto As String, _
                          ByVal ADauerVon As Double, _
                          ByVal ADauerBis As Double, _
                          ByVal AZeitVon As Object, _
                          ByVal AZeitBis As Object, _
                          ByVal AGenehmigung As Boolean, _
                          ByVal AAktiv As Boolean) As Boolean


        '******************************************
        ' T944 Tabelle aktualisieren
        '******************************************
        Dim b As System.Boolean = True
        ' Adds one day-type row keyed by company, personnel number, date and running number and
        ' returns True, or False after the failing statement has been logged.
        Dim dbCmd As System.Data.IDbCommand = Nothing
        Dim sSql As String
        Dim NowTxt As String = ""
        Dim ADatumTes As String

        ' GetDate format 3 is applied to Now for the audit columns and format 5 to the entry date;
        ' T944Update and T944Del compare T944_Datum against the same format-5 day text, so all
        ' three must produce it the same way.
        NowTxt = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        'Datum als Text
        ADatumTes = DaltetecHelper.GetDate(5, ADatum, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' The Boolean flags are written as the integer literals 1 and 0.
        Dim iAktiv As Integer = 0
        If AAktiv = True Then iAktiv = 1
        Dim iGenehmig As Integer = 0
        If AGenehmigung = True Then iGenehmig = 1

        sSql = "Insert into T944_Tagestypen ("
        sSql = sSql & " T944_FirmaNr"
        sSql = sSql & ",T944_Nr"
        sSql = sSql & ",T944_Datum"
        sSql = sSql & ",T944_LfdNr"
        sSql = sSql & ",T944_Bez"
        sSql = sSql & ",T944_Lohnart"
        sSql = sSql & ",T944_KontoKn"
        sSql = sSql & ",T944_IstzeitKn"
        sSql = sSql & ",T944_Typ"
        sSql = sSql & ",T944_UlKonto"
        sSql = sSql & ",T944_DauerVon"
        sSql = sSql & ",T944_DauerBis"
        sSql = sSql & ",T944_ZeitVon"
        sSql = sSql & ",T944_ZeitBis"

        sSql = sSql & ",T944_Genehmigung"
        sSql = sSql & ",T944_Aktiv"
        sSql = sSql & ",T944_Aenderung"  'neu
        sSql = sSql & ",T944_Anlage"  'neu
        sSql = sSql & ",T944_User"
        sSql = sSql & " ) Values ("
        sSql = sSql & "'" & SystemConfig.G_Comp.Nr & "'"
        sSql = sSql & "," & APersNr.ToString
        sSql = sSql & ",'" & ADatumTes & "'"
        sSql = sSql & "," & ALfdNr.ToString
        sSql = sSql & ",'" & SqlText(ABez) & "'"
        sSql = sSql & ",'" & SqlText(ALohnart) & "'"
        sSql = sSql & ",'" & SqlText(AKontoKn) & "'"
        sSql = sSql & ",'" & SqlText(AIstZeitKn) & "'"
        sSql = sSql & ",'" & SqlText(ATyp) & "'"
        sSql = sSql & ",'" & SqlText(AUlKonto) & "'"
        ' Double.ToString follows the current culture, so a decimal comma is turned into the point
        ' SQL expects, for example 7,5 becomes 7.5; a value already formatted with a point passes
        ' unchanged.
        sSql = sSql & "," & Replace(ADauerVon.ToString, ",", ".")
        sSql = sSql & "," & Replace(ADauerBis.ToString, ",", ".")
        ' A start time that is DBNull or exactly the text 00:00:00 is stored as NULL, so midnight
        ' itself cannot be kept as a time; any other value is quoted as text, and the Object is
        ' compared with the string by late binding.
        If AZeitVon IsNot DBNull.Value Then
            If AZeitVon = "00:00:00" Then
                sSql = sSql & ",NULL"
            Else
                sSql = sSql & ",'" & SqlText(AZeitVon) & "'"
            End If
        Else
            sSql = sSql & ",NULL"
        End If
        ' The end time follows the same NULL rule as the start time.
        If AZeitBis IsNot DBNull.Value Then
            If AZeitBis = "00:00:00" Then
                sSql = sSql & ",NULL"
            Else
                sSql = sSql & ",'" & SqlText(AZeitBis) & "'"
            End If
        Else
            sSql = sSql & ",NULL"
        End If
        sSql = sSql & "," & iGenehmig.ToString
        sSql = sSql & "," & iAktiv.ToString
        sSql = sSql & ",'" & NowTxt & "'"
        ' Creation and change timestamps receive the identical time text on insert.
        sSql = sSql & ",'" & NowTxt & "'"
        sSql = sSql & ",'" & SystemConfig.G_User.UserId & "'"
        sSql = sSql & ")"

        ' The row count from ExecuteNonQuery is not checked; only an exception turns the result to
        ' False.
        Try
            dbCmd = SysVar.DBCon.CreateCommand
            dbCmd.CommandText = sSql
            dbCmd.ExecuteNonQuery()
        Catch ex As Exception
            ' A failed insert is logged, with the full statement text, and gives False; it is not
            ' rethrown.
            RaiseEvent OnLog("ks001.T944Insert", "IztErrLog", Now.ToString & "  --  Fehler bei ks001.T944Insert  Nr>" & APersNr.ToString & " Tag: " & ADatumTes & "  " & sSql)
            b = False
        End Try
        ' The command is disposed on both paths; it stays Nothing only when CreateCommand itself
        ' threw.
        If dbCmd IsNot Nothing Then dbCmd.Dispose()
        Return b
    End Function

    ''' <summary>
    ''' Feiertag Update
    ''' </summary>
    Public Shared Function T944Update(ByVal APersNr As Long, _
                          ByVal ADatum As Date, _
                          ByVal ALfdNr As Integer, _
                          ByVal ABez As String, _
                          ByVal ALohnart As String, _
                          ByVal AKontoKn As String, _
                          ByVal AIstZeitKn As String, _
                          ByVal ATyp As String, _
                          ByVal AUlKonto As String, _
                          ByVal ADauerVon As Double, _
                          ByVal ADauerBis As Double, _
                          ByVal AZeitVon As Object, _
                          ByVal AZeitBis As Object, _
                          ByVal AGenehmigung As Boolean, _
                          ByVal AAktiv As Boolean, _
                          ByVal AOldLfdnNr As Integer) As Boolean


        '******************************************
        ' T944 Tabelle aktualisieren
        '******************************************
        Dim b As System.Boolean = True
        ' Rewrites every non-key column of one day-type row found by company, personnel number,
        ' date and the previous running number AOldLfdnNr, and leaves the creation timestamp
        ' untouched.
        Dim dbCmd As System.Data.IDbCommand = Nothing
        Dim sSql As String
        Dim NowTxt As String = ""
        Dim ADatumTes As String

        NowTxt = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        'Datum als Text
        ADatumTes = DaltetecHelper.GetDate(5, ADatum, SysVar.G_SepDate, SysVar.G_SepTime, True)

        Dim iAktiv As Integer = 0
        If AAktiv = True Then iAktiv = 1
        Dim iGenehmig As Integer = 0
        If AGenehmigung = True Then iGenehmig = 1

        sSql = "Update T944_Tagestypen Set "
        sSql = sSql & " T944_Bez = '" & SqlText(ABez) & "'"
        ' T944_Lfdnr receives the new number while the where clause still matches on AOldLfdnNr,
        ' so the running number can be changed in the same statement; passing the same value twice
        ' leaves it as it was.
        sSql = sSql & ",T944_Lfdnr = " & ALfdNr.ToString
        sSql = sSql & ",T944_Lohnart= '" & SqlText(ALohnart) & "'"
        sSql = sSql & ",T944_KontoKn= '" & SqlText(AKontoKn) & "'"
        sSql = sSql & ",T944_IstzeitKn= '" & SqlText(AIstZeitKn) & "'"
        sSql = sSql & ",T944_Typ= '" & SqlText(ATyp) & "'"
        sSql = sSql & ",T944_UlKonto= '" & SqlText(AUlKonto) & "'"
        sSql = sSql & ",T944_DauerVon = " & Replace(ADauerVon.ToString, ",", ".")
        sSql = sSql & ",T944_DauerBis= " & Replace(ADauerBis.ToString, ",", ".")
        ' Start and end times follow the insert rule: DBNull or 00:00:00 becomes NULL.
        If AZeitVon IsNot DBNull.Value Then
            If AZeitVon = "00:00:00" Then
                sSql = sSql & ",T944_ZeitVon= NULL"
            Else
                sSql = sSql & ",T944_ZeitVon= '" & SqlText(AZeitVon) & "'"
            End If
        Else
            sSql = sSql & ",T944_ZeitVon= NULL"
        End If
        If AZeitBis IsNot DBNull.Value Then
            If AZeitBis = "00:00:00" Then
                sSql = sSql & ",T944_ZeitBis= NULL"
            Else
                sSql = sSql & ",T944_ZeitBis= '" & SqlText(AZeitBis) & "'"
            End If
        Else
            sSql = sSql & ",T944_ZeitBis= NULL"
        End If
        sSql = sSql & ",T944_Genehmigung = " & iGenehmig.ToString
        sSql = sSql & ",T944_Aktiv = " & iAktiv.ToString
        sSql = sSql & ",T944_Aenderung= '" & NowTxt & "'"
        sSql = sSql & ",T944_User= '" & SystemConfig.G_User.UserId & "'"
        sSql = sSql & " where "
        sSql = sSql & " T944_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        sSql = sSql & " and T944_Nr = " & APersNr.ToString
        sSql = sSql & " and T944_Datum = '" & ADatumTes & "'"
        sSql = sSql & " and T944_LfdNr = " & AOldLfdnNr.ToString
        ' When no row matches the key the statement still succeeds and True is returned, since the
        ' affected-row count is ignored; an exception is logged with the full statement and gives
        ' False.
        Try
            dbCmd = SysVar.DBCon.CreateCommand
            dbCmd.CommandText = sSql
            dbCmd.ExecuteNonQuery()
        Catch ex As Exception
            RaiseEvent OnLog("ks001.T944Insert", "IztErrLog", Now.ToString & "  --  Fehler bei ks001.T944Update  Nr>" & APersNr.ToString & " Tag: " & ADatumTes & "  " & sSql)
            b = False
        End Try
        If dbCmd IsNot Nothing Then dbCmd.Dispose()
        Return b
    End Function

    ''' <summary>
    ''' Feiertag löschen
    ''' </summary>
    Public Shared Function T944Del(ByVal APersNr As Long, ByVal ADatum As Date, ByVal ALfdNr As Integer) As Boolean
        ' Deletes the single day-type row for the given date and running number of the current
        ' company and person.
        Dim dbCmd As System.Data.IDbCommand = Nothing
        Dim sSql As String
        Dim ADatumTes As String
        Dim Ret As Boolean = True

        'Datum als Text
        ADatumTes = DaltetecHelper.GetDate(5, ADatum, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' The command is created before the Try, so a failure here propagates to the caller
        ' instead of returning False; statement errors raise OnErrorMsg with message code M0028
        ' and return False.
        dbCmd = SysVar.DBCon.CreateCommand

        Try
            sSql = "Delete T944_Tagestypen where "
            sSql = sSql & " T944_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
            sSql = sSql & " and T944_Nr = " & APersNr.ToString
            sSql = sSql & " and T944_Datum = '" & ADatumTes & "'"
            sSql = sSql & " and T944_LfdNr = " & ALfdNr.ToString

            dbCmd.CommandText = sSql
            dbCmd.ExecuteNonQuery()

        Catch ex As Exception
            Ret = False
            RaiseEvent OnErrorMsg("ks001.T944Del", ex, "ks001.T944Del", "M0028", "", "", Nothing)
        End Try
        ' No Nothing check is needed because reaching this line means CreateCommand succeeded.
        dbCmd.Dispose()
        Return Ret
    End Function

    ''' <summary>
    ''' Gleitzeitkonto löschen
    ''' </summary>
    Public Shared Function T945Del(ByVal ADay As Date, _
                                  ByRef APersNr As Long, _
                                  ByVal AGlTyp As String, _
                                  ByVal AVorgang As String) As Boolean
        ' Deletes the flexitime-account rows of one person, one process code and one day,
        ' optionally narrowed to one account; APersNr is passed ByRef but only read.
        Dim dbCmd As System.Data.IDbCommand = Nothing
        Dim sSql As String
        Dim ADatumTes As String
        Dim Ret As Boolean = True
        Dim myGlTyp As String = AGlTyp


        'Wenn Typ = 0 dann nichts löschen
        If AGlTyp = "0" Then Return Ret
        'Standardwerte in LAK_Konto übersetzen
        If AGlTyp = "1" Then myGlTyp = "FLEX"
        ' Types 1 and 2 both map to the account FLEX; any other non-empty value is used as the
        ' account name itself, and type 0 has already returned True without touching the table.
        If AGlTyp = "2" Then myGlTyp = "FLEX"

        'Datum als Text
        ADatumTes = DaltetecHelper.GetDate(5, ADay, SysVar.G_SepDate, SysVar.G_SepTime, True)

        dbCmd = SysVar.DBCon.CreateCommand

        Try
            sSql = "Delete T945_Gleitzeitkonto where "
            sSql = sSql & " T945_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
            sSql = sSql & " and T945_PersNr = " & APersNr.ToString

            'bei delOutDays nicht vorhanden
            If AGlTyp.Length > 0 Then
                ' With an empty type no account filter is added, so rows of every account for that
                ' person, process and day are deleted.
                sSql = sSql & " and T945_LAKonto = '" & SqlText(myGlTyp) & "'"
            End If

            sSql = sSql & " and T945_Vorgang = '" & SqlText(AVorgang) & "'"
            ' T945_Datum is turned into SQL Server style 104 text (dd.mm.yyyy) and compared with
            ' the format-5 day text, so rows match only when GetDate format 5 yields that same
            ' layout; comparing text also ignores any time part of the stored value.
            sSql = sSql & " and Convert(nvarchar(10),T945_Datum,104) = '" & ADatumTes & "'"


            dbCmd.CommandText = sSql
            dbCmd.ExecuteNonQuery()

        Catch ex As Exception
            Ret = False
            RaiseEvent OnErrorMsg("ks001.T945Del", ex, "ks001.T945Del", "M0028", "", "", Nothing)
        End Try
        dbCmd.Dispose()
        Return Ret
    End Function
    ''' <summary>
    ''' dataRow eines Gleitzeitprofile lesen 
    ''' </summary>
    Public Shared Function T947Get(ByRef AGlMinMax As String) As DataRow
        ' Returns the first T947 row with the given number for the current company, or Nothing
        ' when there is no dataset, no table or no row; the returned row still belongs to its
        ' DataTable, which is not disposed here, and the ByRef argument is only read.
        Dim dataRow As System.Data.DataRow = Nothing
        Dim sSql As String
        Dim Da As Object = Nothing
        Dim ds As System.Data.DataSet = Nothing
        Dim myTabl As System.Data.DataTable = Nothing
        Dim drow As DataRow = Nothing

        sSql = "Select * from T947_GleitMinMax where "
        sSql = sSql & " T947_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        sSql = sSql & " T947_Nr = '" & SqlText(AGlMinMax) & "'"

        ds = ContentFormatter.GetDataSql("T947_GleitMinMax", sSql, Da, Nothing, "", Nothing)
        If ds IsNot Nothing Then
            myTabl = ds.Tables("T947_GleitMinMax")
            If myTabl IsNot Nothing Then
                If myTabl.Rows.Count > 0 Then dataRow = myTabl.Rows(0)
            End If
        End If

        Return dataRow

    End Function
    ''' <summary>
    ''' Datarow eines Gleitstundengehaltes lesen 
    ''' </summary>
    Public Shared Function T948Get(ByRef AGlStdGehalt As String) As System.Data.DataRow

        ' Same lookup as T947Get for a T948 row: the first match for the current company and
        ' number, or Nothing.
        Dim dataRow As System.Data.DataRow = Nothing
        Dim sSql As String
        Dim Da As Object = Nothing
        Dim ds As System.Data.DataSet = Nothing
        Dim myTabl As System.Data.DataTable = Nothing
        Dim drow As DataRow = Nothing

        sSql = "Select * from T948_GleitStdGehalt where "
        sSql = sSql & " T948_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and "
        sSql = sSql & " T948_Nr = '" & SqlText(AGlStdGehalt) & "'"

        ds = ContentFormatter.GetDataSql("T948_GleitStdGehalt", sSql, Da, Nothing, "", Nothing)
        If ds IsNot Nothing Then
            myTabl = ds.Tables("T948_GleitStdGehalt")
            If myTabl IsNot Nothing Then
                If myTabl.Rows.Count > 0 Then dataRow = myTabl.Rows(0)
            End If
        End If

        Return dataRow
    End Function



    Public Shared Function T949Insert(ByRef APersNr As Long,
                                 ByVal APeriode As String,
                                 ByVal ARaz As Double) As Boolean

        ' Adds one T949 row for a person and period: the period is stored as quoted text and ARaz
        ' with a point as decimal separator, for example 38,5 becomes 38.5, while T949_AE is
        ' written as an empty string.
        Dim ret As Boolean = True
        Dim sSql As String
        Dim Da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dTable As DataTable = Nothing
        Dim NowTxt As String
        Dim dbCmd As System.Data.IDbCommand = Nothing


        NowTxt = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sSql = "Insert into T949_RegelAz( "
        sSql = sSql & " T949_FirmaNr"
        sSql = sSql & ",T949_PersNr"
        sSql = sSql & ",T949_Periode"
        sSql = sSql & ",T949_RegelAz"
        sSql = sSql & ",T949_AE"
        sSql = sSql & ",T949_Aenderung"  'neu
        sSql = sSql & ",T949_Anlage"  'neu
        sSql = sSql & ",T949_User"
        sSql = sSql & ") Values ( "
        sSql = sSql & "'" & SystemConfig.G_Comp.Nr & "'"
        sSql = sSql & "," & APersNr.ToString
        sSql = sSql & ",'" & SqlText(APeriode) & "'"
        sSql = sSql & "," & Replace(ARaz.ToString, ",", ".")
        sSql = sSql & ",'" & "" & "'"
        sSql = sSql & ",'" & NowTxt & "' "
        sSql = sSql & ",'" & NowTxt & "' "
        sSql = sSql & ",'" & SystemConfig.G_User.UserId & "'"
        sSql = sSql & ");"

        Try
            dbCmd = SysVar.DBCon.CreateCommand
            dbCmd.CommandText = sSql
            dbCmd.ExecuteNonQuery()
        Catch ex As Exception
            ret = False
            ' On failure the statement text is put into SystemConfig.GCLV_Msg under _Msg1 before
            ' OnErrorMsg is raised with MSG0029, and False is returned.
            SystemConfig.GCLV_Msg.Put(sSql, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.T949Insert", ex, "ks001.T949Insert", "MSG0029", "", "", Nothing)
        End Try

        If dbCmd IsNot Nothing Then dbCmd.Dispose()

        Return ret

    End Function


#Region "T050 Tarif "

    Public Shared Function TA50LastFA(ByVal APersnr As Long, ByVal ADatumTS As Date, ByVal ABelegNr As String, _
                               Optional ByRef ASqlCmd As System.Data.IDbCommand = Nothing) As System.Data.DataRow

        ' Finds the most recent TA50 entry for the person and document number that lies strictly
        ' before ADatumTS on the same day, or Nothing; the optional command is handed through to
        ' GetDataSql.
        Dim dataRow As System.Data.DataRow = Nothing
        Dim Da As Object = Nothing
        Dim ds As System.Data.DataSet = Nothing
        Dim myTabl As System.Data.DataTable = Nothing
        Dim sSql As String
        ' Both texts come from the same ADatumTS: format 3 for the earlier-than comparison on
        ' TA50_DatumTS and format 5 for the day match on TA50_TagId.
        Dim NowTxt As String = DaltetecHelper.GetDate(3, ADatumTS, SysVar.G_SepDate, SysVar.G_SepTime, True)
        Dim NowTag As String = DaltetecHelper.GetDate(5, ADatumTS, SysVar.G_SepDate, SysVar.G_SepTime, True)

        sSql = ""
        sSql &= " Select top (1) * from dbo.TA50_FAErfassung"
        sSql &= " where TA50_Persnr =" & APersnr.ToString & " "
        sSql &= " and TA50_BelegNr ='" & SqlText(ABelegNr) & "' "
        sSql &= " and TA50_DatumTS < '" & NowTxt & "' "
        sSql &= " and TA50_TagId = '" & NowTag & "' "
        sSql &= " and TA50_firmaNR='" & SystemConfig.G_Comp.Nr & "' "
        ' Sorting descending with top (1) picks the latest qualifying entry; an entry exactly at
        ' ADatumTS is excluded by the strict less-than.
        sSql &= " order by TA50_DatumTS desc"

        ds = ContentFormatter.GetDataSql("TA50_FAErfassung", sSql, Da, ASqlCmd, "", Nothing)
        If ds IsNot Nothing Then
            myTabl = ds.Tables("TA50_FAErfassung")
            If myTabl IsNot Nothing Then
                If myTabl.Rows.Count > 0 Then dataRow = myTabl.Rows(0)
            End If
        Else
        End If
        ' The row reference is held in dataRow before the table, dataset and adapter are disposed;
        ' Da is typed Object, so its dispose call is late-bound.
        If myTabl IsNot Nothing Then myTabl.Dispose()
        If ds IsNot Nothing Then ds.Dispose()
        If Da IsNot Nothing Then Da.dispose()
        Return dataRow
    End Function


#End Region
#Region "T951 Buchungen"

    ''' <summary>
    ''' Ist-Zeit eines Tages lesen 
    ''' </summary>
    Public Shared Function T951GetIstZeitTag(ByVal APersNr As Long, _
                                         ByVal ATagId As Date, _
                                         ByRef AIstZeit As Double) As Boolean
        '******************************************
        ' Daten des PersNr,TagId, SatzArt[K,G] lesen
        '******************************************
        Dim Ret As Boolean = False
        ' Sums actual and correction time over all bookings of one person on one day, leaving out
        ' Satzart N, and returns True with the total in AIstZeit.
        Dim sSql As String
        Dim Da As Object = Nothing
        Dim ds As System.Data.DataSet = Nothing
        Dim myTabl As System.Data.DataTable = Nothing
        Dim dataRow As System.Data.DataRow = Nothing
        Dim ATagIdTxt As String

        'convert Tag
        ATagIdTxt = DaltetecHelper.GetDate(5, ATagId, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' AIstZeit is reset first, so it is 0 whenever False is returned.
        AIstZeit = 0.0
        ' Each SUM ignores NULL values, but adding the two sums gives NULL when either is NULL,
        ' which includes the case of no matching booking; the aggregate always returns one row, so
        ' that NULL, not an empty table, yields False. Example: IstZeit 4 and 3.5 with KorZeit 0
        ' and 0.25 gives 7.75.
        sSql = " Select (sum(T951_IstZeit) + sum(T951_KorZeit) ) as IstZeit"
        sSql = sSql & " from dbo.T951_Buchungsdaten"
        sSql = sSql & " where "
        sSql = sSql & " T951_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        sSql = sSql & " and T951_PersNr = " & APersNr.ToString
        sSql = sSql & " and T951_TagId = '" & ATagIdTxt & "'"
        sSql = sSql & " and T951_Satzart <>'N'"

        ds = ContentFormatter.GetDataSql("T951_Buchungsdaten", sSql, Da, Nothing, "", Nothing)
        If ds IsNot Nothing Then
            myTabl = ds.Tables("T951_Buchungsdaten")
            If myTabl IsNot Nothing Then
                If myTabl.Rows.Count > 0 Then
                    dataRow = myTabl.Rows(0)
                    If dataRow("IstZeit") IsNot DBNull.Value Then
                        AIstZeit = dataRow("IstZeit")
                        Ret = True
                    End If
                End If
            End If
        End If


        Return Ret

    End Function

    Public Shared Function T951GetTagId(ByVal adr_t951last As DataRow, ByVal ATSAct As DateTime, ByVal ASa As String) As String

        ' Returns, as format-5 day text, the working day to which a booking at ATSAct with record
        ' type ASa belongs, judged against the person's last booking row adr_t951last.
        Dim NowTxt As String
        Dim dTemp As Date
        Dim ts As TimeSpan
        Dim tsL As TimeSpan
        Dim NewTagId As Date
        Dim NowTagId As Date = ATSAct

        ' The night-shift mode is reloaded from the T900 setting on every call and stored in the
        ' shared SysVar.G_TagIdNS; Val turns a missing or non-numeric setting into 0, and only the
        ' values 0 and 1 are handled below.
        SysVar.G_TagIdNS = CInt(Val(T900GetValue(SysVar.cGPTagIdNS)))
        ' The last booking's day text is split at positions 1–2, 4–5 and 7–10 and rebuilt into a
        ' Date from those parts alone, so ts.Days counts whole days from that date to ATSAct.
        NowTxt = DaltetecHelper.GetDate(5, adr_t951last("T951_DatumTs"), SysVar.G_SepDate, SysVar.G_SepTime, True)
        dTemp = DaltetecHelper.SetDate(Mid(NowTxt, 1, 2),
                                Mid(NowTxt, 4, 2),
                                Mid(NowTxt, 7, 4),
                                SysVar.G_SepDate, SysVar.G_SepTime, False)
        ts = NowTagId.Subtract(dTemp)

        ' tsL is the plain gap between the last booking and ATSAct, used for the 270-minute (4.5
        ' hour) rule.
        tsL = NowTagId.Subtract(adr_t951last("T951_DatumTs"))
        ' Example: last booking on day 1 and ATSAct at 06:00 on day 2 gives ts of 1 day 6 hours,
        ' so Case 1 applies; ATSAct at 23:30 on day 1 gives Case 0.
        Select Case ts.Days
            Case 0  '## last tagid is actual tagid
                ' By default the last booking's day is kept; only a K record can change it in this
                ' case.
                NewTagId = adr_t951last("T951_TagId")
                If ASa = "K" Then
                    ' A K record first takes ATSAct's own day, with the day text converted to Date
                    ' implicitly; any mode other than 0 or 1 keeps that day.
                    NewTagId = DaltetecHelper.GetDate(5, NowTagId, SysVar.G_SepDate, SysVar.G_SepTime, True)
                    ' In mode 0 a gap under 270 minutes falls back to the last booking's day; in
                    ' mode 1 the same short gap keeps the last day and a longer one is decided by
                    ' T951TagIdCheck.
                    Select Case SysVar.G_TagIdNS
                        Case 0
                            If tsL.TotalMinutes < 270.0 Then NewTagId = adr_t951last("T951_TagId")
                        Case 1
                            If tsL.TotalMinutes < 270.0 Then NewTagId = adr_t951last("T951_TagId") Else NewTagId = T951TagIdCheck(adr_t951last("T951_DatumTS"), adr_t951last("T951_Satzart"), NowTagId)
                    End Select
                End If
            Case 1
                ' Last booking on the previous day: with no record type given, a last K or A
                ' booking hands the decision to T951TagIdCheck and anything else takes ATSAct's
                ' day; a K record always uses T951TagIdCheck; any other record type takes ATSAct's
                ' day after a G booking and otherwise uses T951TagIdCheck.
                If ASa.Length = 0 Then
                    Select Case adr_t951last("T951_Satzart")
                        Case "K", "A"
                            NewTagId = T951TagIdCheck(adr_t951last("T951_DatumTS"), adr_t951last("T951_Satzart"), NowTagId)
                        Case Else
                            NewTagId = NowTagId

                    End Select
                Else
                    If ASa = "K" Then
                        NewTagId = T951TagIdCheck(adr_t951last("T951_DatumTS"), adr_t951last("T951_Satzart"), NowTagId)
                    Else
                        If adr_t951last("T951_Satzart") = "G" Then
                            NewTagId = NowTagId
                        Else
                            NewTagId = T951TagIdCheck(adr_t951last("T951_DatumTS"), adr_t951last("T951_Satzart"), NowTagId)

                        End If
                    End If
                End If
            Case Else
                ' Any other day count is checked as if the last booking had been a G; for two or
                ' more days the gap exceeds 270 minutes, so only ATSAct's time of day decides.
                NewTagId = T951TagIdCheck(adr_t951last("T951_DatumTS"), "G", NowTagId)
        End Select
        ' The chosen Date is returned as format-5 day text through assignment to the function
        ' name.
        T951GetTagId = DaltetecHelper.GetDate(5, NewTagId, SysVar.G_SepDate, SysVar.G_SepTime, True)
    End Function

    Public Shared Function T951TagIdCalc(ByVal ATS As Date) As Date
        ' Derives a working day from one timestamp alone: mode 0 moves times up to 270 minutes
        ' into the day to the previous day, mode 1 moves times from 21:00 on to the next day, and
        ' other modes keep the calendar day. Examples: 04:30 in mode 0 gives the previous day
        ' because the test is inclusive, 21:00 in mode 1 gives the next day.
        Dim tsL As TimeSpan
        Dim NowTagId As Date

        SysVar.G_TagIdNS = CInt(Val(T900GetValue(SysVar.cGPTagIdNS)))
        NowTagId = DaltetecHelper.GetDate(5, ATS, SysVar.G_SepDate, SysVar.G_SepTime, False)
        ' tsL is ATS minus the date value obtained from its day text, and is used below as the
        ' time of day.
        tsL = ATS.Subtract(NowTagId)

        If SysVar.G_TagIdNS = 0 Then If tsL.TotalMinutes <= 270 Then NowTagId = NowTagId.AddDays(-1)
        If SysVar.G_TagIdNS = 1 Then If tsL.TotalHours >= 21 Then NowTagId = NowTagId.AddDays(+1)
        Return NowTagId
    End Function

    Public Shared Function T951TagIdCheck(ByVal ALastTS As Date, ByVal ALastSA As String, ByVal ATS As Date) As Date

        ' Decides the working day for ATS from the previous booking's time ALastTS and type
        ' ALastSA, using both the gap since that booking (ts) and ATS's own time of day (tsA).
        Dim NowTagId As Date
        Dim ts As System.TimeSpan
        Dim tsA As System.TimeSpan

        SysVar.G_TagIdNS = CInt(Val(T900GetValue(SysVar.cGPTagIdNS)))
        ts = ATS.Subtract(ALastTS)  'last Day

        NowTagId = DaltetecHelper.GetDate(5, ATS, SysVar.G_SepDate, SysVar.G_SepTime, False)
        tsA = ATS.Subtract(NowTagId)   'actual Day
        ' Mode 0 can only move the day back by one. After a G booking, a gap of at most 270
        ' minutes or ATS no later than 04:30 into its day gives the previous day; for example,
        ' last G at 23:00 and ATS at 02:00 next day is a 180-minute gap. After any other type the
        ' gap limit is 12 hours instead, with the same 04:30 rule.
        If SysVar.G_TagIdNS = 0 Then
            Select Case ALastSA
                Case "G"
                    If ts.TotalMinutes <= 270 Then
                        'Kommt-BDE am Tag 1 Vergezeit <= 4.30 
                        NowTagId = NowTagId.AddDays(-1)
                    Else
                        If tsA.TotalMinutes <= 270 Then
                            'kommst-BDE am Tag 2 Vergezeit < 4.30 -> TagId=tagId-1
                            NowTagId = NowTagId.AddDays(-1)
                        End If
                    End If
                Case Else

                    If ts.TotalHours <= 12 Then
                        NowTagId = NowTagId.AddDays(-1)
                    Else
                        If tsA.TotalMinutes <= 270 Then
                            'kommst-BDE am Tag 2 Vergezeit < 4.30 -> TagId=tagId-1
                            NowTagId = NowTagId.AddDays(-1)
                        End If
                    End If
            End Select

        End If
        ' Mode 1 can only move the day forward by one. After a G booking within 270 minutes, ATS
        ' from 14:00 on counts for the next day; after a longer gap the limit is 18:00 (1080
        ' minutes), inclusive. After any other type ATS must be strictly later than 18:00, so
        ' exactly 18:00 stays on its own day.
        If SysVar.G_TagIdNS = 1 Then
            Select Case ALastSA
                Case "G" '(last Satz = "G")
                    If ts.TotalMinutes <= 270 Then
                        If tsA.TotalHours >= 14 Then NowTagId = NowTagId.AddDays(+1)
                    Else
                        If tsA.TotalMinutes >= 18 * 60 Then NowTagId = NowTagId.AddDays(+1)
                    End If
                Case Else
                    If tsA.TotalMinutes > 18 * 60 Then NowTagId = NowTagId.AddDays(+1)
            End Select
        End If

        Return NowTagId

    End Function

    Public Shared Function T951LastBuchungTag(ByVal P_NR As Long, ByVal ATagId As Date, ByVal AType As ktBuchung) As DataRow

        ' Returns the latest booking of one person on the given working day, matched by T951_TagId
        ' rather than by timestamp and excluding Satzart N, with only the listed columns, or
        ' Nothing.
        Dim dataRow As System.Data.DataRow = Nothing
        Dim Da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dTable As DataTable = Nothing
        Dim sSql As String
        Dim ATagIdTxt As String

        ' Query errors and table-reading errors are reported separately through OnErrorMsg and
        ' neither is rethrown, so a failure also gives Nothing.
        Try
            'convert Tag
            ATagIdTxt = DaltetecHelper.GetDate(5, ATagId, SysVar.G_SepDate, SysVar.G_SepTime, True)
            sSql = ""
            sSql &= " Select top (1) T951_Firmanr,T951_PersNr,T951_DatumTS,T951_TagId,T951_Arbist,T951_Kst,T951_Taetigkeit"
            sSql &= ",T951_Zeitart,T951_Satzart,T951_Schicht,T951_Herkunft "
            sSql &= " from dbo.T951_Buchungsdaten"
            sSql &= " where t951_Persnr =" & CStr(P_NR) & " "
            sSql &= " and T951_TagId = '" & ATagIdTxt & "' "
            sSql &= " and T951_firmaNR='" & SystemConfig.G_Comp.Nr & "' "
            sSql &= " and T951_Satzart <> 'N'"
            sSql &= " order by T951_DatumTS desc"
            ds = ContentFormatter.GetDataSql("T951_Buchungsdaten", sSql, Da, Nothing, "", Nothing)
        Catch ex As Exception
            RaiseEvent OnErrorMsg("ks001.T951LastBuchungTag", ex, "ks001.T951LastBuchungTag", "", "", "", Nothing)
        End Try

        Try
            If ds IsNot Nothing Then
                dTable = ds.Tables("T951_Buchungsdaten")
                If dTable IsNot Nothing Then
                    If dTable.Rows.Count > 0 Then dataRow = dTable.Rows(0)
                End If
            Else
            End If
        Catch ex As Exception
            RaiseEvent OnErrorMsg("ks001.T951LasSA", ex, "ks001.T951LasSA", "", "", "", Nothing)
        End Try
        ' Cleanup runs on every path, since both Try blocks catch their exceptions.
        If dTable IsNot Nothing Then dTable.Dispose()
        If ds IsNot Nothing Then ds.Dispose()
        If Da IsNot Nothing Then Da.dispose()
        Return dataRow

    End Function

#End Region

End Class
