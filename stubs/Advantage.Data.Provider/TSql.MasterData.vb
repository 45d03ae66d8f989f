' Part of the stand-in database client: the rewrites that the master data lookups need.
Imports System.Text.RegularExpressions

Namespace Advantage.Data.Provider

    Partial Public NotInheritable Class TSql

        ' SQL Server sorts NULL lowest, so "order by X_Aenderung desc" puts rows without a change
        ' date last; PostgreSQL puts them first unless told. The exports read the newest change
        ' date from the first row.
        Private Shared Sub RewriteMasterData(ByRef s As String)
            If s.IndexOf("_Aenderung", StringComparison.OrdinalIgnoreCase) < 0 Then Return
            s = Regex.Replace(s, "\border\s+by\s+([\w.]+_Aenderung)\s+desc\b(?!\s+nulls\b)", "order by $1 desc nulls last", RegexOptions.IgnoreCase)
        End Sub

    End Class

End Namespace
