' Part of the SQL Server stand-in (see Program.vb): the TDS packets and tokens that SqlClient exchanges.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text

' One client connection: reads TDS messages, answers PRELOGIN and LOGIN7 itself and hands
' SQL batches and RPC requests to its Engine.
Public Class Session
    Private Shared lastSpid As Integer = 50
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly spid As Integer
    Private packetSize As Integer = 4096
    Private engine As Engine

    Public Sub New(client As TcpClient)
        Me.client = client
        stream = client.GetStream()
        spid = Threading.Interlocked.Increment(lastSpid)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Integer
                Dim data = ReadMessage(type)
                If data Is Nothing Then Exit Do
                Dim w As New TokenWriter
                Dim nextPacketSize = packetSize
                Select Case type
                    Case 18
                        w.Raw(PreloginResponse())
                    Case 16
                        nextPacketSize = Login(data, w)
                    Case 1
                        Dim start = SkipAllHeaders(data)
                        engine.ExecuteBatch(Encoding.Unicode.GetString(data, start, data.Length - start), w)
                    Case 3
                        Rpc(data, w)
                    Case 6
                        ' Each request runs to completion before the next message is read, so an
                        ' attention stops nothing and only gets the acknowledging DONE. SQL Server
                        ' cancels the request still running.
                        w.Done(&HFD, &H20, 0)
                    Case Else
                        w.Message(True, 50000, "TDS request type " & type & " is not supported by the stand-in.", "")
                        w.Done(&HFD, 2, 0)
                End Select
                Send(w.ToArray())
                packetSize = nextPacketSize
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            engine?.Dispose()
            client.Close()
        End Try
    End Sub

    ' Reads packets up to the one with the EOM status bit; returns their joined data.
    Private Function ReadMessage(ByRef type As Integer) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(header) Then Return Nothing
            type = header(0)
            Dim body((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
            If Not ReadFull(body) Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadFull(buffer As Byte()) As Boolean
        Dim done = 0
        While done < buffer.Length
            Dim n = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ' Sends one response message, split into packets of the negotiated size.
    Private Sub Send(data As Byte())
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim packet(n + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, 1, 0)
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And 255)
            packet(4) = CByte(spid >> 8)
            packet(5) = CByte(spid And 255)
            packet(6) = CByte(id And 255)
            Buffer.BlockCopy(data, pos, packet, 8, n)
            stream.Write(packet, 0, packet.Length)
            pos += n
            id += 1
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Function SkipAllHeaders(data As Byte()) As Integer
        Return BitConverter.ToInt32(data, 0)
    End Function

    Private Shared Function PreloginResponse() As Byte()
        Dim w As New TokenWriter
        ' Option token and data length: VERSION, ENCRYPTION, INSTOPT, THREADID, MARS.
        Dim options = {(0, 6), (1, 1), (2, 1), (3, 4), (4, 1)}
        Dim offset = options.Length * 5 + 1
        For Each o In options
            w.B(o.Item1)
            w.B(offset >> 8)
            w.B(offset)
            w.U16BigEndian(o.Item2)
            offset += o.Item2
        Next
        w.B(&HFF)
        w.Raw({10, 50, 6, &H40, 0, 0}) ' 10.50.1600
        w.B(2)                          ' ENCRYPT_NOT_SUP: LOGIN7 comes in clear
        w.B(0)                          ' the instance name matches
        w.I32(0)
        w.B(0)                          ' no MARS
        Return w.ToArray()
    End Function

    ' Returns the packet size to use from the next message on.
    Private Function Login(data As Byte(), w As TokenWriter) As Integer
        Dim requested = BitConverter.ToInt32(data, 8)
        If requested < 512 OrElse requested > 32767 Then requested = 4096
        ' Only the database name is read from LOGIN7. The user name, password and other login
        ' fields are skipped, so any credentials log in, whereas SQL Server refuses a login it
        ' cannot authenticate.
        Dim offset = BitConverter.ToUInt16(data, 68), length = BitConverter.ToUInt16(data, 70)
        Dim database = Encoding.Unicode.GetString(data, offset, length * 2).Trim()
        If database = "" Then database = "master"
        Try
            ' A catalog with no database file gets a new, empty one through OpenDatabase, so
            ' logging in to an unknown database succeeds here, where SQL Server fails that login
            ' with error 4060.
            engine = Program.OpenDatabase(database)
        Catch ex As Exception
            w.Message(True, 4060, "Cannot open database """ & database & """: " & ex.Message, "")
            w.Done(&HFD, 2, 0)
            Return packetSize
        End Try
        w.EnvChange(1, database, "master")
        w.CollationChange()
        w.EnvChange(2, "us_english", "")
        w.LoginAck()
        w.EnvChange(4, CStr(requested), CStr(packetSize))
        w.Done(&HFD, 0, 0)
        Return requested
    End Function

    Private Sub Rpc(data As Byte(), w As TokenWriter)
        Dim r As New TdsReader(data) With {.Pos = SkipAllHeaders(data)}
        Dim name As String
        Dim params As New List(Of Arg)
        Try
            Dim n = r.U16()
            If n = &HFFFF Then
                n = r.U16()
                name = If(n = 10, "sp_executesql", "system procedure " & n)
            Else
                name = r.Chars(n)
            End If
            r.U16() ' option flags
            ' Only the first RPC of a batch is run; a batch flag byte (0x80 or 0xFF) ends it.
            Do Until r.AtEnd OrElse r.Peek() >= &H80
                Dim p As New Arg With {.Name = r.BVarChar()}
                Dim status = r.U8()
                p.IsOutput = (status And 1) <> 0
                p.IsDefault = (status And 2) <> 0
                p.Type = r.TypeInfo()
                p.Value = r.Value(p.Type)
                params.Add(p)
            Loop
        Catch ex As Exception
            w.Message(True, 50000, ex.Message, "")
            w.Done(&HFE, 2, 0)
            Return
        End Try
        engine.ExecuteRpc(name, params, w)
    End Sub
End Class

' Reads the fields of a request message.
Public Class TdsReader
    Private ReadOnly data As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte())
        Me.data = data
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= data.Length
        End Get
    End Property

    Public Function Peek() As Integer
        Return data(Pos)
    End Function

    Public Function U8() As Integer
        Pos += 1
        Return data(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(data, Pos - 2)
    End Function

    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(data, Pos - 4)
    End Function

    Public Function I64() As Long
        Pos += 8
        Return BitConverter.ToInt64(data, Pos - 8)
    End Function

    Public Function Bytes(n As Integer) As Byte()
        Dim result(n - 1) As Byte
        Buffer.BlockCopy(data, Pos, result, 0, n)
        Pos += n
        Return result
    End Function

    Public Function Chars(n As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(n * 2))
    End Function

    Public Function BVarChar() As String
        Return Chars(U8())
    End Function

    Public Function TypeInfo() As SqlType
        Dim t As New SqlType With {.Wire = U8()}
        Select Case t.Wire
            Case &H26
                t.Kind = TypeKind.Int
                t.Size = U8()
            Case &H6D
                t.Kind = TypeKind.Float
                t.Size = U8()
            Case &H68
                t.Kind = TypeKind.Bit
                t.Size = U8()
            Case &H6A, &H6C
                t.Kind = TypeKind.Decimal
                U8()
                t.Precision = U8()
                t.Scale = U8()
            Case &HE7, &HEF, &HA7, &HAF
                t.Kind = TypeKind.Text
                Dim length = U16()
                Bytes(5) ' collation
                t.Size = If(length = &HFFFF, -1, If(t.IsUnicode, length \ 2, length))
            Case &HF3
                t.Kind = TypeKind.Table
                BVarChar()
                BVarChar()
                t.TypeName = BVarChar()
                t.Columns = New List(Of SqlType)
                Dim count = U16()
                If count <> &HFFFF Then
                    For i = 1 To count
                        I32()
                        Dim flags = U16()
                        Dim column = TypeInfo()
                        column.IsDefault = (flags And &H200) <> 0
                        BVarChar()
                        t.Columns.Add(column)
                    Next
                End If
                Do
                    Dim token = U8()
                    If token = 0 Then Exit Do
                    Dim n = U16()
                    Pos += If(token = &H10, n * 3, n * 2) ' TVP_ORDER_UNIQUE, TVP_COLUMN_ORDERING
                Loop
            Case Else
                Throw New NotSupportedException("Parameter type 0x" & t.Wire.ToString("X2") & " is not supported by the stand-in.")
        End Select
        Return t
    End Function

    ' A table-valued parameter's value is its list of rows.
    Public Function Value(t As SqlType) As Object
        Select Case t.Kind
            Case TypeKind.Table
                Dim rows As New List(Of Object())
                Do While U8() = 1
                    Dim row(t.Columns.Count - 1) As Object
                    For i = 0 To row.Length - 1
                        If Not t.Columns(i).IsDefault Then row(i) = Value(t.Columns(i))
                    Next
                    rows.Add(row)
                Loop
                Return rows
            Case TypeKind.Text
                Dim raw As Byte()
                If t.Size = -1 Then
                    If I64() = -1 Then Return Nothing
                    Dim all As New MemoryStream
                    Do
                        Dim n = I32()
                        If n = 0 Then Exit Do
                        all.Write(Bytes(n), 0, n)
                    Loop
                    raw = all.ToArray()
                Else
                    Dim n = U16()
                    If n = &HFFFF Then Return Nothing
                    raw = Bytes(n)
                End If
                Return If(t.IsUnicode, Encoding.Unicode.GetString(raw), Encoding.Latin1.GetString(raw))
        End Select
        Dim length = U8()
        If length = 0 Then Return Nothing
        Dim b = Bytes(length)
        Select Case t.Kind
            Case TypeKind.Int
                Select Case length
                    Case 1 : Return CLng(b(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(b, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(b, 0))
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case TypeKind.Float
                Return If(length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case TypeKind.Bit
                Return b(0) <> 0
            Case Else
                Dim magnitude(11) As Byte
                Buffer.BlockCopy(b, 1, magnitude, 0, Math.Min(12, length - 1))
                Return New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4),
                                   BitConverter.ToInt32(magnitude, 8), b(0) = 0, CByte(Math.Min(t.Scale, 28)))
        End Select
    End Function
End Class

' Builds the token stream of one response message.
Public Class TokenWriter
    Public ReadOnly Buf As New MemoryStream
    Private lastDone As Integer = -1

    ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Function ToArray() As Byte()
        Return Buf.ToArray()
    End Function

    Public Sub B(v As Integer)
        Buf.WriteByte(CByte(v And &HFF))
    End Sub

    Public Sub U16(v As Integer)
        B(v)
        B(v >> 8)
    End Sub

    Public Sub U16BigEndian(v As Integer)
        B(v >> 8)
        B(v)
    End Sub

    Public Sub I32(v As Integer)
        Raw(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(v As Long)
        Raw(BitConverter.GetBytes(v))
    End Sub

    Public Sub Raw(bytes As Byte())
        Buf.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub BVarChar(s As String)
        B(s.Length)
        Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    ' Writes a token whose body is preceded by its length.
    Private Sub Sized(token As Integer, body As TokenWriter)
        B(token)
        U16(CInt(body.Buf.Length))
        Raw(body.ToArray())
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim t As New TokenWriter
        t.B(type)
        t.BVarChar(newValue)
        t.BVarChar(oldValue)
        Sized(&HE3, t)
    End Sub

    Public Sub CollationChange()
        Dim t As New TokenWriter
        t.B(7)
        t.B(Collation.Length)
        t.Raw(Collation)
        t.B(0)
        Sized(&HE3, t)
    End Sub

    Public Sub LoginAck()
        Dim t As New TokenWriter
        t.B(1)
        t.Raw({&H73, &HB, 0, 3}) ' TDS 7.3B, as SQL Server 2008 R2
        t.BVarChar("Microsoft SQL Server")
        t.Raw({10, 50, 6, &H40})  ' 10.50.1600
        Sized(&HAD, t)
    End Sub

    Public Sub Message(isError As Boolean, number As Integer, text As String, procedure As String)
        Dim t As New TokenWriter
        t.I32(number)
        t.B(1)
        t.B(If(isError, 16, 0))
        t.U16(text.Length)
        t.Raw(Encoding.Unicode.GetBytes(text))
        t.BVarChar("SqlServerStandIn")
        t.BVarChar(procedure)
        t.I32(1)
        Sized(If(isError, &HAA, &HAB), t)
    End Sub

    ' token: &HFD DONE, &HFE DONEPROC, &HFF DONEINPROC. status: 1 more, 2 error, &H10 count.
    Public Sub Done(token As Integer, status As Integer, count As Long)
        lastDone = CInt(Buf.Length)
        B(token)
        U16(status)
        U16(0)
        I64(count)
    End Sub

    ' Ends a batch response: its last token must be a DONE without the more bit.
    Public Sub Finish()
        If lastDone >= 0 AndAlso lastDone + 13 = Buf.Length AndAlso Buf.GetBuffer()(lastDone) = &HFD Then
            Buf.GetBuffer()(lastDone + 1) = Buf.GetBuffer()(lastDone + 1) And &HFE
        Else
            Done(&HFD, 0, 0)
        End If
    End Sub

    Public Sub ReturnStatus(value As Integer)
        B(&H79)
        I32(value)
    End Sub

    Public Sub ReturnValue(ordinal As Integer, name As String, t As SqlType, v As Object)
        B(&HAC)
        U16(ordinal)
        BVarChar(name)
        B(1)
        I32(0)
        U16(1)
        TypeInfo(t)
        Value(t, v)
    End Sub

    Public Sub ColMetadata(names As List(Of String), types As List(Of SqlType))
        B(&H81)
        U16(names.Count)
        For i = 0 To names.Count - 1
            I32(0)
            U16(1) ' nullable
            TypeInfo(types(i))
            BVarChar(If(names(i).Length > 128, names(i).Substring(0, 128), names(i)))
        Next
    End Sub

    Public Sub Row(types As List(Of SqlType), values As Object())
        B(&HD1)
        For i = 0 To types.Count - 1
            Value(types(i), types(i).Coerce(values(i)))
        Next
    End Sub

    Public Sub TypeInfo(t As SqlType)
        Select Case t.Kind
            Case TypeKind.Int
                B(&H26)
                B(t.Size)
            Case TypeKind.Float
                B(&H6D)
                B(t.Size)
            Case TypeKind.Bit
                B(&H68)
                B(1)
            Case TypeKind.Decimal
                B(&H6A)
                B(17)
                B(t.Precision)
                B(t.Scale)
            Case Else
                ' Every text column and return value goes out as nvarchar with the one fixed
                ' collation, even when declared varchar or char, where SQL Server describes such a
                ' column by its declared type.
                B(&HE7)
                U16(If(t.IsMax, &HFFFF, t.Size * 2))
                Raw(Collation)
        End Select
    End Sub

    ' v must already be coerced to t.
    Public Sub Value(t As SqlType, v As Object)
        If t.Kind = TypeKind.Text Then
            If v Is Nothing Then
                If t.IsMax Then I64(-1) Else U16(&HFFFF)
                Return
            End If
            Dim bytes = Encoding.Unicode.GetBytes(CStr(v))
            If t.IsMax Then
                I64(bytes.Length)
                If bytes.Length > 0 Then
                    I32(bytes.Length)
                    Raw(bytes)
                End If
                I32(0)
            Else
                U16(bytes.Length)
                Raw(bytes)
            End If
            Return
        End If
        If v Is Nothing Then
            B(0)
            Return
        End If
        Select Case t.Kind
            Case TypeKind.Int
                B(t.Size)
                Select Case t.Size
                    Case 1 : B(CInt(v))
                    Case 2 : U16(CInt(v))
                    Case 4 : I32(CInt(v))
                    Case Else : I64(CLng(v))
                End Select
            Case TypeKind.Float
                B(t.Size)
                Raw(If(t.Size = 4, BitConverter.GetBytes(CSng(v)), BitConverter.GetBytes(CDbl(v))))
            Case TypeKind.Bit
                B(1)
                B(If(CBool(v), 1, 0))
            Case TypeKind.Decimal
                Dim d = CDec(v)
                Dim digits = Math.Abs(d).ToString("F" & t.Scale, Globalization.CultureInfo.InvariantCulture).Replace(".", "")
                Dim magnitude = BigInteger.Parse(digits).ToByteArray()
                Dim bytes(15) As Byte
                Buffer.BlockCopy(magnitude, 0, bytes, 0, Math.Min(16, magnitude.Length))
                B(17)
                B(If(d < 0, 0, 1))
                Raw(bytes)
        End Select
    End Sub
End Class
