Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports Advantage.Data.Provider


Partial Public Class TimeRecordData


#Region "Fahrzeug-Disposition"

    'TA05 = Disposeauftraege
    Public Shared Function TA05Insert(ByRef AClv As CollectionVars, ByRef ASqlCmd As IDbCommand,
                                      ByRef Axmld_S903 As Xml.XmlDocument) As Boolean

        Dim res As Boolean = True

        Dim SqlStr, FT As String
        Dim LocalCreateSQLParam As Boolean = False

        Dim S_Herk As String = ""

        FT = DaltetecHelper.GetDate(3, Now, G_SepDate, G_SepTime, True)

        SqlStr = ""
        SqlStr = "INSERT INTO TA05_FAK1 ("
        SqlStr &= "TA05_FirmaNR "            'Mandantennummer
        SqlStr &= ",TA05_FA_NR"              'Auftragsnummer (intern)
        SqlStr &= ",TA05_KD_AUFNR"           'Auftragsnummer (intern)
        SqlStr &= ",TA05_AUFART"             'Auftragsart (F=Standard, M=Nichtleistung)

        SqlStr &= ",TA05_ARTIKELNR"          'Produktgruppen, EDS-Teil, unsere Artikel-Nr
        SqlStr &= ",TA05_ARTIKELBEZ"         'Produktgruppen, EDS-Teil, unsere Artikelbezeichnung

        SqlStr &= ",TA05_MASS01"             'Kataloglaenge (fuer Bundbildung, usw...)
        SqlStr &= ",TA05_MASS02"             'Kataloghoehe (fuer Bundbildung, usw...)
        SqlStr &= ",TA05_MASS03"             'Katalogtiefe (fuer Bundbildung, usw...)
        SqlStr &= ",TA05_VOLUMEN"            'Volumen des Artikels laut EDS
        SqlStr &= ",TA05_FRONTEN"            'Bauteil-Bearbeitungsfront
        SqlStr &= ",TA05_SCHUB"              'Schubrichtung (bei AD-Daten)

        SqlStr &= ",TA05_MERKM_ID"           'EDS-Merkmal 
        SqlStr &= ",TA05_MODELL"             'EDS-Modell (PKW, KLEINBUS)
        SqlStr &= ",TA05_MASTERAUFNR"        'Auftragsnummer des uebergeordnten Produktes (bei MS)
        SqlStr &= ",TA05_MASTERARTIKEL"      'Produkt bei produktabhaengigen Auftraegen

        SqlStr &= ",TA05_PULKNR"             'EDS-Puls-gruppe (Stahl-Gruppe fuer Schnitte)
        SqlStr &= ",TA05_QS_KN"              'Qualitaetskennzeichen (1 = defekte Teile)

        SqlStr &= ",TA05_STARTTERMIN"        'Produktstart wurde festgelegt "Von"
        SqlStr &= ",TA05_ENDTERMIN"          'Produktstart wurde festgelegt "Bis"

        SqlStr &= ",TA05_MENGEIST"           'Stueckzahl des Auftrages (Stueck Ist)
        SqlStr &= ",TA05_MENGEAUS"           'Ausschuss Stueckzahl

        SqlStr &= ",TA05_PRIO"               'Umrechnungsfaktor (Stueckeinheit)

        SqlStr &= ",TA05_DISPOSERIENNR"      'interne Disponentenauftragsnummer
        SqlStr &= ",TA05_ZEICHNUNGSNR"       'Modellnummer

        SqlStr &= ",TA05_TEXT01"             'EDS Text 1 
        SqlStr &= ",TA05_TEXT02"             'EDS Text 2
        SqlStr &= ",TA05_TEXT03"             'EDS Text 3
        SqlStr &= ",TA05_TEXT04"             'EDS Text 4
        SqlStr &= ",TA05_TEXT05"             'EDS Text 5
        SqlStr &= ",TA05_STRSORT_01"         'EDS Strings - Sortierzahl 1
        SqlStr &= ",TA05_STRSORT_02"         'EDS Strings - Sortierzahl 2
        SqlStr &= ",TA05_INTSORT_01"         'EDS Integer - Sortierzahl 1
        SqlStr &= ",TA05_INTSORT_02"         'EDS Integer - Sortierzahl 2

        SqlStr &= ",TA05_FREIGABE"           'Serien-Freigabe der Produktion

        SqlStr &= ",TA05_AUF_STAT"           'Auftragsstatus 
        SqlStr &= ",TA05_SYS_STAT"           'System-Status (P=Programm, A=Alt,N=Neu)
        SqlStr &= ",TA05_STATUS"             'ATP - Status

        SqlStr &= ",TA05_Tournummer"         'Neue Tournummer
        SqlStr &= ",TA05_LagerPlatz"         'Einlagerungsplatz-Nummer (Sammelfeld)
        SqlStr &= ",TA05_WagenNr"            'Produktions-Wagennummer
        SqlStr &= ",TA05_Istzeit"

        SqlStr &= ",TA05_PREIS"              'EDS-Preis aus Produktgruppen, EDS-Tabelle
        SqlStr &= ",TA05_HERKUNFT"           'Dateiname oder Auftragsherkunft
        SqlStr &= ",TA05_KLASSE"             'Auftragsklasse (1=Produkt, 0=Restmenge)
        SqlStr &= ",TA05_AFPLAN"             'Arbeitsgang in Arbeitsfolgeplan
        SqlStr &= ",TA05_AFPLANFT"           'Arbeitsgang in Arbeitsfolgeplan = von Tool
        SqlStr &= ",TA05_QM"                 'aktuelles Qualitaetsmass (Spaltenname evtl. aendern)
        SqlStr &= ",TA05_MENGE"              'Stueckliste (evtl. leer lassen)

        SqlStr &= ",TA05_Anlage "             'Anlagedatum und Uhrzeit
        SqlStr &= ",TA05_Aenderung "          'Anderungsdatum und -uhrzeit
        SqlStr &= ",TA05_User "               'Benutzer mit der letzten Aenderung

        ' The values go in as parameters, so the command is made first. A reused command's
        ' parameters are cleared, and a value that is no number fails inside the Try.
        Try
            If ASqlCmd Is Nothing Then
                ASqlCmd = DBCon.CreateCommand
                LocalCreateSQLParam = True
            End If
            ASqlCmd.Parameters.Clear()

            SqlStr &= ") VALUES ("
            SqlStr &= SqlPar(ASqlCmd, SystemConfig.G_Comp.Nr) & " "           'TA05_FirmaNR 
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_FA_NR")) + " "         'Auftragsnummer (intern)
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_KD_AUFNR")) + " "      'Auftragsnummer (intern)
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_AUFART")) + " "        'Auftragsart (F=Standard, M=Nichtleistung)

            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_ARTIKELNR")) + " "      'Produktgruppen, EDS-Teil, unsere Artikel-Nr
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_ARTIKELBEZ")) + " "     'Produktgruppen, EDS-Teil, unsere Artikelbezeichnung

            SqlStr &= "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_MASS01"))) 'Kataloglaenge (fuer Bundbildung, usw...)
            SqlStr &= "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_MASS02"))) 'Kataloghoehe (fuer Bundbildung, usw...)
            SqlStr &= "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_MASS03"))) 'Katalogtiefe (fuer Bundbildung, usw...)
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_VOLUMEN")))        'Volumen des Artikels laut EDS
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_FRONTEN")))        'Bauteil-Bearbeitungsfront
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_SCHUB")))          'Schubrichtung (bei AD-Daten)

            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_MERKM_ID")))       'EDS-Merkmal 
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_MODELL")) + " "            'EDS-Modell (PKW, KLEINBUS)
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_MASTERAUFNR")) + " "      'Auftragsnummer des uebergeordnten Produktes (bei MS)
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_MASTERARTIKEL")) + " "     'Produkt bei produktabhaengigen Auftraegen

            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_PULKNR")) + " "         'EDS-Puls-gruppe (Stahl-Gruppe fuer Schnitte)
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_QS_KN")) + " "          'Qualitaetskennzeichen (1 = defekte Teile)

            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_STARTTERMIN")) + " "    'Produktstart wurde festgelegt "Von"
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_ENDTERMIN")) + " "      'Produktstart wurde festgelegt "Bis"

            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_MENGEIST")))       'Stueckzahl des Auftrages (Stueck Ist)
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_MENGEAUS")))       'Ausschuss Stueckzahl

            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_PRIO")))           'Umrechnungsfaktor (Stueckeinheit)

            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_DISPOSERIENNR")) + " " 'interne Disponentenauftragsnummer
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_ZEICHNUNGSNR")) + " " 'Modellnummer

            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_TEXT01")) + " "         'EDS Text 1 
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_TEXT02")) + " "         'EDS Text 2
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_TEXT03")) + " "         'EDS Text 3
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_TEXT04")) + " "         'EDS Text 4
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_TEXT05")) + " "         'EDS Text 5
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_STRSORT_01")) + " "     'EDS Strings - Sortierzahl 1
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_STRSORT_02")) + " "     'EDS Strings - Sortierzahl 2
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_INTSORT_01")))     'EDS Integer - Sortierzahl 1
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_INTSORT_02")))     'EDS Integer - Sortierzahl 2

            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_FREIGABE")))       'Serien-Freigabe der Produktion

            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_AUF_STAT")) + " "       'Auftragsstatus 
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_SYS_STAT")) + " "       'System-Status (P=Programm, A=Alt,N=Neu)
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_STATUS")) + " "         'ATP - Status

            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_TOURNUMMER")) + " "         'Neue Tournummer
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_LAGERPLATZ")) + " "      'Einlagerungsplatz-Nummer 
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_WAGENNR")) + " "         'Produktions-Wagennummer
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_ISTZEIT")))

            SqlStr &= "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_PREIS"))) 'EDS-Preis aus Produktgruppen, EDS-Tabelle
            S_Herk = AClv.GetValue("TA05_HERKUNFT")            'Dateiname oder Auftragsherkunft
            S_Herk = Right(S_Herk, 32)
            SqlStr &= "," & SqlPar(ASqlCmd, S_Herk) & " "
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_KLASSE")) + " "            'Auftragsklasse (1=Produkt, 0=Restmenge)
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_AFPLAN")) + " "            'Arbeitsgang in Arbeitsfolgeplan
            SqlStr = SqlStr + "," + SqlPar(ASqlCmd, AClv.GetValue("TA05_AFPLANFT")) + " "           'Arbeitsgang in Arbeitsfolgeplan = von Tool
            SqlStr &= "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_QM")))            'aktuelles Qualitaetsmass (Spaltenname evtl. aendern)
            SqlStr &= "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA05_MENGE")))              'Stueckliste (evtl. leer lassen)

            SqlStr &= ",'" & FT & "'" 'Anlagedatum und Uhrzeit
            SqlStr &= ",'" & FT & "' " 'Anderungsdatum und -uhrzeit
            SqlStr &= "," & SqlPar(ASqlCmd, Gs_User)                    'Benutzer mit der letzten Aenderung
            SqlStr &= ")"

            ASqlCmd.CommandText = SqlStr
            ASqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            res = False

            If TypeOf ex Is SqlException Then
                Dim SqlExc As SqlException = CType(ex, SqlException)

                Select Case SqlExc.Number
                    Case 2627         'doppelter Eintrag

                    Case Else
                        RaiseEvent OnLog("ks005.TA05Insert", "ErrLog", ex.Message & vbCr & SqlStr)
                End Select
            Else
                RaiseEvent OnLog("ks005.TA05Insert", "ErrLog", ex.Message & vbCr & SqlStr)
            End If

        End Try

        Return res
    End Function

#End Region


End Class
