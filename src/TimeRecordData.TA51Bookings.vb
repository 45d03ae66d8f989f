' Reads and writes the booking table TA51_FAB1, the daily time summary table TA52_ZeitSum, the
' related TA50_FAErfassung entries and the quantity tables UA51_FABuchung and UA60_FABuchung.
' Every statement is built as SQL text scoped to the current company G_Comp.Nr, with dates
' formatted by GetDate and free text passed through SqlTextValue. Updates and deletes run on a
' fresh command from SysVar.DBCon, which is disposed after each statement. Their errors are
' reported through OnLog and never rethrown. UA51_SaveMengenList draws one ID, then hands each
' item to UA51Insert and UA60Insert, which report failures through OnErrorMsg.
Imports System.Xml
Imports Advantage.Data.Provider
Imports GalroRio.ContentFormatter
Imports GalroRio.DaltetecHelper
Imports GalroRio.SystemConfig

Partial Public Class TimeRecordData

   ''' <summary>
   ''' Sets the time type on matching bookings and returns True unless the statement throws. A
   ''' zero-row match still returns True. APersNr = 0 widens the update to every person of the
   ''' company, and AAnfangTS = Nothing widens it to every start time, so only the company and
   ''' ABelegNr are always in the filter.
   ''' </summary>
   Public Shared Function TA51UpdateZA(ByVal APersNr As Long, ByVal ABelegNr As String, ByVal AZA As String, ByVal AAnfangTS As Object) As Object
      Dim x_ret As Boolean = True
      Dim Sqlx As String
      Dim SqlCmd As IDbCommand = Nothing

      Dim lDate As String = GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

      Sqlx = "update TA51_FAB1"
      Sqlx &= " Set "

      Sqlx &= "TA51_Zeitart = '" & SqlTextValue(AZA) & "'"

      Sqlx &= " where "
      Sqlx &= " TA51_FirmaNR = '" & G_Comp.Nr & "' "
      If APersNr <> 0 Then
         Sqlx &= " and TA51_PersNr = " & APersNr.ToString
      End If
      If Not AAnfangTS Is Nothing Then
         ' The start timestamp uses the same GetDate format 3 as the other TA51_AnfangTs filters,
         ' so that the string comparison matches stored values.
         lDate = GetDate(3, AAnfangTS, SysVar.G_SepDate, SysVar.G_SepTime, True)
         Sqlx &= " and TA51_AnfangTs = '" & lDate & "' "
      End If
      Sqlx &= " and TA51_BelegNr = '" & SqlTextValue(ABelegNr) & "'"

      Try
         SqlCmd = SysVar.DBCon.CreateCommand
         SqlCmd.CommandText = Sqlx
         SqlCmd.ExecuteNonQuery()
      Catch ex As Exception
         ' Failures are logged under the "IztProt" category, while the other updates and deletes
         ' here use "IztErrLog".
         RaiseEvent OnLog("Update ks001.TA51UpdateZA", "IztProt", Now().ToString & "  --  Fehler bei Update ks001.TA51UpdateZA BelegNr = >" & ABelegNr & "< Tag >" & Now().ToString & "<" & vbCrLf & ex.Message & vbCrLf & Sqlx)
         x_ret = False
      End Try

      If SqlCmd IsNot Nothing Then SqlCmd.Dispose()

      Return x_ret

   End Function
   ''' <summary>
   ''' Unlike TA51UpdateZA, every key here is required: company, person, start timestamp and
   ''' document number. The update therefore targets one booking. The result is True unless the
   ''' statement throws, even if no row matched.
   ''' </summary>
   Public Shared Function TA51Update_RueckNrx(ByVal APersNr As Long, ByVal AAnfangTS As System.DateTime, ByVal ABelegNr As String, ByVal ARueckNr As String) As Object
      Dim x_ret As Boolean = True
      Dim Sqlx As String
      Dim SqlCmd As IDbCommand = Nothing

      Dim lDate As String = GetDate(3, AAnfangTS, SysVar.G_SepDate, SysVar.G_SepTime, True)

      Sqlx = "update TA51_FAB1"
      Sqlx &= " Set "

      Sqlx &= "TA51_RueckNr = '" & SqlTextValue(ARueckNr) & "'"

      Sqlx &= " where "
      Sqlx &= " TA51_FirmaNR = '" & G_Comp.Nr & "' "
      Sqlx &= " and TA51_PersNr = " & APersNr.ToString
      Sqlx &= " and TA51_AnfangTs = '" & lDate & "' "
      Sqlx &= " and TA51_BelegNr = '" & SqlTextValue(ABelegNr) & "'"

      Try
         SqlCmd = SysVar.DBCon.CreateCommand
         SqlCmd.CommandText = Sqlx
         SqlCmd.ExecuteNonQuery()
      Catch ex As Exception
         RaiseEvent OnLog("Update ks001.TA51Update_RueckNr", "IztErrLog", Now().ToString & "  --  Fehler bei Update ks001.TA51Update_RueckNr  = >" & ABelegNr & "< Tag >" & Now().ToString & "<" & vbCrLf & ex.Message & vbCrLf & Sqlx)
         x_ret = False
      End Try

      If SqlCmd IsNot Nothing Then SqlCmd.Dispose()

      Return x_ret

   End Function
   ''' <summary>
   ''' Removes every booking of one person for one day, matched through TA51_TagId rather than the
   ''' start timestamp. Being a Sub, it gives the caller no success flag, and errors only reach the
   ''' log.
   ''' </summary>
   Public Shared Sub TA51Deletex(ByVal ADate As System.DateTime, ByVal APersNr As Long)
      Dim x_ret As Boolean = True
      Dim Sqlx As String
      Dim SqlCmd As IDbCommand = Nothing

      Dim lDate As String = ""

      lDate = GetDate(3, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

      Sqlx = "Delete from TA51_FAB1 where "
      Sqlx = Sqlx & " TA51_FirmaNr = '" & G_Comp.Nr & "' "
      Sqlx = Sqlx & " and TA51_TagId = '" & lDate & "'"
      Sqlx = Sqlx & " and TA51_PersNr = " & APersNr.ToString

      Try
         SqlCmd = SysVar.DBCon.CreateCommand
         SqlCmd.CommandText = Sqlx
         SqlCmd.ExecuteNonQuery()
      Catch ex As Exception
         RaiseEvent OnLog("ks001.TA51Delete", "IztErrLog", Now().ToString & "  --  Fehler bei Löschen von TA51_FAB1 Nr>" & APersNr.ToString & " Tag: " & lDate & "  " & Sqlx & " MSG:" & ex.Message)
         x_ret = False
      End Try

      If SqlCmd IsNot Nothing Then SqlCmd.Dispose()

   End Sub
   ''' <summary>
   ''' Deletes one document's bookings for a person and day from TA51_FAB1, then the matching
   ''' entries from TA50_FAErfassung.
   ''' </summary>
   Public Shared Sub TA51DeleteKarenz(ByVal ADate As System.DateTime, ByVal APersNr As Long, ByVal ABelegNr As String)
      Dim x_ret As Boolean = True
      Dim Sqlx As String
      Dim SqlCmd As IDbCommand = Nothing

      Dim lDate As String = ""
      Dim lError As Boolean = False

      lDate = GetDate(3, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

      Sqlx = "Delete from dbo.TA51_FAB1 where "
      Sqlx = Sqlx & " TA51_FirmaNr = '" & G_Comp.Nr & "' "
      Sqlx = Sqlx & " and TA51_TagId = '" & lDate & "'"
      Sqlx = Sqlx & " and TA51_PersNr = " & APersNr.ToString
      Sqlx = Sqlx & " and TA51_BelegNr = '" & SqlTextValue(ABelegNr) & "' "

      Try
         SqlCmd = SysVar.DBCon.CreateCommand
         SqlCmd.CommandText = Sqlx
         SqlCmd.ExecuteNonQuery()
      Catch ex As Exception
         lError = True
         RaiseEvent OnLog("ks001.TA51DeleteKarenz", "IztErrLog", Now().ToString & "  --  Fehler bei Löschen von TA51_FAB1 Nr>" & APersNr.ToString & " Tag: " & lDate & "  " & Sqlx & " MSG:" & ex.Message)
         x_ret = False
      End Try

      If SqlCmd IsNot Nothing Then SqlCmd.Dispose()
      ' The second delete runs as a separate statement even when the first one failed and was
      ' logged, so a failure can leave rows in one table but not the other.
      Sqlx = "Delete from TA50_FAErfassung where "
      Sqlx = Sqlx & " TA50_FirmaNr = '" & G_Comp.Nr & "' "
      Sqlx = Sqlx & " and TA50_TagId = '" & lDate & "'"
      Sqlx = Sqlx & " and TA50_PersNr = " & APersNr.ToString
      Sqlx = Sqlx & " and TA50_BelegNr = '" & SqlTextValue(ABelegNr) & "' "

      Try
         SqlCmd = SysVar.DBCon.CreateCommand
         SqlCmd.CommandText = Sqlx
         SqlCmd.ExecuteNonQuery()
      Catch ex As Exception
         RaiseEvent OnLog("ks001.TA51DeleteKarenz", "IztErrLog", Now().ToString & "  --  Fehler bei Löschen von TA50_FAErfassung Karenz Nr>" & APersNr.ToString & " Tag: " & lDate & "  " & Sqlx & " MSG:" & ex.Message)
         x_ret = False
      End Try

      If SqlCmd IsNot Nothing Then SqlCmd.Dispose()

   End Sub
   ''' <summary>
   ''' Does not delete rows: it blanks TA51_RefNr on every booking of the person for that day and
   ''' leaves the bookings themselves in place.
   ''' </summary>
   Public Shared Sub TA51DeleteRefnr(ByVal ADate As System.DateTime, ByVal APersNr As Long)
      Dim x_ret As Boolean = True
      Dim Sqlx As String
      Dim SqlCmd As IDbCommand = Nothing

      Dim lDate As String = ""

      lDate = GetDate(3, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

      Sqlx = "Update dbo.TA51_FAB1 Set "
      Sqlx &= "TA51_RefNr = ''"
      Sqlx &= " where "
      Sqlx = Sqlx & " TA51_FirmaNr = '" & G_Comp.Nr & "' "
      Sqlx = Sqlx & " and TA51_TagId = '" & lDate & "'"
      Sqlx = Sqlx & " and TA51_PersNr = " & APersNr.ToString

      Try
         SqlCmd = SysVar.DBCon.CreateCommand
         SqlCmd.CommandText = Sqlx
         SqlCmd.ExecuteNonQuery()
      Catch ex As Exception
         RaiseEvent OnLog("ks001.TA51DeleteRefnr", "IztErrLog", Now().ToString & "  --  Fehler bei Rücksetzen der RefNr von TA51_FAB1 Nr>" & APersNr.ToString & " Tag: " & lDate & "  " & Sqlx & " MSG:" & ex.Message)
         x_ret = False
      End Try

      If SqlCmd IsNot Nothing Then SqlCmd.Dispose()

   End Sub
   ''' <summary>
   ''' Stores a list of quantity records under one shared ID and returns that ID, or 0 when
   ''' AClDetails is Nothing. Each item becomes one UA51_FABuchung row with LfdNr equal to its
   ''' 1-based position. Every field whose name does not start with UA51 becomes a UA60_FABuchung
   ''' row under the same ID.
   ''' </summary>
   Public Shared Function UA51_SaveMengenList(ByRef AClDetails As Collection) As Long
      Dim lID As Long = 0
      Dim i As Integer
      Dim j As Integer
      Dim lMenge As Double
      Dim lMeIsFaktor As Double
      Dim lMeAusFaktor As Double
      Dim lClVars As CollectionVars
      Dim lVars As Vars

      If AClDetails Is Nothing Then
      Else
         ' One counter value covers the whole list, so all UA51 and UA60 rows written by this call
         ' share it. An empty collection still consumes a counter value and returns it without
         ' inserting anything.
         lID = S000_GetCounter("UA51_ID", G_Comp.Nr)

         For i = 1 To AClDetails.Count

            lClVars = DirectCast(AClDetails.Item(i), CollectionVars)

            Try
               ' Factors that are not numeric, including empty ones, are written as 0 rather than
               ' failing the insert.
               If IsNumeric(lClVars.GetValue("UA51_MeIstFaktor")) Then
                  lMeIsFaktor = lClVars.GetValue("UA51_MeIstFaktor")
               Else
                  lMeIsFaktor = 0
               End If
               If IsNumeric(lClVars.GetValue("UA51_MeAusFaktor")) Then
                  lMeAusFaktor = lClVars.GetValue("UA51_MeAusFaktor")
               Else
                  lMeAusFaktor = 0
               End If
               UA51Insert(lID, i, lClVars.GetValue("UA51_MengeIstGut"), lClVars.GetValue("UA51_MengeIstAus"), lClVars.GetValue("UA51_ArtikelNr"), lClVars.GetValue("UA51_ArtikelBez"), lClVars.GetValue("UA51_AusGrund"), lMeIsFaktor, lMeAusFaktor)
               For j = 0 To lClVars.Countx - 1
                  lVars = lClVars.GetVars(j)
                  ' The prefix test upper-cases only the field name, so a field such as "ua51_x"
                  ' is also treated as a UA51 field and skipped.
                  If Not Mid(lVars.FieldName.ToUpper, 1, 4) = "UA51" Then ' nur UA50
                     ' Value mapping: "12.5" is numeric and is stored as its CDbl value; "abc" is
                     ' non-numeric but not empty and is stored as -1; "" is stored as 0.
                     If IsNumeric(lVars.Value) Then
                        lMenge = CDbl(lVars.Value)
                     Else
                        If lVars.Value.length > 0 Then
                           lMenge = -1
                        Else
                           lMenge = 0
                        End If
                     End If
                     UA60Insert(lID, lVars.FieldName, lMenge)
                  End If
               Next
            Catch ex As Exception
               RaiseEvent OnLog("ks001.UA51_SaveMengenList", "ErrLog", Now().ToString & "  --  Fehler bei Schreiben UA51 ID>" & lID.ToString & ex.Message)
            End Try

            lClVars.Clear()
            lClVars = Nothing
         Next
         ' AClDetails is ByRef, so after a successful pass the caller's variable is Nothing and
         ' every item in it has been cleared. Callers must not reuse the list.
         AClDetails.Clear()
         AClDetails = Nothing
         UA51_SaveMengenList = lID
      End If

   End Function
   ''' <summary>
   ''' Writes one UA51_FABuchung row through SQLDirect and returns False when SQLDirect returns a
   ''' non-empty message. On failure the SQL text is also stored in GCLV_Msg under "_Msg1" and
   ''' OnErrorMsg is raised.
   ''' </summary>
   Private Shared Function UA51Insert(ByVal AID As Long, ByVal ALfdNr As Integer, ByVal AMengeIst As Double, ByVal AMengeAus As Double, ByVal AArtikel As String, ByVal AArtikelBez As String, ByVal AAusGrund As String, ByVal AMeIstFaktor As Double, ByVal AMeAusFaktor As Double) As Object
      Dim x_ret As Boolean = True
      Dim Sqlx As String
      Dim x_Msg As String
      Dim hostName As String = SysVar.G_HostName
      Dim x_datum As String

      x_datum = GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

      Sqlx = ""
      Sqlx = "INSERT INTO UA51_FABuchung ("
      Sqlx &= "UA51_FirmaNR "
      Sqlx &= ",UA51_ID "
      Sqlx &= ",UA51_LfdNR"
      Sqlx &= ",UA51_MengeIstGut "
      Sqlx &= ",UA51_MengeIstAus "
      Sqlx &= ",UA51_ArtikelNr "
      Sqlx &= ",UA51_ArtikelBez "
      Sqlx &= ",UA51_AusGrund "
      Sqlx &= ",UA51_MeIstFaktor "
      Sqlx &= ",UA51_MeAusFaktor "
      Sqlx &= ",UA51_Anlage "
      Sqlx &= ",UA51_Aenderung "
      Sqlx &= ",UA51_User "
      Sqlx &= ") VALUES ('"
      Sqlx &= G_Comp.Nr & "'"
      Sqlx &= "," & AID.ToString & " "
      Sqlx &= "," & ALfdNr.ToString & " "
      ' Replace turns the Double into text using the current culture, then swaps a decimal comma
      ' for a point so the SQL literal parses. For example 12,5 becomes 12.5.
      Sqlx &= "," & Replace(AMengeIst, ",", ".").ToString
      Sqlx &= "," & Replace(AMengeAus, ",", ".").ToString
      Sqlx &= ",'" & SqlTextValue(AArtikel) & "' "
      Sqlx &= ",'" & SqlTextValue(AArtikelBez) & "' "
      Sqlx &= ",'" & SqlTextValue(AAusGrund) & "' "
      Sqlx &= "," & Replace(AMeIstFaktor, ",", ".").ToString
      Sqlx &= "," & Replace(AMeAusFaktor, ",", ".").ToString
      ' Creation and change timestamps get the same value at insert time.
      Sqlx &= ",'" & x_datum & "'"
      Sqlx &= ",'" & x_datum & "'"
      Sqlx &= ",'" & SysVar.Gs_User & "'"
      Sqlx &= ")"

      x_Msg = SQLDirect(Sqlx, "ks001.UA51Insert", Nothing, "", False)
      If x_Msg.Length > 0 Then
         x_ret = False
         GCLV_Msg.Put(Sqlx, "_Msg1")
         RaiseEvent OnErrorMsg("ks001.UA51Insert", Nothing, "ks001.UA51Insert", "MSG00xx", Sqlx, x_Msg, Nothing)
      End If

      Return x_ret

   End Function
   ''' <summary>
   ''' Writes one UA60_FABuchung row linking the shared ID to a field name (AEFG) and its numeric
   ''' value. Success and failure are handled the same way as in UA51Insert.
   ''' </summary>
   Private Shared Function UA60Insert(ByVal AID As Long, ByVal AEFG As String, ByVal AValue As Double) As Boolean
      Dim x_ret As Boolean = True
      Dim Sqlx As String
      Dim x_msg As String
      Dim hostName As String = SysVar.G_HostName
      Dim x_datum As String

      x_datum = GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

      Sqlx = ""
      Sqlx = "INSERT INTO UA60_FABuchung ("
      Sqlx &= "UA60_FirmaNR "
      Sqlx &= ",UA60_ID "
      Sqlx &= ",UA60_EFG"
      Sqlx &= ",UA60_Wert "
      Sqlx &= ",UA60_Anlage "
      Sqlx &= ",UA60_Aenderung "
      Sqlx &= ",UA60_User "
      Sqlx &= ") VALUES ('"
      Sqlx &= G_Comp.Nr & "'"
      Sqlx &= "," & AID.ToString & " "
      Sqlx &= ",'" & SqlTextValue(AEFG) & "'"
      Sqlx &= "," & Replace(AValue, ",", ".").ToString
      Sqlx &= ",'" & x_datum & "'"
      Sqlx &= ",'" & x_datum & "'"
      Sqlx &= ",'" & SysVar.Gs_User & "'"
      Sqlx &= ")"

      x_msg = SQLDirect(Sqlx, "ks001.UA60Insert", Nothing, "", False)
      If x_msg.Length > 0 Then
         x_ret = False
         GCLV_Msg.Put(Sqlx, "_Msg1")
         RaiseEvent OnErrorMsg("ks001.UA60Insert", Nothing, "ks001.UA60Insert", "MSG00xx", Sqlx, x_msg, Nothing)
      End If

      Return x_ret

   End Function
   ''' <summary>
   ''' Inserts one TA52_ZeitSum summary row for a person and date. TA52_Datum is formatted with
   ''' GetDate format 3, and the creation and change columns use format 5. The exception and
   ''' Axmld_S903 are passed to OnErrorMsg, and the method returns False instead of throwing.
   ''' </summary>
   Public Shared Function TA52Insert(ByVal ADate As System.DateTime, ByVal APersNr As Long, ByVal ASollTE As Double, ByVal ASollTR As Double, ByVal ASollZus As Double, ByVal ASollAbs As Double, ByVal ATAkk As Double, ByVal ATZL As Double, ByVal ATGK As Double, ByVal ATEA As Double, ByVal AZeitSumme As Double, ByVal AZeitGrad As Double, ByRef Axmld_S903 As XmlDocument) As Boolean
      Dim x_ret As Boolean = True
      Dim Sqlx As String
      Dim SqlCmd As IDbCommand = Nothing
      Dim x_date As String
      Dim x_dateTime As String

      x_date = GetDate(3, ADate, SysVar.G_SepDate, SysVar.G_SepTime, False)
      x_dateTime = GetDate(5, ADate, SysVar.G_SepDate, SysVar.G_SepTime, False)

      Sqlx = ""
      Sqlx = "INSERT INTO TA52_ZeitSum ("
      Sqlx &= "TA52_FirmaNR, "
      Sqlx &= "TA52_Datum, "
      Sqlx &= "TA52_PersNr, "
      Sqlx &= "TA52_Soll_TE, "
      Sqlx &= "TA52_Soll_TR, "
      Sqlx &= "TA52_Soll_Zus, "
      Sqlx &= "TA52_Soll_Abs, "
      ' The column list orders the actual values as Akk, EA, GK, ZL, while the parameters come as
      ' ATAkk, ATZL, ATGK, ATEA. The VALUES list follows the columns, so each value lands under
      ' its own name.
      Sqlx &= "TA52_Ist_Akk, "
      Sqlx &= "TA52_Ist_EA, "
      Sqlx &= "TA52_Ist_GK, "
      Sqlx &= "TA52_Ist_ZL, "
      Sqlx &= "TA52_ZeitGrad, "
      Sqlx &= "TA52_Zeitsumme,"
      Sqlx &= "TA52_Bem, "
      Sqlx &= "TA52_herkunft, "
      Sqlx &= "TA52_Anlage, "
      Sqlx &= "TA52_Aenderung, "
      Sqlx &= "TA52_User "
      Sqlx &= ") VALUES ('"
      Sqlx &= G_Comp.Nr & "', "
      Sqlx &= "'" & x_date & "', "
      Sqlx &= APersNr.ToString & ", "
      Sqlx &= Replace(ASollTE, ",", ".").ToString & ", "
      Sqlx &= Replace(ASollTR, ",", ".").ToString & ", "
      Sqlx &= Replace(ASollZus, ",", ".").ToString & ", "
      Sqlx &= Replace(ASollAbs, ",", ".").ToString & ", "
      Sqlx &= Replace(ATAkk, ",", ".").ToString & ", "
      Sqlx &= Replace(ATEA, ",", ".").ToString & ", "
      Sqlx &= Replace(ATGK, ",", ".").ToString & ", "
      Sqlx &= Replace(ATZL, ",", ".").ToString & ", "
      Sqlx &= Replace(AZeitGrad, ",", ".").ToString & ", "
      Sqlx &= Replace(AZeitSumme, ",", ".").ToString & ", "
      ' TA52_Bem and TA52_herkunft are always written as empty strings.
      Sqlx &= "'" & "', "
      Sqlx &= "'" & "', "
      Sqlx &= "'" & x_dateTime & "', "
      Sqlx &= "'" & x_dateTime & "', "
      Sqlx &= "'" & SysVar.Gs_User & "'"
      Sqlx &= ")"

      Try
         SqlCmd = SysVar.DBCon.CreateCommand
         SqlCmd.CommandText = Sqlx
         SqlCmd.ExecuteNonQuery()
      Catch ex As Exception
         x_ret = False
         GCLV_Msg.Put(Sqlx, "_Msg1")
         RaiseEvent OnErrorMsg("ks001.TA52Insert", ex, "ks001.TA52Insert", "MSG00xx", Sqlx, "", Axmld_S903)
      End Try

      If SqlCmd IsNot Nothing Then SqlCmd.Dispose()

      Return x_ret

   End Function
   ''' <summary>
   ''' Removes the summary row of one person for one date. Because TA52Insert inserts without
   ''' checking for an existing row, this is the step that clears an old summary.
   ''' </summary>
   Public Shared Sub TA52Delete(ByVal ADate As System.DateTime, ByVal APersNr As Long)
      Dim x_ret As Boolean = True
      Dim Sqlx As String
      Dim SqlCmd As IDbCommand = Nothing

      Dim lDate As String = ""

      lDate = GetDate(3, ADate, SysVar.G_SepDate, SysVar.G_SepTime, True)

      Sqlx = "Delete from TA52_ZeitSum where "
      Sqlx = Sqlx & " TA52_FirmaNr = '" & G_Comp.Nr & "' "
      Sqlx = Sqlx & " and TA52_Datum = '" & lDate & "'"
      Sqlx = Sqlx & " and TA52_PersNr = " & APersNr.ToString

      Try
         SqlCmd = SysVar.DBCon.CreateCommand
         SqlCmd.CommandText = Sqlx
         SqlCmd.ExecuteNonQuery()
      Catch ex As Exception
         RaiseEvent OnLog("ks001.TA52Delete", "IztErrLog", Now().ToString & "  --  Fehler bei Löschen von TA52ZeitSum  Nr>" & APersNr.ToString & " Tag: " & lDate & "  " & Sqlx & " MSG:" & ex.Message)
         x_ret = False
      End Try

      If SqlCmd IsNot Nothing Then SqlCmd.Dispose()

   End Sub
   ''' <summary>
   ''' Returns the next collective feedback number: a prefix built from "SR" plus GetDate format 19
   ''' of now, followed by a six-place sequence formatted through StrNumFmt. If ARuecknr is given,
   ''' no database read happens, and the next number is derived from it.
   ''' </summary>
   Public Shared Function TA51GetRueckNrSammel(ByRef ASqlCmd As IDbCommand, Optional ByVal ARuecknr As String = "") As String
      Dim Sqlx As String
      Dim lDA As Object = Nothing
      Dim DsRef As DataSet = Nothing
      Dim DtTmp As DataTable = Nothing
      Dim RowTmp As DataRow = Nothing

      Dim x_prefix As String

      Dim x_nr As String

      Dim x_value As Long

      TA51GetRueckNrSammel = ""
      Sqlx = ""

      x_prefix = "SR" & GetDate(19, Now(), SysVar.G_SepDate, SysVar.G_SepTime, False)
      If ARuecknr.Length > 0 Then
         ' The prefix is copied from ARuecknr, not rebuilt from today's date, so a number from an
         ' earlier period continues its own sequence. A non-numeric sequence part makes CInt throw
         ' to the caller.
         x_prefix = Mid(ARuecknr, 1, x_prefix.Length)
         ' Example: if the six characters after the prefix are "000041", CInt yields 41 and the
         ' result carries 42.
         x_value = CInt(Mid(ARuecknr, x_prefix.Length + 1, 6))
         x_value += 1
         TA51GetRueckNrSammel = x_prefix & StrNumFmt(x_value.ToString, "&&&&&&")
         Return TA51GetRueckNrSammel
      Else
         Sqlx = "Select Top 1 * from dbo.TA51_FAB1 where "
         Sqlx &= "TA51_FirmaNr = '" & G_Comp.Nr & "' "
         ' The like filter uses the current prefix, and the descending sort is a text sort. It
         ' finds the highest sequence only because the number part has a fixed width of six
         ' places.
         Sqlx &= " and TA51_RueckNr like '" & x_prefix & "%' "
         Sqlx &= " order by TA51_RueckNr desc "

         If GetSqlRef("TA51_FAB1", Sqlx, DsRef, lDA, ASqlCmd) Then
            If Not DsRef Is Nothing Then
               DtTmp = DsRef.Tables("TA51_FAB1")
               If Not DtTmp Is Nothing Then
                  If DtTmp.Rows.Count > 0 Then
                     RowTmp = DtTmp.Rows(0)
                     x_nr = RowTmp.Item("TA51_RueckNr")
                     x_value = CInt(Mid(x_nr, x_prefix.Length + 1, 6))
                     x_value += 1
                     TA51GetRueckNrSammel = x_prefix & StrNumFmt(x_value.ToString, "&&&&&&")
                  End If
               End If
            End If
         End If

         ' No booking with today's prefix, or a failed read, starts the sequence at 1.
         If TA51GetRueckNrSammel.Length = 0 Then
            TA51GetRueckNrSammel = x_prefix & StrNumFmt("1", "&&&&&&")
         End If

         Return TA51GetRueckNrSammel
      End If
   End Function
   ''' <summary>
   ''' Looks up one booking by person, document number and exact start timestamp, and returns the
   ''' first matching row or Nothing. ASqlCmd and ADA are passed ByRef to GetDataSql so the caller
   ''' can share them across calls.
   ''' </summary>
   Public Shared Function TA51Get(ByVal ADatumTs As Date, ByVal APersNr As Long, ByVal ABelegNr As String, Optional ByRef ASqlCmd As IDbCommand = Nothing, Optional ByRef ADA As Object = Nothing) As DataRow
      Dim DtTmp As DataTable = Nothing
      Dim DsTmp As DataSet = Nothing
      Dim Sqlx As String = ""

      Dim x_datetime As String

      ' Whole seconds, as every writer stores TA51_AnfangTS (format 3).
      x_datetime = GetDate(3, ADatumTs, SysVar.G_SepDate, SysVar.G_SepTime, True)

      Sqlx = "Select Top 1 * from dbo.TA51_FAB1 where "
      Sqlx = Sqlx & "TA51_FirmaNr = '" & G_Comp.Nr & "' "
      Sqlx = Sqlx & " and TA51_AnfangTS =  '" & x_datetime & "' "
      Sqlx = Sqlx & " and TA51_PersNr = " & APersNr.ToString
      Sqlx = Sqlx & " and TA51_BelegNr = '" & SqlTextValue(ABelegNr) & "'"

      DsTmp = GetDataSql("TA51_FAB1", Sqlx, ADA, ASqlCmd, "", Nothing)
      If Not DsTmp Is Nothing Then
         DtTmp = DsTmp.Tables("TA51_FAB1")
         If Not DtTmp Is Nothing Then
            If DtTmp.Rows.Count > 0 Then
               Return DtTmp.Rows(0)
            End If
         End If
      End If

      Return Nothing
   End Function
   ''' <summary>
   ''' Returns the person's most recent booking that started strictly before ADatumTs, across all
   ''' document numbers, or Nothing if there is none. A booking starting exactly at ADatumTs is
   ''' excluded by the strict less-than comparison.
   ''' </summary>
   Public Shared Function TA51GetLastBuch(ByVal ADatumTs As Date, ByVal APersNr As Long, Optional ByRef ASqlCmd As IDbCommand = Nothing, Optional ByRef ADA As Object = Nothing) As DataRow
      Dim DtTmp As DataTable = Nothing
      Dim DsTmp As DataSet = Nothing
      Dim Sqlx As String = ""

      Dim x_datetime As String

      x_datetime = GetDate(3, ADatumTs, SysVar.G_SepDate, SysVar.G_SepTime, True)

      Sqlx = "Select Top 1 * from dbo.TA51_FAB1 where "
      Sqlx = Sqlx & "TA51_FirmaNr = '" & G_Comp.Nr & "' "
      Sqlx = Sqlx & " and TA51_AnfangTS <  '" & x_datetime & "' "
      Sqlx = Sqlx & " and TA51_PersNr = " & APersNr.ToString
      Sqlx &= " order by TA51_AnfangTS desc"

      DsTmp = GetDataSql("TA51_FAB1", Sqlx, ADA, ASqlCmd, "", Nothing)
      If Not DsTmp Is Nothing Then
         DtTmp = DsTmp.Tables("TA51_FAB1")
         If Not DtTmp Is Nothing Then
            If DtTmp.Rows.Count > 0 Then
               Return DtTmp.Rows(0)
            End If
         End If
      End If

      Return Nothing
   End Function
   ''' <summary>
   ''' Fetches a booking by its TA51_ID within the current company, or Nothing if no row matches.
   ''' The data adapter stays local here, unlike in TA51Get and TA51GetLastBuch.
   ''' </summary>
   Public Shared Function TA51GetByIdx(ByVal AID As Long, Optional ByRef ASqlCmd As IDbCommand = Nothing) As DataRow
      Dim lDA As Object = Nothing
      Dim DtTmp As DataTable = Nothing
      Dim DsTmp As DataSet = Nothing
      Dim Sqlx As String = ""

      Sqlx = "Select Top 1 * from dbo.TA51_FAB1 where "
      Sqlx = Sqlx & "TA51_FirmaNr = '" & G_Comp.Nr & "' "
      Sqlx = Sqlx & " and TA51_ID = " & AID.ToString

      DsTmp = GetDataSql("TA51_FAB1", Sqlx, lDA, ASqlCmd, "", Nothing)
      If Not DsTmp Is Nothing Then
         DtTmp = DsTmp.Tables("TA51_FAB1")
         If Not DtTmp Is Nothing Then
            If DtTmp.Rows.Count > 0 Then
               Return DtTmp.Rows(0)
            End If
         End If
      End If

      Return Nothing
   End Function

   ''' <summary>
   ''' Doubles each single quote so text can sit inside a quoted SQL literal; for example it's
   ''' becomes it''s. Nothing is returned as an empty string, so callers never concatenate Nothing
   ''' into the statement.
   ''' </summary>
   Private Shared Function SqlTextValue(ByVal AValue As String) As String
      If AValue Is Nothing Then
         Return ""
      End If
      Return AValue.Replace("'", "''")
   End Function


End Class
