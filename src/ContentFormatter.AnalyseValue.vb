' Turns a raw filter-column entry into an SQL value string. AnalyseContent hands the text to
' SplitOp and, when that succeeds, puts the second collection's first item before the converted
' first item. AnalyseValue does the conversion according to the ByRef VariType.
Imports System.Globalization

Partial Public Class ContentFormatter

	'; Verarbeitung des Inhalts einer Filterspalte
	Public Shared Function AnalyseContent(ByVal AValue As Object, ByRef AVarType As VariType) As String

		Dim Hilf As String
		Dim Col1 As Collection = Nothing
		Dim Col2 As Collection = Nothing

		If SplitOp(CStr(AValue), Col1, Col2) Then
			Hilf = Col2(1) + AnalyseValue(Col1(1), AVarType)
		Else
			Hilf = AnalyseValue(AValue, AVarType)
		End If

		Return Hilf

	End Function

	'; Verarbeit den Wert für eine Feldbedingung
	Private Shared Function AnalyseValue(ByVal AValue As Object, ByRef AVarType As VariType, Optional ALeer As Boolean = False) As String

		Dim Hilf As String = ""

		If AValue.length > 0 Then
			'; SQL-Sternchen durch WinDev-Sternchen ersetzen
			Hilf = Replace(AValue, "*", "%")
			Hilf = Replace(Hilf, "?", "%")
		End If

		'; Prüfen ob Wert gültig ist
		If ValueConverter.CheckVtDate(AVarType) Then
			If Hilf.Length <= 19 Then
				' For dates of up to 19 characters, trimmed text of four characters or fewer is
				' cleared. A 10-character date gets a zero time appended, joined with
				' SysVar.G_SepTime.
				If Trim(Hilf).Length > 4 Then
					If Hilf.Length = 10 Then Hilf += " 00" & SysVar.G_SepTime & "00" & SysVar.G_SepTime & "00"
				Else
					Hilf = ""
				End If
			End If
			If Hilf.Length > 0 Then
				If Hilf(0) = " " Then Hilf = ""
			End If
		Else
			If AVarType = VariType.vtNumeric Or AVarType = VariType.vtInteger Or AVarType = VariType.vtDouble Then
				Hilf = Trim(Hilf)
				If Hilf.Length > 0 Then
					'; Dezimalpunkt verwandeln
					Hilf = Replace(Hilf, ",", ".")

					' A value like ",5" becomes ".5" and is discarded here.
					If Hilf(0) = "." Then Hilf = ""
				End If
			End If
		End If

		If Hilf = "  :  :" Then Hilf = ""
		If Hilf = "  .  .       :  :" Then Hilf = ""

		'; Delimiter anfügen
		If Hilf.Length > 0 Then
			If AVarType = VariType.vtNumeric Or AVarType = VariType.vtInteger Or AVarType = VariType.vtDouble Then
				'; nur gültige Zahlen übernehmen
				Dim Zahl As Decimal
				' Text that is not an invariant-culture decimal is dropped, so numeric results are
				' a bare number or empty.
				If Not Decimal.TryParse(Hilf, NumberStyles.Float, CultureInfo.InvariantCulture, Zahl) Then Hilf = ""
			Else
				If AVarType = VariType.vtBoolean Then
					If Hilf Then
						Hilf = 1
					Else
						Hilf = 0
					End If
				Else
					' All remaining types are quoted with inner quotes doubled, so it's becomes
					' 'it''s'.
					Hilf = "'" & Replace(Hilf, "'", "''") & "'"
				End If
			End If
		Else
			' Empty input stays empty, except that a string type with ALeer set yields ''.
			If ALeer And AVarType = VariType.vtString Then
				Hilf = "''"
			End If
		End If

		Return Hilf

	End Function

	'; Operator abtrennen
	Private Shared Function ParseOp(ByRef AFieldValue As String) As String

		Dim Hilf As String = ""
		Dim I As Integer
		Dim Ch As String = ""
		For I = 1 To AFieldValue.Length
			Ch = Mid(AFieldValue, I, 1)
			' Collects the leading run of <, >, = and spaces, so ">= 5" returns ">= " and leaves
			' "5" in AFieldValue.
			If Ch = "<" OrElse Ch = ">" OrElse Ch = "=" OrElse Ch = " " Then
				Hilf += Ch
			Else
				Exit For
			End If
		Next

		If Hilf.Length > 0 Then AFieldValue = Mid(AFieldValue, Hilf.Length + 1, AFieldValue.Length)

		Return Hilf

	End Function

	'============================================================================

	Public Shared Function GetTables(ByVal AViewType As String) As Collection

		Dim HCol As New Collection
		Select Case AViewType
			' This view name maps to another table, and every other name is returned as its own
			' table.
			Case "T951_Manuell"
				HCol.Add("T951_Buchungsdaten")
			Case Else
				HCol.Add(AViewType)
		End Select

		Return HCol

	End Function

End Class
