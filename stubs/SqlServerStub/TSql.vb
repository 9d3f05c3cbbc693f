' The SQL Server stand-in's engine: not SQL Server. It keeps the data in an in-memory SQLite
' database and runs the T-SQL that the site and db/*.sql send: statements that SQLite runs are
' translated (TOP, dbo prefixes, + between strings, CAST/CONVERT, SQL Server's nested joins,
' a few functions); IF/ELSE, BEGIN/END, CREATE PROCEDURE and EXEC are run here.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class Engine
    ReadOnly db As New SqliteConnection("Data Source=:memory:")
    ReadOnly procedures As New Dictionary(Of String, Procedure)(StringComparer.OrdinalIgnoreCase)
    Shared ReadOnly Keywords As New HashSet(Of String)({"SELECT", "INSERT", "UPDATE", "DELETE", "EXEC", "EXECUTE", "IF", "ELSE", "BEGIN", "END", "CREATE", "DROP"})
    ''' <summary>
    ''' All clients share the one SQLite connection, so last_insert_rowid can give a rowid inserted
    ''' by an earlier batch or another client. In SQL Server, SCOPE_IDENTITY is limited to the
    ''' current scope and session.
    ''' </summary>
    Shared ReadOnly Functions As New Dictionary(Of String, String) From {
        {"ISNULL", "ifnull"}, {"NCHAR", "char"}, {"RIGHT", "sqlright"}, {"SCOPE_IDENTITY", "last_insert_rowid"}, {"GETDATE", "getdate"}}
    Const DateFormat As String = "yyyy-MM-dd HH:mm:ss"

    Private Class Statement
        Public Tokens As List(Of String)
        Public Body As List(Of Statement)
        Public ThenPart, ElsePart As Statement
    End Class

    Private Class Procedure
        Public Parameters As New List(Of KeyValuePair(Of String, String))
        Public Body As List(Of Statement)
    End Class

    Public Sub New()
        db.Open()
        ' Gives local time as text cut to whole seconds, unlike SQL Server's GETDATE, which
        ' returns a datetime with milliseconds.
        db.CreateFunction("getdate", Function() Date.Now.ToString(DateFormat, CultureInfo.InvariantCulture), False)
        db.CreateFunction("todatetime", Function(x As Object) If(IsNull(x), Nothing, ParseDate(x).ToString(DateFormat, CultureInfo.InvariantCulture)), True)
        db.CreateFunction("todate", Function(x As Object) If(IsNull(x), Nothing, ParseDate(x).Date.ToString(DateFormat, CultureInfo.InvariantCulture)), True)
        db.CreateFunction("sqlright", Function(s As String, n As Integer) If(s Is Nothing, Nothing, s.Substring(Math.Max(0, s.Length - n))), True)
        db.CreateFunction("fmtmoney", Function(x As Object) If(IsNull(x), Nothing, Convert.ToDecimal(x, CultureInfo.InvariantCulture).ToString("#,##0.00", CultureInfo.InvariantCulture)), True)
        db.CreateFunction("dateadd", Function(part As String, n As Integer, x As Object) If(IsNull(x), Nothing, AddTo(part, n, ParseDate(x)).ToString(DateFormat, CultureInfo.InvariantCulture)), True)
    End Sub

    Private Shared Function IsNull(x As Object) As Boolean
        Return x Is Nothing OrElse IsDBNull(x)
    End Function

    ' Dates arrive as text in several forms ('yyyy-MM-dd', 'yyyy/MMM/dd', Date.Now's text); all are stored as DateFormat.
    Public Shared Function ParseDate(x As Object) As Date
        If TypeOf x Is Date Then Return CDate(x)
        Dim d As Date
        If Date.TryParse(CStr(x), CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
        Throw New FormatException("Conversion failed when converting date and/or time from character string.")
    End Function

    Private Shared Function AddTo(part As String, n As Integer, d As Date) As Date
        Select Case part.ToLower
            Case "day", "dd", "d" : Return d.AddDays(n)
            Case "hour", "hh" : Return d.AddHours(n)
            ' Any other date part, month and year included, adds minutes here, unlike SQL Server's
            ' DATEADD, which adds that unit.
            Case Else : Return d.AddMinutes(n)
        End Select
    End Function

    ' A script: batches separated by GO lines.
    Public Sub RunScript(script As String)
        For Each batch In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Dim reply As New TokenWriter()
            If Not Execute(batch, Nothing, reply, False) Then Throw New InvalidOperationException("script failed at: " & batch)
        Next
    End Sub

    ' Runs one batch (args: the parameters of an RPC); the reply ends with DONE, or DONEPROC for an RPC.
    Public Function Execute(sql As String, args As Dictionary(Of String, Object), reply As TokenWriter, isRpc As Boolean) As Boolean
        Dim finalToken As Byte = If(isRpc, &HFE, &HFD)
        SyncLock db
            Try
                For Each s In ParseAll(Tokenize(sql))
                    Run(s, If(args, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)), reply, If(isRpc, &HFF, &HFD))
                Next
                reply.Done(finalToken, 0, -1)
                Return True
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message & " in: " & sql)
                reply.Error(ex.Message)
                reply.Done(finalToken, 2, -1)
                Return False
            End Try
        End SyncLock
    End Function

    Private Shared Function Tokenize(sql As String) As List(Of String)
        Dim tokens As New List(Of String)
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            Dim following = If(i + 1 < sql.Length, sql(i + 1), " "c)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso following = "-"c Then
                i = sql.IndexOf(vbLf, i)
                If i < 0 Then i = sql.Length
            ElseIf c = "/"c AndAlso following = "*"c Then
                i = sql.IndexOf("*/", i + 2)
                i = If(i < 0, sql.Length, i + 2)
            ElseIf c = "'"c OrElse (Char.ToUpper(c) = "N"c AndAlso following = "'"c) Then
                Dim start = sql.IndexOf("'"c, i)
                Dim k = start + 1
                Do
                    k = sql.IndexOf("'"c, k)
                    If k + 1 < sql.Length AndAlso sql(k + 1) = "'"c Then k += 2 Else Exit Do
                Loop
                tokens.Add(sql.Substring(start, k - start + 1))
                i = k + 1
            ElseIf c = "["c Then
                Dim k = sql.IndexOf("]"c, i)
                tokens.Add(sql.Substring(i, k - i + 1))
                i = k + 1
            ElseIf Char.IsLetterOrDigit(c) OrElse "_@#".Contains(c) Then
                Dim k = i + 1
                While k < sql.Length AndAlso (Char.IsLetterOrDigit(sql(k)) OrElse "_@#$".Contains(sql(k)) OrElse (sql(k) = "."c AndAlso Char.IsDigit(c)))
                    k += 1
                End While
                tokens.Add(sql.Substring(i, k - i))
                i = k
            ElseIf "<>!".Contains(c) AndAlso "=>".Contains(following) Then
                tokens.Add(sql.Substring(i, 2))
                i += 2
            Else
                tokens.Add(c)
                i += 1
            End If
        End While
        Return tokens
    End Function

    Private Shared Function ParseAll(t As List(Of String)) As List(Of Statement)
        Dim list As New List(Of Statement)
        Dim i = 0
        While i < t.Count
            If t(i) = ";" Then i += 1 Else list.Add(ParseOne(t, i))
        End While
        Return list
    End Function

    Private Shared Function ParseOne(t As List(Of String), ByRef i As Integer) As Statement
        Dim word = t(i).ToUpper
        Dim s As New Statement()
        If word = "BEGIN" Then
            i += 1
            s.Body = New List(Of Statement)
            While i < t.Count AndAlso t(i).ToUpper <> "END"
                If t(i) = ";" Then i += 1 Else s.Body.Add(ParseOne(t, i))
            End While
            i += 1
        ElseIf word = "IF" Then
            i += 1
            s.Tokens = TakeStatement(t, i)
            s.ThenPart = ParseOne(t, i)
            If i < t.Count AndAlso t(i).ToUpper = "ELSE" Then
                i += 1
                s.ElsePart = ParseOne(t, i)
            End If
        ElseIf word = "CREATE" AndAlso i + 1 < t.Count AndAlso {"PROC", "PROCEDURE", "VIEW"}.Contains(t(i + 1).ToUpper) Then
            s.Tokens = t.GetRange(i, t.Count - i)
            i = t.Count
        Else
            Dim first = t(i)
            i += 1
            s.Tokens = TakeStatement(t, i)
            s.Tokens.Insert(0, first)
        End If
        Return s
    End Function

    ' The tokens up to the next statement keyword or ';' outside parentheses.
    Private Shared Function TakeStatement(t As List(Of String), ByRef i As Integer) As List(Of String)
        Dim taken As New List(Of String)
        Dim depth = 0
        While i < t.Count
            If depth = 0 AndAlso (t(i) = ";" OrElse Keywords.Contains(t(i).ToUpper)) Then Exit While
            If t(i) = "(" Then depth += 1
            If t(i) = ")" Then depth -= 1
            taken.Add(t(i))
            i += 1
        End While
        Return taken
    End Function

    Private Sub Run(s As Statement, args As Dictionary(Of String, Object), reply As TokenWriter, doneToken As Byte)
        If s.Body IsNot Nothing Then
            For Each inner In s.Body
                Run(inner, args, reply, doneToken)
            Next
        ElseIf s.ThenPart IsNot Nothing Then
            Using command = Prepare("SELECT CASE WHEN " & Translate(s.Tokens, 0, s.Tokens.Count) & " THEN 1 ELSE 0 END", args)
                If CLng(command.ExecuteScalar()) = 1 Then
                    Run(s.ThenPart, args, reply, doneToken)
                ElseIf s.ElsePart IsNot Nothing Then
                    Run(s.ElsePart, args, reply, doneToken)
                End If
            End Using
        Else
            Dim t = s.Tokens
            Dim first = t(0).ToUpper
            If first = "EXEC" OrElse first = "EXECUTE" Then
                CallProcedure(t, args, reply)
            ElseIf first = "CREATE" AndAlso t(1).ToUpper.StartsWith("PROC") Then
                DefineProcedure(t)
            Else
                Dim sql = If(first = "CREATE" AndAlso t(1).ToUpper = "TABLE", CreateTable(t), Translate(t, 0, t.Count))
                Using command = Prepare(sql, args), reader = command.ExecuteReader()
                    If reader.FieldCount > 0 Then
                        SendRows(reader, reply, doneToken)
                    Else
                        reply.Done(doneToken, 1, reader.RecordsAffected)
                    End If
                End Using
            End If
        End If
    End Sub

    Private Function Prepare(sql As String, args As Dictionary(Of String, Object)) As SqliteCommand
        Dim command = db.CreateCommand()
        command.CommandText = sql
        For Each arg In args
            If sql.IndexOf(arg.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then command.Parameters.AddWithValue(arg.Key, If(arg.Value, DBNull.Value))
        Next
        Return command
    End Function

    ' Result columns are typed from the stored column's declared type, else from the values.
    Private Shared Sub SendRows(reader As SqliteDataReader, reply As TokenWriter, doneToken As Byte)
        Dim count = reader.FieldCount
        Dim names(count - 1) As String, kinds(count - 1) As String, scales(count - 1) As Integer, declared(count - 1) As String
        For i = 0 To count - 1
            names(i) = reader.GetName(i)
            Try
                declared(i) = reader.GetDataTypeName(i).ToUpper
            Catch ex As Exception
                declared(i) = ""
            End Try
        Next
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(count - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        For i = 0 To count - 1
            Dim type = declared(i)
            If type = "" OrElse type = "BLOB" Then
                Dim column = i
                Dim sample = rows.Select(Function(r) r(column)).FirstOrDefault(Function(v) Not IsNull(v))
                type = If(TypeOf sample Is Long, "INTEGER", If(TypeOf sample Is Double, "REAL", "TEXT"))
            End If
            Dim scale = Regex.Match(type, "_S(\d+)")
            scales(i) = If(scale.Success, CInt(scale.Groups(1).Value), If(type.Contains("MONEY"), 4, 0))
            If type.Contains("DATE") Then
                kinds(i) = "D"
            ElseIf type.Contains("DEC") OrElse type.Contains("NUM") OrElse type.Contains("MONEY") Then
                kinds(i) = "M"
            ElseIf type = "INTEGER" Then
                kinds(i) = "L"
            ElseIf type.Contains("INT") OrElse type.Contains("BIT") Then
                kinds(i) = "I"
            ElseIf type.Contains("REAL") OrElse type.Contains("FLOA") OrElse type.Contains("DOUB") Then
                kinds(i) = "F"
            Else
                kinds(i) = "T"
            End If
        Next
        reply.ResultSet(names, kinds, scales, rows)
        reply.Done(doneToken, 1, rows.Count)
    End Sub

    ' CREATE TABLE: IDENTITY makes an INTEGER rowid key, text columns compare case-insensitively,
    ' decimal(p, s) keeps its scale in its type's name (SQLite reports no type's arguments), and triggers store date columns as DateFormat whatever text they were given.
    Private Function CreateTable(t As List(Of String)) As String
        t = New List(Of String)(t)
        Dim table = t(2)
        Dim dates As New List(Of String)
        Dim depth = 0
        Dim i = 0
        While i < t.Count
            Dim u = t(i).ToUpper
            If t(i) = "(" Then depth += 1
            If t(i) = ")" Then depth -= 1
            If depth = 1 AndAlso (t(i - 1) = "(" OrElse t(i - 1) = ",") AndAlso i + 1 < t.Count Then
                Dim type = t(i + 1).ToUpper
                If type.Contains("DATE") Then dates.Add(t(i))
                If (type = "DECIMAL" OrElse type = "NUMERIC") AndAlso t(i + 2) = "(" AndAlso t(i + 4) = "," Then
                    t(i + 1) = "DECIMAL_S" & t(i + 5)
                    t.RemoveRange(i + 2, 5)
                End If
                If type.Contains("CHAR") OrElse type.Contains("TEXT") Then
                    Dim after = If(i + 2 < t.Count AndAlso t(i + 2) = "(", t.IndexOf(")", i + 2) + 1, i + 2)
                    t.InsertRange(after, {"COLLATE", "NOCASE"})
                End If
            End If
            ' The seed and increment inside IDENTITY(...) are dropped, so keys follow SQLite's
            ' rowid (one more than the largest, 1 in an empty table). SQL Server starts at the
            ' seed and steps by the increment.
            If u = "IDENTITY" Then
                t(i - 1) = "INTEGER"
                t.RemoveRange(i, t.IndexOf(")", i) - i + 1)
                Continue While
            End If
            i += 1
        End While
        Dim sql = Translate(t, 0, t.Count)
        If dates.Count > 0 Then
            Dim normalize = "UPDATE " & table & " SET " & String.Join(", ", dates.Select(Function(c) c & " = todatetime(" & c & ")")) & " WHERE rowid = new.rowid; END;"
            Dim name = table.Trim("["c, "]"c)
            sql &= "; CREATE TRIGGER [" & name & "_ins] AFTER INSERT ON " & table & " BEGIN " & normalize &
                   " CREATE TRIGGER [" & name & "_upd] AFTER UPDATE ON " & table & " BEGIN " & normalize
        End If
        Return sql
    End Function

    Private Sub DefineProcedure(t As List(Of String))
        Dim i = 2
        Dim name = ObjectName(t, i)
        Dim p As New Procedure()
        While t(i).ToUpper <> "AS"
            ' Only each parameter's name and type are kept, and a default after '=' is not. A
            ' parameter that a call omits is therefore null here, where SQL Server would use its
            ' default or raise an error.
            If t(i).StartsWith("@") Then p.Parameters.Add(New KeyValuePair(Of String, String)(t(i), t(i + 1).ToUpper))
            i += 1
        End While
        p.Body = ParseAll(t.GetRange(i + 1, t.Count - i - 1))
        procedures(name) = p
    End Sub

    ' A name such as [db].[dbo].[name] or dbo.name, read from t(i) on.
    Private Shared Function ObjectName(t As List(Of String), ByRef i As Integer) As String
        Dim name = t(i)
        While i + 2 < t.Count AndAlso t(i + 1) = "."
            i += 2
            name = t(i)
        End While
        i += 1
        Return name.Trim("["c, "]"c)
    End Function

    ' EXEC name @p=value, ...: runs the procedure's body with its parameters converted to their declared types.
    Private Sub CallProcedure(t As List(Of String), args As Dictionary(Of String, Object), reply As TokenWriter)
        Dim i = 1
        Dim name = ObjectName(t, i)
        Dim p As Procedure = Nothing
        If Not procedures.TryGetValue(name, p) Then Throw New InvalidOperationException("Could not find stored procedure '" & name & "'.")
        Dim given As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim position = 0
        While i < t.Count
            Dim key = p.Parameters(Math.Min(position, p.Parameters.Count - 1)).Key
            If t(i).StartsWith("@") AndAlso i + 1 < t.Count AndAlso t(i + 1) = "=" Then
                key = t(i)
                i += 2
            End If
            Dim negative = t(i) = "-"
            If negative Then i += 1
            Dim token = t(i)
            Dim value As Object
            If token.StartsWith("'") Then
                value = token.Substring(1, token.Length - 2).Replace("''", "'")
            ElseIf token.StartsWith("@") Then
                value = args(token)
            ElseIf token.ToUpper = "NULL" Then
                value = Nothing
            Else
                value = Decimal.Parse(If(negative, "-", "") & token, CultureInfo.InvariantCulture)
            End If
            given(key) = value
            position += 1
            i += 2
        End While
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each parameter In p.Parameters
            Dim value As Object = Nothing
            If given.TryGetValue(parameter.Key, value) AndAlso Not IsNull(value) Then
                Dim type = parameter.Value
                If type.Contains("DATE") Then
                    value = ParseDate(value).ToString(DateFormat, CultureInfo.InvariantCulture)
                ElseIf type.Contains("INT") OrElse type = "BIT" Then
                    value = CLng(Convert.ToDecimal(value, CultureInfo.InvariantCulture))
                ElseIf type.Contains("DEC") OrElse type.Contains("NUM") OrElse type.Contains("MONEY") OrElse type = "FLOAT" Then
                    ' Decimal and money arguments become Double here, so they lose the exact
                    ' decimal precision that SQL Server keeps.
                    value = Convert.ToDouble(value, CultureInfo.InvariantCulture)
                Else
                    value = Convert.ToString(value, CultureInfo.InvariantCulture)
                End If
            End If
            values(parameter.Key) = value
        Next
        For Each s In p.Body
            Run(s, values, reply, &HFF)
        Next
        reply.Done(&HFE, 1, 0)
    End Sub

    Private Shared Function Closing(t As List(Of String), open As Integer) As Integer
        Dim depth = 0
        For i = open To t.Count - 1
            If t(i) = "(" Then depth += 1
            If t(i) = ")" Then depth -= 1
            If depth = 0 Then Return i
        Next
        Return t.Count - 1
    End Function

    ' Splits the tokens from..upto-1 at the commas outside parentheses.
    Private Shared Function Arguments(t As List(Of String), from As Integer, upto As Integer) As List(Of Integer())
        Dim parts As New List(Of Integer())
        Dim start = from
        Dim depth = 0
        For i = from To upto
            If i = upto OrElse (depth = 0 AndAlso t(i) = ",") Then
                parts.Add({start, i})
                start = i + 1
            ElseIf t(i) = "(" Then
                depth += 1
            ElseIf t(i) = ")" Then
                depth -= 1
            End If
        Next
        Return parts
    End Function

    ' Translates the T-SQL tokens from..upto-1 into SQLite; each parenthesised part is a level of its own.
    Private Function Translate(t As List(Of String), from As Integer, upto As Integer) As String
        Dim out As New List(Of String)
        Dim limit As String = Nothing
        Dim joins As New Stack(Of Integer)
        Dim nested As New HashSet(Of Integer)
        Dim i = from
        While i < upto
            Dim token = t(i)
            Dim u = token.ToUpper
            Dim following = If(i + 1 < upto, t(i + 1), "")
            Dim previous = If(out.Count > 0, out(out.Count - 1).ToUpper, "")
            If u = "TOP" AndAlso (previous = "SELECT" OrElse previous = "DISTINCT") Then
                limit = following
                i += 2
                Continue While
            End If
            If (u = "DBO" OrElse u = "[DBO]") AndAlso following = "." Then
                If previous = "." Then out.RemoveRange(out.Count - 2, 2)
                i += 2
                Continue While
            End If
            If following = "(" AndAlso (u = "CAST" OrElse u = "CONVERT" OrElse u = "DATEADD") Then
                Dim close = Closing(t, i + 1)
                Dim parts = Arguments(t, i + 2, close)
                If u = "CAST" Then
                    Dim asAt = LastAs(t, i + 2, close)
                    out.Add(Cast(Translate(t, i + 2, asAt), t, asAt + 1, Nothing))
                ElseIf u = "CONVERT" Then
                    Dim style = If(parts.Count > 2, t(parts(2)(0)), Nothing)
                    out.Add(Cast(Translate(t, parts(1)(0), parts(1)(1)), t, parts(0)(0), style))
                Else
                    out.Add("dateadd('" & t(i + 2) & "', " & Translate(t, parts(1)(0), parts(1)(1)) & ", " & Translate(t, parts(2)(0), parts(2)(1)) & ")")
                End If
                i = close + 1
                Continue While
            End If
            If token = "(" Then
                Dim close = Closing(t, i)
                out.Add("(" & Translate(t, i + 1, close) & ")")
                i = close + 1
                Continue While
            End If
            If following = "(" AndAlso Functions.ContainsKey(u) Then
                out.Add(Functions(u))
            ElseIf token = "+" AndAlso (previous.StartsWith("'") OrElse following.StartsWith("'")) Then
                out.Add("||")
            ElseIf u = "JOIN" Then
                If joins.Count > 0 Then nested.Add(joins.Peek())
                out.Add(token)
                joins.Push(out.Count)
            ElseIf u = "ON" AndAlso joins.Count > 0 Then
                Dim at = joins.Pop()
                If nested.Contains(at) Then
                    out.Insert(at, "(")
                    out.Add(")")
                End If
                out.Add(token)
            ElseIf token.StartsWith("N'") OrElse token.StartsWith("n'") Then
                out.Add(token.Substring(1))
            Else
                out.Add(token)
            End If
            i += 1
        End While
        If limit IsNot Nothing Then out.Add("LIMIT " & limit)
        Return String.Join(" ", out)
    End Function

    Private Shared Function LastAs(t As List(Of String), from As Integer, upto As Integer) As Integer
        Dim depth = 0
        Dim found = upto
        For i = from To upto - 1
            If t(i) = "(" Then depth += 1
            If t(i) = ")" Then depth -= 1
            If depth = 0 AndAlso t(i).ToUpper = "AS" Then found = i
        Next
        Return found
    End Function

    ' CAST/CONVERT of a translated expression to the type at t(typeAt) (with its length, if any);
    ' CONVERT's style 1 gives money with thousands separators, style 14 the time of day.
    Private Shared Function Cast(expression As String, t As List(Of String), typeAt As Integer, style As String) As String
        Dim type = t(typeAt).ToUpper
        Dim length = If(typeAt + 2 < t.Count AndAlso t(typeAt + 1) = "(", t(typeAt + 2), Nothing)
        Dim sql As String
        Select Case type
            ' Gives text with a 00:00:00 time, not a date without a time as SQL Server's CAST to
            ' DATE does.
            Case "DATE" : Return "todate(" & expression & ")"
            Case "DATETIME", "SMALLDATETIME", "DATETIME2" : Return "todatetime(" & expression & ")"
            Case "INT", "BIGINT", "SMALLINT", "TINYINT", "BIT" : Return "CAST(" & expression & " AS INTEGER)"
            ' Exact numeric types become SQLite REAL here, so values are floating-point, unlike
            ' SQL Server's exact decimal and money.
            Case "MONEY", "DECIMAL", "NUMERIC", "FLOAT", "REAL" : Return "CAST(" & expression & " AS REAL)"
        End Select
        If style = "1" Then
            sql = "fmtmoney(" & expression & ")"
        ElseIf style = "14" Then
            ' Gives HH:mm:ss taken from todatetime's text, without the milliseconds that SQL
            ' Server's style 14 includes.
            sql = "substr(todatetime(" & expression & "), 12)"
        Else
            sql = "CAST(" & expression & " AS TEXT)"
        End If
        Return If(length Is Nothing OrElse length.ToUpper = "MAX", sql, "substr(" & sql & ", 1, " & length & ")")
    End Function
End Class
