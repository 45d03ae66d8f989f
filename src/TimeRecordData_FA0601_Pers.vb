' Updates the progress status of production documents (Belegnummer) across the tables TA06_FAD1,
' TA06_FAD2 and TA06_FAD3. It builds SQL text and runs each statement through
' ContentFormatter.SQLDirect, which returns non-empty text on failure. Status values are strings
' compared in SQL and in VB as text, so '3' ranks above '2' and a status only rises through CASE
' updates. Several routines share one pattern: stamp the end time in FAD3, raise the FAD2 status
' while writing a timestamp string into TA06_Aenderung, then copy FAD2 and FAD3 values into FAD1
' for the rows carrying that same timestamp. Every text value goes through TA06SqlText before it
' is embedded in SQL.
Imports System.Data.OleDb
Imports Advantage.Data.Provider
Imports System.Data
Imports System.Xml
Imports System.Math

Partial Public Class TimeRecordData

#Region "Belegnummern prüfen"

    '***********************************************************************************************
    '** Status mit Belegnummer aktualisieren                                                      **
    '***********************************************************************************************

    Public Shared Sub TA06SetStatusBelegNrx(ByVal APersnr As Int64, ByVal ABelegNr As String,
                                          ByRef Axml_S903 As XmlDocument, ByRef ASql_Cmd As IDbCommand)


        ' Handed to GetDataSql as its data-adapter argument; it starts as Nothing and is not read
        ' afterwards in this routine.
        Dim ts_DA As Object = Nothing ' Für GetDataSQL

        Dim ts_DS_S As DataSet
        Dim ts_DT_S As DataTable
        Dim ts_DR_S As DataRow
        Dim ts_SQL As String
        ' These keep the DateTime default value when no matching start or end booking is found,
        ' and are passed on in that state.
        Dim ts_AStart, ts_EndeIst As DateTime
        ' Stays "0" when the latest booking's TA50_Auf_Stat is not one of the pairs 10/11, 20/21
        ' or 30/31.
        Dim ts_Status As String = "0"
        Dim ts_PersEnd As Long = 0
        Dim ts_PersStart As Long = 0
        Dim ts_Persnreinst As Long = 0
        Dim td_Menge As Double
        Dim td_Zeit As Double

        ' Sorting by TA50_DatumTS puts the earliest booking in row 0 and the latest in the last
        ' row; the status logic below relies on both ends.
        ts_SQL = "Select * from TA50_FAErfassung"
        ts_SQL += " where "
        ts_SQL += " TA50_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        ts_SQL += " and TA50_BelegNr = '" & TA06SqlText(ABelegNr) & "'"
        ts_SQL += " order by TA50_DatumTS"
        Dim ts_MName As String = "TA50_FAErfassung"
        ' The result table is stored under ts_MName, which is how it is looked up again below.
        ts_DS_S = ContentFormatter.GetDataSql(ts_MName, ts_SQL, ts_DA, Nothing, "", Nothing)

        If Not ts_DS_S Is Nothing Then

            ts_DT_S = ts_DS_S.Tables(ts_MName)
            If Not ts_DT_S Is Nothing Then
                If ts_DT_S.Rows.Count > 0 Then
                    ' The latest booking decides the current status. For example, a last row with
                    ' TA50_Auf_Stat "21" gives ts_Status "2", and "31" gives "3".
                    ts_DR_S = ts_DT_S.Rows(ts_DT_S.Rows.Count - 1)
                    If ts_DR_S("TA50_Auf_Stat") = "10" Or ts_DR_S("TA50_Auf_Stat") = "11" Then ts_Status = "1"
                    If ts_DR_S("TA50_Auf_Stat") = "20" Or ts_DR_S("TA50_Auf_Stat") = "21" Then ts_Status = "2"
                    ' End time and end person are taken only when the latest booking is an end
                    ' booking; otherwise they keep their defaults.
                    If ts_DR_S("TA50_Auf_Stat") = "30" Or ts_DR_S("TA50_Auf_Stat") = "31" Then
                        ts_Status = "3"
                        ts_EndeIst = ts_DR_S("TA50_DatumTS")
                        ts_Persnreinst = ts_DR_S("TA50_PersNr")
                    End If
                    ' Defaults the start person to whoever made the latest booking; this is
                    ' replaced below if the earliest booking is a start.
                    ts_PersStart = ts_DR_S("TA50_Persnr")
                    If ts_DT_S.Rows.Count >= 1 Then
                        ' The earliest booking supplies the start time and start person, but only
                        ' when its status is exactly "10"; an earliest "11" leaves both at their
                        ' earlier values.
                        ts_DR_S = ts_DT_S.Rows(0)
                        If ts_DR_S("TA50_Auf_Stat") = "10" Then
                            ts_AStart = ts_DR_S("TA50_DatumTS")
                            ts_PersStart = ts_DR_S("TA50_PersNr")

                        End If
                    End If
                    ' Forwards the derived status, times and persons, together with the caller's
                    ' XML document and command, to TA06UpdateBelegNr.
                    TA06UpdateBelegNr(APersnr, ABelegNr, ts_Status, ts_AStart, ts_EndeIst,
                                  ts_PersStart, ts_Persnreinst, td_Menge, td_Zeit, "", False, Axml_S903, ASql_Cmd)
                End If
            End If
        End If
    End Sub

    '***********************************************************************************************
    '** Status mit Belegnummer aktualisieren                                                      **
    '***********************************************************************************************

    Public Shared Sub TA06SetStatusBelegNr(ByVal ATS As DateTime, _
                                           ByVal APersnr As Int64, _
                                           ByVal ABelegNr As String, _
                                           ByVal AStatus As String, _
                                           ByVal APlatzIst As String, _
                                           ByRef ASqlCmd As IDbCommand)

        Dim ts_SQL As String = ""
        Dim ts_SQL2 As String = ""
        Dim ts_Update As String = "0"
        ' Format code 3 is used here; this single string is written as the start time and the end
        ' time, so both get identical stamps within one call.
        Dim ts_DateTime As String = DaltetecHelper.GetDate(3, ATS, SysVar.G_SepDate, SysVar.G_SepTime, True)
        ' Passed to SQLDirect with each statement as the program name.
        Const cl_Progname As String = "TA06SetStatusBelegNr"

        ' Quotes are doubled before the values are embedded in the SQL text.
        ABelegNr = TA06SqlText(ABelegNr)
        APlatzIst = TA06SqlText(APlatzIst)

        ' On a start, rows with no actual start time are first reset to Auf_Stat '0', so the
        ' filters on '0' in the start branch below also catch them.
        Select Case AStatus
            Case "10", "1" ' Starten
                ts_SQL = "Update TA06_FAD1 set TA06_Status = 0"
                ts_SQL += " ,TA06_Auf_Stat = '0' "
                ts_SQL += " where TA06_firmanr= '" & SystemConfig.G_Comp.Nr & "'"
                ts_SQL += " and  TA06_StartTerm_Ist is NULL "
                ts_SQL += " and TA06_BelegNr = '" & ABelegNr & "'"
                ContentFormatter.SQLDirect(ts_SQL, cl_Progname, ASqlCmd, "", False)
        End Select

        ' Each case builds its last statement in ts_SQL, and it runs at the end only if ts_SQL2
        ' was set. For any AStatus not listed, only the reset above (if any) happens.
        ts_SQL = "Update TA06_FAD1 set TA06_Status = 0"
        Select Case AStatus
            ' Stop sets every row of the document back to '0' and records the person, whatever
            ' each row's current status.
            Case "0" ' Stoppen
                ts_SQL2 = "0"
                ts_SQL += " ,TA06_Auf_Stat = '0' "
                ts_SQL += " ,TA06_Ist_PersNr = " & APersnr.ToString
                ts_SQL += " where TA06_firmanr= '" & SystemConfig.G_Comp.Nr & "'"
                ts_SQL += " and TA06_BelegNr = '" & ABelegNr & "'"

            ' Start runs two statements in order. The first stamps start time, person and place on
            ' rows at '0' or without a start. The second then moves rows at '0' or '2' to '1'.
            ' Swapping them would move '0' rows to '1' before they get their start stamp.
            Case "10", "1" ' Starten
                ts_SQL2 = "1"
                ts_SQL += " ,TA06_StartTerm_Ist = '" & ts_DateTime & "'"
                ts_SQL += " ,TA06_StartPersNr = " & APersnr.ToString
                ' An empty actual place falls back to the row's planned place (TA06_Platz_Soll).
                If APlatzIst.Length > 0 Then
                    ts_SQL += " ,TA06_Platz_Ist = '" & APlatzIst & "'"
                Else
                    ts_SQL += " ,TA06_Platz_Ist = TA06_Platz_Soll"
                End If
                ts_SQL += " where TA06_firmanr= '" & SystemConfig.G_Comp.Nr & "'"
                ts_SQL += " and (TA06_Auf_Stat='0' or TA06_StartTerm_Ist is NULL)"
                ts_SQL += " and TA06_BelegNr = '" & ABelegNr & "'"
                ContentFormatter.SQLDirect(ts_SQL, cl_Progname, ASqlCmd, "", False)

                ts_SQL = "Update TA06_FAD1 set TA06_Status = 0"
                ts_SQL += " ,TA06_Auf_Stat = '1' "
                ts_SQL += " ,TA06_Ist_PersNr = " & APersnr.ToString
                ts_SQL += " where TA06_firmanr= '" & SystemConfig.G_Comp.Nr & "'"
                ' Rows at '2' resume to '1'; rows already at '3' are left unchanged.
                ts_SQL += " and (TA06_Auf_Stat='0' or TA06_Auf_Stat = '2' )"
                ts_SQL += " and TA06_BelegNr = '" & ABelegNr & "'"

            ' Only rows still below '3' (text comparison) are set to '1'.
            Case "11" ' Pausieren
                ts_SQL2 = "1"
                ts_SQL += " ,TA06_Auf_Stat = '1' "
                ts_SQL += " ,TA06_Ist_PersNr = " & APersnr.ToString
                ts_SQL += " where TA06_firmanr= '" & SystemConfig.G_Comp.Nr & "'"
                ts_SQL += " and TA06_Auf_Stat<'3'"
                ts_SQL += " and TA06_BelegNr = '" & ABelegNr & "'"

            ' Interruption sets every row of the document to '2', with no filter on the current
            ' status.
            Case "20", "21", "2", "25" ' Unterbrechung
                ts_SQL2 = "2"
                ts_SQL += " ,TA06_Auf_Stat = '2' "
                ts_SQL += " where TA06_firmanr= '" & SystemConfig.G_Comp.Nr & "'"
                ts_SQL += " and TA06_BelegNr = '" & ABelegNr & "'"

            ' End runs three statements. First, end time and person go on rows below '3'. Second,
            ' rows still at '0' (never started) get the same timestamp as their start. Last, all
            ' rows go to '3'; the first two must run earlier because their filters would no longer
            ' match afterwards.
            Case "30", "31", "3" ' beenden

                ts_SQL2 = "3"
                ts_SQL += " ,TA06_EndTerm_Ist = '" & ts_DateTime & "'"
                ts_SQL += " ,TA06_EndPersNr = " & APersnr.ToString
                ts_SQL += " where TA06_firmanr= '" & SystemConfig.G_Comp.Nr & "'"
                ts_SQL += " and TA06_Auf_Stat < '3'"
                ts_SQL += " and TA06_BelegNr = '" & ABelegNr & "'"
                ContentFormatter.SQLDirect(ts_SQL, cl_Progname, ASqlCmd, "", False)


                ts_SQL = "Update TA06_FAD1 set"
                ts_SQL += " TA06_StartTerm_Ist = '" & ts_DateTime & "'"
                ts_SQL += " ,TA06_StartPersNr = " & APersnr.ToString
                ts_SQL += " where TA06_FirmaNr= '" & SystemConfig.G_Comp.Nr & "'"
                ts_SQL += " and TA06_Auf_Stat = '0'"
                ts_SQL += " and TA06_BelegNr = '" & ABelegNr & "'"
                ContentFormatter.SQLDirect(ts_SQL, cl_Progname, ASqlCmd, "", False)


                ts_SQL = "Update TA06_FAD1 set TA06_Status = 0"
                ts_SQL += " ,TA06_Auf_Stat = '3' "
                ts_SQL += " ,TA06_Ist_PersNr = " & APersnr.ToString
                ts_SQL += " where TA06_firmanr= '" & SystemConfig.G_Comp.Nr & "'"
                ts_SQL += " and TA06_BelegNr = '" & ABelegNr & "'"

        End Select

        ' ts_SQL2 works only as a flag that one of the cases above prepared a final statement.
        If ts_SQL2.Length > 0 Then
            ContentFormatter.SQLDirect(ts_SQL, cl_Progname, ASqlCmd, "", False)
        End If


    End Sub
