' Stand-in for SQL Server: one SqlClient connection, spoken to in TDS 7.4, with its own PostgreSQL connection.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports Npgsql

Public Class TdsSession
    Private ReadOnly Client As TcpClient
    Private Stream As NetworkStream
    Private PacketSize As Integer = 4096
    Private Db As NpgsqlConnection
    Private Translator As Translator
    Private Transaction As Long
    Private Shared LastTransaction As Long
    Private Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Public Sub New(client As TcpClient)
        Me.Client = client
    End Sub

    Public Sub Serve()
        Try
            Stream = Client.GetStream
            While True
                Dim type, status As Byte
                Dim payload = ReadMessage(type, status)
                If payload Is Nothing Then Exit While
                Dim w As New BinaryWriter(New MemoryStream, Encoding.Unicode)
                Dim r As New BinaryReader(New MemoryStream(payload), Encoding.Unicode)
                ' Only an open transaction is rolled back on a connection reset.
                If (status And &H18) = &H8 AndAlso Transaction <> 0 Then EndTransaction("ROLLBACK")
                Select Case type
                    Case 18 : PreLogin(w)
                    Case 16 : Login(payload, w)
                    Case 6 : Done(w, &HFD, &H20, 0, 0)
                    Case 1, 3, 14
                        r.BaseStream.Position = r.ReadInt32
                        If type = 1 Then
                            Results(w, Encoding.Unicode.GetString(payload, r.BaseStream.Position, payload.Length - r.BaseStream.Position),
                                    New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), False)
                        ElseIf type = 3 Then
                            Rpc(r, w)
                        Else
                            TransactionRequest(r, w)
                        End If
                End Select
                Send(DirectCast(w.BaseStream, MemoryStream).ToArray)
            End While
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            Db?.Dispose()
            Client.Close()
        End Try
    End Sub

    Private Function ReadExactly(n As Integer) As Byte()
        Dim buffer(n - 1) As Byte
        Dim got = 0
        While got < n
            Dim k = Stream.Read(buffer, got, n - got)
            If k = 0 Then Return Nothing
            got += k
        End While
        Return buffer
    End Function

    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim all As New MemoryStream
        Dim first = True
        Do
            Dim header = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            all.Write(ReadExactly(header(2) * 256 + header(3) - 8))
            If (header(1) And 1) <> 0 Then Return all.ToArray
        Loop
    End Function

    Private Sub Send(data As Byte())
        Dim offset = 0
        Dim id = 1
        Dim last As Boolean
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - offset)
            last = offset + n >= data.Length
            Dim header As Byte() = {4, If(last, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id Mod 256, 0}
            Stream.Write(header)
            Stream.Write(data, offset, n)
            offset += n
            id += 1
        Loop Until last
    End Sub

    Private Sub PreLogin(w As BinaryWriter)
        ' Encryption is fixed at not supported and MARS at off, so no TLS is ever negotiated,
        ' unlike SQL Server.
        Dim options = {(0, New Byte() {16, 0, 0, 0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (4, New Byte() {0})}
        Dim offset = options.Length * 5 + 1
        For Each o In options
            w.Write(New Byte() {o.Item1, offset >> 8, offset And 255, 0, o.Item2.Length})
            offset += o.Item2.Length
        Next
        w.Write(CByte(&HFF))
        For Each o In options
            w.Write(o.Item2)
        Next
    End Sub

    ''' <summary>
    ''' No user name, password or requested database is checked or used: any login succeeds and the
    ''' session lands in the PostgreSQL database, unlike SQL Server.
    ''' </summary>
    Private Sub Login(payload As Byte(), w As BinaryWriter)
        PacketSize = BitConverter.ToInt32(payload, 8)
        Db = New NpgsqlConnection(PostgresConnection)
        Db.Open()
        Translator = New Translator(Db)
        EnvChange(w, 1, Db.Database, "master")
        EnvChange(w, 7, Collation, New Byte() {})
        Token(w, &HAD, Sub(b)
                           b.Write(New Byte() {1, &H74, 0, 0, 4})
                           Text(b, "Microsoft SQL Server", False)
                           b.Write(New Byte() {16, 0, 0, 0})
                       End Sub)
        EnvChange(w, 4, CStr(PacketSize), "4096")
        w.Write(New Byte() {&HAE, &HFF})
        Done(w, &HFD, 0, 0, 0)
    End Sub

    Private Sub TransactionRequest(r As BinaryReader, w As BinaryWriter)
        Dim request = r.ReadUInt16
        If request = 5 Then
            Dim level = r.ReadByte
            ' Read uncommitted and snapshot both fall back to READ COMMITTED here, where SQL
            ' Server honours them.
            Translator.Execute("BEGIN ISOLATION LEVEL " & If(level = 3, "REPEATABLE READ", If(level = 4, "SERIALIZABLE", "READ COMMITTED")))
            Transaction = Threading.Interlocked.Increment(LastTransaction)
            Translator.InTransaction = True
            EnvChange(w, 8, BitConverter.GetBytes(Transaction), New Byte() {})
        ElseIf request = 7 OrElse request = 8 Then
            Dim descriptor = BitConverter.GetBytes(Transaction)
            EndTransaction(If(request = 7, "COMMIT", "ROLLBACK"))
            EnvChange(w, If(request = 7, 9, 10), New Byte() {}, descriptor)
        End If
        ' Any other request, such as saving a transaction point, is only acknowledged here; SQL
        ' Server would act on it.
        Done(w, &HFD, 0, 0, 0)
    End Sub

    Private Sub EndTransaction(sql As String)
        If Transaction <> 0 Then Translator.Execute(sql)
        Transaction = 0
        Translator.InTransaction = False
    End Sub

    Private Sub Rpc(r As BinaryReader, w As BinaryWriter)
        Dim nameLength = r.ReadUInt16
        ' The procedure name is skipped, so every RPC runs as if it were sp_executesql: the first
        ' value is the statement, the second (its declarations) is ignored and the rest become
        ' variables.
        r.ReadBytes(If(nameLength = &HFFFF, 2, nameLength * 2))
        r.ReadUInt16()
        Dim values As New List(Of Object)
        Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte * 2))
            ' Status flags are dropped, so OUTPUT parameters never get values back, and the return
            ' status sent is always 0, unlike SQL Server.
            r.ReadByte()
            values.Add(ReadValue(r))
            If values.Count > 2 Then vars(name) = values(values.Count - 1)
        End While
        Results(w, values(0), vars, True)
    End Sub

    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte
        Dim b As Byte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F
                r.ReadByte()
                b = r.ReadBytes(r.ReadByte)
                If b.Length = 0 Then Return DBNull.Value
                If type = &H68 Then Return b(0) <> 0
                If type = &H6D Then Return BitConverter.ToDouble(b)
                If type = &H6F Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3))
                Select Case b.Length
                    Case 1 : Return CInt(b(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(b))
                    Case 4 : Return BitConverter.ToInt32(b)
                    Case Else : Return BitConverter.ToInt64(b)
                End Select
            Case &H6A, &H6C
                r.ReadBytes(2)
                Dim scale = r.ReadByte
                b = r.ReadBytes(r.ReadByte)
                If b.Length = 0 Then Return DBNull.Value
                Dim m(11) As Byte
                Array.Copy(b, 1, m, 0, Math.Min(12, b.Length - 1))
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, scale)
            Case &HE7, &HA5
                Dim max = r.ReadUInt16
                If type = &HE7 Then r.ReadBytes(5)
                If max = &HFFFF Then
                    b = ReadPlp(r)
                Else
                    Dim n = r.ReadUInt16
                    b = If(n = &HFFFF, Nothing, r.ReadBytes(n))
                End If
            Case &H22, &H63
                r.ReadInt32()
                If type = &H63 Then r.ReadBytes(5)
                Dim n = r.ReadInt32
                b = If(n = -1, Nothing, r.ReadBytes(n))
            Case Else
                Throw New NotSupportedException("TDS type " & type)
        End Select
        If b Is Nothing Then Return DBNull.Value
        Return If(type = &HE7 OrElse type = &H63, Encoding.Unicode.GetString(b), b)
    End Function

    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64 = UInt64.MaxValue Then Return Nothing
        Dim all As New MemoryStream
        Do
            Dim n = r.ReadUInt32
            If n = 0 Then Return all.ToArray
            all.Write(r.ReadBytes(n))
        Loop
    End Function

    ''' <summary>A batch's results; an RPC (sp_executesql) ends in DONEPROC, its statements in DONEINPROC.</summary>
    Private Sub Results(w As BinaryWriter, sql As String, vars As Dictionary(Of String, Object), rpc As Boolean)
        Dim results = Translator.Run(sql, vars)
        Dim statementDone = If(rpc, &HFF, &HFD)
        For i = 0 To results.Count - 1
            Dim r = results(i)
            Dim more = If(rpc OrElse i < results.Count - 1, 1, 0)
            If r.Err IsNot Nothing Then
                Token(w, &HAA, Sub(b)
                                   b.Write(50000)
                                   b.Write(New Byte() {1, 16})
                                   Text(b, r.Err, True)
                                   Text(b, "standin", False)
                                   Text(b, "", False)
                                   b.Write(1)
                               End Sub)
                Done(w, statementDone, more Or 2, 0, 0)
            Else
                If r.Names IsNot Nothing Then Table(w, r)
                Done(w, statementDone, more Or &H10, If(r.Names Is Nothing, 0, &HC1), r.Count)
            End If
        Next
        If rpc Then
            w.Write(CByte(&H79))
            w.Write(0)
            Done(w, &HFE, 0, 0, 0)
        ElseIf results.Count = 0 Then
            Done(w, &HFD, 0, 0, 0)
        End If
    End Sub

    Private Shared Function Kind(t As Type) As Char
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16 : Return "2"c
            Case TypeCode.Int32 : Return "4"c
            Case TypeCode.Int64 : Return "8"c
            Case TypeCode.Boolean : Return "b"c
            Case TypeCode.Single, TypeCode.Double : Return "f"c
            Case TypeCode.Decimal : Return "d"c
            Case TypeCode.DateTime : Return "t"c
        End Select
        Return If(t Is GetType(Byte()), "x"c, "s"c)
    End Function

    Private Shared Function Scale(d As Decimal) As Integer
        Return (Decimal.GetBits(d)(3) >> 16) And &HFF
    End Function

    Private Shared Sub Table(w As BinaryWriter, r As Result)
        Dim kinds = r.Types.Select(AddressOf Kind).ToArray
        Dim scales(kinds.Length - 1) As Integer
        For Each row In r.Rows
            For c = 0 To kinds.Length - 1
                If kinds(c) = "d"c AndAlso Not IsDBNull(row(c)) Then scales(c) = Math.Max(scales(c), Scale(row(c)))
            Next
        Next
        w.Write(CByte(&H81))
        w.Write(CUShort(kinds.Length))
        For c = 0 To kinds.Length - 1
            w.Write(0)
            w.Write(CUShort(1))
            Select Case kinds(c)
                Case "2"c, "4"c, "8"c : w.Write(New Byte() {&H26, Val(kinds(c))})
                Case "b"c : w.Write(New Byte() {&H68, 1})
                Case "f"c : w.Write(New Byte() {&H6D, 8})
                ' Decimals are declared with precision 38 and the largest scale found in the rows,
                ' not the column's declared precision and scale as SQL Server reports.
                Case "d"c : w.Write(New Byte() {&H6A, 17, 38, scales(c)})
                Case "t"c : w.Write(New Byte() {&H6F, 8})
                ' Binary and text columns are always declared as max-length varbinary and
                ' nvarchar, whatever length the source column has.
                Case "x"c : w.Write(New Byte() {&HA5, &HFF, &HFF})
                Case Else
                    w.Write(New Byte() {&HE7, &HFF, &HFF})
                    w.Write(Collation)
            End Select
            Text(w, r.Names(c), False)
        Next
        For Each row In r.Rows
            w.Write(CByte(&HD1))
            For c = 0 To kinds.Length - 1
                Dim v = row(c)
                Dim plp = kinds(c) = "x"c OrElse kinds(c) = "s"c
                If IsDBNull(v) Then
                    If plp Then w.Write(UInt64.MaxValue) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case kinds(c)
                    Case "2"c : w.Write(CByte(2)) : w.Write(CShort(v))
                    Case "4"c : w.Write(CByte(4)) : w.Write(CInt(v))
                    Case "8"c : w.Write(CByte(8)) : w.Write(CLng(v))
                    Case "b"c : w.Write(New Byte() {1, If(v, 1, 0)})
                    Case "f"c : w.Write(CByte(8)) : w.Write(CDbl(v))
                    Case "d"c
                        Dim bits = Decimal.GetBits(v)
                        Dim m = New BigInteger(BitConverter.GetBytes(bits(0)).Concat(BitConverter.GetBytes(bits(1))).Concat(BitConverter.GetBytes(bits(2))).Concat({0}).ToArray) * BigInteger.Pow(10, scales(c) - Scale(v))
                        Dim bytes(15) As Byte
                        Dim mb = m.ToByteArray
                        Array.Copy(mb, bytes, Math.Min(16, mb.Length))
                        w.Write(New Byte() {17, If(v < 0, 0, 1)})
                        w.Write(bytes)
                    Case "t"c
                        Dim t = CDate(v)
                        w.Write(CByte(8))
                        w.Write((t.Date - New DateTime(1900, 1, 1)).Days)
                        ' Every date and time value is sent as the old datetime type, so a date or
                        ' a finer-grained time comes back as datetime rounded to 1/300 second.
                        w.Write(CUInt(Math.Min(25919999, Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3))))
                    Case Else
                        Dim data = If(kinds(c) = "x"c, DirectCast(v, Byte()), Encoding.Unicode.GetBytes(v.ToString))
                        w.Write(CULng(data.Length))
                        If data.Length > 0 Then w.Write(data.Length) : w.Write(data)
                        w.Write(0)
                End Select
            Next
        Next
    End Sub

    Private Shared Sub Done(w As BinaryWriter, token As Byte, status As Integer, command As Integer, count As Long)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(count)
    End Sub

    Private Shared Sub Text(w As BinaryWriter, s As String, longLength As Boolean)
        If longLength Then w.Write(CUShort(s.Length)) Else w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Shared Sub Token(w As BinaryWriter, token As Byte, body As Action(Of BinaryWriter))
        Dim b As New BinaryWriter(New MemoryStream, Encoding.Unicode)
        body(b)
        Dim data = DirectCast(b.BaseStream, MemoryStream).ToArray
        w.Write(token)
        w.Write(CUShort(data.Length))
        w.Write(data)
    End Sub

    Private Shared Sub EnvChange(w As BinaryWriter, type As Byte, newValue As Object, oldValue As Object)
        Token(w, &HE3, Sub(b)
                           b.Write(type)
                           For Each v In {newValue, oldValue}
                               If TypeOf v Is String Then
                                   Text(b, v, False)
                               Else
                                   b.Write(CByte(v.Length))
                                   b.Write(DirectCast(v, Byte()))
                               End If
                           Next
                       End Sub)
    End Sub
End Class
