Imports Advantage.Data.Provider

Partial Public Class ContentFormatter

    Public Shared Function GetWhereByView(ByVal AViewType As String) As String
        Dim result As String = ""
        Dim nSession As String = AViewType
        ' Mid is 1-based; a view type shorter than four characters comes back whole.
        result = Mid(AViewType, 1, 4)
        Return result
    End Function

    Private Shared Function GetSortByView(ByVal AViewType As String) As String
        Dim result As String = ""
        Dim nSession As String = AViewType
        ' Example: "ABCDEF" gives "ABCDP", and "AB" gives "ABP".
        result = Mid(AViewType, 1, 4) & "P"
        Return result
    End Function

End Class
