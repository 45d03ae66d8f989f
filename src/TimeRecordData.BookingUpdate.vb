' Changes booking rows in T951_Buchungsdaten, moves timestamps in TA51_FAB1 and inserts order rows
' into TA01_AUK0, all through SQL text built by concatenation and limited to the current company
' number SystemConfig.G_Comp.Nr. Dates become SQL literals through DaltetecHelper.GetDate, text
' values pass through SqlText and numeric values through SqlNumber. Both T951 updates call the
' stored procedure kspr_T951_T952 for the booking's day once their own update has run without
' error. The update methods dispose only commands they create themselves, while TA01Insert hands a
' command it creates back through its ByRef argument. The update and insert methods report
' failures through the OnLog event and a False result instead of throwing.
Imports System.Data.SqlClient
Imports System.Xml
Partial Public Class TimeRecordData

    ''' <summary>
    ''' Sets T951_Satzart on the booking rows that match the company, APersNr and the exact
    ''' timestamp ADatumTS, then runs kspr_T951_T952 for day ATagId. Returns a boxed Boolean that is
    ''' True unless the update or the procedure call threw.
    ''' </summary>
    Public Shared Function T951Update_SA(APersNr As Long, ADatumTS As Date, ATagId As Date, ASA As String, ByRef ASql_T951 As IDbCommand) As Object
        Dim wRc As Boolean = True
        Dim wSql As String
        Dim sqlCmd As IDbCommand = Nothing
        Dim wTimeUpd As String
        Dim wTagIdm As String
        Dim wProt As String

        ' The where clause compares the formatted ADatumTS with equality, so only a timestamp that
        ' formats exactly like the stored T951_DatumTS matches. ATagId is formatted separately
        ' because only the procedure call receives the day.
        wTimeUpd = DaltetecHelper.GetDate(3, ADatumTS, G_SepDate, G_SepTime, True)
        wTagIdm = DaltetecHelper.GetDate(5, ATagId, G_SepDate, G_SepTime, True)

        ' Trace output appears only at debug level cDebugIzt or higher.
        If G_Log >= cDebugIzt Then
            wProt = "PersNr = " & APersNr.ToString & " DatumTS = " & ADatumTS.ToString &
                " Satzart = " & ASA
            RaiseEvent OnLog("ks001.T951Update_SA", "IztProt", wProt)
        End If

        Dim wNow As String = DaltetecHelper.GetDate(3, Now, G_SepDate, G_SepTime, True)


        'Buchung im Block ändern:
        wSql = "update T951_Buchungsdaten"

        wSql = wSql & " Set T951_Satzart = '" & SqlText(ASA) & "'"

        wSql = wSql & " where "
        wSql = wSql & " T951_FirmaNR = '" & SystemConfig.G_Comp.Nr & "' "
        wSql = wSql & " and T951_PersNr = " & APersNr.ToString
        wSql = wSql & " and T951_DatumTS = '" & wTimeUpd & "'"

        Try
            ' A command from the caller is reused, so the update runs on whatever connection or
            ' transaction the caller set on it. Only a command created here is disposed at the
            ' end.
            If ASql_T951 Is Nothing Then
                sqlCmd = DBCon.CreateCommand
            Else
                sqlCmd = ASql_T951
            End If
            sqlCmd.CommandText = wSql
            ' The affected row count is not checked, so the procedure below runs even when no
            ' booking matched.
            sqlCmd.ExecuteNonQuery()

            ' The procedure call shares the Try block with the update, so it runs only if the
            ' update did not throw. It goes through SQLDirect with no command, not through sqlCmd.
            wSql = "exec KSMaster.dbo.kspr_T951_T952 '" & SystemConfig.G_Comp.Nr & "','" & wTagIdm & "', " & APersNr.ToString
            ContentFormatter.SQLDirect(wSql, "T951Update_SA-kspr_T951_T952", Nothing, "", False)

        Catch ex As Exception
            RaiseEvent OnLog("ks001.T951Update_SA", "IztErrLog", Now.ToString & "  --  Fehler bei Update " &
                                  "T951_Satzart = " & ASA & ">" & G_HostName & "< Tag >" & Now.ToString & "<" & vbCrLf &
                                  ex.Message & vbCrLf & wSql)
            ' Update errors and procedure errors both end here. The logged SQL is whatever wSql
            ' held last, so a failed procedure call logs the exec text, not the update.
            wRc = False
        End Try

        If ASql_T951 Is Nothing Then
            If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
        End If
        Return wRc

    End Function
    ''' <summary>
    ''' Each argument that is not Nothing adds one assignment, and Nothing leaves that column
    ''' unchanged. The time type is written first without a comma; the other columns follow it with
    ''' a leading comma, dropped when no time type stands before them. The rest of the flow matches
    ''' T951Update_SA.
    ''' </summary>
    Public Shared Function T951Update_KstZA(APersNr As Long, ADatumTS As Date, ATagId As Date, AZA As Object, ATaetigkeit As Object, AKst As Object, AT905 As Object, ByRef ASql_T951 As IDbCommand) As Object

        Dim wRc As Boolean = True
        Dim wSql As String
        Dim sqlCmd As IDbCommand = Nothing
        Dim wTimeUpd As String
        Dim wTagIdm As String
        Dim wProt As String = ""
        Dim wProt2 As String = ""

        wTimeUpd = DaltetecHelper.GetDate(3, ADatumTS, G_SepDate, G_SepTime, True)
        wTagIdm = DaltetecHelper.GetDate(5, ATagId, G_SepDate, G_SepTime, True)

        ' wProt is built only at this debug level, yet the error handler also uses it, so at lower
        ' levels the error message carries no argument values.
        If G_Log >= cDebugIzt Then
            wProt = "ks001.T951Update_ZAKst " & " PersNr = " & APersNr.ToString & " DatumTS = " & ADatumTS.ToString &
                " Zeitart = "
            If AZA IsNot Nothing Then
                wProt = wProt + AZA
            End If
            wProt = wProt & " Kst = "
            If AKst IsNot Nothing Then
                wProt = wProt + AKst
            End If
            If AT905 IsNot Nothing Then
                wProt = wProt + " " + AT905
            End If
            RaiseEvent OnLog("ks001.T951Update_KstZA", "IztProt", wProt)
        End If

        Dim wNow As String = DaltetecHelper.GetDate(3, Now, G_SepDate, G_SepTime, True)


        'Buchung im Block ändern:
        wSql = "update T951_Buchungsdaten"
        wSql = wSql & " Set "
        If AZA IsNot Nothing Then
            wSql = wSql & " T951_Zeitart = '" & SqlText(AZA) & "'"
        End If
        If AKst IsNot Nothing Then
            wSql = wSql & " ,T951_Kst = '" & SqlText(AKst) & "'"
        End If
        If AT905 IsNot Nothing Then
            wSql = wSql & " ,T951_ArbIst = '" & SqlText(AT905) & "'"
        End If
        If ATaetigkeit IsNot Nothing Then
            wSql = wSql & " ,T951_Taetigkeit = '" & SqlText(ATaetigkeit) & "'"
        End If
        ' Example: with AZA Nothing and AKst set to K1, the text reads " Set  ,T951_Kst = 'K1'",
        ' and the Replace turns it into " Set T951_Kst = 'K1'".
        wSql = Replace(wSql, " Set  ,", " Set ")

        wSql = wSql & " where "
        wSql = wSql & " T951_FirmaNR = '" & SystemConfig.G_Comp.Nr & "' "
        wSql = wSql & " and T951_PersNr = " & APersNr.ToString
        wSql = wSql & " and T951_DatumTS = '" & wTimeUpd & "'"

        Try
            If ASql_T951 Is Nothing Then
                sqlCmd = DBCon.CreateCommand
            Else
                sqlCmd = ASql_T951
            End If
            sqlCmd.CommandText = wSql
            sqlCmd.ExecuteNonQuery()

            ' As in T951Update_SA, this call follows only an update that did not throw, and it
            ' runs for the day ATagId.
            wSql = "exec KSMaster.dbo.kspr_T951_T952 '" & SystemConfig.G_Comp.Nr & "','" & wTagIdm & "', " & APersNr.ToString
            ContentFormatter.SQLDirect(wSql, "T951Update_KstZA-kspr_T951_T952", Nothing, "", False)

        Catch ex As Exception
            RaiseEvent OnLog("ks001.T951Update_KstZA", "IztErrLog", Now.ToString & "  --  Fehler in " &
                                  wProt & "  " & G_HostName & "< Tag >" & Now.ToString & "<" & vbCrLf &
                                  ex.Message & vbCrLf & wSql)
            wRc = False
        End Try

        If ASql_T951 Is Nothing Then
            If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
        End If

        Return wRc

    End Function
    ''' <summary>
    ''' Replaces the TA51_AnfangTS value (AZeittyp 0) or the TA51_EndeTS value (AZeittyp 1) with
    ''' ADateNach on every row of the person whose column equals ADatevon. It also sets
    ''' TA51_Gen_Stat to '0' on those rows and returns a boxed Boolean.
    ''' </summary>
    Public Shared Function TA51UpdateTS(AZeittyp As Integer, APersNr As Long, ADatevon As Date, ADateNach As Date) As Object
        Dim wRc As Boolean = True
        Dim wSql As String
        Dim sqlCmd As IDbCommand = Nothing
        Dim wField As String = ""

        ' Any other AZeittyp leaves wField empty, so the statement has no column name, fails when
        ' executed and ends in the Catch with False.
        Select Case AZeittyp
            Case 0
                wField = "TA51_AnfangTS"
            Case 1
                wField = "TA51_EndeTS"
        End Select
        Dim wNow As String = DaltetecHelper.GetDate(3, Now, G_SepDate, G_SepTime, True)
        Dim wTimeFrom As String = DaltetecHelper.GetDate(3, ADatevon, G_SepDate, G_SepTime, True)
        Dim wTimeTo As String = DaltetecHelper.GetDate(3, ADateNach, G_SepDate, G_SepTime, True)

        'ZA-Block ändern:
        wSql = "update TA51_FAB1"
        wSql = wSql & " Set "
        wSql = wSql & wField & " = '" & wTimeTo & "'"
        wSql = wSql & ",TA51_Gen_Stat = '0'"
        wSql = wSql & " where "
        wSql = wSql & " TA51_FirmaNR = '" & SystemConfig.G_Comp.Nr & "' "
        wSql = wSql & " and TA51_PersNr = " & APersNr.ToString
        ' The old value is what selects the rows. For example, a move from 08:00 to 08:15 touches
        ' only rows whose column holds exactly 08:00 in GetDate's format, and finding no such row
        ' is not an error.
        wSql = wSql & " and " & wField & " = '" & wTimeFrom & "'"
        If G_Log >= cDebugIzt Then
            RaiseEvent OnLog("ks001.TA51UpdateTS", "IztProt", "Zeit im Block ändern " & wField & " von " &
                                  wTimeFrom & " nach " & wTimeTo)
        End If
        Try
            ' Unlike the T951 updates, this method always creates its own command and disposes it
            ' afterwards.
            sqlCmd = DBCon.CreateCommand
            sqlCmd.CommandText = wSql
            sqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            RaiseEvent OnLog("ks001.TA51UpdateTS", "IztErrLog", Now.ToString & "  --  Fehler bei Update " &
                                  "ks001.TA51UpdateTS = >" & wField & "< Tag >" & Now.ToString & "<" & vbCrLf &
                                  ex.Message & vbCrLf & wSql)
            wRc = False
        End Try
        If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
        Return wRc
    End Function

    ''' <summary>
    ''' Deletes every booking of the person whose T951_TagId equals day ADate and whose
    ''' T951_Herkunft equals AHerkunft. Rows on that day with another T951_Herkunft stay.
    ''' </summary>
    Public Shared Sub T951Delete(ADate As Date, APersNr As Long, AHerkunft As String, ByRef ASqlCmd As Object)
        Dim wRc As Boolean = True
        Dim wSql As String
        Dim wDate As String = ""

        wDate = DaltetecHelper.GetDate(3, ADate, G_SepDate, G_SepTime, True)

        wSql = "Delete from T951_Buchungsdaten where "
        wSql = wSql & " T951_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        wSql = wSql & " and T951_TagId = '" & wDate & "'"
        wSql = wSql & " and T951_PersNr = " & APersNr.ToString
        wSql = wSql & " and T951_Herkunft = '" & SqlText(AHerkunft) & "'"
        ' SQLDirect receives the caller's ASqlCmd and does the execution and error handling, and
        ' no result reaches the caller.
        ContentFormatter.SQLDirect(wSql, "T951Delete", ASqlCmd, "", False)
    End Sub
    ''' <summary>
    ''' Sets T951_RueckNr to an empty string, not NULL, on all of the person's bookings for day
    ''' ADate, whatever their T951_Herkunft.
    ''' </summary>
    Public Shared Sub ClearReturnNumbers(ADate As Date, APersNr As Long, ByRef ASqlCmd As Object)
        Dim wRc As Boolean = True
        Dim wSql As String
        Dim wDate As String = ""

        wDate = DaltetecHelper.GetDate(3, ADate, G_SepDate, G_SepTime, True)

        wSql = "Update T951_Buchungsdaten set "
        wSql = wSql & " T951_RueckNr = ''"
        wSql = wSql & " where "
        wSql = wSql & " T951_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
        wSql = wSql & " and T951_TagId = '" & wDate & "'"
        wSql = wSql & " and T951_PersNr = " & APersNr.ToString
        ContentFormatter.SQLDirect(wSql, "T951DeleteRueckNr", ASqlCmd, "", False)
    End Sub
    ''' <summary>
    ''' Inserts one TA01_AUK0 row from the values in AClv, read under upper-case column names,
    ''' together with the company number, two timestamps and Gs_User. Returns True only when the
    ''' insert executed without error.
    ''' </summary>
    Public Shared Function TA01Insert(ByRef AClv As CollectionVars, ByRef ASqlCmd As IDbCommand,
                                      ByRef Axmld_S903 As XmlDocument) As Boolean
        Dim wRc As Boolean = True
        Dim wSql As String
        Dim wAnlage As String
        Dim wIsNew As Boolean = False
        Dim wNumOk As Boolean = True

        ' The same timestamp fills both TA01_Anlage and TA01_Aenderung, so a new row starts with
        ' equal values in both.
        wAnlage = DaltetecHelper.GetDate(3, Now, G_SepDate, G_SepTime, True)

        wSql = ""
        wSql = "INSERT INTO TA01_AUK0 ("
        wSql = wSql & "TA01_FirmaNR "
        wSql = wSql & ",TA01_KD_AufNR"
        wSql = wSql & ",TA01_Kom"
        wSql = wSql & ",TA01_Auft_Art"
        wSql = wSql & ",TA01_Debitor"
        wSql = wSql & ",TA01_Lief_Dat"
        wSql = wSql & ",TA01_Lief_Adr"
        wSql = wSql & ",TA01_Volumen"
        wSql = wSql & ",TA01_TourRichtung"
        wSql = wSql & ",TA01_TourNummer"
        wSql = wSql & ",TA01_Lief_Name"
        wSql = wSql & ",TA01_Lief_Ort"
        wSql = wSql & ",TA01_Lief_Strasse"
        wSql = wSql & ",TA01_Lief_Land"
        wSql = wSql & ",TA01_Lief_Tel"
        wSql = wSql & ",TA01_AbladeNr"
        wSql = wSql & ",TA01_Gewicht"
        wSql = wSql & ",TA01_ColliAnzahl"
        wSql = wSql & ",TA01_Freigabe"
        wSql = wSql & ",TA01_Auf_Stat"
        wSql = wSql & ",TA01_Sys_Stat"
        wSql = wSql & ",TA01_Status"
        wSql = wSql & ",TA01_lagerplatz"
        wSql = wSql & ",TA01_Wagennr"
        wSql = wSql & ",TA01_Schleuse01"
        wSql = wSql & ",TA01_Schleuse02"
        wSql = wSql & ",TA01_Schleuse03"
        wSql = wSql & ",TA01_Schleuse04"
        wSql = wSql & ",TA01_Schleuse05"
        wSql = wSql & ",TA01_Istzeit"
        wSql = wSql & ",TA01_LiefKW"
        wSql = wSql & ",TA01_KdBesch"
        wSql = wSql & ",TA01_TourBesch"
        wSql = wSql & ",TA01_Pulknr"
        wSql = wSql & ",TA01_Anlage "
        wSql = wSql & ",TA01_Aenderung "
        wSql = wSql & ",TA01_User "
        wSql = wSql & ") VALUES ('"
        wSql = wSql & SystemConfig.G_Comp.Nr & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_KD_AUFNR")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_KOM")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_AUFT_ART")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_DEBITOR")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_LIEF_DAT")) & "' "
        ' Numeric columns are written without quotes. SqlNumber clears wNumOk at the first bad
        ' value and nothing sets it back, so a single invalid number rejects the whole row.
        wSql = wSql & "," & SqlNumber(AClv.GetValue("TA01_LIEF_ADR"), wNumOk)
        wSql = wSql & "," & SqlNumber(AClv.GetValue("TA01_VOLUMEN"), wNumOk)
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_TOURRICHTUNG")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_TOURNUMMER")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_LIEF_NAME")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_LIEF_ORT")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_LIEF_STRASSE")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_LIEF_LAND")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_LIEF_TEL")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_ABLADENR")) & "' "
        wSql = wSql & "," & SqlNumber(AClv.GetValue("TA01_GEWICHT"), wNumOk)
        wSql = wSql & "," & SqlNumber(AClv.GetValue("TA01_COLLIANZAHL"), wNumOk)
        wSql = wSql & "," & SqlNumber(AClv.GetValue("TA01_FREIGABE"), wNumOk)
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_AUF_STAT")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_SYS_STAT")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_STATUS")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_LAGERPLATZ")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_WAGENNR")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_SCHLEUSE01")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_SCHLEUSE02")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_SCHLEUSE03")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_SCHLEUSE04")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_SCHLEUSE05")) & "' "
        wSql = wSql & "," & SqlNumber(AClv.GetValue("TA01_ISTZEIT"), wNumOk)
        wSql = wSql & "," & SqlNumber(AClv.GetValue("TA01_LIEFKW"), wNumOk)
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_KDBESCH")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_TOURBESCH")) & "' "
        wSql = wSql & ",'" & SqlText(AClv.GetValue("TA01_PULKNR")) & "' "
        wSql = wSql & ",'" & wAnlage & "'"
        wSql = wSql & ",'" & wAnlage & "' "
        wSql = wSql & ",'" & SqlText(Gs_User) & "'"
        wSql = wSql & ")"
        ' This check comes before any database work. An invalid number is only logged, and the
        ' method returns False without touching ASqlCmd. A missing numeric value also counts as
        ' invalid, because SqlNumber rejects the empty string.
        If Not wNumOk Then
            RaiseEvent OnLog("ks001.TA01Insert", "ErrLog",
                                  "Ungültiger Zahlenwert" & vbCr & wSql)
            Return False
        End If
        Try
            ' A command created here stays in the ByRef ASqlCmd and is not disposed, so the caller
            ' gets it back and can reuse it in later calls.
            If ASqlCmd Is Nothing Then
                ASqlCmd = DBCon.CreateCommand
                wIsNew = True
            End If
            ASqlCmd.CommandText = wSql
            ASqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            wRc = False
            If TypeOf ex Is SqlException Then
                Dim sqlEx As SqlException = DirectCast(ex, SqlException)
                Select Case sqlEx.Number
                    ' SQL Server error 2627 is a primary key or unique constraint violation. It is
                    ' not logged, but wRc is already False, so the caller still gets False for a
                    ' row that already exists.
                    Case 2627
                        'Satz bereits vorhanden: Nichts unternehmen. Satz wurde schon in Z-TA01 angelegt bzw. es wurden
                        '   keine Zeiten an See gebucht, die Verarbeitung muss aber trotzdem fortgeführt werden
                    Case Else
                        RaiseEvent OnLog("ks001.TA01Insert", "ErrLog",
                                              ex.Message & vbCr & wSql)
                End Select
            Else
                RaiseEvent OnLog("ks001.TA01Insert", "ErrLog",
                                      ex.Message & vbCr & wSql)
            End If

        End Try
        Return wRc
    End Function

    'Text für ein SQL-Literal in Hochkommas: Hochkommas werden verdoppelt
    Private Shared Function SqlText(AValue As Object) As String
        ' Nothing and DBNull become an empty string, so a missing text value is stored as ''
        ' rather than NULL.
        If AValue Is Nothing OrElse IsDBNull(AValue) Then
            Return ""
        End If
        ' Example: it's becomes it''s, which the surrounding quotes turn back into it's in the
        ' database.
        Return AValue.ToString.Replace("'", "''")
    End Function

    'Text für ein numerisches SQL-Literal: nur Zahlen oder NULL, sonst wird AOk auf False gesetzt
    Private Shared Function SqlNumber(AValue As Object, ByRef AOk As Boolean) As String
        Dim wText As String = ""
        Dim wNum As Decimal
        If AValue IsNot Nothing AndAlso Not IsDBNull(AValue) Then
            wText = AValue.ToString.Trim
        End If
        ' Accepts the word NULL in any letter case, or a number in invariant-culture float form,
        ' and returns the trimmed text unchanged: " 12.5 " gives 12.5 and "1e3" gives 1e3. "12,5"
        ' fails because Float does not allow thousands separators, and an empty value fails as
        ' well.
        If String.Equals(wText, "NULL", StringComparison.OrdinalIgnoreCase) OrElse
           Decimal.TryParse(wText, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, wNum) Then
            Return wText
        End If
        ' AOk is only ever cleared, never set to True, so the caller must set it first and can
        ' pass it to several calls to collect one result.
        AOk = False
        Return "NULL"
    End Function
End Class
