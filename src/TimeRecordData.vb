' Shared data-access helpers for this class: each builds SQL text, runs it through
' ContentFormatter.GetDataSql, and either reads the first row or keeps whole tables in
' SystemConfig for in-memory lookups. The export functions use GetSqlRef to confirm that a first
' row exists, then compare its newest change date with the caller's date. Text lookup runs in
' stages: S903_LoadTexts fills SystemConfig.CLV_SysSprache, and GetText reads that collection
' first. It then falls back to a resource object, a database function, an XML document and finally
' the id itself. GetTextNew and S983_GetAlias instead load a table once and filter it with
' DataTable.Select.
Imports System.Xml
Imports Advantage.Data.Provider

Imports System.Xml.XPath
Imports System.Text

Partial Public Class TimeRecordData

#Region "Public Shared Functions"

    ''' <summary>
    ''' The query sorts by S997_Aenderung descending, so row 0 holds the newest change. If ADate is
    ''' later than it, Nothing is returned, meaning nothing changed since ADate. For example, newest
    ''' 10 March and ADate 12 March gives Nothing, while ADate 1 March or 10 March returns the
    ''' table. The comparison is strictly greater than.
    ''' </summary>
    Public Shared Function S997Export(ADate As Date) As DataTable
        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing

        Dim sql As String = ""

        sql = "Select * from dbo.S997_Config"

        sql &= " order by S997_Aenderung desc"

        ' GetSqlRef returns True only when the table has at least one row, so an empty or failed
        ' query leaves dt as Nothing.
        If GetSqlRef("S997_Config", sql, ds, da, Nothing) Then
            dt = ds.Tables("S997_Config")
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    dr = dt.Rows(0)
                    If ADate > dr("S997_Aenderung") Then
                        dt = Nothing
                    End If
                End If
            End If

        End If

        Return dt

    End Function

    ''' <summary>
    ''' Returns the T957_Info text for one person of the current company for today. It returns ""
    ''' when there is no row, and also when any exception occurs, because the Catch is empty and the
    ''' result was preset to "".
    ''' </summary>
    Public Shared Function T957Get(ByRef APersNR As Long) As String
        T957Get = ""

        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow

        Dim sql As String
        Dim s As String

        ' The equality filter below compares T957_Datum with this text, so the format produced by
        ' GetDate mode 5 with the system date and time separators decides whether a row matches.
        s = DaltetecHelper.GetDate(5, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)
        sql = "Select * from T957_PersInfo"
        sql &= " where T957_FirmaNr='" & SystemConfig.G_Comp.Nr & "'"
        sql &= " and T957_Nr = " & APersNR.ToString
        sql &= " and T957_Datum = '" & s & "'"
        Try

            ds = ContentFormatter.GetDataSql("T957_PersInfo", sql, da, Nothing, "", Nothing)

            If ds IsNot Nothing Then
                dt = ds.Tables("T957_PersInfo")
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        dr = dt.Rows(0)
                        ' A DBNull in T957_Info makes CStr throw, which the Catch absorbs, leaving
                        ' "".
                        T957Get = CStr(dr("T957_Info"))
                    End If
                End If

            End If
        Catch ex As Exception

        End Try

        ' Cleanup sits after the Try, so it runs on both the success and the error path. The
        ' adapter is typed Object, so dispose is resolved late at run time.
        If dt IsNot Nothing Then
            dt.Dispose()
        End If
        If ds IsNot Nothing Then
            ds.Dispose()
        End If
        If da IsNot Nothing Then
            da.dispose()
        End If

    End Function

    ''' <summary>
    ''' Same pattern as S997Export, but limited to the current company. It returns the company's
    ''' whole table only when its newest T957_Aenderung is on or after ADate.
    ''' </summary>
    Public Shared Function T957Export(ADate As Date) As DataTable
        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing

        Dim sql As String = ""

        sql = "Select * from T957_PersInfo where "
        sql &= "T957_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "

        sql &= " order by T957_Aenderung desc"

        If GetSqlRef("T957_PersInfo", sql, ds, da, Nothing) Then
            dt = ds.Tables("T957_PersInfo")
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    dr = dt.Rows(0)
                    If ADate > dr("T957_Aenderung") Then
                        dt = Nothing
                    End If
                End If
            End If

        End If

        Return dt

    End Function
    ''' <summary>
    ''' AReferenz is a query template. Its first result row is returned as all column values joined
    ''' by single spaces, so columns "A12", "Mueller" and 5 give "A12 Mueller 5". No rows, no data
    ''' set or a bad query all end in the Catch and return "".
    ''' </summary>
    Public Shared Function GetReferenz(AReferenz As String) As String

        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow

        Dim sql As String = ""
        Dim i As Integer
        ' The replacement runs before ParseVar, so any "$$" in the template reaches ParseVar as
        ' "$#".
        AReferenz = Replace(AReferenz, "$$", "$#")
        sql = DaltetecHelper.ParseVar(AReferenz, SystemConfig.GCL_Vars)
        GetReferenz = ""
        Try
            ds = ContentFormatter.GetDataSql("CINP", sql, da, Nothing, "", Nothing)

            dt = ds.Tables("CINP")
            dr = dt.Rows(0)
            For i = 0 To dt.Columns.Count - 1
                ' A DBNull column gives an empty string through ToString, but its separating space
                ' is still added.
                GetReferenz &= dr(dt.Columns(i)).ToString
                If i < dt.Columns.Count - 1 Then GetReferenz &= " "
            Next

        Catch ex As Exception
            GetReferenz = ""
        End Try

        If dt IsNot Nothing Then dt.Dispose()
        If ds IsNot Nothing Then ds.Dispose()
        If da IsNot Nothing Then da.dispose()
    End Function

    ''' <summary>
    ''' Runs the query and returns True only if the data set contains ATabView with a row 0. A
    ''' missing table or data set makes the row access throw, and an empty table throws on Rows(0).
    ''' In those cases ADataSet is disposed and set to Nothing, and the result stays False. ADataSet
    ''' and ADa are outputs owned by the caller afterwards.
    ''' </summary>
    Public Shared Function GetSqlRef(ByRef ATabView As String, ByRef ASql As String, ByRef ADataSet As DataSet,
                                     ByRef ADa As Object, ByRef ASqlCmd As IDbCommand) As Boolean
        Dim dt As DataTable = Nothing
        Dim dr As DataRow

        GetSqlRef = False
        ADataSet = ContentFormatter.GetDataSql(ATabView, ASql, ADa, ASqlCmd, "", Nothing)
        Try
            If ADataSet IsNot Nothing Then
                dt = ADataSet.Tables(ATabView)
                ' The row is read only to force the existence check, and its value is not used.
                dr = dt.Rows(0)
                GetSqlRef = True
            End If
        Catch ex As Exception
            If ADataSet IsNot Nothing Then
                ADataSet.Dispose()
                ADataSet = Nothing
            End If
        End Try
        If dt IsNot Nothing Then
            dt.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Returns S983_Nr as text for a column name, or "". The whole S983_AliasText table is loaded
    ''' once into SystemConfig.PrimaryDataTable and then searched in memory, so rows added later are
    ''' not seen until that field is set back to Nothing.
    ''' </summary>
    Public Shared Function S983_GetAlias(AFieldName As String) As String
        S983_GetAlias = ""

        Dim sql As String
        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim rows() As DataRow
        Dim dr As DataRow
        Dim strExpr As String

        ' A failed load leaves the cache as Nothing, so the next call tries again. Only the
        ' DataSet is disposed here; its table stays referenced by the cache.
        If SystemConfig.PrimaryDataTable Is Nothing Then
            sql = "Select S983_Nr,S983_Column from S983_AliasText "
            ds = ContentFormatter.GetDataSql("S983", sql, da, Nothing, "", Nothing)
            If ds IsNot Nothing Then
                SystemConfig.PrimaryDataTable = ds.Tables("S983")
                ds.Dispose()
                ds = Nothing
            End If
        End If
        ' Single quotes are doubled for the DataTable filter syntax, so O'Brien becomes
        ' 'O''Brien'.
        strExpr = "S983_Column = '" & Replace(AFieldName, "'", "''") & "'"
        If SystemConfig.PrimaryDataTable IsNot Nothing Then
            rows = SystemConfig.PrimaryDataTable.Select(strExpr)
            If rows.Length > 0 Then
                dr = rows(0)
                ' Index 0 is S983_Nr, the first column selected above.
                S983_GetAlias = CStr(dr(0))
                ' The match is kept only when S983_Column equals AFieldName ignoring case;
                ' otherwise the result is reset to "".
                If dr("S983_Column").toupper <> AFieldName.ToUpper Then
                    S983_GetAlias = ""
                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' Gives the same S983_Nr lookup as S983_GetAlias, but it queries the database on every call
    ''' and has no second name check. It returns "" when there is no row or no data set.
    ''' </summary>
    Public Shared Function S983_GetAliasOld(AFieldName As String) As String
        S983_GetAliasOld = ""
        Dim dr As DataRow
        Dim sql As String
        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        sql = "Select S983_Nr from S983_AliasText where S983_Column = '" & Replace(AFieldName, "'", "''") & "'"
        ds = ContentFormatter.GetDataSql("S983", sql, da, Nothing, "", Nothing)
        If ds IsNot Nothing Then
            dt = ds.Tables("S983")
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    dr = dt.Rows(0)
                    S983_GetAliasOld = CStr(dr(0))
                    dr = Nothing
                End If
                dt.Dispose()
                dt = Nothing
            End If
            ds.Dispose()
            ds = Nothing
        End If

    End Function


    ''' <summary>
    ''' Calls the table function kstf_S903 for ALang and adds every row to
    ''' SystemConfig.CLV_SysSprache, keyed by S903_ID. The collection is created only when it is
    ''' Nothing and rows were returned. An existing collection is added to, not cleared, and rows
    ''' stored before an exception remain.
    ''' </summary>
    Public Shared Sub S903_LoadTexts(ByRef ALang As String)

        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing

        Dim sql As String
        Dim i As Integer
        sql = "Select * from KSMaster.dbo.kstf_S903 ('" & Replace(ALang, "'", "''") & "')"
        sql &= " order by S903_id"

        ds = ContentFormatter.GetDataSql("S903_Sprache", sql, da, Nothing, "", Nothing)
        Try

            If ds IsNot Nothing Then
                dt = ds.Tables("S903_Sprache")
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        If SystemConfig.CLV_SysSprache Is Nothing Then
                            SystemConfig.CLV_SysSprache = New CollectionVars("")
                        End If
                    End If
                    For i = 0 To dt.Rows.Count - 1
                        dr = dt.Rows(i)

                        ' The text is passed first and the id, converted to a string, second.
                        ' GetText later reads this collection by alias or id.
                        SystemConfig.CLV_SysSprache.Put(dr("S903_Text"), CStr(dr("S903_ID")))

                    Next
                End If
            End If

        Catch ex As Exception

        End Try
        If dt IsNot Nothing Then dt.Dispose()
        If ds IsNot Nothing Then ds.Dispose()
        If da IsNot Nothing Then da.dispose()
    End Sub

    ''' <summary>
    ''' Resolves a display text through a chain of sources, stopping at the first non-empty result.
    ''' The chain runs: alias, then id in CLV_SysSprache, then ARes, then either the database
    ''' function (when Axmld is Nothing) or the XML document, then AId itself. When
    ''' SysVar.G_SHOWFIELDNAME is set, " | " and AId are appended, so an unknown id "Name" returns
    ''' "Name | Name".
    ''' </summary>
    Public Shared Function GetText(ByRef ALang As String, ByRef ATextTyp As String, ByRef AId As String,
                                   Optional ByRef Axmld As XmlDocument = Nothing,
                                   Optional ByRef ARes As Object = Nothing, Optional AAlias As String = "") As String
        Dim v As Object = Nothing
        GetText = ""

        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim dr As DataRow

        Dim sql As String

        Dim s1 As String = ""
        Dim s2 As String = ""

        ' The alias is tried before the id; an empty alias skips straight to the id lookup.
        If AAlias.Length > 0 Then
            If SystemConfig.CLV_SysSprache IsNot Nothing Then

                v = SystemConfig.CLV_SysSprache.GetValue(AAlias)
                If v IsNot Nothing Then
                    If v IsNot DBNull.Value Then
                        GetText = CStr(v)
                    End If
                End If
            End If

        End If
        If GetText.Length = 0 Then
            If SystemConfig.CLV_SysSprache IsNot Nothing Then

                v = SystemConfig.CLV_SysSprache.GetValue(AId)
                If v IsNot Nothing Then
                    If v IsNot DBNull.Value Then
                        GetText = CStr(v)
                    End If
                End If
            End If

        End If

        If GetText.Length > 0 Then
            If SysVar.G_SHOWFIELDNAME Then GetText &= " | " & AId
            Exit Function

        End If


        'S903_GetText für eine id

        If GetText.Length = 0 Then
            If ARes IsNot Nothing Then
                ' ARes is late-bound, so any object with a GetString(String) method works. A
                ' Nothing result is turned into "" so the Length checks below do not fail.
                GetText = ARes.GetString(AId)
                If GetText Is Nothing Then GetText = ""
            End If

        End If

        If GetText.Length = 0 Then
            If Axmld Is Nothing Then
                ' Each of the four arguments has its quotes doubled before it is placed inside the
                ' SQL literals.
                sql = "Select * from ksmaster.dbo.kstf_S903GetText('" & Replace(ALang, "'", "''") & "','" & Replace(ATextTyp, "'", "''") & "','" & Replace(AId, "'", "''") & "','" & Replace(AAlias, "'", "''") & "')"
                ds = ContentFormatter.GetDataSql("S903_Sprache", sql, da, Nothing, "", Nothing)
                Try
                    If ds IsNot Nothing Then
                        dt = ds.Tables("S903_Sprache")
                        If dt IsNot Nothing Then

                            If dt.Rows.Count > 0 Then
                                dr = dt.Rows(0)
                                GetText = CStr(dr("S903_Text"))

                            End If

                            dt.Dispose()
                            dt = Nothing
                        End If
                        ds.Dispose()
                        ds = Nothing
                    End If


                Catch ex As Exception
                    ' On a query error the id becomes the result; being non-empty, it also skips
                    ' the XML stage.
                    GetText = AId
                End Try

                If da IsNot Nothing Then
                    da.dispose()
                End If

            End If
        End If

        If GetText.Length = 0 And Axmld IsNot Nothing Then
            Dim xm As XmlNode
            Dim xm1 As XmlNode
            Dim texttyp As String = ""
            Dim id As String = ""
            Dim lg As String = ""

            ' Presetting AId means that a document with no match, or an exception during the scan,
            ' still returns the id.
            GetText = AId
            Try
                For Each xm In Axmld.SelectNodes("/NewDataSet/S903_Sprache")
                    s1 = ""
                    s2 = ""
                    lg = ""
                    texttyp = ""
                    id = ""

                    For Each xm1 In xm.ChildNodes
                        ' Element names are compared in upper case, so the case of the XML tags
                        ' does not matter. At the match test, the values are compared ignoring
                        ' case as well.
                        Select Case xm1.Name.ToUpper
                            Case "S903_TEXTTYP"
                                texttyp = xm1.InnerText
                            Case "S903_ID"
                                id = xm1.InnerText
                            Case "S903_SPRACHKN"
                                lg = xm1.InnerText
                            Case "S903_TEXT"
                                s1 = xm1.InnerText
                            Case "K_TEXT"
                                s2 = xm1.InnerText

                        End Select
                    Next

                    If texttyp.ToUpper = ATextTyp.ToUpper And id.ToUpper = AId.ToUpper And lg.ToUpper = ALang.ToUpper Then
                        ' A non-empty K_TEXT wins over S903_TEXT for the matching node.
                        If s2.Length = 0 Then
                            GetText = s1
                        Else
                            GetText = s2
                        End If
                        ' Leaving here skips the field-name suffix that the final line would add.
                        Exit Function
                    End If
                Next
            Catch ex As Exception

            End Try

        End If
        If GetText.Length = 0 Then
            GetText = AId
        End If
        If SysVar.G_SHOWFIELDNAME Then GetText &= " | " & AId

    End Function


    ''' <summary>
    ''' Follows the same chain as GetText, but its first stage reads
    ''' SystemConfig.SecondaryDataTable, loaded once from kstf_S903GetTextAll. The table is loaded
    ''' for the ALang of whichever call first finds the cache empty, and later calls with another
    ''' language read that same table.
    ''' </summary>
    Public Shared Function GetTextNew(ByRef ALang As String, ByRef ATextTyp As String, ByRef AId As String,
                                      Optional ByRef Axmld As XmlDocument = Nothing,
                                      Optional ByRef ARes As Object = Nothing, Optional AAlias As String = "") As String
        'register texte
        GetTextNew = ""

        Dim da As Object = Nothing
        Dim ds As DataSet = Nothing
        Dim dt As DataTable = Nothing
        Dim rows() As DataRow
        Dim dr As DataRow

        Dim sql As String

        Dim s1 As String = ""
        Dim s2 As String = ""
        Dim strExpr As String

        If SystemConfig.SecondaryDataTable Is Nothing Then
            sql = "Select * from ksmaster.dbo.kstf_S903GetTextAll('" & Replace(ALang, "'", "''") & "')"
            ds = ContentFormatter.GetDataSql("S903", sql, da, Nothing, "", Nothing)
            If ds IsNot Nothing Then
                SystemConfig.SecondaryDataTable = ds.Tables("S903")
                ds.Dispose()
                ds = Nothing
            End If
        End If
        If AAlias.Length > 0 Then
            ' MId is matched against the text type joined to the alias, so type "REG" and alias
            ' "Kunde" search for 'REGKunde'. The row's third column, index 2, is taken as the
            ' text.
            strExpr = "MId = '" & Replace(ATextTyp & AAlias, "'", "''") & "'"
            If SystemConfig.SecondaryDataTable IsNot Nothing Then
                rows = SystemConfig.SecondaryDataTable.Select(strExpr)
                If rows.Length > 0 Then
                    dr = rows(0)
                    GetTextNew = CStr(dr(2))

                    ' An alias match is dropped unless its S903_Id equals AId ignoring case, and
                    ' the id lookup below then runs.
                    If dr("S903_Id").toupper <> AId.ToUpper Then
                        GetTextNew = ""
                    End If
                End If
            End If


        End If
        If GetTextNew.Length = 0 Then
            ' The id lookup uses the same key scheme, the text type joined to AId.
            strExpr = "MId = '" & Replace(ATextTyp & AId, "'", "''") & "'"
            If SystemConfig.SecondaryDataTable IsNot Nothing Then
                rows = SystemConfig.SecondaryDataTable.Select(strExpr)
                If rows.Length > 0 Then
                    dr = rows(0)
                    GetTextNew = CStr(dr(2))
                    If dr("S903_Id").toupper <> AId.ToUpper Then
                        GetTextNew = ""
                    End If
                End If
            End If
        End If

        If GetTextNew.Length > 0 Then
            If SysVar.G_SHOWFIELDNAME Then GetTextNew &= " | " & AId
            Exit Function

        End If


        'S903_GetText für eine id

        If GetTextNew.Length = 0 Then
            ' From here on the stages match GetText: resource object, database function or XML
            ' document, then the id fallback.
            If ARes IsNot Nothing Then
                GetTextNew = ARes.GetString(AId)
                If GetTextNew Is Nothing Then GetTextNew = ""
            End If

        End If

        If GetTextNew.Length = 0 Then
            If Axmld Is Nothing Then
                sql = "Select * from ksmaster.dbo.kstf_S903GetText('" & Replace(ALang, "'", "''") & "','" & Replace(ATextTyp, "'", "''") & "','" & Replace(AId, "'", "''") & "','" & Replace(AAlias, "'", "''") & "')"
                ds = ContentFormatter.GetDataSql("S903_Sprache", sql, da, Nothing, "", Nothing)
                Try
                    If ds IsNot Nothing Then
                        dt = ds.Tables("S903_Sprache")
                        If dt IsNot Nothing Then

                            If dt.Rows.Count > 0 Then
                                dr = dt.Rows(0)
                                GetTextNew = CStr(dr("S903_Text"))

                            End If

                            dt.Dispose()
                            dt = Nothing
                        End If
                        ds.Dispose()
                        ds = Nothing
                    End If

                Catch ex As Exception
                    GetTextNew = AId
                End Try

                If da IsNot Nothing Then
                    da.dispose()
                End If

            End If
        End If

        If GetTextNew.Length = 0 And Axmld IsNot Nothing Then
            Dim xm As XmlNode
            Dim xm1 As XmlNode
            Dim texttyp As String = ""
            Dim id As String = ""
            Dim lg As String = ""

            ' The id is preset so that a failed or unmatched XML scan still returns it.
            GetTextNew = AId
            Try
                For Each xm In Axmld.SelectNodes("/NewDataSet/S903_Sprache")
                    s1 = ""
                    s2 = ""
                    lg = ""
                    texttyp = ""
                    id = ""

                    For Each xm1 In xm.ChildNodes
                        Select Case xm1.Name.ToUpper
                            Case "S903_TEXTTYP"
                                texttyp = xm1.InnerText
                            Case "S903_ID"
                                id = xm1.InnerText
                            Case "S903_SPRACHKN"
                                lg = xm1.InnerText
                            Case "S903_TEXT"
                                s1 = xm1.InnerText
                            Case "K_TEXT"
                                s2 = xm1.InnerText

                        End Select
                    Next

                    If texttyp.ToUpper = ATextTyp.ToUpper And id.ToUpper = AId.ToUpper And lg.ToUpper = ALang.ToUpper Then
                        If s2.Length = 0 Then
                            GetTextNew = s1
                        Else
                            GetTextNew = s2
                        End If
                        ' As in GetText, a match found in the XML returns without the field-name
                        ' suffix.
                        Exit Function
                    End If
                Next
            Catch ex As Exception

            End Try

        End If
        If GetTextNew.Length = 0 Then
            GetTextNew = AId
        End If
        If SysVar.G_SHOWFIELDNAME Then GetTextNew &= " | " & AId

    End Function

    ''' <summary>
    ''' Returns the first P030_Print row for the current company that matches all four filters, or
    ''' Nothing. ADgkz filters P030_Anwendung and ATabView filters P030_TableView. The row is
    ''' returned still attached to its table, so callers read its fields directly.
    ''' </summary>
    Private Shared Function P030Read(ABen As String, AName As String, ByRef ADgkz As String, ByRef ATabView As String) As DataRow
        P030Read = Nothing

        Dim ds As DataSet
        Dim da As Object = Nothing
        Dim dt As DataTable
        Dim dr As DataRow

        Dim sql As String

        sql = "Select * from P030_Print"
        sql &= " where "
        sql &= " P030_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
        sql &= " and P030_Ben = '" & Replace(ABen, "'", "''") & "'"
        sql &= " and P030_Name = '" & Replace(AName, "'", "''") & "'"
        sql &= " and P030_Anwendung = '" & Replace(ADgkz, "'", "''") & "'"
        sql &= " and P030_TableView = '" & Replace(ATabView, "'", "''") & "'"

        ds = ContentFormatter.GetDataSql("P030_Print", sql, da, Nothing, "", Nothing)

        If ds IsNot Nothing Then
            dt = ds.Tables("P030_Print")
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    dr = dt.Rows(0)
                    P030Read = dr

                End If

            End If

        End If

    End Function


#End Region

End Class
