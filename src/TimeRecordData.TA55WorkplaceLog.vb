' Reads and writes the TA55_FAB1 workplace log and the tables linked to it: TA51 and TA06 orders,
' TA50 day entries, T954 status texts and TA60 per-shift values. Most methods build their own SQL
' text and filter by the company number in SystemConfig.G_Comp.Nr. Inserts into TA55_FAB1 draw a
' reference id from kspr_Getcounter, pick a booking day through T951LastSa, collect the columns in
' a CollectionVars and pass its XML form to XML_InsertRecord. Lookups return one DataRow or
' Nothing, so callers must test for Nothing. Closing a workplace's open orders needs TA55FiniTA06
' to run before TA55FiniOrders.
Partial Public Class TimeRecordData

	''' <summary>
	''' Updates only the newest TA51_FAB1 row (by TA51_DatumTS) for the current company, person and
	''' document number. It sets the end value, targets, quantities and order status, and forces
	''' TA51_Status to "UE". Returns True when no row matches or no dataset comes back. Returns
	''' False only when setting or saving the values throws inside the Try.
	''' </summary>
	Private Function TA51_Updatex(ByVal ADate As Date, ByVal APersNr As Long, ByVal ABelegNr As String, ByVal ARueckNr As String,
																ByVal ASollTE As Double, ByVal ASollTR As Double, ByVal ASollZus As Double,
																ByVal AMengeGut As Double, ByVal AMengeAus As Double,
																ByVal AStatus As String) As Boolean

		TA51_Updatex = True

		Dim sqlText As String
		Dim tsx As String
		Dim ertx As String
		Dim Da As Object = Nothing
		Dim DataS As DataSet = Nothing
		Dim TabTA51 As DataTable = Nothing
		Dim RowTA51 As DataRow = Nothing


		sqlText = "Select * from dbo.TA51_FAB1"
		sqlText &= " where "
		sqlText &= " TA51_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
		sqlText &= " and TA51_PersNr = " & APersNr.ToString
		' Single quotes in the document number are doubled so it stays one SQL string literal.
		sqlText &= " and TA51_BelegNr = '" & Replace(ABelegNr, "'", "''") & "' "
		sqlText &= " order by TA51_DatumTS desc"

		' The end value stored in TA51_Ende is text built by GetDate with code 3 and the current
		' date and time separators.
		tsx = DaltetecHelper.GetDate(3, ADate, SysVar.G_SepDate, SysVar.G_SepTime, False)
		ertx = DaltetecHelper.GetDate(5, ADate, SysVar.G_SepDate, SysVar.G_SepTime, False)

		DataS = ContentFormatter.GetDataSql("TA51_FAB1", sqlText, Da, Nothing, "", Nothing)
		If Not DataS Is Nothing Then
			TabTA51 = DataS.Tables("TA51_FAB1")

			If Not TabTA51 Is Nothing Then
				Try
					' Rows come newest first, so Rows(0) is the latest entry. An empty result
					' writes nothing and still returns True.
					If TabTA51.Rows.Count > 0 Then
						RowTA51 = TabTA51.Rows(0)

						RowTA51.Item("TA51_Ende") = tsx
						RowTA51.Item("TA51_Auf_Stat") = AStatus
						RowTA51.Item("TA51_Soll_TE") = ASollTE
						RowTA51.Item("TA51_Soll_TR") = ASollTR
						RowTA51.Item("TA51_Soll_Zus") = ASollZus
						RowTA51.Item("TA51_MengeIstGut") = AMengeGut
						RowTA51.Item("TA51_MengeIstAus") = AMengeAus
						RowTA51.Item("TA51_Status") = "UE"
						' UpdateData gets the same Da object that was passed to the GetDataSql
						' call that loaded the row.
						ContentFormatter.UpdateData(TabTA51, Da)
					End If
				Catch ex As Exception
					TA51_Updatex = False
				End Try

			End If
		End If

	End Function


	''' <summary>
	''' Returns a new CollectionVars that holds every field of AClv_TA51 except TA51_ANLAGE and
	''' TA51_ID, keeping each value, original field name and order. Names are upper-cased before
	''' matching, so the test ignores case. Example: fields ta51_id, TA51_PersNr and TA51_Anlage
	''' yield a collection with only TA51_PersNr. The ByRef input is not changed.
	''' </summary>
	Public Shared Function TA51_CopyUpdate(ByRef AClv_TA51 As CollectionVars) As CollectionVars

		TA51_CopyUpdate = New CollectionVars("")

		Dim i As Integer
		Dim vars As Vars
		Dim FieldTxt As String

		For i = 0 To AClv_TA51.Countx - 1
			vars = AClv_TA51.GetVars(i)
			FieldTxt = vars.FieldName.ToUpper
			Select Case FieldTxt

				' Empty branch: these two fields are left out of the copy.
				Case "TA51_ANLAGE", "TA51_ID"

				Case Else
					TA51_CopyUpdate.Put(vars.Value, vars.FieldName)

			End Select
		Next
	End Function

	''' <summary>
	''' Resets TA50_StatusRef to 0 and clears TA50_RueckNr on every TA50_FAErfassung row of the
	''' given person and day for the current company. When the command fails, it raises OnLog with
	''' the host, person, day, error text and SQL, and returns False. ADay and APersnr are ByRef but
	''' are not changed.
	''' </summary>
	Public Shared Function TA50PrepareDayStatus(ByRef ADay As Date, ByRef APersnr As Long) As Boolean

		TA50PrepareDayStatus = True

		Dim SqlCmd As IDbCommand = Nothing
		Dim sqlText As String
		Dim strx As String
		Dim sqlVergl As String = "="
		Dim sqlFrom As String = ""

		' The day is matched on TA50_TagId as text from GetDate code 5, the same code used for day
		' keys in TA55MeSumTag and TA60Get.
		strx = DaltetecHelper.GetDate(5, ADay, SysVar.G_SepDate, SysVar.G_SepTime, True)

		sqlText = "update TA50_FAErfassung"
		sqlText &= " Set TA50_StatusRef = 0"
		sqlText &= " ,TA50_RueckNr = ''"
		sqlText &= " where "
		sqlText &= " TA50_FirmaNR = '" & SystemConfig.G_Comp.Nr & "' "
		sqlText &= " and TA50_PersNr = " & APersnr.ToString & " "
		sqlText &= " and TA50_TagId = '" & strx & "' "

		Try
			SqlCmd = SysVar.DBCon.CreateCommand
			SqlCmd.CommandText = sqlText
			SqlCmd.ExecuteNonQuery()
		Catch ex As Exception
			RaiseEvent OnLog("ks001.TA50PrepareDayStatus", "IztErrLog", Now.ToString & "  --  Fehler bei Update StatusRef " & SysVar.G_HostName & "< Tag >" & Now.ToString &
														" PersNr:" & APersnr.ToString &
														" Tag:" & ADay &
														"<" & vbNewLine & ex.Message & vbNewLine & sqlText)
			TA50PrepareDayStatus = False
		End Try

		' The Catch does not leave the function, so the command is disposed after both success and
		' failure.
		If SqlCmd IsNot Nothing Then SqlCmd.Dispose()

	End Function

	''' <summary>
	''' Creates one TA55_FAB1 log record through the caller's command ASqlCmd and returns the result
	''' string of XML_InsertRecord. The steps run in order: draw a TA55_REFID counter value, format
	''' the start and end times, pick the booking day, fill the column collection, then convert it
	''' to XML and insert it.
	''' </summary>
	Public Shared Function TA55InsertwithCounter(ByVal AAnfangTS As DateTime, ByVal AEndeTS As DateTime, ByVal AFANr As String, ByVal AFAAgNr As String, ByVal AFASort As String, ByVal AFABelegNr As String,
																							 ByVal AMengeGut As Double, ByVal AMengeAus As Double,
																							 ByVal ATE As Double, ByVal ATR As Double,
																							 ByVal ATA11Nr As String, ByVal ACharge As String,
																							 ByVal AVal1 As Double, ByVal AVal2 As Double, ByVal AVal3 As Double, ByVal AVal4 As Double, ByVal AVal5 As Double,
																							 ByVal AAufStat As String, ByVal AT905Selected As String,
																							 ByVal APersNr As Long, ByVal ATerminal As String, ByVal AUA51Id As Long, ByVal AScanFA As Integer,
																							 ByVal ASqlCmd As IDbCommand) As String

		TA55InsertwithCounter = ""

		Dim CLV_Create As New CollectionVars("")
		Dim TsAnfang As Date
		Dim TsEnde As Date
		Dim TsBuchung As Date
		Dim xrefid As Long = 0
		Dim XMLTA55 As String
		Dim XMLTA55_SAVE As String
		Dim xText As String
		Dim sqlText As String

		Dim DataSx As DataSet = Nothing
		Dim Da As Object = Nothing
		Dim TabX As DataTable
		Dim RowX As DataRow
		Dim PersCheck As Long = 0
		Dim T951Row As DataRow = Nothing

		' The batch runs kspr_Getcounter for the company and key TA55_REFID and selects the output
		' as a one-row result. If no row comes back, xrefid stays 0 and the record is stored with
		' TA55_RefId "0".
		sqlText = "declare @cnt bigint"
		sqlText &= " declare @xcnt bigint"
		sqlText &= " exec kspr_Getcounter '" & SystemConfig.G_Comp.Nr & "','TA55_REFID', @cnt = @xcnt OUTPUT"
		sqlText &= " select @xcnt as xret"

		DataSx = ContentFormatter.GetDataSql("XY", sqlText, Da, Nothing, "", Nothing)
		If Not DataSx Is Nothing Then
			TabX = DataSx.Tables("XY")
			If Not TabX Is Nothing Then
				If TabX.Rows.Count > 0 Then
					RowX = TabX.Rows(0)
					' Item(0) is the xret column, converted to Long on assignment.
					xrefid = RowX.Item(0)
					RowX = Nothing
				End If
				TabX.Dispose()
				TabX = Nothing
			End If
			DataSx.Dispose()
			DataSx = Nothing
		End If

		TsAnfang = DaltetecHelper.GetDate(3, AAnfangTS, SysVar.G_SepDate, SysVar.G_SepTime, True)
		TsEnde = DaltetecHelper.GetDate(3, AEndeTS, SysVar.G_SepDate, SysVar.G_SepTime, True)

		' When T951LastSa finds a ktBuchung.CostCenter booking for the person at the start time,
		' the day comes from that row's T951_TagId. Otherwise it is derived from the start
		' timestamp, so TA55_TagId always gets a value.
		If T951LastSa(APersNr, AAnfangTS, T951Row, ktBuchung.CostCenter, ASqlCmd) Then
			TsBuchung = DaltetecHelper.GetDate(5, T951Row.Item("T951_TagId"), SysVar.G_SepDate, SysVar.G_SepTime, True)
		Else
			TsBuchung = DaltetecHelper.GetDate(5, TsAnfang, SysVar.G_SepDate, SysVar.G_SepTime, True)
		End If

		CLV_Create.Put(SystemConfig.G_Comp.Nr, "TA55_FirmaNR")
		CLV_Create.Put(TsAnfang, "TA55_DatumTS")
		CLV_Create.Put(TsBuchung, "TA55_TagId")
		CLV_Create.Put(AFANr, "TA55_FA_Nr")
		CLV_Create.Put(AFAAgNr, "TA55_FA_AgNr")
		CLV_Create.Put(AFASort, "TA55_FA_Sort")
		CLV_Create.Put(AFABelegNr, "TA55_BelegNr")
		CLV_Create.Put(AT905Selected, "TA55_Platz_Ist")
		CLV_Create.Put(APersNr.ToString, "TA55_PersNr")
		CLV_Create.Put(xrefid.ToString, "TA55_RefId")
		CLV_Create.Put("", "TA55_AE")
		CLV_Create.Put(AMengeGut, "TA55_MENGEGUT")
		CLV_Create.Put(AMengeAus, "TA55_MENGEAUS")
		CLV_Create.Put(ATE, "TA55_TE")
		CLV_Create.Put(ATR, "TA55_TR")
		CLV_Create.Put(ATA11Nr, "TA55_Lagerplatz")
		CLV_Create.Put(ACharge, "TA55_Charge")
		CLV_Create.Put(AVal1, "TA55_Wert1")
		CLV_Create.Put(AVal2, "TA55_Wert2")
		CLV_Create.Put(AVal3, "TA55_Wert3")
		CLV_Create.Put(AVal4, "TA55_Wert4")
		CLV_Create.Put(AVal5, "TA55_Wert5")
		CLV_Create.Put(AScanFA.ToString, "TA55_ScanFA")
		' Only statuses 20, 25, 30 and 31 write TA55_EndeTS and set the ending person. For any
		' other status, such as "10", TA55_EndeTS is left out and TA55_PersNrEnd is written as
		' "0".
		Select Case AAufStat
			Case "20", "25", "30", "31"
				CLV_Create.Put(AEndeTS, "TA55_EndeTS")
				PersCheck = APersNr
		End Select
		CLV_Create.Put(PersCheck.ToString, "TA55_PersNrEnd")
		CLV_Create.Put(ATerminal, "TA55_TERMINAL")
		CLV_Create.Put(AAufStat, "TA55_Auf_Stat") ' merkw
		CLV_Create.Put("0", "TA55_Status")
		CLV_Create.Put(AUA51Id.ToString, "TA55_UA51ID")
		CLV_Create.Put("", "TA55_Anlage")
		CLV_Create.Put("", "TA55_Aenderung")
		CLV_Create.Put("", "TA55_User")

		XMLTA55 = XMLFromCl("TA55_FAB1", CLV_Create)
		' xText is the start time, a space and the document number. It is passed to
		' XML_InsertRecord along with the end time TsEnde.
		xText = TsAnfang & " " & AFABelegNr
		TA55InsertwithCounter = XML_InsertRecord("TA55_FAB1", xText, XMLTA55, XMLTA55, TsEnde, True, ASqlCmd, False)

	End Function

	''' <summary>
	''' Single-time variant of TA55InsertwithCounter. ADate serves as the start and as the time
	''' passed to XML_InsertRecord. TA55_PersNrEnd is set to APersNr whatever AAufStat is, and
	''' neither TA55_EndeTS nor TA55_ScanFA is written.
	''' </summary>
	Public Shared Function TA55InsertwithCounterEnd(ByVal ADate As DateTime, ByVal AFANr As String, ByVal AFAAgNr As String, ByVal AFASort As String, ByVal AFABelegNr As String,
																							 ByVal AT905Selected As String, ByVal APersNr As Long, ByVal ATerminal As String, ByVal AUA51Id As Long,
																							 ByVal AMengeGut As Double, ByVal AMengeAus As Double,
																							 ByVal ATE As Double, ByVal ATR As Double,
																							 ByVal ATA11Nr As String, ByVal ACharge As String,
																							 ByVal AVal1 As Double, ByVal AVal2 As Double, ByVal AVal3 As Double, ByVal AVal4 As Double, ByVal AVal5 As Double,
																							 ByVal AAufStat As String,
																							 ByVal ASqlCmd As IDbCommand) As String

		TA55InsertwithCounterEnd = ""

		Dim CLV_Create As New CollectionVars("")
		Dim TsAnfang As Date
		Dim TsBuchung As Date
		Dim xrefid As Long = 0
		Dim XMLTA55 As String
		Dim XMLTA55_SAVE As String
		Dim xText As String
		Dim sqlText As String

		Dim DataSx As DataSet = Nothing
		Dim Da As Object = Nothing
		Dim TabX As DataTable
		Dim RowX As DataRow
		Dim T951Row As DataRow = Nothing


		sqlText = "declare @cnt bigint"
		sqlText &= " declare @xcnt bigint"
		sqlText &= " exec kspr_Getcounter '" & SystemConfig.G_Comp.Nr & "','TA55_REFID', @cnt = @xcnt OUTPUT"
		sqlText &= " select @xcnt as xret"

		DataSx = ContentFormatter.GetDataSql("XY", sqlText, Da, Nothing, "", Nothing)
		If Not DataSx Is Nothing Then
			TabX = DataSx.Tables("XY")
			If Not TabX Is Nothing Then
				If TabX.Rows.Count > 0 Then
					RowX = TabX.Rows(0)
					xrefid = RowX.Item(0)
					RowX = Nothing
				End If
				TabX.Dispose()
				TabX = Nothing
			End If
			DataSx.Dispose()
			DataSx = Nothing
		End If

		TsAnfang = DaltetecHelper.GetDate(3, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

		If T951LastSa(APersNr, ADate, T951Row, ktBuchung.CostCenter, ASqlCmd) Then
			TsBuchung = DaltetecHelper.GetDate(5, T951Row.Item("T951_TagId"), SysVar.G_SepDate, SysVar.G_SepTime, True)
		Else
			TsBuchung = DaltetecHelper.GetDate(5, TsAnfang, SysVar.G_SepDate, SysVar.G_SepTime, True)
		End If


		CLV_Create.Put(SystemConfig.G_Comp.Nr, "TA55_FirmaNR")
		CLV_Create.Put(TsAnfang, "TA55_DatumTS")
		CLV_Create.Put(TsBuchung, "TA55_TagId")
		CLV_Create.Put(AFANr, "TA55_FA_Nr")
		CLV_Create.Put(AFAAgNr, "TA55_FA_AgNr")
		CLV_Create.Put(AFASort, "TA55_FA_Sort")
		CLV_Create.Put(AFABelegNr, "TA55_BelegNr")
		CLV_Create.Put(AT905Selected, "TA55_Platz_Ist")
		CLV_Create.Put(APersNr.ToString, "TA55_PersNr")
		CLV_Create.Put(xrefid.ToString, "TA55_RefId")
		CLV_Create.Put("", "TA55_AE")
		' Replace turns the Double into text in the current culture and swaps a decimal comma for
		' a point, so 12.5 shown as "12,5" is stored as "12.5". The other numeric columns are
		' passed unchanged.
		CLV_Create.Put(Replace(AMengeGut, ",", "."), "TA55_MENGEGUT")
		CLV_Create.Put(Replace(AMengeAus, ",", "."), "TA55_MENGEAUS")
		CLV_Create.Put(ATE, "TA55_TE")
		CLV_Create.Put(ATR, "TA55_TR")
		CLV_Create.Put(ATA11Nr, "TA55_Lagerplatz")
		CLV_Create.Put(ACharge, "TA55_Charge")
		CLV_Create.Put(AVal1, "TA55_Wert1")
		CLV_Create.Put(AVal2, "TA55_Wert2")
		CLV_Create.Put(AVal3, "TA55_Wert3")
		CLV_Create.Put(AVal4, "TA55_Wert4")
		CLV_Create.Put(AVal5, "TA55_Wert5")
		CLV_Create.Put(ATerminal, "TA55_TERMINAL")
		CLV_Create.Put(AAufStat, "TA55_Auf_Stat") ' merkw
		CLV_Create.Put("0", "TA55_Status")
		CLV_Create.Put(APersNr.ToString, "TA55_PERSNREND")
		CLV_Create.Put(AUA51Id.ToString, "TA55_UA51ID")
		CLV_Create.Put("", "TA55_Anlage")
		CLV_Create.Put("", "TA55_Aenderung")
		CLV_Create.Put("", "TA55_User")

		XMLTA55 = XMLFromCl("TA55_FAB1", CLV_Create)
		xText = TsAnfang & " " & AFABelegNr
		TA55InsertwithCounterEnd = XML_InsertRecord("TA55_FAB1", xText, XMLTA55, XMLTA55, TsAnfang, True, ASqlCmd, False)

	End Function

	''' <summary>
	''' Returns the newest TA55_FAB1 row at workplace APlatzIst whose TA55_DatumTS is strictly
	''' earlier than ADatumTS. A row logged exactly at ADatumTS is not returned. Returns Nothing
	''' when GetSqlRef fails or no row qualifies.
	''' </summary>
	Public Shared Function TA55GetFirstBefore(ByVal ADatumTS As Date, ByVal APlatzIst As String) As DataRow

		TA55GetFirstBefore = Nothing

		Dim Da As Object = Nothing
		Dim DataS As DataSet = Nothing
		Dim TabTA55 As DataTable
		Dim sqlText As String = ""
		Dim ertx As String = DaltetecHelper.GetDate(3, ADatumTS, SysVar.G_SepDate, SysVar.G_SepTime, True)

		sqlText = "Select Top 1 * from TA55_FAB1 where "
		sqlText &= "TA55_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' "
		sqlText &= " and TA55_DatumTS < '" & ertx & "' "
		sqlText &= " and TA55_Platz_Ist = '" & Replace(APlatzIst, "'", "''") & "' "
		sqlText &= " order by TA55_DatumTS desc "

		If GetSqlRef("TA55_FAB1", sqlText, DataS, Da, Nothing) Then
			TabTA55 = DataS.Tables("TA55_FAB1")
			If TabTA55.Rows.Count > 0 Then
				TA55GetFirstBefore = TabTA55.Rows(0)
			End If
		End If

	End Function

	''' <summary>
	''' Returns the newest TA55_FAB1 row whose TA55_Platz_Ist equals ABelegNr, limited to
	''' TA55_Status = AStatus when AStatus is not empty. AStatus must not be Nothing, because its
	''' Length is read. Every matching row is loaded and the first is taken, unlike the Top 1 query
	''' in TA55GetLastOrder.
	''' </summary>
	Public Shared Function TA55GetLast(ByRef ABelegNr As String, ByVal AStatus As String) As DataRow

		TA55GetLast = Nothing

		Dim Da As Object = Nothing
		Dim DataS As DataSet = Nothing
		Dim TabTA55 As DataTable
		Dim sqlText As String = ""

		sqlText = "Select  * from TA55_FAB1 where "
		sqlText &= "TA55_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'  "
		sqlText &= " and TA55_Platz_Ist = '" & Replace(ABelegNr, "'", "''") & "' "
		If Not AStatus.Length = 0 Then
			sqlText &= " and TA55_Status = '" & Replace(AStatus, "'", "''") & "'"
		End If
		sqlText &= " order by TA55_DatumTS desc "

		If GetSqlRef("TA55_FAB1", sqlText, DataS, Da, Nothing) Then
			TabTA55 = DataS.Tables("TA55_FAB1")
			If TabTA55.Rows.Count > 0 Then
				TA55GetLast = TabTA55.Rows(0)
			End If
		End If

	End Function
	''' <summary>
	''' Like TA55GetLast without the status filter, but the server returns only the newest row.
	''' </summary>
	Public Shared Function TA55GetLastOrder(ByRef APlatz As String) As DataRow

		TA55GetLastOrder = Nothing

		Dim Da As Object = Nothing
		Dim DataS As DataSet = Nothing
		Dim TabTA55 As DataTable
		Dim sqlText As String = ""

		sqlText = "Select Top 1  * from TA55_FAB1 where "
		sqlText &= "TA55_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'  "
		sqlText &= " and TA55_Platz_Ist = '" & Replace(APlatz, "'", "''") & "' "
		sqlText &= " order by TA55_DatumTS desc "

		If GetSqlRef("TA55_FAB1", sqlText, DataS, Da, Nothing) Then
			TabTA55 = DataS.Tables("TA55_FAB1")
			If TabTA55.Rows.Count > 0 Then
				TA55GetLastOrder = TabTA55.Rows(0)
			End If
		End If

	End Function

	''' <summary>
	''' Picks the current order at a workplace from the rows of kstf_TA55LastFA. If row 0 has
	''' TA05_AufArt 10 or 11 and TA55_Auf_Stat 10 or 11, and a second row exists, row 1 is used when
	''' its status is 10, 11 or 21; otherwise row 0 is kept. For other TA05_AufArt values, row 0 is
	''' dropped when its status is "20" or above. Example: row 0 AufArt 12, status 25 gives Nothing.
	''' </summary>
	Public Shared Function TA55GetLastFA(ByVal APlatz As String) As DataRow

		TA55GetLastFA = Nothing

		Dim Da As Object = Nothing
		Dim DataS As DataSet = Nothing
		Dim TabTA55 As DataTable
		Dim sqlText As String = ""

		sqlText = "Select * from KSMaster.dbo.kstf_TA55LastFA ( '" & SystemConfig.G_Comp.Nr & "','" & Replace(APlatz, "'", "''") & "')"

		If GetSqlRef("TA55_FAB1", sqlText, DataS, Da, Nothing) Then
			TabTA55 = DataS.Tables("TA55_FAB1")
			If TabTA55.Rows.Count > 0 Then
				TA55GetLastFA = TabTA55.Rows(0)
				If TA55GetLastFA.Item("TA05_AufArt") = "10" _
				 Or TA55GetLastFA.Item("TA05_AufArt") = "11" Then
					If TA55GetLastFA.Item("TA55_Auf_Stat") = "10" _
					Or TA55GetLastFA.Item("TA55_Auf_Stat") = "11" Then
						' With only one row, row 0 stays the result.
						If TabTA55.Rows.Count > 1 Then
							TA55GetLastFA = TabTA55.Rows(1)
							If TA55GetLastFA.Item("TA55_Auf_Stat") = "10" Or
								 TA55GetLastFA.Item("TA55_Auf_Stat") = "21" Or
								 TA55GetLastFA.Item("TA55_Auf_Stat") = "11" Then
								' valid
							Else
								TA55GetLastFA = TabTA55.Rows(0)
							End If
						End If
					End If
				Else
					' A lower status such as "10" keeps row 0 as the result.
					If TA55GetLastFA.Item("TA55_Auf_Stat") >= "20" Then
						TA55GetLastFA = Nothing
					End If
				End If
			End If
		End If

	End Function

	''' <summary>
	''' Returns the first row of kstf_TA55MeSumFA for the company and workplace, or Nothing. No
	''' summing is done here.
	''' </summary>
	Public Shared Function TA55MeSumFA(ByVal APlatz As String) As DataRow

		TA55MeSumFA = Nothing

		Dim Da As Object = Nothing
		Dim DataS As DataSet = Nothing
		Dim TabTA55 As DataTable
		Dim sqlText As String = ""

		sqlText = "Select * from KSMaster.dbo.kstf_TA55MeSumFA ( '" & SystemConfig.G_Comp.Nr & "','" & Replace(APlatz, "'", "''") & "')"

		If GetSqlRef("TA55_FAB1", sqlText, DataS, Da, Nothing) Then
			TabTA55 = DataS.Tables("TA55_FAB1")
			If TabTA55.Rows.Count > 0 Then
				TA55MeSumFA = TabTA55.Rows(0)
			End If
		End If

	End Function

	''' <summary>
	''' Same as TA55MeSumFA, but for one day, which is passed to kstf_TA55MeSumTag as text from
	''' GetDate code 5.
	''' </summary>
	Public Shared Function TA55MeSumTag(ByVal APlatz As String, ByVal ATagId As Date) As DataRow

		TA55MeSumTag = Nothing

		Dim Da As Object = Nothing
		Dim DataS As DataSet = Nothing
		Dim TabTA55 As DataTable
		Dim sqlText As String = ""
		Dim strx As String = ""

		strx = DaltetecHelper.GetDate(5, ATagId, SysVar.G_SepDate, SysVar.G_SepTime, True)
		sqlText = "Select * from KSMaster.dbo.kstf_TA55MeSumTag( '" & SystemConfig.G_Comp.Nr & "','" & Replace(APlatz, "'", "''") & "','" & strx & "')"

		If GetSqlRef("TA55_FAB1", sqlText, DataS, Da, Nothing) Then
			TabTA55 = DataS.Tables("TA55_FAB1")
			If TabTA55.Rows.Count > 0 Then
				TA55MeSumTag = TabTA55.Rows(0)
			End If
		End If

	End Function
	''' <summary>
	''' Closes TA06_FAD1 orders whose document numbers appear in TA55 entries at workplace AT905Nr
	''' that were logged before ADate with status 10 or 11. It sets the end time and person, copies
	''' TA06_Soll_Me into both actual quantities and sets TA06_Auf_Stat to '3'. Orders already at
	''' '3' or above are left alone. Must run before TA55FiniOrders, which moves those entries to
	''' 30, leaving this join nothing to match.
	''' </summary>
	Public Shared Sub TA55FiniTA06(ByVal AT905Nr As String, ByVal ADate As DateTime, ByVal APersNr As Long)

		Dim sqlText As String = ""
		Dim strTS As String = DaltetecHelper.GetDate(3, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

		sqlText = " update TA06_FAD1 set TA06_EndTerm_Ist = '" & strTS & "' "
		sqlText &= " ,TA06_EndPersNr = " & APersNr.ToString
		sqlText &= " ,TA06_Ist_Me_Gut =  TA06_Soll_Me"
		sqlText &= " ,TA06_Ist_Me =  TA06_Soll_Me"
		sqlText &= " ,TA06_Auf_Stat = '3' "
		sqlText &= " from TA06_FAD1"
		sqlText &= " inner join ("
		sqlText &= " select TA55_FirmaNr,ta55_belegnr from TA55_FAB1"
		sqlText &= " where "
		sqlText &= " TA55_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
		sqlText &= " and TA55_Platz_Ist = '" & Replace(AT905Nr, "'", "''") & "'"
		sqlText &= " and TA55_DatumTS < '" & strTS & "'"
		sqlText &= vbTab & " and TA55_Auf_Stat in ('10','11')"
		' The subquery is grouped by document number, so each TA06 row meets at most one joined
		' row even when several TA55 entries share its BelegNr.
		sqlText &= " group by TA55_BelegNr ,TA55_FirmaNr ) as t on TA55_FirmaNr = TA06_FirmaNr and Ta55_Belegnr = ta06_belegnr"
		sqlText &= " where TA06_Auf_Stat < '3'"

		ContentFormatter.SQLDirect(sqlText, "TA55FiniTA06", Nothing, "", False)

	End Sub

	''' <summary>
	''' Sets every TA55_FAB1 entry at workplace AT905Nr logged before ADate with status 10 or 11 to
	''' '30'. It copies the order's TA06_Soll_Me into TA55_MengeGut and records ADate as the end
	''' time and APersNrEnd as the ending person. Entries without a matching TA06_FAD1 order are not
	''' touched, because of the inner join. The return value is always Nothing.
	''' </summary>
	Public Shared Function TA55FiniOrders(ByVal AT905Nr As String, ByVal ADate As DateTime, ByVal APersNrEnd As Long) As Object

		TA55FiniOrders = Nothing
		Dim myDataRow As DataRow = Nothing

		Dim sqlText As String = ""
		Dim strTS As String = DaltetecHelper.GetDate(3, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

		sqlText = " update TA55_FAB1 set TA55_Auf_Stat = '30'"
		sqlText &= " ,TA55_MengeGut = TA06_Soll_Me"
		sqlText &= ",TA55_EndeTS = '" & strTS & "'"
		sqlText &= ",TA55_PersNrEnd = " & APersNrEnd.ToString
		sqlText &= " from TA55_FAB1 "
		sqlText &= " inner join TA06_FAD1 on TA55_FirmaNr = TA06_FirmaNr and Ta55_Belegnr = ta06_belegnr"
		sqlText &= "  where TA55_FirmaNr ='" & SystemConfig.G_Comp.Nr & "' "
		sqlText &= vbTab & " and TA55_Platz_Ist = '" & Replace(AT905Nr, "'", "''") & "'"
		sqlText &= vbTab & " and TA55_DatumTS < '" & strTS & "'"
		sqlText &= vbTab & " and TA55_Auf_Stat in ('10','11')"

		ContentFormatter.SQLDirect(sqlText, "TA55FiniOrders", Nothing, "", False)

	End Function

	''' <summary>
	''' Splits a combined value such as "A1,3" into AZM "A1" and ATagGrp "3". With "A1", only AZM is
	''' set and ATagGrp keeps its old value. An empty string changes neither, and parts after the
	''' second are ignored. AZMComb must not be Nothing.
	''' </summary>
	Public Shared Sub ZMCombSplit(ByRef AZMComb As String, ByRef AZM As String, ByRef ATagGrp As String)

		Dim CombArr(3) As String

		If AZMComb.Length > 0 Then
			' Split replaces the preset four-slot array, so the length check below sees the real
			' number of parts.
			CombArr = Split(AZMComb, ",")
			AZM = CombArr(0)
			If CombArr.Length > 1 Then
				ATagGrp = CombArr(1)
			End If
		End If

	End Sub

	''' <summary>
	''' Returns the T954_Bez text for status code AStatus in the current company. When there is no
	''' dataset or no row, the exception is caught and AStatus itself is returned. The dataset,
	''' table and Da object are disposed afterwards.
	''' </summary>
	Public Shared Function T954GetText(ByRef AStatus As String) As String

		Dim Da As Object = Nothing
		Dim DataS As DataSet = Nothing
		Dim TabT954 As DataTable = Nothing
		Dim RowT954 As DataRow = Nothing

		T954GetText = ""

		If T954GetText.Length = 0 Then
			DataS = ContentFormatter.GetDataSql("T954_Status", "Select T954_Bez from T954_Status where T954_FirmaNr = '" & SystemConfig.G_Comp.Nr & "' and T954_Nr ='" & Replace(AStatus, "'", "''") & "'", Da, Nothing, "", Nothing)
			Try
				TabT954 = DataS.Tables("T954_Status")
				RowT954 = TabT954.Rows(0)
				T954GetText = RowT954.Item("T954_Bez")
			Catch
				T954GetText = AStatus
			End Try
		End If

		If Not TabT954 Is Nothing Then
			TabT954.Dispose()
		End If

		If Not DataS Is Nothing Then
			DataS.Dispose()
		End If

		If Not Da Is Nothing Then
			Da.dispose()
		End If

	End Function
	''' <summary>
	''' Returns the T954_Status table with all its rows, without a company filter, or Nothing when
	''' GetDataSql returns no dataset.
	''' </summary>
	Public Shared Function T954GetAll() As DataTable

		Dim sqlText As String
		Dim Da As Object = Nothing
		Dim DataS As DataSet = Nothing

		sqlText = "Select * from T954_Status"

		DataS = ContentFormatter.GetDataSql("T954_Status", sqlText, Da, Nothing, "", Nothing)
		If Not DataS Is Nothing Then
			T954GetAll = DataS.Tables("T954_Status")
		End If

	End Function

	''' <summary>
	''' Returns the first row of table ATable that matches company, AKst, shift, person, day and
	''' AEFG, or Nothing. AInaktiv defaults to -1, which skips the TA60_Inaktiv filter; 0 or above
	''' limits rows to that value. ATable is also the DataTable name read from the result.
	''' </summary>
	Public Shared Function TA60Get(ByVal ATable As String, ByVal AKst As String, ByVal ASchicht As Integer, ByVal APersNr As Long, ByVal ATag As Date, ByVal AEFG As String,
																 Optional ByVal AInaktiv As Integer = -1) As DataRow

		TA60Get = Nothing

		Dim sqlText As String
		Dim Da As Object = Nothing
		Dim DataS As DataSet = Nothing
		Dim TabTA60 As DataTable = Nothing
		' The day key uses GetDate code 5, the same text TA60Write stores in TA60_Datum.
		Dim strTAg = DaltetecHelper.GetDate(5, ATag, SysVar.G_SepDate, SysVar.G_SepTime, True)

		sqlText = "Select * from " & ATable
		sqlText &= " where "
		sqlText &= " TA60_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
		sqlText &= " and TA60_ArbMasch = '" & Replace(AKst, "'", "''") & "'"
		sqlText &= " and TA60_Schicht = '" & ASchicht.ToString & "'"
		sqlText &= " and TA60_PersNr = '" & APersNr.ToString & "'"
		sqlText &= " and TA60_Datum = '" & strTAg & "'"
		sqlText &= " and TA60_EFG = '" & Replace(AEFG, "'", "''") & "'"
		If AInaktiv >= 0 Then
			sqlText &= " and TA60_Inaktiv = " & AInaktiv.ToString
		End If

		DataS = ContentFormatter.GetDataSql(ATable, sqlText, Da, Nothing, "", Nothing)
		If DataS Is Nothing Then Return Nothing

		TabTA60 = DataS.Tables(ATable)
		If TabTA60 Is Nothing Then Return Nothing

		If TabTA60.Rows.Count > 0 Then
			TA60Get = TabTA60.Rows(0)
		End If

	End Function

	''' <summary>
	''' Inserts or updates the one TA60 row for company, AKst, shift, person, day and AEFG in table
	''' ATable. It stores AValue, AInaktiv, AStatus and APerioId, plus the change time and user.
	''' When the command fails, it returns False and raises OnErrorMsg.
	''' </summary>
	Public Shared Function TA60Write(ByVal ATable As String, ByVal AKst As String, ByVal ASchicht As Integer, ByVal APersNr As Long, ByVal APerioId As String, ByVal ATag As Date, ByVal AEFG As String,
																 ByVal AValue As Double, ByVal AInaktiv As Integer, ByVal AStatus As Integer) As Boolean

		TA60Write = True

		Dim TA60Row As DataRow
		Dim sqlText As String
		Dim Da As Object = Nothing
		Dim DataS As DataSet = Nothing
		Dim TabTA60 As DataTable = Nothing
		Dim strTAg, strTrans, strtimestamp As String
		Dim SqlCmdw As IDbCommand = Nothing
		Dim sqlLineReq As String = ","

		strTAg = DaltetecHelper.GetDate(5, ATag, SysVar.G_SepDate, SysVar.G_SepTime, True)
		strTrans = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

		' The lookup passes no AInaktiv, so an existing inactive row is found and updated rather
		' than a second row being inserted.
		TA60Row = TA60Get(ATable, AKst, ASchicht, APersNr, ATag, AEFG)

		If TA60Row Is Nothing Then
			sqlText = "Insert into " & ATable & "( "
			sqlText &= " TA60_FirmaNr"
			sqlText &= ",TA60_ArbMasch"
			sqlText &= ",TA60_Schicht"
			sqlText &= ",TA60_PersNr"
			sqlText &= ",TA60_Datum"
			sqlText &= ",TA60_EFG"
			sqlText &= ",TA60_PerioId"
			sqlText &= ",TA60_Wert"
			sqlText &= ",TA60_Inaktiv"
			sqlText &= ",TA60_Status"
			sqlText &= ",TA60_Aenderung"
			sqlText &= ",TA60_Anlage"
			sqlText &= ",TA60_User"
			sqlText &= ") Values ( "
			sqlText &= "'" & SystemConfig.G_Comp.Nr & "'"
			sqlText &= ",'" & Replace(AKst, "'", "''") & "'"
			sqlText &= "," & ASchicht.ToString & ""
			sqlText &= "," & APersNr.ToString & ""
			sqlText &= ",'" & strTAg & "'"
			sqlText &= ",'" & Replace(AEFG, "'", "''") & "'"
			sqlText &= ",'" & Replace(APerioId, "'", "''") & "'"
			' AValue becomes an SQL number literal. A decimal comma from the current culture is
			' turned into a point, so 2.5 shown as "2,5" is sent as 2.5.
			sqlText &= "," & Replace(AValue.ToString, ",", ".")
			sqlText &= "," & AInaktiv.ToString
			sqlText &= "," & AStatus.ToString
			' On insert, TA60_Aenderung and TA60_Anlage get the same time. An update changes only
			' TA60_Aenderung.
			sqlText &= ",'" & strTrans & "' "
			sqlText &= ",'" & strTrans & "' "
			sqlText &= ",'" & SystemConfig.G_User.UserId & "'"
			sqlText &= ");"
		Else
			sqlText = "Update " & ATable & " Set "
			sqlText &= " TA60_Wert =  " & Replace(AValue.ToString, ",", ".")
			sqlText &= " ,TA60_Inaktiv = " & AInaktiv.ToString
			sqlText &= " ,TA60_Status = " & AStatus.ToString
			sqlText &= " ,TA60_PerioId = '" & Replace(APerioId, "'", "''") & "' "
			sqlText &= " ,TA60_Aenderung = '" & strTrans & "' "
			sqlText &= " ,TA60_User = '" & SystemConfig.G_User.UserId & "' "
			sqlText &= " where "
			sqlText &= " TA60_FirmaNr = '" & SystemConfig.G_Comp.Nr & "'"
			sqlText &= " and TA60_ArbMasch = '" & Replace(AKst, "'", "''") & "'"
			sqlText &= " and TA60_Schicht = " & ASchicht.ToString & ""
			sqlText &= " and TA60_PersNr = " & APersNr.ToString & ""
			sqlText &= " and TA60_Datum = '" & strTAg & "'"
			sqlText &= " and TA60_EFG = '" & Replace(AEFG, "'", "''") & "'"
		End If

		Try
			SqlCmdw = SysVar.DBCon.CreateCommand
			SqlCmdw.CommandText = sqlText
			SqlCmdw.ExecuteNonQuery()
		Catch ex As Exception
			TA60Write = False
			' The failing SQL is stored under _Msg1 in GCLV_Msg before the event is raised with
			' message key MSG0029.
			SystemConfig.GCLV_Msg.Put(sqlText, "_Msg1")
			RaiseEvent OnErrorMsg("ks001.TA60Write", ex, "ks001.TA60Write", "MSG0029", sqlText, "", Nothing)
		End Try

		If SqlCmdw IsNot Nothing Then SqlCmdw.Dispose()

	End Function


End Class
