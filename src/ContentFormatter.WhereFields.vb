Partial Public Class ContentFormatter

    ''' <summary>
    ''' Returns the key column names for the table code AWhereType, in the order they were added,
    ''' for building record filters. The database primary key wins. The fixed lists below are used
    ''' only when that lookup gives Nothing or no entries. AWithAI is only handed on to
    ''' GetPrimaryKey, so it has no effect on the fixed lists. AWhereType must not be Nothing,
    ''' because ToUpper is called on it before any lookup. The result is never Nothing: an unknown
    ''' code yields an empty Collection.
    ''' </summary>
    Public Shared Function GetWhereFields(AWhereType As String, AWithAI As Boolean) As Collection

        Dim coll As Collection = Nothing
        Dim whereTypeUpper As String
        ' Reused for every entry. Each Add stores the string held at that moment, so reassigning
        ' it afterwards does not change entries already added.
        Dim fieldname As String

        'Suche im colle PrimaryKey, wieviele Felder gehören zum PrimaryKey
        'Dann aufsplitten auf mehrere Einträge
        whereTypeUpper = AWhereType.ToUpper()

        ' AWhereType is passed here in its original case; only the fixed-list match below works on
        ' the upper-cased code.
        coll = GetPrimaryKey(AWhereType, AWithAI)
        If coll IsNot Nothing Then
            ' An empty primary-key result counts as not found, so the code still falls through to
            ' the fixed list instead of returning an empty set.
            If coll.Count > 0 Then
                Return coll
            End If

        End If

        ' A fresh Collection is built on each call, so a caller that changes a fallback list does
        ' not affect later calls.
        coll = New Collection

        ' The code is upper-cased before matching, so "t950" and "T950" pick the same list, and
        ' new labels have to be written in upper case to match. If a label is ever listed twice,
        ' only the first matching Case runs. Within a Case the Add order is the order the caller
        ' gets, since a VB Collection keeps insertion order and is indexed from 1.
        Select Case whereTypeUpper
            Case "C952"
                fieldname = "C952_FirmaNr"
                coll.Add(fieldname)
                fieldname = "C952_Periode"
                coll.Add(fieldname)
                fieldname = "C952_PersNr"
                coll.Add(fieldname)
                fieldname = "C952_LfdNr"
                coll.Add(fieldname)
            Case "G905"
                fieldname = "G905_FirmaNr"
                coll.Add(fieldname)
                fieldname = "G905_Nr"
                coll.Add(fieldname)
                fieldname = "G905_Lfdnr"
                coll.Add(fieldname)
            Case "P030"
                fieldname = "P030_FirmaNr"
                coll.Add(fieldname)
                fieldname = "P030_Name"
                coll.Add(fieldname)
                fieldname = "P030_Anwendung"
                coll.Add(fieldname)
                fieldname = "P030_TableView"
                coll.Add(fieldname)
            ' Unlike most lists here, this one has no FirmaNr column. The same holds for S902,
            ' S903, S906, S910, S932, S933, S990, S991, S997, SA00, SA01 and T901.
            Case "S901"
                fieldname = "S901_Master"
                coll.Add(fieldname)
                fieldname = "S901_lfnr"
                coll.Add(fieldname)
            Case "S902"
                fieldname = "S902_BenGruppe"
                coll.Add(fieldname)
                fieldname = "S902_Program"
                coll.Add(fieldname)
            Case "S903"
                fieldname = "S903_ID"
                coll.Add(fieldname)
                fieldname = "S903_Sprachkn"
                coll.Add(fieldname)
            Case "S906"
                fieldname = "S906_NR"
                coll.Add(fieldname)
            Case "S910"
                fieldname = "S910_NR"
                coll.Add(fieldname)
            Case "S932"
                fieldname = "S932_LandId"
                coll.Add(fieldname)
                fieldname = "S932_BundId"
                coll.Add(fieldname)
            Case "S933"
                fieldname = "S933_Id"
                coll.Add(fieldname)
            Case "S935"
                fieldname = "S935_FirmaNr"
                coll.Add(fieldname)
                fieldname = "S935_Nr"
                coll.Add(fieldname)
            Case "S990"
                fieldname = "S990_HelpNr"
                coll.Add(fieldname)
                fieldname = "S990_Sprachkz"
                coll.Add(fieldname)
            Case "S991"
                fieldname = "S991_TabId"
                coll.Add(fieldname)
                fieldname = "S991_Kennzeichen"
                coll.Add(fieldname)
            Case "S992"
                fieldname = "S992_FirmaNr"
                coll.Add(fieldname)
                fieldname = "S992_Nr"
                coll.Add(fieldname)
            Case "S993"
                fieldname = "S993_FirmaNr"
                coll.Add(fieldname)
                fieldname = "S993_Nr"
                coll.Add(fieldname)
                fieldname = "S993_Terminal"
                coll.Add(fieldname)
            Case "S994"
                fieldname = "S994_FirmaNr"
                coll.Add(fieldname)
                fieldname = "S994_BenId"
                coll.Add(fieldname)
                fieldname = "S994_Kst"
                coll.Add(fieldname)
            Case "S995"
                fieldname = "S995_FirmaNr"
                coll.Add(fieldname)
                fieldname = "S995_BenId"
                coll.Add(fieldname)
                fieldname = "S995_Client"
                coll.Add(fieldname)
                fieldname = "S995_Datum"
                coll.Add(fieldname)

            Case "S996"
                fieldname = "S996_FirmaNr"
                coll.Add(fieldname)
                fieldname = "S996_Nr"
                coll.Add(fieldname)
            Case "S997"
                fieldname = "S997_Ben"
                coll.Add(fieldname)
                fieldname = "S997_Anwendung"
                coll.Add(fieldname)
                fieldname = "S997_TableView"
                coll.Add(fieldname)
                fieldname = "S997_Typ"
                coll.Add(fieldname)
            Case "S998"
                fieldname = "S998_FirmaNr"
                coll.Add(fieldname)
                fieldname = "S998_Nr"
                coll.Add(fieldname)
            Case "S999"
                fieldname = "S999_FirmaNr"
                coll.Add(fieldname)
                fieldname = "S999_BenID"
                coll.Add(fieldname)
            Case "SA00"
                fieldname = "SA00_Nr"
                coll.Add(fieldname)
            Case "SA01"
                fieldname = "SA01_Nr"
                coll.Add(fieldname)
            Case "T065"
                fieldname = "T065_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T065_ID"
                coll.Add(fieldname)
            Case "T900"
                fieldname = "T900_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T900_FieldName"
                coll.Add(fieldname)
            Case "T901"
                fieldname = "T901_Nr"
                coll.Add(fieldname)
            Case "T902"
                fieldname = "T902_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T902_Nr"
                coll.Add(fieldname)
            Case "T903"
                fieldname = "T903_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T903_Nr"
                coll.Add(fieldname)
            Case "T904"
                fieldname = "T904_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T904_Nr"
                coll.Add(fieldname)
            Case "T905"
                fieldname = "T905_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T905_Nr"
                coll.Add(fieldname)
            Case "T910"
                fieldname = "T910_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T910_Nr"
                coll.Add(fieldname)
            Case "T911"
                fieldname = "T911_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T911_Nr"
                coll.Add(fieldname)
            Case "T913"
                fieldname = "T913_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T913_Nr"
                coll.Add(fieldname)
            Case "T914"
                fieldname = "T914_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T914_Nr"
                coll.Add(fieldname)
            Case "T915"
                fieldname = "T915_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T915_Zeitart"
                coll.Add(fieldname)
                fieldname = "T915_Arg"
                coll.Add(fieldname)
            Case "T916"
                fieldname = "T916_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T916_Nr"
                coll.Add(fieldname)
            Case "T917"
                fieldname = "T917_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T917_Nr"
                coll.Add(fieldname)
                fieldname = "T917_GueltigAb"
                coll.Add(fieldname)
            Case "T918"
                fieldname = "T918_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T918_Nr"
                coll.Add(fieldname)
                fieldname = "T918_GueltigAb"
                coll.Add(fieldname)
                fieldname = "T918_LfdNr"
                coll.Add(fieldname)
            Case "T919"
                fieldname = "T919_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T919_SFolge"
                coll.Add(fieldname)
                fieldname = "T919_Satzart"
                coll.Add(fieldname)
                fieldname = "T919_SatzartNext"
                coll.Add(fieldname)
                fieldname = "T919_Time"
                coll.Add(fieldname)
            Case "T920"
                fieldname = "T920_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T920_Nr"
                coll.Add(fieldname)
                fieldname = "T920_GueltigAb"
                coll.Add(fieldname)
            Case "T921"
                fieldname = "T921_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T921_Nr"
                coll.Add(fieldname)
                fieldname = "T921_TagesGruppe"
                coll.Add(fieldname)
                fieldname = "T921_GueltigAb"
                coll.Add(fieldname)
                fieldname = "T921_Schicht"
                coll.Add(fieldname)
            Case "T922"
                fieldname = "T922_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T922_Nr"
                coll.Add(fieldname)
            Case "T923"
                fieldname = "T923_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T923_Nr"
                coll.Add(fieldname)
            Case "T924"
                fieldname = "T924_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T924_RundGrp"
                coll.Add(fieldname)
                fieldname = "T924_Snaechste"
                coll.Add(fieldname)
                fieldname = "T924_Sakt"
                coll.Add(fieldname)
                fieldname = "T924_Sfolge"
                coll.Add(fieldname)
            Case "T925"
                fieldname = "T925_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T925_Nr"
                coll.Add(fieldname)
            Case "T926"
                fieldname = "T926_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T926_Nr"
                coll.Add(fieldname)
            Case "T927"
                fieldname = "T927_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T927_Nr"
                coll.Add(fieldname)
                fieldname = "T927_LAZusch"
                coll.Add(fieldname)
                fieldname = "T927_Kst"
                coll.Add(fieldname)
                fieldname = "T927_LfNr"
                coll.Add(fieldname)
            Case "T928"
                fieldname = "T928_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T928_PersNr"
                coll.Add(fieldname)
                fieldname = "T928_Kst"
                coll.Add(fieldname)
                fieldname = "T928_Zeitart"
                coll.Add(fieldname)
            Case "T930"
                fieldname = "T930_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T930_GRNr"
                coll.Add(fieldname)
            Case "T931"
                fieldname = "T931_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T931_GRNR"
                coll.Add(fieldname)
                fieldname = "T931_AbDat"
                coll.Add(fieldname)
                fieldname = "T931_GRNRAbh"
                coll.Add(fieldname)
            Case "T939"
                fieldname = "T939_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T939_Datum"
                coll.Add(fieldname)
                fieldname = "T939_PersNr"
                coll.Add(fieldname)
            Case "T940"
                fieldname = "T940_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T940_KalID"
                coll.Add(fieldname)
                fieldname = "T940_Datum"
                coll.Add(fieldname)
            Case "T941"
                fieldname = "T941_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T941_Nr"
                coll.Add(fieldname)
            Case "T942"
                fieldname = "T942_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T942_Nr"
                coll.Add(fieldname)
                fieldname = "T942_Datum"
                coll.Add(fieldname)
            Case "T943"
                fieldname = "T943_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T943_Nr"
                coll.Add(fieldname)
            Case "T944"
                fieldname = "T944_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T944_Nr"
                coll.Add(fieldname)
                fieldname = "T944_Datum"
                coll.Add(fieldname)
                fieldname = "T944_LfdNr"
                coll.Add(fieldname)
            Case "T945"
                fieldname = "T945_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T945_PersNr"
                coll.Add(fieldname)
                fieldname = "T945_LAKonto"
                coll.Add(fieldname)
                fieldname = "T945_Datum"
                coll.Add(fieldname)
                fieldname = "T945_Lohnart"
                coll.Add(fieldname)
            Case "T946"
                fieldname = "T946_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T946_PersNr"
                coll.Add(fieldname)
                fieldname = "T946_Datum"
                coll.Add(fieldname)
                fieldname = "T946_Ulart"
                coll.Add(fieldname)
                fieldname = "T946_Kategorie"
                coll.Add(fieldname)
            Case "T947"
                fieldname = "T947_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T947_Nr"
                coll.Add(fieldname)
            Case "T948"
                fieldname = "T948_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T948_Nr"
                coll.Add(fieldname)
            Case "T949"
                fieldname = "T949_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T949_PersNr"
                coll.Add(fieldname)
                fieldname = "T949_Periode"
                coll.Add(fieldname)
            ' Example: "t950" with no primary key found gives Count 4, with item 1 "T950_FirmaNr",
            ' item 2 "T950_DatumTS", item 3 "T950_PersNr" and item 4 "T950_Satzart".
            Case "T950"
                fieldname = "T950_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T950_DatumTS"
                coll.Add(fieldname)
                fieldname = "T950_PersNr"
                coll.Add(fieldname)
                fieldname = "T950_Satzart"
                coll.Add(fieldname)
            Case "T951"
                fieldname = "T951_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T951_DatumTS"
                coll.Add(fieldname)
                fieldname = "T951_PersNr"
                coll.Add(fieldname)
            Case "T952"
                fieldname = "T952_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T952_KalID"
                coll.Add(fieldname)
                fieldname = "T952_PerioID"
                coll.Add(fieldname)
                fieldname = "T952_PersNR"
                coll.Add(fieldname)
                fieldname = "T952_Zeitart"
                coll.Add(fieldname)
            Case "T953"
                fieldname = "T953_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T953_Nr"
                coll.Add(fieldname)
            Case "T954"
                fieldname = "T954_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T954_Nr"
                coll.Add(fieldname)
            Case "T957"
                fieldname = "T957_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T957_Nr"
                coll.Add(fieldname)
                fieldname = "T957_Datum"
                coll.Add(fieldname)
            Case "T966"
                fieldname = "T966_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T966_Nr"
                coll.Add(fieldname)
            Case "T967"
                fieldname = "T967_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T967_Nr"
                coll.Add(fieldname)
            Case "T986"
                fieldname = "T986_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T986_PersNr"
                coll.Add(fieldname)
                fieldname = "T986_Jahr"
                coll.Add(fieldname)
            Case "T990"
                fieldname = "T990_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T990_Nr"
                coll.Add(fieldname)
            Case "T991"
                fieldname = "T991_FirmaNr"
                coll.Add(fieldname)
                fieldname = "T991_PersNr"
                coll.Add(fieldname)
                fieldname = "T991_ZM"
                coll.Add(fieldname)
            Case "TA01"
                fieldname = "TA01_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA01_KD_AufNR"
                coll.Add(fieldname)
            Case "TA05"
                fieldname = "TA05_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA05_FA_NR"
                coll.Add(fieldname)
            Case "TA06"
                fieldname = "TA06_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA06_FA_NR"
                coll.Add(fieldname)
                fieldname = "TA06_FA_AGNr"
                coll.Add(fieldname)
                fieldname = "TA06_FA_Sort"
                coll.Add(fieldname)
            Case "TA07"
                fieldname = "TA07_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA07_BelegNr"
                coll.Add(fieldname)
            Case "TA20"
                fieldname = "TA20_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA20_NR"
                coll.Add(fieldname)
            Case "TA21"
                fieldname = "TA21_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA21_NR"
                coll.Add(fieldname)
            Case "TA22"
                fieldname = "TA22_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA22_NR"
                coll.Add(fieldname)
            Case "TA25"
                fieldname = "TA25_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA25_AuArt"
                coll.Add(fieldname)
                fieldname = "TA25_EntlForm"
                coll.Add(fieldname)
            Case "TA27"
                fieldname = "TA27_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA27_Nr"
                coll.Add(fieldname)
            Case "TA40"
                fieldname = "TA40_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA40_Datum"
                coll.Add(fieldname)
                fieldname = "TA40_Schicht"
                coll.Add(fieldname)
                fieldname = "TA40_ArbMasch"
                coll.Add(fieldname)
                fieldname = "TA40_Nr"
                coll.Add(fieldname)
                fieldname = "TA40_Typ"
                coll.Add(fieldname)
            Case "TA50"
                fieldname = "TA50_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA50_DatumTS"
                coll.Add(fieldname)
                fieldname = "TA50_BelegNr"
                coll.Add(fieldname)
            Case "TA51"
                fieldname = "TA51_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA51_AnfangTS"
                coll.Add(fieldname)
                fieldname = "TA51_PersNr"
                coll.Add(fieldname)
                fieldname = "TA51_BelegNr"
                coll.Add(fieldname)
            Case "TA52"
                fieldname = "TA52_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA52_Datum"
                coll.Add(fieldname)
                fieldname = "TA52_PersNr"
                coll.Add(fieldname)
            Case "TA60"
                fieldname = "TA60_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA60_Kst"
                coll.Add(fieldname)
                fieldname = "TA60_PersNr"
                coll.Add(fieldname)
                fieldname = "TA60_Datum"
                coll.Add(fieldname)
                fieldname = "TA60_EFG"
                coll.Add(fieldname)
            Case "TA61"
                fieldname = "TA61_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA61_Kst"
                coll.Add(fieldname)
                fieldname = "TA61_PersNr"
                coll.Add(fieldname)
                fieldname = "TA61_Datum"
                coll.Add(fieldname)
            Case "TA62"
                fieldname = "TA62_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA62_Gruppe"
                coll.Add(fieldname)
                fieldname = "TA62_Datum"
                coll.Add(fieldname)
            Case "TA63"
                fieldname = "TA63_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA63_Kst"
                coll.Add(fieldname)
                fieldname = "TA63_Datum"
                coll.Add(fieldname)
            Case "TA64"
                fieldname = "TA64_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA64_Gruppe"
                coll.Add(fieldname)
                fieldname = "TA64_Datum"
                coll.Add(fieldname)
            Case "TA65"
                fieldname = "TA65_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA65_Nr"
                coll.Add(fieldname)
            Case "TA66"
                fieldname = "TA66_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA66_Kst"
                coll.Add(fieldname)
                fieldname = "TA66_GueltigAb"
                coll.Add(fieldname)
                fieldname = "TA66_Lfdnr"
                coll.Add(fieldname)
            Case "TA70"
                fieldname = "TA70_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA70_Periode"
                coll.Add(fieldname)
                fieldname = "TA70_PersNr"
                coll.Add(fieldname)
                fieldname = "TA70_Kst"
                coll.Add(fieldname)
            Case "TA80"
                fieldname = "TA80_FirmaNr"
                coll.Add(fieldname)
                fieldname = "TA80_NR"
                coll.Add(fieldname)
            Case "U901"
                fieldname = "U901_FirmaNr"
                coll.Add(fieldname)
                fieldname = "U901_Nr"
                coll.Add(fieldname)
            Case "U910"
                fieldname = "U910_FirmaNr"
                coll.Add(fieldname)
                fieldname = "U910_Nr"
                coll.Add(fieldname)
            Case "U952"
                fieldname = "U952_FirmaNr"
                coll.Add(fieldname)
                fieldname = "U952_Datum"
                coll.Add(fieldname)
                fieldname = "U952_PersNr"
                coll.Add(fieldname)
        End Select

        ' Reached with a filled list for a known code, or with Count 0 for an unknown one. The
        ' method never returns Nothing, so an empty result is how callers learn that no key
        ' columns are known.
        Return coll

    End Function

End Class
