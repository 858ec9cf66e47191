' Stand-in for the Jet database engine, over SQLite (Mono.Data.Sqlite).
' The shared core of the OleDb, ADODB and JRO stand-ins: it opens the .mdb files (SQLite inside)
' named by the program's Jet connection strings, and rewrites the Jet SQL the program sends into
' SQLite SQL. It is linked as source into each of those and stays Friend there.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace JetOnSqlite

    Friend NotInheritable Class Jet

        ''' <summary>Jet's "record is locked" native error, given for SQLite's busy and locked.</summary>
        Public Const RecordLocked As Integer = -534250774

        Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(IntFunction))
            SqliteFunction.RegisterFunction(GetType(LenFunction))
            SqliteFunction.RegisterFunction(GetType(FormatFunction))
            SqliteFunction.RegisterFunction(GetType(RoundFunction))
            SqliteFunction.RegisterFunction(GetType(FirstFunction))
        End Sub

        Private Sub New()
        End Sub

#Region "Files and connections"
        ''' <summary>The value of Data Source in a Jet connection string, as a path of this system.</summary>
        Public Shared Function DataSource(ByVal connectionString As String) As String
            Dim m As Match = Regex.Match(connectionString, "Data Source\s*=\s*(""(?<v>[^""]*)""|'(?<v>[^']*)'|(?<v>[^;]*))", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New ArgumentException("No Data Source in the connection string")
            Return LocalPath(m.Groups("v").Value.Trim())
        End Function

        ''' <summary>Backslashes become slashes, and a file name that differs only in case is found.</summary>
        Public Shared Function LocalPath(ByVal file As String) As String
            If Path.DirectorySeparatorChar = "/"c Then file = file.Replace("\"c, "/"c)
            If file.Length > 0 AndAlso Not System.IO.File.Exists(file) Then
                Dim dir As String = Path.GetDirectoryName(Path.GetFullPath(file))
                If Directory.Exists(dir) Then
                    For Each candidate As String In Directory.GetFiles(dir)
                        If String.Equals(Path.GetFileName(candidate), Path.GetFileName(file), StringComparison.OrdinalIgnoreCase) Then
                            Return candidate
                        End If
                    Next
                End If
            End If
            Return file
        End Function

        ''' <summary>Opens an existing database file. Rollback journal, so each database stays one file.</summary>
        Public Shared Function OpenFile(ByVal file As String) As SqliteConnection
            If Not System.IO.File.Exists(file) Then
                Throw New FileNotFoundException("Could not find file '" & file & "'.", file)
            End If
            Dim builder As New SqliteConnectionStringBuilder()
            builder.DataSource = file
            builder.Version = 3
            builder.Pooling = False
            builder.FailIfMissing = True
            builder.JournalMode = SQLiteJournalModeEnum.Delete
            builder.DefaultTimeout = 2
            Dim connection As New SqliteConnection(builder.ConnectionString)
            connection.Open()
            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText = "PRAGMA busy_timeout = 2000"
                command.ExecuteNonQuery()
            End Using
            Return connection
        End Function

        ''' <summary>True when SQLite reported the file busy or locked.</summary>
        Public Shared Function IsBusy(ByVal ex As Exception) As Boolean
            Dim sqliteError As SqliteException = TryCast(ex, SqliteException)
            If sqliteError Is Nothing Then Return False
            Return sqliteError.ErrorCode = SQLiteErrorCode.Busy OrElse sqliteError.ErrorCode = SQLiteErrorCode.Locked
        End Function

        ''' <summary>A value as Jet stores it: True is -1, Nothing is Null.</summary>
        Public Shared Function DbValue(ByVal value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is Boolean Then Return If(CBool(value), -1, 0)
            Return value
        End Function

        ''' <summary>A positional (?) parameter with the value as Jet stores it.</summary>
        Public Shared Function Parameter(ByVal value As Object) As SqliteParameter
            Dim result As New SqliteParameter()
            result.Value = DbValue(value)
            Return result
        End Function

        ''' <summary>Jet counts are Long (Int32); SQLite gives Int64.</summary>
        Public Shared Function Narrow(ByVal value As Object) As Object
            If TypeOf value Is Long Then
                Dim number As Long = CLng(value)
                If number >= Integer.MinValue AndAlso number <= Integer.MaxValue Then Return CInt(number)
            End If
            Return value
        End Function

        ''' <summary>
        ''' The columns of an index by its Jet name. SQLite index names are unique per file, so the
        ''' index "LineNumber" of table T is looked for as "T_LineNumber" first. "PrimaryKey" is the key.
        ''' </summary>
        Public Shared Function IndexColumns(ByVal connection As SqliteConnection, ByVal table As String, ByVal index As String) As String()
            Dim found As String = Nothing
            For Each name As String In ColumnValues(connection, "PRAGMA index_list(" & Quote(table) & ")", "name")
                If String.Equals(name, table & "_" & index, StringComparison.OrdinalIgnoreCase) Then found = name : Exit For
                If String.Equals(name, index, StringComparison.OrdinalIgnoreCase) Then found = name
            Next
            If found Is Nothing Then
                If String.Equals(index, "PrimaryKey", StringComparison.OrdinalIgnoreCase) Then Return KeyColumns(connection, table)
                Throw New ArgumentException("No index " & index & " on table " & table)
            End If
            Return ColumnValues(connection, "PRAGMA index_info(" & Quote(found) & ")", "name").ToArray()
        End Function

        ''' <summary>The primary key columns of a table, in key order.</summary>
        Public Shared Function KeyColumns(ByVal connection As SqliteConnection, ByVal table As String) As String()
            Dim keys As New SortedList(Of Integer, String)
            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText = "PRAGMA table_info(" & Quote(table) & ")"
                Using reader As SqliteDataReader = command.ExecuteReader()
                    While reader.Read()
                        Dim pk As Integer = Convert.ToInt32(reader("pk"), CultureInfo.InvariantCulture)
                        If pk > 0 Then keys.Add(pk, CStr(reader("name")))
                    End While
                End Using
            End Using
            Return New List(Of String)(keys.Values).ToArray()
        End Function

        ''' <summary>The n of a declared type TEXT(n)/VARCHAR(n), or -1.</summary>
        Public Shared Function DeclaredSize(ByVal declaredType As String) As Integer
            Dim m As Match = Regex.Match(If(declaredType, ""), "^\s*\w*CHAR\s*\((\d+)\)|^\s*TEXT\s*\((\d+)\)", RegexOptions.IgnoreCase)
            If Not m.Success Then Return -1
            Return Integer.Parse(m.Groups(1).Value & m.Groups(2).Value, CultureInfo.InvariantCulture)
        End Function

        Public Shared Function Quote(ByVal name As String) As String
            Return """" & name.Trim("["c, "]"c, """"c).Replace("""", """""") & """"
        End Function

        Private Shared Function ColumnValues(ByVal connection As SqliteConnection, ByVal sql As String, ByVal column As String) As List(Of String)
            Dim result As New List(Of String)
            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText = sql
                Using reader As SqliteDataReader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(CStr(reader(column)))
                    End While
                End Using
            End Using
            Return result
        End Function
#End Region

#Region "Jet SQL to SQLite SQL"
        ''' <summary>
        ''' Rewrites one Jet statement for SQLite. Other databases named as [file;pwd=...].Table are
        ''' attached to the connection first, and SELECT ... INTO creates its table here.
        ''' </summary>
        Public Shared Function Translate(ByVal sql As String, ByVal connection As SqliteConnection) As String
            sql = AttachOthers(sql, connection)
            sql = RewriteDeleteJoin(sql)
            ' DELETE * FROM t / DELETE t.* FROM t
            sql = Regex.Replace(sql, "\bDELETE\s+(\[?\w+\]?\.)?\*\s*FROM\b", "DELETE FROM", Opts)
            sql = RewriteTop(sql)
            sql = RewriteIsNull(sql)
            ' + joining strings: next to a string literal, or before FORMAT( / IIF(
            sql = Regex.Replace(sql, "('(?:[^']|'')*')\s*\+", "$1 ||", Opts)
            sql = Regex.Replace(sql, "\+\s*('|FORMAT\s*\(|IIF\s*\()", "|| $1", Opts)
            If Regex.IsMatch(sql, "^\s*(CREATE\s+TABLE|ALTER\s+TABLE\s+\S+\s+ADD)\b", Opts) Then sql = JetTypes(sql)
            ' SQLite can not change a column's type; its columns take any size.
            If Regex.IsMatch(sql, "^\s*ALTER\s+TABLE\s+\S+\s+ALTER\s+COLUMN\b", Opts) Then Return "SELECT 0 WHERE 0"
            sql = RewriteUpdateJoin(sql)
            sql = RewriteSelectInto(sql, connection)
            Return sql
        End Function

        ''' <summary>Jet column types in CREATE TABLE / ADD COLUMN, as the schema file writes them.</summary>
        Private Shared Function JetTypes(ByVal sql As String) As String
            sql = Regex.Replace(sql, "(?<!KEY\s+)\b(COUNTER|AUTOINCREMENT)\b", "INTEGER PRIMARY KEY AUTOINCREMENT", Opts)
            sql = Regex.Replace(sql, "\bNUMBER\b", "DOUBLE", Opts)
            sql = Regex.Replace(sql, "\bMEMO\b", "LONGTEXT", Opts)
            sql = Regex.Replace(sql, "\bLONG\b", "INT", Opts)
            sql = Regex.Replace(sql, "(?<![\[""])\b(?>(TEXT|VARCHAR|CHAR)(\s*\(\d+\))?)(?!\s*COLLATE)", "$1$2 COLLATE NOCASE", Opts)
            sql = Regex.Replace(sql, "(?<![\[""])\b(YESNO|BIT|LOGICAL)\b(?!\s*NOT)", "YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0", Opts)
            Return sql
        End Function

        ''' <summary>SELECT [DISTINCT] TOP n ... becomes SELECT [DISTINCT] ... LIMIT n, per (sub)query.</summary>
        Private Shared Function RewriteTop(ByVal sql As String) As String
            Dim top As New Regex("\bSELECT\s+(DISTINCT\s+)?TOP\s+(\d+)\s+", Opts)
            Dim m As Match = top.Match(sql)
            While m.Success
                Dim finish As Integer = QueryEnd(sql, m.Index + m.Length)
                Dim limit As String = " LIMIT " & m.Groups(2).Value
                sql = sql.Substring(0, m.Index) & "SELECT " & m.Groups(1).Value & sql.Substring(m.Index + m.Length, finish - m.Index - m.Length).TrimEnd() & limit & " " & sql.Substring(finish)
                m = top.Match(sql)
            End While
            Return sql
        End Function

        ''' <summary>The position where the (sub)query starting at start ends: its closing parenthesis, a ; or the end.</summary>
        Private Shared Function QueryEnd(ByVal sql As String, ByVal start As Integer) As Integer
            Dim depth As Integer = 0
            Dim i As Integer = start
            While i < sql.Length
                Select Case sql(i)
                    Case "'"c
                        i = sql.IndexOf("'"c, i + 1)
                        If i < 0 Then Return sql.Length
                    Case "("c
                        depth += 1
                    Case ")"c
                        If depth = 0 Then Return i
                        depth -= 1
                    Case ";"c
                        If depth = 0 Then Return i
                End Select
                i += 1
            End While
            Return sql.Length
        End Function

        ''' <summary>IsNull(x) becomes ((x) IS NULL); ISNULL is a keyword in SQLite.</summary>
        Private Shared Function RewriteIsNull(ByVal sql As String) As String
            Dim isNull As New Regex("\bISNULL\s*\(", Opts)
            Dim m As Match = isNull.Match(sql)
            While m.Success
                Dim close As Integer = QueryEnd(sql, m.Index + m.Length)
                Dim inner As String = sql.Substring(m.Index + m.Length, close - m.Index - m.Length)
                sql = sql.Substring(0, m.Index) & "((" & inner & ") IS NULL)" & sql.Substring(Math.Min(close + 1, sql.Length))
                m = isNull.Match(sql)
            End While
            Return sql
        End Function

        ''' <summary>
        ''' DELETE t.* FROM a [AS x] JOIN b [AS y] ON cond [WHERE w]
        ''' becomes DELETE FROM t WHERE EXISTS (SELECT 1 FROM other WHERE cond AND (w)).
        ''' </summary>
        Private Shared Function RewriteDeleteJoin(ByVal sql As String) As String
            Dim m As Match = Regex.Match(sql, "^\s*DELETE\s+(?<t>\w+)\.\*\s+FROM\s+(?<a>[\w.]+)(\s+AS\s+(?<aa>\w+))?\s+(INNER\s+|LEFT\s+|RIGHT\s+)?JOIN\s+(?<b>[\w.]+)(\s+AS\s+(?<ba>\w+))?\s+ON\s+(?<on>.*?)(\s+WHERE\s+(?<w>.*?))?\s*;?\s*$", Opts)
            If Not m.Success Then Return sql
            Dim target As String = m.Groups("t").Value
            Dim aName As String = If(m.Groups("aa").Success, m.Groups("aa").Value, m.Groups("a").Value)
            Dim deleteFrom As String = m.Groups("b").Value
            Dim other As String = m.Groups("a").Value & If(m.Groups("aa").Success, " AS " & m.Groups("aa").Value, "")
            If String.Equals(target, aName, StringComparison.OrdinalIgnoreCase) Then
                deleteFrom = m.Groups("a").Value
                other = m.Groups("b").Value & If(m.Groups("ba").Success, " AS " & m.Groups("ba").Value, "")
            End If
            Dim condition As String = m.Groups("on").Value
            If m.Groups("w").Success Then condition &= " AND (" & m.Groups("w").Value & ")"
            Return "DELETE FROM " & deleteFrom & " WHERE EXISTS (SELECT 1 FROM " & other & " WHERE " & condition & ")"
        End Function

        ''' <summary>
        ''' UPDATE (SELECT ... FROM a INNER JOIN b ON cond WHERE w) SET a.x = y
        ''' becomes UPDATE a SET x = (SELECT y FROM b WHERE cond) WHERE w.
        ''' </summary>
        Private Shared Function RewriteUpdateJoin(ByVal sql As String) As String
            Dim m As Match = Regex.Match(sql, "^\s*UPDATE\s*\(\s*SELECT\s+.*?\s+FROM\s+(?<a>\w+)\s+INNER\s+JOIN\s+(?<b>\w+)\s+ON\s+(?<on>.*?)\s+WHERE\s+(?<w>.*?)\s*\)\s*SET\s+(\w+\.)?(?<x>\w+)\s*=\s*(?<y>.*?)\s*;?\s*$", Opts)
            If Not m.Success Then Return sql
            Return String.Format(CultureInfo.InvariantCulture, "UPDATE {0} SET {1} = (SELECT {2} FROM {3} WHERE {4}) WHERE {5}", _
                m.Groups("a").Value, m.Groups("x").Value, m.Groups("y").Value, m.Groups("b").Value, m.Groups("on").Value, m.Groups("w").Value)
        End Function

        ''' <summary>
        ''' SELECT cols INTO new FROM src ... creates new with src's columns and types, then becomes
        ''' INSERT INTO new SELECT cols FROM src ...
        ''' </summary>
        Private Shared Function RewriteSelectInto(ByVal sql As String, ByVal connection As SqliteConnection) As String
            Dim m As Match = Regex.Match(sql, "^\s*SELECT\s+(?<cols>.*?)\s+INTO\s+(?<new>\[[^\]]+\]|\w+)\s+FROM\s+(?<src>(\w+\.)?(\[[^\]]+\]|\w+))(?<rest>.*)$", Opts)
            If Not m.Success Then Return sql
            Dim source As String = m.Groups("src").Value
            Dim schema As String = "main"
            Dim dot As Integer = source.IndexOf("."c)
            If dot > 0 Then
                schema = source.Substring(0, dot)
                source = source.Substring(dot + 1)
            End If
            Dim ddl As String
            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText = "SELECT sql FROM " & schema & ".sqlite_master WHERE type = 'table' AND name = ? COLLATE NOCASE"
                command.Parameters.Add(Jet.Parameter(source.Trim("["c, "]"c)))
                ddl = TryCast(command.ExecuteScalar(), String)
            End Using
            If ddl Is Nothing Then Throw New SqliteException("no such table: " & source)
            Dim target As String = m.Groups("new").Value
            ddl = Regex.Replace(ddl, "^\s*CREATE\s+TABLE\s+(\[[^\]]+\]|""[^""]+""|\S+)", "CREATE TABLE " & Quote(target), Opts)
            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText = ddl
                command.ExecuteNonQuery()
            End Using
            Return "INSERT INTO " & Quote(target) & " SELECT " & m.Groups("cols").Value & " FROM " & m.Groups("src").Value & m.Groups("rest").Value
        End Function

        ''' <summary>[file;pwd=...].Table becomes extN.Table, with the file attached as extN.</summary>
        Private Shared Function AttachOthers(ByVal sql As String, ByVal connection As SqliteConnection) As String
            Return Regex.Replace(sql, "\[(?<file>[^\[\]]+?);pwd=[^\]]*\]\s*\.", _
                Function(m As Match) AttachedName(LocalPath(m.Groups("file").Value), connection) & ".", RegexOptions.IgnoreCase)
        End Function

        Private Shared Function AttachedName(ByVal file As String, ByVal connection As SqliteConnection) As String
            Dim full As String = Path.GetFullPath(file)
            Dim names As New List(Of String)
            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText = "PRAGMA database_list"
                Using reader As SqliteDataReader = command.ExecuteReader()
                    While reader.Read()
                        Dim name As String = CStr(reader("name"))
                        Dim attached As String = If(TryCast(reader("file"), String), "")
                        If attached.Length > 0 AndAlso String.Equals(Path.GetFullPath(attached), full, StringComparison.Ordinal) Then Return name
                        names.Add(name)
                    End While
                End Using
            End Using
            If Not System.IO.File.Exists(full) Then Throw New FileNotFoundException("Could not find file '" & file & "'.", file)
            ' SQLite attaches at most 10 databases: drop the older ones.
            If names.Count > 8 Then
                For Each name As String In names
                    If name.StartsWith("ext", StringComparison.Ordinal) Then Execute(connection, "DETACH DATABASE " & name, Nothing)
                Next
                names.Clear()
            End If
            Dim n As Integer = 1
            While names.Contains("ext" & n)
                n += 1
            End While
            Execute(connection, "ATTACH DATABASE ? AS ext" & n, full)
            Return "ext" & n
        End Function

        Private Shared Sub Execute(ByVal connection As SqliteConnection, ByVal sql As String, ByVal value As Object)
            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText = sql
                If value IsNot Nothing Then command.Parameters.Add(Jet.Parameter(value))
                command.ExecuteNonQuery()
            End Using
        End Sub
#End Region

#Region "Jet functions missing in SQLite"
        Private Shared Function IsNothing(ByVal value As Object) As Boolean
            Return value Is Nothing OrElse TypeOf value Is DBNull
        End Function

        ''' <summary>Int(x): the largest whole number not above x.</summary>
        <SqliteFunction(Name:="INT", Arguments:=1, FuncType:=FunctionType.Scalar)> _
        Private Class IntFunction
            Inherits SqliteFunction
            Public Overrides Function Invoke(ByVal args() As Object) As Object
                If IsNothing(args(0)) Then Return DBNull.Value
                Return Math.Floor(Convert.ToDouble(args(0), CultureInfo.InvariantCulture))
            End Function
        End Class

        <SqliteFunction(Name:="LEN", Arguments:=1, FuncType:=FunctionType.Scalar)> _
        Private Class LenFunction
            Inherits SqliteFunction
            Public Overrides Function Invoke(ByVal args() As Object) As Object
                If IsNothing(args(0)) Then Return DBNull.Value
                Return Convert.ToString(args(0), CultureInfo.InvariantCulture).Length
            End Function
        End Class

        ''' <summary>Round(x[, n]) as Jet does it: halves go to the even digit.</summary>
        <SqliteFunction(Name:="ROUND", Arguments:=-1, FuncType:=FunctionType.Scalar)> _
        Private Class RoundFunction
            Inherits SqliteFunction
            Public Overrides Function Invoke(ByVal args() As Object) As Object
                If IsNothing(args(0)) Then Return DBNull.Value
                Dim digits As Integer = 0
                If args.Length > 1 AndAlso Not IsNothing(args(1)) Then digits = Convert.ToInt32(args(1), CultureInfo.InvariantCulture)
                Return Math.Round(Convert.ToDouble(args(0), CultureInfo.InvariantCulture), digits, MidpointRounding.ToEven)
            End Function
        End Class

        ''' <summary>
        ''' Format(x, fmt): numbers with .NET's 0/# patterns, dates with Jet's d/m/y/h/n/s
        ''' (m after h is the minute).
        ''' </summary>
        <SqliteFunction(Name:="FORMAT", Arguments:=2, FuncType:=FunctionType.Scalar)> _
        Private Class FormatFunction
            Inherits SqliteFunction
            Public Overrides Function Invoke(ByVal args() As Object) As Object
                If IsNothing(args(0)) Then Return DBNull.Value
                Dim pattern As String = Convert.ToString(args(1), CultureInfo.InvariantCulture)
                Dim value As Object = args(0)
                If TypeOf value Is String Then
                    Dim number As Double
                    Dim moment As DateTime
                    If Double.TryParse(CStr(value), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
                        value = number
                    ElseIf DateTime.TryParse(CStr(value), CultureInfo.InvariantCulture, DateTimeStyles.None, moment) Then
                        value = moment
                    Else
                        Return value
                    End If
                End If
                If TypeOf value Is DateTime Then
                    Dim netPattern As String = Regex.Replace(pattern, "(?<=h+\W*)mm?", Function(x As Match) New String(ChrW(1), x.Value.Length))
                    netPattern = netPattern.Replace("m", "M").Replace("n", "m").Replace("h", "H").Replace(ChrW(1), "m")
                    Return CDate(value).ToString(netPattern, CultureInfo.InvariantCulture)
                End If
                Return Convert.ToDouble(value, CultureInfo.InvariantCulture).ToString(pattern, CultureInfo.InvariantCulture)
            End Function
        End Class

        ''' <summary>First(x): the value of the first row of the group.</summary>
        <SqliteFunction(Name:="FIRST", Arguments:=1, FuncType:=FunctionType.Aggregate)> _
        Private Class FirstFunction
            Inherits SqliteFunction
            Public Overrides Sub [Step](ByVal args() As Object, ByVal stepNumber As Integer, ByRef contextData As Object)
                If contextData Is Nothing Then contextData = New Object() {args(0)}
            End Sub
            Public Overrides Function Final(ByVal contextData As Object) As Object
                If contextData Is Nothing Then Return DBNull.Value
                Return CType(contextData, Object())(0)
            End Function
        End Class
#End Region

    End Class

End Namespace
