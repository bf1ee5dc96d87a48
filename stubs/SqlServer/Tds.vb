' Stand-in for SQL Server (a host this machine lacks): a minimal TDS server on 127.0.0.1 that hands each statement to SQLite. Not part of the program.
' This file: one client connection speaking TDS 7.4 (MS-TDS): PRELOGIN, LOGIN7, SQL batches, RPC sp_executesql, attention.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Microsoft.Data.Sqlite

''' <summary>
''' Serves one client connection. Run reads each message through Receive, dispatches on its packet
''' type, gathers the reply tokens in a TdsWriter and passes them to Send, which cuts them into
''' packets. LOGIN7 opens the SQLite connection held in Db, and later batches and sp_executesql
''' calls run against it. A message flagged as a pooled-connection reset swaps Db for a fresh
''' connection. Result columns are typed from SQLite's declared types or stored values, not from a
''' catalog.
''' </summary>
Class TdsSession
    Private Const PacketSize = 4096
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly FixedLength As New Dictionary(Of Integer, Integer) From {
        {&H30, 1}, {&H32, 1}, {&H34, 2}, {&H38, 4}, {&H3B, 4}, {&H3C, 8}, {&H3D, 8}, {&H3E, 8}, {&H7A, 4}, {&H7F, 8}}
    Private ReadOnly Net As Stream
    Private ReadOnly Open As Func(Of SqliteConnection)
    Private Db As SqliteConnection

    Private Class Column
        Public Name As String
        Public Kind As Char      ' I integer, F float, B bit, D datetime, M decimal, S text
        Public Size As Integer   ' I: bytes; M: scale; S: -1 for NVARCHAR(MAX)
    End Class

    Sub New(net As Stream, open As Func(Of SqliteConnection))
        Me.Net = net
        Me.Open = open
    End Sub

    Sub Run()
        Try
            Do
                Dim type, status As Byte
                Dim message = Receive(type, status)
                If message Is Nothing Then Return
                ' SQL Server resets session state but keeps the data. Here the SQLite connection
                ' is reopened, so in folder mode the in-memory tables are rebuilt from the files
                ' and any changes made to them are gone.
                If (status And &H18) <> 0 AndAlso Db IsNot Nothing Then   ' a pooled connection is being reused
                    Db.Dispose()
                    Db = Open()
                End If
                Dim w As New TdsWriter
                Select Case type
                    Case &H12 : w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 12, 0, 7, &HD0, 0, 0, 2}) ' version; encryption NOT_SUP
                    Case &H10 : Login(message, w)
                    Case &H1 : Execute(Encoding.Unicode.GetString(message, BitConverter.ToInt32(message, 0), message.Length - BitConverter.ToInt32(message, 0)), {}, w, False)
                    Case &H3 : Rpc(message, w)
                    Case &H6 : w.Done(&HFD, &H20, 0, 0)   ' attention: nothing runs in the background, so just acknowledge
                    Case Else : Throw New InvalidDataException("unexpected TDS packet type " & type)
                End Select
                Send(w.ToArray())
            Loop
        Finally
            Db?.Dispose()
        End Try
    End Sub

    ' One message: the payloads of its packets up to the one marked end-of-message. Nothing when the client closed.
    Private Function Receive(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim message As New MemoryStream, header(7) As Byte
        type = 0
        Do
            If Net.ReadAtLeast(header, 8, False) < 8 Then Return Nothing
            If type = 0 Then
                type = header(0)
                status = header(1)
            End If
            Dim payload(header(2) * 256 + header(3) - 9) As Byte
            Net.ReadExactly(payload)
            message.Write(payload)
            If (header(1) And 1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Sub Send(data As Byte())
        Dim offset = 0, id = 1
        Do
            Dim size = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last = offset + size = data.Length
            Net.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, CByte(id Mod 256), 0})
            Net.Write(data, offset, size)
            offset += size
            id += 1
        Loop Until offset = data.Length
        Net.Flush()
    End Sub

    Private Sub Login(message As Byte(), w As TdsWriter)
        ' The user name and password are never read, and the requested database is only echoed
        ' back; Open gives the same SQLite database for any name. SQL Server authenticates the
        ' login and refuses an unknown database.
        Dim database = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)
        Db = Open()
        w.EnvChange(1, If(database = "", "master", database))
        w.Token(&HE3, Sub()
                          w.Write(New Byte() {7, 5})   ' SQL collation; SqlClient needs it before it can send parameters
                          w.Write(TdsWriter.Collation)
                          w.Write(CByte(0))
                      End Sub)
        w.Token(&HAD, Sub()
                          w.Write(New Byte() {1, &H74, 0, 0, 4})   ' LOGINACK: interface SQL, TDS 7.4
                          w.Text("Microsoft SQL Server", False)
                          w.Write(New Byte() {12, 0, 7, &HD0})
                      End Sub)
        ' The size the client asks for in LOGIN7 is ignored and 4096 is always granted, whereas
        ' SQL Server normally grants the requested size.
        w.EnvChange(4, PacketSize.ToString(Inv))
        w.Done(&HFD, 0, 0, 0)
    End Sub

    ' RPC: sp_executesql (by id 10 or by name) with @stmt, @params, then the values bound by name.
    Private Sub Rpc(message As Byte(), w As TdsWriter)
        Dim r As New BinaryReader(New MemoryStream(message))
        r.BaseStream.Position = r.ReadInt32()   ' ALL_HEADERS
        Dim nameLength = r.ReadUInt16()
        Dim proc = If(nameLength = &HFFFF, r.ReadUInt16().ToString(Inv), Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)))
        r.ReadUInt16()   ' option flags
        Dim values As New List(Of KeyValuePair(Of String, Object))
        Do While r.BaseStream.Position < message.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()   ' status flags
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        Loop
        If (proc = "10" OrElse proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase)) AndAlso values.Count > 0 Then
            ' Skipping @stmt and @params means the declarations in @params are never checked. SQL
            ' Server rejects values that they don't declare.
            Execute(CStr(values(0).Value), values.Skip(2), w, True)
        Else
            w.Error("procedure not supported by this stand-in: " & proc)
            w.Done(&HFE, 2, 0, 0)
        End If
    End Sub

    ' Runs each statement of a batch; a statement SQLite refuses gives an ERROR token and the rest still run.
    Private Sub Execute(batch As String, parameters As IEnumerable(Of KeyValuePair(Of String, Object)), w As TdsWriter, inProc As Boolean)
        Dim token As Byte = If(inProc, &HFF, &HFD)   ' DONEINPROC inside sp_executesql, else DONE
        Dim statements = SqlText.Split(batch)
        Dim failed = False
        For i = 0 To statements.Count - 1
            Dim more As UShort = If(inProc OrElse i < statements.Count - 1, 1US, 0US)
            Dim mark = w.BaseStream.Position
            Try
                RunStatement(statements(i), parameters, w, token, more)
            Catch ex As Exception
                w.BaseStream.SetLength(mark)
                w.BaseStream.Position = mark
                w.Error(ex.Message)
                w.Done(token, more Or 2US, 0, 0)
                failed = True
            End Try
        Next
        If inProc Then
            w.Write(CByte(&H79))   ' RETURNSTATUS 0, then DONEPROC
            w.Write(0)
            w.Done(&HFE, If(failed, 2US, 0US), 0, 0)
        ElseIf statements.Count = 0 Then
            w.Done(token, 0, 0, 0)
        End If
    End Sub

    Private Sub RunStatement(statement As String, parameters As IEnumerable(Of KeyValuePair(Of String, Object)), w As TdsWriter, token As Byte, more As UShort)
        If SqlText.IsSet(statement) Then
            w.Done(token, more, 0, 0)
            Return
        End If
        Using cmd = Db.CreateCommand()
            cmd.CommandText = SqlText.Translate(statement)
            For Each p In parameters
                cmd.Parameters.AddWithValue(p.Key, p.Value)
            Next
            Using reader = cmd.ExecuteReader()
                Dim command = SqlText.ChangeCommand(statement)
                If reader.FieldCount > 0 Then
                    w.Done(token, more Or &H10US, &HC1, WriteResult(reader, w))
                ElseIf command <> 0 Then
                    w.Done(token, more Or &H10US, command, reader.RecordsAffected)
                Else
                    w.Done(token, more, 0, 0)
                End If
            End Using
        End Using
    End Sub

    ' COLMETADATA and ROWs of one result; returns the row count. The rows are read first, so each
    ' column's TDS type can follow SQLite's declared type, or the first non-null value where none is declared.
    Private Function WriteResult(r As SqliteDataReader, w As TdsWriter) As Long
        Dim n = r.FieldCount
        Dim typeNames(n - 1) As String, typed(n - 1) As Boolean
        For i = 0 To n - 1
            typeNames(i) = r.GetDataTypeName(i)
        Next
        Dim rows As New List(Of Object())
        Do While r.Read()
            Dim row(n - 1) As Object
            r.GetValues(row)
            For i = 0 To n - 1
                If Not typed(i) AndAlso Not IsDBNull(row(i)) Then
                    typeNames(i) = r.GetDataTypeName(i)
                    typed(i) = True
                End If
            Next
            rows.Add(row)
        Loop

        Dim columns = Enumerable.Range(0, n).Select(Function(i) Describe(r.GetName(i), typeNames(i), rows.Select(Function(row) row(i)).Where(Function(v) Not IsDBNull(v)))).ToArray()
        w.Write(CByte(&H81))
        w.Write(CUShort(n))
        For Each c In columns
            w.Write(0)     ' user type
            ' Every column is sent as nullable, and text columns as NVARCHAR(4000) or
            ' NVARCHAR(MAX), whatever the table defines; SQL Server sends each column's real type,
            ' length and nullability.
            w.Write(1US)   ' flags: nullable
            Select Case c.Kind
                Case "I"c : w.Write(New Byte() {&H26, CByte(c.Size)})
                Case "F"c : w.Write(New Byte() {&H6D, 8})
                Case "B"c : w.Write(New Byte() {&H68, 1})
                Case "D"c : w.Write(New Byte() {&H6F, 8})
                Case "M"c : w.Write(New Byte() {&H6A, 13, 28, CByte(c.Size)})
                Case Else
                    w.Write(CByte(&HE7))
                    w.Write(If(c.Size < 0, UShort.MaxValue, 8000US))
                    w.Write(TdsWriter.Collation)
            End Select
            w.Text(c.Name, False)
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                WriteValue(w, columns(i), row(i))
            Next
        Next
        Return rows.Count
    End Function

    Private Function Describe(name As String, typeName As String, values As IEnumerable(Of Object)) As Column
        Dim t = typeName.ToUpperInvariant()
        Dim c As New Column With {.Name = name, .Kind = "S"c, .Size = 4000}
        If t.Contains("CHAR") OrElse t.Contains("TEXT") OrElse t.Contains("CLOB") Then
            ' text
        ElseIf t.Contains("INT") Then
            c.Kind = "I"c
            c.Size = If(t.Contains("BIGINT") OrElse values.Any(Function(v) Math.Abs(CDbl(Convert.ToInt64(v, Inv))) > Integer.MaxValue), 8, 4)
        ElseIf t.Contains("BIT") OrElse t.Contains("BOOL") Then
            c.Kind = "B"c
        ElseIf t.Contains("DATE") OrElse t.Contains("TIME") Then
            c.Kind = "D"c
        ElseIf t.Contains("DEC") OrElse t.Contains("NUM") OrElse t.Contains("MONEY") Then
            c.Kind = "M"c
            c.Size = Math.Min(10, values.Select(Function(v) (Decimal.GetBits(Convert.ToDecimal(v, Inv))(3) >> 16) And &HFF).DefaultIfEmpty(0).Max())
        ElseIf t.Contains("REAL") OrElse t.Contains("FLOA") OrElse t.Contains("DOUB") Then
            c.Kind = "F"c
        End If
        If c.Kind = "S"c AndAlso values.Any(Function(v) Convert.ToString(v, Inv).Length > 4000) Then c.Size = -1
        Return c
    End Function

    Private Sub WriteValue(w As TdsWriter, c As Column, v As Object)
        If IsDBNull(v) Then
            If c.Kind <> "S"c Then
                w.Write(CByte(0))
            ElseIf c.Size < 0 Then
                w.Write(ULong.MaxValue)
            Else
                w.Write(UShort.MaxValue)
            End If
            Return
        End If
        Select Case c.Kind
            Case "I"c
                w.Write(CByte(c.Size))
                w.Write(BitConverter.GetBytes(Convert.ToInt64(v, Inv)), 0, c.Size)
            Case "F"c
                w.Write(CByte(8))
                w.Write(Convert.ToDouble(v, Inv))
            Case "B"c
                w.Write(CByte(1))
                w.Write(Convert.ToInt64(v, Inv) <> 0)
            Case "D"c   ' days since 1900-01-01, then 1/300 seconds
                Dim d = DateTime.Parse(Convert.ToString(v, Inv), Inv)
                Dim ticks = Math.Min(CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond)), 300L * 86400 - 1)
                w.Write(CByte(8))
                w.Write((d.Date - New DateTime(1900, 1, 1)).Days)
                w.Write(CUInt(ticks))
            Case "M"c   ' sign, then the value times 10^scale as a 96-bit integer
                Dim d = Math.Round(Convert.ToDecimal(v, Inv), c.Size)
                Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(10 ^ c.Size)))
                w.Write(New Byte() {13, CByte(If(d < 0, 0, 1))})
                w.Write(bits(0))
                w.Write(bits(1))
                w.Write(bits(2))
            Case Else
                Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(v, Inv))
                If c.Size >= 0 Then
                    w.Write(CUShort(bytes.Length))
                ElseIf bytes.Length = 0 Then
                    w.Write(0UL)   ' PLP: total length, chunks, terminator
                Else
                    w.Write(CULng(bytes.Length))
                    w.Write(bytes.Length)
                End If
                w.Write(bytes)
                If c.Size < 0 Then w.Write(0)
        End Select
    End Sub

    ' One parameter value (TYPE_INFO, then the value) as what SQLite stores: Long, Double, String
    ' (dates as 'yyyy-MM-dd HH:mm:ss.fff'), or DBNull.
    Private Function ReadValue(r As BinaryReader) As Object
        Dim type As Integer = r.ReadByte(), scale = 0, length As Integer
        If FixedLength.TryGetValue(type, length) Then
            ' INT1/2/4/8, BIT, FLT4/8, MONEY/MONEY4, DATETIME: the type says the length
        ElseIf {&H26, &H68, &H6D, &H6E, &H6F, &H6A, &H6C, &H28, &H2A}.Contains(type) Then
            Select Case type
                Case &H6A, &H6C   ' DECIMALN, NUMERICN: length, precision, scale
                    r.ReadBytes(2)
                    scale = r.ReadByte()
                Case &H2A         ' DATETIME2N: scale
                    scale = r.ReadByte()
                Case &H28         ' DATEN: nothing
                Case Else         ' INTN, BITN, FLTN, MONEYN, DATETIMN: length
                    r.ReadByte()
            End Select
            length = r.ReadByte()
        ElseIf {&HE7, &HEF, &HA7, &HAF}.Contains(type) Then   ' NVARCHAR, NCHAR, VARCHAR, CHAR
            Dim max = r.ReadUInt16()
            r.ReadBytes(5)   ' collation
            Dim bytes As Byte() = Nothing
            If max < &HFFFF Then
                Dim size = r.ReadUInt16()
                If size < &HFFFF Then bytes = r.ReadBytes(size)
            ElseIf r.ReadUInt64() < ULong.MaxValue Then   ' PLP chunks
                Dim all As New MemoryStream
                Dim chunk = r.ReadInt32()
                Do While chunk > 0
                    all.Write(r.ReadBytes(chunk))
                    chunk = r.ReadInt32()
                Loop
                bytes = all.ToArray()
            End If
            If bytes Is Nothing Then Return DBNull.Value
            Return If(type >= &HE7, Encoding.Unicode, Encoding.Latin1).GetString(bytes)
        Else
            ' Rpc reads values outside any Catch, so this exception ends the whole connection in
            ' Serve. SQL Server accepts binary, GUID and other parameter types.
            Throw New InvalidDataException("parameter of TDS type 0x" & type.ToString("X2") & " not supported")
        End If
        If length = 0 Then Return DBNull.Value
        Dim data = r.ReadBytes(length)
        Select Case type
            Case &H30, &H34, &H38, &H7F, &H26
                Return If(length = 1, CLng(data(0)), If(length = 2, BitConverter.ToInt16(data), If(length = 4, BitConverter.ToInt32(data), BitConverter.ToInt64(data))))
            Case &H32, &H68
                Return If(data(0) <> 0, 1L, 0L)
            Case &H3B, &H3E, &H6D
                Return If(length = 4, CDbl(BitConverter.ToSingle(data)), BitConverter.ToDouble(data))
            Case &H3C, &H7A, &H6E
                Return CDbl(If(length = 4, BitConverter.ToInt32(data), (CLng(BitConverter.ToInt32(data)) << 32) Or BitConverter.ToUInt32(data, 4))) / 10000
            Case &H6A, &H6C
                Dim part = Function(i As Integer) If(length > i, BitConverter.ToInt32(data, i), 0)
                Return CDbl(New Decimal(part(1), part(5), part(9), data(0) = 0, CByte(scale)))
            Case &H28   ' DATE: days since 0001-01-01
                Return DateText(New DateTime(1, 1, 1).AddDays(Bytes(data, 0, 3)))
            Case &H2A   ' DATETIME2: time in 10^-scale seconds, then DATE
                Return DateText(New DateTime(1, 1, 1).AddDays(Bytes(data, length - 3, 3)).AddTicks(Bytes(data, 0, length - 3) * CLng(10 ^ (7 - scale))))
            Case Else   ' DATETIME: days since 1900-01-01, then 1/300 seconds; SMALLDATETIME: days, minutes
                If length = 4 Then Return DateText(New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(data)).AddMinutes(BitConverter.ToUInt16(data, 2)))
                Return DateText(New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(data)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) * 10 / 3.0)))
        End Select
    End Function

    Private Shared Function Bytes(data As Byte(), start As Integer, count As Integer) As Long
        Dim value = 0L
        For i = count - 1 To 0 Step -1
            value = value << 8 Or data(start + i)
        Next
        Return value
    End Function

    Private Shared Function DateText(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
    End Function
End Class

' Builds a message of TDS tokens (little-endian).
Class TdsWriter
    Inherits BinaryWriter
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}   ' Latin1_General_CI_AS

    Sub New()
        MyBase.New(New MemoryStream())
    End Sub

    Function ToArray() As Byte()
        Return CType(BaseStream, MemoryStream).ToArray()
    End Function

    ' B_VARCHAR (byte length) or US_VARCHAR (ushort length), UTF-16.
    Sub Text(s As String, usLength As Boolean)
        If usLength Then Write(CUShort(s.Length)) Else Write(CByte(s.Length))
        Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ' A token whose body begins with its own USHORT length.
    Sub Token(type As Byte, body As Action)
        Write(type)
        Dim start = BaseStream.Position
        Write(0US)
        body()
        Dim [end] = BaseStream.Position
        BaseStream.Position = start
        Write(CUShort([end] - start - 2))
        BaseStream.Position = [end]
    End Sub

    Sub EnvChange(type As Byte, value As String)
        Token(&HE3, Sub()
                        Write(type)
                        Text(value, False)
                        Text("", False)
                    End Sub)
    End Sub

    Sub Done(token As Byte, status As UShort, command As UShort, count As Long)
        Write(token)
        Write(status)
        Write(command)
        Write(count)
    End Sub

    Sub [Error](message As String)
        Token(&HAA, Sub()
                        Write(50000)
                        Write(New Byte() {1, 16})   ' state, class
                        Text(message, True)
                        Text("SqlServer", False)
                        Text("", False)
                        Write(1)   ' line number
                    End Sub)
    End Sub
End Class
