' The SQLite side of the SQL Server stand-in: splits a T-SQL batch into statements, rewrites the
' T-SQL that NFETaltatix sends into SQLite's dialect, runs it on the session's own SQLite
' connection and describes every result column with the type SQL Server would give it.

''' <summary>A result column: Kind is int, bigint, bit, float, dec, date or str (Size -1 = max).</summary>
Public Class Col
    Public Name, Kind As String
    Public Size, Prec, Scale As Integer
End Class

''' <summary>One statement's outcome: rows (Cols set), an affected-row count, or an error.</summary>
Public Class Result
    Public Cols As List(Of Col)
    Public Rows As New List(Of Object())
    Public Count As Integer = -1, Cmd As Integer
    Public ErrNum As Integer, ErrMsg As String
End Class

Public Class SqlErr
    Inherits Exception
    Public Number As Integer
    Public Sub New(n As Integer, msg As String)
        MyBase.New(msg)
        Number = n
    End Sub
End Class

Public Class Engine
    Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Const IC As RegexOptions = RegexOptions.IgnoreCase
    ' table -> column -> declared type, read back from SQLite (case-insensitive, like SQL Server)
    Shared Tables As Dictionary(Of String, Dictionary(Of String, String))
    ' what Mono.Data.Sqlite reports for columns without a declared type (expressions)
    Shared ReadOnly Word As New Regex("\G\w+")
    Shared ReadOnly NetNames As String() = {"Object", "Int64", "Double", "String", "Byte[]", "DBNull", "DateTime"}
    Public Db As SqliteConnection
    Public InTran As Boolean
    Private dmy As Boolean

    Public Sub New(file As String)
        Db = New SqliteConnection("Data Source=" & file & ";Version=3")
        Db.Open()
        If Tables Is Nothing Then LoadTables()
    End Sub

    Public Sub Tran(sql As String)
        Using c = Db.CreateCommand()
            c.CommandText = sql
            c.ExecuteNonQuery()
        End Using
        InTran = sql.StartsWith("BEGIN")
    End Sub

    ''' <summary>Runs a batch; stops at the first failing statement, whose error ends the list.</summary>
    Public Function Run(sql As String, prm As Dictionary(Of String, Object)) As List(Of Result)
        Dim res As New List(Of Result)
        Dim scope As Object = DBNull.Value  ' SCOPE_IDENTITY() of this batch
        For Each st In SplitBatch(sql)
            Try
                Dim r = Exec(st, prm, scope)
                If r IsNot Nothing Then res.Add(r)
            Catch ex As Exception
                res.Add(Fail(ex))
                Exit For
            End Try
        Next
        Return res
    End Function

    ' Splits on ";" outside quotes and comments, and where a statement's first keyword follows
    ' another statement without one ("set dateformat dmy insert ...", "insert ... select ...").
    Private Shared Function SplitBatch(sql As String) As List(Of String)
        Dim list As New List(Of String), sb As New StringBuilder, q As Char = ChrW(0), i = 0, depth = 0
        While i < sql.Length
            Dim c = sql(i)
            If q <> ChrW(0) Then
                If c = q Then q = ChrW(0)
            ElseIf c = "'"c OrElse c = """"c Then
                q = c
            ElseIf c = "["c Then
                q = "]"c
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf : i += 1 : End While
                Continue While
            ElseIf c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2)
                i = If(e < 0, sql.Length, e + 2)
                Continue While
            ElseIf c = "("c OrElse c = ")"c Then
                depth += If(c = "("c, 1, -1)
            ElseIf c = ";"c Then
                list.Add(sb.ToString())
                sb.Clear()
                i += 1
                Continue While
            ElseIf depth = 0 AndAlso Char.IsLetter(c) AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(sql(i - 1)) OrElse "_@#.".Contains(sql(i - 1)))) Then
                If StartsStatement(Word.Match(sql, i).Value.ToLower(), sb.ToString().Trim().ToLower()) Then
                    list.Add(sb.ToString())
                    sb.Clear()
                End If
            End If
            sb.Append(c)
            i += 1
        End While
        list.Add(sb.ToString())
        Return list.Where(Function(s) s.Trim() <> "").ToList()
    End Function

    Private Shared Function StartsStatement(word As String, cur As String) As Boolean
        If cur = "" Then Return False
        Select Case word
            Case "insert", "update", "delete", "create", "drop", "alter" : Return True
            Case "select" : Return Not (cur.StartsWith("insert") AndAlso Not Regex.IsMatch(cur, "\b(values|select)\b")) AndAlso
                                   Not Regex.IsMatch(cur, "\b(union|all|except|intersect)$")
            Case "set" : Return Not cur.StartsWith("update") OrElse Regex.IsMatch(cur, "\bset\b")
        End Select
        Return False
    End Function

    Private Function Exec(st As String, prm As Dictionary(Of String, Object), ByRef scope As Object) As Result
        Dim m = Regex.Match(st, "^\s*set\s+dateformat\s+(\w+)", IC)
        If m.Success Then
            ' Only dmy changes how dates are read here; any other dateformat, such as ymd or dym,
            ' leaves the month-first reading, while SQL Server honours all six orders (mdy, dmy,
            ' ymd, ydm, myd, dym).
            dmy = m.Groups(1).Value.ToLower() = "dmy"
            st = st.Substring(m.Length)
        End If
        If st.Trim() = "" Then Return Nothing

        ' String literals are set aside, so that the rewrites below never touch their text.
        Dim lits As New List(Of String)
        ' The N of N'...' is dropped, so Unicode and non-Unicode literals are the same text to
        ' SQLite, while SQL Server types them as nvarchar and varchar.
        st = Regex.Replace(st, "(?:\bN)?'[^']*(?:''[^']*)*'", Function(x)
                                                              lits.Add(DateLiteral(x.Value.TrimStart("N"c, "n"c)))
                                                              Return ChrW(1) & (lits.Count - 1) & ChrW(1)
                                                          End Function)
        Dim verb = Regex.Match(st, "^\s*(\w+)").Groups(1).Value.ToLower()
        If verb = "create" Then
            ' IDENTITY(seed, increment) loses both numbers here: SQLite's autoincrement numbers
            ' rows from 1 upward by 1, while SQL Server starts at the seed and steps by the
            ' increment.
            st = Regex.Replace(st, "\bint\s+identity\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+primary\s+key)?", "integer primary key autoincrement", IC)
            st = Regex.Replace(st, "\bn?varchar\s*\(\s*max\s*\)", "text collate nocase", IC)
            st = Regex.Replace(st, "\b(n?(?:var)?char\s*\(\s*\d+\s*\))", "$1 collate nocase", IC)
        End If
        st = Regex.Replace(st, "\bisnull\s*\(", "ifnull(", IC)
        ' style 103 gives today as dd/mm/yyyy, which the dmy dateformat turns back into today's date
        st = Regex.Replace(st, "\bconvert\s*\(\s*char\s*\(\s*10\s*\)\s*,\s*getdate\s*\(\s*\)\s*,\s*103\s*\)", "(date('now','localtime')||' 00:00:00')", IC)
        st = Regex.Replace(st, "\bgetdate\s*\(\s*\)", "datetime('now','localtime')", IC)
        st = Regex.Replace(st, "\bscope_identity\s*\(\s*\)", "@scope_identity", IC)
        m = Regex.Match(st, "^\s*select\s+top\s*\(?\s*(\d+)\s*\)?", IC)
        ' Only a TOP directly after the leading SELECT becomes a trailing LIMIT, e.g. "select top
        ' (5) a from t order by a" runs as "select a from t order by a limit 5"; SQL Server also
        ' accepts TOP in INSERT, UPDATE and DELETE.
        If m.Success Then st = "select " & st.Substring(m.Length) & " limit " & m.Groups(1).Value
        Dim tabs = Regex.Matches(st, "\w+").Cast(Of Match)().Select(Function(x) x.Value).
            Where(Function(w) Tables.ContainsKey(w)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        ' SQL Server reads '' as 0 for a numeric column ("set nfe = ''", "where nfe = ''").
        st = Regex.Replace(st, "\b(\w+)(\s*(?:=|<>)\s*)\x01(\d+)\x01",
                           Function(x) If(lits(CInt(x.Groups(3).Value)) = "''" AndAlso
                                          Regex.IsMatch(DeclOf(tabs, x.Groups(1).Value), "int|dec|num|float|real|bit", IC),
                                          x.Groups(1).Value & x.Groups(2).Value & "0", x.Value))
        Dim names = Regex.Matches(st, "@\w+").Cast(Of Match)().Select(Function(x) x.Value).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        st = Regex.Replace(st, "\x01(\d+)\x01", Function(x) lits(CInt(x.Groups(1).Value)))

        Using cmd = Db.CreateCommand()
            cmd.CommandText = st
            For Each n In names
                Dim v As Object = Nothing
                If n.ToLower() = "@scope_identity" Then
                    v = scope
                ElseIf prm Is Nothing OrElse Not prm.TryGetValue(n, v) Then
                    Throw New SqlErr(137, "Must declare the scalar variable """ & n & """.")
                End If
                cmd.Parameters.Add(New SqliteParameter(n, ToSqlite(v)))
            Next
            If verb = "select" OrElse verb = "with" OrElse verb = "values" OrElse verb = "pragma" Then
                Dim r As New Result With {.Cols = New List(Of Col), .Cmd = &HC1}
                Dim decls As New List(Of String)
                Using rd = cmd.ExecuteReader()
                    For i = 0 To rd.FieldCount - 1
                        r.Cols.Add(New Col With {.Name = rd.GetName(i)})
                        decls.Add(If(rd.GetDataTypeName(i), ""))
                    Next
                    While rd.Read()
                        Dim row(rd.FieldCount - 1) As Object
                        rd.GetValues(row)
                        r.Rows.Add(row)
                    End While
                End Using
                For i = 0 To r.Cols.Count - 1
                    Describe(r, i, decls(i), tabs)
                Next
                r.Count = r.Rows.Count
                Return r
            End If
            Dim res As New Result With {.Count = cmd.ExecuteNonQuery()}
            Select Case verb
                Case "insert"
                    res.Cmd = &HC3
                    Dim target = Regex.Match(st, "^\s*insert\s+(?:into\s+)?\[?(\w+)", IC).Groups(1).Value
                    ' SCOPE_IDENTITY is taken from SQLite's last_insert_rowid, and only after an
                    ' insert that affected rows in a table with a column declared INTEGER;
                    ' otherwise it keeps its earlier value in the batch. In SQL Server it is the
                    ' last identity value inserted in the same scope.
                    If res.Count > 0 AndAlso Tables.ContainsKey(target) AndAlso Tables(target).ContainsValue("INTEGER") Then
                        cmd.CommandText = "select last_insert_rowid()"  ' the identity column (INTEGER) is the rowid
                        cmd.Parameters.Clear()
                        scope = cmd.ExecuteScalar()
                    End If
                Case "update" : res.Cmd = &HC5
                Case "delete" : res.Cmd = &HC4
                Case Else
                    res.Count = -1
                    If verb = "create" OrElse verb = "alter" OrElse verb = "drop" Then LoadTables()
            End Select
            Return res
        End Using
    End Function

    ''' <summary>Gives column i its SQL Server type and converts its values to match.</summary>
    Private Shared Sub Describe(r As Result, i As Integer, decl As String, tabs As List(Of String))
        Dim c = r.Cols(i)
        If NetNames.Contains(decl) Then decl = ""
        If decl = "" AndAlso c.Name.ToLower().Contains("scope_identity") Then decl = "numeric(38,0)"
        If decl = "" Then decl = DeclOf(tabs, c.Name)  ' "isnull(x,'') as x" keeps x's type
        If decl = "" Then
            Dim vals = r.Rows.Select(Function(x) x(i)).Where(Function(v) Not IsDBNull(v)).ToList()
            Dim v0 = vals.FirstOrDefault()
            If TypeOf v0 Is String Then
                decl = "varchar"
            ElseIf TypeOf v0 Is Double Then
                decl = "float"
            ElseIf TypeOf v0 Is Decimal Then
                decl = "decimal(38,10)"
            ElseIf vals.Any(Function(v) TypeOf v Is Long AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue)) Then
                decl = "bigint"
            Else
                decl = "int"
            End If
        End If
        If Not Regex.IsMatch(c.Name, "^[A-Za-z_]\w*$") Then c.Name = ""  ' unnamed expression
        Dim m = Regex.Match(decl.ToLower(), "^(\w+)\s*(?:\(\s*(\w+)\s*(?:,\s*(\d+))?)?")
        Dim a = m.Groups(2).Value
        Select Case m.Groups(1).Value
            Case "int", "integer", "smallint", "tinyint" : c.Kind = "int"
            Case "bigint" : c.Kind = "bigint"
            Case "bit" : c.Kind = "bit"
            Case "float", "real", "double" : c.Kind = "float"
            Case "datetime", "date", "smalldatetime", "datetime2" : c.Kind = "date"
            Case "decimal", "numeric"
                c.Kind = "dec"
                c.Prec = If(a = "", 18, CInt(a))
                c.Scale = If(m.Groups(3).Value = "", 0, CInt(m.Groups(3).Value))
            Case Else
                c.Kind = "str"
                c.Size = If(a = "max" OrElse m.Groups(1).Value = "text", -1, If(IsNumeric(a), CInt(a), 0))
        End Select
        For Each row In r.Rows
            row(i) = Norm(c, row(i))
        Next
        If c.Kind = "str" AndAlso c.Size >= 0 Then
            Dim longest = r.Rows.Select(Function(x) If(IsDBNull(x(i)), 0, CStr(x(i)).Length)).DefaultIfEmpty(0).Max()
            c.Size = Math.Max(Math.Max(c.Size, longest), 1)
            If c.Size > 4000 Then c.Size = -1
        End If
    End Sub

    Private Shared Function Norm(c As Col, v As Object) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
        Select Case c.Kind
            Case "int" : Return Convert.ToInt32(v, Inv)
            Case "bigint" : Return Convert.ToInt64(v, Inv)
            Case "bit" : Return Convert.ToInt64(v, Inv) <> 0
            Case "float" : Return Convert.ToDouble(v, Inv)
            Case "dec" : Return Math.Round(Convert.ToDecimal(v, Inv), c.Scale, MidpointRounding.AwayFromZero)
            Case "date" : Return If(TypeOf v Is DateTime, v, ParseDate(CStr(v), False))
            Case Else : Return If(TypeOf v Is DateTime, Canon(v), Convert.ToString(v, Inv))
        End Select
    End Function

    ' Dates are stored in one text form, so that =, < and BETWEEN compare them as dates.
    Private Shared Function Canon(d As DateTime) As String
        Return d.ToString(If(d.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), Inv)
    End Function

    Private Shared Function ParseDate(s As String, dmy As Boolean) As DateTime
        Dim d As DateTime
        Dim f = {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
                 "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm", "yyyyMMdd"}
        Dim dm = If(dmy, {"d/M/yyyy", "d/M/yyyy H:mm", "d/M/yyyy H:mm:ss"}, {"M/d/yyyy", "M/d/yyyy H:mm", "M/d/yyyy H:mm:ss"})
        If DateTime.TryParseExact(s.Trim(), f.Concat(dm).ToArray(), Inv, DateTimeStyles.None, d) Then Return d
        Throw New SqlErr(241, "Conversion failed when converting date and/or time from character string.")
    End Function

    ' A literal that is a date (as SQL Server reads it under the current dateformat) is stored in
    ' the canonical form; any other literal is kept as written.
    Private Function DateLiteral(lit As String) As String
        Dim s = lit.Substring(1, lit.Length - 2)
        If Not Regex.IsMatch(s, "^(\d{4}-\d\d-\d\d([ T]\d\d:\d\d(:\d\d(\.\d+)?)?)?|\d{1,2}/\d{1,2}/\d{4}( \d{1,2}:\d\d(:\d\d)?)?)$") Then Return lit
        Try
            Return "'" & Canon(ParseDate(s, dmy)) & "'"
        Catch ex As SqlErr
            Return lit
        End Try
    End Function

    Private Shared Function ToSqlite(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is DateTime Then Return Canon(v)
        ' A Decimal parameter is stored as a double, so it keeps only about 15 to 16 significant
        ' digits, while a SQL Server decimal keeps its full declared precision; Norm rounds it to
        ' the column's scale when it is read back.
        If TypeOf v Is Decimal Then Return CDbl(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
        Return v
    End Function

    Private Shared Function DeclOf(tabs As List(Of String), col As String) As String
        Dim t = Tables
        For Each n In tabs
            Dim d As String = Nothing
            If t.ContainsKey(n) AndAlso t(n).TryGetValue(col, d) Then Return d
        Next
        Return ""
    End Function

    Private Sub LoadTables()
        Dim t As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Using c = Db.CreateCommand()
            c.CommandText = "select name from sqlite_master where type='table'"
            Using r = c.ExecuteReader()
                While r.Read() : t(CStr(r.GetValue(0))) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) : End While
            End Using
            For Each name In t.Keys
                c.CommandText = "pragma table_info(""" & name & """)"
                Using r = c.ExecuteReader()
                    While r.Read() : t(name)(CStr(r.GetValue(1))) = Convert.ToString(r.GetValue(2)) : End While
                End Using
            Next
        End Using
        Tables = t
    End Sub

    ' SQLite's messages become SQL Server's errors where the program could meet them.
    Private Shared Function Fail(ex As Exception) As Result
        If TypeOf ex Is SqlErr Then Return New Result With {.ErrNum = CType(ex, SqlErr).Number, .ErrMsg = ex.Message}
        Dim msg = ex.Message.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Last().Trim()
        Dim r As New Result With {.ErrNum = 50000, .ErrMsg = msg}
        Dim m = Regex.Match(msg, "no such (table|column): (\S+)")
        If m.Success AndAlso m.Groups(1).Value = "table" Then
            r.ErrNum = 208 : r.ErrMsg = "Invalid object name '" & m.Groups(2).Value & "'."
        ElseIf m.Success Then
            r.ErrNum = 207 : r.ErrMsg = "Invalid column name '" & m.Groups(2).Value & "'."
        ElseIf msg.Contains("syntax error") Then
            r.ErrNum = 102 : r.ErrMsg = Regex.Replace(msg, "^near ""(.*)"": syntax error$", "Incorrect syntax near '$1'.")
        ElseIf msg.Contains("constraint failed") Then
            ' Every SQLite constraint failure (unique, not null, check, foreign key) is reported
            ' as 2627 with SQLite's own message. SQL Server gives 2627 only for primary key and
            ' unique violations, and other numbers such as 515 and 547 for the rest.
            r.ErrNum = 2627 : r.ErrMsg = "Violation of constraint: " & msg
        End If
        Return r
    End Function
End Class
