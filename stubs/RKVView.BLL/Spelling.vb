' Part of the stand-in for the host's data access. SQL Server hands back each result column as the
' query's select list writes it (alias or name), and for * as the table's DDL spells it; PostgreSQL
' folds unquoted names to lower case. This gives the columns of a result SQL Server's spelling, read
' from the query text and from the schema files embedded in this assembly (src/Sql,
' stubs/db/host-tables.sql).
Imports System.Text.RegularExpressions

Namespace ISH.XMLStructure
    Friend Module Spelling
        Private Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Private ReadOnly Tables As Dictionary(Of String, List(Of String)) = ReadSchema()

        ''' <summary>
        ''' Renames the columns of dt by position to the names SQL Server would give the result of sql.
        ''' A column without a name in the query (an expression without alias) keeps its name; so do
        ''' all columns where the select list names a table the schema files do not hold.
        ''' </summary>
        Public Sub Respell(dt As DataTable, sql As String)
            Dim names As List(Of String) = Columns(sql)
            If names Is Nothing OrElse names.Count <> dt.Columns.Count Then Return
            Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To names.Count - 1
                Dim name As String = If(names(i), dt.Columns(i).ColumnName), unique As String = name, n As Integer = 0
                ' As a data adapter does, a repeated name gets a number.
                While used.Contains(unique)
                    n += 1
                    unique = name & n
                End While
                used.Add(unique)
                names(i) = unique
                dt.Columns(i).ColumnName = ChrW(0) & i
            Next
            For i As Integer = 0 To names.Count - 1
                dt.Columns(i).ColumnName = names(i)
            Next
        End Sub

        ''' <summary>
        ''' The names of the first select list of sql, with * and alias.* expanded from the tables and
        ''' derived tables after its FROM; Nothing where a table is unknown.
        ''' </summary>
        Private Function Columns(sql As String) As List(Of String)
            Dim masked As String = Mask(sql)
            Dim sel As Match = Regex.Match(masked, "\bselect\s+(?:distinct\s+)?(?:top\s+\d+\s+)?(.*?)\bfrom\b", Options)
            If Not sel.Success Then Return Nothing
            Dim rest As String = masked.Substring(sel.Index + sel.Length)
            Dim union As Match = Regex.Match(rest, "\bunion\b", Options)
            If union.Success Then rest = rest.Substring(0, union.Index)
            Dim sources As New List(Of KeyValuePair(Of String, List(Of String)))
            For Each m As Match In Regex.Matches("from " & rest, "\b(?:from|join)\s+(?:(\w+)|(\(\s*\)))(?:\s+(?:as\s+)?(?!(?:on|left|right|inner|outer|full|cross|join|where|group|order|having)\b)(\w+))?", Options)
                Dim cols As List(Of String) = Nothing
                If m.Groups(1).Success Then
                    Tables.TryGetValue(m.Groups(1).Value, cols)
                Else
                    Dim start As Integer = sel.Index + sel.Length + m.Groups(2).Index - "from ".Length + 1
                    cols = Columns(sql.Substring(start, m.Groups(2).Length - 2))
                End If
                sources.Add(New KeyValuePair(Of String, List(Of String))(If(m.Groups(3).Success, m.Groups(3).Value, m.Groups(1).Value), cols))
            Next
            Dim list As Group = sel.Groups(1)
            Dim result As New List(Of String)
            For Each item As String In SplitTop(sql.Substring(list.Index, list.Length), masked.Substring(list.Index, list.Length))
                Dim star As Match = Regex.Match(item, "^(?:(\w+)\.)?\*$")
                If star.Success Then
                    For Each source In sources
                        If star.Groups(1).Success AndAlso Not String.Equals(source.Key, star.Groups(1).Value, StringComparison.OrdinalIgnoreCase) Then Continue For
                        If source.Value Is Nothing Then Return Nothing
                        result.AddRange(source.Value)
                    Next
                Else
                    Dim name As Match = Regex.Match(item, "(?:^(?:\w+\.)?|[\w)']\s+)(\w+)$")
                    result.Add(If(name.Success, name.Groups(1).Value, Nothing))
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Blanks string literals and whatever stands inside parentheses, so that only the query's own
        ''' level is left, at the same positions.
        ''' </summary>
        Private Function Mask(sql As String) As String
            Dim chars As Char() = sql.ToCharArray
            Dim depth As Integer = 0, inString As Boolean = False
            For i As Integer = 0 To chars.Length - 1
                Dim c As Char = sql(i)
                If inString OrElse c = "'"c Then
                    If c = "'"c Then inString = Not inString
                    chars(i) = " "c
                ElseIf c = "("c Then
                    If depth > 0 Then chars(i) = " "c
                    depth += 1
                ElseIf c = ")"c Then
                    depth -= 1
                    If depth > 0 Then chars(i) = " "c
                ElseIf depth > 0 Then
                    chars(i) = " "c
                End If
            Next
            Return New String(chars)
        End Function

        Private Function SplitTop(text As String, masked As String) As List(Of String)
            Dim parts As New List(Of String)
            Dim start As Integer = 0
            For i As Integer = 0 To masked.Length
                If i = masked.Length OrElse masked(i) = ","c Then
                    parts.Add(text.Substring(start, i - start).Trim)
                    start = i + 1
                End If
            Next
            Return parts
        End Function

        Private Function ReadSchema() As Dictionary(Of String, List(Of String))
            Dim result As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
            Dim asm As Reflection.Assembly = GetType(Spelling).Assembly
            For Each resource As String In asm.GetManifestResourceNames().Where(Function(n) n.EndsWith(".sql"))
                Using reader As New IO.StreamReader(asm.GetManifestResourceStream(resource))
                    For Each m As Match In Regex.Matches(reader.ReadToEnd, "create table (\w+) \((.*?)\);", Options)
                        Dim body As String = m.Groups(2).Value
                        result(m.Groups(1).Value) = SplitTop(body, Mask(body)).Select(Function(c) Regex.Match(c, "\w+").Value).ToList
                    Next
                End Using
            Next
            Return result
        End Function
    End Module
End Namespace
