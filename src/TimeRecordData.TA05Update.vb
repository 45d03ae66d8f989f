' Updates rows of the TA05_FAK1 table through the shared connection SysVar.DBCon, and prepares the
' CollectionVars records those updates read. TA05_GetClv builds a record with a default for every
' key, TA05_CopyUpdate removes status, quantity, price and creation keys from a record, and
' TA05Update writes the remaining columns of one row chosen by company number and TA05_FA_NR. The
' status methods change only status and timestamp columns, either for one order number or for
' every company row in a given Sys_Stat. Each value becomes a positional ? placeholder that SqlPar
' adds in the order the text is built, so text and parameter list must grow together. Failures are
' reported through events and a False return, not thrown.
Imports System.Data.SqlClient

Partial Public Class TimeRecordData

    ''' <summary>
    ''' Sets the descriptive, dimension, scheduling, text, sort and logistics columns of the row
    ''' whose company number is SystemConfig.G_Comp.Nr and whose TA05_FA_NR matches AClv. The
    ''' ExecuteNonQuery row count is ignored, so a missing row still returns True. Because ASqlCmd
    ''' is ByRef, a caller passing Nothing receives the command created here and can pass it again
    ''' on later calls.
    ''' </summary>
    Public Shared Function TA05Update(ByRef AClv As CollectionVars, ByRef ASqlCmd As IDbCommand, ByRef Axmld_S903 As System.Xml.XmlDocument) As Boolean

        Dim Lye_RC As Boolean = True
        Dim Lst_Sql As String
        Dim Lst_Now As String
        Dim Lb_New As Boolean = False

        Dim Lst_Msg As String = ""


        Lst_Now = DaltetecHelper.GetDate(3, Now(), SysVar.G_SepDate, SysVar.G_SepTime, True)
        Lst_Sql = ""

        Try
            If ASqlCmd Is Nothing Then
                ASqlCmd = SysVar.DBCon.CreateCommand()
                Lb_New = True
            End If
            ' A reused command still holds the parameters of its previous statement, and the
            ' positional placeholders would then bind to those stale values.
            ASqlCmd.Parameters.Clear()

            Lst_Sql = "Update TA05_FAK1 SET "

            Lst_Sql = Lst_Sql + "TA05_KD_AUFNR = " + SqlPar(ASqlCmd, AClv.GetValue("TA05_KD_AUFNR")) + " "
            Lst_Sql = Lst_Sql + ",TA05_AUFART= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_AUFART")) + " "
            Lst_Sql = Lst_Sql + ",TA05_ARTIKELNR= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_ARTIKELNR")) + " "
            Lst_Sql = Lst_Sql + ",TA05_ARTIKELBEZ= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_ARTIKELBEZ"))

            ' Numeric columns pass through SqlNum first, so "12,5" is sent as the decimal 12.5. A
            ' value that does not parse throws FormatException before anything executes, and the
            ' Catch below turns that into False.
            Lst_Sql = Lst_Sql + ",TA05_MASS01= " + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_MASS01")))
            Lst_Sql = Lst_Sql + ",TA05_MASS02= " + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_MASS02")))
            Lst_Sql = Lst_Sql + ",TA05_MASS03= " + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_MASS03")))

            Lst_Sql = Lst_Sql + ",TA05_VOLUMEN= " + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_VOLUMEN")))
            Lst_Sql = Lst_Sql + ",TA05_FRONTEN= " + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_FRONTEN")))
            Lst_Sql = Lst_Sql + ",TA05_SCHUB= " + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_SCHUB")))

            Lst_Sql = Lst_Sql + ",TA05_MERKM_ID= " + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_MERKM_ID")))

            Lst_Sql = Lst_Sql + ",TA05_MODELL=" + SqlPar(ASqlCmd, AClv.GetValue("TA05_MODELL")) + " "

            Lst_Sql = Lst_Sql + ",TA05_MASTERAUFNR= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_MASTERAUFNR")) + " "
            Lst_Sql = Lst_Sql + ",TA05_MASTERARTIKEL= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_MASTERARTIKEL")) + " "

            Lst_Sql = Lst_Sql + ",TA05_PULKNR= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_PULKNR")) + " "
            Lst_Sql = Lst_Sql + ",TA05_QS_KN= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_QS_KN")) + " "

            Lst_Sql = Lst_Sql + ",TA05_STARTTERMIN= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_STARTTERMIN")) + " "
            Lst_Sql = Lst_Sql + ",TA05_ENDTERMIN= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_ENDTERMIN")) + " "

            Lst_Sql = Lst_Sql + ",TA05_PRIO= " + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_PRIO")))


            Lst_Sql = Lst_Sql + ",TA05_DISPOSERIENNR= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_DISPOSERIENNR")) + " "
            Lst_Sql = Lst_Sql + ",TA05_ZEICHNUNGSNR= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_ZEICHNUNGSNR")) + " "

            Lst_Sql = Lst_Sql + ",TA05_TEXT01= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_TEXT01")) + " "
            Lst_Sql = Lst_Sql + ",TA05_TEXT02= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_TEXT02")) + " "
            Lst_Sql = Lst_Sql + ",TA05_TEXT03= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_TEXT03")) + " "
            Lst_Sql = Lst_Sql + ",TA05_TEXT04= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_TEXT04")) + " "
            Lst_Sql = Lst_Sql + ",TA05_TEXT05= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_TEXT05")) + " "

            Lst_Sql = Lst_Sql + ",TA05_STRSORT_01= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_STRSORT_01")) + " "
            Lst_Sql = Lst_Sql + ",TA05_STRSORT_02= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_STRSORT_02")) + " "
            Lst_Sql = Lst_Sql + ",TA05_INTSORT_01= " + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_INTSORT_01")))
            Lst_Sql = Lst_Sql + ",TA05_INTSORT_02= " + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_INTSORT_02")))

            Lst_Sql = Lst_Sql + ",TA05_FREIGABE= " + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_FREIGABE")))

            Lst_Sql = Lst_Sql + ",TA05_Tournummer = " + SqlPar(ASqlCmd, AClv.GetValue("TA05_TOURNUMMER"))
            Lst_Sql = Lst_Sql + ",TA05_LagerPlatz= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_LAGERPLATZ"))
            Lst_Sql = Lst_Sql + ",TA05_WagenNr= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_WAGENNR"))

            Lst_Sql = Lst_Sql + ",TA05_KLASSE= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_KLASSE")) + " "

            Lst_Sql = Lst_Sql + ",TA05_AFPLAN= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_AFPLAN")) + " "
            Lst_Sql = Lst_Sql + ",TA05_AFPLANFT= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_AFPLANFT")) + " "
            Lst_Sql = Lst_Sql + ",TA05_QM= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_QM")) + " "

            ' TA05_QM and TA05_MENGE are bound as the raw stored strings without SqlNum, so no
            ' comma-to-dot conversion happens for them.
            Lst_Sql = Lst_Sql + ",TA05_MENGE= " + SqlPar(ASqlCmd, AClv.GetValue("TA05_MENGE")) + " "

            ' The WHERE placeholders are appended last, so their two parameters come after all SET
            ' values in the collection.
            Lst_Sql = Lst_Sql + " where "
            Lst_Sql = Lst_Sql + " TA05_FirmaNR = " + SqlPar(ASqlCmd, SystemConfig.G_Comp.Nr)
            Lst_Sql = Lst_Sql + " and TA05_FA_NR = " + SqlPar(ASqlCmd, AClv.GetValue("TA05_FA_NR")) + " "

            ASqlCmd.CommandText = Lst_Sql
            ASqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            Dim LSqlEx As SqlClient.SqlException

            Lye_RC = False
            ' An SqlException with Number 2627 produces no log entry but still yields False. Every
            ' other failure is logged through OnLog, with the statement text appended after a
            ' carriage return.
            If TypeOf ex Is SqlException Then
                LSqlEx = ex
                Select Case LSqlEx.Number
                    Case 2627
                    Case Else
                        RaiseEvent OnLog("ks001.TA05Update", "ErrLog", ex.Message + vbCr + Lst_Sql)
                End Select
            Else
                RaiseEvent OnLog("ks001.TA05Update", "ErrLog", ex.Message + vbCr + Lst_Sql)
            End If
        End Try
        Return Lye_RC

    End Function
    ''' <summary>
    ''' Sets TA05_Auf_Stat for one order number and stamps TA05_Aenderung with the current time.
    ''' Status "1" also records the start time. Status "3" records the end time plus AMengeIstGut
    ''' and AMengeIstAus. Any other status changes only the status and the change time. Unlike
    ''' TA05Update, it always creates its own command and disposes it.
    ''' </summary>
    Public Shared Function TA05UpdateStatus(AFANr As String, AStatus As String, AMengeIstGut As Double, AMengeIstAus As Double, ByRef Axmld_S903 As System.Xml.XmlDocument) As Boolean
        Dim Lye_Rc As Boolean = True
        Dim Lst_Sql As String
        Dim Lst_Now As String
        Dim lsqlCmd As IDbCommand = Nothing


        Lst_Now = DaltetecHelper.GetDate(3, Now(), SysVar.G_SepDate, SysVar.G_SepTime, False)
        Lst_Sql = ""

        Try
            lsqlCmd = SysVar.DBCon.CreateCommand()

            Lst_Sql = "Update TA05_FAK1 Set "

            Lst_Sql = Lst_Sql + " TA05_Auf_Stat = " + SqlPar(lsqlCmd, AStatus) + " "

            If AStatus = "1" Then
                ' The timestamp is concatenated as a quoted literal rather than bound, so it adds
                ' no parameter and does not shift the positions of the ? placeholders.
                Lst_Sql = Lst_Sql + ", TA05_StartTermin = '" + Lst_Now + "' "
            End If


            If AStatus = "3" Then
                Lst_Sql = Lst_Sql + ", TA05_EndTermin = '" + Lst_Now + "' "
                Lst_Sql = Lst_Sql + ", TA05_MengeIst = " + SqlPar(lsqlCmd, AMengeIstGut)
                Lst_Sql = Lst_Sql + ", TA05_MengeAus = " + SqlPar(lsqlCmd, AMengeIstAus)
            End If
            Lst_Sql = Lst_Sql + ", TA05_Aenderung = '" + Lst_Now + "' "

            Lst_Sql = Lst_Sql + " where "
            Lst_Sql = Lst_Sql + "TA05_FirmaNR =" + SqlPar(lsqlCmd, SystemConfig.G_Comp.Nr) + " "
            Lst_Sql = Lst_Sql + "and TA05_FA_Nr = " + SqlPar(lsqlCmd, AFANr) + " "

            lsqlCmd.CommandText = Lst_Sql
            lsqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            Lye_Rc = False
            ' The failing statement text is stored in the global message collection under _Msg1
            ' before OnErrorMsg is raised with message key MSG0029.
            SystemConfig.GCLV_Msg.Put(Lst_Sql, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.TA50UpdateStatuss", ex, "ks001.TA50UpdateStatus", "MSG0029", "", "", Axmld_S903)
        End Try

        ' Dispose runs after the Try block, so it is reached on both the success and the failure
        ' path.
        lsqlCmd.Dispose()

        Return Lye_Rc


    End Function
    ''' <summary>
    ''' Moves every row of the current company whose TA05_Sys_Stat equals AFromStatus to AStatus in
    ''' one statement, for example all rows in state "1" to "2", and stamps their change time. If no
    ''' row is in AFromStatus, nothing changes and the method still returns True.
    ''' </summary>
    Public Shared Function TA05UpdateSys_Stat(AFromStatus As String, AStatus As String) As Boolean
        Dim Lye_Rc As Boolean = True
        Dim Lst_Sql As String
        Dim Lst_Now As String
        Dim LSqlCmd As IDbCommand = Nothing


        Lst_Now = DaltetecHelper.GetDate(3, Now(), SysVar.G_SepDate, SysVar.G_SepTime, False)
        Lst_Sql = ""
        Lst_Sql = "Update TA05_FAK1 Set "

        Try
            LSqlCmd = SysVar.DBCon.CreateCommand()

            Lst_Sql = Lst_Sql + " TA05_Sys_Stat = " + SqlPar(LSqlCmd, AStatus) + " "
            Lst_Sql = Lst_Sql + ", TA05_Aenderung = '" + Lst_Now + "' "

            Lst_Sql = Lst_Sql + " where "
            Lst_Sql = Lst_Sql + "TA05_FirmaNR =" + SqlPar(LSqlCmd, SystemConfig.G_Comp.Nr) + " "
            Lst_Sql = Lst_Sql + "and TA05_Sys_Stat = " + SqlPar(LSqlCmd, AFromStatus) + " "

            LSqlCmd.CommandText = Lst_Sql
            LSqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            Lye_Rc = False
            SystemConfig.GCLV_Msg.Put(Lst_Sql, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.TA05UpdateSys_Stat", ex, "ks001.TA05UpdateSys_Stat", "MSG0029", "", "", Nothing)
        End Try
        LSqlCmd.Dispose()
        Return Lye_Rc

    End Function
    ''' <summary>
    ''' Performs the same update as TA05UpdateSys_Stat, but targets the row identified by order
    ''' number AFANr instead of every row in a source status.
    ''' </summary>
    Public Shared Function TA05UpdateSysStat(AFANr As String, AStatus As String) As Boolean
        Dim Lye_Rc As Boolean = True
        Dim Lst_Sql As String
        Dim Lst_Now As String
        Dim LsqlCmd As IDbCommand = Nothing


        Lst_Now = DaltetecHelper.GetDate(3, Now(), SysVar.G_SepDate, SysVar.G_SepTime, False)
        Lst_Sql = ""
        Lst_Sql = "Update TA05_FAK1 Set "

        Try
            LsqlCmd = SysVar.DBCon.CreateCommand()

            Lst_Sql = Lst_Sql + " TA05_Sys_Stat = " + SqlPar(LsqlCmd, AStatus) + " "
            Lst_Sql = Lst_Sql + ", TA05_Aenderung = '" + Lst_Now + "' "

            Lst_Sql = Lst_Sql + " where "
            Lst_Sql = Lst_Sql + "TA05_FirmaNR =" + SqlPar(LsqlCmd, SystemConfig.G_Comp.Nr) + " "
            Lst_Sql = Lst_Sql + "and TA05_FA_Nr = " + SqlPar(LsqlCmd, AFANr) + " "

            LsqlCmd.CommandText = Lst_Sql
            LsqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            Lye_Rc = False
            SystemConfig.GCLV_Msg.Put(Lst_Sql, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.TA05UpdateSysStat", ex, "ks001.TA05UpdateSysStat", "MSG0029", "", "", Nothing)
        End Try
        LsqlCmd.Dispose()
        Return Lye_Rc

    End Function

    ''' <summary>
    ''' Adds one unnamed parameter holding AValue, with Nothing replaced by an empty string, and
    ''' returns the "?" marker to splice into the SQL text. Parameters match by position, so each
    ''' call must happen exactly where its marker goes. A call whose marker is not placed in the
    ''' text would shift every later value.
    ''' </summary>
    Private Shared Function SqlPar(ACmd As IDbCommand, AValue As Object) As String
        Dim LPar As IDbDataParameter = ACmd.CreateParameter()
        LPar.Value = If(AValue, CObj(""))
        ACmd.Parameters.Add(LPar)
        Return "?"
    End Function

    ''' <summary>
    ''' Accepts either comma or dot as the decimal separator by turning commas into dots and parsing
    ''' with the invariant culture. For example, "3,75" becomes 3.75 and "1e3" becomes 1000. A value
    ''' using both separators, such as "1.234,5", becomes "1.234.5" and throws FormatException, as
    ''' does an empty string.
    ''' </summary>
    Private Shared Function SqlNum(AValue As String) As Decimal
        Return Decimal.Parse(Replace(AValue, ",", "."), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Builds a new TA05_FAK1 record containing every key TA05Update reads except TA05_FA_NR, plus
    ''' status, quantity, price and audit keys. Numeric fields start as "0" so SqlNum can parse
    ''' them, and text fields start empty. Both schedule dates get ADateDefault, and the company
    ''' number and user come from SystemConfig.
    ''' </summary>
    Public Shared Function TA05_GetClv(ADateDefault As String) As CollectionVars
        Dim LClv_TA05 As CollectionVars = New CollectionVars("")

        LClv_TA05.Put(SystemConfig.G_Comp.Nr, "TA05_FIRMANR")
        LClv_TA05.Put("", "TA05_KD_AUFNR")
        LClv_TA05.Put("", "TA05_AUFART")

        LClv_TA05.Put("", "TA05_ARTIKELNR")
        LClv_TA05.Put("", "TA05_ARTIKELBEZ")

        LClv_TA05.Put("0", "TA05_MASS01")
        LClv_TA05.Put("0", "TA05_MASS02")
        LClv_TA05.Put("0", "TA05_MASS03")

        LClv_TA05.Put("0", "TA05_RMASS01")
        LClv_TA05.Put("0", "TA05_RMASS02")
        LClv_TA05.Put("0", "TA05_RMASS03")

        LClv_TA05.Put("0", "TA05_VOLUMEN")
        LClv_TA05.Put("0", "TA05_FRONTEN")
        LClv_TA05.Put("0", "TA05_SCHUB")

        LClv_TA05.Put("0", "TA05_MERKM_ID")

        LClv_TA05.Put("", "TA05_MODELL")

        LClv_TA05.Put("", "TA05_MASTERAUFNR")
        LClv_TA05.Put("", "TA05_MASTERARTIKEL")

        LClv_TA05.Put("", "TA05_PULKNR")
        LClv_TA05.Put("", "TA05_QS_KN")

        LClv_TA05.Put(ADateDefault, "TA05_STARTTERMIN")
        LClv_TA05.Put(ADateDefault, "TA05_ENDTERMIN")

        LClv_TA05.Put("0", "TA05_MENGEIST")
        LClv_TA05.Put("0", "TA05_MENGEAUS")
        LClv_TA05.Put("0", "TA05_ISTZEIT")

        LClv_TA05.Put("0", "TA05_PRIO")

        LClv_TA05.Put("", "TA05_DISPOSERIENNR")
        LClv_TA05.Put("", "TA05_ZEICHNUNGSNR")

        LClv_TA05.Put("", "TA05_TEXT01")
        LClv_TA05.Put("", "TA05_TEXT02")
        LClv_TA05.Put("", "TA05_TEXT03")
        LClv_TA05.Put("", "TA05_TEXT04")
        LClv_TA05.Put("", "TA05_TEXT05")

        LClv_TA05.Put("", "TA05_STRSORT_01")
        ' TA05_STRSORT_02 defaults to "0", although TA05Update binds it as text without SqlNum.
        LClv_TA05.Put("0", "TA05_STRSORT_02")
        LClv_TA05.Put("0", "TA05_INTSORT_01")
        LClv_TA05.Put("0", "TA05_INTSORT_02")

        LClv_TA05.Put("0", "TA05_FREIGABE")

        LClv_TA05.Put("0", "TA05_PREIS")
        LClv_TA05.Put("0", "TA05_PREIS1")

        LClv_TA05.Put("0", "TA05_AUF_STAT")
        LClv_TA05.Put("0", "TA05_SYS_STAT")

        LClv_TA05.Put("0", "TA05_STATUS")

        LClv_TA05.Put("", "TA05_HERKUNFT")

        LClv_TA05.Put("", "VAR1")
        LClv_TA05.Put("", "VAR1BEZ")

        LClv_TA05.Put("", "TA05_KLASSE")

        LClv_TA05.Put("", "TA05_AFPLAN")
        LClv_TA05.Put("", "TA05_AFPLANFT")

        LClv_TA05.Put("0", "TA05_QM")
        LClv_TA05.Put("0", "TA05_MENGE")

        LClv_TA05.Put("", "TA05_TOURNUMMER")
        LClv_TA05.Put("", "TA05_LAGERPLATZ")
        LClv_TA05.Put("", "TA05_WAGENNR")

        LClv_TA05.Put("0", "TA05_MENGEFT")
        LClv_TA05.Put("0", "TA05_MFMASS")

        LClv_TA05.Put("", "TA05_MASSKN")

        LClv_TA05.Put("0", "TA05_GEWICHT")

        LClv_TA05.Put("", "TA05_ANLAGE")
        LClv_TA05.Put("", "TA05_AENDERUNG")

        LClv_TA05.Put(SystemConfig.G_User.UserId, "TA05_USER")
        Return LClv_TA05
    End Function

    ''' <summary>
    ''' Returns a new record holding every entry of AClv_TA05 except the eight keys listed below:
    ''' creation time, both status fields, actual time, the two actual quantities and the two
    ''' prices. Names are compared upper-cased, so a key matches regardless of case, and kept
    ''' entries keep their original name. An empty input yields an empty record.
    ''' </summary>
    Public Shared Function TA05_CopyUpdate(ByRef AClv_TA05 As CollectionVars) As CollectionVars

        Dim LClv_Copy As CollectionVars = New CollectionVars("")
        Dim LVar_Z As Vars
        Dim I As Integer

        For I = 0 To AClv_TA05.Countx - 1
            LVar_Z = AClv_TA05.GetVars(I)

            Select Case LVar_Z.FieldName.ToUpper
                ' The empty Case branches skip the entry; any other field name falls to Case Else
                ' and is copied.
                Case "TA05_ANLAGE"
                Case "TA05_AUF_STAT"
                Case "TA05_SYS_STAT"
                Case "TA05_ISTZEIT"
                Case "TA05_MENGEIST"
                Case "TA05_MENGEAUS"
                Case "TA05_PREIS"
                Case "TA05_PREIS1"
                Case Else
                    LClv_Copy.Put(LVar_Z.Value, LVar_Z.FieldName)
            End Select

        Next



        Return LClv_Copy

    End Function

End Class
