Imports SBSXML
Imports System.Xml
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports Advantage.Data.Provider
Imports GALRORIO.CollectionVars
Partial Public Class TimeRecordData

#Region "TA01"

    ''' <summary>
    '''  Update Fahrauftrag Kopf
    ''' </summary>
    Public Shared Function TA01Update(ByRef AClv As CollectionVars, ByRef ASqlCmd As IDbCommand, ByRef Axmld_S903 As XmlDocument) As Boolean
        ' Builds a positional UPDATE of the TA01_AUK0 header row. The 27 SET placeholders and the
        ' one key placeholder are filled strictly in the order of the AddTextParameter calls
        ' below. Any column added to or moved in the SET list must be matched at the same position
        ' in that call list. The company number is written into the SQL text as a literal, not
        ' bound. bOK is set to False only in the Catch.
        Dim bOK As Boolean = True
        Dim sSql As String, sDat As String
        Dim bNew As Boolean = False
        ' Datum
        sDat = DaltetecHelper.GetDate(3, Now(), SysVar.G_SepDate, SysVar.G_SepTime, True)

        sSql = ""
        ' Kopf
        sSql = "Update TA01_AUK0 Set"
        sSql += " TA01_Kom= ? "
        sSql += ",TA01_Auft_Art= ? "
        sSql += ",TA01_Debitor= ? "

        sSql += ",TA01_Lief_Dat= ? "
        sSql += ",TA01_Lief_Adr= ?"

        sSql += ",TA01_Volumen= ?"

        sSql += ",TA01_TourRichtung= ? "
        sSql += ",TA01_TourNummer= ? "

        sSql += ",TA01_Lief_Name= ? "
        sSql += ",TA01_Lief_Ort= ? "
        sSql += ",TA01_Lief_Strasse= ? "
        sSql += ",TA01_Lief_Land= ? "
        sSql += ",TA01_Lief_Tel= ? "
        sSql += ",TA01_AbladeNr= ? "

        sSql += ",TA01_Gewicht= ?"
        sSql += ",TA01_ColliAnzahl= ?"

        sSql += ",TA01_lagerplatz= ? "
        sSql += ",TA01_Wagennr= ? "
        sSql += ",TA01_Schleuse01= ? "
        sSql += ",TA01_Schleuse02= ? "
        sSql += ",TA01_Schleuse03= ? "
        sSql += ",TA01_Schleuse04= ? "
        sSql += ",TA01_Schleuse05= ? "
        sSql += ",TA01_LiefKW= ?"
        sSql += ",TA01_KdBesch= ? "
        sSql += ",TA01_TourBesch= ? "
        sSql += ",TA01_Pulknr= ? "

        sSql += " where "
        sSql += " TA01_FirmaNR = '" + SystemConfig.G_Comp.Nr + "'"
        ' Primary key
        sSql += " and TA01_KD_AUFNR = ? "

        Try
            ' When the caller passes no command, one is created from SysVar.DBCon. Because the
            ' argument is ByRef, the caller receives this command back, and it is not disposed
            ' here.
            If (ASqlCmd Is Nothing) Then
                ASqlCmd = SysVar.DBCon.CreateCommand
                bNew = True
            End If
            ASqlCmd.CommandText = sSql
            ' Clearing is required when a caller reuses one command across calls. Otherwise
            ' earlier bindings would shift every positional placeholder.
            ASqlCmd.Parameters.Clear()
            ' All 28 values, including Volumen, Gewicht and ColliAnzahl, are bound as text taken
            ' from the collection. They are added in SET order, and the key TA01_KD_AUFNR comes
            ' last.
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_KOM"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_AUFT_ART"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_DEBITOR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_LIEF_DAT"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_LIEF_ADR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_VOLUMEN"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_TOURRICHTUNG"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_TOURNUMMER"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_LIEF_NAME"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_LIEF_ORT"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_LIEF_STRASSE"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_LIEF_LAND"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_LIEF_TEL"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_ABLADENR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_GEWICHT"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_COLLIANZAHL"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_LAGERPLATZ"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_WAGENNR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_SCHLEUSE01"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_SCHLEUSE02"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_SCHLEUSE03"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_SCHLEUSE04"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_SCHLEUSE05"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_LIEFKW"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_KDBESCH"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_TOURBESCH"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_PULKNR"))
            AddTextParameter(ASqlCmd, AClv.GetValue("TA01_KD_AUFNR"))
            ' The affected-row count is ignored. An order number with no matching row therefore
            ' updates nothing and still returns True.
            ASqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            ' Every exception makes the result False. Only the logging differs by error type.
            bOK = False
            ' Check for Duplicate
            If (TypeOf ex Is SqlException) Then
                Dim exs As SqlException = CType(ex, SqlException)
                ' SQL Server error 2627 is a unique or primary key violation. It is dropped
                ' without a log entry but still yields False. Any other SqlException, and any
                ' non-SqlException from another provider, is logged with its message and the SQL
                ' text, separated by a carriage return.
                Select Case exs.Number
                    Case 2627 ' duplicate
                    Case Else
                        RaiseEvent OnLog("ks001.TA01Update", "ErrLog", ex.Message + Chr(13) + sSql)
                End Select
            Else
                RaiseEvent OnLog("ks001.TA01Update", "ErrLog", ex.Message + Chr(13) + sSql)
            End If
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' return Clv Collection Variables
    ''' </summary>
    Public Shared Function TA01_GetClv(ADateDefault As String) As CollectionVars
        ' Builds a default TA01 record. Company number and current user are prefilled, numeric
        ' fields start at "0", the release flag is "1", and all other fields are empty strings.
        ' Put takes the value first and the field name second.
        Dim Clv As New CollectionVars("")
        Clv.Put(SystemConfig.G_Comp.Nr, "TA01_FIRMANR")
        Clv.Put("", "TA01_KD_AUFNR")
        Clv.Put("", "TA01_KOM")
        Clv.Put("", "TA01_DEBITOR")

        Clv.Put("", "TA01_AUFT_ART")

        Clv.Put("", "TA01_LIEF_DAT")
        Clv.Put("0", "TA01_LIEF_ADR")
        Clv.Put("", "TA01_LIEF_NAME")
        Clv.Put("", "TA01_LIEF_ORT")
        Clv.Put("", "TA01_LIEF_STRASSE")
        Clv.Put("", "TA01_LIEF_LAND")
        Clv.Put("", "TA01_LIEF_TEL")
        Clv.Put("0", "TA01_LIEFKW")
        Clv.Put("", "TA01_KDBESCH")
        Clv.Put("", "TA01_TOURBESCH")
        Clv.Put("", "TA01_PULKNR")


        Clv.Put("", "TA01_TOURRICHTUNG")
        Clv.Put("", "TA01_TOURNUMMER")
        Clv.Put("", "TA01_ABLADENR")
        Clv.Put("0", "TA01_VOLUMEN")
        Clv.Put("0", "TA01_GEWICHT")
        Clv.Put("0", "TA01_COLLIANZAHL")
        Clv.Put("", "TA01_LAGERPLATZ")
        Clv.Put("", "TA01_WAGENNR")
        Clv.Put("", "TA01_SCHLEUSE01")
        Clv.Put("", "TA01_SCHLEUSE02")
        Clv.Put("", "TA01_SCHLEUSE03")
        Clv.Put("", "TA01_SCHLEUSE04")
        Clv.Put("", "TA01_SCHLEUSE05")

        ' New headers start released ("1"), with order, system and general status all at "0".
        Clv.Put("1", "TA01_FREIGABE")
        Clv.Put("0", "TA01_ISTZEIT")
        Clv.Put("0", "TA01_AUF_STAT")
        Clv.Put("0", "TA01_SYS_STAT")
        Clv.Put("0", "TA01_STATUS")

        Clv.Put("", "TA01_ANLAGE")
        Clv.Put("", "TA01_AENDERUNG")
        Clv.Put(SystemConfig.G_User.UserId, "TA01_USER")

        Return Clv
    End Function

    ''' <summary>
    ''' Copy only relevant fields 
    ''' </summary>
    Public Shared Function TA01_CopyUpdate(ByRef AClv_TA01 As CollectionVars) As CollectionVars
        ' Copies every field except TA01_ANLAGE, TA01_AUF_STAT, TA01_SYS_STAT and TA01_ISTZEIT.
        ' Those are matched case-insensitively through ToUpper, while the copied field keeps its
        ' original casing. Example: a source holding TA01_Kom, TA01_Anlage and TA01_ISTZEIT yields
        ' a collection holding only TA01_Kom. An empty source yields an empty collection.
        Dim i As Integer
        Dim CvS As New CollectionVars("")

        Dim Vars As GalroRio.Vars
        For i = 0 To AClv_TA01.Countx - 1
            Vars = AClv_TA01.GetVars(i)
            ' The empty Case branches are what exclude a field. Only Case Else copies.
            Select Case Vars.FieldName.ToUpper()
                Case "TA01_ANLAGE" 'only update
                Case "TA01_AUF_STAT"
                Case "TA01_SYS_STAT"
                Case "TA01_ISTZEIT"
                Case Else
                    CvS.Put(Vars.Value, Vars.FieldName)
            End Select
        Next
        Return CvS
    End Function
#End Region
#Region "TA02"

    ''' <summary>
    ''' Get TA02 Record
    ''' </summary>
    Public Shared Function TA02Get(ByVal AColliNr As String, ByVal AFAAgNr As String, Optional ByRef ADA As Object = Nothing) As DataRow
        ' Returns the first TA02_Colli row for the company and colli number, or Nothing when the
        ' dataset, table or rows are missing. When AFAAgNr is empty, the operation filter is left
        ' out, so the first colli row with that number in any operation is returned.
        Dim row As DataRow = Nothing
        Dim sSql As String
        Dim ds As DataSet = Nothing
        Dim tb As DataTable = Nothing
        Dim rowx As DataRow = Nothing


        sSql = "Select * from TA02_Colli where "
        sSql += " TA02_FirmaNr = '" + SystemConfig.G_Comp.Nr + "' "
        sSql += " and TA02_Nr = '" + AColliNr + "'"
        If (AFAAgNr.Length > 0) Then
            sSql += " and TA02_FA_AgNr = '" + AFAAgNr + "'"
        End If

        ' The result table is addressed by the name "TA02_Colli" passed to GetDataSql. Both names
        ' must stay in step.
        ds = ContentFormatter.GetDataSql("TA02_Colli", sSql, ADA, Nothing, "", Nothing)
        If Not ds Is Nothing Then
            tb = ds.Tables("TA02_Colli")
            If Not tb Is Nothing Then
                If (tb.Rows.Count > 0) Then
                    row = tb.Rows(0)
                End If
            End If
        End If
        Return row
    End Function

    ''' <summary>
    ''' Get TA02 Record
    ''' </summary>
    Public Shared Function TA02GetT905(ByVal AColliNr As String, ByVal AT905Nr As String, Optional ByRef ADA As Object = Nothing) As DataRow
        ' Like TA02Get, but the optional filter is a place rather than an operation number. With
        ' AT905Nr set, the colli is only found when a TA06_FAD1 row of the same FA has
        ' TA06_Platz_Soll equal to it. The join matches on FA number only, not operation, and
        ' several matching TA06 rows produce several result rows, of which the first is returned.
        Dim row As DataRow = Nothing
        Dim sSql As String
        Dim ds As DataSet = Nothing
        Dim tb As DataTable = Nothing
        Dim rowx As DataRow = Nothing


        ' Select * also brings the joined TA06 columns into the row, although the table is still
        ' named TA02_Colli.
        sSql = "Select * from TA02_Colli"
        If (AT905Nr.Length > 0) Then
            sSql += " inner join TA06_FAD1 on TA06_FirmaNr = TA02_FirmaNr and TA06_FA_Nr = TA02_FA_Nr "
            sSql += " and TA06_Platz_Soll = '" + AT905Nr + "'"
        End If
        sSql += " where "
        sSql += " TA02_FirmaNr = '" + SystemConfig.G_Comp.Nr + "' "
        sSql += " and TA02_Nr = '" + AColliNr + "'"

        ds = ContentFormatter.GetDataSql("TA02_Colli", sSql, ADA, Nothing, "", Nothing)
        If Not ds Is Nothing Then
            tb = ds.Tables("TA02_Colli")
            If Not tb Is Nothing Then
                If (tb.Rows.Count > 0) Then
                    row = tb.Rows(0)
                End If
            End If
        End If
        Return row
    End Function

    ''' <summary>
    ''' return Clv Collection Variables 
    ''' </summary>
    Public Shared Function TA02_GetClv(ADateDefault As String) As CollectionVars
        ' Default TA02 colli record. Company and user are prefilled, volume, weight, person and
        ' status start at "0", quantity starts at "1", and the rest is empty.
        Dim Clv As New CollectionVars("")
        Clv.Put(SystemConfig.G_Comp.Nr, "TA02_FIRMANR")
        Clv.Put("", "TA02_NR")
        Clv.Put("", "TA02_FA_AGNR")
        Clv.Put("", "TA02_FA_NR")
        Clv.Put("", "TA02_KD_AUFNR")
        Clv.Put("", "TA02_ARTIKELNR")
        Clv.Put("", "TA02_BEZ")
        Clv.Put("", "TA02_LIEFERTERMIN")
        Clv.Put("0", "TA02_VOLUMEN")
        Clv.Put("0", "TA02_GEWICHT")
        Clv.Put("0", "TA02_PERSNR")
        Clv.Put("", "TA02_DATUMTS")
        Clv.Put("", "TA02_STELLPLATZ")
        Clv.Put("", "TA02_LINKNR")
        Clv.Put("0", "TA02_AUF_STAT")
        Clv.Put("0", "TA02_SYS_STAT")
        Clv.Put("", "TA02_HERKUNFT")
        Clv.Put("1", "TA02_MENGE")
        Clv.Put("", "TA02_ANLAGE")
        Clv.Put("", "TA02_AENDERUNG")
        Clv.Put(SystemConfig.G_User.UserId, "TA02_USER")
        Return Clv
    End Function

    ''' <summary>
    ''' Copy only relevant fields 
    ''' </summary>
    Public Shared Function TA02_CopyUpdate(ByRef AClv_TA02 As CollectionVars) As CollectionVars
        ' Copies every field except TA02_ANLAGE, matched case-insensitively. The result holds all
        ' other fields with their original names and values.
        Dim i As Integer
        Dim CvS As New CollectionVars("")

        Dim Vars As GalroRio.Vars
        For i = 0 To AClv_TA02.Countx - 1
            Vars = AClv_TA02.GetVars(i)
            Select Case Vars.FieldName.ToUpper()
                Case "TA02_ANLAGE" 'only update
                Case Else
                    CvS.Put(Vars.Value, Vars.FieldName)
            End Select
        Next
        Return CvS
    End Function

    ''' <summary>
    ''' Der Fahrauftrag wird über den Barcode gescannt
    ''' </summary>
    Public Shared Function TA02UpdateStatus(ADate As Date, AColliNr As String, AFAAgNr As String, AFANr As String, APersNr As Long, AStatus As String,
                                            AStellPlatz As String, APlatzIst As String, AHerkunft As String, ByRef Axmld_S903 As XmlDocument) As Boolean
        ' Scan handler. It first updates the colli row, then the TA06 operation start, quantity
        ' and end, in that order. Placeholders are bound in the order they are appended: status,
        ' optional Herkunft, optional Stellplatz, then colli number and operation number. Example:
        ' status "3", Herkunft "", Stellplatz "A1" binds [3, A1, colli, op]. bOK is never changed,
        ' so the result is always True.
        Dim bOK As Boolean = True
        Dim sSql As String
        Dim xSqlCmd As IDbCommand = SysVar.DBCon.CreateCommand
        ' Datum
        Dim sDat As String = DaltetecHelper.GetDate(3, ADate, SysVar.G_SepDate, SysVar.G_SepTime, False)

        sSql = ""
        sSql = "Update TA02_Colli Set "
        sSql += " TA02_Auf_Stat = ? "
        AddTextParameter(xSqlCmd, AStatus)
        ' Only status "3" stamps the scan time and person number into the colli. Those two values
        ' are written as literals, not bound.
        If (AStatus = "3") Then
            ' Terminal Status
            sSql += ", TA02_DatumTS = '" + sDat + "' "
            sSql += ", TA02_PersNr = " + APersNr.ToString()
            ' An empty origin leaves TA02_Herkunft unchanged instead of blanking it. The same
            ' applies to an empty Stellplatz below.
            If AHerkunft.Length > 0 Then
                sSql += ", TA02_Herkunft = ? "
                AddTextParameter(xSqlCmd, AHerkunft)
            End If
        End If

        If (AStellPlatz.Length > 0) Then
            sSql += ", TA02_Stellplatz = ? "
            AddTextParameter(xSqlCmd, AStellPlatz)
        End If

        sSql += ", TA02_Aenderung = '" + sDat + "' "
        sSql += " From TA02_Colli"

        sSql += " where "
        sSql += "TA02_FirmaNR ='" + SystemConfig.G_Comp.Nr + "' "
        sSql += "and TA02_Nr = ? "
        sSql += " and TA02_FA_AgNr = ? "
        ' Only colli rows still at status '0' match. Scanning the same colli again updates no
        ' colli row, but the three TA06 updates below still run.
        sSql += " and TA02_Auf_Stat = '0' " ' Kann aber immer nur für den ersten Scan sein
        AddTextParameter(xSqlCmd, AColliNr)
        AddTextParameter(xSqlCmd, AFAAgNr)

        ' FA neu oder nur Positionswechsel
        ContentFormatter.SQLDirect(sSql, "ks001.TA02UpdateStatus", xSqlCmd, "", False)
        xSqlCmd.Dispose()

        ' TA06 Istzeit in den Start und Menge ins Ende
        TA02UpdateStatusTA06Start(sDat, AColliNr, APersNr, AFAAgNr, APlatzIst, Axmld_S903)
        TA02UpdateStatusTA06Menge(sDat, AFANr, AFAAgNr, Axmld_S903)
        TA02UpdateStatusTA06End(sDat, AFANr, APersNr, AFAAgNr, Axmld_S903)

        Return bOK
    End Function

    ''' <summary>
    ''' Marks the TA06 operation that the colli belongs to, joined on FA number and operation
    ''' number, as started ('1'). It sets start person, start time and actual place. The
    ''' TA06_Auf_Stat = '0' condition means only the first scanned colli of an operation sets these;
    ''' later scans leave them alone. Binding order is place, colli number, operation number.
    ''' </summary>
    Public Shared Function TA02UpdateStatusTA06Start(ADatum As String, ATA02Nr As String, APersNr As Long, AFAAgNr As String, APlatzIst As String, ByRef Axmld_S903 As XmlDocument) As Boolean
        Dim bOK As Boolean = True
        Dim sSql As String
        Dim ASqlCmd As IDbCommand = Nothing

        sSql = " update TA06_FAD1 set TA06_Auf_Stat = '1',TA06_Gen_Stat = '0' "
        sSql += " , TA06_StartPersNr = " + APersNr.ToString()
        sSql += " , TA06_StartTerm_Ist = '" + ADatum + "' "
        sSql += " , TA06_Platz_Ist = ? "
        sSql += " from TA02_Colli"
        sSql += " inner join TA06_FAD1 on TA06_FirmaNr = TA02_FirmaNr and TA06_FA_Nr = TA02_FA_NR and TA06_FA_AgNr = TA02_FA_AgNr"
        sSql += " where TA02_FirmaNr = '" + SystemConfig.G_Comp.Nr + "' "
        sSql += " and TA02_Nr = ? "
        sSql += " and TA02_FA_AgNr = ? "
        sSql += " and TA06_Auf_Stat = '0' " ' nur einmal nehmen
        ASqlCmd = SysVar.DBCon.CreateCommand
        AddTextParameter(ASqlCmd, APlatzIst)
        AddTextParameter(ASqlCmd, ATA02Nr)
        AddTextParameter(ASqlCmd, AFAAgNr)
        ContentFormatter.SQLDirect(sSql, "TA02UpdateStatusTA06New", ASqlCmd, "", False)
        ASqlCmd.Dispose()

        Return bOK
    End Function


    ''' <summary>
    ''' Writes the number of collis with status '3' for this FA and operation into both TA06_Ist_Me
    ''' and TA06_Ist_Me_Gut. Example: 5 collis, 2 scanned, gives 2. When none is scanned, the
    ''' grouped subquery returns no row, the inner join matches nothing, and the quantities stay as
    ''' they were.
    ''' </summary>
    Public Shared Function TA02UpdateStatusTA06Menge(ADatum As String, AFANr As String, AFAAgNr As String, ByRef Axmld_S903 As XmlDocument) As Boolean
        Dim bOK As Boolean = True
        Dim sSql As String
        Dim ASqlCmd As IDbCommand = Nothing

        sSql = " update TA06_FAD1 set TA06_Ist_Me = T1.Cnt,TA06_Status = 0 "
        sSql += " ,TA06_Ist_Me_Gut =  T1.Cnt "
        sSql += " from TA06_FAD1 as a"

        sSql += " inner join ("
        sSql += " select TA02_FA_Nr,TA02_FA_AgNr,COUNT(TA02_Nr)as cnt  from ta02_Colli where ta02_auf_stat = '3'"
        sSql += " and TA02_FirmaNr = '" + SystemConfig.G_Comp.Nr + "' "
        sSql += " and TA02_FA_Nr = '" + AFANr + "' "
        sSql += " and TA02_FA_AgNr = '" + AFAAgNr + "' "
        sSql += " group by  TA02_FA_NR,TA02_FA_AgNr) as t1 "
        sSql += " on t1.ta02_fa_nr = a.ta06_fa_Nr and t1.ta02_FA_AgNr = a.TA06_FA_AgNr "

        ContentFormatter.SQLDirect(sSql, "TA02UpdateStatusTA06Menge", Nothing, "", False)

        Return bOK
    End Function
    ''' <summary>
    ''' Update den Ende Status, wenn alle Collis fertig
    ''' </summary>
    Public Shared Function TA02UpdateStatusTA06End(ADatum As String, AFANr As String, APersNr As Long, AFAAgNr As String, ByRef Axmld_S903 As XmlDocument) As Boolean
        ' Finishes the operation only when every colli is scanned. t1 counts collis with status
        ' '3' and t2 counts all collis of the same FA and operation, and the row is updated only
        ' where the two counts are equal. Example: 2 of 5 updates nothing, while 5 of 5 sets
        ' TA06_Auf_Stat '3' plus end person and time. Zero collis gives empty subqueries and no
        ' update.
        Dim bOK As Boolean = True
        Dim sSql As String
        Dim ASqlCmd As IDbCommand = Nothing

        sSql = " update TA06_FAD1 set TA06_Auf_Stat = '3',TA06_Gen_Stat = '0',TA06_Status = 0 "
        sSql += " , TA06_EndPersNr = " + APersNr.ToString()
        sSql += " , TA06_EndTerm_Ist = '" + ADatum + "' "

        sSql += " from TA06_FAD1 as a"

        sSql += " inner join ("
        sSql += " select TA02_FA_Nr,TA02_FA_AgNr,COUNT(TA02_Nr)as cnt  from ta02_Colli where ta02_auf_stat = '3'"
        sSql += " and TA02_FirmaNr = '" + SystemConfig.G_Comp.Nr + "' "
        sSql += " and TA02_FA_Nr = '" + AFANr + "' "
        sSql += " and TA02_FA_AgNr = '" + AFAAgNr + "' "
        sSql += " group by TA02_FA_NR,TA02_FA_AgNr) as t1 "
        sSql += " on t1.ta02_fa_nr = a.ta06_fa_Nr and t1.ta02_FA_AgNr = a.TA06_FA_AgNr "

        sSql += " inner join ("
        sSql += " select TA02_FA_Nr,TA02_FA_AgNr,COUNT(TA02_Nr)as cntall  from ta02_Colli where "
        sSql += " TA02_FirmaNr = '" + SystemConfig.G_Comp.Nr + "' "
        sSql += " and TA02_FA_Nr = '" + AFANr + "' "
        sSql += " and TA02_FA_AgNr = '" + AFAAgNr + "' "
        sSql += " group by TA02_FA_NR,TA02_FA_AgNr) as t2 "
        sSql += " on t2.ta02_fa_nr = a.ta06_fa_Nr and t2.ta02_FA_AgNr = a.TA06_FA_AgNr "

        sSql += " where T1.Cnt = T2.CntAll"

        ContentFormatter.SQLDirect(sSql, "TA02UpdateStatusTA06End", Nothing, "", False)

        Return bOK
    End Function

    ''' <summary>
    ''' letzter Stellplatz vom FA 
    ''' </summary>
    Public Shared Function TA02GetLastStellplatz(AFANr As String, Optional ByRef ADA As Object = Nothing) As String
        ' Two steps. First it finds the Pulk number of the FA through its collis. Then, across all
        ' FAs sharing that Pulk, it returns the highest TA02_Stellplatz in descending sort order.
        ' It returns "" when the FA has no colli or joined TA05 row, or when no row is found in
        ' the second query.
        Dim Stellplatz As String = ""
        Dim sSql As String
        Dim ds As DataSet = Nothing
        Dim tb As DataTable = Nothing
        Dim rowx As DataRow = Nothing
        Dim PulkNr As String = ""

        ' PulkNr
        sSql = "Select TA05_PulkNr from TA02_Colli"
        sSql += " inner join TA05_FAK1"
        sSql += " on TA05_FirmaNr = TA02_FirmaNr and TA05_FA_Nr = TA02_FA_Nr"
        sSql += " where "
        sSql += " TA02_FirmaNr = '" + SystemConfig.G_Comp.Nr + "' "
        sSql += " and TA02_FA_Nr = '" + AFANr + "'"

        ds = ContentFormatter.GetDataSql("TA05_FAK1", sSql, ADA, Nothing, "", Nothing)
        If Not ds Is Nothing Then
            tb = ds.Tables("TA05_FAK1")
            If Not tb Is Nothing Then
                If (tb.Rows.Count > 0) Then
                    rowx = tb.Rows(0)
                    PulkNr = CStr(rowx.Item("TA05_PulkNr"))
                End If
            End If
        End If


        ' An empty Pulk number skips the second query entirely.
        If PulkNr.Length > 0 Then
            sSql = "Select TA02_Stellplatz from TA05_FAK1"
            sSql += " inner join TA02_Colli"
            sSql += " on TA02_FirmaNr = TA05_FirmaNr and TA02_FA_Nr = TA05_FA_Nr"
            sSql += " where "
            sSql += " TA05_FirmaNr = '" + SystemConfig.G_Comp.Nr + "' "
            sSql += " and TA05_PulkNr = '" + PulkNr + "'"
            sSql += " order by TA02_Stellplatz desc "

            ds = ContentFormatter.GetDataSql("TA02_Colli", sSql, ADA, Nothing, "", Nothing)
            If Not ds Is Nothing Then
                tb = ds.Tables("TA02_Colli")
                If Not tb Is Nothing Then
                    If (tb.Rows.Count > 0) Then
                        rowx = tb.Rows(0)
                        Stellplatz = CStr(rowx.Item("TA02_Stellplatz"))
                    End If
                End If
            End If
        End If

        Return Stellplatz
    End Function
