' Stand-in ERP server: the one dialect layer. Every statement of the add-on (T-SQL as written for SQL Server)
' passes here on its way to PostgreSQL. Only the forms the add-on sends are rewritten (see DESIGN.md).
Imports System.Text
Imports System.Text.RegularExpressions

Namespace StandIn
    Public Module Dialect
        ''' <summary>Identifiers as first written (lower case -> written), to give result columns back their case.</summary>
        Friend ReadOnly Known As New Concurrent.ConcurrentDictionary(Of String, String)

        Private ReadOnly Rules As String(,) = {
            {"\s+COLLATE\s+\w+", ""},
            {"\bN?VARCHAR\s*\(\s*MAX\s*\)", "TEXT"},
            {"\bN(VARCHAR|CHAR)\b", "$1"},
            {"\bN(TEXT|CLOB)\b", "TEXT"},
            {"^\s*EXEC(?:UTE)?\s+(\S+)\s*(.*?)[\s;]*$", "CALL $1($2)"}}

        ''' <summary>T-SQL -> PostgreSQL: [x] and "X" become "x" (identifiers are stored lower case), AS 'a' becomes
        ''' AS "a", COLLATE dropped, N-types, EXEC p args -> CALL p(args), UPDATE alias ... FROM t alias JOIN ...,
        ''' ? parameters -> @p1, @p2 ...</summary>
        Public Function Rewrite(sql As String) As String
            Return Rewrite(sql, Nothing)
        End Function

        ''' <summary>As Rewrite; names receives every identifier of the text, lower case -> as written.</summary>
        Public Function Rewrite(sql As String, names As Dictionary(Of String, String)) As String
            Dim keep As New List(Of String), m As New StringBuilder, i = 0, nParam = 0
            Dim Note = Sub(n As String)
                           If names IsNot Nothing AndAlso Not names.ContainsKey(n.ToLowerInvariant) Then names(n.ToLowerInvariant) = n
                           If n <> n.ToLowerInvariant Then Known.TryAdd(n.ToLowerInvariant, n)
                       End Sub
            Dim Mask = Sub(s As String)
                           keep.Add(s) : m.Append(ChrW(1)).Append(keep.Count - 1).Append(ChrW(2))
                       End Sub
            While i < sql.Length
                Dim c = sql(i), j As Integer
                If c = "'"c OrElse c = """"c OrElse c = "["c Then
                    Dim close = If(c = "["c, "]"c, c)
                    j = i + 1
                    Do While j < sql.Length
                        If sql(j) = close Then
                            If j + 1 < sql.Length AndAlso sql(j + 1) = close AndAlso c <> "["c Then j += 2 : Continue Do
                            Exit Do
                        End If
                        j += 1
                    Loop
                    Dim body = sql.Substring(i + 1, Math.Min(j, sql.Length) - i - 1)
                    If c = "'"c AndAlso Not Regex.IsMatch(m.ToString, "\bAS\s*$", RegexOptions.IgnoreCase) Then
                        Mask("'" & body & "'")
                    Else
                        Dim name = If(c = "'"c, body.Replace("''", "'"), If(c = """"c, body.Replace("""""", """"), body))
                        Note(name)
                        Mask("""" & name.ToLowerInvariant.Replace("""", """""") & """")
                    End If
                    i = j + 1
                ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                    j = sql.IndexOf(vbLf, i) : If j < 0 Then j = sql.Length
                    Mask(sql.Substring(i, j - i)) : i = j
                ElseIf c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                    j = sql.IndexOf("*/", i + 2) : j = If(j < 0, sql.Length, j + 2)
                    Mask(sql.Substring(i, j - i)) : i = j
                ElseIf c = "?"c Then
                    nParam += 1 : m.Append("@p" & nParam) : i += 1
                Else
                    m.Append(c) : i += 1
                End If
            End While
            Dim t = m.ToString
            For Each w As Match In Regex.Matches(t, "(?<![\w@#])[A-Za-z_]\w*")
                Note(w.Value)
            Next
            For r = 0 To Rules.GetLength(0) - 1
                t = Regex.Replace(t, Rules(r, 0), Rules(r, 1), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Next
            t = UpdateFrom(t)
            Return Regex.Replace(t, ChrW(1) & "(\d+)" & ChrW(2), Function(x) keep(CInt(x.Groups(1).Value)))
        End Function

        ''' <summary>UPDATE a SET a.x = ... FROM t a [INNER] JOIN s b ON cond [WHERE w]
        ''' -> UPDATE t a SET x = ... FROM s b WHERE (cond) [AND (w)]</summary>
        Private Function UpdateFrom(t As String) As String
            Dim u = Regex.Match(t, "^\s*UPDATE\s+(\w+)\s+SET\s", RegexOptions.IgnoreCase)
            If Not u.Success Then Return t
            Dim a = u.Groups(1).Value, pFrom = Top(t, "FROM", u.Length)
            If pFrom < 0 Then Return t
            Dim tbl = Regex.Match(t.Substring(pFrom + 4), "^\s*(\S+)\s+(?:AS\s+)?" & a & "\s+(?:INNER\s+)?JOIN\s+", RegexOptions.IgnoreCase)
            If Not tbl.Success Then Return t
            Dim src = pFrom + 4 + tbl.Length, pOn = Top(t, "ON", src)
            If pOn < 0 Then Return t
            Dim pWhere = Top(t, "WHERE", pOn)
            Dim cond = If(pWhere < 0, t.Substring(pOn + 2), t.Substring(pOn + 2, pWhere - pOn - 2))
            Dim sets = Regex.Replace(t.Substring(u.Length, pFrom - u.Length), "(^|,)\s*" & a & "\.", "$1 ", RegexOptions.IgnoreCase)
            Return "UPDATE " & tbl.Groups(1).Value & " " & a & " SET " & sets & " FROM " & t.Substring(src, pOn - src) &
                " WHERE (" & cond & ")" & If(pWhere < 0, "", " AND (" & t.Substring(pWhere + 5) & ")")
        End Function

        ''' <summary>Position of keyword w outside parentheses, from start on; -1 if absent.</summary>
        Private Function Top(t As String, w As String, start As Integer) As Integer
            Dim depth = 0
            For p = start To t.Length - w.Length
                Select Case t(p)
                    Case "("c : depth += 1
                    Case ")"c : depth -= 1
                    Case Else
                        If depth = 0 AndAlso String.Compare(t, p, w, 0, w.Length, True) = 0 AndAlso (p = 0 OrElse Not (Char.IsLetterOrDigit(t(p - 1)) OrElse t(p - 1) = "_"c)) AndAlso
                           (p + w.Length = t.Length OrElse Not (Char.IsLetterOrDigit(t(p + w.Length)) OrElse t(p + w.Length) = "_"c)) Then Return p
                End Select
            Next
            Return -1
        End Function
    End Module
End Namespace
