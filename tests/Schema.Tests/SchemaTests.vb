' Checks the installer's db-create.sql against the SQL written in the code of 001, 002 and 006:
' every table the code names after FROM/INTO/UPDATE, and every column in its INSERT column
' lists and UPDATE ... SET lists, must be created by the script.
Public Class SchemaTests

    ''' <summary>
    ''' Matches a VB string literal, where a doubled quote stands for one quote inside it. Group 1
    ''' is the inner text, with doubled quotes left as they are.
    ''' </summary>
    Private Shared ReadOnly Literal As New Regex("""((?:[^""]|"""")*)""")

    Private Shared Function RepoRoot() As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Walks up from the test's output folder until a folder holds 001_ElnoVik. If no ancestor
        ' has it, Parent becomes Nothing at the root and the next FullName throws.
        Do Until Directory.Exists(Path.Combine(d.FullName, "001_ElnoVik"))
            d = d.Parent
        Loop
        Return d.FullName
    End Function

    ' table name (lower case) -> its column names (lower case), as db-create.sql creates them
    Private Shared Function CreatedTables() As Dictionary(Of String, HashSet(Of String))
        Dim sql As String = File.ReadAllText(Path.Combine(RepoRoot(), "001_ElnoVik", "site", "attachments", "sql", "db-create.sql"))
        Dim tables As New Dictionary(Of String, HashSet(Of String))
        ' Splits the script into [[GO]] batches so that each CREATE TABLE is matched on its own.
        For Each chunk As String In Split(sql, "[[GO]]")
            ' The greedy body runs to the last ")" of the batch, so every column line of the table
            ' falls inside group 2.
            Dim m As Match = Regex.Match(chunk, "CREATE TABLE \[(\w+)\] \(([\s\S]*)\)")
            If m.Success Then
                ' Only lines that begin with a bracketed name count as columns, so constraint
                ' lines without a bracket at the start add nothing. A table created twice keeps
                ' its last column set.
                tables(m.Groups(1).Value.ToLower()) = New HashSet(Of String)(From c As Match In Regex.Matches(m.Groups(2).Value, "^\s*\[(\w+)\]", RegexOptions.Multiline) Select c.Groups(1).Value.ToLower())
            End If
        Next
        Return tables
    End Function

    ' "table" or "table.column" for each name the code's SQL uses, with where it was found
    Private Shared Function NamesTheCodeUses() As List(Of String)
        Dim found As New List(Of String)
        For Each part As String In {"001_ElnoVik", "002_Updateto9714", "006_JalveTec"}
            For Each f As String In Directory.GetFiles(Path.Combine(RepoRoot(), part, "src"), "*.vb", SearchOption.AllDirectories)
                Dim n As Integer = 0
                For Each line As String In File.ReadLines(f)
                    n += 1
                    ' Skips only whole-line comments; a trailing comment after code is still
                    ' scanned for literals.
                    If line.Trim().StartsWith("'") Then Continue For
                    Dim parts As List(Of String) = (From m As Match In Literal.Matches(line) Select m.Groups(1).Value).ToList()
                    ' Keeps lines that call ExecuteSQL or whose first literal opens with a SQL
                    ' verb and a space; other string lines are ignored.
                    If Not (line.Contains("ExecuteSQL(") Or (parts.Count > 0 AndAlso Regex.IsMatch(parts(0), "^(SELECT|DELETE|UPDATE|INSERT) "))) Then Continue For
                    ' the pieces between literals are VB expressions: "?" keeps them from joining names
                    Dim s As String = String.Join(" ? ", parts)
                    ' Each entry carries its file name and line number after a space, which the
                    ' test later strips off by splitting on the first space.
                    Dim at As String = " (" & Path.GetFileName(f) & ":" & n & ")"
                    For Each m As Match In Regex.Matches(s, "\b(?:FROM|INTO|UPDATE)\s+(\w+)", RegexOptions.IgnoreCase)
                        found.Add(m.Groups(1).Value & at)
                    Next
                    ' The column list allows only word characters, spaces and commas, so an INSERT
                    ' whose columns are bracketed or cut by a VB expression records no columns.
                    For Each m As Match In Regex.Matches(s, "\bINSERT\s+(?:INTO\s+)?(\w+)\s*\(([\w\s,]+)\)", RegexOptions.IgnoreCase)
                        For Each c As String In m.Groups(2).Value.Split(","c)
                            found.Add(m.Groups(1).Value & "." & c.Trim() & at)
                        Next
                    Next
                    ' The SET list is taken lazily up to WHERE or the end of the joined text. Its
                    ' name= pairs at the start or after a comma become columns.
                    For Each m As Match In Regex.Matches(s, "\bUPDATE\s+(\w+)\s+SET\s+(.*?)(?:\bWHERE\b|$)", RegexOptions.IgnoreCase)
                        For Each c As Match In Regex.Matches(m.Groups(2).Value, "(?:^|,)\s*(\w+)\s*=")
                            found.Add(m.Groups(1).Value & "." & c.Groups(1).Value & at)
                        Next
                    Next
                Next
            Next
        Next
        Return found
    End Function

    <Fact>
    Public Sub EveryTableAndColumnTheCodeWritesIsCreated()
        Dim tables As Dictionary(Of String, HashSet(Of String)) = CreatedTables()
        Dim used As List(Of String) = NamesTheCodeUses()
        ' Requires more than 1000 names so that a scan which finds nearly nothing cannot pass by
        ' having nothing to check.
        Assert.True(used.Count > 1000, "the scan found too little SQL: " & used.Count)
        Dim missing As New List(Of String)
        For Each u As String In used
            ' Drops the " (file:n)" suffix, then lower-cases the rest to match CreatedTables, and
            ' splits "table.column" into its two parts.
            Dim name() As String = u.Split(" "c)(0).ToLower().Split("."c)
            If Not tables.ContainsKey(name(0)) OrElse (name.Length = 2 AndAlso Not tables(name(0)).Contains(name(1))) Then missing.Add(u)
        Next
        ' Lists each missing name once, with the location where it was found.
        Assert.True(missing.Count = 0, "not in db-create.sql: " & String.Join(", ", missing.Distinct()))
    End Sub

End Class
