Imports SBSXMLTOOLS
Imports System.Data.SqlClient
Imports System.Math
Imports GalroRio.DaltetecHelper

Partial Public Class TimeRecordData


    Public Shared Function TA06Insert(ByRef AClv As CollectionVars, ByRef ASqlCmd As IDbCommand, ByRef Axmld_S903 As System.Xml.XmlDocument) As Boolean
        Dim lSqlStr As String
        Dim lDateTimeS As String
        Dim lSqlOK As Boolean = True
        Dim FLg_NewCom As Boolean = False

        lDateTimeS = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)
        ''---------------------------------------------------------------------
        '' Fügen Kopfdaten ein
        ''---------------------------------------------------------------------
        lSqlStr = ""
        lSqlStr = "INSERT INTO TA06_FAD1 ("
        lSqlStr = lSqlStr & "TA06_FirmaNr"
        lSqlStr = lSqlStr & ",TA06_FA_NR"
        lSqlStr = lSqlStr & ",TA06_FA_AgNr"
        lSqlStr = lSqlStr & ",TA06_FA_Sort"
        lSqlStr = lSqlStr & ",TA06_BelegNr"
        lSqlStr = lSqlStr & ",TA06_FA_Art"
        lSqlStr = lSqlStr & ",TA06_AgBez"
        lSqlStr = lSqlStr & ",TA06_Kommentar"
        lSqlStr = lSqlStr & ",TA06_ErpNR"
        lSqlStr = lSqlStr & ",TA06_Platz_Soll"
        lSqlStr = lSqlStr & ",TA06_Platz_Ist"
        lSqlStr = lSqlStr & ",TA06_StartTerm_Plan"
        lSqlStr = lSqlStr & ",TA06_EndTerm_Plan"
        lSqlStr = lSqlStr & ",TA06_GruppeNr"
        lSqlStr = lSqlStr & ",TA06_ArtikelNR"
        lSqlStr = lSqlStr & ",TA06_VAR1"
        lSqlStr = lSqlStr & ",TA06_VAR1BEZ"
        lSqlStr = lSqlStr & ",TA06_RueckArt"
        lSqlStr = lSqlStr & ",TA06_MeEinheit"
        lSqlStr = lSqlStr & ",TA06_MeFaktor"
        lSqlStr = lSqlStr & ",TA06_Soll_Me"
        lSqlStr = lSqlStr & ",TA06_Soll_ME_MinPro"
        lSqlStr = lSqlStr & ",TA06_Soll_ME_Plus"
        lSqlStr = lSqlStr & ",TA06_Ist_Me"
        lSqlStr = lSqlStr & ",TA06_Ist_Me_Gut"
        lSqlStr = lSqlStr & ",TA06_Ist_Me_Aus"
        lSqlStr = lSqlStr & ",TA06_Ist_PersNr"
        lSqlStr = lSqlStr & ",TA06_ZusArt"
        lSqlStr = lSqlStr & ",TA06_TE"
        lSqlStr = lSqlStr & ",TA06_TE1"
        lSqlStr = lSqlStr & ",TA06_TR"
        lSqlStr = lSqlStr & ",TA06_TR1"
        lSqlStr = lSqlStr & ",TA06_TrGrWechsel"
        lSqlStr = lSqlStr & ",TA06_TRGrNR"
        lSqlStr = lSqlStr & ",TA06_ZyklZeit"
        lSqlStr = lSqlStr & ",TA06_QsKN"
        lSqlStr = lSqlStr & ",TA06_WerkzeugNr"
        lSqlStr = lSqlStr & ",TA06_Mat01"
        lSqlStr = lSqlStr & ",TA06_Mat02"
        lSqlStr = lSqlStr & ",TA06_MatBuch"
        lSqlStr = lSqlStr & ",TA06_NC_Prog"
        lSqlStr = lSqlStr & ",TA06_NC_Status"
        lSqlStr = lSqlStr & ",TA06_Freigabe"
        lSqlStr = lSqlStr & ",TA06_Gen_Stat"
        lSqlStr = lSqlStr & ",TA06_Auf_Stat"
        lSqlStr = lSqlStr & ",TA06_Sys_Stat"
        lSqlStr = lSqlStr & ",TA06_Status"
        lSqlStr = lSqlStr & ",TA06_TE_Soll"
        lSqlStr = lSqlStr & ",TA06_StartPersnr"
        lSqlStr = lSqlStr & ",TA06_EndPersnr"
        lSqlStr = lSqlStr & ",TA06_LagerPlatz"
        lSqlStr = lSqlStr & ",TA06_WagenNr"
        lSqlStr = lSqlStr & ",TA06_Istzeit"
        lSqlStr = lSqlStr & ",TA06_PrKn1"
        lSqlStr = lSqlStr & ",TA06_PrKn2"
        lSqlStr = lSqlStr & ",TA06_TVLT"
        lSqlStr = lSqlStr & ",TA06_TVLTGrp"
        lSqlStr = lSqlStr & ",TA06_Herkunft"
        lSqlStr = lSqlStr & ",TA06_TE2"
        lSqlStr = lSqlStr & ",TA06_TE2ZB"
        lSqlStr = lSqlStr & ",TA06_TE2_Soll"
        lSqlStr = lSqlStr & ",TA06_Anlage"
        lSqlStr = lSqlStr & ",TA06_Aenderung "
        lSqlStr = lSqlStr & ",TA06_User"
        lSqlStr = lSqlStr & ") VALUES ("
        lSqlStr = lSqlStr & "'" & SystemConfig.G_Comp.Nr & "' "
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_FA_NR") & "' "
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_FA_AGNR") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_FA_SORT") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_BELEGNR") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_FA_ART") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_AGBEZ") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_KOMMENTAR") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_ERPNR") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_PLATZ_SOLL") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_PLATZ_IST") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_STARTTERM_PLAN") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_ENDTERM_PLAN") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_GRUPPENR") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_ARTIKELNR") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_VAR1") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_VAR1BEZ") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_RUECKART") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_MEEINHEIT") & "'"
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_MEFAKTOR")
        lSqlStr = lSqlStr & "," & Replace(AClv.GetValue("TA06_SOLL_ME"), ",", ".")
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_ME_MINPRO")
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_ME_PLUS")
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_IST_ME")
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_IST_ME_GUT")
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_IST_ME_AUS")
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_IST_PERSNR")
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_ZUSART") & "'"
        lSqlStr = lSqlStr & "," & Replace(AClv.GetValue("TA06_TE"), ",", ".")
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_TE1")
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_TR")
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_TR1")
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_TRGRWECHSEL") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_TRGRNR") & "'"
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_ZYKLZEIT")
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_QSKN") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_WERKZEUGNR") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_MAT01") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_MAT02") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_MATBUCH") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_NC_PROG") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_NC_STATUS") & "'"
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_FREIGABE")
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_GEN_STAT") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_AUF_STAT") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_SYS_STAT") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_STATUS") & "'"
        lSqlStr = lSqlStr & "," & Replace(AClv.GetValue("TA06_TE_SOLL"), ",", ".")
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_STARTPERSNR")
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_ENDPERSNR")
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_LAGERPLATZ") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_WAGENNR") & "'"
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_ISTZEIT")
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_PRKN1")
        lSqlStr = lSqlStr & "," & AClv.GetValue("TA06_PRKN2")
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_TVLT") & "'"
        lSqlStr = lSqlStr & ",'" & AClv.GetValue("TA06_TVLTGrp") & "'"
        lSqlStr = lSqlStr & ",'AU'"
        lSqlStr = lSqlStr & "," & Replace(AClv.GetValue("TA06_TE2"), ",", ".")
        lSqlStr = lSqlStr & "," & Replace(AClv.GetValue("TA06_TE2ZB"), ",", ".")
        lSqlStr = lSqlStr & "," & Replace(AClv.GetValue("TA06_TE2_Soll"), ",", ".")
        lSqlStr = lSqlStr & ",'" & lDateTimeS & "'"
        '' Fügen User hinzu

        lSqlStr = lSqlStr & ",'" & lDateTimeS & "'"
        lSqlStr = lSqlStr & ",'" & SysVar.Gs_User & "'"

        lSqlStr = lSqlStr & ")"

        Try
            If ASqlCmd Is Nothing Then
                ASqlCmd = SysVar.DBCon.CreateCommand
                FLg_NewCom = True
            End If

            ASqlCmd.CommandText = lSqlStr
            ASqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            lSqlOK = False
            If TypeOf (ex) Is SqlException Then
                Dim SqlEx As SqlException = CType(ex, SqlException)
                Select Case SqlEx.Number
                    Case 2627
                    Case Else
                        RaiseEvent OnLog("ks006.TA06Insert", "ErrLog", ex.Message & vbCr & lSqlStr)
                End Select
            Else
                RaiseEvent OnLog("ks006.TA06Insert", "ErrLog", ex.Message & vbCr & lSqlStr)
            End If
        End Try

        Try
            TA06Insert2(AClv, ASqlCmd, Axmld_S903)
            TA06Insert3(AClv, ASqlCmd, Axmld_S903)
        Catch ex As Exception
        End Try
        Return lSqlOK

    End Function

End Class
