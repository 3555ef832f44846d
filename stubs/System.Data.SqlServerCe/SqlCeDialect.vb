' Stands in for SQL Server Compact's SQL dialect (System.Data.SqlServerCe): rewrites its statements and values for SQLite.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace System.Data.SqlServerCe

    ''' <summary>Turns SQL CE statement text into SQLite's, and parameter values into SQLite's storage.</summary>
    Friend Module SqlCeDialect

        ''' <summary>Dates are stored as text in this one sortable form.</summary>
        Friend Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

        Private Const IC As RegexOptions = RegexOptions.IgnoreCase
        Private Const SqlNow As String = "(strftime('%Y-%m-%d %H:%M:%f','now','localtime'))"
        Private Const CharCast As String = "cast\s*\(\s*[\w\.\[\]]+\s+as\s+n?(?:var)?char\s*(?:\(\s*\d+\s*\))?\s*\)"
        Private Const TypeNames As String = "bigint|int|smallint|tinyint|bit|float|real|money|numeric|decimal|datetime|nvarchar|nchar|ntext|varchar|char|text|image|varbinary|binary|uniqueidentifier"

        ''' <summary>The SQLite text of one SQL CE statement.</summary>
        Friend Function Translate(ByVal sql As String) As String
            ' String literals become '0', '1', ... while the rules run, so no rule touches their text.
            Dim aLiterals As New List(Of String)
            Dim s As String = Regex.Replace(sql, "'(?:[^']|'')*'", Function(x)
                                                                      aLiterals.Add(x.Value)
                                                                      Return "'" & (aLiterals.Count - 1).ToString() & "'"
                                                                  End Function)
            If Regex.IsMatch(s, "\bdouble\s*\(", IC) Then
                Throw New SqlCeException("The specified data type is not valid. [ Data type (if known) = double ]", 25580)
            End If

            ' Storage options, schema names and index kinds SQLite has no use for.
            s = Regex.Replace(s, "\[dbo\]\.|\bdbo\.|\bON\s+\[PRIMARY\]|\bWITH\s*\([^()]*\)|\bWITH\s+VALUES\b|\b(NON)?CLUSTERED\b", "", IC)
            s = Regex.Replace(s, "(?<=[\w\]]\s+)\[(" & TypeNames & ")\]", "$1", IC)
            s = Regex.Replace(s, "\b(n?varchar|varbinary)\s*\(\s*max\s*\)", "$1", IC)

            ' [Id] int IDENTITY(1,1) becomes SQLite's autoincrement key; the table's own PRIMARY KEY (Id) goes.
            Dim m As Match = Regex.Match(s, "(\[?(\w+)\]?\s+)int\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", IC)
            If m.Success Then
                s = s.Substring(0, m.Index) & m.Groups(1).Value & "INTEGER PRIMARY KEY AUTOINCREMENT" & s.Substring(m.Index + m.Length)
                s = Regex.Replace(s, ",\s*(CONSTRAINT\s+\S+\s+)?PRIMARY\s+KEY\s*\(\s*\[?" & m.Groups(2).Value & "\]?(\s+ASC)?\s*\)|(?<=AUTOINCREMENT(\s+NOT\s+NULL)?)\s+PRIMARY\s+KEY", "", IC)
            End If

            ' Text columns compare and sort without case, as in SQL CE.
            If Regex.IsMatch(s, "^\s*(CREATE\s+TABLE|ALTER\s+TABLE\s+\S+\s+ADD)\b", IC) Then
                s = Regex.Replace(s, "(?<=[\w\]]\s+)(n?varchar|n?char|ntext|text)\b(\s*\(\s*\d+\s*\))?", "$0 COLLATE NOCASE", IC)
            End If

            ' ALTER COLUMN changes a type or size (loose in SQLite): only check that the column exists.
            m = Regex.Match(s, "^\s*ALTER\s+TABLE\s+(\S+)\s+ALTER\s+COLUMN\s+(\S+)", IC)
            If m.Success Then s = "SELECT " & m.Groups(2).Value & " FROM " & m.Groups(1).Value & " WHERE 0"

            ' ADD a, b: one ALTER per column; a default of GETDATE() is the time of the ALTER (SQLite needs a constant).
            m = Regex.Match(s, "^\s*(ALTER\s+TABLE\s+\S+\s+ADD\s+)(.*)$", IC Or RegexOptions.Singleline)
            If m.Success Then
                Dim aPrefix As String = m.Groups(1).Value
                Dim aColumns As String = Regex.Replace(m.Groups(2).Value, "\bGETDATE\s*\(\s*\)", "'" & Date.Now.ToString(DateFormat, CultureInfo.InvariantCulture) & "'", IC)
                s = String.Join("; ", SplitTopLevel(aColumns).Select(Function(c) aPrefix & c))
            End If

            s = Regex.Replace(s, "^\s*DROP\s+INDEX\s+(\S+)\s+ON\s+\S+", "DROP INDEX $1", IC)
            s = Regex.Replace(s, "^\s*DELETE\s+(?!FROM\b)", "DELETE FROM ", IC)
            m = Regex.Match(s, "^\s*UPDATE\s+(\[?\w+\]?)\s", IC)
            If m.Success Then s = Regex.Replace(s, "(?<![\w\]\.])" & Regex.Escape(m.Groups(1).Value) & "\.", "", IC)

            ' SQL CE reads a number run into a keyword (ID=1Order By) as two tokens.
            s = Regex.Replace(s, "\b(\d+)(?=[A-Za-z_])", "$1 ")
            s = Regex.Replace(s, "@@IDENTITY\b", "NULLIF(last_insert_rowid(),0)", IC)
            s = Regex.Replace(s, "\bGETDATE\s*\(\s*\)", SqlNow, IC)
            s = Regex.Replace(s, "\bCONVERT\s*\(\s*DATETIME\s*,\s*('\d+')\s*(,\s*\d+\s*)?\)", "$1", IC)
            s = Regex.Replace(s, "\bINFORMATION_SCHEMA\.TABLES\b", "(SELECT name AS TABLE_NAME FROM sqlite_master WHERE type='table')", IC)

            ' SQL CE takes a bare ORDER BY name for the one select-list column of that name, even when joined tables share it.
            m = Regex.Match(s, "^\s*SELECT\s+(?<list>.*?)\s+FROM\s.*\bORDER\s+BY\s+(?<term>\[?(?<name>\w+)\]?)\s*$", IC Or RegexOptions.Singleline)
            If m.Success Then
                Dim aColumns As MatchCollection = Regex.Matches(m.Groups("list").Value, "(?<=^|,)\s*(\w+\.\[?" & m.Groups("name").Value & "\]?)\s*(?=,|$)", IC)
                If aColumns.Count = 1 Then s = s.Substring(0, m.Groups("term").Index) & aColumns(0).Groups(1).Value & s.Substring(m.Groups("term").Index + m.Groups("term").Length)
            End If

            m = Regex.Match(s, "\bSELECT\s+(DISTINCT\s+)?TOP\s*\(?\s*(\d+)\s*\)?", IC)
            If m.Success Then
                s = s.Substring(0, m.Index) & "SELECT " & m.Groups(1).Value & s.Substring(m.Index + m.Length)
                s = s.TrimEnd().TrimEnd(";"c) & " LIMIT " & m.Groups(2).Value
            End If

            ' + next to a string literal or a cast to nvarchar joins strings.
            s = Regex.Replace(s, "('\d+'|" & CharCast & ")\s*\+", "$1 ||", IC)
            s = Regex.Replace(s, "\+(\s*(?:'\d+'|" & CharCast & "))", "||$1", IC)

            Return Regex.Replace(s, "'(\d+)'", Function(x) Literal(aLiterals(CInt(x.Groups(1).Value))))
        End Function

        ''' <summary>The value SQLite stores for a parameter: converted to its SqlDbType in the current culture (as the provider converts), Boolean as 1/0, Date as DateFormat text.</summary>
        Friend Function ToSqlite(ByVal theParameter As SqlCeParameter) As Object
            Dim aValue As Object = theParameter.Value
            If aValue Is Nothing OrElse TypeOf aValue Is DBNull Then Return DBNull.Value
            Dim anInvariant As CultureInfo = CultureInfo.InvariantCulture
            Dim aCulture As CultureInfo = CultureInfo.CurrentCulture
            If theParameter.HasSqlDbType Then
                Select Case theParameter.SqlDbType
                    Case SqlDbType.Bit
                        aValue = CBool(aValue)
                    Case SqlDbType.DateTime, SqlDbType.SmallDateTime, SqlDbType.Date, SqlDbType.DateTime2
                        aValue = Convert.ToDateTime(aValue, aCulture)
                    Case SqlDbType.Int, SqlDbType.BigInt, SqlDbType.SmallInt, SqlDbType.TinyInt
                        aValue = Convert.ToInt64(aValue, aCulture)
                    Case SqlDbType.Float, SqlDbType.Real
                        aValue = Convert.ToDouble(aValue, aCulture)
                    Case SqlDbType.NVarChar, SqlDbType.NChar, SqlDbType.NText, SqlDbType.VarChar, SqlDbType.Char, SqlDbType.Text
                        aValue = Convert.ToString(aValue, aCulture)
                End Select
            End If
            If TypeOf aValue Is Boolean Then Return If(CBool(aValue), 1, 0)
            If TypeOf aValue Is Date Then Return CDate(aValue).ToString(DateFormat, anInvariant)
            If TypeOf aValue Is [Enum] Then Return Convert.ToInt64(aValue, anInvariant)
            Return aValue
        End Function

        ''' <summary>A literal as SQLite gets it: a date ('M/d/yyyy' or 'yyyy-MM-dd', with a time or not) in DateFormat.</summary>
        Private Function Literal(ByVal theLiteral As String) As String
            Dim aDate As Date
            If Regex.IsMatch(theLiteral, "^'(\d{1,2}/\d{1,2}/\d{4}|\d{4}-\d{2}-\d{2})( \d{1,2}:\d{2}(:\d{2}(\.\d+)?)?( ?[AP]M)?)?'$", IC) AndAlso
               Date.TryParse(theLiteral.Trim("'"c), CultureInfo.InvariantCulture, DateTimeStyles.None, aDate) Then
                Return "'" & aDate.ToString(DateFormat, CultureInfo.InvariantCulture) & "'"
            End If
            Return theLiteral
        End Function

        ''' <summary>The parts of a list split at the commas outside parentheses.</summary>
        Private Function SplitTopLevel(ByVal theList As String) As List(Of String)
            Dim aParts As New List(Of String)
            Dim aDepth As Integer = 0
            Dim aStart As Integer = 0
            For i As Integer = 0 To theList.Length - 1
                Select Case theList(i)
                    Case "("c : aDepth += 1
                    Case ")"c : aDepth -= 1
                    Case ","c
                        If aDepth = 0 Then
                            aParts.Add(theList.Substring(aStart, i - aStart).Trim())
                            aStart = i + 1
                        End If
                End Select
            Next
            aParts.Add(theList.Substring(aStart).Trim())
            Return aParts
        End Function

    End Module

End Namespace
