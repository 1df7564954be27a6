' STAND-IN for Microsoft SQL Server, which these machines cannot run. It listens on a loopback
' port and speaks the part of TDS 7.4 that System.Data.SqlClient uses (PRELOGIN without
' encryption, LOGIN7, SQL batches and sp_executesql calls), and runs each batch on SQLite through
' TSql.Rewrite. On an empty database file it first runs the schema script and the seed.
'   mono SqlServerStandIn.exe PORT DATABASE-FILE SCHEMA.sql SEED.sql
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text

Module Program
    Private engine As SqliteEngine

    Sub Main(ByVal args() As String)
        Dim blnNew As Boolean = Not File.Exists(args(1)) OrElse New FileInfo(args(1)).Length = 0
        engine = New SqliteEngine(args(1))
        engine.Execute("PRAGMA synchronous = OFF")
        If blnNew Then
            engine.Execute(File.ReadAllText(args(2)))
            engine.Execute(File.ReadAllText(args(3)))
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using client
                client.NoDelay = True
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim type As Integer
                    Dim message As Byte() = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Dim reply As New TokenWriter
                    Select Case type
                        Case &H12 : SendPreLogin(stream) : Continue Do
                        ' The login message is never read, so any user name and password connect,
                        ' unlike SQL Server, which checks them before answering.
                        Case &H10 : reply.LoginAck()
                        Case &H1 : RunBatch(reply, Encoding.Unicode.GetString(message, HeadersLength(message), message.Length - HeadersLength(message)), Nothing, False)
                        Case &H3 : RunRpc(reply, message)
                        Case &H6 : reply.Done(&H20, 0, 0, &HFD)
                        Case Else : reply.Done(0, 0, 0, &HFD)
                    End Select
                    Send(stream, &H4, reply.ToArray())
                Loop
            End Using
        Catch ex As IOException
        End Try
    End Sub

    Private Function HeadersLength(ByVal message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Integer) As Byte()
        Dim body As New MemoryStream
        Do
            Dim header(7) As Byte
            If Not ReadFully(stream, header, 8) Then Return Nothing
            type = header(0)
            Dim length As Integer = header(2) * 256 + header(3) - 8
            Dim data(length - 1) As Byte
            If Not ReadFully(stream, data, length) Then Return Nothing
            body.Write(data, 0, length)
            If (header(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadFully(ByVal stream As Stream, ByVal buffer As Byte(), ByVal count As Integer) As Boolean
        Dim offset As Integer = 0
        Do While offset < count
            Dim n As Integer = stream.Read(buffer, offset, count - offset)
            If n <= 0 Then Return False
            offset += n
        Loop
        Return True
    End Function

    Private Sub Send(ByVal stream As Stream, ByVal type As Byte, ByVal data As Byte())
        ' Packets are always cut to 4096 bytes, whatever packet size the client asked for, where
        ' SQL Server uses the size it agreed with the client.
        Const Size As Integer = 4096 - 8
        Dim offset As Integer = 0
        Dim packet As Byte = 1
        Do
            Dim n As Integer = Math.Min(Size, data.Length - offset)
            Dim last As Boolean = offset + n >= data.Length
            Dim header As Byte() = {type, If(last, CByte(1), CByte(0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, packet, 0}
            stream.Write(header.Concat(data.Skip(offset).Take(n)).ToArray(), 0, n + 8)
            offset += n
            packet = CByte((packet + 1) And 255)
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub

    ''' <summary>Answers VERSION, ENCRYPTION (not supported), INSTOPT, THREADID and MARS (off).</summary>
    Private Sub SendPreLogin(ByVal stream As Stream)
        Dim options As Byte()() = {New Byte() {11, 0, 12, 56, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim table As New MemoryStream, data As New MemoryStream
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            table.Write(New Byte() {CByte(i), CByte((offset + data.Length) >> 8), CByte((offset + data.Length) And 255), 0, CByte(options(i).Length)}, 0, 5)
            data.Write(options(i), 0, options(i).Length)
        Next
        table.WriteByte(&HFF)
        data.WriteTo(table)
        Send(stream, &H4, table.ToArray())
    End Sub

    Private Sub RunBatch(ByVal reply As TokenWriter, ByVal sql As String, ByVal parameters As Dictionary(Of String, Object), ByVal blnProc As Boolean)
        Dim doneToken As Byte = If(blnProc, CByte(&HFF), CByte(&HFD))
        Try
            Dim results As List(Of StatementResult) = engine.Execute(sql, parameters)
            Dim changes As Integer = 0
            For Each result In results
                If result.Columns.Count > 0 Then
                    reply.Columns(result.Columns)
                    For Each row In result.Rows
                        reply.Row(result.Columns, row)
                    Next
                    reply.Done(&H11, &HC1, result.Rows.Count, doneToken)
                Else
                    changes += result.Changes
                End If
            Next
            reply.Done(&H10, &HC3, changes, doneToken)
        Catch ex As Exception
            Console.Error.WriteLine("stand-in: " & ex.Message & " [" & sql & "]")
            reply.ErrorToken(ex.Message)
            reply.Done(&H2, 0, 0, doneToken)
        End Try
    End Sub

    ''' <summary>sp_executesql: the statement, its declarations, then the named values.</summary>
    Private Sub RunRpc(ByVal reply As TokenWriter, ByVal message As Byte())
        Dim r As New BinaryReader(New MemoryStream(message, HeadersLength(message), message.Length - HeadersLength(message)), Encoding.Unicode)
        Dim nameLength As Integer = r.ReadUInt16()
        ' The procedure name or id is read past and ignored, so every RPC runs as sp_executesql,
        ' unlike SQL Server, which runs the procedure the call names.
        If nameLength = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(nameLength * 2)
        r.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        Do While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        Loop
        Dim parameters As New Dictionary(Of String, Object)
        ' The declarations string is skipped, so each value keeps the type it arrived with and no
        ' output parameter is sent back, unlike sp_executesql, which converts values to their
        ' declared types and returns outputs.
        For i As Integer = 2 To values.Count - 1
            parameters(values(i).Key) = values(i).Value
        Next
        RunBatch(reply, CStr(values(0).Value), parameters, True)
        reply.ReturnStatus()
        reply.Done(0, &HE0, 0, &HFE)
    End Sub

    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &HE7, &HA7, &HEF, &HAF
                Dim maxLength As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim bytes As Byte()
                If maxLength = &HFFFF Then
                    If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
                    Dim body As New MemoryStream
                    Do
                        Dim chunk As Integer = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        body.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                    bytes = body.ToArray()
                Else
                    Dim length As Integer = r.ReadUInt16()
                    If length = &HFFFF Then Return Nothing
                    bytes = r.ReadBytes(length)
                End If
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(bytes), Encoding.UTF8.GetString(bytes))
            Case &H26, &H68
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return Nothing
                    Case 1 : Return CLng(r.ReadByte())
                    Case 2 : Return CLng(r.ReadInt16())
                    Case 4 : Return CLng(r.ReadInt32())
                    Case Else : Return r.ReadInt64()
                End Select
            Case &H6D
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return Nothing
                    Case 4 : Return CDbl(r.ReadSingle())
                    Case Else : Return r.ReadDouble()
                End Select
            Case &H6A, &H6C
                r.ReadByte() : r.ReadByte()
                Dim scale As Integer = r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return Nothing
                Dim positive As Boolean = r.ReadByte() = 1
                Dim magnitude As New BigInteger(r.ReadBytes(length - 1).Concat(New Byte() {0}).ToArray())
                ' A decimal parameter becomes a Double in this stub, so digits beyond a Double's
                ' precision are lost, unlike SQL Server, which keeps decimal values exact.
                Return CDbl(If(positive, magnitude, -magnitude)) / Math.Pow(10, scale)
            Case &H38 : Return CLng(r.ReadInt32())
            Case &H7F : Return r.ReadInt64()
            Case &H32 : Return CLng(r.ReadByte())
            Case &H3E : Return r.ReadDouble()
        End Select
        Throw New NotSupportedException("parameter type " & type)
    End Function
End Module

''' <summary>Writes the tokens of one TDS answer.</summary>
Public Class TokenWriter
    Private ReadOnly body As New MemoryStream
    Private ReadOnly w As New BinaryWriter(body, Encoding.Unicode)

    Public Function ToArray() As Byte()
        Return body.ToArray()
    End Function

    Private Sub BVarchar(ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub EnvChange(ByVal type As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + newValue.Length + oldValue.Length))
        w.Write(type)
        w.Write(newValue)
        w.Write(oldValue)
    End Sub

    Private Shared Function BVarcharBytes(ByVal text As String) As Byte()
        Return New Byte() {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

    Public Sub LoginAck()
        ' The database is always reported as Superbowl, whatever the connection string names,
        ' unlike SQL Server, which switches to the database the login asks for.
        EnvChange(1, BVarcharBytes("Superbowl"), BVarcharBytes("master"))
        EnvChange(7, New Byte() {5, 9, 4, &HD0, 0, &H34}, New Byte() {0})
        EnvChange(4, BVarcharBytes("4096"), BVarcharBytes("4096"))
        Dim name As String = "Microsoft SQL Server"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + name.Length * 2 + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        BVarchar(name)
        w.Write(New Byte() {11, 0, 12, 56})
        Done(0, 0, 0, &HFD)
    End Sub

    Public Sub Done(ByVal status As Integer, ByVal command As Integer, ByVal count As Long, ByVal token As Byte)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(count)
    End Sub

    Public Sub ReturnStatus()
        w.Write(CByte(&H79))
        w.Write(0)
    End Sub

    Public Sub ErrorToken(ByVal message As String)
        Dim server As String = "standin"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        ' Every error carries the same number, state and class, whatever SQLite reported, unlike
        ' SQL Server, which gives each kind of error its own number.
        w.Write(50000)
        w.Write(CByte(1))
        w.Write(CByte(16))
        w.Write(CUShort(message.Length))
        w.Write(Encoding.Unicode.GetBytes(message))
        BVarchar(server)
        BVarchar("")
        w.Write(1)
    End Sub

    Public Sub Columns(ByVal columns As List(Of ResultColumn))
        w.Write(CByte(&H81))
        w.Write(CUShort(columns.Count))
        For Each c In columns
            w.Write(0)
            w.Write(CUShort(1))
            Select Case c.Kind
                Case ColumnKind.Bit : w.Write(New Byte() {&H68, 1})
                Case ColumnKind.Int : w.Write(New Byte() {&H26, If(c.Wide, CByte(8), CByte(4))})
                ' Every decimal column declares the same precision and a scale of at most 12, and
                ' every text column the same Unicode type, unlike SQL Server, which sends each
                ' column's own precision, scale and type.
                Case ColumnKind.Decimal : w.Write(New Byte() {&H6C, 17, 38, CByte(Math.Min(c.Scale, 12))})
                Case ColumnKind.Text
                    w.Write(CByte(&HE7))
                    w.Write(CUShort(&HFFFF))
                    w.Write(New Byte() {9, 4, &HD0, 0, &H34})
            End Select
            BVarchar(c.Name)
        Next
    End Sub

    Public Sub Row(ByVal columns As List(Of ResultColumn), ByVal values As Object())
        w.Write(CByte(&HD1))
        For i As Integer = 0 To columns.Count - 1
            Dim c As ResultColumn = columns(i)
            Dim value As Object = values(i)
            Select Case c.Kind
                Case ColumnKind.Bit
                    If value Is Nothing Then w.Write(CByte(0)) Else w.Write(New Byte() {1, If(CLng(value) <> 0, CByte(1), CByte(0))})
                Case ColumnKind.Int
                    If value Is Nothing Then
                        w.Write(CByte(0))
                    ElseIf c.Wide Then
                        w.Write(CByte(8)) : w.Write(CLng(value))
                    Else
                        w.Write(CByte(4)) : w.Write(CInt(value))
                    End If
                Case ColumnKind.Decimal
                    If value Is Nothing Then
                        w.Write(CByte(0))
                    Else
                        Dim scale As Integer = Math.Min(c.Scale, 12)
                        Dim unscaled As BigInteger = BigInteger.Parse(Decimal.Round(CDec(value), scale).ToString("F" & scale, Globalization.CultureInfo.InvariantCulture).Replace(".", "").Replace("-", ""))
                        Dim bytes(15) As Byte
                        Array.Copy(unscaled.ToByteArray(), bytes, Math.Min(16, unscaled.ToByteArray().Length))
                        w.Write(CByte(17))
                        w.Write(If(CDec(value) < 0, CByte(0), CByte(1)))
                        w.Write(bytes)
                    End If
                Case ColumnKind.Text
                    If value Is Nothing Then
                        w.Write(ULong.MaxValue)
                    Else
                        Dim bytes As Byte() = Encoding.Unicode.GetBytes(CStr(value))
                        w.Write(CULng(bytes.Length))
                        If bytes.Length > 0 Then
                            w.Write(bytes.Length)
                            w.Write(bytes)
                        End If
                        w.Write(0)
                    End If
            End Select
        Next
    End Sub
End Class
