Partial Public Class TimeRecordData

#Region "Events "
#End Region

#Region "Methods"

    ''' <summary>
    ''' TA06Insert2 writes the FAD2 part of the record into TA06_FAD2 from AClv: order keys, target
    ''' and actual quantities and times, and status fields. It returns True on success and False on
    ''' any failure, and it logs every failure except a duplicate key.
    ''' </summary>
    Public Shared Function TA06Insert2(ByRef AClv As CollectionVars, ByRef ASqlCmd As Data.IDbCommand, ByRef Axmld_S903 As Xml.XmlDocument) As Boolean
        Dim ls_SQL As String
        Dim ErrorCheck As Boolean = True
        Dim ls_Tim As String
        Dim bCmdCreated As Boolean = False

        ' ls_Tim is built once, so TA06_Anlage and TA06_Aenderung of the new row get the same
        ' value.
        ls_Tim = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)

        ls_SQL = ""
        ' The column list here and the VALUES list below are matched by position only, so any
        ' column change needs the same change, in the same place, among the values.
        ls_SQL = "INSERT INTO TA06_FAD2 ("
        ls_SQL = ls_SQL & "TA06_FirmaNr"
        ls_SQL = ls_SQL & ",TA06_BelegNr"

        ls_SQL = ls_SQL & ",TA06_FA_NR"
        ls_SQL = ls_SQL & ",TA06_FA_AgNr"
        ls_SQL = ls_SQL & ",TA06_FA_Sort"
        ls_SQL = ls_SQL & ",TA06_FA_Art"
        ls_SQL = ls_SQL & ",TA06_RueckArt"

        ls_SQL = ls_SQL & ",TA06_AgBez"
        ls_SQL = ls_SQL & ",TA06_Platz_Soll"

        ls_SQL = ls_SQL & ",TA06_ErpNR"
        ls_SQL = ls_SQL & ",TA06_QsKN"
        ls_SQL = ls_SQL & ",TA06_Soll_Me"
        ls_SQL = ls_SQL & ",TA06_MeFaktor"

        ls_SQL = ls_SQL & ",TA06_Platz_Ist"
        ls_SQL = ls_SQL & ",TA06_Ist_Me"
        ls_SQL = ls_SQL & ",TA06_Ist_Me_Gut"
        ls_SQL = ls_SQL & ",TA06_Ist_Me_Aus"

        ls_SQL = ls_SQL & ",TA06_TE_Soll"
        ls_SQL = ls_SQL & ",TA06_TE"
        ' TA06_TEZB and TA06_TRZB appear only in FAD2 of the three tables. Their values are read
        ' from AClv keys of the same names.
        ls_SQL = ls_SQL & ",TA06_TEZB"
        ls_SQL = ls_SQL & ",TA06_TE1"
        ls_SQL = ls_SQL & ",TA06_TR"
        ls_SQL = ls_SQL & ",TA06_TRZB"
        ls_SQL = ls_SQL & ",TA06_TR1"

        'Systemfelder
        ls_SQL = ls_SQL & ",TA06_Herkunft"
        ' TA06_Inaktiv gets a fixed literal 0 below rather than a value from AClv.
        ls_SQL = ls_SQL & ",TA06_Inaktiv"
        ls_SQL = ls_SQL & ",TA06_Gen_Stat"
        ls_SQL = ls_SQL & ",TA06_Status"
        ls_SQL = ls_SQL & ",TA06_Freigabe"
        ls_SQL = ls_SQL & ",TA06_Auf_Stat"
        ls_SQL = ls_SQL & ",TA06_Sys_Stat"
        ls_SQL = ls_SQL & ",TA06_Anlage"
        ls_SQL = ls_SQL & ",TA06_Aenderung "
        ls_SQL = ls_SQL & ",TA06_User"

        ' The values go in as parameters, so the command is made first. A reused command's
        ' parameters are cleared, and a value that is no number fails inside the Try.
        Try
            ' When TA06Insert calls this method, it passes the command it already holds, so this
            ' branch runs only when TA06Insert2 is called with Nothing. The new command then goes
            ' back to the caller through the ByRef argument.
            If ASqlCmd Is Nothing Then
                ASqlCmd = SysVar.DBCon.CreateCommand
                bCmdCreated = True
            End If
            ' A command handed on from TA06Insert still carries the FAD1 parameters. Clearing them
            ' first makes the placeholders produced below the only parameters on the command.
            ASqlCmd.Parameters.Clear()

            ls_SQL = ls_SQL & ") VALUES ("
            ' As for FAD1, the company number comes from SystemConfig, not AClv.
            ls_SQL = ls_SQL & SqlPar(ASqlCmd, SystemConfig.G_Comp.Nr) & " "
            ' TA06_BELEGNR is read from the same key here, in TA06Insert and in TA06Insert3, so
            ' the three rows written for one AClv carry the same company and BelegNr values.
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_BELEGNR"))

            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_FA_NR"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_FA_AGNR"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_FA_SORT"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_FA_ART"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_RUECKART"))

            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_AGBEZ"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_PLATZ_SOLL"))

            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_ERPNR"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_QSKN"))
            ' Quantity and time fields go through SqlNum, while the text, code and place fields go
            ' to SqlPar as read.
            ls_SQL = ls_SQL & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_SOLL_ME")))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_MEFAKTOR")))

            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_PLATZ_IST"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_IST_ME")))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_IST_ME_GUT")))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_IST_ME_AUS")))

            ls_SQL = ls_SQL & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TE_SOLL")))
            ls_SQL = ls_SQL & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TE")))
            ls_SQL = ls_SQL & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TEZB")))
            ls_SQL = ls_SQL & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TE1")))
            ls_SQL = ls_SQL & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TR")))
            ls_SQL = ls_SQL & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TRZB")))
            ls_SQL = ls_SQL & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TR1")))


            'Systemfelder
            ls_SQL = ls_SQL & ",'AU'"
            ' The literal 'AU' and this 0 fill TA06_Herkunft and TA06_Inaktiv, the first two
            ' system columns, directly in the SQL text. Their position must stay matched with the
            ' column list.
            ls_SQL = ls_SQL & ",0"

            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_GEN_STAT"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_STATUS"))
            ' TA06_FREIGABE passes through SqlNum here, as it does in TA06Insert, while the other
            ' status fields are passed unconverted.
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_FREIGABE")))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_AUF_STAT"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_SYS_STAT"))
            ls_SQL = ls_SQL & ",'" + ls_Tim + "'"   'Anlage
            ls_SQL = ls_SQL & ",'" + ls_Tim + "'"   'Aenderung
            ' The user name is passed as a parameter, unlike the two timestamps, and fills the
            ' last column, TA06_User.
            ls_SQL = ls_SQL & "," + SqlPar(ASqlCmd, SysVar.Gs_User)

            ls_SQL = ls_SQL & ")"

            ASqlCmd.CommandText = ls_SQL
            ' ExecuteNonQuery uses whatever connection and transaction the command already
            ' carries. This method does not open or close the connection itself.
            ASqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            'An Error occured !

            ErrorCheck = False

            If TypeOf ex Is SqlClient.SqlException Then
                Dim Sql_Ex As SqlClient.SqlException
                Sql_Ex = CType(ex, SqlClient.SqlException)
                Select Case Sql_Ex.Number
                    Case 2627    'Violation of Primary Key
                    Case Else
                        ' Every failure has already set ErrorCheck False, and here only errors
                        ' other than 2627 are logged, with the statement appended after a carriage
                        ' return. The source name "ks006.TA062Insert" tells these entries apart
                        ' from the FAD1 and FAD3 ones.
                        RaiseEvent OnLog("ks006.TA062Insert", "ErrLog", ex.Message & vbCr & ls_SQL)
                End Select
            Else
                RaiseEvent OnLog("ks006.TA062Insert", "ErrLog", ex.Message & vbCr & ls_SQL)
            End If
        End Try

        Return ErrorCheck

    End Function
    ''' <summary>
    ''' TA06Insert3 writes the FAD3 part of the record: ERP numbers, plan terms, person numbers,
    ''' article and variant, material, tooling and NC fields, and the comment. It follows the same
    ''' steps as TA06Insert2: list the columns, get a command, clear its parameters, append the
    ''' values, execute, and return False on any failure.
    ''' </summary>
    Public Shared Function TA06Insert3(ByRef AClv As CollectionVars, ByRef ASqlCmd As Data.IDbCommand, ByRef Axmld_S903 As Xml.XmlDocument) As Boolean
        Dim ls_SQL As String
        Dim ErrorCheck As Boolean = True
        Dim ls_Tim As String
        Dim bCmdCreated As Boolean = False
        ' One timestamp serves both TA06_Anlage and TA06_Aenderung, so they are equal on the new
        ' row.
        ls_Tim = DaltetecHelper.GetDate(3, Now, SysVar.G_SepDate, SysVar.G_SepTime, True)


        ls_SQL = ""
        ' Of the three tables, only FAD3 has TA06_ErpNr1, TA06_ErpNr2 and TA06_LohnGrp. Its other
        ' fields repeat values that TA06Insert writes to FAD1 from the same keys, so a change to
        ' one of those keys affects both tables.
        ls_SQL = "INSERT INTO TA06_FAD3 ("
        ls_SQL = ls_SQL & "TA06_FirmaNr"
        ls_SQL = ls_SQL & ",TA06_BelegNr"
        ls_SQL = ls_SQL & ",TA06_ErpNr1"
        ls_SQL = ls_SQL & ",TA06_ErpNr2"
        ls_SQL = ls_SQL & ",TA06_StartTerm_Plan"
        ls_SQL = ls_SQL & ",TA06_EndTerm_Plan"
        ls_SQL = ls_SQL & ",TA06_Ist_PersNr"
        ls_SQL = ls_SQL & ",TA06_Istzeit"
        ls_SQL = ls_SQL & ",TA06_StartPersnr"
        ls_SQL = ls_SQL & ",TA06_EndPersnr"
        ls_SQL = ls_SQL & ",TA06_GruppeNr"
        ls_SQL = ls_SQL & ",TA06_ArtikelNR"
        ls_SQL = ls_SQL & ",TA06_VAR1"
        ls_SQL = ls_SQL & ",TA06_VAR1BEZ"
        ls_SQL = ls_SQL & ",TA06_MeEinheit"
        ls_SQL = ls_SQL & ",TA06_TE2"
        ls_SQL = ls_SQL & ",TA06_TE2ZB"
        ls_SQL = ls_SQL & ",TA06_TE2_Soll"
        ls_SQL = ls_SQL & ",TA06_Soll_ME_MinPro"
        ls_SQL = ls_SQL & ",TA06_Soll_ME_Plus"
        ls_SQL = ls_SQL & ",TA06_TrGrWechsel"
        ls_SQL = ls_SQL & ",TA06_TRGrNR"
        ls_SQL = ls_SQL & ",TA06_TVLT"
        ls_SQL = ls_SQL & ",TA06_TVLTGrp"
        ls_SQL = ls_SQL & ",TA06_ZusArt"
        ls_SQL = ls_SQL & ",TA06_LohnGrp"
        ls_SQL = ls_SQL & ",TA06_PrKn1"
        ls_SQL = ls_SQL & ",TA06_PrKn2"
        ls_SQL = ls_SQL & ",TA06_MatBuch"
        ls_SQL = ls_SQL & ",TA06_Mat01"
        ls_SQL = ls_SQL & ",TA06_Mat02"
        ls_SQL = ls_SQL & ",TA06_LagerPlatz"
        ls_SQL = ls_SQL & ",TA06_WagenNr"
        ls_SQL = ls_SQL & ",TA06_WerkzeugNr"
        ls_SQL = ls_SQL & ",TA06_ZyklZeit"
        ls_SQL = ls_SQL & ",TA06_NC_Prog"
        ls_SQL = ls_SQL & ",TA06_NC_Status"
        ls_SQL = ls_SQL & ",TA06_Kommentar"
        ls_SQL = ls_SQL & ",TA06_Anlage"
        ls_SQL = ls_SQL & ",TA06_Aenderung "
        ls_SQL = ls_SQL & ",TA06_User"

        ' The values go in as parameters, so the command is made first. A reused command's
        ' parameters are cleared, and a value that is no number fails inside the Try.
        Try
            ' Called from TA06Insert, this finds the shared command already set and reuses it, so
            ' a new command is created only on a direct call with Nothing.
            If ASqlCmd Is Nothing Then
                ASqlCmd = SysVar.DBCon.CreateCommand
                bCmdCreated = True
            End If
            ' The command arrives from TA06Insert still holding the FAD2 parameters, which must go
            ' before the FAD3 placeholders are added.
            ASqlCmd.Parameters.Clear()

            ls_SQL = ls_SQL & ") VALUES ("
            ' The company number again comes from SystemConfig, and the next value is the same
            ' TA06_BELEGNR that FAD1 and FAD2 received.
            ls_SQL = ls_SQL & SqlPar(ASqlCmd, SystemConfig.G_Comp.Nr) & " "
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_BELEGNR"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_ERPNR1"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_ERPNR2"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_STARTTERM_PLAN"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_ENDTERM_PLAN"))
            ' Person numbers, Istzeit, the TE2 values, the MinPro and Plus quantities, the PrKn
            ' fields and ZyklZeit pass through SqlNum, matching how TA06Insert converts the same
            ' keys for FAD1.
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_IST_PERSNR")))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_ISTZEIT")))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_STARTPERSNR")))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_ENDPERSNR")))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_GRUPPENR"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_ARTIKELNR"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_VAR1"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_VAR1BEZ"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_MEEINHEIT"))
            ls_SQL = ls_SQL & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TE2")))
            ls_SQL = ls_SQL & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TE2ZB")))
            ls_SQL = ls_SQL & "," & SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_TE2_Soll")))
            ' As in TA06Insert, the keys TA06_ME_MINPRO and TA06_ME_PLUS fill TA06_Soll_ME_MinPro
            ' and TA06_Soll_ME_Plus.
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_ME_MINPRO")))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_ME_PLUS")))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_TRGRWECHSEL"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_TRGRNR"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_TVLT"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_TVLTGrp"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_ZUSART"))
            ' TA06_LOHNGRP is read only here, so a value set for it in AClv reaches FAD3 and no
            ' other table.
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_LOHNGRP"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_PRKN1")))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_PRKN2")))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_MATBUCH"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_MAT01"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_MAT02"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_LAGERPLATZ"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_WAGENNR"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_WERKZEUGNR"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, SqlNum(AClv.GetValue("TA06_ZYKLZEIT")))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_NC_PROG"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_NC_STATUS"))
            ls_SQL = ls_SQL + "," + SqlPar(ASqlCmd, AClv.GetValue("TA06_KOMMENTAR"))

            ls_SQL = ls_SQL & ",'" + ls_Tim + "'"   'Anlage
            ls_SQL = ls_SQL & ",'" + ls_Tim + "'"   'Aenderung

            ' The user parameter closes the list, matching TA06_User as the last listed column.
            ls_SQL = ls_SQL & "," + SqlPar(ASqlCmd, SysVar.Gs_User)

            ls_SQL = ls_SQL & ")"

            ASqlCmd.CommandText = ls_SQL
            ' The statement runs on the command's existing connection, with the FAD3 parameters
            ' only, because of the Clear above.
            ASqlCmd.ExecuteNonQuery()


        Catch ex As Exception
            'An Error occured !

            ErrorCheck = False

            If TypeOf ex Is SqlClient.SqlException Then
                Dim Sql_Ex As SqlClient.SqlException
                Sql_Ex = CType(ex, SqlClient.SqlException)
                Select Case Sql_Ex.Number
                    Case 2627    'Violation of Primary Key
                    Case Else
                        ' A 2627 duplicate key in FAD3 is silent but still returns False. Other
                        ' errors are logged under "ks006.TA063Insert" together with the full
                        ' statement.
                        RaiseEvent OnLog("ks006.TA063Insert", "ErrLog", ex.Message & vbCr & ls_SQL)
                End Select
            Else
                RaiseEvent OnLog("ks006.TA063Insert", "ErrLog", ex.Message & vbCr & ls_SQL)
            End If
        End Try

        ' A False here makes TA06Insert report the whole insert as failed, even when the FAD1 and
        ' FAD2 rows were written.
        Return ErrorCheck

    End Function
#End Region

End Class
