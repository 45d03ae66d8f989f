Imports System.Xml
Imports Advantage.Data.Provider
Imports System.Data.SqlClient

Partial Public Class TimeRecordData

    Public Shared Function TA06Update(ByRef AClv As CollectionVars, ByRef ASqlCmd As IDbCommand, ByRef Axmld_S903 As XmlDocument) As Boolean
        Dim xReturn As Boolean = True
        Dim xStr As String
        Dim xDatum As String
        Dim xUseTrans As Boolean = False

        xDatum = DaltetecHelper.GetDate(3, Now(), G_SepDate, G_SepTime, True)

        xStr = ""
        'TA06_FAD1 Aufbauen
        xStr = "Update TA06_FAD1 set "
        xStr += " TA06_BelegNr = '" + AClv.GetValue("TA06_BELEGNR") + "'"
        xStr += ",TA06_FA_Art = '" + AClv.GetValue("TA06_FA_ART") + "'"
        xStr += ",TA06_AgBez = '" + AClv.GetValue("TA06_AGBEZ") + "'"
        xStr += ",TA06_Kommentar = '" + AClv.GetValue("TA06_KOMMENTAR") + "'"
        xStr += ",TA06_ErpNR = '" + AClv.GetValue("TA06_ERPNR") + "'"
        xStr += ",TA06_Platz_Soll = '" + AClv.GetValue("TA06_PLATZ_SOLL") + "'"
        xStr += ",TA06_StartTerm_Plan = '" + AClv.GetValue("TA06_STARTTERM_PLAN") + "'"
        xStr += ",TA06_EndTerm_Plan = '" + AClv.GetValue("TA06_ENDTERM_PLAN") + "'"
        xStr += ",TA06_GruppeNr = '" + AClv.GetValue("TA06_GRUPPENR") + "'"
        xStr += ",TA06_ArtikelNR = '" + AClv.GetValue("TA06_ARTIKELNR") + "'"
        xStr += ",TA06_VAR1 = '" + AClv.GetValue("TA06_VAR1") + "'"
        xStr += ",TA06_VAR1BEZ = '" + AClv.GetValue("TA06_VAR1BEZ") + "'"
        xStr += ",TA06_RueckArt = '" + AClv.GetValue("TA06_RUECKART") + "'"
        xStr += ",TA06_MeEinheit = '" + AClv.GetValue("TA06_MEEINHEIT") + "'"
        xStr += ",TA06_MeFaktor = " + AClv.GetValue("TA06_MEFAKTOR")
        xStr += ",TA06_Soll_Me = " + AClv.GetValue("TA06_SOLL_ME")
        xStr += ",TA06_Soll_ME_MinPro = " + AClv.GetValue("TA06_ME_MINPRO")
        xStr += ",TA06_Soll_ME_Plus = " + AClv.GetValue("TA06_ME_PLUS")
        xStr += ",TA06_ZusArt = '" + AClv.GetValue("TA06_ZUSART") + "'"
        xStr += ",TA06_TE = " + Replace(AClv.GetValue("TA06_TE"), ",", ".")
        xStr += ",TA06_TE1 = " + AClv.GetValue("TA06_TE1")
        xStr += ",TA06_TR = " + AClv.GetValue("TA06_TR")
        xStr += ",TA06_TR1 = " + AClv.GetValue("TA06_TR1")
        xStr += ",TA06_TrGrWechsel = '" + AClv.GetValue("TA06_TRGRWECHSEL") + "'"
        xStr += ",TA06_TRGrNR = '" + AClv.GetValue("TA06_TRGRNR") + "'"
        xStr += ",TA06_ZyklZeit = " + AClv.GetValue("TA06_ZYKLZEIT")
        xStr += ",TA06_QsKN = '" + AClv.GetValue("TA06_QSKN") + "'"
        xStr += ",TA06_WerkzeugNr = '" + AClv.GetValue("TA06_WERKZEUGNR") + "'"
        xStr += ",TA06_Mat01 = '" + AClv.GetValue("TA06_MAT01") + "'"
        xStr += ",TA06_Mat02 = '" + AClv.GetValue("TA06_MAT02") + "'"
        xStr += ",TA06_MatBuch = '" + AClv.GetValue("TA06_MATBUCH") + "'"
        xStr += ",TA06_NC_Prog = '" + AClv.GetValue("TA06_NC_PROG") + "'"
        xStr += ",TA06_NC_Status ='" + AClv.GetValue("TA06_NC_STATUS") + "'"
        xStr += ",TA06_Gen_Stat ='0'"
        xStr += ",TA06_Status ='0'"
        xStr += ",TA06_Freigabe = " + AClv.GetValue("TA06_FREIGABE")
        xStr += ",TA06_TE_Soll = " + Replace(AClv.GetValue("TA06_TE_SOLL"), ",", ".")
        xStr += ",TA06_LagerPlatz = '" + AClv.GetValue("TA06_LAGERPLATZ") + "'"
        xStr += ",TA06_WagenNr = '" + AClv.GetValue("TA06_WAGENNR") + "'"
        xStr += ",TA06_TVLT = '" + AClv.GetValue("TA06_TVLT") + "'"
        xStr += ",TA06_TVLTGrp = '" + AClv.GetValue("TA06_TVLTGRP") + "'"

        xStr += " where "
        xStr += "TA06_FirmaNr = '" + SystemConfig.G_Comp.Nr + "' "
        xStr += " and TA06_FA_NR = '" + AClv.GetValue("TA06_FA_NR") + "' "
        xStr += " and TA06_FA_AgNr = '" + AClv.GetValue("TA06_FA_AGNR") + "'"
        xStr += " and TA06_FA_Sort = '" + AClv.GetValue("TA06_FA_SORT") + "'"

        Try
            If ASqlCmd Is Nothing Then
                ASqlCmd = DBCon.CreateCommand
                xUseTrans = True
            End If

            ASqlCmd.CommandText = xStr
            ASqlCmd.ExecuteNonQuery()

        Catch exSql As SqlException
            xReturn = False
            If exSql.Number = 2627 Then
            Else
                RaiseEvent OnLog("ks001.TA06Update", "ErrLog", exSql.Message + vbCr + xStr)
            End If
        Catch ex As Exception
            xReturn = False
            RaiseEvent OnLog("ks001.TA06Update", "ErrLog", ex.Message + vbCr + xStr)
        End Try

        Try
            TA06Update2(AClv, ASqlCmd, Axmld_S903)
            TA06Update3(AClv, ASqlCmd, Axmld_S903)
        Catch ex As Exception

        End Try

        Return (xReturn)
    End Function

    Public Shared Function TA06Update2(ByRef AClv As CollectionVars, ByRef ASqlCmd As IDbCommand, ByRef Axmld_S903 As XmlDocument) As Boolean
        Dim xReturn As Boolean = True
        Dim xStr As String
        Dim xDatum As String
        Dim xUseTrans As Boolean = False

        xDatum = DaltetecHelper.GetDate(3, Now(), G_SepDate, G_SepTime, True)

        xStr = ""
        'TA06_FAD2 Aufbauen
        xStr = "Update TA06_FAD2 set "
        xStr += " TA06_BelegNr = '" + AClv.GetValue("TA06_BELEGNR") + "'"
        xStr += ",TA06_FA_Art = '" + AClv.GetValue("TA06_FA_ART") + "'"
        xStr += ",TA06_RueckArt = '" + AClv.GetValue("TA06_RUECKART") + "'"
        xStr += ",TA06_AgBez = '" + AClv.GetValue("TA06_AGBEZ") + "'"
        xStr += ",TA06_Platz_Soll = '" + AClv.GetValue("TA06_PLATZ_SOLL") + "'"
        xStr += ",TA06_ErpNR = '" + AClv.GetValue("TA06_ERPNR") + "'"
        xStr += ",TA06_QsKN = '" + AClv.GetValue("TA06_QSKN") + "'"
        xStr += ",TA06_Soll_Me = " + AClv.GetValue("TA06_SOLL_ME")
        xStr += ",TA06_MeFaktor = " + AClv.GetValue("TA06_MEFAKTOR")
        xStr += ",TA06_TE_Soll = " + Replace(AClv.GetValue("TA06_TE_SOLL"), ",", ".")
        xStr += ",TA06_TE = " + Replace(AClv.GetValue("TA06_TE"), ",", ".")
        xStr += ",TA06_TEZB = " + Replace(AClv.GetValue("TA06_TEZB"), ",", ".")
        xStr += ",TA06_TE1 = " + AClv.GetValue("TA06_TE1")
        xStr += ",TA06_TR = " + AClv.GetValue("TA06_TR")
        xStr += ",TA06_TRZB = " + Replace(AClv.GetValue("TA06_TRZB"), ",", ".")
        xStr += ",TA06_TR1 = " + AClv.GetValue("TA06_TR1")
        xStr += ",TA06_Gen_Stat ='0'"
        xStr += ",TA06_Status ='0'"
        xStr += ",TA06_Freigabe = " + AClv.GetValue("TA06_FREIGABE")

        xStr += " where "
        xStr += " TA06_FirmaNr = '" + SystemConfig.G_Comp.Nr + "' "
        xStr += " and TA06_BelegNr = '" + AClv.GetValue("TA06_BELEGNR") + "' "

        Try
            If ASqlCmd Is Nothing Then
                ASqlCmd = DBCon.CreateCommand
                xUseTrans = True
            End If

            ASqlCmd.CommandText = xStr
            ASqlCmd.ExecuteNonQuery()

        Catch exSql As SqlException
            xReturn = False
            If exSql.Number = 2627 Then
            Else
                RaiseEvent OnLog("ks001.TA06Update2", "ErrLog", exSql.Message + vbCr + xStr)
            End If
        Catch ex As Exception
            xReturn = False
            RaiseEvent OnLog("ks001.TA06Update2", "ErrLog", ex.Message + vbCr + xStr)
        End Try

        Return (xReturn)
    End Function

End Class
