Partial Public Class TimeRecordData
    Public Delegate Sub OnErrorEventHandler(ByVal Sender As Object, ByVal e As Exception, ByVal ASql As String, ByVal AMsgNr As String)
    ''' <summary>
    ''' AEx is passed ByRef, so a handler can replace the exception object that the caller holds
    ''' after invoking it.
    ''' </summary>
    Public Delegate Sub OnErrorMsgEventHandler(ByVal Sender As Object, ByRef AEx As Exception, ByVal ARoutine As String, ByVal AMsgnr As String, ByVal ASql As String, ByVal AMsg As String, ByVal Axmld As System.Xml.XmlDocument)
    Public Delegate Sub OnLogEventHandler(ByVal Sender As Object, ByVal ALogType As String, ByVal ALogText As String)
    ''' <summary>
    ''' Turns raw text into an SQL literal for column ADC and picks the form by the column's .NET
    ''' type name. Numbers go unquoted, dates go through the date formatter, and everything else is
    ''' quoted. The type test matches substrings, so System.Int64 or System.Single fall to the
    ''' quoted branch.
    ''' </summary>
    Public Shared Function GetFieldValue(ByVal AFieldValue As String, ByRef ADC As DataColumn) As String
        Dim xSql As String

        ' Doubled quotes are first collapsed and then every quote is doubled, so text that is
        ' already escaped isn't escaped twice. O''Neil becomes O'Neil and then O''Neil, the same
        ' result as plain O'Neil.
        AFieldValue = Replace(AFieldValue, "''", "'")
        AFieldValue = Replace(AFieldValue, "'", "''")

        If InStr(ADC.DataType.ToString.ToUpper(), "DECIMAL") > 0 Or InStr(ADC.DataType.ToString.ToUpper(), "DOUBLE") > 0 Or InStr(ADC.DataType.ToString.ToUpper(), "INT32") > 0 Or InStr(ADC.DataType.ToString.ToUpper(), "INT16") > 0 Then
            ' A blank number is written as 0, and a decimal comma becomes a point, so 12,5 yields
            ' 12.5 unquoted.
            If Trim(AFieldValue).Length = 0 Then AFieldValue = "0"
            xSql = Replace(AFieldValue, ",", ".")
            Dim xNumber As Double
            ' Parsing with the invariant culture tests for a plain number. For example, 1.234,5
            ' becomes 1.234.5, fails to parse and is sent quoted.
            If Not Double.TryParse(xSql, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, xNumber) Then
                xSql = "'" & xSql & "'"
            End If
        Else
            ' DATETIME is tested before DATE because System.DateTime contains both words. The DATE
            ' branch sees only other type names containing DATE and uses a different format code.
            If InStr(ADC.DataType.ToString.ToUpper(), "DATETIME") <> 0 Then
                Try
                    ' Date.MinValue, the default of an unset date, and an empty value are written
                    ' as NULL. Another value that doesn't convert stays as given and is quoted.
                    AFieldValue = DaltetecHelper.GetDate(3, CDate(AFieldValue), SysVar.G_SepDate, SysVar.G_SepTime, True)
                    If Mid(AFieldValue, 1, 10) = "01.01.0001" Then AFieldValue = "NULL"
                Catch ex As Exception
                    If Trim(AFieldValue).Length = 0 Then AFieldValue = "NULL"
                End Try
            Else
                If InStr(ADC.DataType.ToString.ToUpper(), "DATE") <> 0 Then
                    'Access kommt mit dem Datum nicht klar.
                    Try
                        AFieldValue = DaltetecHelper.GetDate(5, CDate(AFieldValue), SysVar.G_SepDate, SysVar.G_SepTime, True)
                        If Mid(AFieldValue, 1, 10) = "01.01.0001" Then AFieldValue = "NULL"
                    Catch ex As Exception
                        If Trim(AFieldValue).Length = 0 Then AFieldValue = "NULL"
                    End Try
                End If
            End If
            ' Only the literal NULL stays unquoted; every other date or text result is wrapped in
            ' single quotes.
            If AFieldValue = "NULL" Then
                xSql = AFieldValue
            Else
                xSql = "'" & AFieldValue & "'"
            End If
        End If
        Return xSql
    End Function
    ''' <summary>
    ''' Builds an XML string with one row element named ATableName and one child per entry of ACl,
    ''' from index 0 to Countx - 1. A Nothing value gives an empty element, and other values are
    ''' escaped through XMLWhiteSpace. Lines end with vbCr only.
    ''' </summary>
    Public Shared Function XMLFromCl(ByVal ATableName As String, ByRef ACl As CollectionVars) As String
        Dim xRet As String = ""
        Dim xx As Integer
        Dim xAVar As Vars
        Dim xval As String
        xRet = "<?xml version=""1.0"" standalone=""yes"" ?>" & vbCr
        xRet = xRet & "<NewDataSet>" & vbCr
        xRet = xRet & "<" & ATableName & ">" & vbCr
        For xx = 0 To ACl.Countx - 1
            xAVar = ACl.CLVars(xx)
            If Not xAVar.Value Is Nothing Then
                xval = xAVar.Value.ToString
            Else
                xval = ""
            End If
            xval = XMLWhiteSpace(xval)
            xRet = xRet & "<" & xAVar.FieldName & ">" & xval & "</" & xAVar.FieldName & ">" & vbCr
        Next
        xRet = xRet & "</" & ATableName & ">" & vbCr
        xRet = xRet & "</NewDataSet>" & vbCr
        Return xRet
    End Function
    ''' <summary>
    ''' Serialises every row of Adt as an element named after the table's TableName, with one child
    ''' per column in column order. DBNull gives an empty element, and no line breaks are written
    ''' between rows.
    ''' </summary>
    Public Shared Function WriteXMLFromDt(ByVal AFileName As String, ByVal Adt As DataTable) As String
        Dim xRet As String = ""
        xRet = "<?xml version=""1.0"" standalone=""yes"" ?>" & vbCr
        xRet = xRet & "<NewDataSet>" & vbCr
        Dim xRow As DataRow
        Dim xCol As DataColumn
        Dim xWert As String
        For xx As Integer = 0 To Adt.Rows.Count - 1
            xRow = Adt.Rows(xx)
            xRet = xRet & "<" & Adt.TableName & ">"
            For xxx As Integer = 0 To Adt.Columns.Count - 1
                xCol = Adt.Columns(xxx)
                xWert = ""
                If Not xRow(xCol.ColumnName) Is DBNull.Value Then
                    xWert = xRow(xCol.ColumnName).ToString
                    xWert = XMLWhiteSpace(xWert)
                End If
                xRet = xRet & "<" & xCol.ColumnName & ">" & xWert & "</" & xCol.ColumnName & ">"
            Next
            xRet = xRet & "</" & Adt.TableName & ">"
        Next
        xRet = xRet & "</NewDataSet>" & vbCr
        Return xRet
    End Function
    ''' <summary>
    ''' Escapes the five XML special characters so a value can sit inside element text; for example,
    ''' a&lt;b &amp; "c" becomes a&amp;lt;b &amp;amp; &amp;quot;c&amp;quot;.
    ''' </summary>
    Private Shared Function XMLWhiteSpace(ByVal AValue As String) As String
        Dim xRet As String
        ' The ampersand is replaced first; done later, it would turn the "&lt;" produced below
        ' into "&amp;lt;".
        xRet = Replace(AValue, "&", "&amp;")
        xRet = Replace(xRet, "<", "&lt;")
        xRet = Replace(xRet, ">", "&gt;")
        xRet = Replace(xRet, """", "&quot;")
        xRet = Replace(xRet, "'", "&apos;")
        Return xRet
    End Function
    ''' <summary>
    ''' Reads three limits from fixed positions of ASerialNumber and returns them through the ByRef
    ''' arguments. The return value stays empty unless the person count is over the limit.
    ''' </summary>
    Public Shared Function ValidateSerialNumber(ByVal AModul As String, ByVal ASerialNumber As String, ByRef AMaxClient As Integer, ByRef AMaxTerm As Integer, ByRef AMaxPers As Integer, ByRef ARestCnt As Integer, ByRef ARestDays As Integer) As String
        'ARestCnt, ARestDays = -1 kein Zugriff Saldoliste, Seitenübersicht
        '                    = 0 kein Zugriff Sendung
        Dim xRet As String = ""
        Dim xClient As Integer = 0
        Dim xTerm As Integer = 0
        Dim xPers As Integer = 0

        Dim xIsnTime As Date
        Dim xCnt As Long
        Dim xDays As TimeSpan
        ARestCnt = -1
        ARestDays = -1
        Try
            ' Each Mid result converts implicitly to Integer, and text that doesn't convert leaves
            ' that limit at 0. For 012-005-0100 the parts are 012, 005 and 0100, giving 12, 5 and
            ' 100; characters 4 and 8 are skipped.
            xClient = Mid(ASerialNumber, 1, 3)
        Catch ex As Exception
        End Try
        Try
            xTerm = Mid(ASerialNumber, 5, 3)
        Catch ex As Exception
        End Try
        Try
            xPers = Mid(ASerialNumber, 9, 4)
        Catch ex As Exception
        End Try
        ' When all three parts are 0, the method returns at once, leaving the three max outputs
        ' untouched and both rest values at -1.
        If xClient + xTerm + xPers = 0 Then Return xRet
        If xPers > 0 Then
            ' xCnt starts as the number of distinct persons with bookings in the last 31 days, as
            ' counted by ISN_Pers.
            xCnt = ISN_Pers()
            If xCnt > xPers Then
                '3 mal oder 40 Tage
                xIsnTime = ISNPersDetail(xCnt)
                xRet = "MSG9999"
                ARestCnt = 0
                ' A counter of 1 gives a rest count of 2; a counter of 0 leaves the rest count at
                ' 0.
                If xCnt > 0 Then ARestCnt = 3 - xCnt
                xDays = Now.Subtract(xIsnTime)
                ' Days left are 40 minus the whole days since the stored start date, so a start 15
                ' days ago gives 25. A start date in the future would give more than 40 and is
                ' reported as -1.
                ARestDays = 40 - xDays.Days
                If ARestDays > 40 Then ARestDays = -1
            Else
                ' Within the limit, the stored start value is blanked, so a later overrun makes
                ' ISNPersDetail record a fresh start. ARestCnt then carries the person count.
                ISNClear()
                ARestCnt = xCnt
            End If
        End If
        AMaxClient = xClient
        AMaxTerm = xTerm
        AMaxPers = xPers

        Return xRet
    End Function
    ''' <summary>
    ''' The reference date is today unless a start value is stored. In that case, characters 9-10,
    ''' 7-8 and "20" plus 5-6 of the stored value go to SetDate, and the result replaces today only
    ''' if IsDate accepts it.
    ''' </summary>
    Public Shared Function ISN_Pers() As Integer
        Dim xNowDate As String
        Dim xRecPers As String
        'Zugriff zählen
        xNowDate = DaltetecHelper.GetDate(5, Now(), SysVar.G_SepDate, SysVar.G_SepTime, True)
        xRecPers = ISNGet()
        If xRecPers.Length > 0 Then
            xNowDate = Mid(xRecPers, 9, 2)
            Dim xDay As String = Mid(xRecPers, 7, 2)
            Dim xYear As String = "20" & Mid(xRecPers, 5, 2)
            xRecPers = DaltetecHelper.SetDate(xNowDate, xDay, xYear, SysVar.G_SepDate, SysVar.G_SepTime, True)
            If IsDate(xRecPers) Then xNowDate = xRecPers
        End If
        Return ISN_PersGet(xNowDate)
    End Function
    ''' <summary>
    ''' The inner query groups bookings by person, so count(*) gives the number of distinct persons
    ''' whose day is on or after ADatum minus 31 days. Rows with Satzart N are excluded. A missing
    ''' dataset, table, row or a null count returns 0.
    ''' </summary>
    Public Shared Function ISN_PersGet(ByVal ADatum As String) As Integer
        'Zugriffszählung in den letzten Tagen
        Dim xRet As Integer = 0
        Dim xSQL As String = ""
        Dim xVars As Object = Nothing
        Dim xS As DataSet = Nothing
        Dim xT As DataTable = Nothing
        Dim xR As DataRow = Nothing

        xSQL = "Select count(*) as cnt"
        xSQL = xSQL & " from ("
        xSQL = xSQL & " Select T951_persnr"
        xSQL = xSQL & " from KSAlias.dbo.T951_Buchungsdaten where T951_Tagid >=dateadd(day,-31,"
        xSQL = xSQL & " '" & Replace(ADatum, "'", "''") & "'"
        xSQL = xSQL & " ) and T951_Satzart not in ('N')"
        xSQL = xSQL & " group by T951_persnr ) as t"

        xS = ContentFormatter.GetDataSql("T951_Buchungsdaten", xSQL, xVars, Nothing, "", Nothing)
        If Not xS Is Nothing Then
            xT = xS.Tables("T951_Buchungsdaten")
            If Not xT Is Nothing Then
                If xT.Rows.Count > 0 Then
                    xR = xT.Rows(0)
                    If Not xR("cnt") Is DBNull.Value Then
                        xRet = xR("cnt")
                    End If
                End If
            End If
        End If
        ' Disposal comes after all the checks, so each object that was obtained is released even
        ' when the result was empty.
        If Not xT Is Nothing Then xT.Dispose()
        If Not xS Is Nothing Then xS.Dispose()
        If Not xVars Is Nothing Then xVars.dispose()
        Return xRet
    End Function
    ''' <summary>
    ''' Makes sure a start value is stored, reads the PRT counter into ACnt and returns the date
    ''' encoded in the stored value. If that text doesn't form a date, it returns Date.MinValue.
    ''' </summary>
    Public Shared Function ISNPersDetail(ByRef ACnt As Integer) As Date
        Dim xRet As Date = Nothing
        Dim xSql As String = ""
        Dim xvars As Object = Nothing
        Dim xS As DataSet = Nothing
        Dim xT As DataTable = Nothing
        Dim xR As DataRow = Nothing
        Dim xInfo As String = ""
        Dim xTime As String = ""
        Dim xDay As String = ""
        Dim xBegin As String = ""

        xInfo = ISNGet()
        ACnt = 0
        'untersuchen ob Time existiert
        'wenn nicht, updaten newTime
        If xInfo.Length = 0 Then
            ' A new value is built from the first four characters of the time part, then xBegin,
            ' then the rest of the time part. It is written back so that later calls find it, and
            ' it stays fixed until ISNClear blanks it.
            xBegin = DaltetecHelper.GetDate(19, Now(), SysVar.G_SepDate, SysVar.G_SepTime, True)
            xTime = DaltetecHelper.GetDate(20, Now(), SysVar.G_SepDate, SysVar.G_SepTime, True)
            xTime = Mid(xTime, 12)
            xTime = Replace(xTime, ":", "")
            xDay = Mid(xTime, 5)
            xTime = Mid(xTime, 1, 4)
            xInfo = xTime & xBegin & xDay
            xSql = "Update SVer_Version set SVer_Nr = '" & xInfo & "'"
            xSql = xSql & " where SVer_Name = 'PARAMS'"
            ContentFormatter.SQLDirect(xSql, "ISNPersDetail", Nothing, "", False)
        End If

        ' ACnt stays 0 when no PRT row exists or its count is null.
        xSql = "Select S000_Cnt from S000_Counter"
        xSql = xSql & " where "
        xSql = xSql & " S000_Typ = 'PRT'"

        xS = ContentFormatter.GetDataSql("S000_Counter", xSql, xvars, Nothing, "", Nothing)
        If Not xS Is Nothing Then
            xT = xS.Tables("S000_Counter")
            If Not xT Is Nothing Then
                If xT.Rows.Count > 0 Then
                    xR = xT.Rows(0)
                    If Not xR("S000_Cnt") Is DBNull.Value Then
                        ACnt = xR("S000_Cnt")
                    End If
                End If
                xT.Dispose()
            End If
            xS.Dispose()
            xvars.dispose()
        End If

        ' The same character positions as in ISN_Pers are read back, but here SetDate's last
        ' argument is False.
        xBegin = Mid(xInfo, 9, 2)
        xTime = Mid(xInfo, 7, 2)
        xDay = "20" & Mid(xInfo, 5, 2)
        xInfo = DaltetecHelper.SetDate(xBegin, xTime, xDay, SysVar.G_SepDate, SysVar.G_SepTime, False)
        If IsDate(xInfo) Then xRet = CDate(xInfo)
        Return xRet
    End Function
    ''' <summary>
    ''' Returns the stored value of the PARAMS row, or an empty string when the row is absent or the
    ''' value is null.
    ''' </summary>
    Private Shared Function ISNGet() As String
        Dim xRet As String = ""
        Dim xSql As String = ""
        Dim xvars As Object = Nothing
        Dim xS As DataSet = Nothing
        Dim xT As DataTable = Nothing
        Dim xR As DataRow = Nothing

        xSql = "Select SVER_Nr from SVER_Version"
        xSql = xSql & " where "
        xSql = xSql & " SVER_NAME = 'PARAMS'"

        xS = ContentFormatter.GetDataSql("SVER_Version", xSql, xvars, Nothing, "", Nothing)
        If Not xS Is Nothing Then
            xT = xS.Tables("SVER_Version")
            If Not xT Is Nothing Then
                If xT.Rows.Count > 0 Then
                    xR = xT.Rows(0)
                    If Not xR("SVER_Nr") Is DBNull.Value Then
                        xRet = xR("SVER_Nr")
                    End If
                End If
                xT.Dispose()
            End If
            xS.Dispose()
            xvars.dispose()
        End If
        ' A non-empty result also clears the shared SysVar.G_ISN flag, while an empty result
        ' leaves the flag as it was.
        If xRet.Length > 0 Then SysVar.G_ISN = False
        Return xRet
    End Function

    ''' <summary>
    ''' Blanking the value is what makes ISNPersDetail write a new start value on its next call.
    ''' </summary>
    Public Shared Sub ISNClear()
        Dim xSql As String
        xSql = "Update SVer_Version set SVer_Nr = ''"
        xSql = xSql & " where SVer_Name = 'PARAMS'"
        ContentFormatter.SQLDirect(xSql, "ISNClear", Nothing, "", False)
    End Sub
    ''' <summary>
    ''' Copies every column of Adr into a new CollectionVars under its column name. DBNull becomes
    ''' "0" in numeric columns and an empty string in date or time columns, and stays DBNull in
    ''' other columns.
    ''' </summary>
    Public Shared Function FillDataList(ByRef Adr As DataRow) As CollectionVars
        Dim xCl As CollectionVars = Nothing
        Try
            If Not Adr Is Nothing Then
                xCl = New CollectionVars("")
                Dim xx As Integer
                Dim xDC As DataColumn
                Dim xType As Object
                Dim xWert As Object
                For xx = 0 To Adr.Table.Columns.Count - 1
                    xDC = Adr.Table.Columns(xx)
                    xType = xDC.DataType.ToString.ToUpper
                    xWert = Adr(Adr.Table.Columns(xx).ColumnName)
                    If xWert Is DBNull.Value Then
                        If InStr(xType, "DECIMAL") > 0 Or InStr(xType, "DOUBLE") > 0 Or InStr(xType, "INT32") > 0 Or InStr(xType, "INT16") > 0 Then
                            xWert = "0"
                        End If
                        If InStr(xType, "DATE") > 0 Or InStr(xType, "TIME") > 0 Then
                            xWert = ""
                        End If
                    Else
                        ' Only S995_DATUM is turned into a formatted date string; other values are
                        ' stored as the row holds them.
                        If xDC.ColumnName.ToUpper = "S995_DATUM" Then
                            xWert = DaltetecHelper.GetDate(20, Adr(Adr.Table.Columns(xx).ColumnName), SysVar.G_SepDate, SysVar.G_SepTime, True)
                        End If
                    End If
                    xCl.Put(xWert, Adr.Table.Columns(xx).ColumnName)
                Next
            End If
        Catch ex As Exception
            ' On an exception, the caller's row reference is set to Nothing through ByRef, and the
            ' collection is returned holding the columns copied before the failure.
            Adr = Nothing
        End Try
        Return xCl
    End Function
End Class
''' <summary>
''' An immutable pair of a value and its display text, fixed at construction.
''' </summary>
Public Class CLA_List
    Private FValue As String
    Private FDisplay As String
    Public Sub New(ByVal AValue As String, ByVal ADisplay As String)
        FValue = AValue
        FDisplay = ADisplay
    End Sub
    ReadOnly Property Value() As String
        Get
            Return FValue
        End Get
    End Property
    ReadOnly Property Display() As String
        Get
            Return FDisplay
        End Get
    End Property
End Class
Public Class CLA_Coord
    Public ColObj As Object
    Public RowObj As Object
    Public Number As Object
    Public Day As Date
End Class
Public Class CLA_Content
    ''' <summary>
    ''' Coord is created with each instance, so it is never Nothing unless it is replaced.
    ''' </summary>
    Public Coord As New CLA_Coord
    Public FieldName As String
    Public Value As Object
    Public Add As Boolean = False
End Class
Public Class CLA_PrintMenue
    Public ConfigParam As String = ""
    Public ConfigMasks As String = ""
    Public ConfigParamSel As String = ""
    Public ConfigMasksSel As String = ""
    Public prtSqlListField As String = ""
    Public prtSqlList As String = ""
    ''' <summary>
    ''' prtcl_Sort starts as an empty Collection, so items can be added without a null check.
    ''' </summary>
    Public prtcl_Sort As New Collection
    Public ShowSortSelection As Boolean = True
    Public ExportPath As String = ""
    Public ExportFile As String = ""
    Public ExportTyp As String = "pdf"
End Class
Public Class CLA_PrinterSettings
    Public Copies As Integer = 1
    Public PageVon As Integer = 1
    ''' <summary>
    ''' The default page range runs from 1 to 9999.
    ''' </summary>
    Public PageBis As Integer = 9999
    Public Orientation As String = ""
    Public PaperSource As String = ""
    Public PrinterName As String = ""
    Public PrinterDuplex As Boolean = False
    Public Preview As Boolean = True
    Public Zoom As Integer = 100
    Public ShowCloseButton As Boolean = False
    Public ShowExportButton As Boolean = False
    Public ShowGotoPageButton As Boolean = True
    Public ShowGroupTree As Boolean = False
    Public ShowGroupTreeButton As Boolean = False
    Public ShowPageNavigateButtons As Boolean = True
    Public ShowRefreshButton As Boolean = False
    Public ShowTextSearchButton As Boolean = True
    Public ShowZoomButton As Boolean = True
    Public ShowPrintButton As Boolean = True
End Class
Public Class CLA_Menue
    Public Name As String = ""
    Public Kind As String = ""
    Public Field As String = ""
    Public Value As String = ""
    Public Aktion As String = ""
    Public Param As String = ""
    Public PicName As String = ""

End Class
Public Class CLA_TableView
    Private FSqlGroup As String
    Private FTableview As String = ""
    Public Sql As String = ""
    Public TVSql As String = ""
    Public Cl_TVSource As Collection
    Public TVGroupColumn As String = ""
    Public TableSource As String = ""
    Public JobBeforeSelect As String = ""
    Public SQLWhereInclude As Integer = -1
    Public ConfigMasks As String = ""
    Public ConfigParam As String = ""
    Public ConstraintTable As String = ""

    Public Cl_Source As Collection = Nothing
    ''' <summary>
    ''' Cl_SqlGroup starts empty and is replaced only through the SqlGroup setter.
    ''' </summary>
    Public Cl_SqlGroup As New Collection
    Public Cl_Sort As Collection = Nothing
    Public ShowGrid As Boolean = True
    Public ShowMsg As Boolean = True
    Public ShowSum As Boolean = False
    Public ShowFilter As Boolean = True
    Public ColorTable As String = ""
    Public ColorField As String = ""
    Public DGVRowSelectionMode As String = ""
    Public DGVAddRows As Boolean = False
    Public SelectByField As Boolean = False
    ''' <summary>
    ''' Setting Tableview reloads ConfigMasks and ConfigParam from ParamMapper, which overwrites any
    ''' values assigned earlier. To keep your own values, assign them after Tableview.
    ''' </summary>
    Public Property Tableview As String
        Get
            Return FTableview
        End Get
        Set(ByVal value As String)
            FTableview = value
            ConfigMasks = ParamMapper.GetParam_Masks(FTableview)
            ConfigParam = ParamMapper.GetParam_Config(FTableview)
        End Set
    End Property

    Public Property SqlGroup As String
        Get
            Return FSqlGroup
        End Get
        Set(ByVal value As String)
            FSqlGroup = value
            SetClGroup(value)
        End Set
    End Property
    ''' <summary>
    ''' Splits the comma list into Cl_SqlGroup. Empty text leaves the previous list in place, so
    ''' clearing SqlGroup doesn't clear the list.
    ''' </summary>
    Private Sub SetClGroup(ByVal AValue As String)
        If AValue.Length > 0 Then
            Cl_SqlGroup = DaltetecHelper.CsvToList(AValue, ",", False)
        End If
    End Sub
End Class
