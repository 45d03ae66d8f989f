' Maintenance: version records and message counters, the generic XML writer with its logbook,
' the table helpers (backup, restore, scripts, create/delete, key checks). Rows of company 01,
' PersNr 6000-6999, keys and tables starting with F.
Public Class MaintenanceTests
    ''' <summary>
    ''' One T910 row for XML_InsertRecord. {0} takes the name, and company 01 with number 6001 forms
    ''' the key.
    ''' </summary>
    Private Const XmlT910 As String = "<NewDataSet><T910_Personalliste><T910_FirmaNr>01</T910_FirmaNr><T910_Nr>6001</T910_Nr><T910_Name>{0}</T910_Name></T910_Personalliste></NewDataSet>"

    Public Sub New()
        TestLib.Start()
    End Sub

    ''' <summary>
    ''' Each caller gets a fresh FX01_Test without rows or triggers left by other tests, such as the
    ''' deadlock trigger added further down.
    ''' </summary>
    Private Shared Sub MakeFX01()
        Exec("drop table if exists FX01_Test")
        Exec("create table FX01_Test (FX01_Nr integer primary key, FX01_Text varchar(30) not null, FX01_Wert numeric(18,4), FX01_Aenderung timestamp)")
    End Sub

    ''' <summary>
    ''' A new folder per call keeps the backup files of different tests apart. The trailing "/" lets
    ''' callers append a file name directly.
    ''' </summary>
    Private Shared Function TempDir() As String
        Dim d As String = IO.Path.Combine(IO.Path.GetTempPath(), "F_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(d)
        Return d & "/"
    End Function

    ''' <summary>
    ''' ExecSql returns a Collection of objects. Turning them into strings lets the xUnit Contains
    ''' checks compare texts.
    ''' </summary>
    Private Shared Function Texts(ByVal ACol As Collection) As List(Of String)
        Dim l As New List(Of String)
        For Each o As Object In ACol
            l.Add(CStr(o))
        Next
        Return l
    End Function

    ' --- Version, install line, message counters -------------------------------------------------

    <Fact>
    Public Sub VersionAndInstallLine()
        Exec("delete from SVER_Version where SVER_Name in ('DB', 'KUNDENKN', 'PARAMS')")
        Exec("delete from S995_Logbuch where S995_Typ = 'INSTALL'")
        Exec("insert into SVER_Version (SVER_Name, SVER_Nr, SVER_Update) values ('DB', 'F7.2', '01.12.2026 10:00:00'), ('KUNDENKN', 'F4711', null)")
        Dim d As Date = #1/1/2000#
        ' SVER_GetVersion returns SVER_Nr of the 'DB' row and sets the date passed by reference
        ' from its SVER_Update, read day-first. SVER_GetLine gives "" while no 'PARAMS' row
        ' exists.
        Assert.Equal("F7.2", TimeRecordData.SVER_GetVersion(d))
        Assert.Equal(#12/1/2026 10:00:00 AM#, d)
        Assert.Equal("F4711", TimeRecordData.SVER_GetKundenKn())
        Assert.Equal("", TimeRecordData.SVER_GetLine())

        ' First line: inserted, with one INSTALL row in the logbook; the second updates the text only.
        Assert.True(TimeRecordData.SVER_InsertLine("F line 1", #12/15/2026#, False))
        Assert.Equal("F line 1", TimeRecordData.SVER_GetLine())
        ' The given date lands in SVER_Update of the 'PARAMS' row. The logbook row carries company
        ' 01 and user demo, both set at start.
        Assert.Equal(#12/15/2026#, Scalar("select SVER_Update from SVER_Version where SVER_Name = 'PARAMS'"))
        Assert.Equal(1L, Scalar("select count(*) from S995_Logbuch where S995_Typ = 'INSTALL' and S995_FirmaNr = '01' and S995_BenId = 'demo'"))
        Assert.True(TimeRecordData.SVER_InsertLine("F line 2", #12/16/2026#, False))
        Assert.Equal("F line 2", TimeRecordData.SVER_GetLine())
        Assert.Equal(1L, Scalar("select count(*) from S995_Logbuch where S995_Typ = 'INSTALL'"))
    End Sub

    <Fact>
    Public Sub InstallLineResetClearsCountersAndMessages()
        Exec("delete from SVER_Version where SVER_Name in ('PARAMS', 'MSG_FA', 'MSG_FB')")
        Exec("delete from S000_Counter where S000_Typ = 'PRT'")
        Exec("insert into SVER_Version (SVER_Name, SVER_Nr, SVER_Text) values ('PARAMS', 'F9', 'alt'), ('MSG_FA', '1,1', null), ('MSG_FB', '1,2', null)")
        Exec("insert into S000_Counter (S000_FirmaNr, S000_Typ, S000_Cnt) values ('01', 'PRT', 5)")
        ' With True, SVER_InsertLine also empties SVER_Nr of 'PARAMS' and deletes the 'MSG_'
        ' counter rows and the 'PRT' counters, besides storing the new text.
        Assert.True(TimeRecordData.SVER_InsertLine("F neu", #12/15/2026#, True))
        Assert.Equal("F neu", TimeRecordData.SVER_GetLine())
        Assert.Equal("", Scalar("select SVER_Nr from SVER_Version where SVER_Name = 'PARAMS'"))
        Assert.Equal(0L, Scalar("select count(*) from SVER_Version where SVER_Name like 'MSG_F%'"))
        Assert.Equal(0L, Scalar("select count(*) from S000_Counter where S000_Typ = 'PRT'"))
    End Sub

    <Fact>
    Public Sub MessageCounterShowsThreeTimesPerVersion()
        Exec("delete from SVER_Version where SVER_Name in ('PARAMS', 'MSG_FMsg')")
        Exec("delete from T951_Buchungsdaten where T951_FirmaNr = '01' and T951_PersNr between 6000 and 6999")
        Exec("insert into T951_Buchungsdaten (T951_FirmaNr, T951_DatumTS, T951_PersNr, T951_TagId, T951_Satzart) values " &
             "('01', localtimestamp, 6001, current_date, 'K'), ('01', localtimestamp, 6002, current_date, 'K'), ('01', localtimestamp, 6003, current_date, 'N')")
        ' The value depends on all bookings in the table. The test therefore checks only a lower
        ' bound, and that removing the booking of 6002 lowers it by one.
        Dim v As Integer = TimeRecordData.ISN_Pers()
        Assert.True(v >= 2)
        Exec("delete from T951_Buchungsdaten where T951_FirmaNr = '01' and T951_PersNr = 6002")
        Assert.Equal(v - 1, TimeRecordData.ISN_Pers())
        v -= 1

        ' The row MSG_<name> holds "value,times shown" in SVER_Nr, where the value is ISN_Pers at
        ' the time of writing.
        Assert.True(TimeRecordData.SVCntMsgGet("FMsg"))
        TimeRecordData.SVCntMsgWrite("FMsg")
        Assert.Equal(v & ",1", Scalar("select SVER_Nr from SVER_Version where SVER_Name = 'MSG_FMsg'"))
        Assert.True(TimeRecordData.SVCntMsgGet("FMsg"))
        TimeRecordData.SVCntMsgWrite("FMsg")
        Assert.False(TimeRecordData.SVCntMsgGet("FMsg"))
        TimeRecordData.SVCntMsgWrite("FMsg")
        TimeRecordData.SVCntMsgWrite("FMsg")
        ' Further writes do not lift the count above 3.
        Assert.Equal(v & ",3", Scalar("select SVER_Nr from SVER_Version where SVER_Name = 'MSG_FMsg'"))

        ' After 30 days it is shown again; another version starts counting anew; a newer stored one never.
        Exec("update SVER_Version set SVER_Update = localtimestamp - interval '40 days' where SVER_Name = 'MSG_FMsg'")
        Assert.True(TimeRecordData.SVCntMsgGet("FMsg"))
        Exec("update SVER_Version set SVER_Nr = '" & (v - 1) & ",3', SVER_Update = localtimestamp where SVER_Name = 'MSG_FMsg'")
        Assert.True(TimeRecordData.SVCntMsgGet("FMsg"))
        TimeRecordData.SVCntMsgWrite("FMsg")
        ' Writing over the older value v-1 stores v and restarts the count at 1.
        Assert.Equal(v & ",1", Scalar("select SVER_Nr from SVER_Version where SVER_Name = 'MSG_FMsg'"))
        Exec("update SVER_Version set SVER_Nr = '" & (v + 1) & ",0', SVER_Update = localtimestamp - interval '40 days' where SVER_Name = 'MSG_FMsg'")
        Assert.False(TimeRecordData.SVCntMsgGet("FMsg"))
    End Sub

    ' --- Generic XML writer ------------------------------------------------------------------------

    <Fact>
    Public Sub XmlInsertRecordInsertsThenUpdatesAndLogs()
        ' Only the test's range of numbers and its logbook keys are removed, so other data stays.
        Exec("delete from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr between 6000 and 6999")
        Exec("delete from S995_Logbuch where S995_Key like 'F6001%'")
        Dim cmd As IDbCommand = Nothing
        Dim first As String = String.Format(XmlT910, "Falk")
        ' With cmd Nothing the call uses its own command, and "" means success. The import text is
        ' stored as given in S995_DatumImport, and the action names the table's prefix T910.
        Assert.Equal("", TimeRecordData.XML_InsertRecord("T910_Personalliste", "F6001", first, first, "15.12.2026 08:00:00", True, cmd, True))
        Assert.Equal("Falk", Scalar("select T910_Name from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 6001"))
        Dim second As String = String.Format(XmlT910, "Fink")
        Assert.Equal("", TimeRecordData.XML_InsertRecord("T910_Personalliste", "F6001", second, second, "15.12.2026 09:00:00", True, cmd, True))
        Assert.Equal("Fink", Scalar("select T910_Name from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 6001"))
        Assert.Equal(1L, Scalar("select count(*) from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 6001"))
        Assert.Equal(1L, Scalar("select count(*) from S995_Logbuch where S995_Key = 'F6001' and S995_Typ = 'KS' and S995_Aktion = 'INSERT T910' and S995_DatumImport = '15.12.2026 08:00:00' and S995_Text like '%Insert into T910_Personalliste%'"))
        Assert.Equal(1L, Scalar("select count(*) from S995_Logbuch where S995_Key = 'F6001' and S995_Typ = 'KS' and S995_Aktion = 'UPDATE T910' and S995_Text like '%Update T910_Personalliste%'"))

        ' Without AUpdate an existing key stays as it is and nothing is logged.
        Dim third As String = String.Format(XmlT910, "Fuchs")
        Assert.Equal("", TimeRecordData.XML_InsertRecord("T910_Personalliste", "F6001", third, third, "", False, cmd, True))
        Assert.Equal("Fink", Scalar("select T910_Name from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 6001"))
        ' Only the two rows from the first two calls exist.
        Assert.Equal(2L, Scalar("select count(*) from S995_Logbuch where S995_Key = 'F6001'"))
    End Sub

    ' In the caller's transaction the failed insert is undone alone: the update and both logbook rows stay.
    <Fact>
    Public Sub XmlInsertRecordInACallersTransaction()
        Exec("delete from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr between 6000 and 6999")
        Exec("delete from S995_Logbuch where S995_Key like 'F6001%'")
        ' The command carries a transaction the test opened. XML_InsertRecord leaves it open, and
        ' the test commits after both calls.
        Dim cmd As IDbCommand = SysVar.DBCon.CreateCommand()
        cmd.Transaction = SysVar.DBCon.BeginTransaction()
        For Each name As String In {"Falk", "Fink"}
            Dim xml As String = String.Format(XmlT910, name)
            Assert.Equal("", TimeRecordData.XML_InsertRecord("T910_Personalliste", "F6001", xml, xml, "", True, cmd, True))
        Next
        cmd.Transaction.Commit()
        Assert.Equal("Fink", Scalar("select T910_Name from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 6001"))
        Assert.Equal(2L, Scalar("select count(*) from S995_Logbuch where S995_Key = 'F6001' and S995_Aktion in ('INSERT T910', 'UPDATE T910')"))
    End Sub

    <Fact>
    Public Sub XmlInsertOverwritesOnlyWhenAskedAndReportsOtherErrors()
        MakeFX01()
        Dim sql As String = ""
        Dim xml As String = "<NewDataSet><FX01_Test><FX01_Nr>1</FX01_Nr><FX01_Text>{0}</FX01_Text><FX01_Wert>{1}</FX01_Wert></FX01_Test></NewDataSet>"
        ' The value "1,5" is stored as 1.5. sql is passed by reference and holds the statement
        ' that ran last.
        Assert.Equal("", TimeRecordData.XMLInsert("FX01_Test", String.Format(xml, "A", "1,5"), sql, Nothing, False, True))
        Assert.Equal(1.5D, CDec(Scalar("select FX01_Wert from FX01_Test where FX01_Nr = 1")))
        ' Duplicate key (2627): "2" without overwrite, the row stays; with overwrite it is updated.
        Assert.Equal("2", TimeRecordData.XMLInsert("FX01_Test", String.Format(xml, "B", "2"), sql, Nothing, False, True))
        Assert.Equal("A", Scalar("select FX01_Text from FX01_Test where FX01_Nr = 1"))
        Assert.Equal("", TimeRecordData.XMLInsert("FX01_Test", String.Format(xml, "B", "2"), sql, Nothing, True, True))
        Assert.Equal("B", Scalar("select FX01_Text from FX01_Test where FX01_Nr = 1"))
        ' After an overwrite, sql holds the update built from the XML elements.
        Assert.StartsWith(" Update FX01_Test Set", sql)
        ' A missing value (515) takes the same update branch.
        Assert.Equal("", TimeRecordData.XMLInsert("FX01_Test", "<NewDataSet><FX01_Test><FX01_Nr>1</FX01_Nr><FX01_Wert>7</FX01_Wert></FX01_Test></NewDataSet>", sql, Nothing, True, True))
        Assert.Equal(7D, CDec(Scalar("select FX01_Wert from FX01_Test where FX01_Nr = 1")))
        ' Any other error comes back as its text with the statement; nothing is written.
        Dim res As String = TimeRecordData.XMLInsert("FX01_Test", String.Format(xml.Replace(">1<", ">2<"), "C", "x1"), sql, Nothing, True, True)
        ' "x1" is no number for FX01_Wert. That error is neither of the two codes, so the Insert
        ' text comes back and row 2 is not written.
        Assert.Contains("Insert into FX01_Test", res)
        Assert.NotEqual("2", res)
        Assert.Equal(1L, Scalar("select count(*) from FX01_Test"))
        ' A deadlock is tried again; the insert that then goes through is no error.
        Exec("drop sequence if exists FX01_Lock")
        ' The sequence gives 1 only on the first insert, so the first attempt fails with code
        ' 40P01. The retry gets 2 and goes through.
        Exec("create sequence FX01_Lock")
        Exec("create or replace function FX01_Lock() returns trigger language plpgsql as $$ begin if nextval('FX01_Lock') = 1 then raise exception 'deadlock' using errcode = '40P01'; end if; return new; end $$")
        Exec("create trigger FX01_Lock before insert on FX01_Test for each row execute function FX01_Lock()")
        Assert.Equal("", TimeRecordData.XMLInsert("FX01_Test", String.Format(xml.Replace(">1<", ">3<"), "D", "4"), sql, Nothing, False, True))
        Assert.Equal("D", Scalar("select FX01_Text from FX01_Test where FX01_Nr = 3"))
    End Sub

    ' --- Backup and restore of a table ---------------------------------------------------------------

    <Fact>
    Public Sub BackupTableWritesXmlOfChangedRows()
        MakeFX01()
        ' The three change stamps lie before, inside and after the range used further down.
        Exec("insert into FX01_Test values (1, 'A', 1, '01.12.2026'), (2, 'B', 2, '10.12.2026'), (3, 'C', 3, '20.12.2026')")
        Dim dir As String = TempDir()
        ' Without a range, BackupTable writes all rows to FX01_Test.xml and the schema to
        ' FX01_Test.xsd in the given folder.
        TimeRecordData.BackupTable(dir, "FX01_Test")
        Assert.True(IO.File.Exists(dir & "FX01_Test.xsd"))
        Dim ds As New DataSet
        ds.ReadXml(dir & "FX01_Test.xml")
        Assert.Equal(3, ds.Tables("FX01_Test").Rows.Count)
        ' With from and to, only rows whose FX01_Aenderung lies between them are written,
        ' replacing the earlier file. Only row 2 qualifies.
        TimeRecordData.BackupTable(dir, "FX01_Test", "05.12.2026", "15.12.2026")
        ds = New DataSet
        ds.ReadXml(dir & "FX01_Test.xml")
        Assert.Equal(1, ds.Tables("FX01_Test").Rows.Count)
        Assert.Equal("B", ds.Tables("FX01_Test").Rows(0)("fx01_text"))
    End Sub

    <Fact>
    Public Sub RestoreTableInModes()
        MakeFX01()
        Exec("insert into FX01_Test values (1, 'A', 1, '01.12.2026'), (2, 'B', 2, '10.12.2026')")
        Dim dir As String = TempDir()
        ' The backup holds A and B. The changes after it give the restore something to undo.
        TimeRecordData.BackupTable(dir, "FX01_Test")
        Dim msg As String = ""
        Exec("update FX01_Test set FX01_Text = 'X' where FX01_Nr = 1")
        Exec("delete from FX01_Test where FX01_Nr = 2")

        ' Insert only: UpdateData meets the existing row (2627), XMLInsert then adds the missing one.
        Assert.True(TimeRecordData.RestoreTable("", dir, "FX01_Test", False, True, msg))
        ' The arguments after the table are delete-all and insert-only. msg gathers the error
        ' texts.
        Assert.Equal("B", Scalar("select FX01_Text from FX01_Test where FX01_Nr = 2"))
        Assert.Equal("X", Scalar("select FX01_Text from FX01_Test where FX01_Nr = 1"))
        ' Overwrite: existing rows take the values of the file.
        Exec("insert into FX01_Test values (3, 'C', 3, null)")
        ' Row 3 is not in the file and survives the overwrite, so three rows remain. With
        ' delete-all the table is emptied first, so row 3 goes.
        Assert.True(TimeRecordData.RestoreTable("", dir, "FX01_Test", False, False, msg))
        Assert.Equal("A", Scalar("select FX01_Text from FX01_Test where FX01_Nr = 1"))
        Assert.Equal(3L, Scalar("select count(*) from FX01_Test"))
        ' Delete all: exactly the rows of the file.
        Exec("update FX01_Test set FX01_Text = 'X'")
        Assert.True(TimeRecordData.RestoreTable("", dir, "FX01_Test", True, False, msg))
        Assert.Equal("A,B", Scalar("select string_agg(FX01_Text, ',' order by FX01_Nr) from FX01_Test"))
        Assert.Equal("", msg)
        ' No file: nothing to do.
        Assert.True(TimeRecordData.RestoreTable("", dir, "FX01_Keine", True, False, msg))
        ' A row the table no longer takes: the restore fails and says so, also when the caller's
        ' error display throws.
        Exec("alter table FX01_Test add check (FX01_Wert < 2) not valid")
        ' "not valid" adds the check without testing the existing rows, so only restoring row B
        ' with value 2 breaks it.
        Assert.False(TimeRecordData.RestoreTable("", dir, "FX01_Test", True, False, msg))
        Assert.Contains("FX01_Test - Update", msg)
        ' OnError is a shared event, so the MsgBox handler is removed in Finally to keep it away
        ' from other tests.
        Dim show As ContentFormatter.OnErrorEventHandler = Sub(a, ex, b, c) MsgBox(ex.Message)
        AddHandler ContentFormatter.OnError, show
        Try
            msg = ""
            Assert.False(TimeRecordData.RestoreTable("", dir, "FX01_Test", True, False, msg))
            Assert.Contains("FX01_Test - Update", msg)
        Finally
            RemoveHandler ContentFormatter.OnError, show
        End Try
    End Sub

    ' --- Scripts --------------------------------------------------------------------------------------

    <Fact>
    Public Sub ExecSqlRunsScriptInGoBlocksAndLogs()
        Exec("drop table if exists FX02_Test")
        Exec("delete from S995_Logbuch where S995_Typ = 'SQL' and S995_Text like '%FX02_%'")
        ' Lines reading "GO", in any case, split the script into blocks. The lines of a block are
        ' joined into one statement, so the two-line create table runs as one.
        Dim lines As String() = {"create table FX02_Test (FX02_Nr integer primary key,", " FX02_Text varchar(20))", "GO",
                                 "insert into FX02_Test values (1, 'Fa'), (2, 'Fb')", "go",
                                 "insert into FX02_Keine values (1)", "GO",
                                 "select * from FX02_Test order by FX02_Nr"}
        Dim ads As Object = Nothing
        ' ads is passed by reference and receives the last select as a DataTable. The returned
        ' texts are numbered per statement from 1, and the failed statement names the missing
        ' table in lower case.
        Dim info As List(Of String) = Texts(TimeRecordData.ExecSql(lines, ads))
        Assert.Contains("2. (2) Rows geändert", info)
        Assert.Contains(info, Function(x) x.StartsWith("3. ") AndAlso x.Contains("fx02_keine"))
        ' Only the failed statement is marked (twice: by the statement and by its block).
        Assert.Equal(2, info.FindAll(Function(x) x = "FF0000").Count)
        Assert.DoesNotContain("true", info)
        Dim dt As DataTable = CType(ads, DataTable)
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("Fb", dt.Rows(1)("FX02_Text"))
        Assert.Equal(3L, Scalar("select count(*) from S995_Logbuch where S995_Typ = 'SQL' and S995_Text like '%FX02_%'"))
        ' S995_Aktion holds the first 15 characters of the statement and S995_Key the whole
        ' statement. Quotes are doubled only inside this SQL literal.
        Assert.Equal(1L, Scalar("select count(*) from S995_Logbuch where S995_Typ = 'SQL' and S995_Aktion = 'insert into FX0' and S995_Key = 'insert into FX02_Test values (1, ''Fa''), (2, ''Fb'')'"))
        ' A statement spread over lines keeps its words apart.
        info = Texts(TimeRecordData.ExecSql({"update FX02_Test", "set FX02_Text = 'Fc' where FX02_Nr = 2"}, ads))
        Assert.Contains("1. (1) Rows geändert", info)
        ' The joined lines keep "FX02_Test" and "set" apart, so the update finds its one row.
        Assert.Equal("Fc", Scalar("select FX02_Text from FX02_Test where FX02_Nr = 2"))
    End Sub

    ' --- Create and delete tables -----------------------------------------------------------------------

    <Fact>
    Public Sub CreateTableTmpMakesNumberedTable()
        Dim name As String = "FT01"
        ' CreateTableTmp builds FT01 with columns FT01_User, FT01_Num1 and FT01_Date1. The running
        ' number FT01_LfdNr is filled on insert, giving 1 and 2 here.
        Assert.True(TimeRecordData.CreateTableTmp(name, True))
        Exec("insert into FT01 (FT01_User, FT01_Num1, FT01_Date1) values ('F', 1.5, '15.12.2026 10:00:00'), ('F', 2, null)")
        Assert.Equal(2L, Scalar("select max(FT01_LfdNr) from FT01"))
        Assert.True(ContentFormatter.TableExists(name))
        ' Again: dropped and made anew.
        Assert.True(TimeRecordData.CreateTableTmp(name))
        Assert.Equal(0L, Scalar("select count(*) from FT01"))
        Exec("drop table FT01")
        Assert.False(ContentFormatter.TableExists(name))
    End Sub

    <Fact>
    Public Sub CreateTableWithKeyThenDeleteKeyedRow()
        Exec("drop table if exists FX03_Test")
        Dim name As String = "FX03_Test"
        ' fields maps column name to type text, and keys maps key column to value. The key columns
        ' form the primary key in the order they were put.
        Dim fields As New CollectionVars
        fields.Put("varchar(20)", "FX03_Text")
        fields.Put("int not null", "FX03_Nr")
        fields.Put("varchar(5) not null", "FX03_Typ")
        Dim keys As New CollectionVars
        keys.Put("1", "FX03_Nr")
        keys.Put("A", "FX03_Typ")
        Assert.True(TimeRecordData.CreateTable(name, fields, keys, False))
        Dim pk As DataColumn() = TimeRecordData.GetDataSource("select * from FX03_Test").PrimaryKey
        Assert.Equal({"fx03_nr", "fx03_typ"}, pk.Select(Function(c) c.ColumnName.ToLower()).ToArray())

        ' The table exists: CreateTable without ADelTab deletes the row of the given key only.
        Exec("insert into FX03_Test values ('x', 1, 'A'), ('y', 1, 'B'), ('z', 2, 'A')")
        ' The row with Nr 1 and Typ A, 'x', is the only one deleted.
        Assert.True(TimeRecordData.CreateTable(name, fields, keys, False))
        Assert.Equal("y,z", Scalar("select string_agg(FX03_Text, ',' order by FX03_Text) from FX03_Test"))
        ' Typ B with Nr 1 makes DeleteTable remove 'y'.
        keys.Put("B", "FX03_Typ")
        Assert.True(TimeRecordData.DeleteTable(name, keys))
        Assert.Equal("z", Scalar("select string_agg(FX03_Text, ',' order by FX03_Text) from FX03_Test"))
        ' A number as key value; a key without value is not filtered on; no key empties the table.
        Exec("insert into FX03_Test values ('x', 1, 'A'), ('y', 1, 'B'), ('w', 3, 'A')")
        keys.Put(3, "FX03_Nr")
        keys.Put("A", "FX03_Typ")
        ' Nr 3 with Typ A removes 'w'. Then Nr 1 with an empty Typ removes both 'x' and 'y',
        ' leaving 'z'.
        Assert.True(TimeRecordData.DeleteTable(name, keys))
        keys.Put("1", "FX03_Nr")
        keys.Put("", "FX03_Typ")
        Assert.True(TimeRecordData.DeleteTable(name, keys))
        Assert.Equal("z", Scalar("select string_agg(FX03_Text, ',' order by FX03_Text) from FX03_Test"))
        ' An empty key set deletes every row.
        Assert.True(TimeRecordData.CreateTable(name, fields, New CollectionVars, False))
        Assert.Equal(0L, Scalar("select count(*) from FX03_Test"))
    End Sub

    ' --- Key check, raw select, row fields, audit columns, hours status ------------------------------------

    <Fact>
    Public Sub U952UpdateStatusSetsStatusOfOneDay()
        Exec("delete from U952_Stunden where U952_FirmaNr = '01' and U952_PersNr between 6000 and 6999")
        Exec("insert into U952_Stunden (U952_FirmaNr, U952_Datum, U952_PersNr, U952_Status, U952_Aenderung, U952_User) values ('01', '15.12.2026', 6001, 0, null, 'x'), ('01', '16.12.2026', 6001, 0, null, 'x')")
        ' Only the row of the given day changes: status 2, user demo and today's change date. The
        ' next day keeps status 0.
        TimeRecordData.U952_UpdateStatus(#12/15/2026#, 6001, 2)
        Assert.Equal("2,0", Scalar("select string_agg(U952_Status::text, ',' order by U952_Datum) from U952_Stunden where U952_FirmaNr = '01' and U952_PersNr = 6001"))
        Assert.Equal("demo", Scalar("select U952_User from U952_Stunden where U952_FirmaNr = '01' and U952_PersNr = 6001 and U952_Datum = '15.12.2026'"))
        Assert.Equal(Today, Scalar("select U952_Aenderung from U952_Stunden where U952_FirmaNr = '01' and U952_PersNr = 6001 and U952_Datum = '15.12.2026'"))
    End Sub

    <Fact>
    Public Sub CheckRecordKeyAndRowHelpers()
        Exec("delete from U952_Stunden where U952_FirmaNr = '01' and U952_PersNr between 6000 and 6999")
        Exec("insert into U952_Stunden (U952_FirmaNr, U952_Datum, U952_PersNr, U952_Status, U952_Aenderung, U952_User) values ('01', '15.12.2026', 6001, 3, null, 'x')")
        Dim keys As New CollectionVars
        keys.Put("01", "U952_FirmaNr")
        keys.Put("15.12.2026", "U952_Datum")
        keys.Put(6001, "U952_PersNr")
        Dim view As String = "U952_Stunden"
        ' CheckRecordKey is True when a row with all the key values exists in the view. With
        ' PersNr 6002 there is none.
        Assert.True(TimeRecordData.CheckRecordKey(view, keys))
        keys.Put(6002, "U952_PersNr")
        Assert.False(TimeRecordData.CheckRecordKey(view, keys))

        Dim dt As DataTable = TimeRecordData.GetDataSource("select * from U952_Stunden where U952_FirmaNr = '01' and U952_PersNr = 6001")
        Assert.Equal(1, dt.Rows.Count)
        ' GetFieldRow returns the field as text, and "0" for a column the row does not have.
        Assert.Equal("3", TimeRecordData.GetFieldRow(dt.Rows(0), "U952_Status"))
        Assert.Equal("0", TimeRecordData.GetFieldRow(dt.Rows(0), "U952_Keine"))
    End Sub

    <Fact>
    Public Sub SetdbdateStampsNewAndChangedRows()
        Dim dt As New DataTable("FX04_Test")
        dt.Columns.Add("FX04_Nr", GetType(Integer))
        dt.Columns.Add("FX04_Anlage", GetType(Date))
        dt.Columns.Add("FX04_Aenderung", GetType(Date))
        dt.Columns.Add("FX04_User", GetType(String))
        dt.Rows.Add(1, #1/1/2020#, #1/1/2020#, "alt")
        dt.Rows.Add(2, #1/1/2020#, #1/1/2020#, "alt")
        ' AcceptChanges makes both rows Unchanged. Afterwards row 2 is Modified and row 3 Added.
        dt.AcceptChanges()
        dt.Rows(1)("FX04_Nr") = 20
        dt.Rows.Add(3, DBNull.Value, DBNull.Value, DBNull.Value)
        ' Setdbdate stamps by row state. Unchanged rows are left alone, Modified rows get
        ' FX04_Aenderung and FX04_User, and Added rows also get FX04_Anlage. The user is demo, set
        ' at start.
        TimeRecordData.Setdbdate(dt)
        Assert.Equal("alt", dt.Rows(0)("FX04_User"))
        Assert.Equal(#1/1/2020#, dt.Rows(1)("FX04_Anlage"))
        Assert.Equal(Today, CDate(dt.Rows(1)("FX04_Aenderung")).Date)
        Assert.Equal("demo", dt.Rows(1)("FX04_User"))
        Assert.Equal(Today, CDate(dt.Rows(2)("FX04_Anlage")).Date)
        Assert.Equal(Today, CDate(dt.Rows(2)("FX04_Aenderung")).Date)
        Assert.Equal("demo", dt.Rows(2)("FX04_User"))
        ' A row deleted before saving is passed over; the rows after it are still stamped.
        dt.Rows(1)("FX04_Aenderung") = #1/1/2020#
        dt.Rows(1)("FX04_User") = "alt"
        dt.AcceptChanges()
        ' Delete marks row 0 as Deleted but keeps it in Rows until AcceptChanges, so Rows(1) is
        ' still the second row.
        dt.Rows(0).Delete()
        dt.Rows(1)("FX04_Nr") = 21
        TimeRecordData.Setdbdate(dt)
        Assert.Equal(Today, CDate(dt.Rows(1)("FX04_Aenderung")).Date)
        Assert.Equal("demo", dt.Rows(1)("FX04_User"))
    End Sub
End Class
