' Starts the library once, as the example does (example/lib/ksmain.ini), and reads the database
' directly for the checks.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestLib
    ''' <summary>
    ''' Set only after every step of Start succeeds, so a failed assertion leaves it False and the
    ''' next call repeats the whole setup.
    ''' </summary>
    Private started As Boolean

    Public ReadOnly Property ExampleDir As String
        Get
            Dim d As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            While Not IO.File.Exists(IO.Path.Combine(d.FullName, "example", "lib", "ksmain.ini"))
                d = d.Parent
            End While
            Return IO.Path.Combine(d.FullName, "example")
        End Get
    End Property

    Public Sub Start()
        If started Then Return
        SysVar.Gs_SYSTEMPATH = ExampleDir & "/"
        ' Both calls must return an empty string, or the assertion fails.
        Assert.Equal("", SystemConfig.Init())
        Assert.Equal("", ContentFormatter.DBOpen(SysVar.DBCon, SysVar.DBConnectionString, SysVar.DBConTyp))
        SystemConfig.G_Comp.Nr = SysVar.Gs_Company
        ' Reads the user ID only after Init has loaded the configuration.
        SysVar.Gs_User = SystemConfig.GCLV_Global.GetValue("G_USERID")
        SystemConfig.G_User.UserId = SysVar.Gs_User
        started = True
    End Sub

    ''' <summary>
    ''' Needs the connection that Start opens, so Start must run first.
    ''' </summary>
    Public Function Scalar(ByVal ASql As String) As Object
        Using cmd As IDbCommand = SysVar.DBCon.CreateCommand()
            cmd.CommandText = ASql
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Exec(ByVal ASql As String)
        Using cmd As IDbCommand = SysVar.DBCon.CreateCommand()
            cmd.CommandText = ASql
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
