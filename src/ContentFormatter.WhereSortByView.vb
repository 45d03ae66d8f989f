' Derives a where key and a sort key from the first four characters of a view type.
Imports Advantage.Data.Provider

Partial Public Class ContentFormatter

    Public Shared Function GetWhereByView(ByVal AViewType As String) As String
        Return Mid(AViewType, 1, 4)
    End Function

    ''' <summary>
    ''' Same prefix plus "P", so "ABCDEF" gives "ABCDP"; shorter inputs keep their full length
    ''' before "P".
    ''' </summary>
    Private Shared Function GetSortByView(ByVal AViewType As String) As String
        Return Mid(AViewType, 1, 4) & "P"
    End Function

End Class
