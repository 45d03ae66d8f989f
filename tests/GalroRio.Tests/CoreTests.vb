' Start-up, configuration and the database core, as a calling program uses them.
' Rows: company '01', PersNr / T910_Nr 1000-1999, text ids starting with 'A'.
Imports System.Globalization
Imports System.IO
Imports System.Threading

''' <summary>
''' Each Fact below runs on a fresh instance in xUnit, so the constructor's cleanup runs before
''' every test, and the two lists start empty each time.
''' </summary>
Public Class CoreTests
    ''' <summary>
    ''' Holds only the texts passed to OnLog. SQLDirectResultsAndLogLevels counts these entries to
    ''' check which statements each SQL log level writes.
    ''' </summary>
    Private ReadOnly logs As New List(Of String)
    Private ReadOnly errors As New List(Of String)

    ''' <summary>
    ''' Deletes every row in the test ranges (company '01', numbers 1000-1999, ids starting with
    ''' 'A') from the six tables, then inserts the same three staff rows. Each test therefore starts
    ''' from a known state, whatever an earlier test left behind.
    ''' </summary>
    Public Sub New()
        TestLib.Start()
        Exec("delete from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr between 1000 and 1999")
        Exec("delete from T900_GlobalParam where T900_FirmaNr = '01' and T900_FieldName like 'A%'")
        Exec("delete from T945_Gleitzeitkonto where T945_PersNr between 1000 and 1999")
        Exec("delete from T946_Urlaubskonto where T946_PersNr between 1000 and 1999")
        Exec("delete from T966_Urlaubsart where T966_FirmaNr = '01' and T966_Nr like 'A%'")
        Exec("delete from T951_Buchungsdaten where T951_PersNr between 1000 and 1999")
        ' 1001 and 1003 have assignment AZ1 and 1002 has AZ2. This split is what the assignment
        ' filters later return. 1003 is the only row with T910_GlKontoTyp '0'.
        Exec("insert into T910_Personalliste (T910_FirmaNr, T910_Nr, T910_Name, T910_Vorname, T910_Zuordnung, T910_GlKontoTyp, T910_Aktiv) values " &
             "('01', 1001, 'Ahrens', 'Anna', 'AZ1', '1', 1), ('01', 1002, 'Abel', 'Arno', 'AZ2', '1', 1), ('01', 1003, 'Adam', 'Alf', 'AZ1', '0', 1)")
        ' A log level of 0 means SQLDirect writes no SQL log unless a test raises it. The empty
        ' assignment stops an earlier test's assignment from filtering the staff queries.
        SysVar.G_LogSql = 0
        SystemConfig.G_User.Zuordnung = ""
    End Sub

    ''' <summary>
    ''' Wraps the arguments, in order, in a 1-based VB Collection. These are the positional lists
    ''' (tables, fields, values, operators) that GetData, ExecuteSql and SqlSetWhereIns take. For
    ''' example, Cl("01", "1001") gives items 1 and 2.
    ''' </summary>
    Private Shared Function Cl(ParamArray AItems() As Object) As Collection
        Dim c As New Collection
        For Each o As Object In AItems
            c.Add(o)
        Next
        Return c
    End Function

    ''' <summary>
    ''' Joins the items upper-cased with commas, so comparisons do not depend on the case the
    ''' metadata comes back in. For example, a collection of "t910_firmanr" and "T910_Nr" gives
    ''' "T910_FIRMANR,T910_NR".
    ''' </summary>
    Private Shared Function Names(ByVal ACl As Collection) As String
        Dim s As New List(Of String)
        For Each o As Object In ACl
            s.Add(CStr(o).ToUpperInvariant())
        Next
        Return String.Join(",", s)
    End Function

    ''' <summary>
    ''' Matches the signature of ContentFormatter.OnLog and keeps only the text. The log type is not
    ''' checked.
    ''' </summary>
    Private Sub OnLog(ByVal Sender As Object, ByVal ALogType As String, ByVal ALogText As String)
        logs.Add(ALogText)
    End Sub

    ''' <summary>
    ''' Matches ContentFormatter.OnError and records only the exception message. The SQL and the
    ''' message number are ignored.
    ''' </summary>
    Private Sub OnError(ByVal Sender As Object, ByVal e As Exception, ByVal ASql As String, ByVal AMsgNr As String)
        errors.Add(e.Message)
    End Sub

    ''' <summary>
    ''' Points the system path at the example directory and asserts that Init returns an empty text,
    ''' which means success. The log level is reset afterwards because the ini can set it: LogSQL=30
    ''' gives G_LogSql 30 in IniKeysErrorsAndLogFiles.
    ''' </summary>
    Private Shared Sub Restart()
        SysVar.Gs_SYSTEMPATH = TestLib.ExampleDir & "/"
        Assert.Equal("", SystemConfig.Init())
        SysVar.G_LogSql = 0
    End Sub

    Private Shared Function NewDir() As String
        ' A GUID in "N" format gives each call its own folder, so repeated or parallel runs never
        ' share ini or log files. The caller deletes the folder.
        Dim d As String = Path.Combine(Path.GetTempPath(), "A_core_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ' Job 1: start-up from ksmain.ini as the example does; the start registers the collections that
    ' GetReferenz substitutes.
    <Fact>
    Public Sub StartUpReadsIniAndRegistersVariables()
        Restart()
        Assert.Equal("ADV", SysVar.DBConTyp)
        ' The main connection string is built from the ini's server, user, password and database
        ' keys, with the fixed spacing shown, including two spaces after "User ID".
        Assert.Equal("Data Source = " & SystemConfig.GCLV_Global.GetValue("DBSERVER") & "; User ID  = ks; Password = ks; Initial Catalog=ksmaster",
                     SysVar.DBConnectionString)
        Assert.Equal("01", SysVar.Gs_Company)
        Assert.Equal("demo", SystemConfig.GCLV_Global.GetValue("G_USERID"))
        ' The lib and log paths are the system path plus a subfolder ending in a backslash, even
        ' though the system path itself ends in "/".
        Assert.Equal(SysVar.Gs_SYSTEMPATH & "lib\", SysVar.Gs_LIBPATH)
        Assert.Equal(SysVar.Gs_SYSTEMPATH & "log\", SysVar.Gs_LOGPATH)
        Assert.Equal(Net.Dns.GetHostName(), SysVar.G_HostName)
        ' G_HostIP must be a dotted four-number address.
        Assert.Matches("^\d+\.\d+\.\d+\.\d+$", SysVar.G_HostIP)
        Assert.Equal("DEU", SystemConfig.GetLanguage())
        Assert.Equal(".", SysVar.G_SepDate)
        ' Every start registers the five collections once.
        Restart()
        ' The count is still five after a second Restart, so Init replaces the registrations
        ' instead of adding a second set. GCL_Vars("Msg") is the same object as GCLV_Msg.
        Assert.Equal(5, SystemConfig.GCL_Vars.Count)
        Assert.Same(SystemConfig.GCLV_Msg, SystemConfig.GCL_Vars("Msg"))
        ' GetReferenz replaces the quoted names G_COMPNR and G_USERID with their values from the
        ' registered collections. It joins the row's values with a space: company "01" and user
        ' "demo" give "01 demo".
        Assert.Equal("01 demo", TimeRecordData.GetReferenz("select 'G_COMPNR' as a, 'G_USERID' as b"))
    End Sub

    ' Job 1: the ini keys, a bad line, a missing file with its ErrLog, and one log file per start
    ' date and group.
    <Fact>
    Public Sub IniKeysErrorsAndLogFiles()
        Dim d As String = NewDir()
        Try
            Directory.CreateDirectory(Path.Combine(d, "lib"))
            Dim ini As String = Path.Combine(d, "lib", "ksmain.ini")
            ' The lines cover each parsing rule. A line starting with "#" is skipped. DBPW=a=b
            ' splits at the first "=", giving password "a=b". The trailing "# comment" is cut from
            ' LastUser, leaving "xy". DBServer and DBDataSource are joined with a backslash into
            ' "srv\inst".
            File.WriteAllLines(ini, {"# test", "DBConTyp=ADV", "DBServer=srv", "DBDataSource=inst", "DBName=kdb", "DBUser=u", "DBPW=a=b",
                                     "DBERP_ConTyp=SQL", "DBERP_Name=erp", "LastCompany=07", "LastUser=xy # comment", "LogSQL=30"})
            SysVar.Gs_SYSTEMPATH = d & "/"
            Assert.Equal("", SystemConfig.Init())
            Assert.Equal("ADV", SysVar.DBConTyp)
            Assert.Equal("Data Source = srv\inst; User ID  = u; Password = a=b; Initial Catalog=kdb", SysVar.DBConnectionString)
            ' No ERP server is given, so the ERP string has an empty Data Source and only the ERP
            ' database name.
            Assert.Equal("Data Source = ; Initial Catalog=erp", SysVar.DBConnectionStringERP)
            Assert.Equal("SQL", SysVar.DBConTypERP)
            Assert.Equal("07", SysVar.Gs_Company)
            Assert.Equal("xy", SystemConfig.GCLV_Global.GetValue("G_USERID"))
            Assert.Equal(30, SysVar.G_LogSql)
            ' A value that does not convert stops the reading and the connection setup.
            File.WriteAllLines(ini, {"DBConTyp=ADV", "DBName=other", "ShowFieldName=kein", "LastCompany=08"})
            ' Init returns a text naming the offending line. LastCompany=08, which comes after
            ' that line, is never applied. The DBName "other" also never reaches the connection
            ' string, which still ends in kdb.
            Assert.Equal("Fehler in ksmain.ini in Line: ShowFieldName=kein", SystemConfig.Init())
            Assert.Equal("07", SysVar.Gs_Company)
            Assert.EndsWith("Initial Catalog=kdb", SysVar.DBConnectionString)
            File.Delete(ini)
            Assert.StartsWith("IniFile ksmain.ini not found", SystemConfig.Init())
            ' Both Init errors, the bad line and the missing file, land in one ErrLog file inside
            ' the log folder's "l_" subfolder. The search therefore covers all subdirectories.
            Dim errLog As String() = Directory.GetFiles(d, "ErrLog_*.txt", SearchOption.AllDirectories)
            Assert.Single(errLog)
            Assert.Contains("IniFile ksmain.ini not found", File.ReadAllText(errLog(0)))
            Assert.Contains("Fehler in ksmain.ini in Line: ShowFieldName=kein", File.ReadAllText(errLog(0)))
            Assert.StartsWith(Path.Combine(d, "log", "l_"), errLog(0))

            ' Moving the log path shows that MsgLog and WriteLog write under Gs_LOGPATH, not under
            ' the system path.
            SysVar.Gs_LOGPATH = d & "/grp/"
            ' MsgLog writes a header line: start time, host, user "demo", two spaces, "--", then
            ' the text. WriteLog appends only the text. Both calls use group AGrp and so share one
            ' file, while BGrp gets its own.
            SystemConfig.MsgLog("A-erste", "AGrp", Diagnostics.EventLogEntryType.Information)
            SystemConfig.WriteLog("A-zweite", "AGrp")
            SystemConfig.WriteLog("A-dritte", "BGrp")
            ' The folder and file names come from the start date formatted with "_" separators and
            ' spaces replaced by underscores. For group AGrp this gives
            ' grp/l_<stamp>/AGrp_<stamp>.txt.
            Dim stamp As String = DaltetecHelper.GetDate(2, SysVar.G_DATESTART, "_", "_", False).Replace(" ", "_")
            Dim f As String = Path.Combine(d, "grp", "l_" & stamp, "AGrp_" & stamp & ".txt")
            Dim lines As String() = File.ReadAllLines(f)
            Assert.Equal(2, lines.Length)
            Assert.Equal(SysVar.G_DATESTART.ToString & " " & SysVar.G_HostName & " demo  --  A-erste", lines(0))
            Assert.Equal("A-zweite", lines(1))
            Assert.True(File.Exists(Path.Combine(d, "grp", "l_" & stamp, "BGrp_" & stamp & ".txt")))
        Finally
            ' Restart runs even when an assertion fails, so later tests get the example
            ' configuration back before the temporary folder is removed.
            Restart()
            Directory.Delete(d, True)
        End Try
    End Sub

    ' Job 1: the calendar week rule from T900 CALWEEKRULE through ksfc_T900GetValue.
    <Fact>
    Public Sub SetWeekRuleReadsGlobalParameter()
        Try
            Restart()
            ' Deleting first guarantees exactly one CALWEEKRULE row for company '01' before the
            ' insert.
            Exec("delete from T900_GlobalParam where T900_FirmaNr = '01' and T900_FieldName = 'CALWEEKRULE'")
            Exec("insert into T900_GlobalParam (T900_FirmaNr, T900_FieldName, T900_Value) values ('01', 'CALWEEKRULE', '1')")
            ' SetWeekRule reads the parameter and sets the CalendarWeekRule of the current
            ' thread's culture. '1' gives FirstFullWeek here and '0' gives FirstDay, matching the
            ' numbers of .NET's CalendarWeekRule enum.
            SystemConfig.SetWeekRule()
            Assert.Equal(CalendarWeekRule.FirstFullWeek, Thread.CurrentThread.CurrentCulture.DateTimeFormat.CalendarWeekRule)
            Exec("update T900_GlobalParam set T900_Value = '0' where T900_FirmaNr = '01' and T900_FieldName = 'CALWEEKRULE'")
            SystemConfig.SetWeekRule()
            Assert.Equal(CalendarWeekRule.FirstDay, Thread.CurrentThread.CurrentCulture.DateTimeFormat.CalendarWeekRule)
            ' A value other than 0, 1 or 2 leaves the rule.
            Exec("update T900_GlobalParam set T900_Value = 'x' where T900_FirmaNr = '01' and T900_FieldName = 'CALWEEKRULE'")
            ' 'x' is not 0, 1 or 2, so the rule set by the previous call, FirstDay, stays.
            SystemConfig.SetWeekRule()
            Assert.Equal(CalendarWeekRule.FirstDay, Thread.CurrentThread.CurrentCulture.DateTimeFormat.CalendarWeekRule)
        Finally
            ' Removes the parameter and restarts, so later tests do not inherit the changed week
            ' rule.
            Exec("delete from T900_GlobalParam where T900_FirmaNr = '01' and T900_FieldName = 'CALWEEKRULE'")
            Restart()
        End Try
    End Sub

    ' Job 2: open and close a connection, and commands with and without a transaction.
    <Fact>
    Public Sub OpenCloseAndCommands()
        Dim con As IDbConnection = Nothing
        ' DBOpen takes the connection by reference. It returns an empty text and leaves an open
        ' connection in con.
        Assert.Equal("", ContentFormatter.DBOpen(con, SysVar.DBConnectionString, "ADV"))
        Assert.Equal(ConnectionState.Open, con.State)
        ' DBClose also sets the caller's variable to Nothing, which the next DBOpen calls rely on.
        ContentFormatter.DBClose(con)
        Assert.Null(con)
        ' A wrong password gives an error text and leaves con as Nothing, not a half-open object.
        Assert.NotEqual("", ContentFormatter.DBOpen(con, SysVar.DBConnectionString.Replace("Password = ks", "Password = falsch"), "ADV"))
        Assert.Null(con)
        ' An unknown connection type "XYZ" also returns a non-empty text.
        Assert.NotEqual("", ContentFormatter.DBOpen(con, SysVar.DBConnectionString, "XYZ"))

        ' The transaction is opened on the shared SysVar.DBCon. CreateSqlCon(trans) binds the
        ' command to it, so the insert is counted before Rollback and gone after it.
        Dim trans As IDbTransaction = SysVar.DBCon.BeginTransaction()
        Dim cmd As IDbCommand = ContentFormatter.CreateSqlCon(trans)
        Assert.Same(trans, cmd.Transaction)
        Assert.Equal("", ContentFormatter.SQLDirect("insert into T910_Personalliste (T910_FirmaNr, T910_Nr, T910_Name) values ('01', 1010, 'Atrans')", "A", cmd))
        Assert.Equal(1L, Scalar("select count(*) from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 1010"))
        trans.Rollback()
        Assert.Equal(0L, Scalar("select count(*) from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 1010"))
        ' Without a transaction, the command runs on the shared connection and the insert stays.
        ' The constructor's delete of 1000-1999 removes it before the next test.
        cmd = ContentFormatter.CreateSqlCon()
        Assert.Same(SysVar.DBCon, cmd.Connection)
        Assert.Equal("", ContentFormatter.SQLDirect("insert into T910_Personalliste (T910_FirmaNr, T910_Nr, T910_Name) values ('01', 1010, 'Aohne')", "A", cmd))
        Assert.Equal("Aohne", Scalar("select T910_Name from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 1010"))
    End Sub

    ' Job 3: both forms of GetDataSql, with a command of the caller and with an error text.
    <Fact>
    Public Sub GetDataSqlForms()
        Dim sql As String = "select * from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr between 1000 and 1999 order by T910_Nr"
        Dim da As Object = Nothing
        Dim cmd As Object = ContentFormatter.CreateSqlCon()
        ' The four-argument form runs on the caller's command, fills da by reference and names the
        ' table after its first argument.
        Dim ds As DataSet = ContentFormatter.GetDataSql("T910", sql, da, cmd)
        Assert.Equal(3, ds.Tables("T910").Rows.Count)
        ' The seven-argument form takes a connection and a connection type. With ORDER BY T910_Nr,
        ' row 1 (zero-based) is 1002, "Abel".
        ds = ContentFormatter.GetDataSql("T910", sql, da, SysVar.DBCon, "ADV", Nothing, "")
        Assert.Equal("Abel", ds.Tables("T910").Rows(1)("T910_Name"))
        ' msg starts non-empty. When the table is missing, GetDataSql returns Nothing and writes
        ' the database's error into msg. PostgreSQL reports the unquoted name in lower case.
        Dim msg As String = "true"
        Assert.Null(ContentFormatter.GetDataSql("T910", "select * from T910_Keine", Nothing, Nothing, msg))
        Assert.Contains("t910_keine", msg)
    End Sub

    ' Job 3: SQLDirect's return texts and its SQL log levels through OnLog.
    <Fact>
    Public Sub SQLDirectResultsAndLogLevels()
        ' The events are shared, so the handlers are removed in Finally. Otherwise later tests
        ' would keep adding to this instance's lists.
        AddHandler ContentFormatter.OnLog, AddressOf OnLog
        AddHandler ContentFormatter.OnError, AddressOf OnError
        Try
            Dim ins As String = "insert into T910_Personalliste (T910_FirmaNr, T910_Nr, T910_Name) values ('01', 1011, 'Alog')"
            Dim sel As String = "select count(*) from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr between 1011 and 1019"
            ' At level 30 only the insert is logged. Both calls return an empty text, so logs
            ' holds just ins.
            SysVar.G_LogSql = 30
            Assert.Equal("", ContentFormatter.SQLDirect(ins, "A", Nothing))
            Assert.Equal("", ContentFormatter.SQLDirect(sel, "A", Nothing))
            Assert.Equal({ins}, logs.ToArray())
            SysVar.G_LogSql = 10
            ' At level 10 the same count select returns its value as text, "1". The range
            ' 1012-1019 has no rows and gives an empty text. Both selects are logged, which makes
            ' three entries.
            Assert.Equal("1", ContentFormatter.SQLDirect(sel, "A", Nothing))
            Assert.Equal("", ContentFormatter.SQLDirect(sel.Replace("1011", "1012"), "A", Nothing))
            Assert.Equal(3, logs.Count)
            SysVar.G_LogSql = 0
            ' A duplicate key gives SQL Server's number.
            Assert.StartsWith("Error 2627 ", ContentFormatter.SQLDirect(ins, "A", Nothing))
            ' The failing statement is kept in GCLV_Msg under "_Msg1", and OnError is raised. At
            ' level 0 no log entry is added, so the count stays at 3.
            Assert.Equal(ins, SystemConfig.GCLV_Msg.GetValue("_Msg1"))
            Assert.NotEmpty(errors)
            Assert.Equal(3, logs.Count)
        Finally
            SysVar.G_LogSql = 0
            RemoveHandler ContentFormatter.OnLog, AddressOf OnLog
            RemoveHandler ContentFormatter.OnError, AddressOf OnError
        End Try
    End Sub

    ' Job 3: a deadlock is retried after a wait, as under SQL Server.
    <Fact>
    Public Sub SQLDirectRetriesDeadlock()
        ' A temporary sequence and function on PostgreSQL. The first call raises SQLSTATE 40P01
        ' "deadlock detected" and the second inserts 1020. An empty result with currval 2 shows
        ' that SQLDirect retried exactly once and succeeded.
        Exec("drop sequence if exists pg_temp.a_seq")
        Exec("create temp sequence a_seq")
        Exec("create or replace function pg_temp.a_deadlock() returns int language plpgsql as $$ begin " &
             "if nextval('a_seq') = 1 then raise exception 'deadlock detected' using errcode = '40P01'; end if; " &
             "insert into T910_Personalliste (T910_FirmaNr, T910_Nr, T910_Name) values ('01', 1020, 'Aretry'); return 1; end $$")
        Assert.Equal("", ContentFormatter.SQLDirect("select pg_temp.a_deadlock()", "A", Nothing))
        Assert.Equal(2L, Scalar("select currval('a_seq')"))
        Assert.Equal("Aretry", Scalar("select T910_Name from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 1020"))
    End Sub

    ' Job 3: UpdateData gives SQL Server's number of a duplicate key, which TimeRecordData_Config reads.
    <Fact>
    Public Sub UpdateDataReportsDuplicateKeyNumber()
        Dim da As Object = Nothing
        ' The adapter comes from a one-row select. A new row with the existing key 1002 is then
        ' added to that table, so the update must fail on the duplicate.
        Dim dt As DataTable = ContentFormatter.GetDataSql("T910", "select * from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 1001", da).Tables("T910")
        Dim r As DataRow = dt.NewRow()
        r("T910_FirmaNr") = "01" : r("T910_Nr") = 1002 : r("T910_Name") = "Adoppelt"
        dt.Rows.Add(r)
        Dim err As String = ContentFormatter.UpdateData(dt, da)
        ' UpdateData's text starts with the four-digit number; Mid(err, 1, 4) reads it as 2627.
        ' The row already stored for 1002 is unchanged.
        Assert.Equal(2627, CInt(Mid(err, 1, 4)))
        Assert.Equal("Abel", Scalar("select T910_Name from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 1002"))
    End Sub

    ' Job 3: GetData in its three forms, GetDataCSql with where parameters compared with number
    ' columns, GetParamByView and ExecuteSql.
    <Fact>
    Public Sub GetDataAndExecuteSqlByView()
        Dim tabs As Collection = Nothing, wh As Collection = Nothing, ord As Collection = Nothing
        ' With empty extra arguments, GetParamByView fills three collections by reference: the
        ' tables, the where fields (the primary key) and the order fields.
        ContentFormatter.GetParamByView("T910_Personalliste", "", "", tabs, wh, ord)
        Assert.Equal("T910_PERSONALLISTE", Names(tabs))
        Assert.Equal("T910_FIRMANR,T910_NR", Names(wh))
        Assert.Equal("T910_FIRMANR,T910_NR", Names(ord))

        Dim da As Object = Nothing
        ' Where values match the key fields by position. Nothing for the operators means equality.
        ' Cl("=", ">") gives FirmaNr = '01' and Nr > 1001, which includes 1002 "Abel" and excludes
        ' 1001 "Ahrens".
        Dim ds As DataSet = ContentFormatter.GetData("T910_Personalliste", "", "", Cl("01", "1001"), Nothing, da)
        Assert.Equal("Ahrens", ds.Tables("T910_Personalliste").Rows.Cast(Of DataRow).Single()("T910_Name"))
        ds = ContentFormatter.GetData("T910_Personalliste", "", "", Cl("01", "1001"), Cl("=", ">"), da)
        Assert.Contains("Abel", ds.Tables("T910_Personalliste").Rows.Cast(Of DataRow).Select(Function(x) CStr(x("T910_Name"))))
        Assert.DoesNotContain("Ahrens", ds.Tables("T910_Personalliste").Rows.Cast(Of DataRow).Select(Function(x) CStr(x("T910_Name"))))

        Exec("insert into T945_Gleitzeitkonto (T945_FirmaNr, T945_PersNr, T945_LAKonto, T945_Datum, T945_Lohnart, T945_Stunde) values ('01', 1001, 'FLEX', '10.03.2025', 'A1', 1.5)")
        ' Five values for T945's five key fields, given as strings, including the number column
        ' T945_PersNr and the date.
        ds = ContentFormatter.GetData("T945_Gleitzeitkonto", "", "", Cl("01", "1001", "FLEX", "10.03.2025", "A1"), Nothing, da)
        Assert.Equal(1.5D, CDec(ds.Tables("T945_Gleitzeitkonto").Rows.Cast(Of DataRow).Single()("T945_Stunde")))

        Dim t900 As Collection = Cl("T900_GlobalParam")
        ' The arguments are the operation, tables, fields, values, where fields and where values.
        ' The result is the number of rows affected: one per call here.
        Assert.Equal(1, ContentFormatter.ExecuteSql("INSERT", t900, Cl("T900_FirmaNr", "T900_FieldName", "T900_Value"), Cl("01", "A_Z", "z"), Nothing, Nothing, Nothing))
        Assert.Equal(1, ContentFormatter.ExecuteSql("INSERT", t900, Cl("T900_FirmaNr", "T900_FieldName", "T900_Value"), Cl("01", "A_A", "a"), Nothing, Nothing, Nothing))
        Assert.Equal(1, ContentFormatter.ExecuteSql("UPDATE", t900, Cl("T900_Value"), Cl("y"), Cl("T900_FirmaNr", "T900_FieldName"), Cl("01", "A_Z"), Nothing))
        Assert.Equal("y", Scalar("select T900_Value from T900_GlobalParam where T900_FirmaNr = '01' and T900_FieldName = 'A_Z'"))
        ' Without a where the view is read in the order of its key.
        Dim read As List(Of String) = ContentFormatter.GetData("T900_GlobalParam", da).Tables("T900_GlobalParam").Rows.Cast(Of DataRow).
            Select(Function(x) CStr(x("T900_FieldName"))).Where(Function(n) n.StartsWith("A_")).ToList()
        ' A_A comes back before A_Z although it was inserted second, which confirms the key order.
        Assert.Equal({"A_A", "A_Z"}, read.ToArray())
        ' DELETE needs no field or value lists, only the where fields and values.
        Assert.Equal(1, ContentFormatter.ExecuteSql("DELETE", t900, Nothing, Nothing, Cl("T900_FirmaNr", "T900_FieldName"), Cl("01", "A_A"), Nothing))
        Assert.Equal(0L, Scalar("select count(*) from T900_GlobalParam where T900_FirmaNr = '01' and T900_FieldName = 'A_A'"))
    End Sub

    ' Job 4: table metadata.
    <Fact>
    Public Sub TableMetadata()
        ' The primary key by table name and the where fields by prefix give the same two columns.
        ' GetWhereByView maps the full table name back to its prefix.
        Assert.Equal("T910_FIRMANR,T910_NR", Names(ContentFormatter.GetPrimaryKey("T910_Personalliste", True)))
        Assert.Equal("T910_FIRMANR,T910_NR", Names(ContentFormatter.GetWhereFields("T910", True)))
        Assert.Equal("T910", ContentFormatter.GetWhereByView("T910_Personalliste"))
        ' TableList(False, "T910") returns only that table. TableList(True, "") lists all tables
        ' without catalog tables such as pg_class.
        Assert.Equal("T910_PERSONALLISTE", Names(ContentFormatter.TableList(False, "T910")))
        Dim all As String = Names(ContentFormatter.TableList(True, ""))
        Assert.Contains("T900_GLOBALPARAM", all)
        Assert.DoesNotContain("PG_CLASS", all)
        Assert.True(ContentFormatter.TableExists("T910_Personalliste"))
        Assert.False(ContentFormatter.TableExists("T910_Keine"))
        ' ColumnGetType returns the type as text, with a space before the length. An unknown
        ' column gives an empty text.
        Assert.Equal("varchar (50)", ContentFormatter.ColumnGetType("T910_Personalliste", "T910_Name"))
        Assert.Equal("int", ContentFormatter.ColumnGetType("T910_Personalliste", "T910_Nr"))
        Assert.Equal("", ContentFormatter.ColumnGetType("T910_Personalliste", "T910_Keine"))
        Assert.Equal(CLng(Scalar("select max(T910_Nr) from T910_Personalliste")), ContentFormatter.GetMaxValue("T910_Personalliste", "T910_Nr"))
    End Sub

    ' Job 5: filters from user input, built into a where clause and read.
    <Fact>
    Public Sub FiltersFromUserInput()
        Dim vals As Collection = Nothing, ops As Collection = Nothing
        ' "1001<1003" becomes a range: 1001 with ">=" and 1003 with "<". Text without an operator
        ' returns False.
        Assert.True(ContentFormatter.SplitOp("1001<1003", vals, ops))
        Assert.Equal({"1001", "1003"}, vals.Cast(Of String).ToArray())
        Assert.Equal({">=", "<"}, ops.Cast(Of String).ToArray())
        Assert.False(ContentFormatter.SplitOp("Abel", Nothing, Nothing))
        ' AnalyseContent keeps a leading operator and turns a decimal comma into a dot. For
        ' strings, "*" becomes "%", the value is quoted and inner quotes are doubled. "True" gives
        ' 1. A non-number for a numeric type gives an empty text.
        Assert.Equal(">=1001", ContentFormatter.AnalyseContent(">=1001", VariType.vtNumeric))
        Assert.Equal("1.5", ContentFormatter.AnalyseContent("1,5", VariType.vtNumeric))
        Assert.Equal("<2.5", ContentFormatter.AnalyseContent("<2,5", VariType.vtDouble))
        Assert.Equal("'A%'", ContentFormatter.AnalyseContent("A*", VariType.vtString))
        Assert.Equal("'O''Brien'", ContentFormatter.AnalyseContent("O'Brien", VariType.vtString))
        Assert.Equal("1", ContentFormatter.AnalyseContent("True", VariType.vtBoolean))
        Assert.Equal("", ContentFormatter.AnalyseContent("x", VariType.vtNumeric))

        Dim f As New Collection, v As New Collection, o As New Collection
        ' SetWhere appends only non-empty values, so the empty Vorname is skipped. Four calls give
        ' three values. The date gains a midnight time.
        ContentFormatter.SetWhere("T910_Name", "A*", VariType.vtString, "=", f, v, o)
        ContentFormatter.SetWhere("T910_Nr", "1002", VariType.vtNumeric, ">=", f, v, o)
        ContentFormatter.SetWhere("T910_Vorname", "", VariType.vtString, "=", f, v, o)
        ContentFormatter.SetWhere("T910_Aenderung", "01.03.2026", VariType.vtDate, "<", f, v, o)
        Assert.Equal({"'A%'", "1002", "'01.03.2026 00:00:00'"}, v.Cast(Of String).ToArray())
        Dim sql As String = "select * from T910_Personalliste"
        ' f(1) and f(2) are 1-based items. SqlSetWhereIns changes sql by reference: it adds WHERE
        ' and joins the conditions with AND. The "=" with a "%" value becomes LIKE.
        ContentFormatter.SqlSetWhereIns(sql, Cl("T910_FirmaNr", f(1), f(2)), Cl("'01'", v(1), v(2)), Cl("=", o(1), o(2)), Nothing, True)
        Assert.Equal("select * from T910_Personalliste WHERE T910_FirmaNr ='01' AND T910_Name LIKE 'A%' AND T910_Nr >=1002", sql)
        ' Because WHERE is already present, the extra condition begins with "and". Only 1002 and
        ' 1003 have numbers >= 1002 and names starting with "A".
        Dim rows = ContentFormatter.GetDataSql("T", sql & " and T910_Nr < 2000 order by T910_Nr", Nothing).Tables("T").Rows.Cast(Of DataRow)
        Assert.Equal({1002, 1003}, rows.Select(Function(x) CInt(x("T910_Nr"))).ToArray())
    End Sub

    ' Job 6: vacation overviews through kstf_T946Admin and kstf_T946List, within the user's assignment.
    <Fact>
    Public Sub VacationOverviews()
        ' AS (BuArt S) carries the 30-day entitlement for 2026. The AB rows (BuArt B) are days
        ' taken: -5 on 10.03, -3 on 01.08 and -2 in category 040. The 2025 row belongs to another
        ' year.
        Exec("insert into T966_Urlaubsart (T966_FirmaNr, T966_Nr, T966_BuArt) values ('01', 'AS', 'S'), ('01', 'AB', 'B')")
        Exec("insert into T946_Urlaubskonto (T946_FirmaNr, T946_PersNr, T946_Datum, T946_Ulart, T946_Kategorie, T946_Jahr, T946_Ultage, T946_UlStd) values " &
             "('01', 1001, '01.01.2026', 'AS', '010', 2026, 30, 240), ('01', 1001, '10.03.2026', 'AB', '010', 2026, -5, -40), " &
             "('01', 1001, '01.08.2026', 'AB', '010', 2026, -3, -24), ('01', 1001, '02.08.2026', 'AB', '040', 2026, -2, -16), " &
             "('01', 1001, '01.01.2025', 'AS', '010', 2025, 28, 224)")
        Dim da As Object = Nothing
        ' With key date 15.06.2026: entitlement 30, taken -5 (before the date), planned -3 (after
        ' it), rest 30-5-3 = 22 and rest hours 240-40-24 = 176. The category 040 row and the 2025
        ' row do not count.
        Dim dt As DataTable = ContentFormatter.GetData("TVW_AdminUL", da, "15.06.2026").Tables("TVW_AdminUL")
        Dim r As DataRow = dt.Rows.Cast(Of DataRow).Single(Function(x) CInt(x("T910_Nr")) = 1001)
        Assert.Equal({30D, -5D, -3D, 22D, 176D}, {CDec(r("T946V_Anspr")), CDec(r("T946V_Gen")), CDec(r("T946V_Gepl")), CDec(r("T946V_Rest")), CDec(r("T946V_RestStd"))})
        SystemConfig.G_User.Zuordnung = "AZ2"
        Try
            ' The filter is a where fragment with a leading space. With AZ2, the overview holds
            ' only 1002 of the test staff.
            Assert.Equal(" T910_Aktiv = 1 and T910_Zuordnung = 'AZ2'", ContentFormatter.GetUserPersNr())
            Assert.Equal("AZ2", ContentFormatter.GetUserPersNrZuo())
            dt = ContentFormatter.GetData("TVW_AdminUL", da, "15.06.2026").Tables("TVW_AdminUL")
            Assert.Equal({1002}, dt.Rows.Cast(Of DataRow).Select(Function(x) CInt(x("T910_Nr"))).Where(Function(n) n >= 1000 AndAlso n < 2000).ToArray())
            ' "*" removes the assignment condition and leaves only the active check.
            SystemConfig.G_User.Zuordnung = "*"
            Assert.Equal("", ContentFormatter.GetUserPersNrZuo())
            Assert.Equal(" T910_Aktiv = 1", ContentFormatter.GetUserPersNr())
        Finally
            SystemConfig.G_User.Zuordnung = ""
        End Try
        ' TVW_AdminULTF has one row per account entry: five for 1001 and none with T910_Nr 0.
        dt = ContentFormatter.GetData("TVW_AdminULTF", da).Tables("TVW_AdminULTF")
        Assert.Equal(5, dt.Rows.Cast(Of DataRow).Count(Function(x) CInt(x("T910_Nr")) = 1001))
        Assert.DoesNotContain(dt.Rows.Cast(Of DataRow), Function(x) CInt(x("T910_Nr")) = 0)
    End Sub

    ' Job 6: flexitime sums of the month and of the accounts, and the staff list, through kstf_T910Zuo.
    <Fact>
    Public Sub FlexitimeOverviewsAndStaffList()
        Dim yesterday As String = Today.AddDays(-1).ToString("dd.MM.yyyy")
        ' For 1001, yesterday has A1 with 2.5 hours active and A2 with 7 hours inactive. 1003 has
        ' 8 hours. In March 2025, FLEX has 1.5 hours on the 10th and VHZ 0.5 on the 11th. FLEX
        ' also has 9 hours on 28.02.2025.
        Exec("insert into T945_Gleitzeitkonto (T945_FirmaNr, T945_PersNr, T945_LAKonto, T945_Datum, T945_Lohnart, T945_Tag, T945_Stunde, T945_Inaktiv) values " &
             "('01', 1001, 'FLEX', '" & yesterday & "', 'A1', 0.25, 2.5, 0), ('01', 1001, 'FLEX', '" & yesterday & "', 'A2', 1, 7, 1), " &
             "('01', 1003, 'FLEX', '" & yesterday & "', 'A1', 1, 8, 0), " &
             "('01', 1001, 'FLEX', '10.03.2025', 'A1', 0.5, 1.5, 0), ('01', 1001, 'VHZ', '11.03.2025', 'A1', 0, 0.5, 0), ('01', 1001, 'FLEX', '28.02.2025', 'A1', 0, 9, 0)")
        Dim da As Object = Nothing
        Dim dt As DataTable = ContentFormatter.GetData("TVW_AdminFLEX", da, "FLEX").Tables("TVW_AdminFLEX")
        ' 1001 sums to 2.5 because the inactive 7 hours are left out. 1003, the only staff row
        ' with GlKontoTyp '0', does not appear despite its entry.
        Assert.Equal(2.5D, CDec(dt.Rows.Cast(Of DataRow).Single(Function(x) CInt(x("T910_Nr")) = 1001)("T945V_StdGes")))
        Assert.DoesNotContain(dt.Rows.Cast(Of DataRow), Function(x) CInt(x("T910_Nr")) = 1003)
        ' A month of an earlier year: the sums start on the first of that month.
        Dim sql As String = "TVW_AdminGL"
        ' GetTVWSql replaces the view name in sql with its query and returns True. From 01.03.2025
        ' the sum for 1001 is 1.5. The 28.02 row is before the start and the VHZ row belongs to
        ' another account.
        Assert.True(ContentFormatter.GetTVWSql(sql, "FLEX", "20.03.2025"))
        dt = ContentFormatter.GetDataSql("GL", sql, Nothing).Tables("GL")
        Assert.Equal(1.5D, CDec(dt.Rows.Cast(Of DataRow).Single(Function(x) CInt(x("T910_Nr")) = 1001)("T945V_StdGes")))
        dt = ContentFormatter.GetData("TVW_AdminKto", da, "20.03.2025").Tables("TVW_AdminKto")
        Dim r As DataRow = dt.Rows.Cast(Of DataRow).Single(Function(x) CInt(x("T910_Nr")) = 1001)
        ' TVW_AdminKto gives one column per account: FLEX 1.5 and VHZ 0.5. UEB has no entries and
        ' stays DBNull.
        Assert.Equal({1.5D, 0.5D}, {CDec(r("T945V_FLEX")), CDec(r("T945V_VHZ"))})
        Assert.Equal(DBNull.Value, r("T945V_UEB"))
        sql = "Keine"
        ' An unknown name returns False and leaves sql unchanged.
        Assert.False(ContentFormatter.GetTVWSql(sql, "", Nothing))
        Assert.Equal("Keine", sql)

        SystemConfig.G_User.Zuordnung = "AZ1"
        Try
            ' With AZ1, the staff list holds 1001 and 1003 of the test range.
            dt = ContentFormatter.GetData("T910_Personalliste", da).Tables("T910_Personalliste")
            Assert.Equal({1001, 1003}, dt.Rows.Cast(Of DataRow).Select(Function(x) CInt(x("T910_Nr"))).Where(Function(n) n >= 1000 AndAlso n < 2000).OrderBy(Function(n) n).ToArray())
        Finally
            SystemConfig.G_User.Zuordnung = ""
        End Try
    End Sub

    ' Job 7: the licence check on the staff booked in the last 31 days; its marker and grace period.
    <Fact>
    Public Sub LicenceStaffCount()
        Dim today As String = Date.Today.ToString("dd.MM.yyyy")
        ' Today 1001 has two bookings and 1002 one. 1003's only booking has Satzart 'N'. 1004's
        ' booking is from 2020.
        Exec("insert into T951_Buchungsdaten (T951_FirmaNr, T951_DatumTS, T951_PersNr, T951_TagId, T951_Satzart) values " &
             "('01', '" & today & " 07:00', 1001, '" & today & "', 'K'), ('01', '" & today & " 16:00', 1001, '" & today & "', 'G'), " &
             "('01', '" & today & " 07:00', 1002, '" & today & "', 'K'), ('01', '" & today & " 07:00', 1003, '" & today & "', 'N'), " &
             "('01', '01.01.2020 07:00', 1004, '01.01.2020', 'K')")
        ' Clearing the PARAMS marker makes ISN_Pers count afresh.
        Exec("update SVER_Version set SVER_Nr = '' where SVER_Name = 'PARAMS'")
        ' The count is compared with the same distinct count over all companies, excluding 'N' and
        ' bookings older than 31 days. At least 1001 and 1002 count.
        Dim n As Integer = TimeRecordData.ISN_Pers()
        Assert.Equal(CLng(Scalar("select count(distinct T951_PersNr) from T951_Buchungsdaten where T951_TagId >= current_date - 31 and T951_Satzart <> 'N'")), CLng(n))
        Assert.True(n >= 2)
        Assert.Equal(n, TimeRecordData.ISN_PersGet(today))

        Dim maxClient, maxTerm, maxPers, restCnt, restDays As Integer
        ' A serial "002-003-nnnn" gives 2 clients, 3 terminals and nnnn staff. With nnnn one below
        ' the count, the result is MSG9999 and 40 days are left. A 15-character marker is written
        ' with today's yyMMdd from position 4.
        Assert.Equal("MSG9999", TimeRecordData.ValidateSerialNumber("A", "002-003-" & (n - 1).ToString("0000"), maxClient, maxTerm, maxPers, restCnt, restDays))
        Assert.Equal({2, 3, n - 1, 40}, {maxClient, maxTerm, maxPers, restDays})
        Dim marker As String = CStr(Scalar("select SVER_Nr from SVER_Version where SVER_Name = 'PARAMS'"))
        Assert.Equal(15, marker.Length)
        Assert.Equal(Date.Today.ToString("yyMMdd"), marker.Substring(4, 6))
        Dim cnt As Integer
        ' ISNPersDetail returns the marker's date and leaves the marker as it is.
        Assert.Equal(Date.Today, TimeRecordData.ISNPersDetail(cnt))
        Assert.Equal(marker, Scalar("select SVER_Nr from SVER_Version where SVER_Name = 'PARAMS'"))
        Assert.Equal(n, TimeRecordData.ISN_Pers())

        ' When the maximum equals the count, the serial is accepted: restCnt is the count,
        ' restDays is -1 and the marker is cleared.
        Assert.Equal("", TimeRecordData.ValidateSerialNumber("A", "002-003-" & n.ToString("0000"), maxClient, maxTerm, maxPers, restCnt, restDays))
        Assert.Equal({n, -1}, {restCnt, restDays})
        Assert.Equal("", Scalar("select SVER_Nr from SVER_Version where SVER_Name = 'PARAMS'"))
        TimeRecordData.ISNClear()
        Assert.Equal("", Scalar("select SVER_Nr from SVER_Version where SVER_Name = 'PARAMS'"))
    End Sub

    ' Job 8: value, row and XML helpers on rows read from the database.
    <Fact>
    Public Sub ValueRowAndXmlHelpers()
        ' The "&" and the null hours are there to check XML escaping and null handling.
        Exec("insert into T945_Gleitzeitkonto (T945_FirmaNr, T945_PersNr, T945_LAKonto, T945_Datum, T945_Lohnart, T945_Stunde) values ('01', 1001, 'FLEX', '05.03.2026 10:00', 'A&1', null)")
        Dim dt As DataTable = ContentFormatter.GetDataSql("T945", "select T945_PersNr, T945_Datum, T945_Lohnart, T945_Stunde, T945_Inaktiv from T945_Gleitzeitkonto where T945_PersNr = 1001", Nothing).Tables("T945")
        Dim c As DataColumnCollection = dt.Columns
        ' GetFieldValue formats by column type. A decimal comma becomes a dot, unquoted. A blank
        ' number gives "0". Texts are quoted, and quotes are doubled once, even when already
        ' doubled. Dates are quoted with seconds. An empty date or 01.01.0001 gives NULL.
        Assert.Equal("12.5", TimeRecordData.GetFieldValue("12,5", c("T945_Stunde")))
        Assert.Equal("0", TimeRecordData.GetFieldValue(" ", c("T945_PersNr")))
        Assert.Equal("'x1'", TimeRecordData.GetFieldValue("x1", c("T945_Inaktiv")))
        Assert.Equal("'O''Brien'", TimeRecordData.GetFieldValue("O'Brien", c("T945_Lohnart")))
        Assert.Equal("'O''Brien'", TimeRecordData.GetFieldValue("O''Brien", c("T945_Lohnart")))
        Assert.Equal("'05.03.2026 10:00:00'", TimeRecordData.GetFieldValue("05.03.2026 10:00", c("T945_Datum")))
        Assert.Equal("NULL", TimeRecordData.GetFieldValue("01.01.0001", c("T945_Datum")))
        Assert.Equal("NULL", TimeRecordData.GetFieldValue("", c("T945_Datum")))

        Dim row As DataRow = dt.Rows(0)
        ' FillDataList gives "0" for the null hours through GetValue. GetObject returns the stored
        ' Date.
        Dim cl As CollectionVars = TimeRecordData.FillDataList(row)
        Assert.Equal("0", cl.GetValue("T945_Stunde"))
        Assert.Equal("A&1", cl.GetValue("T945_Lohnart"))
        Assert.Equal(New Date(2026, 3, 5, 10, 0, 0), cl.GetObject("T945_Datum"))
        ' XMLFromCl writes lower-case element names and escapes "&".
        Assert.Contains("<t945_lohnart>A&amp;1</t945_lohnart>", TimeRecordData.XMLFromCl("T945", cl))
        ' WriteXMLFromDt returns the XML and writes no A.xml to the working folder. The root holds
        ' one T945 element per row, and null becomes an empty element. Only one 1001 row exists
        ' after the constructor's cleanup.
        Dim xml As String = TimeRecordData.WriteXMLFromDt("A.xml", dt)
        Assert.Contains("<T945><t945_persnr>1001</t945_persnr>", xml)
        Assert.Contains("<t945_stunde></t945_stunde>", xml)
        Assert.False(File.Exists("A.xml"))
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(xml)
        Assert.Equal(1, doc.DocumentElement.ChildNodes.Count)
    End Sub
End Class
