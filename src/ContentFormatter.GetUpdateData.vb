Imports System

Imports System.Data
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Data.SqlDbType

Imports Advantage.Data.Provider
Imports GalroRio.to004
Imports GalroRio.DaltetecHelper

Partial Public Class ContentFormatter
#Region " EVENTS "
#Region "   Error "

#End Region

#End Region
#Region "   Funktionen GetData, UpdateData "
      ''' <summary>
      ''' GetDataSql, liest die daten aus den Datenbank
      ''' </summary>
      ''' <param name="ATable">Tabelenname </param>
      ''' <param name="ASql">Sql Kommando </param>
      ''' <param name="ADa">DataAdapter </param>
      ''' <param name="ASqlCmd">SqlCommand Objekt / optional </param>
      ''' <param name="AMsg">Werte 'true' / optional, Fehler wird als AMsg zurückgegeben </param>
      ''' <param name="ADS">DataSet / optional, wurde nichts übergeben, wird ein DataSet erstellt</param>
      ''' <returns>DataSet</returns>
      Public Shared Function GetDataSql(ByVal ATable As String, ByVal ASql As String, ByRef ADa As Object,
                                       Optional ByRef ASqlCmd As Object = Nothing, Optional ByRef AMsg As String = "",
                                       Optional ByRef ADS As DataSet = Nothing) As DataSet
         Dim DS As DataSet = Nothing
         Dim NLogAuf As Boolean = False
         Select Case G_LogSql
            Case cLogSqlNone ''G_SqlMod.SqlNo 0 /// kein Log
            Case cLogSqlWrite ''G_SqlMod.SqlAdd 30
               If InStr(ASql.ToUpper, "INSERT") > 0 Then NLogAuf = True
               If InStr(ASql.ToUpper, "UPDATE") > 0 Then NLogAuf = True
               If InStr(ASql.ToUpper, "DELETE") > 0 Then NLogAuf = True
            Case cLogSqlRead ''G_SqlMod.SqlSelect 10
               If InStr(ASql.ToUpper, "SELECT") > 0 Then NLogAuf = True
            Case cLogSqlRW ''G_SqlMod.SqlSelAdd 50
               If InStr(ASql.ToUpper, "INSERT") > 0 Then NLogAuf = True
               If InStr(ASql.ToUpper, "UPDATE") > 0 Then NLogAuf = True
               If InStr(ASql.ToUpper, "DELETE") > 0 Then NLogAuf = True
               If InStr(ASql.ToUpper, "SELECT") > 0 Then NLogAuf = True
            Case cLogSqlAll ''G_SqlMod.SqlAll 100
               NLogAuf = True
         End Select

         If NLogAuf Then RaiseEvent OnLog("GetDataSql", "SQL", "GetDataSql SQL  --- " & vbCr & ASql)

         CreateDataAdapterSql(ASqlCmd, ADa, ASql)

         If Not ADa Is Nothing Then
            If ADS Is Nothing Then
               DS = New DataSet
            Else
               DS = ADS
            End If
            DS.EnforceConstraints = False
            ADa.MissingSchemaAction = MissingSchemaAction.AddWithKey
            Try
               ADa.Fill(DS, ATable)
            Catch ex As Exception
               If AMsg = "true" Then AMsg = ex.Message
               DS = Nothing
            End Try
         End If

         Return DS

      End Function
      ''' <summary>
      ''' GetDataSql, liest die daten aus den Datenbank
      ''' </summary>
      ''' <param name="ATable">Tabelenname </param>
      ''' <param name="ASql">Sql Kommando </param>
      ''' <param name="ADa">DataAdapter </param>
      ''' <param name="ADBCon">Database Connection Objekt / optional </param>
      ''' <param name="ADBConTyp">string mit Datenbanktyp SQL oder ADV / optional </param>
      ''' <param name="ASqlCmd">SqlCommand Objekt / optional </param>
      ''' <param name="AMsg">Werte 'true' / optional, Fehler wird als AMsg zurückgegeben </param>
      ''' <returns>DataSet</returns>
      ''' <remarks>Rückgabe  ASqlCmd ist ein SqlCommand Objekt </remarks>
      Public Shared Function GetDataSql(ByVal ATable As String, ByVal ASql As String, ByRef ADa As Object,
                                       ByRef ADBCon As Object, ByVal ADBConTyp As String,
                                       ByRef ASqlCmd As Object, ByRef AMsg As String) As DataSet
         Dim DS As DataSet
         Dim NLogAuf As Boolean = False
         Select Case G_LogSql
            Case cLogSqlNone      ''G_SqlMod.SqlNo 0 /// kein Log
            Case cLogSqlWrite     ''G_SqlMod.SqlAdd 30
               If InStr(ASql.ToUpper, "INSERT") > 0 Then NLogAuf = True
               If InStr(ASql.ToUpper, "UPDATE") > 0 Then NLogAuf = True
               If InStr(ASql.ToUpper, "DELETE") > 0 Then NLogAuf = True
            Case cLogSqlRead  ''G_SqlMod.SqlSelect 10
               If InStr(ASql.ToUpper, "SELECT") > 0 Then NLogAuf = True
            Case cLogSqlRW  ''G_SqlMod.SqlSelAdd 50
               If InStr(ASql.ToUpper, "INSERT") > 0 Then NLogAuf = True
               If InStr(ASql.ToUpper, "UPDATE") > 0 Then NLogAuf = True
               If InStr(ASql.ToUpper, "DELETE") > 0 Then NLogAuf = True
               If InStr(ASql.ToUpper, "SELECT") > 0 Then NLogAuf = True
            Case cLogSqlAll     ''G_SqlMod.SqlAll 100
               NLogAuf = True
         End Select

         If NLogAuf Then RaiseEvent OnLog("GetDataSql", "SQL", "GetDataSql SQL  --- " & vbCr & ASql)

         CreateDataAdapterSql(ASqlCmd, ADa, ASql, ADBCon, ADBConTyp)

         DS = New DataSet
         DS.EnforceConstraints = False
         ADa.MissingSchemaAction = MissingSchemaAction.AddWithKey
         Try
            ADa.Fill(DS, ATable)
         Catch ex As Exception
            If AMsg = "true" Then AMsg = ex.Message
            DS = Nothing
         End Try
         Return DS

      End Function
      ''' <summary>
      ''' Liest die Daten aus der Datenbank für eine View, Standard Sortierung und kein Where
      ''' </summary>
      ''' <param name="AViewType">View Name </param>
      ''' <param name="ADa">DataAdapter </param>
      ''' <returns>DataSet</returns>
      Public Overloads Shared Function GetData(ByVal AViewType As String, ByRef ADa As Object) As DataSet

         Dim DS As DataSet

         Dim ClTabs As Collection = Nothing
         Dim ClOrder As Collection = Nothing
         Dim ClWhereField As Collection = Nothing
         Dim SortTyp As String
         Dim WhereTyp As String
         Dim Sql As String = ""
         Dim NLogAuf As Boolean = False

         Sql = AViewType

         If Not GetTVWSql(Sql, "", Nothing) Then

            WhereTyp = ""
            SortTyp = ""
            GetParamByView(AViewType, SortTyp, WhereTyp, ClTabs, ClWhereField, ClOrder)

            ''' Liest die Daten aus der Datenbank
            DS = ContentFormatter.GetDataCSql(AViewType, ADa, ClTabs, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, ClOrder)
         Else
            Select Case G_LogSql
               Case cLogSqlRead  ''G_SqlMod.SqlSelect 10
                  NLogAuf = True
               Case cLogSqlAll     ''G_SqlMod.SqlAll 100
                  NLogAuf = True
            End Select

            If NLogAuf Then RaiseEvent OnLog("GetData", "SQL", "GetData  --- " & vbCr & Sql)

            DS = GetDataSql(AViewType, Sql, ADa)

         End If

         Return DS

      End Function

      ''' <summary>
      ''' Liest die Daten aus der Datenbank für eine View, Standard Sortierung und kein Where
      ''' </summary>
      ''' <param name="AViewType">View Name </param>
      ''' <param name="ADa">DataAdapter </param>
      ''' <param name="AParam5">Parameter5, wird für das Select Kommando übergeben </param>
      ''' <returns>DataSet</returns>
      ''' <remarks>Diese erweiterte GetData Funktion wird benötigt, wenn im Sql Select Statement Parameter 
      ''' stehen und diese Parameter übergeben werden sollen
      ''' </remarks>
      Public Overloads Shared Function GetData(ByVal AViewType As String, ByRef ADa As Object, ByVal AParam5 As String) As DataSet
         Dim DS As DataSet

         Dim ClTabs As Collection = Nothing
         Dim ClOrder As Collection = Nothing
         Dim ClWhereField As Collection = Nothing
         Dim SortTyp As String
         Dim WhereTyp As String
         Dim Sql As String = ""

         Sql = AViewType

         If Not GetTVWSql(Sql, AParam5, Nothing) Then

            WhereTyp = ""
            SortTyp = ""
            GetParamByView(AViewType, SortTyp, WhereTyp, ClTabs, ClWhereField, ClOrder)

            ''' Liest die Daten aus der Datenbank
            DS = ContentFormatter.GetDataCSql(AViewType, ADa, ClTabs, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, ClOrder)
         Else
            If G_LogSql = cLogSqlAll Or G_LogSql = cLogSqlRead Then
               RaiseEvent OnLog("GetData", "SQL", "GetData  --- " & vbCr & Sql)
            End If

            ''' Liest die Daten aus der Datenbank
            DS = ContentFormatter.GetDataSql(AViewType, Sql, ADa)
         End If

         Return DS

      End Function
      ''' <summary>
      ''' Liest Daten aus der Datenbank mit Such Kriterien (Where)
      ''' </summary>
      ''' <param name="AViewType">View Name </param>
      ''' <param name="ASortType">nicht Null, Wert wird an der View vorbei gesetzt </param>
      ''' <param name="AWhereType">nicht Null, Wert wird an der View vorbei gesetzt </param>
      ''' <param name="AClWhereVal">Wert für Where </param>
      ''' <param name="AClWhereOpt">Operator für Where, wenn nicht gesetzt, wird der Operator "=" benutzt </param>
      ''' <param name="ADa">DataAdapter </param>
      ''' <returns>DataSet</returns>
      Public Overloads Shared Function GetData(ByVal AViewType As String, ByVal ASortType As String, ByVal AWhereType As String,
                                       ByRef AClWhereVal As Collection, ByRef AClWhereOpt As Collection,
                                       ByRef ADa As Object) As DataSet

         Dim ClTabs As Collection = Nothing
         Dim ClOrder As Collection = Nothing
         Dim ClWhereField As Collection = Nothing

         GetParamByView(AViewType, ASortType, AWhereType, ClTabs, ClWhereField, ClOrder)
         ''' Liest die Daten aus der Datenbank
         Return GetDataCSql(AViewType, ADa, ClTabs, Nothing, Nothing, ClWhereField, AClWhereVal, AClWhereOpt, Nothing, ClOrder)
      End Function
      ''' <summary>
      ''' Updated alle veränderten Datenzeilen
      ''' </summary>
      ''' <param name="ADataTable">DataTable mit den veränderten Datenzeilen</param>
      ''' <param name="ADa">DataAdapter Objekt </param>
      ''' <returns>Fehler String </returns>
      ''' <remarks>OnError Event, Funktionsname wird übergeben</remarks>
      Public Shared Function UpdateData(ByRef ADataTable As DataTable, ByRef ADa As Object) As String
         Dim Cmdbd As Object = Nothing
         Dim TName As String = ""
         Dim Fehler As String = ""

         If Not ADataTable Is Nothing Then
            TName = ADataTable.TableName
         End If

         Select Case DBConTyp.ToUpper
            Case "SQL"
               Cmdbd = New SqlCommandBuilder(ADa)
            Case "OLEDB"
               Cmdbd = New OleDb.OleDbCommandBuilder(ADa)
            Case "ADV"
               Cmdbd = New AdsCommandBuilder(ADa)
         End Select

         Try
            With Cmdbd
               ''Sets or gets the generated InsertCommand 
               ''Sets or gets the generated DeleteCommand 
               ''Sets or gets the generated UpdateCommand 
               ADa.InsertCommand = .GetInsertCommand()
               ADa.DeleteCommand = .GetDeleteCommand()
               ADa.UpdateCommand = .GetUpdateCommand()
            End With
         Catch ex As Exception
            RaiseEvent OnError("UpdateData Create Commands", ex, TName, "")
         End Try

         Try
            If Not ADa Is Nothing Then
               ADa.Update(ADataTable)
            End If

         Catch ex As Exception
            Fehler = ex.Message

            If TypeOf ex Is SqlClient.SqlException Then
               Fehler = DirectCast(ex, SqlException).Number.ToString & ", " & ex.Message
            End If
            If TypeOf ex Is AdsException Then Fehler = DirectCast(ex, AdsException).Number.ToString & ", " & ex.Message

            RaiseEvent OnError("UpdateData", ex, TName, "")
         End Try

         Return Fehler
      End Function


#End Region

#Region "   Sql String erstellen, Werte setzen/ AnalyseWert,  Split Operator "

      Public Shared Sub GetParamByView(ByRef AViewType As String, ByRef ASortType As String,
                                 ByRef AWhereType As String, ByRef AClTables As Collection,
                                 ByRef AClWhereField As Collection, ByRef AClOrder As Collection)

         ''' Wenn kein Where gesetzt wurde, hole den View des Where und übergib Array an Funktion
         ' Wenn kein Sort gesetzt wurde hole den View der Order Sequence
         If AWhereType.Length = 0 Then AWhereType = GetWhereByView(AViewType)
         If ASortType.Length = 0 Then ASortType = GetSortByView(AViewType)

         AClTables = GetTables(AViewType)
         AClWhereField = GetWhereFields(AWhereType, False)
         AClOrder = GetSortOrder(ASortType)

      End Sub
      Private Shared Function GetSql(ByVal ASqlType As String, ByVal AClTable As Collection, ByVal AClFields As Collection,
                                    ByVal AClValues As Collection, ByVal AClWhereField As Collection,
                                    ByVal AClWhereVal As Collection, ByVal AClWhereOpt As Collection, ByRef AClWhereLog As Collection,
                                    ByVal AClOrder As Collection) As String
         Dim Sql As String = ""
         Select Case ASqlType.ToUpper
            Case "SELECT"
               Sql = SqlCmdSelect(AClTable, AClFields, AClValues, AClWhereField, AClWhereVal, AClOrder, AClWhereOpt, AClWhereLog)
            Case "INSERT"
               Sql = SqlCmdInsert(AClTable, AClFields, AClValues)
            Case "UPDATE"
               Sql = SqlCmdUpdate(AClTable, AClFields, AClValues, AClWhereField, AClWhereVal)
            Case "DELETE"
               Sql = SqlCmdDelete(AClTable, AClWhereField, AClWhereVal)
         End Select
         Return Sql

      End Function

      ''' <summary>
      ''' Erstellt den Sql String für ein Select Statement mit @pw Parametern für die Where Klausel
      ''' </summary>
      ''' <param name="AClTable"></param>
      ''' <param name="AClFields"></param>
      ''' <param name="AClValues"></param>
      ''' <returns>String - SqlCmd </returns>
      Private Shared Function SqlCmdSelect(ByVal AClTable As Collection, ByVal AClFields As Collection,
                                          ByVal AClValues As Collection, ByVal AClWhereField As Collection,
                                          ByVal AClWhereVal As Collection, ByVal AClOrder As Collection,
                                          Optional ByRef AClopt As Collection = Nothing,
                                          Optional ByRef AClLogic As Collection = Nothing) As String
         Dim Sql As String = ""
         Dim Fields As String = "*"

         Sql = "Select "
         If Not AClFields Is Nothing Then
            If AClFields.Count > 0 Then
               Fields = ""
               Fields = SqlSetValue(Fields, AClFields)
            End If
         End If
         Sql &= Fields & " FROM "
         Sql = SqlSetValue(Sql, AClTable) & " "
         Sql = SqlSetWhere(Sql, AClWhereField, AClWhereVal, AClopt, AClLogic)
         If Not AClOrder Is Nothing Then
            If AClOrder.Count > 0 Then
               Sql &= " ORDER BY "
               Sql = SqlSetValue(Sql, AClOrder) & " "
            End If
         End If

         Return Sql

      End Function
      Private Shared Function SqlCmdInsert(ByVal AClTable As Collection, ByVal AClFields As Collection, ByVal AClValues As Collection) As String
         Dim Sql As String = "INSERT INTO "

         Sql = SqlSetValue(Sql, AClTable)
         Sql &= "("
         Sql = SqlSetValue(Sql, AClFields) & ") VALUES ("
         Sql = SqlSetValueAt(Sql, AClFields) & ")"

         Return Sql

      End Function

      ''' <summary>
      ''' Erstellt den Sql String mit @p Feldname als Parameter für einen Update Statement
      ''' </summary>
      ''' <param name="AClTable"></param>
      ''' <param name="AClFields"></param>
      ''' <param name="AClValues"></param>
      ''' <returns></returns>
      Private Shared Function SqlCmdUpdate(ByVal AClTable As Collection, ByVal AClFields As Collection,
                                       ByVal AClValues As Collection, ByVal AClWhereField As Collection,
                                       ByVal AClWhereVal As Collection) As String
         Dim Sql As String = "UPDATE "
         Dim lp As Integer

         Sql = SqlSetValue(Sql, AClTable)
         Sql &= " SET "

         For lp = 1 To AClFields.Count
            Sql = Sql + AClFields.Item(lp) + "= @p" + AClFields.Item(lp)
            If lp < AClFields.Count Then Sql &= ","
         Next
         Sql = SqlSetWhere(Sql, AClWhereField, AClWhereVal, Nothing, Nothing)

         Return Sql

      End Function
      Private Shared Function SqlCmdDelete(ByVal AClTable As Collection, ByVal AClWhereField As Collection,
                                          ByVal AClWhereVal As Collection) As String
         Dim Sql As String = "DELETE FROM "

         Sql = SqlSetValue(Sql, AClTable)
         Sql = SqlSetWhere(Sql, AClWhereField, AClWhereVal, Nothing, Nothing)

         Return Sql

      End Function

      Private Shared Function SqlSetValue(ByRef ASql As String, ByRef AClValues As Collection) As String
         Dim lp As Integer

         For lp = 1 To AClValues.Count
            ASql = ASql + AClValues.Item(lp)
            If lp < AClValues.Count Then ASql &= ","
         Next

         Return ASql

      End Function
      Private Shared Function SqlSetValueAt(ByRef ASql As String, ByRef AClValues As Collection) As String
         Dim lp As Integer

         For lp = 1 To AClValues.Count
            ASql = ASql + "@p" + AClValues.Item(lp)
            If lp < AClValues.Count Then ASql &= ","
         Next

         Return ASql

      End Function

      Private Shared Function SqlSetWhere(ByRef ASql As String, ByRef AClWhereField As Collection,
                                       ByRef AClWhereValu As Collection, ByRef AClOpt As Collection,
                                       ByRef AClLogic As Collection) As Object ' As String
         Dim lp As Integer
         Dim Op As String
         Dim LOp As String

         If Not AClWhereField Is Nothing Then
            If AClWhereField.Count > 0 Then
               ASql &= " WHERE "
               For lp = 1 To AClWhereField.Count
                  If AClWhereValu.Count >= lp Then
                     Op = ""
                     LOp = ""
                     If Not AClOpt Is Nothing Then
                        If lp <= AClOpt.Count Then
                           Op = CStr(AClOpt.Item(lp))
                        End If

                        If Op = "?" Then Op = "LIKE"
                     End If
                     If Op.Length = 0 Then Op = "="
                     If InStr(CStr(AClWhereValu.Item(lp)), "%") > 0 Or InStr(CStr(AClWhereValu.Item(lp)), "*") > 0 Then
                        Op = "LIKE"
                     End If

                     ''  Logic - Operator für mehrere Where Klausel, kommt aus der View
                     If Not AClLogic Is Nothing Then
                        If lp <= AClLogic.Count Then
                           LOp = CStr(AClLogic.Item(lp))
                        End If
                     End If
                     If LOp.Length = 0 Then LOp = "AND"

                     ASql = ASql + AClWhereField.Item(lp) + " " + Op + " @pw" + lp.ToString + AClWhereField.Item(lp)
                     If lp < AClWhereValu.Count Then ASql &= " " & LOp & " "
                  End If
               Next
            End If
         End If

         Return ASql

      End Function
      ''' <summary>
      ''' Erstellt die Where Klausel, aber fügt nicht die Werte für jedes Where Element in Hochkommata ein
      ''' </summary>
      ''' <param name="ASql">Sql String, muss übergeben werden ByRef, der Sql String wird um den Where String vergrößert</param>
      ''' <param name="AClWhereField">Collection mit der Where Felder</param>
      ''' <param name="AClWhereValu">Collection mit den Where Werten</param>
      ''' <param name="AClOpt">Collection mit den Where Operatoren</param>
      ''' <param name="AClLogic">Collection Logic Operator </param>
      ''' <param name="AInsWhere">Where Klausel hinzufügen</param>
      ''' <returns>String mit der Where Klausel </returns>
      Public Shared Function SqlSetWhereIns(ByRef ASql As String, ByRef AClWhereField As Collection,
                                       ByRef AClWhereValu As Collection, ByRef AClOpt As Collection,
                                       ByRef AClLogic As Collection, ByVal AInsWhere As Boolean) As String ' As String
         Dim lp As Integer
         Dim Op As String
         Dim LOp As String
         Dim Val As Object

         If Not AClWhereField Is Nothing Then
            If AClWhereField.Count > 0 Then
               If AInsWhere Then ASql &= " WHERE "
               For lp = 1 To AClWhereField.Count
                  If AClWhereValu.Count >= lp Then
                     Op = ""
                     LOp = ""
                     Val = AClWhereValu.Item(lp)
                     If Not AClOpt Is Nothing Then
                        If AClOpt.Count >= lp Then
                           Op = CStr(AClOpt.Item(lp))
                        End If
                        If Op = "?" Then Op = "LIKE"
                     End If
                     If Op.Length = 0 Then Op = "="
                     If InStr(CStr(Val), "%") > 0 Or InStr(CStr(Val), "*") > 0 Then
                        Op = "LIKE "
                        Val = Replace(CStr(Val), "*", "%")
                     End If

                     ''  Logic - Operator für mehrere Where Klausel, kommt aus der View
                     If Not AClLogic Is Nothing Then
                        If AClLogic.Count >= lp Then
                           LOp = CStr(AClLogic.Item(lp))
                        End If
                     End If
                     If LOp.Length = 0 Then LOp = "AND"


                     ASql = ASql + AClWhereField.Item(lp) + " " + Op + Val

                     If lp < AClWhereValu.Count Then ASql &= " " & LOp & " "
                  End If
               Next
            End If
         End If

         Return ASql

      End Function

      Public Shared Function SplitOp(ByVal ASrc As String, ByRef AClVal As Collection, ByRef AClOp As Collection) As Boolean
         Dim Ret As Boolean = False
         Dim lp As Integer
         Dim lOp As String = ""
         Dim lVal As String = ""
         Dim VOk As Boolean = False
         Dim Zchn As String

         For lp = 0 To ASrc.Length - 1
            Zchn = ASrc(lp)
            If Not (Zchn = "<" Or Zchn = ">" Or Zchn = "=") Then
               lVal &= Zchn
               VOk = True
               Continue For
            End If
            Ret = True
            If AClVal Is Nothing Then
               AClVal = New Collection
               AClOp = New Collection
            End If
            If VOk Then
               If lOp.Length = 0 Then lOp = ">="
               AClVal.Add(Trim(lVal))
               AClOp.Add(lOp)
               lOp = ""
               lVal = ""
               VOk = False
            End If
            lOp &= Zchn
         Next
         If Ret Then
            If VOk Then
               If lOp.Length = 0 Then lOp = "="
               AClVal.Add(Trim(lVal))
               AClOp.Add(lOp)
            End If
         End If

         Return Ret
      End Function

      Public Shared Sub SetWhere(ByRef AFieldName As String, ByVal AValue As String,
                                ByRef AVarTyp As VariType, ByRef AOp As String, ByRef AClWhF As Collection,
                                ByRef AClWhVal As Collection, ByRef AClWhOp As Collection, Optional ByVal ALeer As Boolean = False)

         Dim Wert As String
         Dim OKTxt As Boolean = True
         Dim Sep As String = ""

         Wert = AnalyseValue(AValue, AVarTyp, ALeer)
         If Wert.Length = 0 Then OKTxt = False
         If ALeer Then OKTxt = True
         If OKTxt Then
            If ValueConverter.CheckVtDate(AVarTyp) Then
               If Not ALeer Then
                  If InStr(Wert, "'") > 0 Then
                     Sep = "'"
                     Wert = Replace(Wert, "'", "")
                  End If
                  If IsDate(Wert) Then
                     Wert = GetDate(3, CDate(Wert), G_SepDate, G_SepTime, True)
                     If Sep.Length > 0 Then Wert = Sep & Wert & Sep
                  End If
               End If
            End If
            AClWhF.Add(AFieldName)
            AClWhVal.Add(Wert)
            AClWhOp.Add(AOp)
         End If

      End Sub
#End Region

   End Class
