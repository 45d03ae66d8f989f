' Static helpers that read and write system tables. They cover several jobs: printer and preview
' settings stored as XML, found through a fallback search; language texts and terminal groups
' exported only when changed since a given time; a language text inserted or else updated; shift
' and status tables loaded; reference and terminal-group rows read; event-log and login entries
' written through stored procedures. Each method builds a SQL string, doubling single quotes
' inside quoted string values, and runs it through ContentFormatter.GetDataSql, GetSqlRef or
' ContentFormatter.SQLDirect. The results come back as a row, a table, an id or a flag. The Ref-Id
' that SL00_Insert or SL00_LogInsert returns is the AId that the matching NextStep and Finish
' calls take. Company number and user id come from SystemConfig, and the connection, date
' separators, host and port come from SysVar.
Imports System.IO
Imports System.Xml
Imports System.Data.SqlClient

Partial Public Class TimeRecordData

    ''' <summary>
    ''' Drucken einlesen
    ''' </summary>
    ''' <param name="ABen">Benutzer</param>
    ''' <param name="AName">Drucker</param>
    ''' <param name="ADgkz">Dokument-Gruppe</param>
    ''' <param name="ATabView">Anzeige</param>
    Public Shared Function P030Get(ByVal ABen As String, ByVal AName As String, ByVal ADgkz As String, ByVal ATabView As String) As CLA_PrinterSettings
        ' myRet starts as a new CLA_PrinterSettings, so when no record, no config or no matching
        ' XML element is found the caller still gets an object holding its default values rather
        ' than Nothing.
        Dim myRet As New CLA_PrinterSettings
        Dim myXML As XmlDocument = Nothing
        Dim myXmlStr As String = ""
        Dim myXmlList As XmlNodeList
        Dim myXmlNode As XmlNode
        Dim myRec As DataRow = Nothing

        ' Read Definitions
        myRec = P030Read(ABen, AName, ADgkz, ATabView)                  ' BenId, Drucker, Dokument-Typ, Ausgabe-Kontext
        ' Each further read runs only while nothing has been found, and an empty string stands for
        ' "any" in the trailing comments, so the first row found wins. For example, user U1,
        ' printer P1, group G and view V with only a row for ("", P1, G, V) falls through the
        ' first two reads and stops at the third.
        If myRec Is Nothing Then
            myRec = P030Read(ABen, "", ADgkz, ATabView)                 ' BenId, *, Dokument-Typ, Ausgabe-Kontext
        End If
        If myRec Is Nothing Then
            myRec = P030Read("", AName, ADgkz, ATabView)                ' *, Drucker, Dokument-Typ, Ausgabe-Kontext
        End If
        If myRec Is Nothing Then
            myRec = P030Read(ABen, AName, "", ATabView)                 ' BenId, Drucker, *, Ausgabe-Kontext
        End If
        ' Once the printer-specific rows for the view are exhausted, the view is dropped too, but
        ' only rows for this user are tried before rows that carry no user.
        If myRec Is Nothing Then
            myRec = P030Read(ABen, AName, "", "")                       ' BenId, Drucker, *, *
        End If
        If myRec Is Nothing Then
            myRec = P030Read(ABen, "", "", "")                          ' BenId, *, *, *
        End If
        ' From here on no user is given, so the rows found are shared by all users; the last read,
        ' with every key empty, is the global default row.
        If myRec Is Nothing Then
            myRec = P030Read("", "", ADgkz, ATabView)                   ' *, *, Dokument-Typ, Ausgabe-Kontext
        End If
        If myRec Is Nothing Then
            myRec = P030Read("", "", "", ATabView)                      ' *, *, *, Ausgabe-Kontext
        End If
        If myRec Is Nothing Then
            myRec = P030Read("", "", "", "")                            ' *, *, *, *
        End If
        ' A found row whose P030_Config is DBNull leaves the defaults untouched; LoadXml has no
        ' Try around it here, so malformed XML raises its exception to the caller.
        If myRec IsNot Nothing Then
            myXML = New XmlDocument
            If myRec("P030_Config") IsNot DBNull.Value Then
                myXmlStr = CStr(myRec("P030_Config"))
                myXML.LoadXml(myXmlStr)

                ' Printer
                myXmlList = myXML.GetElementsByTagName("Printer")
                ' Only the first Printer element is used, and only its direct children are walked
                ' sibling by sibling; names are compared in upper case, so "copies" and "Copies"
                ' are both accepted.
                myXmlNode = myXmlList.Item(0)
                If myXmlNode IsNot Nothing Then
                    myXmlNode = myXmlNode.FirstChild
                    Do
                        If myXmlNode Is Nothing Then Exit Do
                        ' Numeric settings are set only when IsNumeric accepts the text, so "2"
                        ' sets Copies to 2 while "two" or an empty element keeps the default
                        ' value.
                        If myXmlNode.Name.ToUpper = "COPIES" And IsNumeric(myXmlNode.InnerText) Then myRet.Copies = CInt(myXmlNode.InnerText)
                        ' Text settings such as Orientation, PaperSource and PrinterName are
                        ' copied as they stand, with no check of the value.
                        If myXmlNode.Name.ToUpper = "ORIENTATION" Then myRet.Orientation = myXmlNode.InnerText
                        If myXmlNode.Name.ToUpper = "PAGEBIS" And IsNumeric(myXmlNode.InnerText) Then myRet.PageBis = CInt(myXmlNode.InnerText)
                        If myXmlNode.Name.ToUpper = "PAGEVON" And IsNumeric(myXmlNode.InnerText) Then myRet.PageVon = CInt(myXmlNode.InnerText)
                        If myXmlNode.Name.ToUpper = "PAPERSOURCE" Then myRet.PaperSource = myXmlNode.InnerText
                        If myXmlNode.Name.ToUpper = "DUPLEX" And IsNumeric(myXmlNode.InnerText) Then myRet.PrinterDuplex = CInt(myXmlNode.InnerText)
                        If myXmlNode.Name.ToUpper = "PRINTERNAME" Then myRet.PrinterName = myXmlNode.InnerText
                        ' If an element name occurs twice, the later sibling overwrites the value
                        ' taken from the earlier one.
                        myXmlNode = myXmlNode.NextSibling
                    Loop
                End If

                ' Print Preview
                myXmlList = myXML.GetElementsByTagName("Preview")
                ' The Preview block is read the same way: first Preview element only, direct
                ' children only, numeric values checked with IsNumeric before CInt.
                myXmlNode = myXmlList.Item(0)
                If myXmlNode IsNot Nothing Then
                    myXmlNode = myXmlNode.FirstChild
                    Do
                        If myXmlNode Is Nothing Then Exit Do
                        If myXmlNode.Name.ToUpper = "SHOWPREVIEW" And IsNumeric(myXmlNode.InnerText) Then myRet.Preview = CInt(myXmlNode.InnerText)
                        If myXmlNode.Name.ToUpper = "CLOSEBUTTON" And IsNumeric(myXmlNode.InnerText) Then myRet.ShowCloseButton = CInt(myXmlNode.InnerText)
                        If myXmlNode.Name.ToUpper = "EXPORTBUTTON" And IsNumeric(myXmlNode.InnerText) Then myRet.ShowExportButton = CInt(myXmlNode.InnerText)
                        If myXmlNode.Name.ToUpper = "PAGEBUTTON" And IsNumeric(myXmlNode.InnerText) Then myRet.ShowGotoPageButton = CInt(myXmlNode.InnerText)
                        If myXmlNode.Name.ToUpper = "GROUPTREE" And IsNumeric(myXmlNode.InnerText) Then myRet.ShowGroupTree = CInt(myXmlNode.InnerText)
                        If myXmlNode.Name.ToUpper = "GROUPTREEBUTTON" And IsNumeric(myXmlNode.InnerText) Then myRet.ShowGroupTreeButton = CInt(myXmlNode.InnerText)
                        If myXmlNode.Name.ToUpper = "NAVBUTTON" And IsNumeric(myXmlNode.InnerText) Then myRet.ShowPageNavigateButtons = CInt(myXmlNode.InnerText)
                        If myXmlNode.Name.ToUpper = "REFRESHBUTTON" And IsNumeric(myXmlNode.InnerText) Then myRet.ShowRefreshButton = CInt(myXmlNode.InnerText)
                        If myXmlNode.Name.ToUpper = "SEARCHBUTTON" And IsNumeric(myXmlNode.InnerText) Then myRet.ShowTextSearchButton = CInt(myXmlNode.InnerText)
                        If myXmlNode.Name.ToUpper = "ZOOM" And IsNumeric(myXmlNode.InnerText) Then myRet.Zoom = CInt(myXmlNode.InnerText)
                        If myXmlNode.Name.ToUpper = "ZOOMBUTTON" And IsNumeric(myXmlNode.InnerText) Then myRet.ShowZoomButton = CInt(myXmlNode.InnerText)
                        If myXmlNode.Name.ToUpper = "PRINTBUTTON" And IsNumeric(myXmlNode.InnerText) Then myRet.ShowPrintButton = CInt(myXmlNode.InnerText)
                        If myXmlNode.Name.ToUpper = "SHOWPREVIEW" And IsNumeric(myXmlNode.InnerText) Then myRet.Preview = CInt(myXmlNode.InnerText)
                        myXmlNode = myXmlNode.NextSibling
                    Loop
                End If
            End If
        End If

        ' The settings from the Printer and Preview blocks are combined in one object; a config
        ' holding only one of the blocks leaves the other block's properties at their defaults.
        Return myRet
    End Function

    ''' <summary>
    ''' Für Mobile den Export eine Tabelle erstellen
    ''' </summary>
    ''' <param name="ADate">Stand</param>
    ''' <returns>Tabelle</returns>
    Public Shared Function S903Export(ByVal ADate As DateTime, Optional ByVal ASprachkn As String = "") As DataTable
        Dim myTable As DataTable = Nothing
        Dim myAdapter As Object = Nothing
        Dim myData As DataSet = Nothing
        Dim myErstRec As DataRow = Nothing
        Dim aSql As String

        ' Table a holds the language texts; b is S903_Sprache_k joined on the same ID and language
        ' code, and as a left join it keeps texts with no b match, whose K_ columns are then
        ' DBNull.
        aSql = "Select a.S903_ID as S903_ID,a.S903_Sprachkn as S903_Sprachkn"
        aSql &= ", a.S903_Text as  S903_Text"
        aSql &= ", a.S903_TextTyp as S903_TextTyp, a.S903_Aenderung as S903_Aenderung "
        aSql &= ",b.S903_ID as K_ID,b.S903_TextTyp,b.S903_Text as K_Text "
        aSql &= " from S903_Sprache as a "
        aSql &= " left join S903_Sprache_k as b on b.S903_Id = a.s903_id and b.S903_Sprachkn = a.S903_Sprachkn"
        ' The default empty ASprachkn adds no filter, so texts in every language are exported.
        If ASprachkn.Length > 0 Then
            aSql &= " where a.S903_Sprachkn = '" & Replace(ASprachkn, "'", "''") & "'"
        End If
        ' Sorting by change time descending puts the newest change in row 0, which the date check
        ' below relies on.
        aSql &= " order by a.S903_Aenderung desc"
        myData = ContentFormatter.GetDataSql("S903_Sprache", aSql, myAdapter, Nothing, "", Nothing)
        If myData IsNot Nothing Then
            myTable = myData.Tables("S903_Sprache")
            If myTable.Rows.Count > 0 Then
                myErstRec = myTable.Rows(0)
                ' When ADate is later than the newest S903_Aenderung nothing has changed since
                ' then and Nothing is returned. For example, ADate 10:00 with a latest change at
                ' 09:30 gives Nothing, while a latest change at 10:30 or exactly 10:00 gives the
                ' whole table. An empty result is returned as the empty table.
                If ADate > myErstRec("S903_Aenderung") Then
                    myTable = Nothing
                End If
            End If
        End If
        ' The table reference is already held in myTable before the DataSet and the adapter are
        ' disposed.
        If myData IsNot Nothing Then myData.Dispose()
        If myAdapter IsNot Nothing Then myAdapter.dispose()
        Return myTable
    End Function

    ''' <summary>
    ''' Schreiben eines Textes
    ''' </summary>
    ''' <param name="AID">Text-Id</param>
    ''' <param name="ATextTyp">Text-Typ</param>
    ''' <param name="AText">Text</param>
    Public Shared Function S903Insert(ByVal ADate As Date, ByVal AID As String, ByVal ASprachKn As String, ByVal AText As String, ByVal ATextTyp As String,
                                      ByVal AUpdate As Boolean, ByRef ASqlCmd As IDbCommand) As Boolean
        ' myRet is False when neither the insert nor the update took effect.
        Dim myRet As Boolean = True
        Dim mySql As String
        Dim myError As Integer
        Dim mySqlErr As Object
        Dim myUpdate As Boolean
        Dim myDate As String

        myUpdate = False
        ' Format 3 is the one SL90Insert marks as SQL date format; the same timestamp is written
        ' as both creation and change time of a new row.
        myDate = DaltetecHelper.GetDate(3, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ' The insert is always tried first, and only a failed insert can lead to the update below.
        mySql = "INSERT INTO S903_Sprache ("
        mySql &= "S903_ID"
        mySql &= " ,S903_SprachKn"
        mySql &= " ,S903_Text"
        mySql &= " ,S903_TextTyp"
        mySql &= " ,S903_Anlage"
        mySql &= " ,S903_Aenderung"
        mySql &= " ,S903_User"
        mySql &= ") VALUES ("
        mySql &= "'" & Replace(AID, "'", "''") & "' "
        mySql &= ",'" & Replace(ASprachKn, "'", "''") & "'"
        mySql &= ",'" & Replace(AText, "'", "''") & "'"
        mySql &= ",'" & Replace(ATextTyp, "'", "''") & "'"
        mySql &= ",'" & myDate & "' "
        mySql &= ",'" & myDate & "' "
        mySql &= ",'" & Replace(SystemConfig.G_User.UserId, "'", "''") & "'"
        mySql &= ")"
        Try
            ' When the caller passes Nothing, a command is created on SysVar.DBCon and handed back
            ' through the ByRef parameter; the update below also runs through this command, so
            ' both statements share it.
            If ASqlCmd Is Nothing Then
                ASqlCmd = SysVar.DBCon.CreateCommand
            End If
            ASqlCmd.CommandText = mySql
            ASqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            myRet = False
            ' Exceptions of any other type are caught too but leave myUpdate False, so the
            ' function just returns False; mySqlErr is typed Object so Number is read late-bound
            ' from either provider's exception.
            If TypeOf (ex) Is SqlException OrElse TypeOf (ex) Is Advantage.Data.Provider.AdsException Then
                mySqlErr = ex
                ' 2627 is the SQL Server duplicate-key error, so an existing ID and language pair
                ' is updated only when AUpdate is set. 1204 and 1205 (lock resources, deadlock
                ' victim) and every other error give False without a retry or update.
                Select Case mySqlErr.Number
                    Case 1204, 1205              ' ADO - Update Error, MSSQL, Deadlock
                    Case 2627                    ' Object exists 
                        myUpdate = AUpdate
                    Case Else
                End Select
            End If
        End Try
        ' The update sets only text, change time and user for the existing ID and language pair,
        ' so S903_TextTyp and S903_Anlage keep their stored values; SQLDirect returning an empty
        ' string counts as success and sets myRet back to True after the failed insert.
        If myUpdate Then
            mySql = "Update S903_Sprache"
            mySql &= " set "
            mySql &= "S903_Text = '" & Replace(AText, "'", "''") & "'"
            mySql &= ",S903_Aenderung = '" & myDate & "'"
            mySql &= ",S903_User ='" & Replace(SystemConfig.G_User.UserId, "'", "''") & "'"
            mySql &= " where "
            mySql &= " S903_ID ='" & Replace(AID, "'", "''") & "'"
            mySql &= " and S903_SprachKn ='" & Replace(ASprachKn, "'", "''") & "'"
            myRet = (ContentFormatter.SQLDirect(mySql, "S903Insert", ASqlCmd, "", False).Length = 0)
        End If
        Return myRet
    End Function

    ''' <summary>
    ''' Schichten-Tabelle laden
    ''' </summary>
    Public Shared Function S935Table() As DataTable
        Dim myTable As DataTable = Nothing
        Dim myAdapter As Object = Nothing
        Dim myData As DataSet = Nothing
        Dim myRow As DataRow = Nothing
        Dim aSql As String = ""

        ' Only shifts of the current company (SystemConfig.G_Comp.Nr) are loaded, in S935_Sort
        ' order; Nothing is returned when GetDataSql yields no DataSet.
        aSql = "Select * "
        aSql &= " from S935_Schichten"
        aSql &= " where "
        aSql &= " S935_FirmaNr = '" & Replace(SystemConfig.G_Comp.Nr, "'", "''") & "'"
        aSql &= " order by S935_Sort"

        myData = ContentFormatter.GetDataSql("S935_Schichten", aSql, myAdapter, Nothing, "", Nothing)
        If myData IsNot Nothing Then
            myTable = myData.Tables("S935_Schichten")
        End If
        If myData IsNot Nothing Then myData.Dispose()
        If myAdapter IsNot Nothing Then myAdapter.dispose()
        Return myTable

    End Function

    ''' <summary>
    ''' Reads a reference row by type and reference id; with no match, or no DataSet, Nothing is
    ''' returned, and with several matches the first row the query returns is used, as no ORDER BY
    ''' is given.
    ''' </summary>
    Public Shared Function S984Read(ByVal ATyp As String, ByVal ARefId As String) As DataRow
        Dim myRow As DataRow = Nothing
        Dim aSql As String
        Dim myAdapter As Object = Nothing
        Dim myData As DataSet = Nothing
        Dim myTable As DataTable = Nothing
        Dim myFirst As DataRow = Nothing

        ' Read Table
        aSql = "Select * from S984_Referenz  where "
        aSql &= " S984_Typ = '" & Replace(ATyp, "'", "''") & "'"
        aSql &= " and S984_RefId = '" & Replace(ARefId, "'", "''") & "'"
        myData = ContentFormatter.GetDataSql("S984_Referenz", aSql, myAdapter, Nothing, "", Nothing)
        If myData IsNot Nothing Then
            myTable = myData.Tables("S984_Referenz")
            If myTable IsNot Nothing Then
                If myTable.Rows.Count > 0 Then
                    myRow = myTable.Rows(0)
                End If
            End If
            myTable.Dispose()
            myData.Dispose()
        End If
        Return myRow
    End Function

    ''' <summary>
    ''' Terminal-Gruppen für den Export laden
    ''' </summary>
    ''' <param name="ADate">Stand</param>
    ''' <returns>Tabelle</returns>
    Public Shared Function S993Export(ByVal ADate As DateTime) As DataTable
        Dim myAdapter As Object = Nothing
        Dim myData As DataSet = Nothing
        Dim myTable As DataTable = Nothing
        Dim myFirst As DataRow = Nothing
        Dim mySql As String = ""

        ' Terminal groups of the current company are sorted newest change first for the same check
        ' as in S903Export. Nothing comes back when ADate is later than the latest S993_Aenderung
        ' or when GetSqlRef returns False. GetSqlRef reports success as a Boolean and the DataSet
        ' is read from myData afterwards.
        mySql = "Select * from S993_TerminalGroups where "
        mySql &= "S993_FirmaNr = '" & Replace(SystemConfig.G_Comp.Nr, "'", "''") & "' "
        mySql &= " order by S993_Aenderung desc"
        If GetSqlRef("S993_TerminalGroups", mySql, myData, myAdapter, Nothing) Then
            myTable = myData.Tables("S993_TerminalGroups")
            If myTable IsNot Nothing Then
                If myTable.Rows.Count > 0 Then
                    myFirst = myTable.Rows(0)
                    If ADate > myFirst("S993_Aenderung") Then
                        myTable = Nothing
                    End If
                End If
            End If
        End If
        Return myTable
    End Function

    ''' <summary>
    ''' Terminal-Gruppe lesen
    ''' </summary>
    ''' <param name="AGrpNr">Gruppen-Nr</param>
    ''' <param name="ATerminal">Terminal</param>
    Public Shared Function S993Get(ByVal AGrpNr As String, ByVal ATerminal As String) As DataRow
        Dim myRow As DataRow = Nothing
        Dim myAdapter As Object = Nothing
        Dim myData As DataSet = Nothing
        Dim myTable As DataTable
        Dim mySql As String = ""

        ' The row is selected by company, group number and terminal together; the first match is
        ' returned, or Nothing when none exists or GetSqlRef returns False.
        mySql = "Select * from S993_TerminalGroups where "
        mySql &= "S993_FirmaNr = '" & Replace(SystemConfig.G_Comp.Nr, "'", "''") & "'"
        mySql &= " and S993_NR = '" & Replace(AGrpNr, "'", "''") & "' "
        mySql &= " and S993_Terminal = '" & Replace(ATerminal, "'", "''") & "' "
        If GetSqlRef("S993_TerminalGroups", mySql, myData, myAdapter, Nothing) Then
            myTable = myData.Tables("S993_TerminalGroups")
            If myTable IsNot Nothing Then
                If myTable.Rows.Count > 0 Then
                    myRow = myTable.Rows(0)
                End If
                myTable.Dispose()
            End If
            myData.Dispose()
        End If
        Return myRow
    End Function

    ''' <summary>
    ''' Tabelle über Alias lesen
    ''' </summary>
    ''' <param name="ATable">Tabellen-Alias</param>
    ''' <returns>Tabelle</returns>
    Public Shared Function SAGetAll(ByVal ATable As String) As DataTable
        Dim myTable As DataTable = Nothing
        Dim aSql As String
        Dim myAdapter As Object = Nothing
        Dim myData As DataSet = Nothing
        Dim aTabNam As String = ""

        ' The aliases are matched in any case, so "sa01" maps to SA01_AufStatErf. Any other value
        ' is used unchanged, both as the table name in the FROM clause and as the DataSet table
        ' name used to pick the result.
        Select Case ATable.ToUpper
            Case "SA00"
                aTabNam = "SA00_AufStat"
            Case "SA01"
                aTabNam = "SA01_AufStatErf"
            Case Else
                aTabNam = ATable
        End Select
        ' All rows are read with no company or other filter.
        aSql = "Select * from " & aTabNam
        myData = ContentFormatter.GetDataSql(aTabNam, aSql, myAdapter, Nothing, "", Nothing)
        If myData IsNot Nothing Then
            myTable = myData.Tables(aTabNam)
        End If
        Return myTable

    End Function

    ''' <summary>
    ''' Tabelle mit Status-Definitionen laden
    ''' </summary>
    ''' <returns>Tabelle</returns>
    Public Shared Function SA00GetAll() As DataTable
        Dim myTable As DataTable = Nothing
        Dim aSql As String
        Dim myAdapter As Object = Nothing
        Dim myData As DataSet = Nothing

        ' Gives the same rows as SAGetAll("SA00"), with no filter.
        aSql = "Select * from SA00_AufStat"
        myData = ContentFormatter.GetDataSql("SA00_AufStat", aSql, myAdapter, Nothing, "", Nothing)
        If myData IsNot Nothing Then
            myTable = myData.Tables("SA00_AufStat")
        End If
        Return myTable
    End Function

    ''' <summary>
    ''' Tabelle mit Schritt-Definitionen laden
    ''' </summary>
    ''' <returns>Tabelle</returns>
    Public Shared Function SA01GetAll() As DataTable
        Dim myTable As DataTable = Nothing
        Dim aSql As String
        Dim myAdapter As Object = Nothing
        Dim myData As DataSet = Nothing

        ' Gives the same rows as SAGetAll("SA01"), with no filter.
        aSql = "Select * from SA01_AufStatErf"
        myData = ContentFormatter.GetDataSql("SA01_AufStatErf", aSql, myAdapter, Nothing, "", Nothing)
        If myData IsNot Nothing Then
            myTable = myData.Tables("SA01_AufStatErf")
        End If
        Return myTable
    End Function

    ''' <summary>
    ''' Ereignis Protokoll Eröffnen
    ''' </summary>
    ''' <returns>Ref-Id</returns>
    Public Shared Function SL00_Insert(ByVal AName As String, ByVal ABez As String, ByVal AHost As String, ByVal APlan As Integer) As Long
        Dim myRet As Long = 0
        Dim myAdapter As Object = Nothing
        Dim myData As DataSet = Nothing
        Dim myTable As DataTable = Nothing
        Dim myRow As DataRow = Nothing
        Dim mySql As String = ""

        ' The batch declares an output variable, lets the stored procedure write the new reference
        ' id into it, and then selects it as column xret, so the id arrives as a one-row result
        ' that GetDataSql can read.
        mySql = "declare @RefId bigint"
        mySql &= " exec ksmaster.dbo.kspr_SL00Insert "
        mySql &= " '" & Replace(AName, "'", "''") & "','" & Replace(ABez, "'", "''") & "','" & Replace(AHost, "'", "''") & "'," & APlan.ToString
        mySql &= ",@RefId = @RefId output"
        mySql &= " select @RefId as xret"

        ' The first argument names the result table "SL00", which is why the table is looked up
        ' under that name below.
        myData = ContentFormatter.GetDataSql("SL00", mySql, myAdapter, Nothing, "", Nothing)
        If myData IsNot Nothing Then
            myTable = myData.Tables("SL00")
            If myTable IsNot Nothing Then
                If myTable.Rows.Count > 0 Then
                    myRow = myTable.Rows(0)
                    ' 0 is returned when there is no DataSet, no row or a DBNull xret, so a result
                    ' of 0 means no reference id was obtained.
                    If myRow("xret") IsNot DBNull.Value Then
                        myRet = myRow("xret")
                    End If
                    myRow = Nothing
                End If
                myTable.Dispose()
            End If
            myData.Dispose()
        End If
        myAdapter = Nothing
        Return myRet
    End Function

    ''' <summary>
    ''' Nächster Schritt im Ereignisprotokoll
    ''' </summary>
    ''' <param name="AId">Ref-Id</param>
    ''' <param name="AReal">Realzeit</param>
    ''' <param name="AStep">Schritt</param>
    ''' <param name="AStatus">Status</param>
    ''' <param name="AError">ErrorCode</param>
    ''' <param name="ASqlCmd">SqlCommand</param>
    Public Shared Sub SL00_NextStep(ByVal AId As Long, ByVal AReal As Integer, ByVal AStep As Integer, ByVal AStatus As Integer, ByVal AError As Integer, ByRef ASqlCmd As Object)
        Dim mySql As String = ""

        Try
            ' The numeric arguments are written unquoted and passed positionally in the order id,
            ' real time, step, status, error.
            mySql &= " exec ksmaster.dbo.kspr_SL00NextStep "
            mySql &= " " & AId.ToString & "," & AReal.ToString & "," & AStep.ToString & "," & AStatus.ToString & "," & AError.ToString
            ' Any exception is caught and dropped and the string SQLDirect returns is not checked,
            ' so the caller gets no sign whether the step was logged.
            ContentFormatter.SQLDirect(mySql, "SL00_NextStep", ASqlCmd, "", False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Ereignis Protokoll Abschliessen
    ''' </summary>
    ''' <param name="AStatus">Status</param>
    Public Shared Sub SL00_Finish(ByVal AId As Long, ByVal AReal As Integer, ByVal AStatus As Integer, ByRef ASqlCmd As Object)
        Dim mySql As String = ""

        Try
            ' Passes id, real time and status positionally; as in SL00_NextStep, errors are caught
            ' and dropped without any report to the caller.
            mySql &= " exec ksmaster.dbo.kspr_SL00Finish "
            mySql &= " " & AId.ToString & "," & AReal.ToString & "," & AStatus.ToString
            ContentFormatter.SQLDirect(mySql, "SL00_Finish", ASqlCmd, "", False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Ereignis Protokoll Eröffnen
    ''' </summary>
    ''' <returns>Ref-Id</returns>
    Public Shared Function SL00_LogInsert(ByVal AName As String, ByVal ABez As String, ByVal AHost As String, ByVal APlan As Integer) As Long
        Dim myRet As Long = 0
        Dim myAdapter As Object = Nothing
        Dim myData As DataSet = Nothing
        Dim myTable As DataTable = Nothing
        Dim myRow As DataRow = Nothing
        Dim mySql As String = ""

        ' Built exactly like SL00_Insert but calls kspr_SL00LogInsert; the id is read from the
        ' same "SL00" table and column xret, and 0 again means no id came back.
        mySql = "declare @RefId bigint"
        mySql &= " exec ksmaster.dbo.kspr_SL00LogInsert "
        mySql &= " '" & Replace(AName, "'", "''") & "','" & Replace(ABez, "'", "''") & "','" & Replace(AHost, "'", "''") & "'," & APlan.ToString
        mySql &= ",@RefId = @RefId output"
        mySql &= " select @RefId as xret"

        myData = ContentFormatter.GetDataSql("SL00", mySql, myAdapter, Nothing, "", Nothing)
        If myData IsNot Nothing Then
            myTable = myData.Tables("SL00")
            If myTable IsNot Nothing Then
                If myTable.Rows.Count > 0 Then
                    myRow = myTable.Rows(0)
                    If myRow("xret") IsNot DBNull.Value Then
                        myRet = myRow("xret")
                    End If
                    myRow = Nothing
                End If
                myTable.Dispose()
            End If
            myData.Dispose()
        End If
        myAdapter = Nothing
        Return myRet
    End Function

    ''' <summary>
    ''' Nächster Schritt im Ereignisprotokoll
    ''' </summary>
    ''' <param name="AId">Ref-Id</param>
    ''' <param name="AReal">Realzeit</param>
    ''' <param name="AStep">Schritt</param>
    ''' <param name="AStatus">Status</param>
    ''' <param name="AError">ErrorCode</param>
    ''' <param name="ASqlCmd">SqlCommand</param>
    Public Shared Sub SL00_LogNextStep(ByVal AId As Long, ByVal AReal As Integer, ByVal AStep As Integer, ByVal AStatus As Integer, ByVal AError As Integer, ByRef ASqlCmd As Object)
        Dim mySql As String = ""

        Try
            ' Same argument order as SL00_NextStep (id, real time, step, status, error), sent to
            ' kspr_SL00LogNextStep; failures are caught and dropped.
            mySql &= " exec ksmaster.dbo.kspr_SL00LogNextStep "
            mySql &= " " & AId.ToString & "," & AReal.ToString & "," & AStep.ToString & "," & AStatus.ToString & "," & AError.ToString
            ContentFormatter.SQLDirect(mySql, "SL00_LogNextStep", ASqlCmd, "", False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Ereignis Protokoll Abschliessen
    ''' </summary>
    ''' <param name="AStatus">Status</param>
    Public Shared Sub SL00_LogFinish(ByVal AId As Long, ByVal AReal As Integer, ByVal AStatus As Integer, ByRef ASqlCmd As Object)
        Dim mySql As String = ""

        Try
            ' Same argument order as SL00_Finish (id, real time, status), sent to
            ' kspr_SL00LogFinish; failures are caught and dropped.
            mySql &= " exec ksmaster.dbo.kspr_SL00LogFinish "
            mySql &= " " & AId.ToString & "," & AReal.ToString & "," & AStatus.ToString
            ContentFormatter.SQLDirect(mySql, "SL00_LogFinish", ASqlCmd, "", False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Schritt einfügen
    ''' </summary>
    ''' <param name="ARefId">Ref.Nr</param>
    ''' <param name="ALfdNr">Laufende Nummer</param>
    ''' <param name="AName">Schritt</param>
    ''' <param name="ABez">Text</param>
    ''' <param name="APlan">Sekunden</param>
    ''' <param name="ASqlCmd">Sql-Command</param>
    Public Shared Sub SL01_Insert(ByVal ARefId As Long, ByVal ALfdNr As Integer,
                                  ByVal AName As String, ByVal ABez As String, ByVal APlan As Integer, ByRef ASqlCmd As Object)
        Dim mySql As String = ""

        Try
            ' The step is identified by reference id and running number; name and text go in as
            ' quoted strings with doubled single quotes, the planned seconds unquoted.
            mySql = " exec ksmaster.dbo.kspr_SL01Insert " & ARefId.ToString & ", " & ALfdNr.ToString & ", '" & Replace(AName, "'", "''") & "','" & Replace(ABez, "'", "''") & "', " & APlan.ToString
            ContentFormatter.SQLDirect(mySql, "SL01_Insert", ASqlCmd, "", False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Es wurde ein neuer Schritt gestartet
    ''' </summary>
    ''' <param name="ARefId">Ref.Nr</param>
    ''' <param name="ALfdNr">Laufende Nummer</param>
    ''' <param name="AReal">Aktuelle Zeit</param>
    ''' <param name="AStatus">Status</param>
    ''' <param name="ASqlCmd">Sql-Command</param>
    Public Shared Sub SL01_NextStep(ByVal ARefId As Long, ByVal ALfdNr As Integer, ByVal AReal As Integer, ByVal AStatus As Integer, ByRef ASqlCmd As Object)
        Dim mySql As String = ""

        Try
            ' The step is addressed by reference id and running number, followed by real time and
            ' status; any failure is caught and dropped.
            mySql &= " exec ksmaster.dbo.kspr_SL01NextStep "
            mySql &= " " & ARefId.ToString & "," & ALfdNr.ToString & "," & AReal.ToString & "," & AStatus.ToString
            ContentFormatter.SQLDirect(mySql, "SL01_NextStep", ASqlCmd, "", False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Der Schritt wird abgeschlossen
    ''' </summary>
    ''' <param name="ARefId">Ref.Nr</param>
    ''' <param name="ALfdNr">Laufende Nummer</param>
    ''' <param name="AReal">Echte Zeit</param>
    ''' <param name="AStatus">Status</param>
    ''' <param name="AError">Error</param>
    ''' <param name="ASqlCmd">Sql-Command</param>
    Public Shared Sub SL01_Finish(ByVal ARefId As Long, ByVal ALfdNr As Integer, ByVal AReal As Integer, ByVal AStatus As Integer, ByVal AError As Integer, ByRef ASqlCmd As Object)
        Dim mySql As String = ""

        Try
            ' The same step key as SL01_NextStep is passed, followed by real time, status and
            ' error code; any failure is caught and dropped.
            mySql &= " exec ksmaster.dbo.kspr_SL01Finish "
            mySql &= " " & ARefId.ToString & "," & ALfdNr.ToString & "," & AReal.ToString & "," & AStatus.ToString & "," & AError.ToString
            ContentFormatter.SQLDirect(mySql, "SL01_Finish", ASqlCmd, "", False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Login eintragen
    ''' </summary>
    ''' <param name="AVorgang">Kopierschutz-Vorgang, Datei ...</param>
    ''' <param name="APersNr">Personal Nr</param>
    ''' <param name="ATyp">Laufwerk, Unter ...</param>
    ''' <param name="APath">Dateiname</param>
    Public Shared Function SL90Insert(ByVal AVorgang As String, ByVal APersNr As Long, ByVal ATyp As String, ByVal APath As String, Optional ByRef ASqlCmd As IDbCommand = Nothing) As Boolean
        ' myRet is never changed after this line, so the function returns True whatever SQLDirect
        ' reports.
        Dim myRet As Boolean = True
        Dim mySql As String
        Dim mySqlCmd As IDbCommand = ASqlCmd
        Dim myInfo As FileInfo
        Dim myVersion As String
        Dim myUpdate As Boolean = False
        Dim myClient As String
        Dim myDate As String
        Dim myRealTime As String
        Dim myNowTime As String
        Dim myExcpt As Exception

        ' Time
        myDate = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)         ' in SQL Format (JJJJMMDD hh:mm:ss)
        ' Format 5 gives the day id written to SL90_TagId, while format 3 gives the SQL date and
        ' time used for SL90_Datum, SL90_Anlage and SL90_Aenderung.
        myRealTime = DaltetecHelper.GetDate(5, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)     ' TagId JJMMTT
        myNowTime = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)      ' Zeit Jetzt

        ' Version
        myVersion = My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." _
                        & My.Application.Info.Version.Build.ToString & "." & My.Application.Info.Version.Revision.ToString
        ' When FileInfo or LastWriteTime throws, the exception is only kept in myExcpt and the
        ' version stays without a file date; otherwise the last write time is appended after " -
        ' ".
        Try
            myInfo = New FileInfo(APath)
            myVersion = myVersion & " - " & myInfo.LastWriteTime
        Catch ex As Exception
            myExcpt = ex
        End Try

        ' The client is recorded as host and port joined by a colon, for example "host1:8080".
        myClient = SysVar.G_HostName & ":" & SysVar.G_Port.ToString

        ' INSERT
        mySql = "INSERT INTO  SL90_Login ( "
        mySql &= " SL90_FirmaNr,"
        mySql &= " SL90_BenId,"
        mySql &= " SL90_Client,"
        mySql &= " SL90_Datum,"
        mySql &= " SL90_TagId,"
        mySql &= " SL90_PersNr,"
        mySql &= " SL90_Vorgang,"
        mySql &= " SL90_Typ,"
        mySql &= " SL90_Version,"
        mySql &= " SL90_Anlage,"
        mySql &= " SL90_Aenderung,"
        mySql &= " SL90_User"
        mySql &= " ) VALUES ("
        mySql &= "'" & Replace(SystemConfig.G_Comp.Nr, "'", "''") & "',"
        mySql &= "'" & Replace(SystemConfig.G_User.UserId, "'", "''") & "',"
        mySql &= "'" & Replace(myClient, "'", "''") & "',"
        mySql &= "'" & myDate & "',"
        mySql &= "'" & myRealTime & "',"
        mySql &= APersNr.ToString & ","
        mySql &= "'" & Replace(AVorgang, "'", "''") & "',"
        mySql &= "'" & Replace(ATyp, "'", "''") & "',"
        mySql &= "'" & Replace(myVersion, "'", "''") & "',"
        mySql &= "'" & myNowTime & "',"
        mySql &= "'" & myNowTime & "',"
        mySql &= "'" & Replace(SystemConfig.G_User.UserId, "'", "''") & "'"
        mySql &= ");"
        ' ASqlCmd is passed on by reference, so a command given by the caller is the one SQLDirect
        ' uses.
        ContentFormatter.SQLDirect(mySql, "SL90Insert", ASqlCmd, "", False)
        Return myRet
    End Function

End Class
