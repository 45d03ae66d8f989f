' Part of the stand-in database client: rewrites the T-SQL forms that the code sends and that
' PostgreSQL does not take. Everything else passes unchanged.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Advantage.Data.Provider

    Public NotInheritable Class TSql

        Private Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        Public Shared Function Translate(ByVal ASql As String, ByRef APositional As Boolean) As String
            Dim s As String = ASql
            s = Regex.Replace(s, "\s+with\s*\(\s*nolock\s*\)", "", Opt)
            ' A three-part name of another database alias is the same database here.
            s = Regex.Replace(s, "\b(?!ksmaster\.)\w+\.dbo\.", "dbo.", Opt)
            s = Exec(s)
            s = Regex.Replace(s, "\bdelete\s+(?!from\b)([\w.]+)\s+where\b", "delete from $1 where", Opt)
            s = Regex.Replace(s, "'(\d{1,2}\.\d{1,2}\.\d{4} \d{1,2}:\d{2}:\d{2}):(\d{1,3})'", "'$1.$2'", Opt)
            s = Functions(s)
            s = Top(s)
            s = SubqueryColumns(s)
            s = UpdateFrom(s)
            s = Regex.Replace(s, "\bisnull\s*\(", "coalesce(", Opt)
            RewriteCore(s)
            RewriteMasterData(s)
            RewriteBookings(s)
            RewriteOrders(s)
            RewriteOrderBookings(s)
            RewriteMaintenance(s)
            APositional = False
            If s.Contains("?") Then s = Positional(s, APositional)
            Return s
        End Function

        ' exec [ksmaster.]dbo.proc args  ->  select * from dbo.proc(args)
        ' declare @x t ... exec proc args, @out = @x output select @x as name  ->  select proc(args) as name
        Private Shared Function Exec(ByVal s As String) As String
            Dim m As Match = Regex.Match(s, "^\s*(?:declare\s+@\w+\s+[\w()]+\s*)*exec(?:ute)?\s+([\w.]+)\s*(.*?)\s*(?:select\s+@\w+(?:\s+as\s+(\w+))?\s*)?;?\s*$", Opt)
            If Not m.Success Then Return s
            Dim args As String = m.Groups(2).Value
            args = Regex.Replace(args, ",?\s*@\w+\s*=\s*@\w+\s+output\b", "", Opt)
            args = Regex.Replace(args, "@(\w+)\s*=", "$1 =>", Opt)
            If m.Groups(3).Success Then
                Return "select " & m.Groups(1).Value & "(" & args & ") as " & m.Groups(3).Value
            End If
            Return "select * from " & m.Groups(1).Value & "(" & args & ")"
        End Function

        ' dateadd(day, n, x) and Convert(nvarchar(10), x, 104)
        Private Shared Function Functions(ByVal s As String) As String
            Dim m As Match = Regex.Match(s, "\b(dateadd|convert)\s*\(", Opt)
            While m.Success
                Dim start As Integer = m.Index + m.Length
                Dim close As Integer = ScopeEnd(s, start)
                Dim args As List(Of String) = SplitArgs(s.Substring(start, close - start))
                Dim repl As String = Nothing
                If m.Groups(1).Value.ToLowerInvariant() = "dateadd" AndAlso args.Count = 3 Then
                    repl = "(cast(" & args(2) & " as timestamp) + (" & args(1) & ") * interval '1 " & args(0).Trim() & "')"
                ElseIf args.Count = 3 AndAlso args(2).Trim() = "104" Then
                    repl = "to_char(cast(" & args(1) & " as timestamp), 'DD.MM.YYYY')"
                End If
                If repl IsNot Nothing Then
                    s = s.Substring(0, m.Index) & repl & s.Substring(close + 1)
                    m = Regex.Match(s, "\b(dateadd|convert)\s*\(", Opt)
                Else
                    m = m.NextMatch()
                End If
            End While
            Return s
        End Function

        ' select [distinct] top (n) ...  ->  select [distinct] ... limit n, at the end of its own (sub)query
        Private Shared Function Top(ByVal s As String) As String
            Dim ms As MatchCollection = Regex.Matches(s, "\bselect\s+(distinct\s+)?top\s*\(?\s*(\d+)\s*\)?", Opt)
            For i As Integer = ms.Count - 1 To 0 Step -1
                Dim m As Match = ms(i)
                Dim close As Integer = ScopeEnd(s, m.Index + m.Length)
                Dim head As String = "select " & m.Groups(1).Value
                Dim body As String = s.Substring(m.Index + m.Length, close - m.Index - m.Length).TrimEnd()
                Dim tail As String = s.Substring(close)
                If body.EndsWith(";") Then body = body.Substring(0, body.Length - 1)
                s = s.Substring(0, m.Index) & head & body & " limit " & m.Groups(2).Value & tail
            Next
            Return s
        End Function

        ' select ..., name = (select ...) ...  ->  select ..., (select ...) as name ...
        Private Shared Function SubqueryColumns(ByVal s As String) As String
            Dim m As Match = Regex.Match(s, "(\bselect\s+|,\s*)(\w+)\s*=\s*\((?=\s*select\b)", Opt)
            While m.Success
                Dim start As Integer = m.Index + m.Length
                Dim close As Integer = ScopeEnd(s, start)
                s = s.Substring(0, m.Index) & m.Groups(1).Value & "(" & s.Substring(start, close - start) & ") as " & m.Groups(2).Value & s.Substring(close + 1)
                m = Regex.Match(s, "(\bselect\s+|,\s*)(\w+)\s*=\s*\((?=\s*select\b)", Opt)
            End While
            Return s
        End Function

        ' Rewrites that a part of the code needs beside the common ones, each in its own file.
        Partial Private Shared Sub RewriteCore(ByRef s As String)
        End Sub
        Partial Private Shared Sub RewriteMasterData(ByRef s As String)
        End Sub
        Partial Private Shared Sub RewriteBookings(ByRef s As String)
        End Sub
        Partial Private Shared Sub RewriteOrders(ByRef s As String)
        End Sub
        Partial Private Shared Sub RewriteOrderBookings(ByRef s As String)
        End Sub
        Partial Private Shared Sub RewriteMaintenance(ByRef s As String)
        End Sub

        ' T-SQL: update T set ... from A [as x] join B [as y] on c1 ... where w
        ' PostgreSQL: update T [as x] set ... from <the others> where c1 and (w); T must not stand in FROM again.
        Private Shared Function UpdateFrom(ByVal s As String) As String
            Dim m As Match = Regex.Match(s, "^\s*update\s+([\w.]+)\s+set\s+", Opt)
            If Not m.Success Then Return s
            Dim target As String = m.Groups(1).Value
            Dim fromPos As Integer = TopLevel(s, "\sfrom\s", m.Index + m.Length)
            If fromPos < 0 Then Return s
            Dim sets As String = s.Substring(m.Index + m.Length, fromPos - m.Index - m.Length)
            Dim rest As String = s.Substring(fromPos + 6)
            Dim wherePos As Integer = TopLevel(rest, "\swhere\s", 0)
            Dim where As String = ""
            If wherePos >= 0 Then
                where = rest.Substring(wherePos + 7)
                rest = rest.Substring(0, wherePos)
            End If
            Dim items As New List(Of String)
            Dim pos As Integer = TopLevel(rest, "\s(inner\s+)?join\s", 0)
            While pos >= 0
                items.Add(rest.Substring(0, pos))
                rest = rest.Substring(Regex.Match(rest.Substring(pos), "^\s(inner\s+)?join\s", Opt).Length + pos)
                pos = TopLevel(rest, "\s(inner\s+)?join\s", 0)
            End While
            items.Add(rest)
            Dim conds As New List(Of String)
            Dim tAlias As String = ""
            For i As Integer = 0 To items.Count - 1
                Dim onPos As Integer = TopLevel(items(i), "\son\s", 0)
                Dim head As String = If(onPos >= 0, items(i).Substring(0, onPos), items(i)).Trim()
                Dim hm As Match = Regex.Match(head, "^([\w.]+)(?:\s+(?:as\s+)?(\w+))?$", Opt)
                If hm.Success AndAlso String.Equals(hm.Groups(1).Value, target, StringComparison.OrdinalIgnoreCase) Then
                    If hm.Groups(2).Success Then tAlias = " as " & hm.Groups(2).Value
                    If onPos >= 0 Then conds.Add(items(i).Substring(onPos + 4))
                    If i = 0 AndAlso items.Count > 1 Then
                        Dim nOn As Integer = TopLevel(items(1), "\son\s", 0)
                        If nOn >= 0 Then
                            conds.Add(items(1).Substring(nOn + 4))
                            items(1) = items(1).Substring(0, nOn)
                        End If
                    End If
                    items.RemoveAt(i)
                    If where.Trim() <> "" Then conds.Add(where)
                    Dim w As String = ""
                    For Each c As String In conds
                        w &= If(w = "", "", " and ") & "(" & c & ")"
                    Next
                    Return s.Substring(0, m.Index) & "update " & target & tAlias & " set " & sets &
                           If(items.Count = 0, "", " from " & String.Join(" inner join ", items)) & If(w = "", "", " where " & w)
                End If
            Next
            Return s
        End Function

        ' The first match of APattern at parenthesis depth 0 and outside literals, from AStart on; -1 if none.
        Private Shared Function TopLevel(ByVal s As String, ByVal APattern As String, ByVal AStart As Integer) As Integer
            Dim depth As Integer = 0
            Dim inText As Boolean = False
            Dim re As New Regex("\G" & APattern, Opt)
            For i As Integer = AStart To s.Length - 1
                Dim c As Char = s(i)
                If c = "'"c Then
                    inText = Not inText
                ElseIf Not inText Then
                    If c = "("c Then depth += 1
                    If c = ")"c Then depth -= 1
                    If depth = 0 AndAlso re.IsMatch(s, i) Then Return i
                End If
            Next
            Return -1
        End Function

        ' ? placeholders outside literals become $1, $2, ...
        Private Shared Function Positional(ByVal s As String, ByRef APositional As Boolean) As String
            Dim sb As New StringBuilder()
            Dim inText As Boolean = False
            Dim n As Integer = 0
            For Each c As Char In s
                If c = "'"c Then inText = Not inText
                If c = "?"c AndAlso Not inText Then
                    n += 1
                    sb.Append("$" & n.ToString())
                Else
                    sb.Append(c)
                End If
            Next
            APositional = n > 0
            Return sb.ToString()
        End Function

        ' The position of the ")" that closes the scope starting at AStart, or the end of the text.
        Private Shared Function ScopeEnd(ByVal s As String, ByVal AStart As Integer) As Integer
            Dim depth As Integer = 0
            Dim inText As Boolean = False
            For i As Integer = AStart To s.Length - 1
                Dim c As Char = s(i)
                If c = "'"c Then
                    inText = Not inText
                ElseIf Not inText Then
                    If c = "("c Then depth += 1
                    If c = ")"c Then
                        If depth = 0 Then Return i
                        depth -= 1
                    End If
                End If
            Next
            Return s.Length
        End Function

        Private Shared Function SplitArgs(ByVal s As String) As List(Of String)
            Dim result As New List(Of String)
            Dim depth As Integer = 0
            Dim inText As Boolean = False
            Dim last As Integer = 0
            For i As Integer = 0 To s.Length - 1
                Dim c As Char = s(i)
                If c = "'"c Then inText = Not inText
                If Not inText Then
                    If c = "("c Then depth += 1
                    If c = ")"c Then depth -= 1
                    If c = ","c AndAlso depth = 0 Then
                        result.Add(s.Substring(last, i - last))
                        last = i + 1
                    End If
                End If
            Next
            result.Add(s.Substring(last))
            Return result
        End Function
    End Class

End Namespace
