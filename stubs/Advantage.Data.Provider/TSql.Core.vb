' Part of the stand-in database client: the rewrites that the database core needs
' (ContentFormatter.TableList, TableExists, ColumnGetType).
Imports System.Text.RegularExpressions

Namespace Advantage.Data.Provider

    Partial Public Class TSql

        Private Shared Sub RewriteCore(ByRef s As String)
            ' SQL Server's catalogue views information_schema.tables / .columns list the tables of
            ' the database and compare names without regard to case; here the views of the same
            ' name in schema dbo do (db/10-core.sql).
            s = Regex.Replace(s, "\binformation_schema\.(tables|columns)\b", "dbo.information_schema_$1", Opt)
            ' SQL Server compares object names without regard to case; PostgreSQL keeps the
            ' unquoted names in lower case.
            s = Regex.Replace(s, "(\bfrom\s+sysobjects\s+where\b.*?\bName\s*=\s*)('(?:[^']|'')*')", "$1lower($2)", Opt)
        End Sub
    End Class

End Namespace
