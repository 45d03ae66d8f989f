''' <summary>
''' Holds process-wide settings and fixed names as Shared members of one class, read as SysVar.Name.
''' Constants give names for database tables, views, filter and sort keys, jobs, log channels,
''' registry values and short status codes. Shared fields hold runtime state such as paths,
''' intervals, flags, three connection strings with their connection objects and types, and
''' separators. There is one copy of each shared field for the whole process, and nothing here locks
''' them, so an assignment from any thread changes the value for every reader. Shared initializers
''' run once in declaration order, which matters for cJobDate at the end.
''' </summary>
Public Class SysVar
    ''' <summary>
    ''' Unlike the fields further down, these four have no initializer, so the strings start as
    ''' Nothing and G_Port starts as 0. In VB, Nothing = "" is True, but calling a member such as
    ''' Length on Nothing throws.
    ''' </summary>
    Public Shared Gs_LANGUAGE As String
    Public Shared Gs_IMPTERMPATH As String
    Public Shared Gs_IMPFile As String
    Public Shared G_Port As Integer

    ''' <summary>
    ''' Three shared ADO.NET connections, one for each of the three connection-string and type pairs
    ''' declared lower down. This class never creates, opens or closes them, so each stays Nothing
    ''' until other code assigns it.
    ''' </summary>
    Public Shared DBCon As IDbConnection
    Public Shared DBConERP As IDbConnection
    Public Shared DBConPZE As IDbConnection

    ''' <summary>
    ''' Short category names. Like every Const in this class, they are compiled into the code that
    ''' reads them, so changing a value means rebuilding every assembly that uses it, not just this
    ''' one.
    ''' </summary>
    Public Const cGCLVGlobal As String = "Global"
    Public Const cGCLVMsg As String = "Msg"
    Public Const cGCLVPrint As String = "Print"
    Public Const cGCLVAppl As String = "Appl"
    Public Const cGCLVHlp As String = "Hlp"

    Public Const cPelnefenWeb As String = "www.pelnefen.com"
    Public Const cPelnefenMail As String = "info@pelnefen.com"
    ''' <summary>
    ''' Registry subkey paths, relative to a hive, with backslash as the key separator. The
    ''' constants after them are value names read or written under such a key, and cRegKomVal is a
    ''' fixed text whose name pairs it with cRegKom. This class itself does not touch the registry.
    ''' </summary>
    Public Const cRegKey As String = "Software\DALTETEC\KSSystem"
    Public Const cRegKeyALTAVEX As String = "Software\DALTETEC\ALTAVEX"
    Public Const cRegKom As String = "Kom"
    Public Const cRegKomVal As String = "Dravomex consulting GmbH"
    Public Const cRegCpt As String = "Cpt"
    Public Const cRegCompany As String = "Company"
    Public Const cRegEMail As String = "EMail"
    Public Const cRegSerialNumber As String = "SerialNumber"
    Public Const cRegLicensType As String = "LicensType"
    Public Const cRegEpoch As String = "Epoch"
    Public Const cRegHash As String = "Hash"
    Public Const cRegUniqe As String = "UNI"

    ''' <summary>
    ''' Module identifiers kept as plain text. cmodCliPZE and cmodCliEZE differ in a single letter,
    ''' so compare the full string rather than a prefix such as "Client".
    ''' </summary>
    Public Const cmodCliPZE As String = "ClientPZE"
    Public Const cmodCliEZE As String = "ClientEZE"
    Public Const cmodTerminal As String = "Terminal"
    Public Const cmodDienstKG As String = "ImpKG"
    Public Const cmodDienstFA As String = "ImpFA"
    Public Const cSN1 As String = "002-005-0050"

    ''' <summary>
    ''' Section keys for language and configuration data. cLNGMenue and cCFGMenue both hold "MENUE",
    ''' so a Select Case that lists both cannot tell them apart and always takes whichever Case
    ''' comes first.
    ''' </summary>
    Public Const cLNGMenue As String = "MENUE"
    Public Const cLNGForm As String = "FORM"
    Public Const cLNGTable As String = "TABLE"
    Public Const cCFGFields As String = "FIELDS"
    Public Const cCFGFieldsSel As String = "FIELDSSEL"
    Public Const cCFGColumn As String = "COLUMN"
    Public Const cCFGInput As String = "INPUT"
    Public Const cCFGPrint As String = "PRINT"
    Public Const cCFGSum As String = "SUM"
    Public Const cCFGMenue As String = "MENUE"
    Public Const cCFGAppl As String = "APPL"
    Public Const cCFGJob As String = "JOB"
    Public Const cCFGBtn9 As String = "BUTTON9"
    Public Const cCFGMail As String = "MAIL"
    ''' <summary>
    ''' Instance field, not Shared and not Const. It can be reached only through a SysVar object,
    ''' and each object has its own copy, which starts as Nothing.
    ''' </summary>
    Public CRTableView As String

    Public Const cSqlSelect As String = "SELECT"
    Public Const cSqlInsert As String = "INSERT"
    Public Const cSqlUpdate As String = "UPDATE"
    Public Const cSqlDelete As String = "DELETE"

    ''' <summary>
    ''' Type keys. cS000_TypTA05RH is cS000_TypTA05 plus "_RH", so a test such as
    ''' StartsWith(cS000_TypTA05) matches both and cannot tell them apart; use equality when only
    ''' one is wanted.
    ''' </summary>
    Public Const cS000_TypSL00 As String = "SL00"
    Public Const cS000_TypTA05 As String = "TA05"
    Public Const cS000_TypTA05RH As String = "TA05_RH"
    Public Const cS000_TypTA51 As String = "TA51_REFID"
    Public Const cS000_TypPRT As String = "PRT"

    ''' <summary>
    ''' Table names, each made of a short code, an underscore and a descriptive part. VB identifiers
    ''' ignore case, so the cTb prefix here and the ctb prefix below count as the same prefix;
    ''' adding a ctbC910 would clash with cTbC910.
    ''' </summary>
    Public Const cTbC910 As String = "C910_PersBild"
    Public Const cTbC914 As String = "C914_Lohnart"
    Public Const cTbC951 As String = "C951_Buchung"
    Public Const cTbC952 As String = "C952_Buchungssummen"
    Public Const cTbG905 As String = "G905_TermPlatz"
    Public Const cTbP030 As String = "P030_Print"
    Public Const cTbS000 As String = "S000_Counter"
    Public Const cTbS901 As String = "S901_TreeMenue"
    Public Const cTbS902 As String = "S902_Programs"
    Public Const ctbS903 As String = "S903_Sprache"
    Public Const ctbS906 As String = "S906_Buchungsart"
    Public Const ctbS910 As String = "S910_Satzart"
    Public Const ctbS932 As String = "S932_Bundeslaender"
    Public Const ctbS933 As String = "S933_Feiertage"
    Public Const ctbS935 As String = "S935_Schichten"
    Public Const ctbS989 As String = "S989_HilfeKeys"
    Public Const ctbS990 As String = "S990_Hilfe"
    Public Const ctbS991 As String = "S991_Tab"
    Public Const ctbS992 As String = "S992_TerminalGroup"
    Public Const ctbS993 As String = "S993_TerminalGroups"
    Public Const ctbS994 As String = "S994_BenKst"
    Public Const ctbS995 As String = "S995_Logbuch"
    Public Const ctbS996 As String = "S996_BenGruppe"
    Public Const ctbS997 As String = "S997_Config"
    Public Const ctbS997b As String = "S997_Ben"
    Public Const ctbS998 As String = "S998_ConfigTerm"
    Public Const ctbS999 As String = "S999_Benutzer"
    Public Const ctbSA00 As String = "SA00_AufStat"
    Public Const ctbSA01 As String = "SA01_AufStatErf"
    Public Const ctbT065 As String = "T065_Regel"
    Public Const ctbT900 As String = "T900_GlobalParam"
    Public Const ctbT901 As String = "T901_Firma"
    Public Const ctbT902 As String = "T902_Abteilungstabelle"
    Public Const ctbT903 As String = "T903_Gruppen"
    Public Const ctbT904 As String = "T904_Kostenstellen"
    Public Const ctbT905 As String = "T905_ArbMasch"
    Public Const ctbT906 As String = "T906_GruppeKst"
    Public Const ctbT907 As String = "T907_Schleuse"
    Public Const ctbT910 As String = "T910_Personalliste"
    Public Const ctbT911 As String = "T911_Beschart"
    Public Const ctbT912 As String = "T912_PersCard"
    Public Const ctbT913 As String = "T913_Lohngruppen"
    Public Const ctbT914 As String = "T914_Lohnarten"
    Public Const ctbT915 As String = "T915_LAErmittlung"
    Public Const ctbT916 As String = "T916_Entlohnungsart"
    Public Const ctbT917 As String = "T917_Tagestyp"
    Public Const ctbT918 As String = "T918_Tagestypen"
    Public Const ctbT919 As String = "T919_Runden"
    Public Const ctbT920 As String = "T920_Zeitmodell_Kopf"
    Public Const ctbT921 As String = "T921_Zeitmodell_Details"
    Public Const ctbT922 As String = "T922_Pausen"
    Public Const ctbT923 As String = "T923_PausenCon"
    Public Const ctbT924 As String = "T924_ZA_Runden"
    Public Const ctbT925 As String = "T925_Zeitarten"
    Public Const ctbT926 As String = "T926_Zeitarten_GR"
    Public Const ctbT927 As String = "T927_Zuschlaege"
    Public Const ctbT928 As String = "T928_KstZulagen"
    Public Const ctbT930 As String = "T930_PraStamGauss"
    Public Const ctbT931 As String = "T931_PraStamAbh"
    Public Const ctbT939 As String = "T939_PauseDyn"
    Public Const ctbT940 As String = "T940_Kalender"
    Public Const ctbT941 As String = "T941_BasKalKopf"
    Public Const ctbT942 As String = "T942_BasKal"
    Public Const ctbT943 As String = "T943_Periodenstamm"
    Public Const ctbT944 As String = "T944_Tagestypen"
    Public Const ctbT945 As String = "T945_Gleitzeitkonto"
    Public Const ctbT946 As String = "T946_Urlaubskonto"
    Public Const ctbT947 As String = "T947_GleitMinMax"
    Public Const ctbT948 As String = "T948_GleitStdGehalt"
    Public Const ctbT949 As String = "T949_RegelAz"
    Public Const ctbT950 As String = "T950_Terminaldaten"
    Public Const ctbT951 As String = "T951_Buchungsdaten"
    Public Const ctbT952 As String = "T952_BuchungsdatenSum"
    Public Const ctbT953 As String = "T953_PruefTyp"
    Public Const ctbT954 As String = "T954_Status"
    Public Const ctbT955 As String = "T955_PersAkt"
    Public Const ctbT957 As String = "T957_PersInfo"
    Public Const ctbT966 As String = "T966_Urlaubsart"
    Public Const ctbT967 As String = "T967_Urlaubskat"
    Public Const ctbT986 As String = "T986_UrlaubJahr"
    Public Const ctbT990 As String = "T990_Tagesgruppen"
    Public Const ctbT991 As String = "T991_ZMPerson"
    Public Const ctbTA01 As String = "TA01_AUK0"
    Public Const ctbTA02 As String = "TA02_Colli"
    Public Const ctbTA05 As String = "TA05_FAK1"
    Public Const ctbTA06 As String = "TA06_FAD1"
    Public Const ctbTA07 As String = "TA07_FAD1Zus"
    Public Const ctbTA20 As String = "TA20_Artikel"
    Public Const ctbTA21 As String = "TA21_AuArt"
    Public Const ctbTA22 As String = "TA22_AuRueck"
    Public Const ctbTA25 As String = "TA25_Zeitartermittlung"
    Public Const ctbTA27 As String = "TA27_Zuschlaege"
    Public Const ctbTA40 As String = "TA40_Planung_01"
    Public Const ctbTA52 As String = "TA52_ZeitSum"
    Public Const ctbTA50 As String = "TA50_FAErfassung"
    Public Const ctbTA55 As String = "TA55_FAB1"
    Public Const ctbTA60 As String = "TA60_ProdDat"
    ''' <summary>
    ''' Three names share the TA60 code and differ only after the underscore. ctbTA60S and ctbTA61
    ''' both end in "_ProdSum" but start with different codes, so they name different objects.
    ''' </summary>
    Public Const ctbTA60M As String = "TA60_ProdMan"
    Public Const ctbTA60A As String = "TA60_ProdAuto"
    Public Const ctbTA60S As String = "TA60_ProdSum"
    Public Const ctbTA61 As String = "TA61_ProdSum"
    Public Const ctbTA62 As String = "TA62_ProdGruppen"
    Public Const ctbTA63 As String = "TA63_ProdQualitaet"
    Public Const ctbTA64 As String = "TA64_ProdGrQualitaet"
    Public Const ctbTA65 As String = "TA65_EFG"
    Public Const ctbTA66 As String = "TA66_EFG_Kst"
    ''' <summary>
    ''' ctbTA51T ("TA51_FAB1") and ctbTA55 ("TA55_FAB1") share the part after the underscore and
    ''' differ only in the code. ctbTA51Storno has no view constant with the same text below.
    ''' </summary>
    Public Const ctbTA51 As String = "TA51_FABuchung"
    Public Const ctbTA51T As String = "TA51_FAB1"
    Public Const ctbTA51Storno As String = "TA51_Storno"
    Public Const ctbTA70 As String = "TA70_PraemieErg"
    Public Const ctbTA71 As String = "TA71_MaPraemienGrp"
    Public Const ctbTA80 As String = "TA80_FAArt"
    Public Const ctbU901 As String = "U901_ZaFirma"
    Public Const ctbU910 As String = "U910_ZaPersonal"
    Public Const ctbU952 As String = "U952_Stunden"
    Public Const ctbX998 As String = "X998_ConfigTerm"
    Public Const ctbX999 As String = "X999_COMPort"

    ''' <summary>
    ''' View names. Most repeat the matching table string exactly, so a cVw and a ctb constant for
    ''' the same code currently hold equal values. The exceptions include cVwT951_M, which has no
    ''' table counterpart, and cVwT967, which differs from ctbT967 only in letter case.
    ''' </summary>
    Public Const cVwC952 As String = "C952_Buchungssummen"
    Public Const cVwG905 As String = "G905_TermPlatz"
    Public Const cVwP030 As String = "P030_Print"
    Public Const cVwS000 As String = "S000_Counter"
    Public Const cVwS901 As String = "S901_TreeMenue"
    Public Const cVwS902 As String = "S902_Programs"
    Public Const cVwS903 As String = "S903_Sprache"
    Public Const cVwS906 As String = "S906_Buchungsart"
    Public Const cVwS910 As String = "S910_Satzart"
    Public Const cVwS932 As String = "S932_Bundeslaender"
    Public Const cVwS933 As String = "S933_Feiertage"
    Public Const cVwS935 As String = "S935_Schichten"
    Public Const cVwS989 As String = "S989_HilfeKeys"
    Public Const cVwS990 As String = "S990_Hilfe"
    Public Const cVwS991 As String = "S991_Tab"
    Public Const cVwS992 As String = "S992_TerminalGroup"
    Public Const cVwS993 As String = "S993_TerminalGroups"
    Public Const cVwS994 As String = "S994_BenKst"
    Public Const cVwS995 As String = "S995_Logbuch"
    Public Const cVwS996 As String = "S996_BenGruppe"
    Public Const cVwS997 As String = "S997_Config"
    Public Const cVwS997b As String = "S997_Ben"
    Public Const cVwS998 As String = "S998_ConfigTerm"
    Public Const cVwS999 As String = "S999_Benutzer"
    Public Const cVwSA00 As String = "SA00_AufStat"
    Public Const cVwSA01 As String = "SA01_AufStatErf"
    Public Const cVwT065 As String = "T065_Regel"
    Public Const cVwT900 As String = "T900_GlobalParam"
    Public Const cVwT901 As String = "T901_Firma"
    Public Const cVwT902 As String = "T902_Abteilungstabelle"
    Public Const cVwT903 As String = "T903_Gruppen"
    Public Const cVwT904 As String = "T904_Kostenstellen"
    Public Const cVwT905 As String = "T905_ArbMasch"
    Public Const cVwT906 As String = "T906_GruppeKst"
    Public Const cVwT907 As String = "T907_Schleuse"
    Public Const cVwT910 As String = "T910_Personalliste"
    Public Const cVwT911 As String = "T911_Beschart"
    Public Const cVwT912 As String = "T912_PersCard"
    Public Const cVwT913 As String = "T913_Lohngruppen"
    Public Const cVwT914 As String = "T914_Lohnarten"
    Public Const cVwT915 As String = "T915_LAErmittlung"
    Public Const cVwT916 As String = "T916_Entlohnungsart"
    Public Const cVwT917 As String = "T917_Tagestyp"
    Public Const cVwT918 As String = "T918_Tagestypen"
    Public Const cVwT919 As String = "T919_Runden"
    Public Const cVwT920 As String = "T920_Zeitmodell_Kopf"
    Public Const cVwT921 As String = "T921_Zeitmodell_Details"
    Public Const cVwT922 As String = "T922_Pausen"
    Public Const cVwT923 As String = "T923_PausenCon"
    Public Const cVwT924 As String = "T924_ZA_Runden"
    Public Const cVwT925 As String = "T925_Zeitarten"
    Public Const cVwT926 As String = "T926_Zeitarten_GR"
    Public Const cVwT927 As String = "T927_Zuschlaege"
    Public Const cVwT928 As String = "T928_KstZulagen"
    Public Const cVwT930 As String = "T930_PraStamGauss"
    Public Const cVwT931 As String = "T931_PraStamAbh"
    Public Const cVwT939 As String = "T939_PauseDyn"
    Public Const cVwT940 As String = "T940_Kalender"
    Public Const cVwT941 As String = "T941_BasKalKopf"
    Public Const cVwT942 As String = "T942_BasKal"
    Public Const cVwT943 As String = "T943_Periodenstamm"
    Public Const cVwT945 As String = "T945_Gleitzeitkonto"
    Public Const cVwT944 As String = "T944_Tagestypen"
    Public Const cVwT946 As String = "T946_Urlaubskonto"
    Public Const cVwT947 As String = "T947_GleitMinMax"
    Public Const cVwT948 As String = "T948_GleitStdGehalt"
    Public Const cVwT949 As String = "T949_RegelAz"
    Public Const cVwT950 As String = "T950_Terminaldaten"
    Public Const cVwT951 As String = "T951_Buchungsdaten"
    ''' <summary>
    ''' The only view code with two entries: cVwT951 and cVwT951_M hold different strings even
    ''' though both start with T951.
    ''' </summary>
    Public Const cVwT951_M As String = "T951_Manuell"
    Public Const cVwT952 As String = "T952_BuchungsdatenSum"
    Public Const cVwT953 As String = "T953_PruefTyp"
    Public Const cVwT954 As String = "T954_Status"
    Public Const cVwT955 As String = "T955_PersAkt"
    Public Const cVwT957 As String = "T957_PersInfo"
    Public Const cVwT966 As String = "T966_Urlaubsart"
    ''' <summary>
    ''' Written "UrlaubsKat" with a capital K, unlike ctbT967's "Urlaubskat". With VB's default
    ''' Option Compare Binary, or String.Equals, the two compare as unequal.
    ''' </summary>
    Public Const cVwT967 As String = "T967_UrlaubsKat"
    Public Const cVwT986 As String = "T986_UrlaubJahr"
    Public Const cVwT990 As String = "T990_Tagesgruppen"
    Public Const cVwT991 As String = "T991_ZMPerson"
    Public Const cVwTA01 As String = "TA01_AUK0"
    Public Const cVwTA02 As String = "TA02_Colli"
    Public Const cVwTA05 As String = "TA05_FAK1"
    Public Const cVwTA06 As String = "TA06_FAD1"
    Public Const cVwTA07 As String = "TA07_FAD1Zus"
    Public Const cVwTA20 As String = "TA20_Artikel"
    Public Const cVwTA21 As String = "TA21_AuArt"
    Public Const cVwTA22 As String = "TA22_AuRueck"
    Public Const cVwTA25 As String = "TA25_Zeitartermittlung"
    Public Const cVwTA27 As String = "TA27_Zuschlaege"
    Public Const cVwTA40 As String = "TA40_Planung_01"
    Public Const cVwTA50 As String = "TA50_FAErfassung"
    Public Const cVwTA51 As String = "TA51_FABuchung"
    Public Const cVwTA51T As String = "TA51_FAB1"
    Public Const cVwTA55 As String = "TA55_FAB1"
    Public Const cVwTA60 As String = "TA60_ProdDat"
    Public Const cVwTA61 As String = "TA61_ProdSum"
    Public Const cVwTA62 As String = "TA62_ProdGruppen"
    Public Const cVwTA63 As String = "TA63_ProdQualitaet"
    Public Const cVwTA64 As String = "TA64_ProdGrQualitaet"
    Public Const cVwTA65 As String = "TA65_EFG"
    Public Const cVwTA66 As String = "TA66_EFG_Kst"
    Public Const cVwTA52 As String = "TA52_ZeitSum"
    Public Const cVwTA70 As String = "TA70_PraemieErg"
    Public Const cVwTA71 As String = "TA71_MaPraemienGrp"
    Public Const cVwTA80 As String = "TA80_FAArt"
    Public Const cVwU901 As String = "U901_ZaFirma"
    Public Const cVwU910 As String = "U910_ZaPersonal"
    Public Const cVwU952 As String = "U952_Stunden"
    Public Const cVwX998 As String = "X998_ConfigTerm"
    Public Const cVwX999 As String = "X999_COMPort"

    ''' <summary>
    ''' Names with a TVW_ prefix, plus one MASK_ entry. cTVW_AdminUltf starts with the full text of
    ''' cTVW_AdminUl, so a StartsWith test on "TVW_AdminUL" matches both.
    ''' </summary>
    Public Const cTVW_AdminUl As String = "TVW_AdminUL"
    Public Const cTVW_AdminUltf As String = "TVW_AdminULTF"
    Public Const cTVW_AdminGl As String = "TVW_AdminGL"
    Public Const cTVW_AdminFlex As String = "TVW_AdminFLEX"
    Public Const cTVW_AdminVHZ As String = "TVW_AdminVHZ"
    Public Const cTVW_AdminUEB As String = "TVW_AdminUEB"
    Public Const cTVW_AdminKto As String = "TVW_AdminKto"
    Public Const cTVW_Buchungsdaten As String = "TVW_Buchungsdaten"
    Public Const cVWM_Jahreswechsel As String = "MASK_JAHRESWECHSEL"

    ''' <summary>
    ''' Short keys made from the table code alone, without the descriptive part. cWhS903l is S903
    ''' with a lowercase l added and stands apart from cWhS903.
    ''' </summary>
    Public Const cWhC952 As String = "C952"
    Public Const cWhG905 As String = "G905"
    Public Const cWhP030 As String = "P030"
    Public Const cWhS901 As String = "S901"
    Public Const cWhS902 As String = "S902"
    Public Const cWhS903 As String = "S903"
    Public Const cWhS903l As String = "S903l"
    Public Const cWhS906 As String = "S906"
    Public Const cWhS910 As String = "S910"
    Public Const cWhS932 As String = "S932"
    Public Const cWhS933 As String = "S933"
    Public Const cWhS935 As String = "S935"
    Public Const cWhS990 As String = "S990"
    Public Const cWhS991 As String = "S991"
    Public Const cWhS992 As String = "S992"
    Public Const cWhS993 As String = "S993"
    Public Const cWhS994 As String = "S994"
    Public Const cWhS995 As String = "S995"
    Public Const cWhS996 As String = "S996"
    Public Const cWhS997 As String = "S997"
    Public Const cWhS998 As String = "S998"
    Public Const cWhS999 As String = "S999"
    Public Const cWhSA00 As String = "SA00"
    Public Const cWhSA01 As String = "SA01"
    Public Const cWhT065 As String = "T065"
    Public Const cWhT900 As String = "T900"
    Public Const cWhT901 As String = "T901"
    Public Const cWhT902 As String = "T902"
    Public Const cWhT903 As String = "T903"
    Public Const cWhT904 As String = "T904"
    Public Const cWhT905 As String = "T905"
    Public Const cWhT910 As String = "T910"
    Public Const cWhT911 As String = "T911"
    Public Const cWhT913 As String = "T913"
    Public Const cWhT914 As String = "T914"
    Public Const cWhT915 As String = "T915"
    Public Const cWhT916 As String = "T916"
    Public Const cWhT917 As String = "T917"
    Public Const cWhT918 As String = "T918"
    Public Const cWhT919 As String = "T919"
    Public Const cWhT920 As String = "T920"
    Public Const cWhT921 As String = "T921"
    Public Const cWhT922 As String = "T922"
    Public Const cWhT923 As String = "T923"
    Public Const cWhT924 As String = "T924"
    Public Const cWhT925 As String = "T925"
    Public Const cWhT926 As String = "T926"
    Public Const cWhT927 As String = "T927"
    Public Const cWhT928 As String = "T928"
    Public Const cWhT930 As String = "T930"
    Public Const cWhT931 As String = "T931"
    Public Const cWhT939 As String = "T939"
    Public Const cWhT940 As String = "T940"
    Public Const cWhT941 As String = "T941"
    Public Const cWhT942 As String = "T942"
    Public Const cWhT943 As String = "T943"
    Public Const cWhT944 As String = "T944"
    Public Const cWhT945 As String = "T945"
    Public Const cWhT946 As String = "T946"
    Public Const cWhT947 As String = "T947"
    Public Const cWhT948 As String = "T948"
    Public Const cWhT949 As String = "T949"
    Public Const cWhT950 As String = "T950"
    Public Const cWhT951 As String = "T951"
    Public Const cWhT952 As String = "T952"
    Public Const cWhT953 As String = "T953"
    Public Const cWhT954 As String = "T954"
    Public Const cWhT957 As String = "T957"
    Public Const cWhT966 As String = "T966"
    Public Const cWhT967 As String = "T967"
    Public Const cWhT986 As String = "T986"
    Public Const cWhT990 As String = "T990"
    Public Const cWhT991 As String = "T991"
    Public Const cWhTA01 As String = "TA01"
    Public Const cWhTA05 As String = "TA05"
    Public Const cWhTA06 As String = "TA06"
    Public Const cWhTA07 As String = "TA07"
    Public Const cWhTA20 As String = "TA20"
    Public Const cWhTA21 As String = "TA21"
    Public Const cWhTA22 As String = "TA22"
    Public Const cWhTA25 As String = "TA25"
    Public Const cWhTA27 As String = "TA27"
    Public Const cWhTA40 As String = "TA40"
    Public Const cWhTA50 As String = "TA50"
    Public Const cWhTA51 As String = "TA51"
    Public Const cWhTA52 As String = "TA52"
    Public Const cWhTA60 As String = "TA60"
    Public Const cWhTA61 As String = "TA61"
    Public Const cWhTA62 As String = "TA62"
    Public Const cWhTA63 As String = "TA63"
    Public Const cWhTA64 As String = "TA64"
    Public Const cWhTA65 As String = "TA65"
    Public Const cWhTA66 As String = "TA66"
    Public Const cWhTA70 As String = "TA70"
    Public Const cWhTA80 As String = "TA80"
    Public Const cWhU901 As String = "U901"
    Public Const cWhU910 As String = "U910"
    Public Const cWhU952 As String = "U952"

    ''' <summary>
    ''' Most of these keys are the code followed by "P". The TA group, cSoU910 and cSoU952 are the
    ''' bare code instead, so cSoTA01 and cWhTA01 both hold "TA01". cSoU901 ("U901P") still differs
    ''' from cWhU901 ("U901").
    ''' </summary>
    Public Const cSoC952 As String = "C952P"
    Public Const cSoG905 As String = "G905P"
    Public Const cSoP030 As String = "P030P"
    Public Const cSoS901 As String = "S901P"
    Public Const cSoS902 As String = "S902P"
    Public Const cSoS903 As String = "S903P"
    Public Const cSoS906 As String = "S906P"
    Public Const cSoS910 As String = "S910P"
    Public Const cSoS932 As String = "S932P"
    Public Const cSoS933 As String = "S933P"
    Public Const cSoS935 As String = "S935P"
    Public Const cSoS990 As String = "S990P"
    Public Const cSoS991 As String = "S991P"
    Public Const cSoS992 As String = "S992P"
    Public Const cSoS993 As String = "S993P"
    Public Const cSoS994 As String = "S994P"
    Public Const cSoS995 As String = "S995P"
    Public Const cSoS996 As String = "S996P"
    Public Const cSoS997 As String = "S997P"
    Public Const cSoS998 As String = "S998P"
    Public Const cSoS999 As String = "S999P"
    Public Const cSoSA00 As String = "SA00P"
    Public Const cSoSA01 As String = "SA01P"
    Public Const cSoT065 As String = "T065P"
    Public Const cSoT900 As String = "T900P"
    Public Const cSoT901 As String = "T901P"
    Public Const cSoT902 As String = "T902P"
    Public Const cSoT903 As String = "T903P"
    Public Const cSoT904 As String = "T904P"
    Public Const cSoT905 As String = "T905P"
    Public Const cSoT910 As String = "T910P"
    Public Const cSoT911 As String = "T911P"
    Public Const cSoT913 As String = "T913P"
    Public Const cSoT914 As String = "T914P"
    Public Const cSoT915 As String = "T915P"
    Public Const cSoT916 As String = "T916P"
    Public Const cSoT917 As String = "T917P"
    Public Const cSoT918 As String = "T918P"
    Public Const cSoT919 As String = "T919P"
    Public Const cSoT920 As String = "T920P"
    Public Const cSoT921 As String = "T921P"
    Public Const cSoT922 As String = "T922P"
    Public Const cSoT923 As String = "T923P"
    Public Const cSoT924 As String = "T924P"
    Public Const cSoT925 As String = "T925P"
    Public Const cSoT926 As String = "T926P"
    Public Const cSoT927 As String = "T927P"
    Public Const cSoT928 As String = "T928P"
    Public Const cSoT930 As String = "T930P"
    Public Const cSoT931 As String = "T931P"
    Public Const cSoT939 As String = "T939P"
    Public Const cSoT940 As String = "T940P"
    Public Const cSoT941 As String = "T941P"
    Public Const cSoT942 As String = "T942P"
    Public Const cSoT943 As String = "T943P"
    Public Const cSoT944 As String = "T944P"
    Public Const cSoT945 As String = "T945P"
    Public Const cSoT946 As String = "T946P"
    Public Const cSoT947 As String = "T947P"
    Public Const cSoT948 As String = "T948P"
    Public Const cSoT949 As String = "T949P"
    Public Const cSoT950 As String = "T950P"
    Public Const cSoT951 As String = "T951P"
    Public Const cSoT952 As String = "T952P"
    Public Const cSoT953 As String = "T953P"
    Public Const cSoT954 As String = "T954P"
    Public Const cSoT957 As String = "T957P"
    Public Const cSoT966 As String = "T966P"
    Public Const cSoT967 As String = "T967P"
    Public Const cSoT986 As String = "T986P"
    Public Const cSoT990 As String = "T990P"
    Public Const cSoT991 As String = "T991P"
    Public Const cSoTA01 As String = "TA01"
    Public Const cSoTA05 As String = "TA05"
    Public Const cSoTA06 As String = "TA06"
    Public Const cSoTA07 As String = "TA07"
    Public Const cSoTA20 As String = "TA20"
    Public Const cSoTA21 As String = "TA21"
    Public Const cSoTA22 As String = "TA22"
    Public Const cSoTA25 As String = "TA25"
    Public Const cSoTA27 As String = "TA27"
    Public Const cSoTA40 As String = "TA40"
    Public Const cSoTA50 As String = "TA50"
    Public Const cSoTA51 As String = "TA51"
    Public Const cSoTA52 As String = "TA52"
    Public Const cSoTA60 As String = "TA60"
    Public Const cSoTA61 As String = "TA61"
    Public Const cSoTA62 As String = "TA62"
    Public Const cSoTA63 As String = "TA63"
    Public Const cSoTA64 As String = "TA64"
    Public Const cSoTA65 As String = "TA65"
    Public Const cSoTA66 As String = "TA66"
    Public Const cSoTA70 As String = "TA70"
    Public Const cSoTA80 As String = "TA80"
    Public Const cSoU901 As String = "U901P"
    Public Const cSoU910 As String = "U910"
    Public Const cSoU952 As String = "U952"

    ''' <summary>
    ''' Job identifiers, each starting with "JOB_". cJob_Jahresw_UL ("JOB_JWUL") does not begin with
    ''' the text of cJob_Jahreswechsel, so a prefix test on that constant does not match it.
    ''' </summary>
    Public Const cJob_Jahreswechsel As String = "JOB_JAHRESWECHSEL"
    Public Const cJob_Jahresw_UL As String = "JOB_JWUL"

    Public Const cJob_SSTLohn As String = "JOB_SSTLOHN"
    Public Const cJob_SSTLohnRU As String = "JOB_SSTLOHNRU"
    Public Const cJob_TA51MAN As String = "JOB_TA51MAN"

    Public Const cUserTermImp As String = "--I"
    ''' <summary>
    ''' Names of global parameters, used as lookup keys. This class stores only the names; the
    ''' values they select are read and held elsewhere in fields such as G_ScanCardNo or G_TagIdNS.
    ''' </summary>
    Public Const cGPGridFontSize As String = "GridFontSize"
    Public Const cGPGridFontSizeTrm As String = "GridFontSizeTrm"
    Public Const cGPZaFeiertag As String = "ZeitartFeiertag"
    Public Const cGPZaSamstag As String = "ZeitartSamstag"
    Public Const cGPZaSonntag As String = "ZeitartSonntag"
    Public Const cGPZaArbeit As String = "ZeitartArbeit"
    Public Const cGPZaAkkord As String = "ZeitartAkkord"
    Public Const cGPZaZeitlohn As String = "ZeitartZeitlohn"
    Public Const cGPZaEinarbeitung As String = "ZeitartEinarbeitung"
    Public Const cGPZaGK As String = "ZeitartGK"
    Public Const cGPZaKarenz As String = "ZeitartKarenz"
    Public Const cGPBelegNrGK As String = "BELEGNRGK"
    ''' <summary>
    ''' These values are text made of an underscore and one digit, not numbers. They are distinct
    ''' within this group ("_0" and "_4" through "_9"), and string comparison puts "_0" before "_4".
    ''' </summary>
    Public Const cGPLaGlzSaldo As String = "_9"
    Public Const cGPLaGlzSaldoVM As String = "_0"
    Public Const cGPLaSaldoVM As String = "SALDOVM"
    Public Const cGPLaGlzVerVM As String = "_7"
    Public Const cGPLaGlzVer As String = "_6"
    Public Const cGPLaGlzKor As String = "_5"
    Public Const cGPLaGlzAusbez As String = "_4"
    Public Const cGPLaAusbez As String = "AUSBEZ"
    Public Const cGPLaGlzPeriode As String = "_8"
    Public Const cGPLaUlSaldo As String = "LAULSALDO"
    Public Const cGPLaUlSaldoVM As String = "LAULSALDOVM"
    Public Const cGPLaUlGen As String = "LAULGEN"
    Public Const cGPLaUlGepl As String = "LAULGEPL"
    Public Const cGPLaUlRU As String = "LAULRU"
    Public Const cGPLaUlKorr As String = "LAULKORR"
    Public Const cGPLaUlAusbez As String = "LAULAUSBEZ"
    ''' <summary>
    ''' cGPLaGLZ and cGPLaFLEX hold the same text, "LAFLEX", so either name selects the same
    ''' parameter. cGPLaGlzVerKug ("LAFLEXVERKUG") also begins with that text, so a
    ''' StartsWith("LAFLEX") test matches all three.
    ''' </summary>
    Public Const cGPLaGLZ As String = "LAFLEX"
    Public Const cGPLaFLEX As String = "LAFLEX"
    Public Const cGPLaGlzVerKug As String = "LAFLEXVERKUG"
    Public Const cGPCalcT951 As String = "CALCT951"
    Public Const cGPCalcC951 As String = "CALCC951"
    Public Const cGPCalcKZE As String = "CALCKZE"
    Public Const cGPIstZeitFromERP As String = "IstZeitFromERP"
    Public Const cGPIstZeitCheckERP As String = "IstZeitCheckERP"
    Public Const cGPImpErpEF As String = "IMPERPEF"
    Public Const cGPImpIntVPZE As String = "ImpIntervallPZE"
    Public Const cGPINTVCALC As String = "IntervallKalk"
    Public Const ImpPathPZE As String = "ImpPathPZE"
    Public Const ImpPathStamm As String = "ImpPathStamm"
    Public Const cGPImpIntVFA As String = "ImpIntervallFA"
    Public Const cGPImpETIntBuch As String = "ImpETIntBuch"
    Public Const cGPImpETIntStamm As String = "ImpETIntStamm"
    Public Const cGPMdeIntv As String = "MdeIntv"
    Public Const cGPMdeSDCOM As String = "MdeSDataCOM"
    Public Const cGPMdeSDClient As String = "MdeSDataClient"
    Public Const cGPMdeSDLog As String = "MdeSDataLog"
    Public Const cGPMdeSDInv As String = "MdeSDataInv"
    Public Const cGPC951BemKorZeit As String = "C951_BemKorZeit"
    Public Const cGPMBModus As String = "MBModus"
    Public Const cGPMBWKTag As String = "MBWKTAG"
    Public Const cGPArbeitstag As String = "MODMBArbeitstag"
    Public Const cGPSSTLohnFile As String = "SSTLOHNFILE"
    Public Const cGPSSTLohnPath As String = "SSTLOHNPATH"
    Public Const cGPSchichtTol As String = "SCHICHTTOLERANZ"
    Public Const cGPPauseMinAnw As String = "PAUSEAUTOMINANW"
    Public Const cGPGlzUeFehl As String = "GLZUEFEHL"
    Public Const cGPGlzKGErr As String = "GLZKGERR"
    Public Const cGPPruefStatWB As String = "PRUEFSTATWBDIFF"
    Public Const cGPMsgCalcIstzeit As String = "MSGCALCISTZEIT"
    Public Const cGPPrDynGrp As String = "PRAEDYNGRP"
    Public Const cGPKZEMinDate As String = "KZEMINDATE"
    Public Const cGPKZEGrpKnCalc As String = "GrupKnCalc"
    Public Const cGPKZEGrupKnCalcQF As String = "GrupKnCalcQF"
    Public Const cGPKZEPraeDynGrp As String = "PraeDynGrp"
    Public Const cGPKZEPraeQualFakt As String = "PraeQualFakt"
    Public Const cGPKZEPraeTermFakt As String = "PraeTermFakt"
    Public Const cGPKZELogDetails As String = "KZELogDetails"
    Public Const cGPImpFileDelay As String = "IMPFILEDELAY"
    Public Const cGPMODSZE As String = "MODSZE"
    Public Const cGPScanCardNo As String = "ScanCardNo"
    Public Const cGPTagIdNS As String = "TagIdNS"
    Public Const cGPULInt As String = "ULInt"
    ''' <summary>
    ''' Log channel names. The error variants do not share one suffix: "ServiceError" and
    ''' "MailError" end in "Error", "SvcImpBDE_Err" has an underscore, and most others end in "Err".
    ''' A test like EndsWith("Err") therefore misses the first two, so compare the whole name.
    ''' </summary>
    Public Const cLogServiceErr As String = "ServiceError"
    Public Const cLogService As String = "Service"
    Public Const cLogPrintServiceErr As String = "PrintServiceErr"
    Public Const cLogPrintService As String = "PrintService"
    Public Const cLogSvcImpBDE As String = "SvcImpBDE"
    Public Const cLogSvcImpBDEErr As String = "SvcImpBDE_Err"
    Public Const cLogSvcImpEVO As String = "SvcImpEVO"
    Public Const cLogSvcImpEVOErr As String = "SvcImpEVO_Err"
    Public Const cLogDelLog As String = "DelLog"
    Public Const cLogIzt As String = "IztProt"
    Public Const cLogCalcMB As String = "CalcMB"
    Public Const cLogCasc As String = "CascVal"
    Public Const cLogCascErr As String = "CascValErr"
    Public Const cLogErrALTAVEX As String = "ErrALTAVEX"
    Public Const cLogTerm As String = "TermLog"
    Public Const cLogErrTerm As String = "TermLogErr"
    Public Const cLogImpTA As String = "ImpTA"
    Public Const cLogErrImpTA As String = "ImpTAErr"
    Public Const cLogImp As String = "ImpKS"
    Public Const cLogImpPZE As String = "ImpPZE"
    Public Const cLogErrImpPZE As String = "ImpPZEErr"
    Public Const cLogErr As String = "ErrLog"
    Public Const cLogErrDeadLock As String = "ErrDeadLock"
    Public Const cLogMdeSensor As String = "MdeSensor"
    Public Const cLogMdeSensorErr As String = "MdeSensorErr"
    Public Const cLogMail As String = "Mail"
    Public Const cLogMailErr As String = "MailError"
    Public Const cLogErrImpERP As String = "ErrImpERP"
    Public Const cLogKzeGen As String = "KZEGen"
    Public Const cLogKzeGenErr As String = "KZEGenErr"
    Public Const cLogKzeDetails As String = "KZEDetails"
    Public Const cLogXMLImp As String = "XMLImp"
    Public Const cLogErrIzt As String = "IztErrLog"
    Public Const cLogMB As String = "IztMB"
    Public Const cLogSQL As String = "SQL"
    Public Const cLogETRM As String = "ETRM"
    Public Const cLogETRMErr As String = "ETRMErr"
    Public Const cLogPWS As String = "PWS"
    Public Const cLogPWSErr As String = "PWSErr"
    Public Const cLogExport As String = "Export"
    Public Const cLogExportErr As String = "ExportErr"
    ''' <summary>
    ''' Uppercase log type codes. cLogTypPWS and cLogTypETRM repeat the text of cLogPWS and
    ''' cLogETRM, and cLogTypJob repeats cCFGJob ("JOB"), so the same string appears in more than
    ''' one group.
    ''' </summary>
    Public Const cLogTypKS As String = "KS"
    Public Const cLogTypKSErr As String = "KSErr"
    Public Const cLogTypLog As String = "LOGIN"
    Public Const cLogTypJob As String = "JOB"
    Public Const cLogTypImportFA As String = "IMPORTFA"
    Public Const cLogTypImportPZE As String = "IMPORTPZE"
    Public Const cLogTypKalk As String = "KALK"
    Public Const cLogTypTrm As String = "TERMINAL"
    Public Const cLogTypPWS As String = "PWS"
    Public Const cLogTypIZTUR As String = "IZTSTAT_UR"
    Public Const cLogTypEZEUR As String = "EZESTAT_UR"
    Public Const cLogTypETRM As String = "ETRM"
    Public Const cLogTypDBSave As String = "DBSAVE"
    Public Const cLogTypKZE As String = "KZEGEN"

    ''' <summary>
    ''' Integer levels in ascending order; cDebugTim (11) sits between cDebugErr (10) and
    ''' cDebugFehler (20). G_Log starts at 0, which is below every one of them.
    ''' </summary>
    Public Const cDebugErr As Integer = 10
    Public Const cDebugTim As Integer = 11
    Public Const cDebugFehler As Integer = 20
    Public Const cDebugMsg As Integer = 30
    Public Const cDebugIzt As Integer = 40
    Public Const cDebugAll As Integer = 50
    Public Const cDebugSql As Integer = 60
    Public Const cDebugMB As Integer = 100

    ''' <summary>
    ''' SQL log levels from cLogSqlNone (0) up to cLogSqlAll (100). G_LogSql starts at 0, equal to
    ''' cLogSqlNone.
    ''' </summary>
    Public Const cLogSqlNone As Integer = 0
    Public Const cLogSqlRead As Integer = 10
    Public Const cLogSqlParam As Integer = 20
    Public Const cLogSqlWrite As Integer = 30
    Public Const cLogSqlRW As Integer = 50
    Public Const cLogSqlAll As Integer = 100

    ''' <summary>
    ''' Letter codes. cIztStatTmp holds "UX", which starts with "U" like UE, UC and UR, so a test on
    ''' the first letter groups all four together.
    ''' </summary>
    Public Const cIztStatN As String = "N"
    Public Const cIztStatVA As String = "VA"
    Public Const cIztStatUE As String = "UE"
    Public Const cIztStatUC As String = "UC"
    Public Const cIztStatUR As String = "UR"
    Public Const cIztStatTmp As String = "UX"
    ''' <summary>
    ''' Numeric-looking codes stored as text. For this group, string order matches numeric order
    ''' ("0" &lt; "05" &lt; "10" &lt; ... &lt; "90" &lt; "91") because all but "0" have two digits
    ''' and "0" is a prefix of "05".
    ''' </summary>
    Public Const cIztPStatOk As String = "0"
    Public Const cIztPStatNA As String = "05"
    Public Const cIztPStatZF As String = "10"
    Public Const cIztPStatZKG As String = "20"
    Public Const cIztPStatZM As String = "60"
    Public Const cIztPStatKNA As String = "70"
    Public Const cIztPStatWB As String = "73"
    Public Const cIztPStatDiff As String = "75"
    Public Const cIztPStatSF As String = "80"
    Public Const cIztPStatErr As String = "90"
    Public Const cIztPStatErrP As String = "91"
    Public Const cIztPruefOk As String = "Ok"

    ''' <summary>
    ''' cSysStatNew holds "0", the same text as cFAStatNew and cIztPStatOk, so a stored "0" does not
    ''' by itself show which group it belongs to.
    ''' </summary>
    Public Const cSysStatNew As String = "0"
    Public Const cSysStatChange As String = "1"
    Public Const cSysStatTc As String = "5"
    Public Const cSysStatTr As String = "6"
    Public Const cSysStatDelM As String = "8"
    Public Const cSysStatDel As String = "9"

    ''' <summary>
    ''' Text codes whose string order differs from numeric order. As strings "10" &lt; "2", so a
    ''' text sort puts cFAStatStartMA before cFAStatCan. A string test value &gt;= "2" is True for
    ''' "9" but False for "10".
    ''' </summary>
    Public Const cFAStatNew As String = "0"
    Public Const cFAStatStart As String = "1"
    Public Const cFAStatCan As String = "2"
    Public Const cFAStatFin As String = "3"
    Public Const cFAStatStorno As String = "4"
    Public Const cFAStatErp As String = "9"
    Public Const cFAStatStartMA As String = "10"
    Public Const cFAStatStartSys As String = "11"
    Public Const cFAStatCanMA As String = "20"
    Public Const cFAStatCanSys As String = "21"
    Public Const cFAStatCanAuto As String = "25"
    Public Const cFAStatFinMA As String = "30"
    Public Const cFAStatFinSys As String = "31"

    ''' <summary>
    ''' cFAAuArtZus is "07" and cFAAuArtTypZus is "7". As strings they are unequal; only a numeric
    ''' conversion (CInt gives 7 for both) makes them match.
    ''' </summary>
    Public Const cFAAuArtZus As String = "07"
    Public Const cFAAuArtTypAkkord As String = "1"
    Public Const cFAAuArtTypZl As String = "2"
    Public Const cFAAuArtTypGK As String = "3"
    Public Const cFAAuArtTypZus As String = "7"
    Public Const cFAAuArtTypGK9 As String = "9"
    Public Const cFAAuArtTypGK10 As String = "10"

    Public Const cHkMan As String = "MN"
    Public Const cHkAu As String = "AU"
    Public Const cHkST As String = "ST"
    Public Const cHkFI As String = "FI"

    ''' <summary>
    ''' Single-letter codes that repeat across groups. "A" is also cT951_Satzart_A and cZATypA, "G"
    ''' is also cT951_Satzart_G and cZATypG, and "K" is also cT951_Satzart_K and cZATypKUG. A letter
    ''' has a meaning only within its own group.
    ''' </summary>
    Public Const cT945_Vorgang_Sys As String = "B"
    Public Const cT945_Vorgang_Saldo As String = "S"
    Public Const cT945_Vorgang_Kor As String = "K"
    Public Const cT945_Vorgang_Ver As String = "V"
    Public Const cT945_Vorgang_Aus As String = "A"
    Public Const cT945_Vorgang_Kug As String = "G"

    Public Const cT951_Satzart_K As String = "K"
    Public Const cT951_Satzart_G As String = "G"
    Public Const cT951_Satzart_A As String = "A"
    Public Const cT951_Satzart_N As String = "N"

    ''' <summary>
    ''' The cZAArt values are two letters and the cZATyp values are one letter, so no value is
    ''' shared between those two groups.
    ''' </summary>
    Public Const cZAArtAnwesend As String = "AN"
    Public Const cZAArtAbwesend As String = "AB"
    Public Const cZATypZ As String = "Z"
    Public Const cZATypA As String = "A"
    Public Const cZATypS As String = "S"
    Public Const cZATypUrlaub As String = "U"
    Public Const cZATypKUG As String = "K"
    Public Const cZATypG As String = "G"


    ''' <summary>
    ''' cGlGlz and cGlFlex both hold "FLEX", so either name matches the same value. In a Select Case
    ''' that lists both, only the first matching Case is ever reached.
    ''' </summary>
    Public Const cGlGlz As String = "FLEX"
    Public Const cGlFlex As String = "FLEX"
    Public Const cGlVHZ As String = "VHZ"
    Public Const cGlUEB As String = "UEB"

    Public Const cT948Stg_T As String = "T"
    Public Const cT948Stg_W As String = "W"
    Public Const cT948Stg_M As String = "M"

    ''' <summary>
    ''' Suffix texts that all begin with an underscore; cPrtTmpTable is the only one written in
    ''' uppercase.
    ''' </summary>
    Public Const cPrtTmp_User As String = "_User"
    Public Const cPrtTmp_Id As String = "_ID"
    Public Const cPrtTmp_Num As String = "_Num"
    Public Const cPrtTmp_Txt As String = "_Text"
    Public Const cPrtTmp_Date As String = "_Date"
    Public Const cPrtTmp_Pic As String = "_Pic"
    Public Const cPrtTmpTable As String = "_TMPTABLE"

    Public Const cPrtCfg_k101FehlUnen As String = "K101_FEHLUN"
    Public Const cPrtCfg_k101Stat As String = "K101_STATF"

    ''' <summary>
    ''' Another instance field. Unlike the Shared members, it exists separately in each SysVar
    ''' object and starts as Nothing.
    ''' </summary>
    Public ProviderName As String
    ''' <summary>
    ''' Token names whose text spells a date layout. The NOW_ tokens and DaysInMonth are complete
    ''' names, while the four PER tokens end with an underscore.
    ''' </summary>
    Public Const cParNowFull As String = "NOW_DDMMYYYYHHMMSS"
    Public Const cParNowDate As String = "NOW_DDMMYYYY"
    Public Const cParNowYearMonthDay As String = "NOW_YYYYMMDD"
    Public Const cParNowYearMonth As String = "NOW_YYYYMM"
    Public Const cParNowYear As String = "NOW_YYYY"
    Public Const cParNowMonth As String = "NOW_MM"
    Public Const cParDaysInMonth As String = "DaysInMonth"
    Public Const cParNowKW As String = "NOW_KW"
    Public Const cParNowYearKW As String = "NOW_YYYYKW"
    Public Const cParNowYearQ As String = "NOW_YYYYQ"
    Public Const cParPerToDVon As String = "PER2DV_"
    Public Const cParPerToDBis As String = "PER2DB_"
    Public Const cParPerToKWDVon As String = "PERKWDV_"
    Public Const cParPerToKWDBis As String = "PERKWDB_"

    ''' <summary>
    ''' File names held in Shared fields, not Const, so code can change them at runtime and every
    ''' reader then sees the new value.
    ''' </summary>
    Public Shared G_TablesXml As String = "kstables.xml"
    Public Shared G_MaskXml As String = "ksmasks.xml"

    ''' <summary>
    ''' Version strings held in Shared fields. G_DBVersionKS and G_DBVersionTERM start equal, and
    ''' because they are not Const, an assignment from anywhere changes what the whole process sees.
    ''' </summary>
    Public Shared G_VersionDB As String = "08.07.14"
    Public Shared G_Version As String = "10.08.13"
    Public Shared G_DBVersionKS As String = "14.07.1"
    Public Shared G_DBVersionTERM As String = "14.07.1"

    ''' <summary>
    ''' Gs_LANG starts as "DEU" and is a separate field from Gs_LANGUAGE near the top, which starts
    ''' as Nothing; changing one does not change the other.
    ''' </summary>
    Public Shared Gs_LANG As String = "DEU"
    Public Shared Gs_Company As String = "TE"
    Public Shared Gs_User As String = ""
    ''' <summary>
    ''' Relative folder names that end in a backslash and have no leading one, so &amp; joins them
    ''' without adding a separator: Gs_SYSTEMPATH &amp; Gs_LIBPATH gives "..\lib\". When passed to
    ''' file APIs, relative paths resolve against the process's current directory.
    ''' </summary>
    Public Shared Gs_SYSTEMPATH As String = "..\"
    Public Shared Gs_LIBPATH As String = "lib\"
    Public Shared Gs_HLPPATH As String = "hlp\"
    Public Shared Gs_PICPATH As String = "pictures\"
    Public Shared Gs_DATAPATH As String = "data\"
    Public Shared Gs_REPORTDATAPATH As String = "dataReports\"
    Public Shared Gs_REPORTPATH As String = "Reports\"
    ''' <summary>
    ''' Empty until assigned. A VB = "" test is True for these and also for Nothing, but Length or
    ''' Path.Combine behaves differently on an empty string than on Nothing.
    ''' </summary>
    Public Shared Gs_REPORTPATHCUST As String = ""
    Public Shared Gs_DATAPICPATH As String = ""
    Public Shared Gs_BACKUPPATH As String = ""
    Public Shared Gs_IMPORTPATH As String = ""
    Public Shared Gs_EXPORTPATH As String = ""
    Public Shared Gs_ARCHIVPATH As String = ""
    Public Shared Gs_LOGPATH As String = ""
    ''' <summary>
    ''' Declared without an As clause, so the field is typed Object, though the value it holds is a
    ''' String.
    ''' </summary>
    Public Shared Gs_IMPTERMPATHLOCAL = "..\import\"

    ''' <summary>
    ''' Default intervals stored as whole numbers. Gs_EXPORTINTV (3600) is sixty times Gs_IMPPZEINTV
    ''' and G_IMPFAINTV (60 each).
    ''' </summary>
    Public Shared Gs_IMPTERMINTV As Integer = 10
    Public Shared Gs_IMPPZEINTV As Integer = 60
    Public Shared G_IMPFAINTV As Integer = 60
    Public Shared Gs_EXPORTINTV As Integer = 3600
    ''' <summary>
    ''' Points to the erp subfolder of the default in Gs_IMPTERMPATHLOCAL; changing one does not
    ''' update the other.
    ''' </summary>
    Public Shared Gs_IMPTERMPATH_ERP As String = "..\import\erp\"

    Public Shared G_DBNAME As String = ""
    Public Shared G_DBServer As String = ""
    Public Shared Gs_DBABW As String = ""
    ''' <summary>
    ''' Boolean defaults vary: Gb_Login, G_ISN, G_NetworkExist and G_ULInt start True, and the other
    ''' flags here start False.
    ''' </summary>
    Public Shared G_SHOWFIELDNAME As Boolean = False
    Public Shared G_CallName As Boolean = False
    Public Shared G_TerminalName As String = ""
    Public Shared G_KUNDENKN As String = ""
    Public Shared Gb_Login As Boolean = True
    ''' <summary>
    ''' Now is read only once, when the shared fields are initialized, which happens no later than
    ''' the first access to a shared field. Reading a Const does not trigger it, and the value is
    ''' never refreshed afterwards.
    ''' </summary>
    Public Shared G_DATESTART As DateTime = Now
    Public Shared G_Log As Integer = 0
    Public Shared G_LogSql As Integer = 0
    Public Shared G_LogExport As Integer = 0
    ''' <summary>
    ''' Stored as a negative count (-3), unlike the neighbouring log settings, which start at 0.
    ''' </summary>
    Public Shared G_LogDeleteMonth As Integer = -3
    Public Shared G_LogKZEDetails As Integer = 0
    Public Shared G_IstZeitFromERP As Integer = 0
    Public Shared G_ScanCardNo As Boolean = False
    ''' <summary>
    ''' Starts at 1, while the integer fields around it start at 0.
    ''' </summary>
    Public Shared G_DBCreated As Integer = 1
    Public Shared G_Cpu As String = ""
    Public Shared G_DBSich As Boolean = False
    Public Shared G_LicMaxPers As Integer = 0
    Public Shared G_ISN As Boolean = True
    Public Shared G_SessionID As String = ""
    Public Shared G_TagIdNS As Integer = 0
    Public Shared G_HostName As String = ""
    Public Shared G_HostIP As String = ""
    Public Shared G_TerminalServer As Boolean = False
    Public Shared G_Host As String = ""
    Public Shared G_CfgFromHost As Boolean = False
    ''' <summary>
    ''' Default separators. G_SepDate and G_SepTime must stay declared above cJobDate, because
    ''' shared initializers run in declaration order and cJobDate reads both. If they were moved
    ''' below it, cJobDate would be built while they are still Nothing.
    ''' </summary>
    Public Shared G_SepDate As String = "."
    Public Shared G_SepTime As String = ":"
    Public Shared G_SepNum = ","

    ''' <summary>
    ''' The # type character makes the literal a Double.
    ''' </summary>
    Public Shared G_JobTime As Double = 120.0#
    Public Shared G_FrameBorderHeight As Long = 40
    Public Shared G_NetworkExist As Boolean = True
    Public Shared G_MODSZE As Boolean = False

    ''' <summary>
    ''' G_ComPortPS starts as the text "1", while the other two port names start empty.
    ''' </summary>
    Public Shared G_ComPort As String = ""
    Public Shared G_ComPort2 As String = ""
    Public Shared G_ComPortPS As String = "1"

    Public Shared G_Arbeitstag As String = ""
    Public Shared G_CalcKGFehl As String = ""
    Public Shared G_CalcKGErr As String = ""
    Public Shared G_MBModus As String = ""
    Public Shared G_StartWait As Integer = 0
    Public Shared G_ULInt As Boolean = True

    ''' <summary>
    ''' Connection strings and type names for the three connections declared near the top. All three
    ''' type fields start as "SQL", and the strings start empty.
    ''' </summary>
    Public Shared DBConnectionString As String = ""
    Public Shared DBConnectionServer As String = ""
    Public Shared DBConnectionStringERP As String = ""
    Public Shared DBConnectionStringPZE As String = ""

    Public Shared DBConTyp As String = "SQL"
    Public Shared DBConTypERP As String = "SQL"
    Public Shared DBConTypPZE As String = "SQL"


    Public Shared cPelnefenComp As Object = Chr(169) & " ALTAVEX GmbH "
    Public Shared FilterDscWidth As Integer = 110

    ''' <summary>
    ''' Built once from text: the digit literals joined with G_SepDate and G_SepTime as they stand
    ''' at initialization, then converted implicitly to DateTime. That conversion parses with the
    ''' current culture. With the default separators the text uses dots in the date and colons in
    ''' the time. If the culture cannot read that layout, the conversion throws, the type
    ''' initializer fails, and SysVar's shared fields become unusable. Later changes to the
    ''' separators do not affect this value.
    ''' </summary>
    Public Shared cJobDate As DateTime = "01" & G_SepDate & "01" & G_SepDate & "2000 00" & G_SepTime & "00" & G_SepTime & "00"

End Class