#End Region


#Region "SetStatusBelegNrN"

    '***********************************************************************************************
    '** Status mit Belegnummer aktualisieren                                                      **
    '***********************************************************************************************

    Public Shared Sub TA06SetStatusBelegNrN(ByVal ATS As DateTime, _
                                           ByVal APersnr As Int64, _
                                           ByVal ABelegNr As String, _
                                           ByVal AStatus As String, _
                                           ByVal APlatzIst As String, _
                                           ByRef ASqlCmd As IDbCommand)

        Dim ts_SQL As String = ""
        Dim ts_SQL2 As String = ""
        Dim ts_Update As String = "0"
        ' Same timestamp format as TA06SetStatusBelegNr, so both variants write comparable time
        ' strings.
        Dim ts_DateTime As String = DaltetecHelper.GetDate(3, ATS, SysVar.G_SepDate, SysVar.G_SepTime, True)
        Const cl_Progname As String = "TA06SetStatusBelegNr"

        ' Unlike TA06SetStatusBelegNr, the status is also quote-doubled here, since it is passed
        ' as a quoted text argument.
        ABelegNr = TA06SqlText(ABelegNr)
        AStatus = TA06SqlText(AStatus)
        APlatzIst = TA06SqlText(APlatzIst)

        ' All status logic is done by a stored procedure in the ksmaster database. It receives
        ' company, timestamp, person, document, status, actual place, terminal name and user id in
        ' that order.
        ts_SQL = "exec ksmaster.dbo.kspr_TA06SetStatusBelegNr "
        ts_SQL += "'" & SystemConfig.G_Comp.Nr & "'"
        ts_SQL += ",'" & ts_DateTime & "'"
        ts_SQL += "," & APersnr.ToString
        ts_SQL += ",'" & ABelegNr & "'"
        ts_SQL += ",'" & AStatus & "'"
        ts_SQL += ",'" & APlatzIst & "'"
        ts_SQL += ",'" & SysVar.G_TerminalName & "'"
        ts_SQL += ",'" & SystemConfig.G_User.UserId & "'"
        ContentFormatter.SQLDirect(ts_SQL, "TA06SetStatusBelegNr", ASqlCmd, "", False)

    End Sub
