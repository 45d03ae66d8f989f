''' <summary>
''' Pairs a name and tag with a sort key, ordered by the comparer below.
''' </summary>
Public Class CLA_Sort

  Public Name As String = ""
  Public Sort As Object
  Public Tag As Object = Nothing

End Class

Public Class ComparerCLA_Sort
  Implements IComparer(Of CLA_Sort)

  Private Function Compare(ByVal x As CLA_Sort, ByVal y As CLA_Sort) As Integer Implements IComparer(Of CLA_Sort).Compare
    ' Sort is Object, so both keys are compared late-bound and must be comparable.
    If True = (x.Sort < y.Sort) Then
      Return -1
    End If
    If True = (x.Sort = y.Sort) Then
      Return 0
    End If

    Return 1
  End Function

End Class
