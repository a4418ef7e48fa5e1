' Stand-in for Microsoft SQL Server: it speaks just enough TDS 7.4 on 127.0.0.1 for
' System.Data.SqlClient (sqlAccess and the POS web service stand-in) and runs every statement
' against a SQLite file through Mono.Data.Sqlite, passing the SQL through as it comes.
' Usage: SqlServer.exe PORT SQLITE-FILE
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Module Program
    Private strDbFile As String

    Sub Main(ByVal args As String())
        strDbFile = args(1)
        Using conn As SqliteConnection = OpenDb()
            Using cmd As New SqliteCommand("CREATE TABLE IF NOT EXISTS __procedures(name TEXT PRIMARY KEY, body TEXT)", conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Function OpenDb() As SqliteConnection
        Dim conn As New SqliteConnection("Data Source=" & strDbFile)
        conn.Open()
        Return conn
    End Function

    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Using db As SqliteConnection = OpenDb()
                    Do
                        Dim type As Byte
                        Dim payload As Byte() = ReadMessage(stream, type)
                        If payload Is Nothing Then Exit Do
                        Dim reply As New TdsWriter
                        Select Case type
                            Case &H12 : PreLogin(reply)
                            ' Any login is accepted, because the LOGIN7 payload with its user name
                            ' and password is never read; a real SQL Server checks the credentials
                            ' and answers a bad login with an error.
                            Case &H10 : Login(reply)
                            Case &H1 : Batch(db, payload, reply)
                            Case &H3 : Rpc(db, payload, reply)
                            ' An attention message gets only a DONE with the attention bit set; a
                            ' real SQL Server also cancels the running request, but here each
                            ' request has finished before the next message is read.
                            Case &H6 : reply.Done(&HFD, &H20, 0, 0)
                        End Select
                        reply.Send(stream)
                    Loop
                End Using
            End Using
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>Reads one message, which may span packets; only the last has the end-of-message bit.</summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(stream, header, 8) Then Return Nothing
            type = header(0)
            Dim length As Integer = header(2) * 256 + header(3) - 8
            Dim body(length - 1) As Byte
            If Not ReadFull(stream, body, length) Then Return Nothing
            ms.Write(body, 0, length)
            If (header(1) And 1) = 1 Then Return ms.ToArray()
        Loop
    End Function

    Private Function ReadFull(ByVal stream As Stream, ByVal buffer As Byte(), ByVal count As Integer) As Boolean
        Dim done As Integer = 0
        Do While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n <= 0 Then Return False
            done += n
        Loop
        Return True
    End Function

    Private Sub PreLogin(ByVal reply As TdsWriter)
        ' VERSION, ENCRYPTION = 02 (not supported), INSTOPT, MARS; then the data.
        Dim options As Byte()() = {New Byte() {11, 0, 12, 56, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim tokens As Byte() = {0, 1, 2, 4}
        Dim offset As Integer = tokens.Length * 5 + 1
        For i As Integer = 0 To tokens.Length - 1
            reply.Byte1(tokens(i)) : reply.UInt16BE(offset) : reply.UInt16BE(options(i).Length)
            offset += options(i).Length
        Next
        reply.Byte1(&HFF)
        For Each o As Byte() In options
            reply.Bytes(o)
        Next
    End Sub

    Private Sub Login(ByVal reply As TdsWriter)
        ' ENVCHANGE collation (Latin1_General, CI_AS).
        reply.Byte1(&HE3) : reply.UInt16(1 + 1 + 5 + 1) : reply.Byte1(7)
        reply.Byte1(5) : reply.Bytes(Collation) : reply.Byte1(0)
        ' LOGINACK: interface, TDS 7.4, program name, version.
        Dim name As String = "SQL Server stand-in"
        reply.Byte1(&HAD) : reply.UInt16(1 + 4 + 1 + name.Length * 2 + 4) : reply.Byte1(1)
        reply.Bytes(New Byte() {&H74, 0, 0, 4}) : reply.BVarChar(name) : reply.Bytes(New Byte() {11, 0, 12, 56})
        ' ENVCHANGE packet size 8000.
        reply.Byte1(&HE3) : reply.UInt16(1 + 1 + 8 + 1 + 8) : reply.Byte1(4)
        reply.BVarChar("8000") : reply.BVarChar("4096")
        reply.Done(&HFD, 0, 0, 0)
    End Sub

    Friend ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private Function SkipHeaders(ByVal payload As Byte()) As BinaryReader
        Dim r As New BinaryReader(New MemoryStream(payload), Encoding.Unicode)
        Dim total As Integer = r.ReadInt32()
        r.BaseStream.Position = total
        Return r
    End Function

    Private Sub Batch(ByVal db As SqliteConnection, ByVal payload As Byte(), ByVal reply As TdsWriter)
        Dim r As BinaryReader = SkipHeaders(payload)
        Dim sql As String = Encoding.Unicode.GetString(r.ReadBytes(payload.Length - CInt(r.BaseStream.Position)))
        Dim m As Match = Regex.Match(sql, "^\s*CREATE\s+PROC(?:EDURE)?\s+([\[\]\w.]+)(.*?)\s+AS\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then
            ' The procedure is kept in the SQLite file and run when an RPC names it.
            sql = "INSERT INTO __procedures(name, body) VALUES (@name, @body)"
            ' A real SQL Server compiles a procedure when it is created, but here the body is kept
            ' as text and not checked until an RPC runs it. The parameter list (group 2) is
            ' dropped, so the body sees the caller's named parameters as they arrive.
            Run(db, sql, New Dictionary(Of String, Object) From {{"@name", ProcName(m.Groups(1).Value)}, {"@body", m.Groups(3).Value}}, reply, False, "CREATE")
        Else
            Run(db, Translate(sql), Nothing, reply, False)
        End If
    End Sub

    ''' <summary>
    ''' Turns the T-SQL that SQLite lacks into SQLite's: DROP TABLE when the table exists, the dbo
    ''' schema, ON [PRIMARY], TRUNCATE TABLE, and statements that follow each other on new lines
    ''' with no ; between them.
    ''' </summary>
    Private Function Translate(ByVal sql As String) As String
        Const opts As RegexOptions = RegexOptions.IgnoreCase
        sql = Regex.Replace(sql, "\bif\s+exists\s*\(\s*select\s+\*\s+from\s+dbo\.sysobjects\s+where\s+id\s*=\s*object_id\(N?'[^']*'\)\s+" & _
                                 "and\s+OBJECTPROPERTY\(id,\s*N?'IsUserTable'\)\s*=\s*1\s*\)\s*DROP\s+TABLE\b", "DROP TABLE IF EXISTS", opts)
        sql = Regex.Replace(sql, "\[dbo\]\.|\bdbo\.", "", opts)
        sql = Regex.Replace(sql, "\)\s*ON\s+\[PRIMARY\]", ")", opts)
        sql = Regex.Replace(sql, "\bTRUNCATE\s+TABLE\b", "DELETE FROM", opts)
        Return Regex.Replace(sql, "(?<=[^;\s])(\s*\n\s*)(?=(?:DROP|CREATE|INSERT|DELETE|UPDATE)\b)", ";$1", opts)
    End Function

    Private Function ProcName(ByVal name As String) As String
        name = name.Replace("[", "").Replace("]", "")
        If name.ToLowerInvariant().StartsWith("dbo.") Then name = name.Substring(4)
        Return name.ToLowerInvariant()
    End Function

    Private Sub Rpc(ByVal db As SqliteConnection, ByVal payload As Byte(), ByVal reply As TdsWriter)
        Dim r As BinaryReader = SkipHeaders(payload)
        Dim nameLength As Integer = r.ReadUInt16()
        Dim proc As String = Nothing
        If nameLength = &HFFFF Then
            r.ReadUInt16() ' procedure by number: 10 is sp_executesql
        Else
            proc = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2))
        End If
        r.ReadUInt16() ' option flags
        Dim unnamed As New List(Of Object)
        Dim named As New Dictionary(Of String, Object)
        Do While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte() ' status
            Dim value As Object = ReadValue(r)
            If name = "" Then unnamed.Add(value) Else named(name) = value
        Loop
        Dim sql As String
        If proc Is Nothing Then
            sql = CStr(unnamed(0))
        Else
            sql = Nothing
            Using cmd As New SqliteCommand("SELECT body FROM __procedures WHERE name = @name", db)
                cmd.Parameters.AddWithValue("@name", ProcName(proc))
                sql = TryCast(cmd.ExecuteScalar(), String)
            End Using
            If sql Is Nothing Then
                reply.ErrorToken("Could not find stored procedure '" & proc & "'.")
                reply.Done(&HFE, 2, 0, 0)
                Return
            End If
        End If
        Run(db, sql, named, reply, True)
    End Sub

    ''' <summary>Reads one RPC parameter: its TYPE_INFO, then its value.</summary>
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &HE7, &HA7, &HEF, &HAF
                Dim maxLength As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim enc As Encoding = If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.GetEncoding(1252))
                If maxLength = &HFFFF Then
                    If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return DBNull.Value
                    Dim ms As New MemoryStream
                    Do
                        Dim chunk As Integer = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        ms.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                    Return enc.GetString(ms.ToArray())
                End If
                Dim length As Integer = r.ReadUInt16()
                If length = &HFFFF Then Return DBNull.Value
                Return enc.GetString(r.ReadBytes(length))
            Case &H26, &H6D, &H6F, &H68
                r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim b As Byte() = r.ReadBytes(length)
                Select Case type
                    Case &H26 : If length = 8 Then Return BitConverter.ToInt64(b, 0) Else Return CLng(If(length = 4, BitConverter.ToInt32(b, 0), If(length = 2, BitConverter.ToInt16(b, 0), b(0))))
                    Case &H6D : If length = 8 Then Return BitConverter.ToDouble(b, 0) Else Return CDbl(BitConverter.ToSingle(b, 0))
                    Case &H68 : Return b(0) <> 0
                    Case Else
                        If length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))
                End Select
            Case &H6C, &H6A
                r.ReadByte() : r.ReadByte()
                Dim scale As Byte = r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim b(15) As Byte
                r.ReadBytes(length - 1).CopyTo(b, 0)
                Return New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), Not positive, scale)
            Case Else
                Throw New NotSupportedException("TDS type " & type.ToString("X2"))
        End Select
    End Function

    ''' <summary>
    ''' Runs the SQL and writes its result sets and DONE tokens; an RPC ends with RETURNSTATUS and
    ''' DONEPROC, an error with an ERROR token and a DONE that carries the error bit.
    ''' </summary>
    Private Sub Run(ByVal db As SqliteConnection, ByVal sql As String, ByVal values As Dictionary(Of String, Object), _
                    ByVal reply As TdsWriter, ByVal blnProc As Boolean, Optional ByVal keyword As String = Nothing)
        Dim doneToken As Byte = If(blnProc, CByte(&HFF), CByte(&HFD))
        If keyword Is Nothing Then keyword = Regex.Match(sql, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant()
        Dim curCmd As Integer = Array.IndexOf({"SELECT", "", "INSERT", "DELETE", "UPDATE"}, keyword)
        Dim mark As Long = reply.Length
        Try
            Using cmd As New SqliteCommand(sql, db)
                If values IsNot Nothing Then
                    For Each kv As KeyValuePair(Of String, Object) In values
                        cmd.Parameters.AddWithValue(If(kv.Key.StartsWith("@"), kv.Key, "@" & kv.Key), kv.Value)
                    Next
                End If
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then
                            Dim count As Integer = WriteResult(reader, reply)
                            reply.Done(doneToken, &H11, &HC1, count)
                        End If
                    Loop While reader.NextResult()
                    If curCmd >= 2 Then
                        reply.Done(doneToken, &H11, &HC1 + curCmd, Math.Max(reader.RecordsAffected, 0))
                    ElseIf curCmd < 0 Then
                        reply.Done(doneToken, 1, 0, 0)
                    End If
                End Using
            End Using
            If blnProc Then
                ' The return status is always 0, where a real SQL Server returns the value of the
                ' procedure's RETURN statement.
                reply.Byte1(&H79) : reply.Int32(0)
                reply.Done(&HFE, 0, &HE0, 0)
            Else
                reply.Done(&HFD, 0, 0, 0)
            End If
        Catch ex As Exception When TypeOf ex Is SqliteException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException
            reply.Truncate(mark)
            reply.ErrorToken(ex.Message)
            reply.Done(If(blnProc, CByte(&HFE), CByte(&HFD)), 2, 0, 0)
        End Try
    End Sub

    ''' <summary>Writes COLMETADATA and the ROW tokens; returns the row count.</summary>
    Private Function WriteResult(ByVal reader As SqliteDataReader, ByVal reply As TdsWriter) As Integer
        Dim rows As New List(Of Object())
        Do While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            For i As Integer = 0 To row.Length - 1
                If reader.GetFieldType(i) Is GetType(DateTime) AndAlso Not reader.IsDBNull(i) Then
                    ' SQLite keeps a date as the text it was given ('2024/03/05 10:30:00.000'): read it as SQL Server reads a date literal.
                    row(i) = DateTime.Parse(reader.GetString(i), Globalization.CultureInfo.InvariantCulture)
                Else
                    row(i) = reader.GetValue(i)
                End If
            Next
            rows.Add(row)
        Loop
        Dim types(reader.FieldCount - 1) As Type
        reply.Byte1(&H81) : reply.UInt16(reader.FieldCount)
        For i As Integer = 0 To reader.FieldCount - 1
            types(i) = reader.GetFieldType(i)
            If reader.GetDataTypeName(i) = "" Then
                ' An expression has no declared type: the first value that is not null tells.
                types(i) = GetType(String)
                For Each row As Object() In rows
                    If Not IsDBNull(row(i)) Then types(i) = row(i).GetType() : Exit For
                Next
            End If
            ' Every column is sent with user type 0 and the nullable bit set, whatever its
            ' declaration; a real SQL Server reports each column's own nullability.
            reply.UInt32(0) : reply.UInt16(&H9)
            ' Columns are narrowed to a few TDS types: any integer up to 32 bits goes out as a
            ' 4-byte int, and any floating or decimal value as an 8-byte float. Everything else
            ' goes out as nvarchar(8000) with the fixed collation. A real SQL Server reports each
            ' column's declared type, precision and collation.
            Select Case Type.GetTypeCode(types(i))
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32 : reply.Byte1(&H26) : reply.Byte1(4)
                Case TypeCode.Int64 : reply.Byte1(&H26) : reply.Byte1(8)
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : reply.Byte1(&H6D) : reply.Byte1(8)
                Case TypeCode.DateTime : reply.Byte1(&H6F) : reply.Byte1(8)
                Case TypeCode.Boolean : reply.Byte1(&H68) : reply.Byte1(1)
                Case Else : types(i) = GetType(String) : reply.Byte1(&HE7) : reply.UInt16(8000) : reply.Bytes(Collation)
            End Select
            reply.BVarChar(reader.GetName(i))
        Next
        For Each row As Object() In rows
            reply.Byte1(&HD1)
            For i As Integer = 0 To row.Length - 1
                Dim v As Object = row(i)
                Select Case Type.GetTypeCode(types(i))
                    Case TypeCode.String
                        If IsDBNull(v) Then
                            reply.UInt16(&HFFFF)
                        Else
                            Dim b As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                            reply.UInt16(b.Length) : reply.Bytes(b)
                        End If
                    Case Else
                        If IsDBNull(v) Then
                            reply.Byte1(0)
                        Else
                            Dim b As Byte() = Nothing
                            Select Case Type.GetTypeCode(types(i))
                                Case TypeCode.Int64 : b = BitConverter.GetBytes(Convert.ToInt64(v))
                                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32 : b = BitConverter.GetBytes(Convert.ToInt32(v))
                                Case TypeCode.Boolean : b = New Byte() {CByte(If(Convert.ToBoolean(v), 1, 0))}
                                Case TypeCode.DateTime
                                    Dim d As DateTime = Convert.ToDateTime(v)
                                    b = New Byte(7) {}
                                    BitConverter.GetBytes(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)).CopyTo(b, 0)
                                    BitConverter.GetBytes(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))).CopyTo(b, 4)
                                Case Else : b = BitConverter.GetBytes(Convert.ToDouble(v))
                            End Select
                            reply.Byte1(CByte(b.Length)) : reply.Bytes(b)
                        End If
                End Select
            Next
        Next
        Return rows.Count
    End Function
End Module

''' <summary>Builds a reply's tokens, then sends them as tabular-result packets.</summary>
Friend Class TdsWriter
    Private ReadOnly ms As New MemoryStream
    Private ReadOnly w As New BinaryWriter(ms)

    Public ReadOnly Property Length() As Long
        Get
            Return ms.Length
        End Get
    End Property

    Public Sub Truncate(ByVal size As Long)
        w.Flush() : ms.SetLength(size) : ms.Position = size
    End Sub

    Public Sub Byte1(ByVal b As Integer)
        w.Write(CByte(b))
    End Sub

    Public Sub Bytes(ByVal b As Byte())
        w.Write(b)
    End Sub

    Public Sub UInt16(ByVal v As Integer)
        w.Write(CUShort(v))
    End Sub

    Public Sub UInt16BE(ByVal v As Integer)
        w.Write(CByte(v >> 8)) : w.Write(CByte(v And &HFF))
    End Sub

    Public Sub Int32(ByVal v As Integer)
        w.Write(v)
    End Sub

    Public Sub UInt32(ByVal v As UInteger)
        w.Write(v)
    End Sub

    Public Sub BVarChar(ByVal s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub Done(ByVal token As Byte, ByVal status As Integer, ByVal curCmd As Integer, ByVal count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
    End Sub

    Public Sub ErrorToken(ByVal message As String)
        Dim server As String = "stand-in"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(message.Length)) : w.Write(Encoding.Unicode.GetBytes(message))
        BVarChar(server) : BVarChar("") : w.Write(1)
    End Sub

    Public Sub Send(ByVal stream As Stream)
        w.Flush()
        Dim data As Byte() = ms.ToArray()
        Dim offset As Integer = 0
        Dim id As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4 : packet(1) = CByte(If(last, 1, 0))
            ' Header bytes 4-5 (the server process id) and 7 (window) stay zero, where a real SQL
            ' Server puts its session id in the header.
            packet(2) = CByte((size + 8) >> 8) : packet(3) = CByte((size + 8) And &HFF)
            packet(6) = id : id = CByte((id + 1) Mod 256)
            Array.Copy(data, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            If last Then Exit Do
        Loop
    End Sub
End Class