#End Region


    ''' <summary>
    ''' Writes the same inactive flag to FAD2 and FAD1 for one document.
    ''' </summary>
    Public Shared Sub TA06SetInaktivBelegNr(ByVal ABelegNr As String, ByVal AValue As String, ByRef ASqlCmd As IDbCommand)

        Dim ts_SQL As String = ""
        Dim tl_Inat As Integer = 0

        ' A non-numeric value leaves the flag at 0. A numeric text is converted implicitly to
        ' Integer, so "2.5" becomes 2 under VB's banker's rounding.
        If IsNumeric(AValue) Then tl_Inat = AValue
        ABelegNr = TA06SqlText(ABelegNr)

        ts_SQL = "Update TA06_FAD2 set TA06_Inaktiv = " & tl_Inat.ToString
        ts_SQL += " where TA06_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        ts_SQL += " and TA06_BelegNr = '" & ABelegNr & "'"
        ContentFormatter.SQLDirect(ts_SQL, "TA06SetInaktivBelegNr", ASqlCmd, "", False)

        ts_SQL = "Update TA06_FAD1 set TA06_INaktiv = " & tl_Inat.ToString
        ts_SQL += " where TA06_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        ts_SQL += " and TA06_BelegNr = '" & ABelegNr & "'"
        ContentFormatter.SQLDirect(ts_SQL, "TA06SetInaktivBelegNr", ASqlCmd, "", False)
    End Sub


    '***********************************************************************************************
    '** Akt. ist-Daten für BDE Belegnr aktualisieren
    '***********************************************************************************************
    Public Shared Function TA06Update_Status(ByRef AFANr As String,
                                             ByVal Acl_Status As Collection,
                                              ByVal ANewStatus As String,
                                             ByVal APersNr As Int64,
                                             ByVal AMengeIst As Double, _
                                             ByVal AMengeAus As Double, _
                                             ByVal AEnd As Boolean) As Boolean

        ' The function returns True unless one of the SQL statements reports an error text.
        Dim tb_Back As Boolean = True ' alles ok
        Dim ts_result As String
        Dim ts_SQL As String = ""
        ' Stays Nothing and is passed as the command to every SQLDirect call in this function.
        Dim cl_SqlCmd As IDbCommand = Nothing
        Dim ts_ZeitIst As String
        Dim ts_AufStat As String = "="
        Dim ts_SQLwhere As String = ""
        Dim tl_par As Integer

        ' Format code 5 is used here. The same string is written into TA06_Aenderung and later
        ' matched by the FAD1 copy, which is how that copy finds the rows changed in this call.
        ts_ZeitIst = DaltetecHelper.GetDate(5, Now(), SysVar.G_SepDate, SysVar.G_SepTime, True)
        Dim ts_FANr As String = TA06SqlText(AFANr)
        Dim ts_NewStatus As String = TA06SqlText(ANewStatus)

        ' Builds an OR filter from the 1-based Collection. For example, items "1" and "2" give "
        ' and ( TA06_FAD2.TA06_Auf_Stat = '1'  or  TA06_FAD2.TA06_Auf_Stat = '2'  )". An empty
        ' collection leaves " and ( )", so callers must pass at least one status.
        ts_SQLwhere = " and ("
        For tl_par = 1 To Acl_Status.Count
            ts_SQLwhere += " TA06_FAD2.TA06_Auf_Stat = '" & TA06SqlText(CStr(Acl_Status(tl_par))) & "' "
            If tl_par < Acl_Status.Count Then ts_SQLwhere += " or "
        Next tl_par
        ts_SQLwhere += " )" ' Ende ()
        ''-------------------------------------------------------------------------------

        ''-----update TA06_FAD3.TA06_EndTerm_Ist bei AEnd-----

        If AEnd Then

            ' With AEnd, the end time and person are stamped in FAD3 for every document of the
            ' order whose FAD2 status matches the filter. This runs before the status update
            ' below, which would change the status the filter checks.
            ts_SQL = "Update TA06_FAD3 set TA06_EndTerm_Ist = '" & ts_ZeitIst & "'"
            ts_SQL += " ,TA06_EndPersNr = " & APersNr.ToString
            ts_SQL += " from TA06_FAD3 "
            ts_SQL += " inner join TA06_FAD2 on TA06_FAD3.TA06_FirmaNr = TA06_FAD2.TA06_FirmaNr and TA06_FAD3.TA06_BelegNr = TA06_FAD2.TA06_BelegNr"

            ts_SQL += " where TA06_FAD3.TA06_firmanr= '" & SystemConfig.G_Comp.Nr & "'"
            ts_SQL += " and TA06_FAD2.TA06_FA_Nr = '" & ts_FANr & "' "
            ts_SQL += ts_SQLwhere

            ' On failure this logs the SQL and returns False without touching FAD2 or FAD1.
            ts_result = ContentFormatter.SQLDirect(ts_SQL, "TA06SetStatusBelegNr", cl_SqlCmd, "", False)

            If ts_result.Length > 0 Then
                tb_Back = False
                RaiseEvent OnLog("ks001.TA06Update_Status", "IztErrLog", Now().ToString & "  --  Fehler bei Upd EndTerm TA06_FA_Nr = " & AFANr & "  TA06_Auf_Stat = " & ANewStatus &
                   vbCrLf & ts_result & vbCrLf & ts_SQL)


                Return tb_Back
            End If
        End If

        ''----update TA06_FAD2.TA06_Auf_Stat-----------------------------------------------

        ts_SQL = "Update TA06_FAD2 "
        ts_SQL += " Set TA06_Auf_Stat = "
        ' The CASE only raises the status. For example, a row at '3' with new status '2' keeps
        ' '3', while a row at '1' becomes '2'. TA06_Aenderung is stamped either way.
        ts_SQL += " Case when (Ta06_Auf_Stat < '" & ts_NewStatus & "' ) then '" & ts_NewStatus & "' else ta06_auf_stat  end"
        ts_SQL += " ,TA06_Aenderung = '" & ts_ZeitIst & "'" '20130103
        ts_SQL += " where TA06_firmanr= '" & SystemConfig.G_Comp.Nr & "'"
        ts_SQL += " and TA06_FA_Nr = '" & ts_FANr & "' "
        ts_SQL += ts_SQLwhere

        ts_result = ContentFormatter.SQLDirect(ts_SQL, "TA06Update_Status", cl_SqlCmd, "", False)

        If ts_result.Length > 0 Then
            tb_Back = False
            ' On failure this logs and returns False, so FAD1 is not synchronised.
            RaiseEvent OnLog("ks001.TA06Update_Status", "IztErrLog", Now().ToString & "  --  Fehler bei Update TA06_FA_Nr = " & AFANr & "  TA06_Auf_Stat = " & ANewStatus &
                 vbCrLf & ts_result & vbCrLf & ts_SQL)


            Return tb_Back
        Else
            ''--update TA06_FAD1-----------update nur bei Update TA06_FAD2.TA06_Auf_Stat--------aber Select andere TA06_FD1------

            ts_SQL = "Update TA06_FAD1 set TA06_Auf_Stat = b.TA06_Auf_Stat "
            ts_SQL += " ,TA06_Status = b.TA06_Status"
            ts_SQL += " ,TA06_Platz_Ist = b.TA06_Platz_Ist "
            ts_SQL += " ,TA06_Ist_PersNr = c.TA06_Ist_PersNr"
            ts_SQL += " ,TA06_StartPersNr = c.TA06_StartPersNr"
            ts_SQL += " ,TA06_StartTerm_Ist = c.TA06_StartTerm_Ist"
            ts_SQL += " ,TA06_EndPersNr = c.TA06_EndPersNr"
            ts_SQL += " ,TA06_EndTerm_Ist = c.TA06_EndTerm_Ist"

            ' FAD1 takes status, place, persons and times from FAD2 and FAD3, but only for FAD2
            ' rows of this order that carry this call's TA06_Aenderung stamp.
            ts_SQL += " from TA06_FAD1 as a "
            ts_SQL += " inner join TA06_FAD2 as b on b.TA06_FirmaNr = a.TA06_FirmaNr and b.TA06_BelegNr = a.TA06_BelegNr "
            ts_SQL += " and b.TA06_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
            ts_SQL += " and b.TA06_FA_Nr = '" & ts_FANr & "' "
            ts_SQL += " and b.TA06_Aenderung ='" & ts_ZeitIst & "'" '20130104

            ts_SQL += " inner join TA06_FAD3 as c on c.TA06_FirmaNr = b.TA06_FirmaNr and c.TA06_BelegNr = b.TA06_BelegNr "
            ts_result = ContentFormatter.SQLDirect(ts_SQL, "TA06SetStatusBelegNr", cl_SqlCmd, "", False)

            ' Only this last step decides the result when the earlier ones succeeded.
            If ts_result.Length > 0 Then
                tb_Back = False
                RaiseEvent OnLog("ks001.TA06Update_Status", "IztErrLog", Now().ToString & "  --  Fehler bei Update TA06_FAD1 TA06_FA_Nr = " & AFANr & "  TA06_Auf_Stat = " & ANewStatus &
                   vbCrLf & ts_result & vbCrLf & ts_SQL)
            End If


            Return tb_Back
        End If

    End Function

    ''' <summary>
    ''' Akt. ist-Daten für BDE Belegnr aktualisieren
    ''' </summary>
    Public Shared Function TA06UpdateMenge(ByRef ABelegNr As String,
                                           ByVal AMengeIst As Double,
                                           ByVal AMengeAus As Double) As Boolean

        Dim tb_Back As Boolean = True
        Dim ts_SQL As String = ""
        Dim cl_SqlCmd As IDbCommand = Nothing
        Dim ts_Status As String = ""
        Dim ts_AufStat As String = "="
        Dim tl_View As String = ""
        Dim tl_Par_Dec As Double = 0

        ' Passes company, document and both quantities to a stored procedure in KSMaster, which
        ' does the update.
        ts_SQL = "exec KSMaster.dbo.kspr_TA06UpdateMenge '" & SystemConfig.G_Comp.Nr & "' "
        ts_SQL += ", '" & TA06SqlText(ABelegNr) & "' "
        ' Double.ToString follows the current culture, so a value shown as "12,5" under a
        ' comma-decimal culture is turned into "12.5" for the SQL literal.
        ts_SQL += ", " & Replace(AMengeIst.ToString, ",", ".")
        ts_SQL += ", " & Replace(AMengeAus.ToString, ",", ".")


        ' Nothing is passed as the command. Any returned text counts as failure.
        If ContentFormatter.SQLDirect(ts_SQL, "TA06UpdateMenge", Nothing, "", False).Length > 0 Then tb_Back = False

        Return tb_Back
    End Function

    ''' <summary>
    ''' Closes all operations of an order whose operation number is below AAgNr. It stamps the end
    ''' in FAD3, raises the FAD2 status to AAufStatFini, sets actual and good quantities to the
    ''' planned quantity, then copies FAD2 and FAD3 into FAD1 for the rows stamped with this call's
    ''' timestamp.
    ''' </summary>
    Public Shared Sub TA06_UpdateStatusFini(ByVal AFANr As String,
                                            ByVal AAgNr As String,
                                            ByVal APersnr As Int64,
                                            ByVal AAufStatFini As String,
                                            ByVal AAufStat As String)

        Dim ts_SQL As String = ""
        Dim ts_endterm_ist As String
        Dim ts_Cmt As String = ""
        Dim ts_result As String

        ts_endterm_ist = DaltetecHelper.GetDate(3, Now(), SysVar.G_SepDate, SysVar.G_SepTime, True)
        ' The log comment is built before escaping, so it shows the order number as given.
        ts_Cmt = Now().ToString & "  --  Fehler bei Update TA06_FA_Nr = " & AFANr

        AFANr = TA06SqlText(AFANr)
        AAgNr = TA06SqlText(AAgNr)
        AAufStatFini = TA06SqlText(AAufStatFini)

        ts_SQL = "Update TA06_FAD3 set TA06_EndTerm_Ist = '" & ts_endterm_ist & "'"
        ts_SQL += " ,TA06_EndPersNr = " & APersnr.ToString
        ts_SQL += " from TA06_FAD3 "
        ts_SQL += " inner join TA06_FAD2 on TA06_FAD3.TA06_FirmaNr = TA06_FAD2.TA06_FirmaNr and TA06_FAD3.TA06_BelegNr = TA06_FAD2.TA06_BelegNr"
        ts_SQL += " where TA06_FAD2.TA06_firmanr= '" & SystemConfig.G_Comp.Nr & "'"
        ts_SQL += " and TA06_FAD2.TA06_FA_Nr = '" & AFANr & "' "
        ' Operation numbers are compared as text: '0100' < '0200' holds, but '90' < '100' does
        ' not.
        ts_SQL += " and TA06_FAD2.TA06_FA_AgNr < '" & AAgNr & "'"

        ' An empty AAufStat means no status filter. Values below "3" (for example "2") select that
        ' exact status, and "3" or higher selects rows strictly below it, so "3" matches '0', '1'
        ' and '2'.
        If AAufStat.Length > 0 Then
            If AAufStat < "3" Then
                ts_SQL += " and TA06_Auf_Stat = '" & TA06SqlText(AAufStat) & "'"
            Else
                ts_SQL += " and TA06_Auf_Stat < '" & TA06SqlText(AAufStat) & "'"
            End If
        End If

        ts_result = ContentFormatter.SQLDirect(ts_SQL, "ks001.TA06_UpdateStatusFini", Nothing, ts_Cmt, False)
        ' Each step stops the routine on failure, so later steps are skipped and FAD1 stays as it
        ' was.
        If ts_result.Length > 0 Then Exit Sub

        ts_SQL = "Update TA06_FAD2 "
        ts_SQL += " Set TA06_Auf_Stat = "
        ts_SQL += " Case when (Ta06_Auf_Stat < '" & AAufStatFini & "' ) then '" & AAufStatFini & "' else ta06_auf_stat  end"
        ' Closing an operation books its full planned quantity as actual and good quantity.
        ts_SQL += " ,TA06_Ist_Me  =  TA06_Soll_Me"
        ts_SQL += " ,TA06_Ist_Me_gut  =  TA06_Soll_Me"
        ts_SQL += " ,TA06_Aenderung = '" & ts_endterm_ist & "'"
        ts_SQL += " where TA06_firmanr= '" & SystemConfig.G_Comp.Nr & "'"
        ts_SQL += " and TA06_FA_Nr = '" & AFANr & "' "
        ts_SQL += " and TA06_FA_AgNr < '" & AAgNr & "'"
        If AAufStat.Length > 0 Then
            If AAufStat < "3" Then
                ts_SQL += " and TA06_Auf_Stat = '" & TA06SqlText(AAufStat) & "'"
            Else
                ts_SQL += " and TA06_Auf_Stat < '" & TA06SqlText(AAufStat) & "'"
            End If
        End If

        ts_result = ContentFormatter.SQLDirect(ts_SQL, "ks001.TA06_UpdateStatusFini", Nothing, ts_Cmt, False)
        If ts_result.Length > 0 Then Exit Sub

        ts_SQL = "Update TA06_FAD1 set TA06_Auf_Stat = b.TA06_Auf_Stat "
        ts_SQL += " ,TA06_Status = b.TA06_Status"
        ts_SQL += " ,TA06_Platz_Ist = b.TA06_Platz_Ist "
        ts_SQL += " ,TA06_Ist_PersNr = c.TA06_Ist_PersNr"
        ts_SQL += " ,TA06_StartPersNr = c.TA06_StartPersNr"
        ts_SQL += " ,TA06_StartTerm_Ist = c.TA06_StartTerm_Ist"
        ts_SQL += " ,TA06_EndPersNr = c.TA06_EndPersNr"
        ts_SQL += " ,TA06_EndTerm_Ist = c.TA06_EndTerm_Ist"
        ts_SQL += " from TA06_FAD1 as a "
        ts_SQL += " inner join TA06_FAD2 as b on b.TA06_FirmaNr = a.TA06_FirmaNr and b.TA06_BelegNr = a.TA06_BelegNr "
        ts_SQL += " and b.TA06_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        ts_SQL += " and b.TA06_FA_Nr = '" & AFANr & "' "
        ' Matching on the timestamp just written limits the FAD1 copy to rows changed by the FAD2
        ' update above.
        ts_SQL += " and b.TA06_Aenderung ='" & ts_endterm_ist & "'"
        ts_SQL += " inner join TA06_FAD3 as c on c.TA06_FirmaNr = b.TA06_FirmaNr and c.TA06_BelegNr = b.TA06_BelegNr "

        ts_result = ContentFormatter.SQLDirect(ts_SQL, "ks001.TA06_UpdateStatusFini", Nothing, ts_Cmt, False)

    End Sub

    ''' <summary>
    ''' Does the same three-step close as TA06_UpdateStatusFini, but selects rows by actual place
    ''' (TA06_Platz_Ist) and an exact current status instead of by order and operation number.
    ''' </summary>
    Public Shared Sub TA06_UpdateStatusFiniT905(ByVal AT905_Nr As String,
                                            ByVal APersnr As Int64,
                                            ByVal AAufStatSet As String,
                                            ByVal AAufStat As String)

        Dim ts_SQL As String = ""
        Dim ts_endterm_ist As String
        Dim ts_Cmt As String
        Dim ts_result As String

        ts_endterm_ist = DaltetecHelper.GetDate(3, Now(), SysVar.G_SepDate, SysVar.G_SepTime, True)
        ' Passed to SQLDirect as the comment for each statement.
        ts_Cmt = "Fehler bei Update ta06_UpdateStatusFiniT905 = " & AT905_Nr

        AT905_Nr = TA06SqlText(AT905_Nr)
        AAufStatSet = TA06SqlText(AAufStatSet)
        AAufStat = TA06SqlText(AAufStat)

        ts_SQL = "Update TA06_FAD3 set TA06_EndTerm_Ist = '" & ts_endterm_ist & "'"
        ts_SQL += " ,TA06_EndPersNr = " & APersnr.ToString
        ts_SQL += " from TA06_FAD3 "
        ts_SQL += " inner join TA06_FAD2 on TA06_FAD3.TA06_FirmaNr = TA06_FAD2.TA06_FirmaNr and TA06_FAD3.TA06_BelegNr = TA06_FAD2.TA06_BelegNr"
        ts_SQL += " where TA06_FAD2.TA06_firmanr= '" & SystemConfig.G_Comp.Nr & "'"
        ts_SQL += " and TA06_FAD2.TA06_Platz_Ist = '" & AT905_Nr & "'" ' !!! PlatzIst
        ' FAD3 must be stamped before FAD2 is updated, because the FAD2 update can change
        ' TA06_Auf_Stat so that it no longer equals AAufStat.
        ts_SQL += " and TA06_FAD2.TA06_Auf_Stat = '" & AAufStat & "'"
        ts_result = ContentFormatter.SQLDirect(ts_SQL, "ks001.TA06_UpdateStatusFiniT905", Nothing, ts_Cmt, False)
        If ts_result.Length > 0 Then Exit Sub

        ts_SQL = "Update TA06_FAD2 "
        ts_SQL += " Set TA06_Auf_Stat = "
        ' The status is raised to AAufStatSet only when it is currently lower; either way the
        ' quantities and TA06_Aenderung are written.
        ts_SQL += " Case when (Ta06_Auf_Stat < '" & AAufStatSet & "' ) then '" & AAufStatSet & "' else ta06_auf_stat  end"
        ts_SQL += " ,TA06_Ist_Me  =  TA06_Soll_Me"
        ts_SQL += " ,TA06_Ist_Me_gut  =  TA06_Soll_Me"
        ts_SQL += " ,TA06_Aenderung = '" & ts_endterm_ist & "'"
        ts_SQL += " where TA06_firmanr= '" & SystemConfig.G_Comp.Nr & "'"
        ts_SQL += " and TA06_Platz_Ist = '" & AT905_Nr & "'" ' !!! PlatzIst
        ts_SQL += " and TA06_Auf_Stat = '" & AAufStat & "'"

        ts_result = ContentFormatter.SQLDirect(ts_SQL, "ks001.TA06_UpdateStatusFiniT905", Nothing, ts_Cmt, False)
        If ts_result.Length > 0 Then Exit Sub


        ts_SQL = "Update TA06_FAD1 set TA06_Auf_Stat = b.TA06_Auf_Stat "
        ts_SQL += " ,TA06_Status = b.TA06_Status"
        ts_SQL += " ,TA06_Platz_Ist = b.TA06_Platz_Ist "
        ts_SQL += " ,TA06_Ist_PersNr = c.TA06_Ist_PersNr"
        ts_SQL += " ,TA06_StartPersNr = c.TA06_StartPersNr"
        ts_SQL += " ,TA06_StartTerm_Ist = c.TA06_StartTerm_Ist"
        ts_SQL += " ,TA06_EndPersNr = c.TA06_EndPersNr"
        ts_SQL += " ,TA06_EndTerm_Ist = c.TA06_EndTerm_Ist"
        ts_SQL += " from TA06_FAD1 as a "
        ts_SQL += " inner join TA06_FAD2 as b on b.TA06_FirmaNr = a.TA06_FirmaNr and b.TA06_BelegNr = a.TA06_BelegNr "
        ts_SQL += " and b.TA06_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        ' Matches the rows stamped in the step above by place and timestamp.
        ts_SQL += " and b.TA06_Platz_Ist = '" & AT905_Nr & "'"
        ts_SQL += " and b.TA06_Aenderung ='" & ts_endterm_ist & "'"
        ts_SQL += " inner join TA06_FAD3 as c on c.TA06_FirmaNr = b.TA06_FirmaNr and c.TA06_BelegNr = b.TA06_BelegNr "

        ts_result = ContentFormatter.SQLDirect(ts_SQL, "ks001.TA06_UpdateStatusFiniT905", Nothing, ts_Cmt, False)

    End Sub

    ''' <summary>
    ''' Prepares a value for a single-quoted SQL literal. Nothing becomes "", and each apostrophe is
    ''' doubled, so AB'C becomes AB''C.
    ''' </summary>
    Private Shared Function TA06SqlText(ByVal AValue As String) As String
        If AValue Is Nothing Then Return ""
        Return AValue.Replace("'", "''")
    End Function


End Class
