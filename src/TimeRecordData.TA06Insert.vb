Imports SBSXMLTOOLS
Imports System.Data.SqlClient
Imports System.Math
Imports GalroRio.DaltetecHelper

Partial Public Class TimeRecordData


    ''' <summary>
    ''' TA06Insert writes one record into TA06_FAD1 from the values in AClv, then goes on to
    ''' TA06Insert2 and TA06Insert3 for TA06_FAD2 and TA06_FAD3 on the same command. It returns True
    ''' only if all three inserts went through. Nothing is rolled back here, so a failure in one
    ''' table leaves in place the rows already written to the others.
    ''' </summary>
    Public Shared Function TA06Insert(ByRef AClv As CollectionVars, ByRef ASqlCmd As IDbCommand, ByRef Axmld_S903 As System.Xml.XmlDocument) As Boolean
        Dim lSqlStr As String
        Dim lDateTimeS As String
        ' lSqlOK starts True and is only ever turned False, either by a failed FAD1 statement or
        ' by a follow-up insert that reports False.
        Dim lSqlOK As Boolean = True
        Dim FLg_NewCom As Boolean = False

        ' The timestamp is built once and written as a quoted literal into both TA06_Anlage and
        ' TA06_Aenderung, so a new FAD1 row has equal creation and change times. TA06Insert2 and
        ' TA06Insert3 build their own, which can differ if the clock moves on between the calls.
        lDateTimeS = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)
        ''---------------------------------------------------------------------
        '' Fügen Kopfdaten ein
        ''---------------------------------------------------------------------
        lSqlStr = ""
        ' Columns are listed first and the VALUES list is appended below in the same order. The
        ' two are paired only by position, so adding, removing or moving a column needs the same
        ' change in the value list, or values land in the wrong columns or the counts no longer
        ' match.
        lSqlStr = "INSERT INTO TA06_FAD1 ("
        lSqlStr = lSqlStr & "TA06_FirmaNr"
        lSqlStr = lSqlStr & ",TA06_FA_NR"
        lSqlStr = lSqlStr & ",TA06_FA_AgNr"
        lSqlStr = lSqlStr & ",TA06_FA_Sort"
        lSqlStr = lSqlStr & ",TA06_BelegNr"
        lSqlStr = lSqlStr & ",TA06_FA_Art"
        lSqlStr = lSqlStr & ",TA06_AgBez"
        lSqlStr = lSqlStr & ",TA06_Kommentar"
        lSqlStr = lSqlStr & ",TA06_ErpNR"
        lSqlStr = lSqlStr & ",TA06_Platz_Soll"
        lSqlStr = lSqlStr & ",TA06_Platz_Ist"
        lSqlStr = lSqlStr & ",TA06_StartTerm_Plan"
        lSqlStr = lSqlStr & ",TA06_EndTerm_Plan"
        lSqlStr = lSqlStr & ",TA06_GruppeNr"
        lSqlStr = lSqlStr & ",TA06_ArtikelNR"
        lSqlStr = lSqlStr & ",TA06_VAR1"
        lSqlStr = lSqlStr & ",TA06_VAR1BEZ"
        lSqlStr = lSqlStr & ",TA06_RueckArt"
        lSqlStr = lSqlStr & ",TA06_MeEinheit"
        lSqlStr = lSqlStr & ",TA06_MeFaktor"
        lSqlStr = lSqlStr & ",TA06_Soll_Me"
        lSqlStr = lSqlStr & ",TA06_Soll_ME_MinPro"
        lSqlStr = lSqlStr & ",TA06_Soll_ME_Plus"
        lSqlStr = lSqlStr & ",TA06_Ist_Me"
        lSqlStr = lSqlStr & ",TA06_Ist_Me_Gut"
        lSqlStr = lSqlStr & ",TA06_Ist_Me_Aus"
        lSqlStr = lSqlStr & ",TA06_Ist_PersNr"
        lSqlStr = lSqlStr & ",TA06_ZusArt"
        lSqlStr = lSqlStr & ",TA06_TE"
        lSqlStr = lSqlStr & ",TA06_TE1"
        lSqlStr = lSqlStr & ",TA06_TR"
        lSqlStr = lSqlStr & ",TA06_TR1"
        lSqlStr = lSqlStr & ",TA06_TrGrWechsel"
        lSqlStr = lSqlStr & ",TA06_TRGrNR"
        lSqlStr = lSqlStr & ",TA06_ZyklZeit"
        lSqlStr = lSqlStr & ",TA06_QsKN"
        lSqlStr = lSqlStr & ",TA06_WerkzeugNr"
        lSqlStr = lSqlStr & ",TA06_Mat01"
        lSqlStr = lSqlStr & ",TA06_Mat02"
        lSqlStr = lSqlStr & ",TA06_MatBuch"
        lSqlStr = lSqlStr & ",TA06_NC_Prog"
        lSqlStr = lSqlStr & ",TA06_NC_Status"
        lSqlStr = lSqlStr & ",TA06_Freigabe"
        lSqlStr = lSqlStr & ",TA06_Gen_Stat"
        lSqlStr = lSqlStr & ",TA06_Auf_Stat"
        lSqlStr = lSqlStr & ",TA06_Sys_Stat"
        lSqlStr = lSqlStr & ",TA06_Status"
        lSqlStr = lSqlStr & ",TA06_TE_Soll"
        lSqlStr = lSqlStr & ",TA06_StartPersnr"
        lSqlStr = lSqlStr & ",TA06_EndPersnr"
        lSqlStr = lSqlStr & ",TA06_LagerPlatz"
        lSqlStr = lSqlStr & ",TA06_WagenNr"
        lSqlStr = lSqlStr & ",TA06_Istzeit"
        lSqlStr = lSqlStr & ",TA06_PrKn1"
        lSqlStr = lSqlStr & ",TA06_PrKn2"
        lSqlStr = lSqlStr & ",TA06_TVLT"
        lSqlStr = lSqlStr & ",TA06_TVLTGrp"
        lSqlStr = lSqlStr & ",TA06_Herkunft"
        lSqlStr = lSqlStr & ",TA06_TE2"
        lSqlStr = lSqlStr & ",TA06_TE2ZB"
        lSqlStr = lSqlStr & ",TA06_TE2_Soll"
        lSqlStr = lSqlStr & ",TA06_Anlage"
        lSqlStr = lSqlStr & ",TA06_Aenderung "
        lSqlStr = lSqlStr & ",TA06_User"
        ' The values go in as parameters, so the command is made first. A reused command's
        ' parameters are cleared, and a value that is no number fails inside the Try.
        Try
            ' ASqlCmd is ByRef, so a command made here goes back to the caller and is also the one
            ' handed on to TA06Insert2 and TA06Insert3. Those then find it set and reuse it
            ' instead of creating their own.
            If ASqlCmd Is Nothing Then
                ASqlCmd = SysVar.DBCon.CreateCommand
                FLg_NewCom = True
            End If
            ASqlCmd.Parameters.Clear()

            lSqlStr = lSqlStr & ") VALUES ("
            ' The company number comes from SystemConfig rather than AClv, so the row is stamped
            ' with the running company whatever the collection holds.
            lSqlStr = lSqlStr & SqlPar(ASqlCmd, SystemConfig.G_Comp.Nr) & " "
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_FA_NR")) & " "
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_FA_AGNR"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_FA_SORT"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_BELEGNR"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_FA_ART"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_AGBEZ"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_KOMMENTAR"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_ERPNR"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_PLATZ_SOLL"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_PLATZ_IST"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_STARTTERM_PLAN"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_ENDTERM_PLAN"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_GRUPPENR"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_ARTIKELNR"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_VAR1"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_VAR1BEZ"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_RUECKART"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_MEEINHEIT"))
            ' From here on, quantity, time and person-number fields are passed through SqlNum
            ' before SqlPar. Code, text and date fields such as the unit or the plan terms go to
            ' SqlPar as read from AClv.
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_MEFAKTOR")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_SOLL_ME")))
            ' The keys differ from the column names here: TA06_ME_MINPRO and TA06_ME_PLUS feed
            ' TA06_Soll_ME_MinPro and TA06_Soll_ME_Plus, so renaming either side must keep that
            ' mapping.
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_ME_MINPRO")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_ME_PLUS")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_IST_ME")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_IST_ME_GUT")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_IST_ME_AUS")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_IST_PERSNR")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_ZUSART"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TE")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TE1")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TR")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TR1")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_TRGRWECHSEL"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_TRGRNR"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_ZYKLZEIT")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_QSKN"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_WERKZEUGNR"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_MAT01"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_MAT02"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_MATBUCH"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_NC_PROG"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_NC_STATUS"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_FREIGABE")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_GEN_STAT"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_AUF_STAT"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_SYS_STAT"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_STATUS"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TE_SOLL")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_STARTPERSNR")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_ENDPERSNR")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_LAGERPLATZ"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_WAGENNR"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_ISTZEIT")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_PRKN1")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_PRKN2")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_TVLT"))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, AClv.GetValue("TA06_TVLTGrp"))
            ' TA06_Herkunft gets the fixed literal 'AU' in the SQL text, not a parameter, and
            ' TA06Insert2 writes the same literal into FAD2.
            lSqlStr = lSqlStr & ",'AU'"
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TE2")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TE2ZB")))
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TE2_Soll")))
            ' The timestamp is spliced into the text between quotes rather than passed as a
            ' parameter, so the format GetDate produces must be one the database accepts for these
            ' columns.
            lSqlStr = lSqlStr & ",'" & lDateTimeS & "'"
            '' Fügen User hinzu

            lSqlStr = lSqlStr & ",'" & lDateTimeS & "'"
            ' The user column is the last one listed, so this value closes the list and must stay
            ' last.
            lSqlStr = lSqlStr & "," & SqlPar(ASqlCmd, SysVar.Gs_User)

            lSqlStr = lSqlStr & ")"

            ' The text is assigned only after every SqlPar call has run, so the placeholders in it
            ' and the parameters on the command were produced together in one pass.
            ASqlCmd.CommandText = lSqlStr
            ASqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Any failure, whether an invalid value or a database error, marks the result False.
            ' The statement text is logged with the message so the failing row can be seen.
            lSqlOK = False
            If TypeOf (ex) Is SqlException Then
                Dim SqlEx As SqlException = CType(ex, SqlException)
                Select Case SqlEx.Number
                    ' 2627 is SQL Server's unique key violation, meaning a row with this key is
                    ' already in FAD1. It still makes the result False but is not logged, so
                    ' repeating an insert of the same record stays quiet.
                    Case 2627
                    Case Else
                        RaiseEvent OnLog("ks006.TA06Insert", "ErrLog", ex.Message & vbCr & lSqlStr)
                End Select
            Else
                RaiseEvent OnLog("ks006.TA06Insert", "ErrLog", ex.Message & vbCr & lSqlStr)
            End If
        End Try

        ' The follow-up inserts run even when the FAD1 insert failed, including on a duplicate
        ' key, so FAD2 and FAD3 are attempted on every call.
        Try
            ' A failed FAD2 or FAD3 insert makes the whole insert fail.
            If Not TA06Insert2(AClv, ASqlCmd, Axmld_S903) Then lSqlOK = False
            If Not TA06Insert3(AClv, ASqlCmd, Axmld_S903) Then lSqlOK = False
        Catch ex As Exception
        End Try
        ' The empty Catch above swallows any exception that escapes either follow-up call. If one
        ' comes from TA06Insert2, TA06Insert3 is skipped and the result keeps the value it had at
        ' that point.
        Return lSqlOK

    End Function

End Class