#End Region
#Region "TA03"
    ''' <summary>
    ''' Ein Schleusenstatus updaten
    ''' </summary>
    Public Shared Function TA03UpdateStatus(AFANr As String, ASchleusenNr As Integer, AStatus As String) As Boolean
        ' Sets the order status of one lock (Schleuse) row of an FA and stamps the change time and
        ' current user. All values are inlined, and the lock number is unquoted because it is an
        ' Integer. It returns False on any exception.
        Dim ok As Boolean = True
        Dim sSql As String
        Dim Cmd As IDbCommand = Nothing
        Dim sDat As String = DaltetecHelper.GetDate(3, Now(), SysVar.G_SepDate, SysVar.G_SepTime, False)

        sSql = ""
        sSql = "Update TA03_FAS01  Set "
        sSql += " TA03_Auf_Stat = '" + AStatus + "' "
        sSql += ", TA03_Aenderung = '" + sDat + "' "
        sSql += ", TA03_User = '" + SystemConfig.G_User.UserId + "' "

        sSql += " where "
        sSql += "TA03_FirmaNR ='" + SystemConfig.G_Comp.Nr + "' "
        sSql += " and TA03_FA_Nr = '" + AFANr + "' "
        sSql += " and TA03_Schleuse = " + ASchleusenNr.ToString()

        Try
            Cmd = SysVar.DBCon.CreateCommand
            Cmd.CommandText = sSql
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            ok = False
            ' The failing SQL text is stored under "_Msg1" in SystemConfig.GCLV_Msg before the
            ' error event is raised with message key MSG0029.
            SystemConfig.GCLV_Msg.Put(sSql, "_Msg1")
            RaiseEvent OnErrorMsg("ks001.TA03UpdateStatus", ex, "ks001.TA03UpdateStatus", "MSG0029", "", "", Nothing)
        End Try
        ' The command is disposed whether or not execution failed. The Nothing check covers
        ' CreateCommand itself throwing.
        If Cmd IsNot Nothing Then Cmd.Dispose()
        Return ok
    End Function
#End Region
#Region "TA05"
    ''' <summary>
    ''' Get TA05 Record
    ''' </summary>
    Public Shared Function TA05Get(ByVal AFANR As String, Optional ByRef ADA As Object = Nothing) As DataRow
        ' Returns the first TA05_FAK1 row for the company and FA number, or Nothing when the
        ' dataset, the table or any row is missing.
        Dim row As DataRow = Nothing
        Dim sSql As String
        Dim ds As DataSet = Nothing
        Dim tb As DataTable = Nothing
        Dim rowx As DataRow = Nothing

        sSql = "Select * from TA05_FAK1 where "
        sSql += " TA05_FirmaNr = '" + SystemConfig.G_Comp.Nr + "' and "
        sSql += " TA05_FA_Nr = '" + AFANR + "'"

        ds = ContentFormatter.GetDataSql("TA05_FAK1", sSql, ADA, Nothing, "", Nothing)
        If Not ds Is Nothing Then
            tb = ds.Tables("TA05_FAK1")
            If Not tb Is Nothing Then
                If (tb.Rows.Count > 0) Then
                    row = tb.Rows(0)
                End If
            End If
        End If
        Return row
    End Function
#End Region
End Class
