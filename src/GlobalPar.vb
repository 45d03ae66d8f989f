' Provides helpers for database metadata and a simple parameter record. ColumnGetType reads one
' column's entry from information_schema.COLUMNS through GetDataSql and turns its data type into a
' text with size details. GetWhiteTables lists two system table names, and CLA_GlobalPar carries a
' name, a value and one extra parameter.
Partial Public Class ContentFormatter

    ''' <summary>
    ''' Delegate signatures: error reports carry the exception, the SQL text and a message number,
    ''' and log entries carry a type and text.
    ''' </summary>
    Public Delegate Sub OnErrorEventHandler(Sender As Object, e As Exception, ASql As String, AMsgNr As String)
    Public Delegate Sub OnLogEventHandler(Sender As Object, ALogType As String, ALogText As String)

    Public Shared Function ColumnGetType(ATable As String, AColumn As String) As String

        Dim HReturn As String
        HReturn = ""

        Dim mySql As String
        Dim myDa As Object = Nothing
        Dim myDs As DataSet = Nothing
        Dim myDt As DataTable = Nothing
        Dim myRow As DataRow = Nothing

        mySql = "select table_name,COLUMN_NAME,data_type,CHARACTER_MAXIMUM_LENGTH ,numeric_precision,numeric_scale,DATETIME_PRECISION  "
        mySql &= " from information_schema.COLUMNS  where "
        ' Single quotes in the names are doubled, so they stay inside the SQL string literals.
        mySql &= "  Table_Name = '" & Replace(ATable, "'", "''") & "'"
        mySql &= " and  COLUMN_NAME = '" & Replace(AColumn, "'", "''") & "'"

        ' ----------------------------------------------------
        ' Daten von der SQL-Tabelle lesen
        ' ----------------------------------------------------
        myDs = GetDataSql("SysTab", mySql, myDa, Nothing, "", Nothing)

        ' ----------------------------------------------------
        ' Tabelle lesen
        ' ----------------------------------------------------
        If myDs IsNot Nothing Then

            myDt = myDs.Tables("SysTab")
            If myDt IsNot Nothing Then

                ' ----------------------------------------------------
                ' Sätze verarbeiten
                ' ----------------------------------------------------
                If myDt.Rows.Count > 0 Then

                    ' Datensatz holen
                    myRow = myDt.Rows(0)
                    ' Only the first row is used when the query finds several, for instance the
                    ' same table name in more than one schema.
                    HReturn = CType(myRow.Item("data_Type"), String)

                    ' The type is compared in upper case but returned in the case the database
                    ' gives. For example, numeric with precision 10 and scale 2 becomes "numeric
                    ' (10,2)", and nvarchar of length 50 becomes "nvarchar (50)".
                    Select Case HReturn.ToUpper
                        Case "VARCHAR", "NVARCHAR"
                                HReturn &= " (" & myRow.Item("CHARACTER_MAXIMUM_LENGTH").ToString & ")"
                        Case "XML"
                        Case "INT", "SMALLINT", "BIGINT"
                        Case "NUMERIC"
                                HReturn &= " (" & myRow.Item("numeric_precision").ToString & "," & myRow.Item("numeric_scale").ToString & ")"
                        Case "FLOAT"
                        Case "DATETIME"
                                ' Date types get a fixed zero date pattern appended instead of
                                ' size details.
                                HReturn &= " 00.00.0000 00:00:00"
                        Case "DATE"
                                HReturn &= " 00.00.0000"

                        ' Types without a branch, like the XML, integer, float and these ones,
                        ' come back as the bare type name.
                        Case "IMAGE", "TEXT", "VARBINARY"
                    End Select

                End If

                myDt.Dispose()
                myDt = Nothing

            End If

            myDs.Dispose()
            myDs = Nothing

        End If


        ' Returns empty text when the DataSet, the table or a matching row is missing.
        Return HReturn

    End Function

    '   Weisse Tabellen
    Private Shared Function GetWhiteTables() As Collection

        ' A new Collection is built on every call, so changes made by a caller do not carry over.
        Dim HList As New Collection
        HList.Add("DTPROPERTIES")
        HList.Add("SYSDIAGRAMS")
        Return HList

    End Function

End Class

Public Class CLA_GlobalPar

    ''' <summary>
    ''' CLA_GlobalPar is a plain record whose three fields all start as empty text.
    ''' </summary>
    Public Name As String
    Public Value As String
    Public Par01 As String

    Sub New()
        Name = ""
        Value = ""
        Par01 = ""
    End Sub

End Class
