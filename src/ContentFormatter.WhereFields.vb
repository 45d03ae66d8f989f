' Gives the list of column names that identify one record of a table, picked by a short table code
' such as "T940". GetWhereFields first asks GetPrimaryKey with the caller's code and AI flag, and
' returns that answer unchanged when it holds at least one entry. Otherwise it builds a new
' Collection from a fixed table keyed on the upper-cased code and returns it. The fallback table
' ignores AWithAI, and a code it does not list yields an empty Collection, never Nothing. The
' entries come back in the order they were added, which is the order callers see when they
' iterate.
Partial Public Class ContentFormatter

    Public Shared Function GetWhereFields(AWhereType As String, AWithAI As Boolean) As Collection

        ' Starts as Nothing only as a placeholder. It is overwritten at once by the GetPrimaryKey
        ' result, and later by a fresh Collection if that result is unusable.
        Dim coll As Collection = Nothing
        ' Used only to choose the Select Case branch. GetPrimaryKey gets the caller's original
        ' spelling of the code, not this upper-cased copy.
        Dim whereTypeUpper As String

        'Suche im colle PrimaryKey, wieviele Felder gehören zum PrimaryKey
        'Dann aufsplitten auf mehrere Einträge
        whereTypeUpper = AWhereType.ToUpper()

        ' AWithAI matters only here. The hard-coded fallback below gives the same fields for a
        ' code whether the flag is True or False. A Nothing AWhereType has already thrown on
        ' ToUpper before this call is reached.
        coll = GetPrimaryKey(AWhereType, AWithAI)
        ' The test is nested so that Count is never read on a Nothing result.
        If coll IsNot Nothing Then
            If coll.Count > 0 Then
                ' A non-empty result replaces the fallback entirely, even when the code also
                ' appears in the table below. Nothing from the two sources is merged.
                Return coll
            End If

        End If

        ' A new instance is created rather than reusing an empty collection from GetPrimaryKey.
        ' The caller therefore always receives an object it can read safely, and this function
        ' never adds into a collection that GetPrimaryKey may hand out elsewhere.
        coll = New Collection

        ' Upper-casing makes the lookup independent of how the caller spelled the code. For
        ' example, "t940" becomes "T940" and gets T940_FirmaNr, T940_KalID and T940_Datum.
        Select Case whereTypeUpper
            ' Each branch appends plain strings with no key, so the Collection is 1-based and item
            ' 1 is the first name added. Here "C952" gives Count 4, with C952_FirmaNr at index 1
            ' and C952_LfdNr at index 4.
            Case "C952"
                coll.Add("C952_FirmaNr")
                coll.Add("C952_Periode")
                coll.Add("C952_PersNr")
                coll.Add("C952_LfdNr")
            Case "G905"
                coll.Add("G905_FirmaNr")
                coll.Add("G905_Nr")
                coll.Add("G905_Lfdnr")
            Case "P030"
                coll.Add("P030_FirmaNr")
                coll.Add("P030_Name")
                coll.Add("P030_Anwendung")
                coll.Add("P030_TableView")
            ' Not every table starts with a FirmaNr column. For example, "S901" yields only
            ' S901_Master and S901_lfnr, Count 2, so callers must not assume the first entry is
            ' FirmaNr.
            Case "S901"
                coll.Add("S901_Master")
                coll.Add("S901_lfnr")
            Case "S902"
                coll.Add("S902_BenGruppe")
                coll.Add("S902_Program")
            Case "S903"
                coll.Add("S903_ID")
                coll.Add("S903_Sprachkn")
            ' A single-field key: the result has Count 1, holding only S906_NR.
            Case "S906"
                coll.Add("S906_NR")
            Case "S910"
                coll.Add("S910_NR")
            Case "S932"
                coll.Add("S932_LandId")
                coll.Add("S932_BundId")
            Case "S933"
                coll.Add("S933_Id")
            Case "S935"
                coll.Add("S935_FirmaNr")
                coll.Add("S935_Nr")
            Case "S990"
                coll.Add("S990_HelpNr")
                coll.Add("S990_Sprachkz")
            Case "S991"
                coll.Add("S991_TabId")
                coll.Add("S991_Kennzeichen")
            Case "S992"
                coll.Add("S992_FirmaNr")
                coll.Add("S992_Nr")
            Case "S993"
                coll.Add("S993_FirmaNr")
                coll.Add("S993_Nr")
                coll.Add("S993_Terminal")
            Case "S994"
                coll.Add("S994_FirmaNr")
                coll.Add("S994_BenId")
                coll.Add("S994_Kst")
            ' The blank line after the S995 entries does not end the branch. The branch runs until
            ' the next Case, giving four fields.
            Case "S995"
                coll.Add("S995_FirmaNr")
                coll.Add("S995_BenId")
                coll.Add("S995_Client")
                coll.Add("S995_Datum")

            Case "S996"
                coll.Add("S996_FirmaNr")
                coll.Add("S996_Nr")
            Case "S997"
                coll.Add("S997_Ben")
                coll.Add("S997_Anwendung")
                coll.Add("S997_TableView")
                coll.Add("S997_Typ")
            Case "S998"
                coll.Add("S998_FirmaNr")
                coll.Add("S998_Nr")
            Case "S999"
                coll.Add("S999_FirmaNr")
                coll.Add("S999_BenID")
            Case "SA00"
                coll.Add("SA00_Nr")
            Case "SA01"
                coll.Add("SA01_Nr")
            Case "T065"
                coll.Add("T065_FirmaNr")
                coll.Add("T065_ID")
            ' The names are added exactly as written, including their letter casing. Any caller
            ' that compares them with column names from another source must allow for that casing.
            Case "T900"
                coll.Add("T900_FirmaNr")
                coll.Add("T900_FieldName")
            Case "T901"
                coll.Add("T901_Nr")
            Case "T902"
                coll.Add("T902_FirmaNr")
                coll.Add("T902_Nr")
            Case "T903"
                coll.Add("T903_FirmaNr")
                coll.Add("T903_Nr")
            Case "T904"
                coll.Add("T904_FirmaNr")
                coll.Add("T904_Nr")
            Case "T905"
                coll.Add("T905_FirmaNr")
                coll.Add("T905_Nr")
            Case "T910"
                coll.Add("T910_FirmaNr")
                coll.Add("T910_Nr")
            Case "T911"
                coll.Add("T911_FirmaNr")
                coll.Add("T911_Nr")
            Case "T913"
                coll.Add("T913_FirmaNr")
                coll.Add("T913_Nr")
            Case "T914"
                coll.Add("T914_FirmaNr")
                coll.Add("T914_Nr")
            Case "T915"
                coll.Add("T915_FirmaNr")
                coll.Add("T915_Zeitart")
                coll.Add("T915_Arg")
            Case "T916"
                coll.Add("T916_FirmaNr")
                coll.Add("T916_Nr")
            Case "T917"
                coll.Add("T917_FirmaNr")
                coll.Add("T917_Nr")
                coll.Add("T917_GueltigAb")
            Case "T918"
                coll.Add("T918_FirmaNr")
                coll.Add("T918_Nr")
                coll.Add("T918_GueltigAb")
                coll.Add("T918_LfdNr")
            ' This is one of the larger keys at five fields. Their order, from FirmaNr to Time, is
            ' the order a caller will see when it walks the result.
            Case "T919"
                coll.Add("T919_FirmaNr")
                coll.Add("T919_SFolge")
                coll.Add("T919_Satzart")
                coll.Add("T919_SatzartNext")
                coll.Add("T919_Time")
            Case "T920"
                coll.Add("T920_FirmaNr")
                coll.Add("T920_Nr")
                coll.Add("T920_GueltigAb")
            Case "T921"
                coll.Add("T921_FirmaNr")
                coll.Add("T921_Nr")
                coll.Add("T921_TagesGruppe")
                coll.Add("T921_GueltigAb")
                coll.Add("T921_Schicht")
            Case "T922"
                coll.Add("T922_FirmaNr")
                coll.Add("T922_Nr")
            Case "T923"
                coll.Add("T923_FirmaNr")
                coll.Add("T923_Nr")
            Case "T924"
                coll.Add("T924_FirmaNr")
                coll.Add("T924_RundGrp")
                coll.Add("T924_Snaechste")
                coll.Add("T924_Sakt")
                coll.Add("T924_Sfolge")
            Case "T925"
                coll.Add("T925_FirmaNr")
                coll.Add("T925_Nr")
            Case "T926"
                coll.Add("T926_FirmaNr")
                coll.Add("T926_Nr")
            Case "T927"
                coll.Add("T927_FirmaNr")
                coll.Add("T927_Nr")
                coll.Add("T927_LAZusch")
                coll.Add("T927_Kst")
                coll.Add("T927_LfNr")
            Case "T928"
                coll.Add("T928_FirmaNr")
                coll.Add("T928_PersNr")
                coll.Add("T928_Kst")
                coll.Add("T928_Zeitart")
            ' The codes are not consecutive. T929, for instance, has no branch and so falls
            ' through to an empty result unless GetPrimaryKey already answered for it.
            Case "T930"
                coll.Add("T930_FirmaNr")
                coll.Add("T930_GRNr")
            Case "T931"
                coll.Add("T931_FirmaNr")
                coll.Add("T931_GRNR")
                coll.Add("T931_AbDat")
                coll.Add("T931_GRNRAbh")
            Case "T939"
                coll.Add("T939_FirmaNr")
                coll.Add("T939_Datum")
                coll.Add("T939_PersNr")
            Case "T940"
                coll.Add("T940_FirmaNr")
                coll.Add("T940_KalID")
                coll.Add("T940_Datum")
            Case "T941"
                coll.Add("T941_FirmaNr")
                coll.Add("T941_Nr")
            Case "T942"
                coll.Add("T942_FirmaNr")
                coll.Add("T942_Nr")
                coll.Add("T942_Datum")
            Case "T943"
                coll.Add("T943_FirmaNr")
                coll.Add("T943_Nr")
            Case "T944"
                coll.Add("T944_FirmaNr")
                coll.Add("T944_Nr")
                coll.Add("T944_Datum")
                coll.Add("T944_LfdNr")
            Case "T945"
                coll.Add("T945_FirmaNr")
                coll.Add("T945_PersNr")
                coll.Add("T945_LAKonto")
                coll.Add("T945_Datum")
                coll.Add("T945_Lohnart")
            Case "T946"
                coll.Add("T946_FirmaNr")
                coll.Add("T946_PersNr")
                coll.Add("T946_Datum")
                coll.Add("T946_Ulart")
                coll.Add("T946_Kategorie")
            Case "T947"
                coll.Add("T947_FirmaNr")
                coll.Add("T947_Nr")
            Case "T948"
                coll.Add("T948_FirmaNr")
                coll.Add("T948_Nr")
            Case "T949"
                coll.Add("T949_FirmaNr")
                coll.Add("T949_PersNr")
                coll.Add("T949_Periode")
            Case "T950"
                coll.Add("T950_FirmaNr")
                coll.Add("T950_DatumTS")
                coll.Add("T950_PersNr")
                coll.Add("T950_Satzart")
            Case "T951"
                coll.Add("T951_FirmaNr")
                coll.Add("T951_DatumTS")
                coll.Add("T951_PersNr")
            ' T952_PersNR is spelled with its own casing here, unlike the PersNr used in most
            ' other branches. The string is passed on exactly as written.
            Case "T952"
                coll.Add("T952_FirmaNr")
                coll.Add("T952_KalID")
                coll.Add("T952_PerioID")
                coll.Add("T952_PersNR")
                coll.Add("T952_Zeitart")
            Case "T953"
                coll.Add("T953_FirmaNr")
                coll.Add("T953_Nr")
            Case "T954"
                coll.Add("T954_FirmaNr")
                coll.Add("T954_Nr")
            Case "T957"
                coll.Add("T957_FirmaNr")
                coll.Add("T957_Nr")
                coll.Add("T957_Datum")
            Case "T966"
                coll.Add("T966_FirmaNr")
                coll.Add("T966_Nr")
            Case "T967"
                coll.Add("T967_FirmaNr")
                coll.Add("T967_Nr")
            Case "T986"
                coll.Add("T986_FirmaNr")
                coll.Add("T986_PersNr")
                coll.Add("T986_Jahr")
            Case "T990"
                coll.Add("T990_FirmaNr")
                coll.Add("T990_Nr")
            Case "T991"
                coll.Add("T991_FirmaNr")
                coll.Add("T991_PersNr")
                coll.Add("T991_ZM")
            Case "TA01"
                coll.Add("TA01_FirmaNr")
                coll.Add("TA01_KD_AufNR")
            Case "TA05"
                coll.Add("TA05_FirmaNr")
                coll.Add("TA05_FA_NR")
            Case "TA06"
                coll.Add("TA06_FirmaNr")
                coll.Add("TA06_FA_NR")
                coll.Add("TA06_FA_AGNr")
                coll.Add("TA06_FA_Sort")
            Case "TA07"
                coll.Add("TA07_FirmaNr")
                coll.Add("TA07_BelegNr")
            Case "TA20"
                coll.Add("TA20_FirmaNr")
                coll.Add("TA20_NR")
            Case "TA21"
                coll.Add("TA21_FirmaNr")
                coll.Add("TA21_NR")
            Case "TA22"
                coll.Add("TA22_FirmaNr")
                coll.Add("TA22_NR")
            Case "TA25"
                coll.Add("TA25_FirmaNr")
                coll.Add("TA25_AuArt")
                coll.Add("TA25_EntlForm")
            Case "TA27"
                coll.Add("TA27_FirmaNr")
                coll.Add("TA27_Nr")
            ' TA40 is the only code in this table with six key fields. A caller that builds one
            ' condition per entry gets six terms here.
            Case "TA40"
                coll.Add("TA40_FirmaNr")
                coll.Add("TA40_Datum")
                coll.Add("TA40_Schicht")
                coll.Add("TA40_ArbMasch")
                coll.Add("TA40_Nr")
                coll.Add("TA40_Typ")
            ' Several keys use a timestamp column in place of a plain date. For example, TA50
            ' gives FirmaNr, DatumTS and BelegNr, Count 3.
            Case "TA50"
                coll.Add("TA50_FirmaNr")
                coll.Add("TA50_DatumTS")
                coll.Add("TA50_BelegNr")
            Case "TA51"
                coll.Add("TA51_FirmaNr")
                coll.Add("TA51_AnfangTS")
                coll.Add("TA51_PersNr")
                coll.Add("TA51_BelegNr")
            Case "TA52"
                coll.Add("TA52_FirmaNr")
                coll.Add("TA52_Datum")
                coll.Add("TA52_PersNr")
            Case "TA60"
                coll.Add("TA60_FirmaNr")
                coll.Add("TA60_Kst")
                coll.Add("TA60_PersNr")
                coll.Add("TA60_Datum")
                coll.Add("TA60_EFG")
            Case "TA61"
                coll.Add("TA61_FirmaNr")
                coll.Add("TA61_Kst")
                coll.Add("TA61_PersNr")
                coll.Add("TA61_Datum")
            Case "TA62"
                coll.Add("TA62_FirmaNr")
                coll.Add("TA62_Gruppe")
                coll.Add("TA62_Datum")
            Case "TA63"
                coll.Add("TA63_FirmaNr")
                coll.Add("TA63_Kst")
                coll.Add("TA63_Datum")
            Case "TA64"
                coll.Add("TA64_FirmaNr")
                coll.Add("TA64_Gruppe")
                coll.Add("TA64_Datum")
            Case "TA65"
                coll.Add("TA65_FirmaNr")
                coll.Add("TA65_Nr")
            Case "TA66"
                coll.Add("TA66_FirmaNr")
                coll.Add("TA66_Kst")
                coll.Add("TA66_GueltigAb")
                coll.Add("TA66_Lfdnr")
            Case "TA70"
                coll.Add("TA70_FirmaNr")
                coll.Add("TA70_Periode")
                coll.Add("TA70_PersNr")
                coll.Add("TA70_Kst")
            Case "TA80"
                coll.Add("TA80_FirmaNr")
                coll.Add("TA80_NR")
            Case "U901"
                coll.Add("U901_FirmaNr")
                coll.Add("U901_Nr")
            Case "U910"
                coll.Add("U910_FirmaNr")
                coll.Add("U910_Nr")
            ' This is the last listed code. There is no Case Else, so any code not matched above
            ' leaves the collection empty.
            Case "U952"
                coll.Add("U952_FirmaNr")
                coll.Add("U952_Datum")
                coll.Add("U952_PersNr")
        End Select

        ' The result is never Nothing. Its Count is 0 exactly when GetPrimaryKey returned Nothing
        ' or an empty collection and the code is not in the table, so a caller can test Count to
        ' tell that case apart.
        Return coll

    End Function

End Class
