' Part of the stand-in database client: the rewrite that the order statements need beside the
' common ones.
Imports System.Text.RegularExpressions

Namespace Advantage.Data.Provider

    Partial Class TSql

        ' After UpdateFrom: update T as a set ... from X inner join Y on <c naming a.> ... where w
        ' PostgreSQL lets no join condition in FROM name the target; such a join becomes a cross
        ' join and its condition moves into the WHERE clause (the same rows for an inner join).
        Private Shared Sub RewriteOrders(ByRef s As String)
            Dim m As Match = Regex.Match(s, "^\s*update\s+[\w.]+\s+as\s+(\w+)\s+set\s", Opt)
            If Not m.Success Then Return
            Dim aliasRef As New Regex("\b" & m.Groups(1).Value & "\.", Opt)
            Dim fromPos As Integer = TopLevel(s, "\sfrom\s", m.Index + m.Length)
            If fromPos < 0 Then Return
            Dim wherePos As Integer = TopLevel(s, "\swhere\s", fromPos)
            Dim head As String = s.Substring(0, fromPos + 6)
            Dim from As String = If(wherePos < 0, s.Substring(fromPos + 6), s.Substring(fromPos + 6, wherePos - fromPos - 6))
            Dim where As String = If(wherePos < 0, "", s.Substring(wherePos + 7))
            Dim conds As New List(Of String)
            Dim result As String = ""
            Dim pos As Integer = TopLevel(from, "\s(inner\s+)?join\s", 0)
            Dim item As String = If(pos < 0, from, from.Substring(0, pos))
            result = item
            While pos >= 0
                from = from.Substring(Regex.Match(from.Substring(pos), "^\s(inner\s+)?join\s", Opt).Length + pos)
                pos = TopLevel(from, "\s(inner\s+)?join\s", 0)
                item = If(pos < 0, from, from.Substring(0, pos))
                Dim onPos As Integer = TopLevel(item, "\son\s", 0)
                If onPos >= 0 AndAlso aliasRef.IsMatch(item.Substring(onPos)) Then
                    result &= " cross join " & item.Substring(0, onPos)
                    conds.Add(item.Substring(onPos + 4))
                Else
                    result &= " inner join " & item
                End If
            End While
            If conds.Count = 0 Then Return
            If where.Trim() <> "" Then conds.Add(where)
            Dim w As String = ""
            For Each c As String In conds
                w &= If(w = "", "", " and ") & "(" & c & ")"
            Next
            s = head & result & " where " & w
        End Sub

    End Class

End Namespace
