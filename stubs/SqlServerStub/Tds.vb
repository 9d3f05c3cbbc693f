' SQL Server stand-in for running and testing the site here: not SQL Server. It listens on
' 127.0.0.1 and speaks the part of TDS 7.4 that Mono's System.Data.SqlClient uses (PRELOGIN
' without encryption, LOGIN7 accepting any login, SQL batches, sp_executesql RPCs), handing each
' request to the T-SQL engine in TSql.vb. Usage: SqlServerStub [port] [script.sql ...]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim engine As New Engine()
        For Each script In args.Skip(1)
            engine.RunScript(File.ReadAllText(script))
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 0, CInt(args(0)), 1433))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client, engine)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient, engine As Engine)
        Using client
            Dim stream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Dim reply As New TokenWriter()
                    Select Case type
                        Case &H12 : reply.PreLogin()
                        Case &H10 : reply.LoginAck()
                        Case &H1 : engine.Execute(Encoding.Unicode.GetString(message, HeadersLength(message), message.Length - HeadersLength(message)), Nothing, reply, False)
                        Case &H3 : RunRpc(message, engine, reply)
                        Case Else : reply.Done(&HFD, &H20, -1)
                    End Select
                    Send(stream, reply.ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Private Function HeadersLength(message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    Private Function ReadExact(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim read = 0
        While read < count
            Dim n = stream.Read(buffer, read, count - read)
            If n = 0 Then Return Nothing
            read += n
        End While
        Return buffer
    End Function

    ' A message may span several packets; the last has the end-of-message bit.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header = ReadExact(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            message.Write(ReadExact(stream, header(2) * 256 + header(3) - 8))
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Sub Send(stream As Stream, data As Byte())
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            Dim last = offset + size >= data.Length
            Dim length = size + 8
            stream.Write({4, CByte(If(last, 1, 0)), CByte(length >> 8), CByte(length And 255), 0, 0, packetId, 0}, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    ' An RPC: sp_executesql (procedure id 10) with the statement, its declarations, then the typed parameters.
    Private Sub RunRpc(message As Byte(), engine As Engine, reply As TokenWriter)
        Dim r As New BinaryReader(New MemoryStream(message))
        r.BaseStream.Position = HeadersLength(message)
        Dim nameLength = r.ReadUInt16()
        Dim procName = If(nameLength = &HFFFF, "sp_executesql", Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)))
        If nameLength = &HFFFF Then r.ReadUInt16()
        r.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            ' The parameter's status byte, which flags OUTPUT parameters, is skipped, so no output
            ' values are returned as SQL Server would return them.
            r.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        ' Only sp_executesql runs; any other procedure name throws NotSupportedException, unlike
        ' SQL Server, which runs the named procedure.
        If procName.ToLower <> "sp_executesql" Then Throw New NotSupportedException("RPC " & procName)
        Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each value In values.Skip(2)
            args(value.Key) = value.Value
        Next
        engine.Execute(CStr(values(0).Value), args, reply, True)
    End Sub

    Private Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D
                r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return Nothing
                If type = &H6D Then Return If(length = 4, CDbl(r.ReadSingle()), r.ReadDouble())
                Select Case length
                    Case 1 : Return CLng(r.ReadByte())
                    Case 2 : Return CLng(r.ReadInt16())
                    Case 4 : Return CLng(r.ReadInt32())
                    Case Else : Return r.ReadInt64()
                End Select
            Case &H6A, &H6C
                r.ReadBytes(2)
                Dim scale = r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return Nothing
                Dim positive = r.ReadByte() = 1
                Dim magnitude = r.ReadBytes(length - 1)
                Dim value As Decimal = 0
                For i = magnitude.Length - 1 To 0 Step -1
                    value = value * 256 + magnitude(i)
                Next
                value /= CDec(Math.Pow(10, scale))
                Return CDbl(If(positive, value, -value))
            Case &HE7, &HA7, &HAF, &HEF
                Dim maxLength = r.ReadUInt16()
                r.ReadBytes(5)
                Dim bytes As Byte()
                If maxLength = &HFFFF Then
                    If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
                    Dim all As New MemoryStream()
                    Do
                        Dim chunk = r.ReadUInt32()
                        If chunk = 0 Then Exit Do
                        all.Write(r.ReadBytes(CInt(chunk)))
                    Loop
                    bytes = all.ToArray()
                Else
                    Dim length = r.ReadUInt16()
                    If length = &HFFFF Then Return Nothing
                    bytes = r.ReadBytes(length)
                End If
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(bytes), Encoding.Latin1.GetString(bytes))
            Case Else
                ' Any other parameter type throws here, datetime included, although SQL Server
                ' accepts it.
                Throw New NotSupportedException("parameter type " & type)
        End Select
    End Function
End Module

' Builds the token stream of one reply.
Public Class TokenWriter
    ReadOnly buffer As New MemoryStream()
    ReadOnly w As New BinaryWriter(buffer)
    Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Function ToArray() As Byte()
        Return buffer.ToArray()
    End Function

    Private Sub BVarchar(text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Sub PreLogin()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS; then their data.
        w.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF})
        w.Write(New Byte() {16, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
    End Sub

    Private Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + newValue.Length + oldValue.Length))
        w.Write(type)
        w.Write(newValue)
        w.Write(oldValue)
    End Sub

    Private Shared Function BVarcharBytes(text As String) As Byte()
        Return New Byte() {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

    Public Sub LoginAck()
        ' The database is always reported as this fixed name, whatever the LOGIN7 request asked
        ' for. SQL Server switches to the requested database.
        EnvChange(1, BVarcharBytes("OnlineSalesOrders"), BVarcharBytes("master"))
        EnvChange(7, New Byte() {5}.Concat(Collation).ToArray(), {0})
        EnvChange(4, BVarcharBytes("4096"), BVarcharBytes("4096"))
        Dim name = Encoding.Unicode.GetBytes("SQL Server stand-in")
        w.Write(CByte(&HAD))
        w.Write(CUShort(10 + name.Length))
        w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(name.Length \ 2)})
        w.Write(name)
        w.Write(New Byte() {16, 0, 0, 0})
        Done(&HFD, 0, -1)
    End Sub

    ' DONE (&HFD), DONEPROC (&HFE) or DONEINPROC (&HFF); a count of -1 sends none.
    Public Sub Done(token As Byte, status As Integer, count As Long)
        w.Write(token)
        w.Write(CUShort(status Or If(count >= 0, &H10, 0)))
        w.Write(CUShort(0))
        w.Write(CULng(Math.Max(count, 0)))
    End Sub

    Public Sub [Error](message As String)
        Dim body As New MemoryStream()
        Dim b As New BinaryWriter(body)
        ' Every error goes out as number 50000, state 1, severity 16, whatever failed, unlike SQL
        ' Server, which sends the failing error's own number.
        b.Write(50000)
        b.Write(New Byte() {1, 16})
        b.Write(CUShort(message.Length))
        b.Write(Encoding.Unicode.GetBytes(message))
        b.Write(New Byte() {0, 0})
        b.Write(1)
        w.Write(CByte(&HAA))
        w.Write(CUShort(body.Length))
        w.Write(body.ToArray())
    End Sub

    ' COLMETADATA and ROW tokens; kinds: D datetime, M decimal (with its scale), I int, L bigint, F float, else text.
    Public Sub ResultSet(names As String(), kinds As String(), scales As Integer(), rows As List(Of Object()))
        w.Write(CByte(&H81))
        w.Write(CUShort(names.Length))
        For i = 0 To names.Length - 1
            w.Write(0)
            w.Write(CUShort(1))
            Select Case kinds(i)
                Case "D" : w.Write(New Byte() {&H6F, 8})
                Case "M" : w.Write(New Byte() {&H6A, 17, 38, CByte(scales(i))})
                Case "I" : w.Write(New Byte() {&H26, 4})
                Case "L" : w.Write(New Byte() {&H26, 8})
                Case "F" : w.Write(New Byte() {&H6D, 8})
                Case Else
                    w.Write(CByte(&HE7))
                    w.Write(CUShort(8000))
                    w.Write(Collation)
            End Select
            BVarchar(names(i))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To names.Length - 1
                WriteValue(kinds(i), scales(i), row(i))
            Next
        Next
    End Sub

    Private Sub WriteValue(kind As String, scale As Integer, value As Object)
        Dim isNull = value Is Nothing OrElse IsDBNull(value)
        If isNull AndAlso kind = "T" Then
            w.Write(UShort.MaxValue)
        ElseIf isNull Then
            w.Write(CByte(0))
        Else
            Select Case kind
                Case "D"
                    Dim d = Engine.ParseDate(value)
                    w.Write(CByte(8))
                    w.Write(CInt((d.Date - #1/1/1900#).TotalDays))
                    w.Write(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                Case "M"
                    Dim number = Math.Round(Convert.ToDecimal(value, Globalization.CultureInfo.InvariantCulture), scale)
                    Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(number) * CDec(Math.Pow(10, scale))))
                    w.Write(CByte(17))
                    w.Write(CByte(If(number < 0, 0, 1)))
                    w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
                Case "I"
                    w.Write(CByte(4))
                    w.Write(CInt(Convert.ToInt64(value)))
                Case "L"
                    w.Write(CByte(8))
                    w.Write(Convert.ToInt64(value))
                Case "F"
                    w.Write(CByte(8))
                    w.Write(Convert.ToDouble(value))
                Case Else
                    Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                    w.Write(CUShort(bytes.Length))
                    w.Write(bytes)
            End Select
        End If
    End Sub
End Class
