' Resolves a record-type code to an ordered list of column names. The first four characters of the
' code go to GetPrimaryKey, and any non-Nothing Collection it returns is used as is. Only when
' that lookup yields Nothing does the method fall back to a hard-coded Select Case table keyed on
' the full code string. That table fills a new Collection with column names in a fixed order. A
' code found in neither place produces an empty Collection rather than Nothing, so the result of
' this method is never Nothing.
Imports Advantage.Data.Provider
Partial Public Class ContentFormatter

    ''' <summary>
    ''' ASortType is a record-type code such as "T918P" or "TA06". The result is a
    ''' Microsoft.VisualBasic.Collection of column-name strings, indexed from 1, in the order they
    ''' were added. For "T918P" on the fallback path, ColSort(1) is "T918_FirmaNr" and ColSort(4) is
    ''' "T918_LfdNr". Being Private Shared, the method uses no instance state of ContentFormatter
    ''' and is callable only from within the class.
    ''' </summary>
    Private Shared Function GetSortOrder(ByVal ASortType As String) As Collection
        ' FindIndex Table and Key if necssaire
        Dim ColSort As Collection = GetPrimaryKey(Mid(ASortType, 1, 4), True)
        ' A non-Nothing result from GetPrimaryKey takes precedence over the table below, even when
        ' the table has a branch for the same code. Editing a branch here therefore changes
        ' nothing for codes that GetPrimaryKey resolves. The object returned is whatever
        ' GetPrimaryKey produced, and this method builds no copy of it.
        If ColSort IsNot Nothing Then
            Return ColSort
        Else
            ' On the fallback path a fresh Collection is created on every call, so a caller that
            ' adds to or removes from the result cannot affect what later calls return.
            ColSort = New Collection
            ' Branches match the whole ASortType, not the four-character prefix used above. Most
            ' keys are five characters ending in P, while the TA codes, U910 and U952 are four. So
            ' "T918" without the P reaches no branch, and "TA06P" does not match "TA06". There is
            ' no Case Else, so an unmatched code leaves ColSort empty with Count = 0. String cases
            ' compare under the project's Option Compare setting, which is case-sensitive in the
            ' default Binary mode, so "t918p" would not match.
            Select Case ASortType
                ' Each Add appends without a key, so entries are reached by position only and a
                ' repeated name would be stored twice. The order of the Add calls within a branch
                ' is the order callers see.
                Case "C952P"
                    ColSort.Add("C952_FirmaNr")
                    ColSort.Add("C952_Periode")
                    ColSort.Add("C952_PersNr")
                    ColSort.Add("C952_LfdNr")
                ' Column names are returned exactly as written here, with their mixed casing. For
                ' example, G905_Lfdnr sits beside T918_LfdNr, and T953_NR beside T941_Nr, so a
                ' case-sensitive consumer sees each spelling verbatim.
                Case "G905P"
                    ColSort.Add("G905_FirmaNr")
                    ColSort.Add("G905_Nr")
                    ColSort.Add("G905_Lfdnr")
                Case "P030P"
                    ColSort.Add("P030_FirmaNr")
                    ColSort.Add("P030_Name")
                    ColSort.Add("P030_Anwendung")
                    ColSort.Add("P030_TableView")
                ' S901P, S902P, S903P, S932P, S933P, S990P, S991P, S997P, SA00P, SA01P and T901P
                ' list no _FirmaNr column. A caller therefore cannot assume the first entry is
                ' that column for every code.
                Case "S901P"
                    ColSort.Add("S901_Master")
                    ColSort.Add("S901_lfnr")
                Case "S902P"
                    ColSort.Add("S902_BenGruppe")
                    ColSort.Add("S902_Program")
                Case "S903P"
                    ColSort.Add("S903_ID")
                    ColSort.Add("S903_Sprachkn")
                ' Single-entry branches such as S906P yield a Collection with Count = 1.
                Case "S906P"
                    ColSort.Add("S906_NR")
                Case "S910P"
                    ColSort.Add("S910_NR")
                Case "S932P"
                    ColSort.Add("S932_LandId")
                    ColSort.Add("S932_BundId")
                Case "S933P"
                    ColSort.Add("S933_Id")
                Case "S935P"
                    ColSort.Add("S935_FirmaNr")
                    ColSort.Add("S935_Nr")
                Case "S990P"
                    ColSort.Add("S990_HelpNr")
                    ColSort.Add("S990_Sprachkz")
                Case "S991P"
                    ColSort.Add("S991_TabId")
                    ColSort.Add("S991_Kennzeichen")
                Case "S992P"
                    ColSort.Add("S992_FirmaNr")
                    ColSort.Add("S992_Nr")
                Case "S993P"
                    ColSort.Add("S993_FirmaNr")
                    ColSort.Add("S993_Nr")
                    ColSort.Add("S993_Terminal")
                Case "S994P"
                    ColSort.Add("S994_FirmaNr")
                    ColSort.Add("S994_BenId")
                    ColSort.Add("S994_Kst")
                Case "S995P"
                    ColSort.Add("S995_FirmaNr")
                    ColSort.Add("S995_BenId")
                    ColSort.Add("S995_Client")
                    ColSort.Add("S995_Datum")
                Case "S996P"
                    ColSort.Add("S996_FirmaNr")
                    ColSort.Add("S996_Nr")
                Case "S997P"
                    ColSort.Add("S997_Ben")
                    ColSort.Add("S997_Anwendung")
                    ColSort.Add("S997_TableView")
                    ColSort.Add("S997_Typ")
                Case "S999P"
                    ColSort.Add("S999_FirmaNr")
                    ColSort.Add("S999_BenID")
                Case "SA00P"
                    ColSort.Add("SA00_Nr")
                Case "SA01P"
                    ColSort.Add("SA01_Nr")
                Case "T065P"
                    ColSort.Add("T065_FirmaNr")
                    ColSort.Add("T065_ID")
                Case "T900P"
                    ColSort.Add("T900_FirmaNr")
                    ColSort.Add("T900_FieldName")
                Case "T901P"
                    ColSort.Add("T901_Nr")
                Case "T902P"
                    ColSort.Add("T902_FirmaNr")
                    ColSort.Add("T902_Nr")
                Case "T903P"
                    ColSort.Add("T903_FirmaNr")
                    ColSort.Add("T903_Nr")
                Case "T904P"
                    ColSort.Add("T904_FirmaNr")
                    ColSort.Add("T904_Nr")
                Case "T905P"
                    ColSort.Add("T905_FirmaNr")
                    ColSort.Add("T905_Nr")
                Case "T910P"
                    ColSort.Add("T910_FirmaNr")
                    ColSort.Add("T910_Nr")
                Case "T911P"
                    ColSort.Add("T911_FirmaNr")
                    ColSort.Add("T911_Nr")
                Case "T913P"
                    ColSort.Add("T913_FirmaNr")
                    ColSort.Add("T913_Nr")
                Case "T914P"
                    ColSort.Add("T914_FirmaNr")
                    ColSort.Add("T914_Nr")
                Case "T915P"
                    ColSort.Add("T915_FirmaNr")
                    ColSort.Add("T915_Zeitart")
                    ColSort.Add("T915_Arg")
                Case "T916P"
                    ColSort.Add("T916_FirmaNr")
                    ColSort.Add("T916_Nr")
                ' T917P, T918P, T920P and T921P each include a _GueltigAb column. It comes last in
                ' every one of them except T918P, where _LfdNr follows it.
                Case "T917P"
                    ColSort.Add("T917_FirmaNr")
                    ColSort.Add("T917_Nr")
                    ColSort.Add("T917_GueltigAb")
                Case "T918P"
                    ColSort.Add("T918_FirmaNr")
                    ColSort.Add("T918_Nr")
                    ColSort.Add("T918_GueltigAb")
                    ColSort.Add("T918_LfdNr")
                Case "T919P"
                    ColSort.Add("T919_FirmaNr")
                    ColSort.Add("T919_SFolge")
                    ColSort.Add("T919_Satzart")
                    ColSort.Add("T919_SatzartNext")
                    ColSort.Add("T919_Time")
                Case "T920P"
                    ColSort.Add("T920_FirmaNr")
                    ColSort.Add("T920_Nr")
                    ColSort.Add("T920_GueltigAb")
                Case "T921P"
                    ColSort.Add("T921_FirmaNr")
                    ColSort.Add("T921_Nr")
                    ColSort.Add("T921_TagesGruppe")
                    ColSort.Add("T921_GueltigAb")
                Case "T922P"
                    ColSort.Add("T922_FirmaNr")
                    ColSort.Add("T922_Nr")
                Case "T923P"
                    ColSort.Add("T923_FirmaNr")
                    ColSort.Add("T923_Nr")
                Case "T924P"
                    ColSort.Add("T924_FirmaNr")
                    ColSort.Add("T924_RundGrp")
                    ColSort.Add("T924_Snaechste")
                    ColSort.Add("T924_Sakt")
                    ColSort.Add("T924_Sfolge")
                Case "T925P"
                    ColSort.Add("T925_FirmaNr")
                    ColSort.Add("T925_Nr")
                Case "T926P"
                    ColSort.Add("T926_FirmaNr")
                    ColSort.Add("T926_Nr")
                Case "T927P"
                    ColSort.Add("T927_FirmaNr")
                    ColSort.Add("T927_Nr")
                    ColSort.Add("T927_LAZusch")
                    ColSort.Add("T927_Kst")
                    ColSort.Add("T927_LfNr")
                Case "T928P"
                    ColSort.Add("T928_FirmaNr")
                    ColSort.Add("T928_PersNr")
                    ColSort.Add("T928_Kst")
                    ColSort.Add("T928_Zeitart")
                Case "T930P"
                    ColSort.Add("T930_FirmaNr")
                    ColSort.Add("T930_GRNr")
                Case "T931P"
                    ColSort.Add("T931_FirmaNr")
                    ColSort.Add("T931_GRNR")
                    ColSort.Add("T931_AbDat")
                    ColSort.Add("T931_GRNRAbh")
                Case "T939P"
                    ColSort.Add("T939_FirmaNr")
                    ColSort.Add("T939_Datum")
                    ColSort.Add("T939_PersNr")
                Case "T940P"
                    ColSort.Add("T940_FirmaNr")
                    ColSort.Add("T940_KalID")
                    ColSort.Add("T940_Datum")
                Case "T941P"
                    ColSort.Add("T941_FirmaNr")
                    ColSort.Add("T941_Nr")
                Case "T942P"
                    ColSort.Add("T942_FirmaNr")
                    ColSort.Add("T942_Nr")
                    ColSort.Add("T942_Datum")
                Case "T943P"
                    ColSort.Add("T943_FirmaNr")
                    ColSort.Add("T943_Nr")
                Case "T944P"
                    ColSort.Add("T944_FirmaNr")
                    ColSort.Add("T944_Nr")
                    ColSort.Add("T944_Datum")
                    ColSort.Add("T944_LfdNr")
                Case "T945P"
                    ColSort.Add("T945_FirmaNr")
                    ColSort.Add("T945_PersNr")
                    ColSort.Add("T945_LAKonto")
                    ColSort.Add("T945_Datum")
                    ColSort.Add("T945_Lohnart")
                Case "T946P"
                    ColSort.Add("T946_FirmaNr")
                    ColSort.Add("T946_PersNr")
                    ColSort.Add("T946_Datum")
                    ColSort.Add("T946_Ulart")
                Case "T947P"
                    ColSort.Add("T947_FirmaNr")
                    ColSort.Add("T947_Nr")
                Case "T948P"
                    ColSort.Add("T948_FirmaNr")
                    ColSort.Add("T948_Nr")
                Case "T949P"
                    ColSort.Add("T949_FirmaNr")
                    ColSort.Add("T949_PersNr")
                    ColSort.Add("T949_Periode")
                ' Column positions differ per code: T949P puts _PersNr before _Periode, while
                ' T950P and T951P put _DatumTS before _PersNr. Callers must not read a given
                ' meaning from a fixed index across codes.
                Case "T950P"
                    ColSort.Add("T950_FirmaNr")
                    ColSort.Add("T950_DatumTS")
                    ColSort.Add("T950_PersNr")
                    ColSort.Add("T950_Satzart")
                Case "T951P"
                    ColSort.Add("T951_FirmaNr")
                    ColSort.Add("T951_DatumTS")
                    ColSort.Add("T951_PersNr")
                Case "T952P"
                    ColSort.Add("T952_FirmaNr")
                    ColSort.Add("T952_KalID")
                    ColSort.Add("T952_PerioID")
                    ColSort.Add("T952_PersNR")
                    ColSort.Add("T952_Zeitart")
                Case "T953P"
                    ColSort.Add("T953_FirmaNr")
                    ColSort.Add("T953_NR")
                Case "T954P"
                    ColSort.Add("T954_FirmaNr")
                    ColSort.Add("T954_NR")
                Case "T957P"
                    ColSort.Add("T957_FirmaNr")
                    ColSort.Add("T957_Nr")
                    ColSort.Add("T957_Datum")
                Case "T966P"
                    ColSort.Add("T966_FirmaNr")
                    ColSort.Add("T966_NR")
                Case "T967P"
                    ColSort.Add("T967_FirmaNr")
                    ColSort.Add("T967_NR")
                Case "T986P"
                    ColSort.Add("T986_FirmaNr")
                    ColSort.Add("T986_PersNr")
                    ColSort.Add("T986_Jahr")
                Case "T990P"
                    ColSort.Add("T990_FirmaNr")
                    ColSort.Add("T990_Nr")
                Case "T991P"
                    ColSort.Add("T991_FirmaNr")
                    ColSort.Add("T991_PersNr")
                    ColSort.Add("T991_ZM")
                ' The TA codes are four characters long, so the prefix and the full code coincide.
                ' "TA01" is both the key passed to GetPrimaryKey and the key matched here, while
                ' "TA01P" reaches GetPrimaryKey as "TA01" but matches no branch.
                Case "TA01"
                    ColSort.Add("TA01_FirmaNr")
                    ColSort.Add("TA01_KD_AufNR")
                Case "TA05"
                    ColSort.Add("TA05_FirmaNr")
                    ColSort.Add("TA05_FA_NR")
                Case "TA06"
                    ColSort.Add("TA06_FirmaNr")
                    ColSort.Add("TA06_FA_NR")
                    ColSort.Add("TA06_FA_AGNr")
                    ColSort.Add("TA06_FA_Sort")
                Case "TA07"
                    ColSort.Add("TA07_FirmaNr")
                    ColSort.Add("TA07_BelegNr")
                Case "TA20"
                    ColSort.Add("TA20_FirmaNr")
                    ColSort.Add("TA20_NR")
                Case "TA21"
                    ColSort.Add("TA21_FirmaNr")
                    ColSort.Add("TA21_NR")
                Case "TA22"
                    ColSort.Add("TA22_FirmaNr")
                    ColSort.Add("TA22_NR")
                Case "TA25"
                    ColSort.Add("TA25_FirmaNr")
                    ColSort.Add("TA25_AuArt")
                    ColSort.Add("TA25_EntlForm")
                Case "TA27"
                    ColSort.Add("TA27_FirmaNr")
                    ColSort.Add("TA27_Nr")
                ' TA40 has the longest list in the table. On the fallback path Count is 6, with
                ' ColSort(6) = "TA40_Typ".
                Case "TA40"
                    ColSort.Add("TA40_FirmaNr")
                    ColSort.Add("TA40_Datum")
                    ColSort.Add("TA40_Schicht")
                    ColSort.Add("TA40_ArbMasch")
                    ColSort.Add("TA40_Nr")
                    ColSort.Add("TA40_Typ")
                Case "TA50"
                    ColSort.Add("TA50_FirmaNr")
                    ColSort.Add("TA50_DatumTS")
                    ColSort.Add("TA50_BelegNr")
                Case "TA51"
                    ColSort.Add("TA51_FirmaNr")
                    ColSort.Add("TA51_DatumTS")
                    ColSort.Add("TA51_BelegNr")
                Case "TA52"
                    ColSort.Add("TA52_FirmaNr")
                    ColSort.Add("TA52_Datum")
                    ColSort.Add("TA52_PersNr")
                Case "TA60"
                    ColSort.Add("TA60_FirmaNr")
                    ColSort.Add("TA60_Kst")
                    ColSort.Add("TA60_PersNr")
                    ColSort.Add("TA60_Datum")
                    ColSort.Add("TA60_EFG")
                Case "TA61"
                    ColSort.Add("TA61_FirmaNr")
                    ColSort.Add("TA61_Kst")
                    ColSort.Add("TA61_PersNr")
                    ColSort.Add("TA61_Datum")
                Case "TA62"
                    ColSort.Add("TA62_FirmaNr")
                    ColSort.Add("TA62_Gruppe")
                    ColSort.Add("TA62_Datum")
                Case "TA63"
                    ColSort.Add("TA63_FirmaNr")
                    ColSort.Add("TA63_Kst")
                    ColSort.Add("TA63_Datum")
                Case "TA64"
                    ColSort.Add("TA64_FirmaNr")
                    ColSort.Add("TA64_Gruppe")
                    ColSort.Add("TA64_Datum")
                Case "TA65"
                    ColSort.Add("TA65_FirmaNr")
                    ColSort.Add("TA65_Nr")
                Case "TA66"
                    ColSort.Add("TA66_FirmaNr")
                    ColSort.Add("TA66_Kst")
                    ColSort.Add("TA66_GueltigAb")
                    ColSort.Add("TA66_Lfdnr")
                Case "TA70"
                    ColSort.Add("TA70_FirmaNr")
                    ColSort.Add("TA70_Periode")
                    ColSort.Add("TA70_PersNr")
                    ColSort.Add("TA70_Kst")
                Case "TA80"
                    ColSort.Add("TA80_FirmaNr")
                    ColSort.Add("TA80_NR")
                ' U901P keeps the five-character form, unlike U910 and U952 below. The exact
                ' spelling a caller passes therefore has to follow each code's own branch.
                Case "U901P"
                    ColSort.Add("U901_FirmaNr")
                    ColSort.Add("U901_NR")
                Case "U910"
                    ColSort.Add("U910_FirmaNr")
                    ColSort.Add("U910_NR")
                Case "U952"
                    ColSort.Add("U952_FirmaNr")
                    ColSort.Add("U952_Datum")
                    ColSort.Add("U952_PersNr")
            End Select
            ' Reached for matched and unmatched codes alike. For an unmatched code this is the
            ' empty Collection created above, never Nothing.
            Return ColSort
        End If
    End Function

End Class
