' The library starts from ksmain.ini, opens its database and reads and writes through its core.
Public Class FoundationTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test starts the library and then finds
    ''' exactly rows 9001 'Alt' and 9002 'Zwei'. Deleting the whole range 9000–9099 also removes the
    ''' row 9003 that UpdateDataWritesChangedRowBack adds, so a rerun does not hit its key.
    ''' </summary>
    Public Sub New()
        TestLib.Start()
        Exec("delete from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr between 9000 and 9099")
        Exec("insert into T910_Personalliste (T910_FirmaNr, T910_Nr, T910_Name) values ('01', 9001, 'Alt'), ('01', 9002, 'Zwei')")
    End Sub

    <Fact>
    Public Sub ConnectionOpensFromIni()
        Assert.Equal("ADV", SysVar.DBConTyp)
        Assert.Equal(ConnectionState.Open, SysVar.DBCon.State)
        Assert.Equal("01", SystemConfig.G_Comp.Nr)
        Assert.Equal("demo", SysVar.Gs_User)
    End Sub

    <Fact>
    Public Sub ReadReturnsRows()
        ' The first argument becomes the name of the DataTable in the returned DataSet. Because of
        ' the order by, row index 1 is number 9002.
        Dim ds As DataSet = ContentFormatter.GetDataSql("T910", "select * from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr between 9000 and 9099 order by T910_Nr", Nothing)
        Dim dt As DataTable = ds.Tables("T910")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("Zwei", dt.Rows(1)("T910_Name"))
    End Sub

    <Fact>
    Public Sub UpdateDataWritesChangedRowBack()
        Dim da As Object = Nothing
        ' da goes in as Nothing and comes back filled. It must be passed on unchanged to
        ' UpdateData, which uses it to write the table back.
        Dim ds As DataSet = ContentFormatter.GetDataSql("T910", "select * from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 9001", da)
        Dim dt As DataTable = ds.Tables("T910")
        ' The two key columns, company and number, let UpdateData match the changed row. An empty
        ' result means both the change and the new row were written.
        Assert.Equal(2, dt.PrimaryKey.Length)
        dt.Rows(0)("T910_Name") = "Neu"
        Dim newRow As DataRow = dt.NewRow()
        newRow("T910_FirmaNr") = "01" : newRow("T910_Nr") = 9003 : newRow("T910_Name") = "Drei"
        dt.Rows.Add(newRow)
        Assert.Equal("", ContentFormatter.UpdateData(dt, da))
        Assert.Equal("Neu", Scalar("select T910_Name from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 9001"))
        Assert.Equal("Drei", Scalar("select T910_Name from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 9003"))
    End Sub

    <Fact>
    Public Sub SQLDirectReportsWrongStatement()
        Assert.Equal("", ContentFormatter.SQLDirect("update T910_Personalliste set T910_Name = 'X' where T910_FirmaNr = '01' and T910_Nr = 9002", "Test", Nothing))
        Assert.Equal("X", Scalar("select T910_Name from T910_Personalliste where T910_FirmaNr = '01' and T910_Nr = 9002"))
        ' For a table that does not exist, SQLDirect does not throw; it returns a text starting
        ' with "Error".
        Dim result As String = ContentFormatter.SQLDirect("update T910_Keine set x = 1", "Test", Nothing)
        Assert.StartsWith("Error", result)
    End Sub
End Class
