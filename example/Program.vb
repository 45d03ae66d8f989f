' The caller's part: start the library from lib/ksmain.ini, open its database, set company and
' user, then one write through SQLDirect and one read through GetDataSql.
Module Program
    Function Main() As Integer
        SysVar.Gs_SYSTEMPATH = IO.Directory.GetCurrentDirectory() & "/"
        Dim msg As String = SystemConfig.Init()
        If msg <> "" Then Console.WriteLine("Init: " & msg) : Return 1
        msg = ContentFormatter.DBOpen(SysVar.DBCon, SysVar.DBConnectionString, SysVar.DBConTyp)
        If msg <> "" Then Console.WriteLine("DBOpen: " & msg) : Return 1
        SystemConfig.G_Comp.Nr = SysVar.Gs_Company
        SysVar.Gs_User = SystemConfig.GCLV_Global.GetValue("G_USERID")
        SystemConfig.G_User.UserId = SysVar.Gs_User

        ' The delete runs first so the insert of number 4711 does not meet a row left by an
        ' earlier run. Its result is not checked.
        ContentFormatter.SQLDirect("delete from T910_Personalliste where T910_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and T910_Nr = 4711", "Example", Nothing)
        Dim result As String = ContentFormatter.SQLDirect("insert into T910_Personalliste (T910_FirmaNr, T910_Nr, T910_Name, T910_Vorname) values ('" &
                                                         SystemConfig.G_Comp.Nr & "', 4711, 'Muster', 'Erika')", "Example", Nothing)
        Console.WriteLine("write: " & If(result = "", "ok", result))

        ' The name "T910" given here is the table name the loop below looks up in the DataSet.
        Dim ds As DataSet = ContentFormatter.GetDataSql("T910", "select * from T910_Personalliste where T910_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and T910_Nr = 4711", Nothing)
        For Each row As DataRow In ds.Tables("T910").Rows
            Console.WriteLine("read: " & row("T910_Nr").ToString & " " & row("T910_Vorname").ToString & " " & row("T910_Name").ToString)
        Next
        ContentFormatter.DBClose(SysVar.DBCon)
        Return 0
    End Function
End Module
