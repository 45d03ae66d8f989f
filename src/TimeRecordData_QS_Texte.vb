Imports System.Xml
Imports Advantage.Data.Provider
Imports System.Data.SqlClient

Partial Public Class TimeRecordData

    ''' <summary>
    ''' Updates one operation row of TA06_FAD1 from the values in AClv, keyed by company, FA number,
    ''' operation number and sort, then passes the same command to TA06Update2 and TA06Update3. The
    ''' returned flag reflects only the TA06_FAD1 update; the follow-up calls run even when that
    ''' update failed.
    ''' </summary>
    Public Shared Function TA06Update(ByRef AClv As CollectionVars, ByRef ASqlCmd As IDbCommand, ByRef Axmld_S903 As XmlDocument) As Boolean
        Dim xReturn As Boolean = True
        Dim xStr As String
        Dim xDatum As String
        Dim xUseTrans As Boolean = False

        ' The formatted current date is computed here but is not bound into either statement
        ' below.
        xDatum = DaltetecHelper.GetDate(3, Now(), G_SepDate, G_SepTime, True)

        xStr = ""
        'TA06_FAD1 Aufbauen
        xStr = "Update TA06_FAD1 set "
        ' Each "?" is a positional placeholder, so the AddTextParameter calls further down must
        ' follow exactly this column order. Adding or moving a column here means moving its
        ' parameter to the same position.
        xStr += " TA06_BelegNr = ?"
        xStr += ",TA06_FA_Art = ?"
        xStr += ",TA06_AgBez = ?"
        xStr += ",TA06_Kommentar = ?"
        xStr += ",TA06_ErpNR = ?"
        xStr += ",TA06_Platz_Soll = ?"
        xStr += ",TA06_StartTerm_Plan = ?"
        xStr += ",TA06_EndTerm_Plan = ?"
        xStr += ",TA06_GruppeNr = ?"
        xStr += ",TA06_ArtikelNR = ?"
        xStr += ",TA06_VAR1 = ?"
        xStr += ",TA06_VAR1BEZ = ?"
        xStr += ",TA06_RueckArt = ?"
        xStr += ",TA06_MeEinheit = ?"
        xStr += ",TA06_MeFaktor = ?"
        xStr += ",TA06_Soll_Me = ?"
        xStr += ",TA06_Soll_ME_MinPro = ?"
        xStr += ",TA06_Soll_ME_Plus = ?"
        xStr += ",TA06_ZusArt = ?"
        xStr += ",TA06_TE = ?"
        xStr += ",TA06_TE1 = ?"
        xStr += ",TA06_TR = ?"
        xStr += ",TA06_TR1 = ?"
        xStr += ",TA06_TrGrWechsel = ?"
        xStr += ",TA06_TRGrNR = ?"
        xStr += ",TA06_ZyklZeit = ?"
        xStr += ",TA06_QsKN = ?"
        xStr += ",TA06_WerkzeugNr = ?"
        xStr += ",TA06_Mat01 = ?"
        xStr += ",TA06_Mat02 = ?"
        xStr += ",TA06_MatBuch = ?"
        xStr += ",TA06_NC_Prog = ?"
        xStr += ",TA06_NC_Status =?"
        ' Gen_Stat and Status are reset to the literal '0' on every update and take no parameter
        ' slot, so the 39 placeholders in the set list plus the 3 in the where clause give the 42
        ' parameters bound below.
        xStr += ",TA06_Gen_Stat ='0'"
        xStr += ",TA06_Status ='0'"
        xStr += ",TA06_Freigabe = ?"
        xStr += ",TA06_TE_Soll = ?"
        xStr += ",TA06_LagerPlatz = ?"
        xStr += ",TA06_WagenNr = ?"
        xStr += ",TA06_TVLT = ?"
        xStr += ",TA06_TVLTGrp = ?"

        xStr += " where "
        ' The company number is written into the SQL text as a quoted literal rather than as a
        ' parameter, so it adds no slot to the parameter order.
        xStr += "TA06_FirmaNr = '" + SystemConfig.G_Comp.Nr + "' "
        xStr += " and TA06_FA_NR = ? "
        xStr += " and TA06_FA_AgNr = ?"
        xStr += " and TA06_FA_Sort = ?"

        Try
            ' When the caller passes no command, a new one is taken from DBCon; because the
            ' argument is ByRef, the caller and the later TA06Update2/TA06Update3 calls receive
            ' this same command object.
            If ASqlCmd Is Nothing Then
                ASqlCmd = DBCon.CreateCommand
                xUseTrans = True
            End If

            ASqlCmd.CommandText = xStr
            ' Clearing the parameters is required because the command may be reused from an
            ' earlier statement, and leftover values would shift every positional binding.
            ASqlCmd.Parameters.Clear()
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_BELEGNR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_FA_ART"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_AGBEZ"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_KOMMENTAR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_ERPNR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_PLATZ_SOLL"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_STARTTERM_PLAN"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_ENDTERM_PLAN"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_GRUPPENR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_ARTIKELNR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_VAR1"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_VAR1BEZ"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_RUECKART"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_MEEINHEIT"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_MEFAKTOR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_SOLL_ME"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_ME_MINPRO"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_ME_PLUS"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_ZUSART"))
            ' The decimal comma is swapped for a point, so a value such as "1,5" is sent as "1.5";
            ' only TE and TE_Soll get this treatment in this statement.
            AddTextParameter(ASqlCmd, Replace(AClv.GetValue("TA06_TE"), ",", "."))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_TE1"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_TR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_TR1"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_TRGRWECHSEL"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_TRGRNR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_ZYKLZEIT"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_QSKN"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_WERKZEUGNR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_MAT01"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_MAT02"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_MATBUCH"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_NC_PROG"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_NC_STATUS"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_FREIGABE"))
            AddTextParameter(ASqlCmd, Replace(AClv.GetValue("TA06_TE_SOLL"), ",", "."))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_LAGERPLATZ"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_WAGENNR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_TVLT"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_TVLTGRP"))
            ' The last three values fill the where clause and identify the row: FA number,
            ' operation number and sort, in that order.
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_FA_NR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_FA_AGNR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_FA_SORT"))
            ASqlCmd.ExecuteNonQuery()

        Catch exSql As SqlException
            xReturn = False
            ' SQL Server error 2627 is a unique-key violation; it still makes the result False but
            ' is not logged, while any other SQL error is logged together with the statement text.
            If exSql.Number = 2627 Then
            Else
                RaiseEvent OnLog("ks001.TA06Update", "ErrLog", exSql.Message + vbCr + xStr)
            End If
        Catch ex As Exception
            xReturn = False
            RaiseEvent OnLog("ks001.TA06Update", "ErrLog", ex.Message + vbCr + xStr)
        End Try

        ' The follow-up updates run regardless of the outcome above; any exception they throw is
        ' caught and dropped, and their return values do not affect the result.
        Try
            TA06Update2(AClv, ASqlCmd, Axmld_S903)
            TA06Update3(AClv, ASqlCmd, Axmld_S903)
        Catch ex As Exception

        End Try

        Return (xReturn)
    End Function

    ''' <summary>
    ''' Updates TA06_FAD2 rows that match the company and the receipt number taken from AClv,
    ''' writing header-level fields and resetting both status columns to '0'. It returns False on
    ''' any exception and reuses the caller's command when one is given.
    ''' </summary>
    Public Shared Function TA06Update2(ByRef AClv As CollectionVars, ByRef ASqlCmd As IDbCommand, ByRef Axmld_S903 As XmlDocument) As Boolean
        Dim xReturn As Boolean = True
        Dim xStr As String
        Dim xDatum As String
        Dim xUseTrans As Boolean = False

        xDatum = DaltetecHelper.GetDate(3, Now(), G_SepDate, G_SepTime, True)

        xStr = ""
        'TA06_FAD2 Aufbauen
        xStr = "Update TA06_FAD2 set "
        ' The set list holds 17 placeholders and the where clause holds 1, so 18 parameters must
        ' be bound in this order.
        xStr += " TA06_BelegNr = ?"
        xStr += ",TA06_FA_Art = ?"
        xStr += ",TA06_RueckArt = ?"
        xStr += ",TA06_AgBez = ?"
        xStr += ",TA06_Platz_Soll = ?"
        xStr += ",TA06_ErpNR = ?"
        xStr += ",TA06_QsKN = ?"
        xStr += ",TA06_Soll_Me = ?"
        xStr += ",TA06_MeFaktor = ?"
        xStr += ",TA06_TE_Soll = ?"
        xStr += ",TA06_TE = ?"
        xStr += ",TA06_TEZB = ?"
        xStr += ",TA06_TE1 = ?"
        xStr += ",TA06_TR = ?"
        xStr += ",TA06_TRZB = ?"
        xStr += ",TA06_TR1 = ?"
        ' As in TA06_FAD1, both status columns are forced to '0' as literals and take no parameter
        ' slot.
        xStr += ",TA06_Gen_Stat ='0'"
        xStr += ",TA06_Status ='0'"
        xStr += ",TA06_Freigabe = ?"

        xStr += " where "
        xStr += " TA06_FirmaNr = '" + SystemConfig.G_Comp.Nr + "' "
        ' Rows are matched by receipt number only, so every TA06_FAD2 row of the company with that
        ' receipt number is updated.
        xStr += " and TA06_BelegNr = ? "

        Try
            ' A missing command is created here and handed back through the ByRef argument.
            If ASqlCmd Is Nothing Then
                ASqlCmd = DBCon.CreateCommand
                xUseTrans = True
            End If

            ASqlCmd.CommandText = xStr
            ASqlCmd.Parameters.Clear()
            ' TA06_BELEGNR is bound twice: here it sets the column, and in the last slot it serves
            ' as the where key. The row therefore keeps its receipt number unless the two values
            ' differ.
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_BELEGNR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_FA_ART"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_RUECKART"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_AGBEZ"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_PLATZ_SOLL"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_ERPNR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_QSKN"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_SOLL_ME"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_MEFAKTOR"))
            ' TE_Soll, TE, TEZB and TRZB are converted from a decimal comma to a point, for
            ' example "0,25" to "0.25"; TE1, TR and TR1 are passed unchanged.
            AddTextParameter(ASqlCmd, Replace(AClv.GetValue("TA06_TE_SOLL"), ",", "."))
            AddTextParameter(ASqlCmd, Replace(AClv.GetValue("TA06_TE"), ",", "."))
            AddTextParameter(ASqlCmd, Replace(AClv.GetValue("TA06_TEZB"), ",", "."))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_TE1"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_TR"))
            AddTextParameter(ASqlCmd, Replace(AClv.GetValue("TA06_TRZB"), ",", "."))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_TR1"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_FREIGABE"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA06_BELEGNR"))
            ASqlCmd.ExecuteNonQuery()

        Catch exSql As SqlException
            xReturn = False
            ' A unique-key violation (2627) yields False silently; any other SQL error, or a
            ' non-SQL exception below, is logged under ks001.TA06Update2 along with the statement
            ' text.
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
