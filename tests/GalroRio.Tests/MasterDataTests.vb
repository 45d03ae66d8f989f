' Master data and configuration lookups: texts, people, print settings, groups, holidays, time
' models, time types, wage types, calendars, periods, order masters, help texts, leave accounts.
' Rows of company '01', persons 3000-3999, other ids starting with 'C'.
Imports System.Xml
Imports TR = GalroRio.TimeRecordData

''' <summary>
''' Every test first deletes the rows it is about to create, by the 'C' prefix or the 3000-3999
''' number range, and then inserts them. Tests therefore do not depend on leftovers from earlier
''' runs. They do share the database and the static caches in SystemConfig and SysVar, so any test
''' that changes one of those resets it before it ends.
''' </summary>
Public Class MasterDataTests
    Public Sub New()
        ' xUnit builds a new instance of the class for every Fact, so TestLib.Start runs once
        ' before each test, not once for the whole class.
        TestLib.Start()
    End Sub

    ''' <summary>
    ''' The format is fixed and the culture is invariant, so D("03.04.2026") is always 3 April and
    ''' never 4 March, whatever the machine's culture. Any other layout makes ParseExact throw.
    ''' </summary>
    Private Shared ReadOnly D As Func(Of String, Date) = Function(s) Date.ParseExact(s, "dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture)

    ' Sets a global parameter of company '01' and gives back its old value (Nothing if there was none).
    Private Shared Function SetGlobal(ByVal AName As String, ByVal AValue As String) As Object
        ' The old value is read before any change so the caller can put it back later. Without a
        ' matching row, the scalar result carries no value.
        Dim old As Object = Scalar("select T900_Value from T900_GlobalParam where T900_FirmaNr = '01' and T900_FieldName = '" & AName & "'")
        ' Passing Nothing removes the parameter entirely instead of storing an empty value. Code
        ' that reads the parameter then sees "no parameter", which is a different case from an
        ' empty string.
        If AValue Is Nothing Then
            Exec("delete from T900_GlobalParam where T900_FirmaNr = '01' and T900_FieldName = '" & AName & "'")
        Else
            ' This is an upsert. It depends on a unique key over (T900_FirmaNr, T900_FieldName),
            ' so calling it twice with the same name overwrites the value instead of adding a
            ' second row.
            Exec("insert into T900_GlobalParam (T900_FirmaNr, T900_FieldName, T900_Value) values ('01', '" & AName & "', '" & AValue & "') " &
                 "on conflict (T900_FirmaNr, T900_FieldName) do update set T900_Value = excluded.T900_Value")
        End If
        Return old
    End Function

    Private Shared Sub RestoreGlobal(ByVal AName As String, ByVal AOld As Object)
        ' Both Nothing and DBNull count as "there was no row". In that case SetGlobal deletes the
        ' parameter again, so the table ends up exactly as it was before the test.
        SetGlobal(AName, If(AOld Is Nothing OrElse AOld Is DBNull.Value, Nothing, CStr(AOld)))
    End Sub

    ' -- 1. Generic reads
    <Fact>
    Public Sub GenericReadsReturnRowsAndSubstituteCallerVariables()
        ' Clearing 3000-3009 first guarantees that person 3009 does not exist, which the negative
        ' read further down relies on.
        Exec("delete from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr between 3000 and 3009")
        Exec("insert into T910_Personalliste (T910_FirmaNr, T910_Nr, T910_Name, T910_Vorname) values ('01', 3001, 'Crane', 'Cleo')")
        Dim ds As DataSet = Nothing
        Dim da As Object = Nothing
        ' GetSqlRef fills ds with a table named after its first argument and returns True when the
        ' query finds rows.
        Assert.True(TR.GetSqlRef("T910", "select * from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 3001", ds, da, Nothing))
        Assert.Equal("Crane", ds.Tables("T910").Rows(0)("T910_Name"))
        ' When nothing is found it returns False and also sets the DataSet to Nothing. Callers
        ' must check the result before they touch ds.
        Assert.False(TR.GetSqlRef("T910", "select * from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 3009", ds, da, Nothing))
        Assert.Null(ds)

        ' The "#CPERS#" placeholder is stored under the value 3001. Once the collection is in the
        ' global GCL_Vars list, GetReferenz puts 3001 in place of the placeholder in the SQL text.
        Dim vars As New CollectionVars("CTest")
        vars.Put(3001, "#CPERS#")
        SystemConfig.GCL_Vars.Add(vars)
        Try
            ' The columns of the found row are joined with a single space in select order, so
            ' first name then surname gives "Cleo Crane".
            Assert.Equal("Cleo Crane", TR.GetReferenz("select T910_Vorname, T910_Name from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = #CPERS#"))
            ' A query with no rows and a query against a table that does not exist both give an
            ' empty string, not an exception.
            Assert.Equal("", TR.GetReferenz("select T910_Name from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 3009"))
            Assert.Equal("", TR.GetReferenz("select x from C_NoTable"))
        Finally
            ' This removes the entry at position Count, which is the one Add just appended. It has
            ' to stay in Finally, or the placeholder would remain visible to every later test.
            SystemConfig.GCL_Vars.Remove(SystemConfig.GCL_Vars.Count)
        End Try
    End Sub

    ' -- 2. Screen texts and aliases
    Private Shared Sub TextRows()
        ' Both the base texts and the customer overrides of language C1 are rebuilt. Only CKText
        ' gets a customer text ('Kunde'), so it is the one id where the override can be seen.
        Exec("delete from S903_Sprache where S903_Sprachkn = 'C1'")
        Exec("delete from S903_Sprache_k where S903_Sprachkn = 'C1'")
        Exec("insert into S903_Sprache (S903_ID, S903_Sprachkn, S903_Text, S903_TextTyp, S903_Aenderung) values " &
             "('CName', 'C1', 'Name', 'R', '01.02.2026'), ('CCity', 'C1', 'Stadt', 'R', '01.03.2026'), ('CKText', 'C1', 'Standard', 'R', '01.01.2026')")
        Exec("insert into S903_Sprache_k (S903_ID, S903_Sprachkn, S903_TextTyp, S903_Text) values ('CKText', 'C1', 'R', 'Kunde')")
        ' Dropping both caches sends the next GetText/GetTextNew call to the database, so each
        ' test starts from the rows inserted above.
        SystemConfig.CLV_SysSprache = Nothing
        SystemConfig.SecondaryDataTable = Nothing
    End Sub

    ' A resource source that holds no text for any id.
    Public Class NoTexts
        ''' <summary>
        ''' Returning Nothing for every id makes GetText treat this source as a miss and carry on to
        ''' the next source.
        ''' </summary>
        Public Function GetString(ByVal AId As String) As String
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub TextsLoadAndAreLookedUpInTheirOrder()
        TextRows()
        ' Database path (no texts loaded, no XML), with the customer's wording.
        Assert.Equal("Name", TR.GetText("C1", "R", "CName"))
        ' The customer row in S903_Sprache_k wins over the base text 'Standard'.
        Assert.Equal("Kunde", TR.GetText("C1", "R", "CKText"))
        ' The sixth argument is an alias. The id CMissing has no row, but the alias CName does, so
        ' its text 'Name' is returned.
        Assert.Equal("Name", TR.GetText("C1", "R", "CMissing", Nothing, Nothing, "CName"))
        ' When neither a text nor an alias is found, the id itself comes back, so a screen never
        ' shows an empty label.
        Assert.Equal("CMissing", TR.GetText("C1", "R", "CMissing"))
        ' A resource source without the id goes on to the database.
        Assert.Equal("Name", TR.GetText("C1", "R", "CName", Nothing, New NoTexts()))
        ' XML path: K_Text wins over S903_Text; no match gives the id.
        Dim x As New XmlDocument()
        ' The XML mirrors an S903_Sprache row and adds a K_Text element, which plays the role of
        ' the customer column.
        x.LoadXml("<NewDataSet><S903_Sprache><S903_TextTyp>R</S903_TextTyp><S903_ID>CXml</S903_ID><S903_SprachKn>C1</S903_SprachKn>" &
                  "<S903_Text>a</S903_Text><K_Text>b</K_Text></S903_Sprache></NewDataSet>")
        ' K_Text 'b' is chosen over S903_Text 'a'.
        Assert.Equal("b", TR.GetText("C1", "R", "CXml", x))
        ' Once an XML document is passed, only the XML is searched. CName exists in the database
        ' but not in the XML, so the id comes back.
        Assert.Equal("CName", TR.GetText("C1", "R", "CName", x))
        ' Loaded texts come first, by alias then id.
        TR.S903_LoadTexts("C1")
        ' Loading fills CLV_SysSprache with the customer wording, so CKText is cached as 'Kunde'
        ' and not as 'Standard'.
        Assert.Equal("Kunde", SystemConfig.CLV_SysSprache.GetValue("CKText"))
        ' The database is changed after loading. The next lookup shows whether the cache or the
        ' database is used.
        Exec("update S903_Sprache set S903_Text = 'Neu' where S903_ID = 'CName' and S903_Sprachkn = 'C1'")
        ' The cache is used: the lookup still returns 'Name' and not the new 'Neu'.
        Assert.Equal("Name", TR.GetText("C1", "R", "CName"))
        ' In the loaded cache the alias is looked up before the id. CCity therefore gives 'Stadt'
        ' even though CName has its own text. GetTextNew behaves differently here.
        Assert.Equal("Stadt", TR.GetText("C1", "R", "CName", Nothing, Nothing, "CCity"))
        ' The field name is shown once.
        SystemConfig.CLV_SysSprache = Nothing
        ' With the cache dropped, the lookups below read the database again, which now holds
        ' 'Neu'.
        SysVar.G_SHOWFIELDNAME = True
        Try
            ' G_SHOWFIELDNAME appends " | " and the id once to the text.
            Assert.Equal("Neu | CName", TR.GetText("C1", "R", "CName"))
            ' When no text exists, the id serves as the text and is then appended again: "CMissing
            ' | CMissing".
            Assert.Equal("CMissing | CMissing", TR.GetText("C1", "R", "CMissing"))
        Finally
            ' G_SHOWFIELDNAME is a process-wide flag, so it is reset in Finally to keep other
            ' tests from getting suffixed texts.
            SysVar.G_SHOWFIELDNAME = False
        End Try
    End Sub

    <Fact>
    Public Sub GetTextNewReadsTheCachedLanguageByTypeAndId()
        ' TextRows leaves SecondaryDataTable empty, so the first GetTextNew call below fills it
        ' from the database.
        TextRows()
        ' Base text and customer override are read the same way as in GetText.
        Assert.Equal("Name", TR.GetTextNew("C1", "R", "CName"))
        Assert.Equal("Kunde", TR.GetTextNew("C1", "R", "CKText"))
        ' An alias hit counts only for a row of the same id.
        Assert.Equal("Name", TR.GetTextNew("C1", "R", "CName", Nothing, Nothing, "CCity"))
        ' The cache holds: a changed text is not seen, an unknown type falls to the database.
        Exec("update S903_Sprache set S903_Text = 'Neu' where S903_ID = 'CName' and S903_Sprachkn = 'C1'")
        ' The database now holds 'Neu', but GetTextNew answers 'Name' from the cache filled by the
        ' first call.
        Assert.Equal("Name", TR.GetTextNew("C1", "R", "CName"))
        ' Type X has no entry in the cache. The lookup goes to the database, finds no row of type
        ' X either, and returns the id.
        Assert.Equal("CName", TR.GetTextNew("C1", "X", "CName"))
        ' A resource source that has no text does not change this. The id still comes back after
        ' the database miss.
        Assert.Equal("CName", TR.GetTextNew("C1", "X", "CName", Nothing, New NoTexts()))
        ' A text added after loading comes from the database, its field name shown once.
        Exec("insert into S903_Sprache (S903_ID, S903_Sprachkn, S903_Text, S903_TextTyp) values ('CLate', 'C1', 'Spaet', 'R')")
        SysVar.G_SHOWFIELDNAME = True
        Try
            ' CLate was inserted after the cache was filled, so it is read from the database and
            ' gets the field-name suffix.
            Assert.Equal("Spaet | CLate", TR.GetTextNew("C1", "R", "CLate"))
            ' A cached hit also gets the suffix, and its text is still the old 'Name'.
            Assert.Equal("Name | CName", TR.GetTextNew("C1", "R", "CName"))
        Finally
            SysVar.G_SHOWFIELDNAME = False
        End Try
        ' Clearing SecondaryDataTable forces a reload, so the next call finally sees 'Neu'.
        SystemConfig.SecondaryDataTable = Nothing
        Assert.Equal("Neu", TR.GetTextNew("C1", "R", "CName"))
        ' The cache is cleared again so the reloaded texts of language C1 do not leak into other
        ' tests.
        SystemConfig.SecondaryDataTable = Nothing
    End Sub

    <Fact>
    Public Sub S903InsertAddsAndUpdatesAnExistingText()
        TextRows()
        ' A new id is inserted and True is returned. The user column is filled by S903Insert
        ' itself; in this setup the value is 'demo'.
        Assert.True(TR.S903Insert(D("05.05.2026"), "CNew", "C1", "Erst", "R", True, Nothing))
        Assert.Equal("Erst", Scalar("select S903_Text from S903_Sprache where S903_ID = 'CNew' and S903_Sprachkn = 'C1'"))
        Assert.Equal("demo", Scalar("select S903_User from S903_Sprache where S903_ID = 'CNew' and S903_Sprachkn = 'C1'"))
        ' An existing text with no update allowed is not saved.
        Assert.False(TR.S903Insert(D("06.05.2026"), "CNew", "C1", "Nicht", "R", False, Nothing))
        Assert.Equal("Erst", Scalar("select S903_Text from S903_Sprache where S903_ID = 'CNew' and S903_Sprachkn = 'C1'"))
        ' With the flag True, the same id is overwritten and the call returns True.
        Assert.True(TR.S903Insert(D("07.05.2026"), "CNew", "C1", "Zweit", "R", True, Nothing))
        Assert.Equal("Zweit", Scalar("select S903_Text from S903_Sprache where S903_ID = 'CNew' and S903_Sprachkn = 'C1'"))
    End Sub

    <Fact>
    Public Sub ColumnAliasesAreFoundIgnoringCase()
        ' Both ids start with 'C', so the 'C%' delete removes exactly the test aliases.
        Exec("delete from S983_AliasText where S983_Nr like 'C%'")
        ' The doubled quote stores the column name C_It's with a real apostrophe. This checks that
        ' S983_GetAlias can look up a value that contains a quote.
        Exec("insert into S983_AliasText (S983_Nr, S983_Column) values ('CA1', 'T910_Name'), ('CA2', 'C_It''s')")
        ' PrimaryDataTable is cleared before the lookups and again at the end, so the aliases are
        ' read from the rows just inserted and no stale cache survives the test.
        SystemConfig.PrimaryDataTable = Nothing
        ' The lowercase "t910_name" still finds CA1, so the match ignores case. An unknown column
        ' gives an empty string.
        Assert.Equal(("CA1", "CA2", ""), (TR.S983_GetAlias("t910_name"), TR.S983_GetAlias("C_It's"), TR.S983_GetAlias("C_None")))
        ' The older lookup is checked only with the exact spelling and the unknown case.
        Assert.Equal(("CA1", ""), (TR.S983_GetAliasOld("T910_Name"), TR.S983_GetAliasOld("C_None")))
        SystemConfig.PrimaryDataTable = Nothing
    End Sub

    ' -- 3. Exports of tables changed since a date
    <Fact>
    Public Sub ExportsGiveTheTableOnlyWhenChangedSinceTheDate()
        TextRows()
        Exec("delete from S997_Config where S997_Ben like 'C%'")
        ' The change date of 01.06.2099 lies between the two cut-off dates used below. Rows from
        ' any other source are older, so the "after" export can come out empty.
        Exec("insert into S997_Config (S997_Ben, S997_Anwendung, S997_TableView, S997_Typ, S997_Aenderung) values ('CBen', 'CApp', 'CView', 'C', '01.06.2099')")
        Exec("delete from T957_PersInfo where T957_FirmaNr = '01' and T957_Nr between 3000 and 3999")
        ' Person 3010 gets an info row changed in 2099, so the T957 export has something newer
        ' than the first cut-off.
        Exec("insert into T957_PersInfo values ('01', 3010, '01.06.2026', 'Info', '01.06.2099')")
        Exec("delete from S993_TerminalGroups where S993_FirmaNr = '01' and S993_Nr like 'C%'")
        Exec("insert into S993_TerminalGroups (S993_FirmaNr, S993_Nr, S993_Terminal, S993_Aenderung) values ('01', 'CG', 'CTerm', '01.06.2099')")
        Exec("delete from T904_Kostenstellen where T904_FirmaNr = '01' and T904_Nr like 'C%'")
        ' A row without a change date counts as the oldest.
        Exec("insert into T904_Kostenstellen (T904_FirmaNr, T904_Nr, T904_Aenderung) values ('01', 'CK9', '01.06.2099'), ('01', 'CK8', null)")
        Exec("delete from T905_ArbMasch where T905_FirmaNr = '01' and T905_Nr like 'C%'")
        Exec("insert into T905_ArbMasch (T905_FirmaNr, T905_Nr, T905_Aenderung) values ('01', 'CP9', '01.06.2099'), ('01', 'CP8', null)")
        Exec("delete from T912_PersCard where T912_FirmaNr = '01' and T912_PersNr between 3000 and 3999")
        Exec("delete from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 3010")
        ' The person row itself is dated 2026. The 2099 date of the card inserted next is what
        ' this test relies on for the T910 export.
        Exec("insert into T910_Personalliste (T910_FirmaNr, T910_Nr, T910_Name, T910_Aenderung) values ('01', 3010, 'Card', '01.01.2026')")
        Exec("insert into T912_PersCard values ('01', 93010, 3010, '01.06.2099')")
        ' Only CName gets the 2099 date. The other C1 texts keep older dates, and CNull has none.
        Exec("update S903_Sprache set S903_Aenderung = '01.06.2099' where S903_ID = 'CName' and S903_Sprachkn = 'C1'")
        Exec("insert into S903_Sprache (S903_ID, S903_Sprachkn, S903_Text) values ('CNull', 'C1', 'ohne Datum')")
        ' The two dates bracket the 01.06.2099 changes by one day on each side.
        Dim before As Date = D("31.05.2099"), after As Date = D("02.06.2099")
        Dim exports As New Dictionary(Of String, Func(Of Date, DataTable)) From {
            {"S997", AddressOf TR.S997Export}, {"T957", AddressOf TR.T957Export},
            {"S903", Function(x) TR.S903Export(x, "C1")}, {"S993", AddressOf TR.S993Export},
            {"T904", AddressOf TR.T904Export}, {"T905", AddressOf TR.T905Export},
            {"T910", AddressOf TR.T910Export}, {"T912", AddressOf TR.T912Export}}
        ' For each export, the cut-off before the change must give a non-empty table and the
        ' cut-off after it must give Nothing. The key is passed as the assert message so a failure
        ' names the export.
        For Each e In exports
            Dim dt As DataTable = e.Value(before)
            Assert.True(dt IsNot Nothing AndAlso dt.Rows.Count > 0, e.Key)
            Assert.True(e.Value(after) Is Nothing, e.Key)
        Next
        Dim t910 As DataTable = TR.T910Export(before)
        ' The T910 export carries the card number from T912, here 93010 for person 3010.
        Assert.Equal(93010L, CLng(t910.Select("T910_Nr = 3010")(0)("T912_Nr")))
        ' Once anything is newer than the cut-off, all C1 texts come back, not just the changed
        ' one: CName (2099), CCity, CKText and CNull without a date make 4 rows.
        Assert.Equal(4, TR.S903Export(before, "C1").Rows.Count)
        ' The customer wording is delivered in a K_Text column next to the base text, which
        ' matches the layout the XML path of GetText reads.
        Assert.Equal("Kunde", TR.S903Export(before, "C1").Select("S903_ID = 'CKText'")(0)("K_Text"))
    End Sub

    ' -- 4. People
    <Fact>
    Public Sub PeopleAreReadByNumberCardAndTodaysInfo()
        Exec("delete from T957_PersInfo where T957_FirmaNr = '01' and T957_Nr between 3000 and 3999")
        ' Person 3020's info is dated today and person 3021's yesterday. Both rows have today as
        ' their change date, so only T957_Datum tells them apart.
        Exec("insert into T957_PersInfo values ('01', 3020, current_date, 'Heute', current_date), ('01', 3021, current_date - 1, 'Gestern', current_date)")
        ' Only an info dated today is returned. Yesterday's info gives an empty string.
        Assert.Equal(("Heute", ""), (TR.T957Get(3020), TR.T957Get(3021)))
        Exec("delete from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr between 3020 and 3029")
        Exec("insert into T910_Personalliste (T910_FirmaNr, T910_Nr, T910_Name) values ('01', 3020, 'Cole')")
        Dim r As DataRow = Nothing
        ' T910Read returns success and hands the found row back through its ByRef argument.
        Assert.True(TR.T910Read(3020, r))
        Assert.Equal("Cole", r("T910_Name"))
        Assert.False(TR.T910Read(3029, r))
        Exec("delete from T912_PersCard where T912_FirmaNr = '01' and T912_PersNr between 3000 and 3999")
        Exec("insert into T912_PersCard values ('01', 93020, 3020, current_date)")
        ' A card is resolved to its person number, and an unknown card gives 0.
        Assert.Equal((3020L, 0L), (TR.T912GetPersNr(93020), TR.T912GetPersNr(93029)))
    End Sub

    ' -- 5. Print settings
    <Fact>
    Public Sub PrintSettingsFollowTheFallbackOrder()
        ' The delete covers every column a test row could be matched by, so rows with an empty
        ' user or document are removed as well.
        Exec("delete from P030_Print where P030_FirmaNr = '01' and (P030_Name like 'C%' or P030_Anwendung like 'C%' or P030_Ben like 'C%')")
        ' There are three rows. The first is for user CBen and document CDok/CView with no printer
        ' name and a full configuration. The second is for printer CPrn and document CDok/CView
        ' for all users, with 3 copies. The third is for user CBen and printer CPrn with no
        ' document and no configuration.
        Exec("insert into P030_Print (P030_FirmaNr, P030_Ben, P030_Name, P030_Anwendung, P030_TableView, P030_Config) values " &
             "('01', 'CBen', '', 'CDok', 'CView', '<Print><Printer><Copies>2</Copies><Orientation>Landscape</Orientation><PageVon>3</PageVon>" &
             "<PageBis>4</PageBis><PaperSource>Tray2</PaperSource><Duplex>1</Duplex><PrinterName>CPrn</PrinterName></Printer>" &
             "<Preview><ShowPreview>0</ShowPreview><Zoom>75</Zoom><PrintButton>0</PrintButton><CloseButton>1</CloseButton></Preview></Print>'), " &
             "('01', '', 'CPrn', 'CDok', 'CView', '<Print><Printer><Copies>3</Copies></Printer></Print>'), " &
             "('01', 'CBen', 'CPrn', '', '', null)")
        ' The user's document row wins. Its printer name CPrn comes from the XML, because the
        ' row's own P030_Name is empty.
        Dim p As CLA_PrinterSettings = TR.P030Get("CBen", "CPrn", "CDok", "CView")
        ' A Duplex value of 1 becomes True, and page range, tray and orientation are copied from
        ' the XML.
        Assert.Equal((2, "Landscape", 3, 4, "Tray2", True, "CPrn"), (p.Copies, p.Orientation, p.PageVon, p.PageBis, p.PaperSource, p.PrinterDuplex, p.PrinterName))
        ' ShowPreview 0 gives Preview False, and the two button flags are read the same way.
        Assert.Equal((False, 75, False, True), (p.Preview, p.Zoom, p.ShowPrintButton, p.ShowCloseButton))
        ' Another user: the printer's row for all users.
        Assert.Equal(3, TR.P030Get("COther", "CPrn", "CDok", "CView").Copies)
        ' Another document: the user's row for this printer, without a configuration: defaults.
        p = TR.P030Get("CBen", "CPrn", "CDok2", "CView2")
        ' A null configuration leaves the defaults, which are 1 copy with the preview shown.
        Assert.Equal((1, True), (p.Copies, p.Preview))
    End Sub

    ' -- 6. Shifts and other masters
    <Fact>
    Public Sub ShiftsReferencesTerminalGroupsAndStatusTablesAreRead()
        Exec("delete from S935_Schichten where S935_FirmaNr = '01' and S935_Nr like 'C%'")
        ' The fourth column sets the order, so CS2 (1) must come before CS1 (2) even though its
        ' number sorts later.
        Exec("insert into S935_Schichten values ('01', 'CS1', 'Spaet', 2), ('01', 'CS2', 'Frueh', 1)")
        ' Only the 'C' shifts are kept, because other shifts in the shared database also appear in
        ' the table.
        Dim shifts() As String = TR.S935Table().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("S935_Nr"))).Where(Function(n) n.StartsWith("C")).ToArray()
        Assert.Equal({"CS2", "CS1"}, shifts)
        Exec("delete from S984_Referenz where S984_Typ like 'C%'")
        Exec("insert into S984_Referenz values ('CT', 'CR1', 'Ref')")
        Assert.Equal("Ref", TR.S984Read("CT", "CR1")("S984_Text"))
        ' A reference that is not found gives Nothing and not an empty row.
        Assert.Null(TR.S984Read("CT", "CR2"))
        Exec("delete from S993_TerminalGroups where S993_FirmaNr = '01' and S993_Nr like 'C%'")
        Exec("insert into S993_TerminalGroups (S993_FirmaNr, S993_Nr, S993_Terminal, S993_Bez) values ('01', 'CG', 'CTerm', 'Halle')")
        ' Terminal groups are looked up by group and terminal together. Asking for CTerm2 in the
        ' same group finds nothing.
        Assert.Equal("Halle", TR.S993Get("CG", "CTerm")("S993_Bez"))
        Assert.Null(TR.S993Get("CG", "CTerm2"))
        Exec("delete from SA00_AufStat where SA00_Nr like 'C%'")
        Exec("delete from SA01_AufStatErf where SA01_Nr like 'C%'")
        Exec("insert into SA00_AufStat values ('C0', 'Offen')")
        Exec("insert into SA01_AufStatErf values ('C1', 'Erfasst')")
        Assert.Single(TR.SA00GetAll().Select("SA00_Nr = 'C0'"))
        Assert.Single(TR.SA01GetAll().Select("SA01_Nr = 'C1'"))
        ' SAGetAll takes the table name as a string, and lowercase "sa01" reads the same rows as
        ' SA01GetAll.
        Assert.Single(TR.SAGetAll("sa01").Select("SA01_Nr = 'C1'"))
    End Sub

    ' -- 7. Groups, cost centres, workplaces, locks
    Private Shared Sub WorkplaceRows()
        Exec("delete from T903_Gruppen where T903_FirmaNr = '01' and T903_Nr like 'C%'")
        Exec("delete from T904_Kostenstellen where T904_FirmaNr = '01' and T904_Nr like 'C%'")
        Exec("delete from T905_ArbMasch where T905_FirmaNr = '01' and T905_Nr like 'C%'")
        Exec("delete from G905_TermPlatz where G905_FirmaNr = '01' and G905_Nr like 'C%'")
        Exec("delete from T906_GruppeKst where T906_FirmaNr = '01' and T906_Gruppe like 'C%'")
        Exec("delete from T907_Schleuse where T907_FirmaNr = '01' and T907_Nr like 'C%'")
        ' Group CG1 has T903_PrErg set and CG2 does not, which is what T903CheckBetriebsErg
        ' reports further down.
        Exec("insert into T903_Gruppen (T903_FirmaNr, T903_Nr, T903_PrErg) values ('01', 'CG1', 1), ('01', 'CG2', 0)")
        ' Cost centre CK1 belongs to CG1 and CK2 to CG2, so a workplace's group is reached through
        ' its cost centre.
        Exec("insert into T904_Kostenstellen (T904_FirmaNr, T904_Nr, T904_Bez, T904_GruppeNr) values ('01', 'CK1', 'Dreherei', 'CG1'), ('01', 'CK2', 'Montage', 'CG2')")
        ' Sort values 2, 1, 3 and 0 fix the expected order. CP4 has sort 0 but is inactive, so it
        ' must never appear in the active lists.
        Exec("insert into T905_ArbMasch (T905_FirmaNr, T905_Nr, T905_Bez, T905_KstNr, T905_Sort, T905_Inaktiv, T905_Terminal, T905_Schleuse) values " &
             "('01', 'CP1', 'Drehbank', 'CK1', 2, 0, 'CTerm', 'CL1'), ('01', 'CP2', 'Fraese', 'CK1', 1, 0, 'CTerm', ''), " &
             "('01', 'CP3', 'Presse', 'CK2', 3, 0, '', ''), ('01', 'CP4', 'Alt', 'CK2', 0, 1, '', '')")
        ' Terminal group CT lists CP3, CP1 and CP4 at positions 1 to 3.
        Exec("insert into G905_TermPlatz values ('01', 'CT', 1, 'CP3'), ('01', 'CT', 2, 'CP1'), ('01', 'CT', 3, 'CP4')")
        Exec("insert into T907_Schleuse (T907_FirmaNr, T907_Nr, T907_Bez, T907_Spalte) values ('01', 'CL1', 'Tor 1', 4)")
    End Sub

    <Fact>
    Public Sub WorkplacesCostCentresAndGroupsAreLookedUp()
        WorkplaceRows()
        Assert.True(TR.T903CheckBetriebsErg("CG1"))
        Assert.False(TR.T903CheckBetriebsErg("CG2"))
        Assert.Equal("Dreherei", TR.T904Get("CK1")("T904_Bez"))
        Assert.Equal("Drehbank", TR.GetWorkStation("CP1", Nothing, Nothing)("T905_Bez"))
        Assert.Equal("CTerm", TR.T905Terminal("CP1", Nothing, Nothing)("T905_Terminal"))
        Assert.Equal(("CK1", ""), (TR.GetWorkStationCostCenter("CP2", Nothing), TR.GetWorkStationCostCenter("CP9", Nothing)))
        ' The operator is And, not AndAlso, so all three lookups run. Each one must return Nothing
        ' for the unknown workplace CP9.
        Assert.True(TR.T904Get("CK9") Is Nothing And TR.GetWorkStation("CP9", Nothing, Nothing) Is Nothing And TR.T905Terminal("CP9", Nothing, Nothing) Is Nothing)
        ' CP1 and CP2 both sit under CK1 in group CG1, so the check is True. For CP1 and CP3 the
        ' cost centres belong to CG1 and CG2, so it is False.
        Assert.True(TR.T905CheckT903("CP1", "CP2", Nothing))
        Assert.False(TR.T905CheckT903("CP1", "CP3", Nothing))
        ' Active workplaces by sort order; of a terminal group in its order.
        Dim all() As String = TR.T905GetAll().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("T905_Nr"))).Where(Function(n) n.StartsWith("C")).ToArray()
        ' The active workplaces in sort order are CP2 (1), CP1 (2) and CP3 (3). CP4 (0) would come
        ' first but is dropped as inactive.
        Assert.Equal({"CP2", "CP1", "CP3"}, all)
        Dim grp As DataTable = TR.T905GetAll("CT")
        ' Within group CT the position decides the order, which gives CP3 then CP1. CP4 at
        ' position 3 is left out because it is inactive.
        Assert.Equal({"CP3", "CP1"}, grp.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("T905_Nr"))).ToArray())
        ' An unknown terminal group gives Nothing rather than an empty table.
        Assert.Null(TR.T905GetAll("CNone"))
    End Sub

    <Fact>
    Public Sub GroupLinksLocksAndGroupPlacesAreWrittenAndRead()
        WorkplaceRows()
        ' The third argument is stored in T906_AktivLeistung, as the next query shows with the
        ' value 1.
        Assert.True(TR.T906Insert("CG1", "CP1", True, False))
        Assert.True(TR.T906Insert("CG1", "CP2", False, True))
        ' Adding the same group and workplace a second time returns False.
        Assert.False(TR.T906Insert("CG1", "CP2", False, True))
        Assert.Equal(1, CInt(Scalar("select T906_AktivLeistung from T906_GruppeKst where T906_FirmaNr = '01' and T906_Gruppe = 'CG1' and T906_Kst = 'CP1'")))
        Assert.Equal("demo", Scalar("select T906_User from T906_GruppeKst where T906_FirmaNr = '01' and T906_Gruppe = 'CG1' and T906_Kst = 'CP2'"))
        ' The link table comes back joined with the workplace master, so each row carries
        ' T905_Bez.
        Dim t906 As DataTable = TR.T906GetTable("CG1")
        Assert.Equal(2, t906.Rows.Count)
        Assert.Equal("Drehbank", t906.Select("T906_Kst = 'CP1'")(0)("T905_Bez"))
        ' Deleting by group removes every link of CG1 at once. The count then returns a Long 0.
        Assert.True(TR.T906Delete("CG1"))
        Assert.Equal(0L, Scalar("select count(*) from T906_GruppeKst where T906_FirmaNr = '01' and T906_Gruppe = 'CG1'"))

        Assert.Equal("Tor 1", TR.T907Get("CL1")("T907_Bez"))
        Assert.Null(TR.T907Get("CL9"))
        Assert.Single(TR.T907GetAll().Select("T907_Nr = 'CL1'"))
        ' The lock's column is returned as a number, and an unknown lock gives 0.
        Assert.Equal((4, 0), (TR.T907_GetColumn("CL1"), TR.T907_GetColumn("CL9")))

        Exec("delete from T908_GruppePlatz where T908_FirmaNr = '01' and T908_Nr like 'C%'")
        Exec("insert into T908_GruppePlatz values ('01', 'CP1', 'CG1')")
        ' The link is checked by workplace and group together, so CP1 in CG2 is False.
        Assert.True(TR.T908CheckGruppe("CP1", "CG1"))
        Assert.False(TR.T908CheckGruppe("CP1", "CG2"))
    End Sub

    ' -- 8. Holidays
    Private Shared Sub HolidayRows()
        Exec("delete from S933_Feiertage where S933_Id between 3000 and 3999")
        ' The date column holds either a day and month ('25.12') or a signed day offset ('-2').
        ' Rows carry a region, and the C2 row must not appear for C1.
        Exec("insert into S933_Feiertage values (3001, 'CWeih', '25.12', 'Weihnachten', 'C1', 'X25', 'CT1'), " &
             "(3002, 'CKarf', '-2', 'Karfreitag', 'C1', 'X02', 'CT2'), (3003, 'COther', '01.05', 'Mai', 'C2', 'X01', 'CT3')")
    End Sub

    <Fact>
    Public Sub HolidaysOfARegionAreDatedInTheYear()
        HolidayRows()
        ' The year is passed as a string, and the result is keyed by date text "dd.MM.yyyy".
        Dim cv As CollectionVars = TR.GetFeiertage("2026", "C1")
        Assert.NotNull(cv)
        ' Only the two C1 rows are counted. The C2 holiday is excluded.
        Assert.Equal(2, cv.Countx)
        Assert.Equal("CWeih", cv.GetValue("25.12.2026"))
        ' The '-2' row lands on 03.04.2026, two days before Easter Sunday, 5 April 2026.
        Assert.Equal("CKarf", cv.GetValue("03.04.2026"))
        ' An unknown region gives an empty collection and not Nothing.
        Assert.Equal(0, TR.GetFeiertage("2026", "C9").Countx)
    End Sub

    <Fact>
    Public Sub HolidaysAsClassesCarryTheirDates()
        HolidayRows()
        Dim cv As CollectionVars = TR.GetFeiertageCLA("2026", "C1")
        Assert.NotNull(cv)
        Assert.Equal(2, cv.Countx)
        ' Same keys as GetFeiertage, but each value is a CLA_Feiertag object.
        Dim ft As CLA_Feiertag = cv.GetValue("25.12.2026")
        Assert.Equal(D("25.12.2026"), ft.Datum)
        Assert.Equal("Weihnachten", ft.Description)
        ' RecordId is the S933_Id of the row the holiday came from.
        Assert.Equal(3001, ft.RecordId)
        Assert.Equal("Karfreitag", CType(cv.GetValue("03.04.2026"), CLA_Feiertag).Description)
    End Sub

    ' -- 9. Booking-time rounding
    <Fact>
    Public Sub BookingTimesRoundUpOrDownToTheNextRuleTime()
        Exec("delete from T919_Runden where T919_FirmaNr = '01' and T919_SFolge between 3000 and 3999")
        ' Rule set 3001, type K, has rule times 07:00 and 07:30 for G and 07:15 for A.
        Exec("insert into T919_Runden values ('01', 3001, 'K', 'G', '07:00:00'), ('01', 3001, 'K', 'G', '07:30:00'), ('01', 3001, 'K', 'A', '07:15:00')")
        Dim t As New Date(2026, 3, 16, 7, 10, 0)
        ' For "AUF" the next rule time at or after 07:10 is used, which is 07:30. For "AB" the
        ' last one before it is used, which is 07:00.
        Assert.Equal(New Date(2026, 3, 16, 7, 30, 0), TR.T919Round(3001, "K", "G", t, "AUF"))
        Assert.Equal(New Date(2026, 3, 16, 7, 0, 0), TR.T919Round(3001, "K", "G", t, "AB"))
        Assert.Equal(New Date(2026, 3, 16, 7, 15, 0), TR.T919Round(3001, "K", "A", t, "AUF"))
        ' A has no rule time before 07:10, so the result is #12:00:00 AM#, the default Date value.
        Assert.Equal(#12:00:00 AM#, TR.T919Round(3001, "K", "A", t, "AB"))
        ' A mode other than "AUF" or "AB" also gives the default Date value.
        Assert.Equal(#12:00:00 AM#, TR.T919Round(3001, "K", "G", t, "X"))
    End Sub

    ' -- 10. Time models and shifts
    Private Shared Sub ModelRows()
        Exec("delete from T920_Zeitmodell_Kopf where T920_FirmaNr = '01' and T920_Nr like 'C%'")
        Exec("delete from T921_Zeitmodell_Details where T921_FirmaNr = '01' and T921_Nr like 'C%'")
        Exec("delete from T990_Tagesgruppen where T990_FirmaNr = '01' and T990_Nr like 'C%'")
        ' The header of model C1 is valid from 01.01.2026 and is what T920Read returns.
        Exec("insert into T920_Zeitmodell_Kopf (T920_FirmaNr, T920_Nr, T920_GueltigAb, T920_Bez) values ('01', 'C1', '01.01.2026', 'Normal')")
        ' Day group CW covers weekday columns 1 to 5, and CE, set in the next insert, covers 6 and
        ' 7.
        Exec("insert into T990_Tagesgruppen (T990_FirmaNr, T990_Nr, T990_1, T990_2, T990_3, T990_4, T990_5) values ('01', 'CW', 1, 1, 1, 1, 1)")
        Exec("insert into T990_Tagesgruppen (T990_FirmaNr, T990_Nr, T990_6, T990_7) values ('01', 'CE', 1, 1)")
        ' CW shift 1 has two versions, 01.01.2026 and 01.03.2026. Shift 2 exists only from 01.01.
        ' CE has one shift, and model C2 uses day group 'N'. A null tolerance is read as 0.
        Exec("insert into T921_Zeitmodell_Details (T921_FirmaNr, T921_Nr, T921_TagesGruppe, T921_GueltigAb, T921_Schicht, T921_Bez, T921_BuArt, T921_Beginn_01, T921_Ende_01, T921_PA1, T921_SollZeit, T921_Toleranz) values " &
             "('01', 'C1', 'CW', '01.01.2026', 1, 'Frueh alt', 'N', '06:00:00', '14:00:00', 1, 480, null), " &
             "('01', 'C1', 'CW', '01.01.2026', 2, 'Spaet', 'N', '14:00:00', '22:00:00', 2, 480, 5), " &
             "('01', 'C1', 'CW', '01.03.2026', 1, 'Frueh', 'N', '07:00:00', '15:00:00', 3, 450, 10), " &
             "('01', 'C1', 'CE', '01.01.2026', 1, 'Wochenende', 'N', '08:00:00', '12:00:00', 0, 240, null), " &
             "('01', 'C2', 'N', '01.01.2026', 1, 'Standard', 'N', '09:00:00', '17:00:00', 0, 420, null)")
    End Sub

    <Fact>
    Public Sub TimeModelDetailsAreReadInTheVersionValidOnTheDay()
        ModelRows()
        Assert.Equal("Normal", TR.T920Read("C1")("T920_Bez"))
        Assert.Null(TR.T920Read("C9"))
        ' On 15.02.2026 the 01.03 version is not valid yet, so the 01.01 version with start 06:00
        ' applies.
        Dim s As ShiftDefinition = TR.T921Get("C1", "CW", 1, D("15.02.2026"))
        Assert.Equal("06:00:00", s.StartTime1)
        Assert.Equal(0L, s.Toleranz)
        s = TR.T921Get("C1", "CW", 1, D("15.03.2026"))
        ' On 15.03.2026 the 01.03 version is the newest one valid. Every field shown comes from
        ' that row, including tolerance 10.
        Assert.Equal(("C1", "CW", 1, "07:00:00", "15:00:00", 3L, 450L, 10L), (s.Nr, s.TagesGruppe, s.Schicht, s.StartTime1, s.EndTime1, s.BreakParameter1, s.SollZeit, s.Toleranz))
        ' Before any version exists, an empty ShiftDefinition with Nr "" comes back instead of
        ' Nothing.
        Assert.Equal("", TR.T921Get("C1", "CW", 1, D("31.12.2025")).Nr)
        ' By weekday through the day groups.
        s = TR.T921Find("C1", D("15.03.2026"), 6, 1)
        Assert.Equal(("CE", 1, "08:00:00"), (s.TagesGruppe, s.Schicht, s.StartTime1))
        s = TR.T921Find("C1", D("15.03.2026"), 2, 2)
        Assert.Equal(("CW", 2, "14:00:00"), (s.TagesGruppe, s.Schicht, s.StartTime1))
        ' CE has no shift 2, and in this case T921Find returns Nothing, unlike T921Get.
        Assert.Null(TR.T921Find("C1", D("15.03.2026"), 6, 2))
        ' All shifts: the newest version of each; of one day group: the shifts of its newest version.
        Dim all As Collection = TR.T921FindSchichten("C1", D("15.03.2026"))
        ' The entries are sorted here because the order of the returned Collection is not what the
        ' test checks.
        Dim starts = all.Cast(Of ShiftDefinition).Select(Function(x) x.Schicht & x.TagesGruppe & x.StartTime1).OrderBy(Function(x) x).ToArray()
        Assert.Equal({"1CW07:00:00", "2CW14:00:00"}, starts)
        Dim shifts As Collection = TR.T921GetSchichten("C1", "CW", D("15.03.2026"))
        ' Only the shifts of CW's newest version (01.03) count, which is shift 1 alone. Shift 2
        ' belongs only to the 01.01 version and is not listed.
        Assert.Equal({1}, shifts.Cast(Of Object).Select(Function(x) CInt(x)).ToArray())
        ' The date is passed as text here. A day before the first version gives False.
        Assert.True(TR.T921CheckZM("C1", "CW", 1, "15.03.2026"))
        Assert.False(TR.T921CheckZM("C1", "CW", 1, "31.12.2025"))
        Assert.True(TR.T921CheckUsed("C1", "CW", 1, D("15.03.2026")))
    End Sub

    <Fact>
    Public Sub CombinedModelCodesFallBackToTheStandardModel()
        ModelRows()
        ' The start values "x" and "y" show which ByRef outputs get overwritten.
        Dim zm As String = "x", tg As String = "y"
        ' Only the first two comma-separated parts are used, so the ",Z" part is ignored.
        TR.ZMCombSplit("C1,CW,Z", zm, tg)
        Assert.Equal(("C1", "CW"), (zm, tg))
        ' A code without a comma sets only the model. The day group keeps its earlier value CW.
        TR.ZMCombSplit("C3", zm, tg)
        Assert.Equal(("C3", "CW"), (zm, tg))
        ' An empty code leaves both outputs unchanged.
        TR.ZMCombSplit("", zm, tg)
        Assert.Equal(("C3", "CW"), (zm, tg))

        Exec("delete from T940_Kalender where T940_FirmaNr = '01' and T940_Nr = 3030")
        ' The calendar day has booking kind X and break ids 7 (PAId01) and 9 (PAId05). These can
        ' override the shift.
        Exec("insert into T940_Kalender (T940_FirmaNr, T940_KalID, T940_Datum, T940_Nr, T940_BuArt, T940_PAId01, T940_PAId05) values ('01', 3030, '16.03.2026', 3030, 'X', 7, 9)")
        Dim day As DataRow = TR.T940GetTag(D("16.03.2026"), 3030)
        ' Without the fifth argument the day only supplies the date. Booking kind N and break
        ' parameter 3 come from the 01.03 version of C1/CW.
        Dim s As ShiftDefinition = TR.T921Comb("C1,CW", 1, "C2", day)
        Assert.Equal(("C1", "07:00:00", "N", 3L), (s.Nr, s.StartTime1, s.BuArt, s.BreakParameter1))
        ' With True, the day's booking kind and break ids replace the model's values.
        s = TR.T921Comb("C1,CW", 1, "C2", day, True)
        Assert.Equal(("X", 7L, 9L), (s.BuArt, s.BreakParameter1, s.BreakParameter5))
        ' A code without day group: the model's day group "N"; without model: the standard model.
        s = TR.T921Comb("C2,", 1, "C1", day)
        Assert.Equal(("C2", "N", "09:00:00"), (s.Nr, s.TagesGruppe, s.StartTime1))
        ' An empty model falls back to the third argument, the standard model C2.
        s = TR.T921Comb(",", 1, "C2", day)
        Assert.Equal(("C2", "09:00:00"), (s.Nr, s.StartTime1))
        ' Nothing found at all: the fixed day.
        s = TR.T921Comb("C9,CX", 1, "C9", day)
        Assert.Equal(("10", "N", "07:00:00", "15:00:00"), (s.Nr, s.TagesGruppe, s.StartTime1, s.EndTime1))
        ' Without a day record: the version valid today.
        s = TR.T921Comb("C1,CW", 1, "C2")
        Assert.Equal(("C1", "07:00:00"), (s.Nr, s.StartTime1))
    End Sub

    ' -- 11. Time types
    <Fact>
    Public Sub TimeTypesComeWithGroupDefaultsAndFallBackToWork()
        Exec("delete from T925_Zeitarten where T925_FirmaNr = '01' and T925_Nr like 'C%'")
        Exec("delete from T926_Zeitarten_GR where T926_FirmaNr = '01' and T926_Nr like 'C%'")
        ' C925A is in group C9, which has a T926 row. C925B is in group C8, which has none, and so
        ' gets no group values.
        Exec("insert into T925_Zeitarten (T925_FirmaNr, T925_Nr, T925_Gruppe, T925_RundGrp, T925_RundWert, T925_GLRel, T925_La, T925_Anzeige, T925_Farbe, T925_Bez, T925_Arbeitstag, T925_Kategorie) values " &
             "('01', 'C925A', 'C9', 'B', 15, 1, 'CLA1', 1, '#FF0000', 'Arbeit', 1, 'CK'), ('01', 'C925B', 'C8', 'A', 0, 0, 'CLA2', 0, '#00FF00', 'Urlaub', 0.5, null)")
        ' The group row supplies the short code, type, function 2, group rounding and target time
        ' that T925GetZeitart merges into the type.
        Exec("insert into T926_Zeitarten_GR (T926_FirmaNr, T926_Nr, T926_KurzKn, T926_Typ, T926_FunkAuf_02, T926_Rund_G, T926_Sollzeit) values ('01', 'C9', 'AR', 'T', 4, 1.5, 480)")
        ' T925GetZeitart falls back to the global ZeitartArbeit. The old value is kept so Finally
        ' can restore it.
        Dim old As Object = SetGlobal("ZeitartArbeit", "C925A")
        Try
            Dim cache As New Collection
            Dim z As CLA_T925Zeitart = TR.T925GetZeitart("C925A", cache)
            ' T925_GLRel 1 becomes True, and Arbeitstag is read as a Double.
            Assert.Equal(("C925A", "C9", "B", 15, True, "CLA1", "#FF0000", 1.0, "CK"), (z.Nr, z.Gruppe, z.RoundGrp, z.RoundVal, z.GLRel, z.Lohnart, z.Farbe, z.Arbeitstag, z.Kategorie))
            Assert.Equal(("AR", "T", 4, 1.5, 480), (z.KurzKn, z.Typ, z.Fkt2, z.RundG, z.SollZeit))
            ' With a cache Collection passed, the second call returns the very same object, so
            ' callers sharing a cache also share changes to it.
            Assert.Same(z, TR.T925GetZeitart("C925A", cache))
            ' Without a T926 row the group fields stay empty, and the fractional Arbeitstag 0.5 is
            ' kept as it is.
            Assert.Equal("", TR.T925GetZeitart("C925B", Nothing).KurzKn)
            Assert.Equal(0.5, TR.T925GetZeitart("C925B", Nothing).Arbeitstag)
            ' Unknown: the work time type; without one the fixed type.
            Assert.Equal("C925A", TR.T925GetZeitart("C925X", Nothing).Nr)
            SetGlobal("ZeitartArbeit", "C925X")
            z = TR.T925GetZeitart("C925X", Nothing)
            ' When ZeitartArbeit itself names an unknown type, a fixed type "000000" with group
            ' "30" and rounding group "A" is built.
            Assert.Equal(("000000", "30", "A"), (z.Nr, z.Gruppe, z.RoundGrp))
            Dim all As CollectionVars = TR.LoadTimeTypes()
            ' LoadTimeTypes keys every type by its number and includes the merged group values,
            ' such as KurzKn "AR".
            Assert.Equal("Urlaub", CType(all.GetValue("C925B"), CLA_T925Zeitart).Bez)
            Assert.Equal("AR", CType(all.GetValue("C925A"), CLA_T925Zeitart).KurzKn)
        Finally
            RestoreGlobal("ZeitartArbeit", old)
        End Try
    End Sub

    ' -- 12. Flexitime profile
    <Fact>
    Public Sub FlexitimeProfileCombinesLimitsAndSalaryHours()
        Exec("delete from T947_GleitMinMax where T947_FirmaNr = '01' and T947_Nr like 'C%'")
        Exec("delete from T948_GleitStdGehalt where T948_FirmaNr = '01' and T948_Nr like 'C%'")
        ' Limits are -20 to 40.5 with reduction 2. Salary-hours row CS has an empty step, and CS2
        ' has step 'M'.
        Exec("insert into T947_GleitMinMax values ('01', 'CM', -20, 40.5, 2)")
        Exec("insert into T948_GleitStdGehalt values ('01', 'CS', '', 10, 12.5, 'CF'), ('01', 'CS2', 'M', 1, 2, '')")
        Assert.Equal(40.5, CDbl(TR.T947Get("CM")("T947_GlMax")))
        Assert.Null(TR.T947Get("CX"))
        Assert.Equal("M", TR.T948Get("CS2")("T948_Stg"))
        Dim g As CLA_Gleitzeit = TR.T948_GetCLAGleitZeit("1", "CM", "CS")
        ' The account type is passed through. Min, max and reduction come from T947 CM, and the
        ' hours, threshold and function come from T948 CS. The empty step of CS turns into "T".
        Assert.Equal(("1", -20.0, 40.5, 2.0, "T", 10.0, 12.5, "CF"), (g.GlKontoTyp, g.GlMin, g.GlMax, g.GlRed, g.Stg, g.GlStdGeh, g.GlSchwell, g.GlFunktion))
        g = TR.T948_GetCLAGleitZeit("1", "CX", "CX")
        ' Unknown codes give zero limits, step "T" and an empty function, not Nothing.
        Assert.Equal((0.0, "T", ""), (g.GlMax, g.Stg, g.GlFunktion))
    End Sub

    ' -- 13. Terminal configuration
    <Fact>
    Public Sub TerminalConfigurationIsReadAndTheStartIsRecorded()
        Exec("delete from S998_ConfigTerm where S998_FirmaNr = '01' and S998_Nr like 'C%'")
        Exec("delete from X998_ConfigTerm where X998_FirmaNr = '01' and X998_Nr like 'C%'")
        Exec("delete from X999_COMPort where X999_FirmaNr = '01' and X999_Nr like 'C%'")
        ' The terminal's XML is stored in S998. Version and last start live in X998, and serial
        ' ports in X999.
        Exec("insert into S998_ConfigTerm values ('01', 'CTerm', '<Config/>', '01.01.2026')")
        Exec("insert into X998_ConfigTerm (X998_FirmaNr, X998_Nr, X998_TermVersion, X998_Aenderung) values ('01', 'CTerm', '1.0', '01.03.2026')")
        Exec("insert into X999_COMPort values ('01', 'CTerm', 'COM1', 9600, '01.03.2026')")
        Assert.Equal("<Config/>", TR.S998Read("CTerm")("S998_ConfXML"))
        Assert.Null(TR.S998Read("CNone"))
        ' The update writes the given version to X998 and stamps X998_LastStart with the current
        ' time, which the next two asserts check.
        Assert.True(TR.S998UpdateTerm("CTerm", "2.1"))
        Assert.Equal("2.1", Scalar("select X998_TermVersion from X998_ConfigTerm where X998_FirmaNr = '01' and X998_Nr = 'CTerm'"))
        ' Five minutes of tolerance allows for clock differences between the test run and the
        ' database.
        Assert.True(CDate(Scalar("select X998_LastStart from X998_ConfigTerm where X998_FirmaNr = '01' and X998_Nr = 'CTerm'")) > Now.AddMinutes(-5))
        Assert.Equal("2.1", TR.X998Get("CTerm")("X998_TermVersion"))
        Assert.Equal(9600, TR.X999Get("CTerm", "COM1")("X999_BaudRate"))
        Assert.Null(TR.X999Get("CTerm", "COM2"))
        ' The X998 and X999 rows were changed on 01.03.2026, after 28.02, so each export gives one
        ' row for the terminal.
        Assert.Equal((1, 1), (TR.X998Export(D("28.02.2026"), "CTerm").Rows.Count, TR.X999Export(D("28.02.2026"), "CTerm").Rows.Count))
        ' Even after S998UpdateTerm, nothing in X998 or X999 is newer than 02.03.2026, so both
        ' exports give Nothing.
        Assert.True(TR.X998Export(D("02.03.2026"), "CTerm") Is Nothing And TR.X999Export(D("02.03.2026"), "CTerm") Is Nothing)

        Exec("delete from TI05_Import where TI05_FirmaNr = '01' and TI05_Typ like 'C%'")
        ' There are two import definitions of type CI, with intervals 60 and 15.
        Exec("insert into TI05_Import (TI05_FirmaNr, TI05_Typ, TI05_Bez, TI05_Art, TI05_Path, TI05_Ext, TI05_Sep, TI05_Intervall) values " &
             "('01', 'CI', 'Lang', 'P', '/in/a', 'csv', ';', 60), ('01', 'CI', 'Kurz', 'E', '/in/b', 'txt', ',', 15)")
        Dim cl As Collection = Nothing
        ' The call returns 15 and fills cl with one Collection per row, keyed by column name.
        Assert.Equal(15, TR.TI05Read("CI", cl))
        Assert.Equal(2, cl.Count)
        ' Lang is the first entry in the list.
        Assert.Equal("Lang", CType(cl(1), Collection)("TI05_Bez"))
        Assert.Equal("/in/b", CType(cl(2), Collection)("TI05_Path"))
        cl = Nothing
        ' An unknown type returns 0 and leaves the ByRef list as Nothing.
        Assert.Equal(0, TR.TI05Read("CNone", cl))
        Assert.Null(cl)
    End Sub

    ' -- 14. Wage types
    <Fact>
    Public Sub WageTypesAreFoundForTimeTypesAndCostCentres()
        Exec("delete from T914_Lohnarten where T914_FirmaNr = '01' and T914_Nr like 'C%'")
        Exec("delete from T915_LAErmittlung where T915_FirmaNr = '01' and T915_Zeitart like 'C%'")
        Exec("delete from T928_KstZulagen where T928_FirmaNr = '01' and T928_PersNr between 3000 and 3999")
        ' CL100 has account K1, Param1 P1, Verrechnung 1 and Vorzeichen -1. CL200 is the bonus
        ' type used through T928.
        Exec("insert into T914_Lohnarten (T914_FirmaNr, T914_Nr, T914_LAKonto, T914_Bez, T914_Param1, T914_NrDatev, T914_Verrechnung, T914_Vorzeichen) values " &
             "('01', 'CL100', 'K1', 'Grundlohn', 'P1', '100', 1, -1), ('01', 'CL200', 'K2', 'Zulage', '', '200', 0, 1)")
        ' Time type CZ1 with kind A maps to wage type CL100. There is no row for kind B.
        Exec("insert into T915_LAErmittlung values ('01', 'CZ1', 'A', 'CL100')")
        Exec("insert into T928_KstZulagen values ('01', 3040, 'CK1', 'CZ1', 'CL200')")
        Dim w As WageTypeRecord = TR.T914Get("CL100")
        ' Param1 arrives as Par1 and T914_NrDatev as Datev.
        Assert.Equal(("CL100", "K1", "Grundlohn", "P1", "100", 1, -1), (w.Lohnart, w.LAKonto, w.Bez, w.Par1, w.Datev, w.Verrechnung, w.Vorzeichen))
        Assert.Null(TR.T914Get("CL999"))
        Assert.Equal("Grundlohn", TR.T915FindLohnart("CZ1", "A").Bez)
        ' Kind B has no rule row, so the third argument CL200 is used as the wage type.
        Assert.Equal("Zulage", TR.T915FindLohnart("CZ1", "B", "CL200").Bez)
        ' Without that argument the result is not Nothing. Its Lohnart is the time type "CZ1", and
        ' the description is empty.
        w = TR.T915FindLohnart("CZ1", "B")
        Assert.Equal(("CZ1", ""), (w.Lohnart, w.Bez))
        ' The bonus is found by person, cost centre and time type. Another cost centre, CK2, finds
        ' nothing.
        Assert.Equal("Zulage", TR.T928KstZulageLA(3040, "CK1", "CZ1").Bez)
        Assert.Null(TR.T928KstZulageLA(3040, "CK2", "CZ1"))
    End Sub

    ' -- 15. Day types and special time rules
    <Fact>
    Public Sub DayTypesAndTheRulesOfADayAreRead()
        Exec("delete from T917_Tagestyp where T917_FirmaNr = '01' and T917_Nr like 'C%'")
        ' Day type CT has versions 01.01 and 01.03.2026. Without a date, T917Get gives the newest,
        ' 'Neu'.
        Exec("insert into T917_Tagestyp values ('01', 'CT', '01.01.2026', 'Alt'), ('01', 'CT', '01.03.2026', 'Neu')")
        Assert.Equal("Neu", TR.T917Get("CT")("T917_Bez"))
        Assert.Null(TR.T917Get("CX"))
        Exec("delete from T918_Tagestypen where T918_FirmaNr = '01' and T918_Nr like 'C%'")
        ' T918 rules for version 01.01 are A1 and A2, and for version 01.03 only B1. A1 has
        ' T918_ZeitBis '00:00:00', and A2 has a null T918_UlKonto.
        Exec("insert into T918_Tagestypen (T918_FirmaNr, T918_Nr, T918_GueltigAb, T918_LfdNr, T918_Bez, T918_UlKonto, T918_DauerVon, T918_ZeitVon, T918_ZeitBis, T918_Genehmigung) values " &
             "('01', 'CT', '01.01.2026', 1, 'A1', 3, 1.5, '06:00:00', '00:00:00', 1), ('01', 'CT', '01.01.2026', 2, 'A2', null, 0, null, null, 0), " &
             "('01', 'CT', '01.03.2026', 1, 'B1', null, 0, null, null, 0)")
        Exec("delete from T944_Tagestypen where T944_FirmaNr = '01' and T944_Nr between 3000 and 3999")
        ' Person 3050 has two day rules on 16.02.2026, inserted in the order LfdNr 2, then 1.
        Exec("insert into T944_Tagestypen (T944_FirmaNr, T944_Nr, T944_Datum, T944_LfdNr, T944_Bez, T944_Lohnart, T944_KontoKn, T944_IstZeitKn, T944_Typ, T944_UlKonto, " &
             "T944_DauerVon, T944_DauerBis, T944_ZeitVon, T944_ZeitBis, T944_Genehmigung, T944_Aktiv, T944_Anlage, T944_Aenderung, T944_User) values " &
             "('01', 3050, '16.02.2026', 2, 'P2', 'L', 'K', 'I', 'T', '4', 0, 1, '00:00:00', '12:00:00', 0, 1, '01.01.2026', '01.01.2026', 'u'), " &
             "('01', 3050, '16.02.2026', 1, 'P1', 'L', 'K', 'I', 'T', '', 0, 1, null, null, 1, 0, '01.01.2026', '01.01.2026', 'u')")
        ' The person has rules for that day, so they replace the day-type rules entirely.
        Dim rules As Collection = TR.T918Get("CT", D("16.02.2026"), 3050)
        Dim r As List(Of SpecialTimeRule) = rules.Cast(Of SpecialTimeRule).ToList()
        ' The rules come back in LfdNr order, P1 then P2, not in insert order.
        Assert.Equal({"P1", "P2"}, r.Select(Function(x) x.Bez).ToArray())
        ' An empty UlKonto becomes 0. Aktiv 0 and Genehmigung 1 become False and True.
        Assert.Equal((0, False, True), (r(0).UlKonto, r(0).Aktiv, r(0).Genehmigung))
        ' The account '4' becomes the number 4. The time '00:00:00' comes back as "" while
        ' '12:00:00' is kept, and the person number is filled in.
        Assert.Equal((4, "", "12:00:00", 3050L), (r(1).UlKonto, r(1).ZeitVon, r(1).ZeitBis, r(1).PersNr))
        r = TR.T918Get("CT", D("16.02.2026"), 3051).Cast(Of SpecialTimeRule).ToList()
        ' Person 3051 has no day rules, so the T918 version valid on 16.02 (01.01) applies.
        Assert.Equal({"A1", "A2"}, r.Select(Function(x) x.Bez).ToArray())
        ' As with the person rules, a ZeitBis of '00:00:00' comes back as "".
        Assert.Equal((3, 1.5, "06:00:00", "", True), (r(0).UlKonto, r(0).DauerVon, r(0).ZeitVon, r(0).ZeitBis, r(0).Genehmigung))
        r = TR.T918Get("CT", D("16.03.2026"), 3051).Cast(Of SpecialTimeRule).ToList()
        Assert.Equal({"B1"}, r.Select(Function(x) x.Bez).ToArray())
        ' Before the first version an empty Collection is returned, not Nothing.
        Assert.Equal(0, TR.T918Get("CT", D("16.12.2025"), 3051).Count)
    End Sub

    <Fact>
    Public Sub PersonDayRulesAreInsertedChangedAndDeleted()
        Exec("delete from T944_Tagestypen where T944_FirmaNr = '01' and T944_Nr between 3000 and 3999")
        Const W As String = "from T944_Tagestypen where T944_FirmaNr = '01' and T944_Nr = 3060 and T944_Datum = '17.02.2026'"
        ' The apostrophe in O'Brien must be stored as is. The empty account becomes null, and
        ' DBNull for the end time becomes null.
        Assert.True(TR.T944Insert(3060, D("17.02.2026"), 1, "O'Brien", "CL1", "K", "I", "T", "", 1.5, 2.25, "08:00:00", DBNull.Value, True, False))
        Assert.Equal(1L, Scalar("select count(*) " & W & " and T944_LfdNr = 1 and T944_Bez = 'O''Brien' and T944_UlKonto is null and T944_DauerBis = 2.25 " &
                                "and T944_ZeitVon = '08:00:00' and T944_ZeitBis is null and T944_Genehmigung = 1 and T944_Aktiv = 0 and T944_User = 'demo'"))
        ' A second rule with the same person, date and LfdNr 1 is refused.
        Assert.False(TR.T944Insert(3060, D("17.02.2026"), 1, "Doppelt", "", "", "", "", "", 0, 0, DBNull.Value, DBNull.Value, False, True))
        Assert.Equal(1L, Scalar("select count(*) " & W))
        ' The last argument is the current LfdNr 1. The row moves to LfdNr 2, and the start time
        ' '00:00:00' is stored as null.
        Assert.True(TR.T944Update(3060, D("17.02.2026"), 2, "Neu", "CL2", "K", "I", "T", "7", 3, 4, "00:00:00", "16:00:00", False, True, 1))
        Assert.Equal(1L, Scalar("select count(*) " & W & " and T944_LfdNr = 2 and T944_Bez = 'Neu' and T944_UlKonto = '7' and T944_ZeitVon is null " &
                                "and T944_ZeitBis = '16:00:00' and T944_Aktiv = 1"))
        ' A person rule is found even for day type CX, which has no T918 rows, and its account '7'
        ' reads as 7.
        Assert.Equal(7, TR.T918Get("CX", D("17.02.2026"), 3060).Cast(Of SpecialTimeRule).Single().UlKonto)
        ' A new number that another rule of the day holds is not taken.
        Assert.True(TR.T944Insert(3060, D("17.02.2026"), 1, "Zweite", "", "", "", "", "", 0, 0, DBNull.Value, DBNull.Value, False, True))
        ' Renumbering the new rule from 1 to 2 fails because 2 is already taken on the same day.
        Assert.False(TR.T944Update(3060, D("17.02.2026"), 2, "Zweite", "", "", "", "", "", 0, 0, DBNull.Value, DBNull.Value, False, True, 1))
        ' Both rules have to be deleted by their own LfdNr before the day is empty.
        Assert.True(TR.T944Del(3060, D("17.02.2026"), 1))
        Assert.True(TR.T944Del(3060, D("17.02.2026"), 2))
        Assert.Equal(0L, Scalar("select count(*) " & W))
    End Sub

    ' -- 16. Bonus master
    <Fact>
    Public Sub BonusMasterIsTheVersionValidOnTheDay()
        Exec("delete from T930_PraStamGauss where T930_FirmaNr = '01' and T930_GRNr like 'C%'")
        ' Two versions of group CG are valid from 01.01 and 01.03.2026.
        Exec("insert into T930_PraStamGauss (T930_FirmaNr, T930_GRNr, T930_AbDat, T930_Bez) values ('01', 'CG', '01.01.2026', 'Alt'), ('01', 'CG', '01.03.2026', 'Neu')")
        Assert.Equal("Alt", TR.T930Read("CG", D("28.02.2026"))("T930_Bez"))
        ' The start date counts as valid, so on 01.03 the new version is already used.
        Assert.Equal("Neu", TR.T930Read("CG", D("01.03.2026"))("T930_Bez"))
        Assert.Null(TR.T930Read("CG", D("31.12.2025")))
    End Sub

    ' -- 17. Calendars
    Private Shared Sub CalendarRows()
        Exec("delete from T940_Kalender where T940_FirmaNr = '01' and T940_Nr between 3000 and 3999")
        Exec("delete from T941_BasKalKopf where T941_FirmaNr = '01' and T941_Nr between 3000 and 3999")
        ' The base-calendar-1 rows before 1991 are removed here because the offset test inserts
        ' January 1990 into calendar 1.
        Exec("delete from T942_BasKal where T942_FirmaNr = '01' and (T942_Nr between 3000 and 3999 or (T942_Nr = 1 and T942_Datum < '01.01.1991'))")
        ' 02.03.2026 is a Monday; 06.03. a holiday; 07./08.03. the weekend; 09.03. leave.
        For i As Integer = 2 To 9
            Dim dt As New Date(2026, 3, i)
            ' .NET gives Sunday as 0. It is mapped to 7 so that Monday to Sunday run 1 to 7, the
            ' numbering the day groups and the calendar use.
            Dim tagKn As Integer = If(dt.DayOfWeek = DayOfWeek.Sunday, 7, CInt(dt.DayOfWeek))
            ' 09.03 gets a different time type. It is a Monday, but it must not count as a working
            ' day.
            Dim za As String = If(i = 9, "C925U", "C925A")
            Dim ft As String = If(i = 6, "*", "")
            ' Only 03.03 gets a check status. The other days stay null, which the status test
            ' depends on.
            Dim st As String = If(i = 3, "'70'", "null")
            Exec(String.Format("insert into T940_Kalender (T940_FirmaNr, T940_KalID, T940_Datum, T940_Nr, T940_Zeitart, T940_TagKn, T940_FeiertagID, T940_PruefStatus) " &
                               "values ('01', 3070, '{0:dd.MM.yyyy}', 3070, '{1}', {2}, '{3}', {4})", dt, za, tagKn, ft, st))
            ' The base calendar gets the same days, so every T940 check can be repeated against
            ' T942.
            Exec(String.Format("insert into T942_BasKal values ('01', 3070, '{0:dd.MM.yyyy}', '{1}', {2}, '{3}')", dt, za, tagKn, ft))
        Next
        Exec("insert into T941_BasKalKopf values ('01', 3070, 'Basis C')")
    End Sub

    <Fact>
    Public Sub CalendarDaysAreReadAndCounted()
        CalendarRows()
        Dim old As Object = SetGlobal("ZeitartArbeit", "C925A")
        Try
            ' The table argument may be given as "T940_Kalender", "T942" or "T940". A year with no
            ' days, or calendar 0, gives False.
            Assert.Equal((True, True, False, False), (TR.T940_CheckKalender("T940_Kalender", 3070, "2026"), TR.T940_CheckKalender("T942", 3070, "2026"),
                                                      TR.T940_CheckKalender("T940", 3070, "2027"), TR.T940_CheckKalender("T940", 0, "2026")))
            ' Working days: the work time type on Monday to Friday (the holiday counts too).
            Assert.Equal(5, TR.T940GetAT(3070, D("02.03.2026"), D("09.03.2026")))
            Assert.Equal(5, TR.T942GetAT(3070, D("02.03.2026"), D("09.03.2026")))
        Finally
            RestoreGlobal("ZeitartArbeit", old)
        End Try
        ' The day row keeps its own time type C925U.
        Assert.Equal("C925U", TR.T940GetTag(D("09.03.2026"), 3070)("T940_Zeitart"))
        Assert.Null(TR.T940GetTag(D("10.03.2026"), 3070))
        Assert.Equal("*", TR.T942GetTag(D("06.03.2026"), 3070)("T942_FeiertagID"))
        Assert.Null(TR.T942GetTag(D("06.03.2026"), 3071))
        ' Both ends are inclusive, so 02.03 to 09.03 gives 8 rows.
        Assert.Equal(8, TR.T940GetTage("T940", 3070, D("02.03.2026"), D("09.03.2026")).Rows.Count)
        ' A lowercase table name works, and 02.03 to 04.03 gives 3 base-calendar rows.
        Assert.Equal(3, TR.T940GetTage("t942", 3070, D("02.03.2026"), D("04.03.2026")).Rows.Count)
        Assert.Equal("Basis C", TR.T941Read(3070)("T941_Bez"))
        Assert.Null(TR.T941Read(3071))
    End Sub

    <Fact>
    Public Sub CalendarDaysAreSelectedByWeekdayAndHoliday()
        CalendarRows()
        ' The fragments are SQL conditions on the weekday column. Here they select Fridays (5) or
        ' Mondays (1).
        Dim kn As New Collection From {"T940_TagKn = 5", "T940_TagKn = 1"}
        ' The matching days are 02.03, 06.03 and 09.03. Excluding holidays drops 06.03 and leaves
        ' 2 rows.
        Dim t As DataTable = TR.T940GetTageTagKn("T940", 3070, D("02.03.2026"), D("09.03.2026"), kn, FTSelect.Excl)
        Assert.Equal(2, t.Rows.Count)
        ' Including holidays keeps all 3 rows.
        t = TR.T940GetTageTagKn("T940", 3070, D("02.03.2026"), D("09.03.2026"), kn, FTSelect.Incl)
        Assert.Equal(3, t.Rows.Count)
        ' Holidays only, with no fragments, gives just 06.03.
        t = TR.T940GetTageTagKn("T940", 3070, D("02.03.2026"), D("09.03.2026"), New Collection, FTSelect.Only)
        Assert.Equal(D("06.03.2026"), CDate(t.Rows(0)("T940_Datum")))
        Assert.Equal(1, t.Rows.Count)
        ' With no fragments and holidays excluded, the result is Nothing, not every non-holiday
        ' day.
        Assert.Null(TR.T940GetTageTagKn("T940", 3070, D("02.03.2026"), D("09.03.2026"), New Collection, FTSelect.Excl))
        Dim kn2 As New Collection From {"T942_TagKn = 6"}
        ' The fragment must name the column of the table chosen. T942_TagKn = 6 finds Saturday
        ' 07.03.
        Assert.Single(TR.T940GetTageTagKn("T942", 3070, D("02.03.2026"), D("09.03.2026"), kn2, FTSelect.Incl).Rows)
        ' A single day: the fragments do not apply.
        Assert.Single(TR.T940GetTageTagKn("T940", 3070, D("06.03.2026"), D("06.03.2026"), New Collection, FTSelect.Excl).Rows)
    End Sub

    <Fact>
    Public Sub CheckStatusIsWrittenAndEarlierErrorsAreFound()
        CalendarRows()
        ' The status '70' is on 03.03 itself. Asking for 03.03 gives False, so only days before
        ' the given date are checked.
        Assert.False(TR.T940PruefStatusFehler(D("03.03.2026"), 3070))
        ' From 04.03 the 03.03 status lies earlier, so True.
        Assert.True(TR.T940PruefStatusFehler(D("04.03.2026"), 3070))
        Assert.False(TR.T940PruefStatusFehler(D("04.03.2026"), 3071))
        ' Success returns an empty string. Only the named day is written, so 04.03 stays null.
        Assert.Equal("", TR.T940WritePruefStatus(D("02.03.2026"), 3070, "80", Nothing))
        Assert.Equal("80", Scalar("select T940_PruefStatus from T940_Kalender where T940_FirmaNr = '01' and T940_Nr = 3070 and T940_Datum = '02.03.2026'"))
        Assert.Equal(DBNull.Value, Scalar("select T940_PruefStatus from T940_Kalender where T940_FirmaNr = '01' and T940_Nr = 3070 and T940_Datum = '04.03.2026'"))
        ' 02.03 now carries '80', which lies before 03.03.
        Assert.True(TR.T940PruefStatusFehler(D("03.03.2026"), 3070))
        ' Passing Nothing stores an empty string rather than null, as the next query shows.
        Assert.Equal("", TR.T940WritePruefStatus(D("02.03.2026"), 3070, Nothing, Nothing))
        Assert.Equal("", Scalar("select T940_PruefStatus from T940_Kalender where T940_FirmaNr = '01' and T940_Nr = 3070 and T940_Datum = '02.03.2026'"))
    End Sub

    <Fact>
    Public Sub WorkDayOffsetsCountWorkingDaysBackAndForth()
        CalendarRows()
        ' Base calendar 1 in January 1990: every day a working day except Sundays.
        For i As Integer = 1 To 31
            Dim dt As New Date(1990, 1, i)
            ' These rows are removed again by the pre-1991 delete in CalendarRows.
            Exec(String.Format("insert into T942_BasKal values ('01', 1, '{0:dd.MM.yyyy}', 'C925A', 1, '{1}')", dt, If(dt.DayOfWeek = DayOfWeek.Sunday, "*", "")))
        Next
        ' 15.01.1990 is a Monday.
        Assert.Equal("12.01.1990", TR.T942_GetWorkDayOffSet("15.01.1990", -2))
        Assert.Equal("17.01.1990", TR.T942_GetWorkDayOffSet("15.01.1990", 2))
        ' Going forward five steps gives the 16th to the 20th. The 20th is a Saturday and counts
        ' as a working day.
        Assert.Equal("20.01.1990", TR.T942_GetWorkDayOffSet("15.01.1990", 5))
        ' An offset of 0 gives an empty string, not the start date.
        Assert.Equal("", TR.T942_GetWorkDayOffSet("15.01.1990", 0))
    End Sub

    ' -- 18. Planning periods
    <Fact>
    Public Sub PlanningPeriodsAreCreatedOnFirstReadAndClosed()
        ' Year 2091 keeps the generated periods away from any real ones. The delete makes sure the
        ' first read has to create the period.
        Exec("delete from T943_Periodenstamm where T943_FirmaNr = '01' and T943_Nr like '2091%'")
        ' The period is created on first read from the "yyyyMM" key.
        Dim r As DataRow = TR.T943Get("209103")
        Assert.NotNull(r)
        ' March 2091 gets 31 calendar days and 22 working days, and it starts open with
        ' T943_Abschluss 0.
        Assert.Equal((D("01.03.2091"), D("31.03.2091"), 22, 31, 0), (CDate(r("T943_PerVon")), CDate(r("T943_PerBis")), CInt(r("T943_ATage")), CInt(r("T943_KTage")), CInt(r("T943_Abschluss"))))
        Assert.Equal("demo", r("T943_User"))
        Assert.True(Math.Abs((CDate(r("T943_Anlage")) - Now).TotalMinutes) < 5)
        ' The call returns True while the period is open.
        Assert.True(TR.T943Abschluss("209103"))
        Exec("update T943_Periodenstamm set T943_Abschluss = 1 where T943_FirmaNr = '01' and T943_Nr = '209103'")
        ' Once T943_Abschluss is 1, the same call returns False.
        Assert.False(TR.T943Abschluss("209103"))
        Assert.Equal(1, CInt(TR.T943Get("209103")("T943_Abschluss")))
        ' A key without a month gives Nothing.
        Assert.Null(TR.T943Get("2091"))
        ' The period created by the first read already exists, so the insert is refused.
        Assert.False(TR.T943Insert(2091, 3))
        Assert.True(TR.T943Abschluss("209113"))
    End Sub

    ' -- 19. Order master lookups
    <Fact>
    Public Sub OrderMastersAreLookedUp()
        ' Every table here starts with a four-character prefix, so Substring(0, 4) builds the
        ' column names. TA25 is keyed by order kind and is cleared separately below.
        For Each t In {"TA18_Verfahren", "TA20_Artikel", "TA21_AuArt", "TA22_AuRueck", "TA27_Zuschlaege", "TA28_AusGrund", "TA29_Taetigkeit", "T954_Status"}
            Exec("delete from " & t & " where " & t.Substring(0, 4) & "_FirmaNr = '01' and " & t.Substring(0, 4) & "_Nr like 'C%'")
        Next
        Exec("delete from TA25_Zeitartermittlung where TA25_FirmaNr = '01' and TA25_AuArt like 'C%'")
        Exec("insert into TA18_Verfahren values ('01', 'CV', 'Drehen')")
        ' CA1 has type '1' and CA3 has type '3'. These decide which global parameter name TA21GetZ
        ' returns.
        Exec("insert into TA21_AuArt values ('01', 'CA1', 'Serie', '1'), ('01', 'CA3', 'Gemein', '3')")
        Exec("insert into TA22_AuRueck values ('01', 'CR', 'Rueck')")
        Exec("insert into TA25_Zeitartermittlung values ('01', 'CA1', 'akk', 'C925K')")
        Exec("insert into TA27_Zuschlaege values ('01', 'CZ', 'Schmutz')")
        Exec("insert into TA28_AusGrund values ('01', 'CG', 'Bruch')")
        Exec("insert into TA29_Taetigkeit values ('01', 'CT', 'Ruesten', 'C925R')")
        Exec("insert into T954_Status values ('01', 'C5', 'Fertig')")
        Assert.Equal("Drehen", TR.TA18GetTable("CV", Nothing).Rows(0)("TA18_Bez"))
        Dim clv As New CollectionVars("")
        ' Values are put in by column name, in upper case. The article number contains an
        ' apostrophe.
        clv.Put("CArt'1", "TA20_NR") : clv.Put("Welle", "TA20_BEZ") : clv.Put("CG", "TA20_ARTGR")
        Assert.True(TR.TA20Insert(clv, Nothing, Nothing))
        Dim a As DataRow = TR.TA20Get("CArt'1")
        ' The drawing number was not given and comes back as an empty string. The user column is
        ' filled by TA20Insert.
        Assert.Equal(("Welle", "CG", "", "demo"), (CStr(a("TA20_Bez")), CStr(a("TA20_ArtGr")), CStr(a("TA20_ZeichNr")), CStr(a("TA20_User"))))
        clv.Put("Anders", "TA20_BEZ")
        ' The result is not checked here. What matters is that an existing article keeps its
        ' description 'Welle'.
        TR.TA20Insert(clv, Nothing, Nothing)
        Assert.Equal("Welle", TR.TA20Get("CArt'1")("TA20_Bez"))
        Assert.True(TR.TA20Get("CX") Is Nothing And TR.TA21Get("CX") Is Nothing)
        Assert.Equal("Serie", TR.TA21Get("CA1")("TA21_Bez"))
        ' For type '1', "akk" and "zl" map to the names "ZeitartAkkord" and "ZeitartZeitlohn", and
        ' type '3' with "ea" gives "ZeitartGK". An unknown order kind gives "".
        Assert.Equal(("ZeitartAkkord", "ZeitartZeitlohn", "ZeitartGK", ""), (TR.TA21GetZ("CA1", "akk"), TR.TA21GetZ("CA1", "zl"),
                                                                          TR.TA21GetZ("CA3", "ea"), TR.TA21GetZ("CX", "akk")))
        Assert.Equal("Rueck", TR.TA22Get("CR")("TA22_Bez"))
        ' Time type and description lookups give "" when nothing is found, while T954GetText gives
        ' back the code itself ("C9").
        Assert.Equal(("C925K", "", "Schmutz", "", "Bruch", "C925R", "", "Fertig", "C9"),
                     (TR.TA25Get("CA1", "akk"), TR.TA25Get("CA1", "zl"), TR.TA27GetBez("CZ"), TR.TA27GetBez("CX"), TR.TA28GetBez("CG"),
                      TR.TA29GetZeitart("CT"), TR.TA29GetZeitart("CX"), TR.T954GetText("C5"), TR.T954GetText("C9")))
        Assert.Single(TR.T954GetAll().Select("T954_FirmaNr = '01' and T954_Nr = 'C5'"))
    End Sub

    ' -- 20. Help texts
    <Fact>
    Public Sub HelpTextsAreReadWithinTheUserRight()
        TextRows()
        Exec("delete from S990_Hilfe where S990_Sprachkz = 'C1'")
        ' CH2 has right level 10 and CH1 has 50. The last two columns are the main and detail text
        ' ids.
        Exec("insert into S990_Hilfe values ('CH2', 'C1', 10, 'Hilfe zwei', 'h2.htm', 'Zwei', 'CName', 'CDetail'), ('CH1', 'C1', 50, 'Hilfe eins', 'h1.htm', 'Eins', 'CMain', 'CKText')")
        ' Only CMain gets a TABLE text. CName has only an 'R' text.
        Exec("insert into S903_Sprache (S903_ID, S903_Sprachkn, S903_Text, S903_TextTyp) values ('CMain', 'C1', 'Hauptteil', 'TABLE')")
        Assert.Equal("Eins", TR.S990_Get("C1", "CH1")("S990_Bez"))
        ' A user right of 20 is below CH1's level 50, so nothing is returned.
        Assert.Null(TR.S990_Get("C1", "CH1", 20))
        ' The help number resolves to its description text. The first help number is CH1 without a
        ' right and CH2 with right 20, because CH1 needs 50.
        Assert.Equal(("Hilfe zwei", "", "CH1", "CH2", "h1.htm", "Zwei"), (TR.S990_GetHlpNr("C1", "CH2"), TR.S990_GetHlpNr("C1", "CH1", 20),
                     TR.S990_GetHlpNrFirst("C1"), TR.S990_GetHlpNrFirst("C1", 20), TR.S990_GetHlpFileName("C1", "CH1"), TR.S990_GetHlpBez("C1", "CH2")))
        ' Main and detail: the TABLE text of that id, else the id itself.
        Assert.Equal("Hauptteil", TR.S990_GetHlpMain("C1", "CH1"))
        ' CName has no TABLE text, only an 'R' one, so the id itself comes back.
        Assert.Equal("CName", TR.S990_GetHlpMain("C1", "CH2"))
        Assert.Equal("CDetail", TR.S990_GetHlpDetail("C1", "CH2"))
        ' An unknown help number gives an empty string.
        Assert.Equal("", TR.S990_GetHlpDetail("C1", "CH9"))
    End Sub

    ' -- 21. Leave accounts
    <Fact>
    Public Sub LeaveAccountsAreReadAndPlannedDaysSummed()
        Exec("delete from T946_Urlaubskonto where T946_FirmaNr = '01' and T946_PersNr between 3000 and 3999")
        Exec("delete from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 3080")
        Exec("insert into T910_Personalliste (T910_FirmaNr, T910_Nr, T910_Name, T910_Vorname) values ('01', 3080, 'Urlaub', 'Uta')")
        ' The upsert sets booking kind 'B' for '200100' and 'S' for '200010' without failing if
        ' these rows already exist.
        Exec("insert into T966_Urlaubsart (T966_FirmaNr, T966_Nr, T966_BuArt) values ('01', '200100', 'B'), ('01', '200010', 'S') " &
             "on conflict (T966_FirmaNr, T966_Nr) do update set T966_BuArt = excluded.T966_BuArt")
        ' The 2026 rows are in categories 020, 030 and 040. A 30-day row of kind '200010' and a
        ' row in 2027 are added as well.
        Exec("insert into T946_Urlaubskonto (T946_FirmaNr, T946_PersNr, T946_Datum, T946_Ulart, T946_Kategorie, T946_Ultage, T946_UlStd, T946_Jahr) values " &
             "('01', 3080, '10.03.2026', '200100', '020', 1, 8, 2026), ('01', 3080, '20.03.2026', '200100', '020', 1, 8, 2026), " &
             "('01', 3080, '21.03.2026', '200100', '030', 0.5, 4, 2026), ('01', 3080, '22.03.2026', '200100', '040', 1, 8, 2026), " &
             "('01', 3080, '23.03.2026', '200010', '020', 30, 240, 2026), ('01', 3080, '05.01.2027', '200100', '020', 1, 8, 2027)")
        ' The row of 10.03.2026 is found, with 8 hours.
        Assert.Equal(8D, CDec(TR.T946Get(3080, D("10.03.2026"))("T946_UlStd")))
        Assert.Null(TR.T946Get(3080, D("11.03.2026")))
        ' A row exists for 21.03, but its category is '030', and it is not returned.
        Assert.Null(TR.T946Get(3080, D("21.03.2026")))
        Dim g As DataRow = TR.T946GetGepl(3080, D("10.03.2026"))
        ' The planned sum is 1.5 days and 12 hours, so the 30-day '200010' row is not part of it.
        ' The person's name is joined in.
        Assert.Equal(("Urlaub", 1.5D, 12D), (CStr(g("T910_Name")), CDec(g("T946V_Gepl")), CDec(g("T946V_GeplStd"))))
        ' A person without leave rows gives Nothing.
        Assert.Null(TR.T946GetGepl(3081, D("10.03.2026")))
        ' The code tables, both ways.
        For Each code As String In {"200000", "200010", "200020", "200030", "200100", "200110", "200120", "200130"}
            ' Each listed code converts to the enum and back to the same string.
            Assert.Equal(code, TR.T966GetArt(TR.T966SetArt(code)))
        Next
        For Each code As String In {"010", "020", "030", "040", "050"}
            Assert.Equal(code, TR.T967GetKat(TR.T967SetKat(code)))
        Next
        Assert.Equal(("200100", "020", "S", "B"), (TR.T966GetArt(LeaveEntryKind.ulaGenommen), TR.T967GetKat(LeaveCategory.ulkTarif),
                                                 TR.T945GetBuArt(BookingKind.Saldo), TR.T945GetBuArt(BookingKind.Buchung)))
        ' "s" gives Saldo, so case is ignored. An unknown letter gives Buchung and Nothing gives
        ' undefined.
        Assert.Equal((BookingKind.Saldo, BookingKind.Buchung, BookingKind.undefined), (TR.T946SetBuArt("s"), TR.T946SetBuArt("X"), TR.T946SetBuArt(Nothing)))
        ' Unknown codes fall back to ulaGenommen and ulkTarif, which map to "200100" and "020".
        Assert.Equal((LeaveEntryKind.ulaGenommen, LeaveCategory.ulkTarif), (TR.T966SetArt("999"), TR.T967SetKat("999")))
    End Sub

    ' -- 22. Day groups and person time models
    <Fact>
    Public Sub DayGroupsAndPersonTimeModelsAreLookedUp()
        ModelRows()
        Assert.Equal(1, CInt(TR.T990Get("CW")("T990_5")))
        Assert.Null(TR.T990Get("CX"))
        ' The weekday is checked against the group's columns 1 to 7. Weekday 8, or an unknown
        ' group, gives False.
        Assert.Equal((True, False, True, False, False), (TR.T990FindGrp("CW", 1), TR.T990FindGrp("CW", 6), TR.T990FindGrp("CE", 7),
                                                         TR.T990FindGrp("CE", 8), TR.T990FindGrp("CX", 1)))
        Exec("delete from T991_ZMPerson where T991_FirmaNr = '01' and T991_PersNr between 3000 and 3999")
        ' Person 3090 has model C1 mapped to C2.
        Exec("insert into T991_ZMPerson values ('01', 3090, 'C1', 'C2')")
        ' A mapped model is replaced. A model without a mapping, or a person without rows, returns
        ' the model passed in unchanged.
        Assert.Equal(("C2", "C3", "C1"), (TR.T991Find(3090, "C1"), TR.T991Find(3090, "C3"), TR.T991Find(3091, "C1")))
    End Sub
End Class
