' Stand-in of the host framework: rewrites the SQL Server statements of src/ for SQLite. Only the
' forms src/ writes are handled; the rest passes unchanged.

Imports System.Text.RegularExpressions

Namespace SAFTypeLibNET

    Friend Module TSql

        Friend Function Rewrite(ByVal sql As String) As String
            sql = Regex.Replace(sql, "\s+with\s*\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bN'", "'")
            sql = Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            Dim top = Regex.Match(sql, "^\s*select\s+top\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If top.Success Then sql = "select " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
            Dim update = Regex.Match(sql, "^\s*update\s+(\w+)\s+set\s+", RegexOptions.IgnoreCase)
            If update.Success Then sql = RewriteUpdate(update.Groups(1).Value, sql.Substring(update.Length), sql)
            Return sql
        End Function

        ''' <summary>
        ''' "UPDATE a SET c = e, … FROM table a … WHERE w" becomes an UPDATE of table whose new values
        ''' come from the same FROM and WHERE, matched by rowid.
        ''' </summary>
        Private Function RewriteUpdate(ByVal [alias] As String, ByVal rest As String, ByVal sql As String) As String
            Dim flat = Flatten(rest)
            Dim fromAt = KeywordAt(flat, "from")
            If fromAt < 0 Then Return sql
            Dim whereAt = KeywordAt(flat, "where", fromAt)
            Dim fromPart = If(whereAt < 0, rest.Substring(fromAt + 4), rest.Substring(fromAt + 4, whereAt - fromAt - 4))
            Dim wherePart = If(whereAt < 0, "1=1", rest.Substring(whereAt + 5))
            Dim table = Regex.Match(Flatten(fromPart), "\b(\w+)\s+(?:as\s+)?" & [alias] & "\b(?!\s*\.)", RegexOptions.IgnoreCase).Groups(1).Value
            Dim columns As New List(Of String), values As New List(Of String)
            Dim setPart = rest.Substring(0, fromAt), start = 0
            For Each comma In CommasOf(flat.Substring(0, fromAt)).Append(fromAt)
                Dim assignment = setPart.Substring(start, comma - start)
                Dim eq = assignment.IndexOf("="c)
                columns.Add(Regex.Replace(assignment.Substring(0, eq).Trim(), "^" & [alias] & "\.", "", RegexOptions.IgnoreCase))
                values.Add(assignment.Substring(eq + 1).Trim())
                start = comma + 1
            Next
            Return "UPDATE " & table & " SET (" & String.Join(", ", columns) & ") = (SELECT " & String.Join(", ", values) &
                " FROM " & fromPart & " WHERE " & [alias] & ".rowid = " & table & ".rowid AND (" & wherePart & "))" &
                " WHERE rowid IN (SELECT " & [alias] & ".rowid FROM " & fromPart & " WHERE " & wherePart & ")"
        End Function

        ''' <summary>
        ''' The text with everything inside brackets or quotes blanked, so that only the top level
        ''' shows; positions stay the same.
        ''' </summary>
        Private Function Flatten(ByVal text As String) As String
            Dim chars = text.ToCharArray()
            Dim depth = 0, quoted = False
            For i = 0 To chars.Length - 1
                Dim c = chars(i)
                If c = "'"c Then
                    quoted = Not quoted
                ElseIf Not quoted AndAlso c = "("c Then
                    depth += 1
                ElseIf Not quoted AndAlso c = ")"c Then
                    depth -= 1
                    chars(i) = " "c
                End If
                If quoted OrElse depth > 0 Then chars(i) = " "c
            Next
            Return New String(chars)
        End Function

        Private Function KeywordAt(ByVal flat As String, ByVal keyword As String, Optional ByVal start As Integer = 0) As Integer
            Dim found = New Regex("\b" & keyword & "\b", RegexOptions.IgnoreCase).Match(flat, start)
            Return If(found.Success, found.Index, -1)
        End Function

        Private Function CommasOf(ByVal flat As String) As IEnumerable(Of Integer)
            Return Enumerable.Range(0, flat.Length).Where(Function(i) flat(i) = ","c)
        End Function

    End Module

End Namespace
