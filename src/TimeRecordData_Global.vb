Partial Public Class TimeRecordData

    ''' <summary>
    ''' Globaler Parameter der Firma aus T900_GlobalParam; ein leerer, wenn es ihn nicht gibt.
    ''' </summary>
    Public Shared Function T900Get(ByVal AName As String) As CLA_GlobalPar
        ' Starts empty, so when no row matches or GetDataSql gives no DataSet the caller still
        ' gets an object, with its fields as CLA_GlobalPar starts them.
        Dim ret As New CLA_GlobalPar
        Dim cmd As IDbCommand = ContentFormatter.CreateSqlCon()
        AddParam(cmd, "@Firma", SystemConfig.G_Comp.Nr)
        AddParam(cmd, "@Name", AName)
        ' The firm number comes from the current company, so one name can hold a different value
        ' for each firm; only the first row found is read.
        Dim ds As DataSet = ContentFormatter.GetDataSql("T900", "select * from T900_GlobalParam where T900_FirmaNr = @Firma and T900_FieldName = @Name", Nothing, cmd, "", Nothing)
        If ds IsNot Nothing AndAlso ds.Tables("T900").Rows.Count > 0 Then
            Dim row As DataRow = ds.Tables("T900").Rows(0)
            ' ToString turns a DBNull column into an empty string, so NULL and empty values look
            ' alike to callers.
            ret.Name = row("T900_FieldName").ToString
            ret.Value = row("T900_Value").ToString
            ret.Par01 = row("T900_Par01").ToString
        End If
        cmd.Dispose()
        Return ret
    End Function

    Public Shared Function T900GetValue(ByVal AName As String) As String
        ' For a name without a row this gives the Value of the empty object from T900Get.
        Return T900Get(AName).Value
    End Function

    ''' <summary>
    ''' Eine Zeile ins Logbuch S995_Logbuch, in der Transaktion von ASqlCmd, wenn es eine gibt.
    ''' Fehler werden verschluckt: die Aufrufer schreiben auch aus ihren Catch-Blöcken.
    ''' </summary>
    Public Shared Sub S995Write(ByVal ALogTyp As String, ByVal AAction As String, ByVal AKey As String, ByVal AText As String,
                                ByVal ADate As Object, ByRef ASqlCmd As IDbCommand, ByVal ADateImport As String)
        Try
            Dim cmd As IDbCommand = SysVar.DBCon.CreateCommand()
            ' Under the caller's transaction the log line is committed or rolled back with the
            ' caller's work; without one it is written at once on SysVar.DBCon.
            If ASqlCmd IsNot Nothing Then cmd.Transaction = ASqlCmd.Transaction
            cmd.CommandText = "insert into S995_Logbuch (S995_FirmaNr, S995_BenId, S995_Client, S995_Datum, S995_Typ, S995_Aktion, S995_Key, S995_Text, S995_DatumImport)" &
                              " values (@Firma, @BenId, @Client, @Datum, @Typ, @Aktion, @Key, @Text, @DatumImport)"
            AddParam(cmd, "@Firma", SystemConfig.G_Comp.Nr)
            AddParam(cmd, "@BenId", SysVar.Gs_User)
            AddParam(cmd, "@Client", SysVar.G_HostName)
            ' A value that CDate cannot convert raises inside the Try, so the whole log line is
            ' dropped without notice.
            AddParam(cmd, "@Datum", If(ADate Is Nothing, Now, CDate(ADate)))
            AddParam(cmd, "@Typ", ALogTyp)
            AddParam(cmd, "@Aktion", AAction)
            AddParam(cmd, "@Key", AKey)
            AddParam(cmd, "@Text", AText)
            ' Nothing is stored as an empty string, not as NULL.
            AddParam(cmd, "@DatumImport", If(ADateImport, ""))
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Nächste Nummer des Zählers ATyp der Firma aus S000_Counter, wie kspr_Getcounter sie vergibt.
    ''' </summary>
    Public Shared Function S000_GetCounter(ByVal ATyp As String, ByVal AFirmaNr As String) As Long
        Dim cmd As IDbCommand = ContentFormatter.CreateSqlCon()
        ' The batch declares @xcnt, lets kspr_Getcounter fill it through its OUTPUT parameter and
        ' selects it as a one-column row, so ExecuteScalar can read the new number.
        cmd.CommandText = "declare @xcnt bigint exec kspr_Getcounter @Firma, @Typ, @cnt = @xcnt OUTPUT select @xcnt as xret"
        AddParam(cmd, "@Firma", AFirmaNr)
        AddParam(cmd, "@Typ", ATyp)
        Dim ret As Object = cmd.ExecuteScalar()
        cmd.Dispose()
        ' No row and a NULL result both give 0, so callers cannot tell that case from a counter
        ' value of 0.
        Return If(ret Is Nothing OrElse ret Is DBNull.Value, 0, CLng(ret))
    End Function

End Class
