' Part of the SQL Server stand-in: turns the T-SQL the library sends into MariaDB statements, and
' MariaDB errors into SQL Server's numbers and message shapes.
Module TSql
    Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    ReadOnly StmtStart As New Regex("\G[ \t\r\n]*select\b", Opts)
    ReadOnly Continues As New Regex("(\b(union|all|into|as|and|or|not|in|exists|then|else|from|where|by|on|join|select|values)|[,(=<>+\-*/)])\s*$", Opts)

    ' Splits a batch into statements (at ";" and at line breaks that start a new statement) and rewrites each.
    Function Translate(sql As String) As List(Of String)
        Dim lits As New List(Of String)
        Dim s = Regex.Replace(sql, "'(?:[^']|'')*'", Function(m)
                                                         lits.Add(m.Value)
                                                         Return ChrW(1) & (lits.Count - 1) & ChrW(2)
                                                     End Function)
        Dim res As New List(Of String), depth = 0, start = 0
        For i = 0 To s.Length
            Dim c = If(i < s.Length, s(i), ";"c)
            If c = "("c Then depth += 1
            If c = ")"c Then depth -= 1
            If depth <= 0 AndAlso (c = ";"c OrElse (c = vbLf AndAlso StmtStart.IsMatch(s, i + 1) AndAlso Not Continues.IsMatch(s.Substring(start, i - start)))) Then
                Dim stmt = s.Substring(start, i - start).Trim()
                start = i + 1
                If stmt = "" Then Continue For
                stmt = Rewrite(stmt)
                res.Add(Regex.Replace(stmt, ChrW(1) & "(\d+)" & ChrW(2), Function(m) lits(CInt(m.Groups(1).Value))))
            End If
        Next
        Return res
    End Function

    Function Rewrite(s As String) As String
        s = Regex.Replace(s, "(?<![`\w])(#+\w+)", "`$1`")
        s = RewriteCalls(s, "convert", Function(a) If(a.Count = 3 AndAlso a(2) = "111", $"DATE_FORMAT({a(1)}, '%Y/%m/%d')", Nothing))
        s = RewriteCalls(s, "dateadd", Function(a) If(a.Count <> 3, Nothing, $"DATE_ADD({a(2)}, INTERVAL ({a(1)}) DAY)"))
        s = AliasCase(s)
        Dim m = Regex.Match(s, "^select\s+(.*?)\s+into\s+(`#+\w+`)\s+(from\b.*)$", Opts)
        If m.Success Then s = $"CREATE TEMPORARY TABLE {m.Groups(2).Value} AS SELECT {m.Groups(1).Value} {m.Groups(3).Value}"
        Return s
    End Function

    ' Rewrites every call name(args) from the innermost out; f returns Nothing to keep a call as it is.
    Function RewriteCalls(s As String, name As String, f As Func(Of List(Of String), String)) As String
        Dim calls = Regex.Matches(s, "\b" & name & "\s*\(", Opts)
        For k = calls.Count - 1 To 0 Step -1
            Dim st = calls(k).Index, i = st + calls(k).Length, a = i, depth = 0
            Dim args As New List(Of String)
            While i < s.Length
                Dim c = s(i)
                If c = ")"c AndAlso depth = 0 Then Exit While
                If c = "("c Then depth += 1
                If c = ")"c Then depth -= 1
                If c = ","c AndAlso depth = 0 Then args.Add(s.Substring(a, i - a).Trim()) : a = i + 1
                i += 1
            End While
            If i >= s.Length Then Continue For
            args.Add(s.Substring(a, i - a).Trim())
            Dim r = f(args)
            If r IsNot Nothing Then s = s.Substring(0, st) & r & s.Substring(i + 1)
        Next
        Return s
    End Function

    ' "Name = case ... end" as an item of a select list becomes "case ... end AS Name".
    Function AliasCase(s As String) As String
        Dim items = Regex.Matches(s, "(?<=(\bselect|,)\s*)(\w+)\s*=\s*(?=case\b)", Opts)
        For k = items.Count - 1 To 0 Step -1
            Dim m = items(k)
            Dim kw = Regex.Matches(s.Substring(0, m.Index), "\b(select|set|where|on|having|values|from)\b", Opts)
            If kw.Count = 0 OrElse Not kw(kw.Count - 1).Value.Equals("select", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim depth = 0, pos = m.Index + m.Length
            For Each w As Match In Regex.Matches(s.Substring(pos), "\b(case|end)\b", Opts)
                depth += If(w.Value.Equals("case", StringComparison.OrdinalIgnoreCase), 1, -1)
                If depth = 0 Then
                    Dim e = pos + w.Index + w.Length
                    s = s.Substring(0, m.Index) & s.Substring(pos, e - pos) & " AS " & m.Groups(2).Value & s.Substring(e)
                    Exit For
                End If
            Next
        Next
        Return s
    End Function

    ' SQL Server's number, message and severity for a MariaDB error. The messages for 547 and 515 keep
    ' the shape ErrorCatch cuts table and column names out of.
    Function MapError(number As Integer, message As String, sql As String) As (Number As Integer, Message As String, Severity As Byte)
        Dim verb = Regex.Match(sql, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant()
        Dim table = Regex.Match(sql, "\b(?:into|update|from)\s+`?(\w+)", Opts).Groups(1).Value
        Dim m As Match
        Select Case number
            Case 1062
                m = Regex.Match(message, "entry '(.*)' for key '([^']*)'")
                Return (2627, $"違反 PRIMARY KEY 條件約束 '{m.Groups(2).Value}'。無法在物件 'dbo.{table}' 中插入重複的索引鍵。重複的索引鍵值是 ({m.Groups(1).Value})。", 14)
            Case 1451, 1452
                ' A delete names the referencing table and column, an insert or update the referenced ones.
                m = Regex.Match(message, "`([^`]*)`\.`([^`]*)`, CONSTRAINT `([^`]*)` FOREIGN KEY \(`([^`]*)`\) REFERENCES `([^`]*)` \(`([^`]*)`")
                Dim t = If(number = 1451, 2, 5), c = If(number = 1451, 4, 6)
                Return (547, $"{verb} 陳述式與 {If(number = 1451, "REFERENCE", "FOREIGN KEY")} 條件約束 ""{m.Groups(3).Value}"" 衝突。" &
                        $"衝突發生在資料庫 ""{m.Groups(1).Value}""，資料表 '{m.Groups(t).Value}', column '{m.Groups(c).Value}'。陳述式已經結束。", 16)
            Case 1048, 1364
                m = Regex.Match(message, "'([^']*)'")
                Return (515, $"無法插入 NULL 值到資料行 '{m.Groups(1).Value}'，資料表 'ACC.dbo.{table}'; 資料行不得有 Null。{verb} 失敗。", 16)
            Case Else : Return (If(number > 0, number, 50000), message, 16)
        End Select
    End Function
End Module
