' Stands in for SQL Server: a test/run stand-in over SQLite, not the real server.
' Rewrites the T-SQL that the product builds into SQLite's. Only the constructs the product uses
' are handled; text inside string literals is never touched.
Imports System.Collections.Generic
Imports System.Text
Imports System.Text.RegularExpressions

Public NotInheritable Class TSql

    Private Sub New()
    End Sub

    Private Const Mark As Char = ChrW(1)
    Private Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant
    Private Shared ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "OUTER", "JOIN", "ON", "WHERE", "GROUP", "ORDER", "UNION", "SET"}

    ''' <summary>The scheduler's own tables ({db}.fxorders and so on): they belong to that outside
    ''' system, so the stand-in creates them when their database is first attached.</summary>
    Public Const SchedulerSchema As String =
        "CREATE TABLE IF NOT EXISTS {db}.fxorders (fbatch varchar(50), forder varchar(50), faction varchar(4), fdescr varchar(255), fpnumb varchar(50), fextorder varchar(50), fstorage int, fcusord int, fcntpart int, fstatus varchar(4), ftype varchar(4), frqqty float, fdoneqty float, fcredate datetime, frqduedate datetime, fplduedate datetime, finsdate datetime, fupddate datetime, fupduser varchar(50), fplstdate datetime, frqstdate datetime);" &
        "CREATE TABLE IF NOT EXISTS {db}.fxdemands (fbatch varchar(50), forder varchar(50), faction varchar(4), foperatn int, fpnumb varchar(50), fstorage int, fsequence int, frqqty float, fusedqty float, fplduedate datetime);" &
        "CREATE TABLE IF NOT EXISTS {db}.fxjobs (fbatch varchar(50), forder varchar(50), faction varchar(4), foperatn int, fdescr varchar(255), fasswrkcnt int, frqqty float, fdoneqty float, fmacsettime float, fmacwrktime float, fplstdate datetime, fplduedate datetime);" &
        "CREATE TABLE IF NOT EXISTS {db}.fxbatches (fbatch varchar(50), faction varchar(4), ftype varchar(4), fstatus varchar(4))"

    ''' <summary>Rewrites T-SQL text (one or more ';'-separated statements) into SQLite's.</summary>
    Public Shared Function Translate(sql As String) As String
        If String.IsNullOrEmpty(sql) Then Return sql
        Dim lits As New List(Of String)
        Dim masked As String = MaskLiterals(sql, lits)
        Dim parts As New List(Of String)
        For Each stmt As String In SplitTop(masked, ";"c)
            parts.Add(TranslateStatement(stmt, lits))
        Next
        Return Unmask(String.Join(";", parts), lits)
    End Function

    ''' <summary>The databases named by three-part names db.dbo.table in the text.</summary>
    Public Shared Function ThreePartDatabases(sql As String) As List(Of String)
        Dim result As New List(Of String)
        If String.IsNullOrEmpty(sql) Then Return result
        Dim masked As String = MaskLiterals(sql, New List(Of String))
        For Each m As Match In Regex.Matches(masked, "(?<![\w.])(\w+)\s*\.\s*dbo\s*\.\s*\w+", Opt)
            If Not result.Contains(m.Groups(1).Value) Then result.Add(m.Groups(1).Value)
        Next
        Return result
    End Function

    ''' <summary>Splits a script into statements at ';' (outside literals), dropping '--'
    ''' comment lines, GO lines and blank statements.</summary>
    Public Shared Function SplitScript(script As String) As List(Of String)
        Dim sb As New StringBuilder()
        For Each line As String In script.Replace(vbCr, "").Split(ChrW(10))
            Dim t As String = line.Trim()
            If t.StartsWith("--") Then Continue For
            ' A GO line with a repeat count, which sqlcmd accepts, is not recognised here: the
            ' whole line stays in the statement text.
            If t.Equals("GO", StringComparison.OrdinalIgnoreCase) Then sb.Append(";"c) : Continue For
            sb.Append(line).Append(ChrW(10))
        Next
        Dim lits As New List(Of String)
        Dim result As New List(Of String)
        For Each stmt As String In SplitTop(MaskLiterals(sb.ToString(), lits, False), ";"c)
            If stmt.Trim().Length > 0 Then result.Add(Unmask(stmt.Trim(), lits))
        Next
        Return result
    End Function

    ' ---------------------------------------------------------------------------------------------

    Private Shared Function TranslateStatement(s As String, lits As List(Of String)) As String
        ' Bare or EXEC stored-procedure calls are answered by the stand-in's own SQL.
        Dim proc As Match = Regex.Match(s, "^\s*(?:EXEC(?:UTE)?\s+)?(?:dbo\.)?(bussp_\w+)(.*)$", Opt Or RegexOptions.Singleline)
        If proc.Success Then
            Dim args As New List(Of String)
            If proc.Groups(2).Value.Trim().Length > 0 Then
                For Each a As String In SplitTop(proc.Groups(2).Value, ","c)
                    args.Add(a.Trim())
                Next
            End If
            Return Procedures.Answer(proc.Groups(1).Value, args, lits)
        End If

        ' A case-sensitive collation (Latin1_General_CS_AS) becomes BINARY; any other is dropped.
        s = Regex.Replace(s, "\s+COLLATE\s+\w*_CS_\w*", " COLLATE BINARY", Opt)
        ' A dropped collation leaves comparisons to the column's own collation or to SQLite's
        ' default BINARY, which is case-sensitive, whereas SQL Server keeps the collation that was
        ' named.
        s = Regex.Replace(s, "\s+COLLATE\s+(?!BINARY\b)\w+", "", Opt)
        s = Regex.Replace(s, "(?<![\w.])(\w+)\s*\.\s*dbo\s*\.\s*(\w+)", "$1.$2", Opt)
        ' SQLite's datetime gives local time as text to the whole second, while SQL Server's
        ' getdate returns a datetime value with fractional seconds.
        s = Regex.Replace(s, "\bgetdate\s*\(\s*\)", "datetime('now','localtime')", Opt)
        ' SQLite's IFNULL returns the replacement with its own type, while SQL Server's ISNULL
        ' converts it to the type of the first argument.
        s = Regex.Replace(s, "(?<![\w.])isnull\s*\(", "IFNULL(", Opt)
        ' SQLite's substr counts a negative start from the end of the string, whereas SQL Server's
        ' SUBSTRING treats it as positions before the first character.
        s = Regex.Replace(s, "(?<![\w.])substring\s*\(", "substr(", Opt)
        s = RewriteCalls(s, "DATEADD", AddressOf DateAdd)
        s = RewriteCalls(s, "LEFT", Function(a) "substr(" & a(0) & ", 1, " & a(1) & ")")
        s = RewriteCalls(s, "RIGHT", Function(a) "substr(" & a(0) & ", -(" & a(1) & "))")
        s = RewriteTop(s)
        If Regex.IsMatch(s, "^\s*UPDATE\s", Opt) Then s = RewriteUpdate(s)
        If Regex.IsMatch(s, "^\s*CREATE\s+TABLE\s", Opt) Then s = RewriteCreateTable(s)
        Return s
    End Function

    ''' <summary>DATEADD(unit, n, x) as SQLite date arithmetic, in the 'yyyy-MM-dd HH:mm:ss' form.</summary>
    Private Shared Function DateAdd(a As List(Of String)) As String
        Dim unit As String = a(0).Trim().ToLowerInvariant()
        Dim n As String = a(1).Trim()
        Dim word As String
        Select Case unit
            Case "d", "dd", "day", "dy", "y", "dayofyear", "dw", "weekday" : word = "days"
            Case "wk", "ww", "week" : word = "days" : n = "(" & n & ") * 7"
            Case "m", "mm", "month" : word = "months"
            Case "q", "qq", "quarter" : word = "months" : n = "(" & n & ") * 3"
            Case "yy", "yyyy", "year" : word = "years"
            Case "hh", "hour" : word = "hours"
            Case "mi", "n", "minute" : word = "minutes"
            Case "ss", "s", "second" : word = "seconds"
            ' Units that SQL Server also accepts, such as millisecond, microsecond and nanosecond,
            ' are refused here with NotSupportedException.
            Case Else : Throw New NotSupportedException("DATEADD unit " & unit)
        End Select
        Return "datetime(" & a(2).Trim() & ", (" & n & ") || ' " & word & "')"
    End Function

    ''' <summary>SELECT [DISTINCT] TOP n ... becomes ... LIMIT n, at the end of that SELECT (before
    ''' the closing parenthesis of a subquery); a TOP in front of a UNION member is wrapped in a
    ''' subquery.</summary>
    Private Shared Function RewriteTop(s As String) As String
        ' Only a literal count is matched, so TOP with a variable or an expression reaches SQLite
        ' unchanged, while SQL Server accepts both.
        Dim re As New Regex("\bSELECT(\s+DISTINCT)?\s+TOP\s*\(?\s*(\d+)\s*\)?\s+", Opt)
        Do
            Dim ms As MatchCollection = re.Matches(s)
            If ms.Count = 0 Then Return s
            Dim m As Match = ms(ms.Count - 1)
            Dim head As String = "SELECT" & m.Groups(1).Value & " "
            Dim bodyStart As Integer = m.Index + m.Length
            Dim depth As Integer = 0, i As Integer = bodyStart, compound As Boolean = False
            While i < s.Length
                Dim c As Char = s(i)
                If c = "("c Then
                    depth += 1
                ElseIf c = ")"c Then
                    If depth = 0 Then Exit While
                    depth -= 1
                ElseIf depth = 0 AndAlso (i = 0 OrElse Not IsWordChar(s(i - 1))) AndAlso
                        Regex.IsMatch(s.Substring(i), "^(UNION|EXCEPT|INTERSECT)\b", Opt) Then
                    compound = True : Exit While
                End If
                i += 1
            End While
            ' A TOP on the member after a UNION is wrapped as well.
            Dim back As Integer = 0
            For k As Integer = m.Index - 1 To 0 Step -1
                If s(k) = ")"c Then
                    back += 1
                ElseIf s(k) = "("c Then
                    If back = 0 Then Exit For
                    back -= 1
                ElseIf back = 0 AndAlso (k = 0 OrElse Not IsWordChar(s(k - 1))) AndAlso
                        Regex.IsMatch(s.Substring(k), "^(UNION|EXCEPT|INTERSECT)\b", Opt) Then
                    compound = True : Exit For
                End If
            Next
            Dim body As String = s.Substring(bodyStart, i - bodyStart).TrimEnd()
            Dim repl As String = head & body & " LIMIT " & m.Groups(2).Value
            If compound Then repl = "SELECT * FROM (" & repl & ") "
            s = s.Substring(0, m.Index) & repl & If(compound, "", " ") & s.Substring(i)
        Loop
    End Function

    ''' <summary>T-SQL's UPDATE t SET ... FROM ... WHERE ..., where FROM may repeat t (same row),
    ''' becomes UPDATE t SET col = __s.eN FROM (SELECT t.rowid, exprs FROM ... WHERE ...) __s
    ''' WHERE t.rowid = __s.__rid: the original FROM and WHERE run unchanged as a SELECT.
    ''' Table-qualified SET targets lose their qualifier.</summary>
    Private Shared Function RewriteUpdate(s As String) As String
        Dim head As Match = Regex.Match(s, "^\s*UPDATE\s+([\w.]+)\s+SET\s", Opt)
        If Not head.Success Then Return s
        Dim target As String = head.Groups(1).Value
        Dim setStart As Integer = head.Index + head.Length
        Dim fromAt As Integer = FindTop(s, "FROM", setStart)
        Dim setEnd As Integer = If(fromAt < 0, FindTop(s, "WHERE", setStart), fromAt)
        If setEnd < 0 Then setEnd = s.Length
        Dim items As New List(Of String()) ' column, expression
        For Each item As String In SplitTop(s.Substring(setStart, setEnd - setStart), ","c)
            Dim eq As Integer = item.IndexOf("="c)
            Dim col As String = item.Substring(0, eq).Trim()
            If col.Contains(".") Then col = col.Substring(col.LastIndexOf("."c) + 1)
            items.Add(New String() {col, item.Substring(eq + 1).Trim()})
        Next
        If fromAt < 0 Then
            Dim sb As New StringBuilder("UPDATE " & target & " SET ")
            For k As Integer = 0 To items.Count - 1
                sb.Append(If(k > 0, ", ", "")).Append(items(k)(0)).Append(" = ").Append(items(k)(1))
            Next
            Return sb.Append(" ").Append(s.Substring(setEnd)).ToString()
        End If

        Dim whereAt As Integer = FindTop(s, "WHERE", fromAt + 4)
        Dim fromText As String = s.Substring(fromAt + 4, If(whereAt < 0, s.Length, whereAt) - fromAt - 4)
        Dim whereText As String = If(whereAt < 0, "", s.Substring(whereAt))
        Dim realTable As String = target, rowRef As String = Nothing
        Dim esc As String = Regex.Escape(target)
        Dim asTable As Match = Regex.Match(fromText, "(?<![\w.])" & esc & "(?![\w.])(?:\s+(?:AS\s+)?(\w+))?", Opt)
        If asTable.Success Then
            rowRef = target
            If asTable.Groups(1).Success AndAlso Not Keywords.Contains(asTable.Groups(1).Value) Then rowRef = asTable.Groups(1).Value
        Else
            Dim asAlias As Match = Regex.Match(fromText, "(?<![\w.])([\w.]+)\s+(?:AS\s+)?" & esc & "(?![\w.])", Opt)
            If asAlias.Success AndAlso Not Keywords.Contains(asAlias.Groups(1).Value) Then
                realTable = asAlias.Groups(1).Value : rowRef = target
            End If
        End If

        Dim out As New StringBuilder("UPDATE " & realTable & " SET ")
        If rowRef Is Nothing Then
            ' The target is not in FROM: SQLite's own UPDATE ... FROM joins it the same way.
            For k As Integer = 0 To items.Count - 1
                out.Append(If(k > 0, ", ", "")).Append(items(k)(0)).Append(" = ").Append(items(k)(1))
            Next
            Return out.Append(" FROM ").Append(fromText).Append(" ").Append(whereText).ToString()
        End If
        Dim sel As New StringBuilder("SELECT " & rowRef & ".rowid AS __rid")
        For k As Integer = 0 To items.Count - 1
            out.Append(If(k > 0, ", ", "")).Append(items(k)(0)).Append(" = __s.__e").Append(k)
            sel.Append(", (").Append(items(k)(1)).Append(") AS __e").Append(k)
        Next
        sel.Append(" FROM ").Append(fromText).Append(" ").Append(whereText)
        Return out.Append(" FROM (").Append(sel.ToString()).Append(") AS __s WHERE ").Append(realTable).Append(".rowid = __s.__rid").ToString()
    End Function

    ''' <summary>Every text column gets the SQLSERVER collation; int IDENTITY becomes an
    ''' INTEGER PRIMARY KEY AUTOINCREMENT; (max) lengths are dropped.</summary>
    Private Shared Function RewriteCreateTable(s As String) As String
        ' SQLite does not enforce declared lengths, so a value longer than varchar(n) is stored
        ' whole where SQL Server would reject or truncate it.
        s = Regex.Replace(s, "\(\s*max\s*\)", "", Opt)
        ' The IDENTITY seed and increment are discarded, because AUTOINCREMENT counts from one in
        ' steps of one; a table declared with another seed or step numbers its rows differently
        ' than on SQL Server.
        s = Regex.Replace(s, "\b(?:big|small|tiny)?int(?:eger)?\s+IDENTITY\s*(?:\(\s*\d+\s*,\s*\d+\s*\))?(?:\s+NOT\s+NULL)?(?:\s+PRIMARY\s+KEY)?",
                          "INTEGER PRIMARY KEY AUTOINCREMENT", Opt)
        s = Regex.Replace(s, "(?<=[\s(,]\w+\s+)(n?varchar|n?char|n?text)\b(\s*\(\s*\d+\s*\))?", "$0 COLLATE SQLSERVER", Opt)
        Return s
    End Function

    ' ---------------------------------------------------------------------------------------------

    Private Shared Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c
    End Function

    ''' <summary>Replaces each string literal by Mark index Mark (and drops T-SQL's N prefix).</summary>
    Private Shared Function MaskLiterals(s As String, lits As List(Of String), Optional dropN As Boolean = True) As String
        Dim sb As New StringBuilder()
        Dim i As Integer = 0
        While i < s.Length
            If s(i) = "'"c Then
                Dim j As Integer = i + 1
                While j < s.Length
                    If s(j) = "'"c Then
                        If j + 1 < s.Length AndAlso s(j + 1) = "'"c Then j += 2 : Continue While
                        Exit While
                    End If
                    j += 1
                End While
                If dropN AndAlso sb.Length > 0 AndAlso (sb(sb.Length - 1) = "N"c OrElse sb(sb.Length - 1) = "n"c) AndAlso
                        (sb.Length = 1 OrElse Not IsWordChar(sb(sb.Length - 2))) Then sb.Length -= 1
                lits.Add(s.Substring(i, Math.Min(j + 1, s.Length) - i))
                sb.Append(Mark).Append(lits.Count - 1).Append(Mark)
                i = j + 1
            Else
                sb.Append(s(i))
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    Friend Shared Function Unmask(s As String, lits As List(Of String)) As String
        Return Regex.Replace(s, Mark & "(\d+)" & Mark, Function(m) lits(Integer.Parse(m.Groups(1).Value)))
    End Function

    ''' <summary>Splits at <paramref name="sep"/> outside parentheses (literals are masked).</summary>
    Private Shared Function SplitTop(s As String, sep As Char) As List(Of String)
        Dim result As New List(Of String)
        Dim depth As Integer = 0, start As Integer = 0
        For i As Integer = 0 To s.Length - 1
            If s(i) = "("c Then
                depth += 1
            ElseIf s(i) = ")"c Then
                depth -= 1
            ElseIf s(i) = sep AndAlso depth = 0 Then
                result.Add(s.Substring(start, i - start)) : start = i + 1
            End If
        Next
        result.Add(s.Substring(start))
        Return result
    End Function

    ''' <summary>Index of keyword <paramref name="word"/> outside parentheses, from start, or -1.</summary>
    Private Shared Function FindTop(s As String, word As String, start As Integer) As Integer
        Dim depth As Integer = 0
        For i As Integer = start To s.Length - 1
            Dim c As Char = s(i)
            If c = "("c Then
                depth += 1
            ElseIf c = ")"c Then
                depth -= 1
            ElseIf depth = 0 AndAlso (i = 0 OrElse Not IsWordChar(s(i - 1))) AndAlso
                    String.Compare(s, i, word, 0, word.Length, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
                    (i + word.Length >= s.Length OrElse Not IsWordChar(s(i + word.Length))) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>Rewrites every call name(args) (innermost last-first) with <paramref name="fn"/>.</summary>
    Private Shared Function RewriteCalls(s As String, name As String, fn As Func(Of List(Of String), String)) As String
        Dim re As New Regex("(?<![\w.])" & name & "\s*\(", Opt)
        Do
            Dim ms As MatchCollection = re.Matches(s)
            If ms.Count = 0 Then Return s
            Dim m As Match = ms(ms.Count - 1)
            Dim open As Integer = m.Index + m.Length - 1
            Dim depth As Integer = 0, close As Integer = -1
            For i As Integer = open To s.Length - 1
                If s(i) = "("c Then depth += 1
                If s(i) = ")"c Then depth -= 1 : If depth = 0 Then close = i : Exit For
            Next
            If close < 0 Then Return s
            s = s.Substring(0, m.Index) & fn(SplitTop(s.Substring(open + 1, close - open - 1), ","c)) & s.Substring(close + 1)
        Loop
    End Function
End Class
