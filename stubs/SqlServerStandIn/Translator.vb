' Stand-in for SQL Server: turns the T-SQL that SqlClient sends into PostgreSQL statements and runs them.
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes

''' <summary>One result of a statement: a table of rows, or a count of rows affected.</summary>
Public Class Result
    Public Names As String()
    Public Types As Type()
    Public Rows As New List(Of Object())
    Public Count As Long = -1
    Public Err As String
End Class

Public Class Token
    Public Kind As Char ' I identifier, S string, V @variable, N number, P punctuation
    Public Text As String
    Public Sub New(kind As Char, text As String)
        Me.Kind = kind : Me.Text = text
    End Sub
    Public Function IsWord(ParamArray words As String()) As Boolean
        Return Kind = "I"c AndAlso words.Contains(Text.ToUpperInvariant)
    End Function
End Class

Public Class Translator
    Private ReadOnly Db As NpgsqlConnection
    Public InTransaction As Boolean

    Public Sub New(db As NpgsqlConnection)
        Me.Db = db
    End Sub

    Public Shared Function Tokenize(sql As String) As List(Of Token)
        Dim list As New List(Of Token)
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            Dim start = i
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2)
                i = If(e < 0, sql.Length, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1 : start = i
                i += 1
                While i < sql.Length
                    If sql(i) = "'"c Then
                        If i + 1 < sql.Length AndAlso sql(i + 1) = "'"c Then i += 2 : Continue While
                        Exit While
                    End If
                    i += 1
                End While
                i += 1
                list.Add(New Token("S"c, sql.Substring(start, Math.Min(i, sql.Length) - start)))
            ElseIf c = "["c Then
                Dim e = sql.IndexOf("]"c, i)
                list.Add(New Token("I"c, sql.Substring(i + 1, e - i - 1)))
                i = e + 1
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c Then
                i += 1
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_$@".Contains(sql(i))) : i += 1 : End While
                list.Add(New Token(If(c = "@"c, "V"c, "I"c), sql.Substring(start, i - start)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < sql.Length AndAlso Char.IsDigit(sql(i + 1))) Then
                While i < sql.Length AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                list.Add(New Token("N"c, sql.Substring(start, i - start)))
            Else
                i += If(i + 1 < sql.Length AndAlso {"<>", "<=", ">=", "!="}.Contains(sql.Substring(i, 2)), 2, 1)
                list.Add(New Token("P"c, sql.Substring(start, i - start)))
            End If
        End While
        Return list
    End Function

    ''' <summary>Splits a batch into its statements, as SQL Server reads one with no semicolons.</summary>
    Public Shared Function Split(tokens As List(Of Token)) As List(Of List(Of Token))
        Dim statements As New List(Of List(Of Token))
        Dim current As New List(Of Token)
        Dim depth = 0
        For Each t In tokens
            If t.Text = "(" Then depth += 1
            If t.Text = ")" Then depth -= 1
            If depth = 0 AndAlso t.Text = ";" Then
                If current.Count > 0 Then statements.Add(current)
                current = New List(Of Token)
                Continue For
            End If
            Dim starts = False
            If depth = 0 AndAlso current.Count > 0 Then
                Dim head = current(0).Text.ToUpperInvariant
                ' Only these keywords start a statement; IF, WHILE, BEGIN…END, EXEC and WITH get
                ' no handling and reach PostgreSQL as written, unlike in SQL Server.
                If t.IsWord("INSERT", "UPDATE", "DELETE", "DECLARE", "CREATE", "DROP", "ALTER", "TRUNCATE") Then
                    starts = True
                ElseIf t.IsWord("SET") Then
                    starts = head <> "UPDATE"
                ElseIf t.IsWord("SELECT") Then
                    Dim prev = current(current.Count - 1)
                    starts = Not prev.IsWord("UNION", "ALL", "EXCEPT", "INTERSECT") AndAlso
                             Not (head = "INSERT" AndAlso Not current.Any(Function(x) x.IsWord("VALUES", "SELECT")))
                End If
            End If
            If starts Then
                statements.Add(current)
                current = New List(Of Token)
            End If
            current.Add(t)
        Next
        If current.Count > 0 Then statements.Add(current)
        Return statements
    End Function

    Private Shared Function Close(tokens As List(Of Token), open As Integer) As Integer
        Dim depth = 0
        For i = open To tokens.Count - 1
            If tokens(i).Text = "(" Then depth += 1
            If tokens(i).Text = ")" Then depth -= 1
            If depth = 0 Then Return i
        Next
        Return tokens.Count - 1
    End Function

    Private Shared Function Arguments(tokens As List(Of Token), open As Integer, close As Integer) As List(Of List(Of Token))
        Dim args As New List(Of List(Of Token)) From {New List(Of Token)}
        Dim depth = 0
        For i = open + 1 To close - 1
            Dim t = tokens(i)
            If t.Text = "(" Then depth += 1
            If t.Text = ")" Then depth -= 1
            If depth = 0 AndAlso t.Text = "," Then args.Add(New List(Of Token)) Else args(args.Count - 1).Add(t)
        Next
        Return args
    End Function

    ''' <summary>Rewrites the T-SQL that PostgreSQL lacks; the functions, types and + on text live in stubs/tsql.sql.</summary>
    Public Shared Function ToPostgres(tokens As List(Of Token)) As String
        Dim sb As New StringBuilder
        Dim i = 0
        While i < tokens.Count
            Dim t = tokens(i)
            Dim nextIsParen = i + 1 < tokens.Count AndAlso tokens(i + 1).Text = "("
            If t.IsWord("ISNULL") AndAlso nextIsParen Then
                sb.Append("COALESCE ")
            ElseIf t.IsWord("GETDATE") AndAlso nextIsParen Then
                ' PostgreSQL's LOCALTIMESTAMP holds the transaction's start time, so within a
                ' transaction every GETDATE() gives the same value, while SQL Server reads the
                ' clock per statement.
                sb.Append("LOCALTIMESTAMP ")
                i = Close(tokens, i + 1)
            ElseIf t.IsWord("CONVERT") AndAlso nextIsParen Then
                Dim last = Close(tokens, i + 1)
                Dim args = Arguments(tokens, i + 1, last)
                Dim value = ToPostgres(args(1))
                Dim style = If(args.Count > 2, ToPostgres(args(2)).Trim, "")
                Select Case style
                    ' Style 103 always formats the value as dd/mm/yyyy text, whatever the target
                    ' type; SQL Server also uses it to parse such text into a date. Any other
                    ' style is dropped.
                    Case "103" : sb.Append("TO_CHAR(" & value & ", 'DD/MM/YYYY') ")
                    Case Else : sb.Append("CAST(" & value & " AS " & ToPostgres(args(0)) & ") ")
                End Select
                i = last
            Else
                sb.Append(t.Text).Append(" "c)
            End If
            i += 1
        End While
        Return sb.ToString
    End Function

    ''' <summary>For each column of a SELECT's list: False where SQL Server gives it no name.</summary>
    Public Shared Function Named(tokens As List(Of Token)) As List(Of Boolean)
        Dim result As New List(Of Boolean)
        If tokens.Count = 0 OrElse Not tokens(0).IsWord("SELECT") Then Return Nothing
        Dim item As New List(Of Token)
        Dim depth = 0
        For i = 1 To tokens.Count
            Dim t = If(i < tokens.Count, tokens(i), Nothing)
            Dim ends = t Is Nothing OrElse (depth = 0 AndAlso (t.Text = "," OrElse t.IsWord("FROM", "WHERE", "ORDER", "GROUP", "UNION")))
            If ends Then
                If item.Count > 0 AndAlso item.Last.Text = "*" AndAlso (item.Count = 1 OrElse item(item.Count - 2).Text = ".") Then Return Nothing
                Dim n = item.Count
                Dim isColumn = n > 0 AndAlso item.All(Function(x) x.Kind = "I"c OrElse x.Text = ".")
                Dim hasAlias = n > 1 AndAlso item(n - 1).Kind = "I"c AndAlso Not item(n - 1).IsWord("END") AndAlso
                               (item(n - 2).IsWord("AS") OrElse item(n - 2).Text = ")" OrElse item(n - 2).Kind <> "P"c)
                result.Add(isColumn OrElse hasAlias)
                item.Clear()
                If t Is Nothing OrElse t.Text <> "," Then Exit For
                Continue For
            End If
            If t.Text = "(" Then depth += 1
            If t.Text = ")" Then depth -= 1
            If Not (item.Count = 0 AndAlso t.IsWord("DISTINCT")) Then item.Add(t)
        Next
        Return result
    End Function

    Private Function Command(sql As String, statement As List(Of Token), vars As Dictionary(Of String, Object)) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand(sql, Db) With {.CommandTimeout = 0}
        For Each t In statement.Where(Function(x) x.Kind = "V"c).Select(Function(x) x.Text).Distinct
            If Not vars.ContainsKey(t) OrElse cmd.Parameters.Contains(t) Then Continue For
            Dim value = If(vars(t), DBNull.Value)
            If TypeOf value Is String OrElse value Is DBNull.Value Then
                cmd.Parameters.Add(New NpgsqlParameter(t, NpgsqlDbType.Unknown) With {.Value = value})
            Else
                cmd.Parameters.AddWithValue(t, value)
            End If
        Next
        Return cmd
    End Function

    Public Sub Execute(sql As String)
        Using cmd As New NpgsqlCommand(sql, Db)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs a batch; vars holds sp_executesql's parameters. A statement that fails inside a transaction
    ''' is undone alone, as SQL Server does, and the transaction goes on.</summary>
    Public Function Run(sql As String, vars As Dictionary(Of String, Object)) As List(Of Result)
        Dim results As New List(Of Result)
        Dim types As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each statement In Split(Tokenize(sql))
            ' Only one variable per DECLARE is read, where SQL Server accepts a comma list.
            If statement(0).IsWord("DECLARE") Then
                Dim name = statement(1).Text
                Dim at = statement.FindIndex(Function(x) x.Text = "=")
                Dim typeStart = If(statement(2).IsWord("AS"), 3, 2)
                types(name) = ToPostgres(statement.GetRange(typeStart, If(at < 0, statement.Count, at) - typeStart))
                vars(name) = Nothing
                If at < 0 Then Continue For
                statement = statement.GetRange(at - 1, statement.Count - at + 1)
                statement.Insert(0, New Token("I"c, "SET"))
                statement(1) = New Token("V"c, name)
            End If
            If InTransaction Then Execute("SAVEPOINT standin_statement")
            Try
                ' Only SET @v = … assigns a variable; SELECT @v = … is passed on unchanged, unlike
                ' SQL Server, which assigns from it.
                If statement(0).IsWord("SET") AndAlso statement(1).Kind = "V"c Then
                    Dim expr = ToPostgres(statement.GetRange(3, statement.Count - 3))
                    If types.ContainsKey(statement(1).Text) Then expr = "CAST((" & expr & ") AS " & types(statement(1).Text) & ")"
                    Using cmd = Command("SELECT " & expr, statement, vars)
                        vars(statement(1).Text) = cmd.ExecuteScalar
                    End Using
                Else
                    results.Add(Query(statement, vars))
                End If
            Catch ex As Exception
                If InTransaction Then Execute("ROLLBACK TO SAVEPOINT standin_statement")
                results.Add(New Result With {.Err = If(TryCast(ex, PostgresException)?.MessageText, ex.Message)})
                ' The batch stops at the first failing statement, whereas SQL Server goes on with
                ' the next statement after many errors of this severity.
                Exit For
            End Try
        Next
        Return results
    End Function

    Private Function Query(statement As List(Of Token), vars As Dictionary(Of String, Object)) As Result
        Dim r As New Result
        Dim spelled As New Dictionary(Of String, String)
        For Each t In statement.Where(Function(x) x.Kind = "I"c)
            spelled(t.Text.ToLowerInvariant) = t.Text
        Next
        Dim namedColumns = Named(statement)
        Using cmd = Command(ToPostgres(statement), statement, vars), reader = cmd.ExecuteReader
            If reader.FieldCount = 0 Then
                r.Count = reader.RecordsAffected
                Return r
            End If
            ReDim r.Names(reader.FieldCount - 1), r.Types(reader.FieldCount - 1)
            For c = 0 To reader.FieldCount - 1
                Dim name = reader.GetName(c)
                r.Names(c) = If(namedColumns IsNot Nothing AndAlso c < namedColumns.Count AndAlso Not namedColumns(c), "",
                                If(spelled.ContainsKey(name), spelled(name), name))
                r.Types(c) = reader.GetFieldType(c)
            Next
            While reader.Read
                Dim row(reader.FieldCount - 1) As Object
                reader.GetValues(row)
                r.Rows.Add(row)
            End While
            r.Count = r.Rows.Count
        End Using
        Return r
    End Function
End Class
