' Stand-in for Microsoft SQL Server (the program's database server): a small TDS server on
' 127.0.0.1 that Mono's System.Data.SqlClient connects to. It answers pre-login (no encryption),
' login, SQL batches and RPC calls (sp_executesql with parameters, and stored procedures by name)
' and hands every statement to SQLite (Mono.Data.Sqlite) on a database file. A new database file
' is created from the schema file; the schema's CREATE PROCEDURE blocks are run by name.
'
' Start: mono SqlServerStandIn.exe <port> <database file> <schema.sql>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Module Program
    Public DbPath As String
    ''' <summary>Procedure name → body, from the schema's CREATE PROCEDURE blocks.</summary>
    Public ReadOnly Procedures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 1433)
        DbPath = Path.GetFullPath(If(args.Length > 1, args(1), "MobileCart.sqlite"))
        If args.Length > 2 Then LoadSchema(args(2))

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1,{0} with {1}", port, DbPath)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim s As New Session(client)
            Dim t As New System.Threading.Thread(AddressOf s.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    ''' <summary>Batches are separated by GO lines; tables and views are made only in a new database file.</summary>
    Private Sub LoadSchema(schemaFile As String)
        Dim isNew = Not File.Exists(DbPath) OrElse New FileInfo(DbPath).Length = 0
        Using conn As New SqliteConnection("Data Source=" & DbPath)
            conn.Open()
            For Each batch In Regex.Split(File.ReadAllText(schemaFile), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                Dim m = Regex.Match(batch, "^\s*(--[^\n]*\n\s*)*CREATE\s+PROC(EDURE)?\s+\[?(\w+)\]?.*?\bAS\b(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                If m.Success Then
                    ' Only the text after the first AS is kept, so the procedure's declared
                    ' parameters, their types and defaults are dropped and callers' parameters are
                    ' bound by name as given, whereas SQL Server applies the declared types and
                    ' defaults.
                    Procedures(m.Groups(3).Value) = m.Groups(4).Value
                ElseIf isNew AndAlso batch.Trim() <> "" Then
                    Using cmd = conn.CreateCommand()
                        cmd.CommandText = batch
                        cmd.ExecuteNonQuery()
                    End Using
                End If
            Next
        End Using
    End Sub

    ''' <summary>The few T-SQL forms SQLite does not read as written.</summary>
    Public Function Translate(sql As String) As String
        ' Only a leading TOP, GETDATE() and N'' prefixes are rewritten, e.g. "SELECT TOP (5) a
        ' FROM t;" becomes "SELECT a FROM t LIMIT 5"; all other T-SQL reaches SQLite as written,
        ' where SQL Server would run it natively.
        Dim top = Regex.Match(sql, "^(\s*SELECT\s+(DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
        If top.Success Then sql = top.Groups(1).Value & sql.Substring(top.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & top.Groups(3).Value
        sql = Regex.Replace(sql, "\bGETDATE\s*\(\s*\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "\bN'", "'")
    End Function
End Module

''' <summary>One client connection: reads TDS messages and answers each.</summary>
Class Session
    Private ReadOnly Client As TcpClient
    Private ReadOnly Net As NetworkStream
    Private PacketSize As Integer = 4096
    Private PacketId As Byte = 1
    Private Db As SqliteConnection
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Utf16 As Encoding = Encoding.Unicode

    Public Sub New(client As TcpClient)
        Me.Client = client
        Net = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Dim reply As New MemoryStream
                Dim w As New BinaryWriter(reply)
                Try
                    Select Case type
                        Case &H12 : PreLogin(w)
                        Case &H10 : Login(msg, w)
                        Case &H1 : Batch(msg, w)
                        Case &H3 : Rpc(msg, w)
                        Case &H6 : Done(w, &HFD, &H20, 0, 0) ' attention: acknowledged
                        ' Other request types, bulk load among them, get an error reply here,
                        ' unlike SQL Server, which handles them.
                        Case Else : Throw New NotSupportedException("TDS request type " & type & " is not supported by the stand-in.")
                    End Select
                Catch ex As Exception When Not (TypeOf ex Is IOException OrElse TypeOf ex Is SocketException)
                    reply.SetLength(0)
                    WriteError(w, 50000, ex.Message)
                    Done(w, &HFD, &H2, 0, 0)
                End Try
                Send(&H4, reply.ToArray())
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Finally
            If Db IsNot Nothing Then Db.Dispose()
            Client.Close()
        End Try
    End Sub

#Region "Packets"
    ''' <summary>Joins packets up to the one marked end-of-message; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim data As New MemoryStream
        Do
            Dim header = ReadExact(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length = (CInt(header(2)) << 8) Or header(3)
            Dim body = ReadExact(length - 8)
            If body Is Nothing Then Return Nothing
            data.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Return data.ToArray()
        Loop
    End Function

    Private Function ReadExact(count As Integer) As Byte()
        Dim buf(count - 1) As Byte
        Dim got = 0
        While got < count
            Dim n = Net.Read(buf, got, count - got)
            If n <= 0 Then Return Nothing
            got += n
        End While
        Return buf
    End Function

    Private Sub Send(type As Byte, data As Byte())
        Dim pos = 0
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim header As Byte() = {type, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 51, PacketId, 0}
            PacketId = CByte((PacketId + 1) And &HFF)
            Net.Write(header, 0, 8)
            Net.Write(data, pos, n)
            pos += n
        Loop Until pos >= data.Length
    End Sub
#End Region

#Region "Pre-login and login"
    Private Sub PreLogin(w As BinaryWriter)
        ' Options VERSION, ENCRYPTION (2 = not supported), INSTOPT, MARS; offsets and lengths big-endian.
        Dim options As Byte()() = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim tokens As Byte() = {0, 1, 2, 4}
        Dim offset = tokens.Length * 5 + 1
        For i = 0 To tokens.Length - 1
            w.Write(tokens(i)) : w.Write(CByte(offset >> 8)) : w.Write(CByte(offset And &HFF)) : w.Write(CByte(0)) : w.Write(CByte(options(i).Length))
            offset += options(i).Length
        Next
        w.Write(CByte(&HFF))
        For Each o In options : w.Write(o) : Next
    End Sub

    Private Sub Login(msg As Byte(), w As BinaryWriter)
        ' No credential is checked, so any login succeeds, and the database name only goes into
        ' the ENVCHANGE while every session opens the same file; SQL Server authenticates the
        ' login and switches to the named database.
        Dim requested = BitConverter.ToInt32(msg, 8)
        Dim database = Utf16.GetString(msg, BitConverter.ToUInt16(msg, 68), 2 * BitConverter.ToUInt16(msg, 70))
        If database = "" Then database = "master"
        Db = New SqliteConnection("Data Source=" & DbPath)
        Db.Open()

        EnvChange(w, 1, database, "master")
        Dim env As New MemoryStream
        env.WriteByte(7) : env.WriteByte(5) : env.Write(Collation, 0, 5) : env.WriteByte(0)
        w.Write(CByte(&HE3)) : w.Write(CUShort(env.Length)) : w.Write(env.ToArray())
        If requested >= 512 Then PacketSize = Math.Min(requested, 32767)
        EnvChange(w, 4, PacketSize.ToString(), "4096")

        ' The LOGINACK always carries the same fixed server version bytes and echoes the client's
        ' own TDS version back, whereas SQL Server reports its own version and the TDS version it
        ' agrees to.
        Dim prog = "Microsoft SQL Server"
        w.Write(CByte(&HAD)) : w.Write(CUShort(1 + 4 + 1 + prog.Length * 2 + 4))
        w.Write(CByte(1))
        w.Write(msg(7)) : w.Write(msg(6)) : w.Write(msg(5)) : w.Write(msg(4)) ' the client's TDS version, sent big-endian
        BVarchar(w, prog)
        w.Write(New Byte() {15, 0, 7, 208})
        Done(w, &HFD, 0, 0, 0)
    End Sub

    Private Sub EnvChange(w As BinaryWriter, type As Byte, newValue As String, oldValue As String)
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
        w.Write(type) : BVarchar(w, newValue) : BVarchar(w, oldValue)
    End Sub
#End Region

#Region "Requests"
    Private Sub Batch(msg As Byte(), w As BinaryWriter)
        Dim start = BitConverter.ToInt32(msg, 0) ' ALL_HEADERS length
        Execute(Utf16.GetString(msg, start, msg.Length - start), Nothing, w, False)
    End Sub

    Private Sub Rpc(msg As Byte(), w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(msg))
        r.BaseStream.Position = BitConverter.ToInt32(msg, 0)
        Dim nameLength = r.ReadUInt16()
        Dim name As String
        If nameLength = &HFFFF Then
            Dim procId = r.ReadUInt16()
            ' Only special procedure id 10 is known; any other id becomes a name no schema
            ' procedure matches and gets error 2812, whereas SQL Server runs its other special
            ' procedures.
            name = If(procId = 10, "sp_executesql", "procedure #" & procId)
        Else
            name = Utf16.GetString(r.ReadBytes(nameLength * 2))
        End If
        r.ReadUInt16() ' option flags
        Dim params As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < msg.Length
            Dim b = r.ReadByte()
            If b = &H80 OrElse b = &HFF OrElse b = &HFE Then Exit While ' next RPC of a batch: not handled
            Dim pname = Utf16.GetString(r.ReadBytes(b * 2))
            r.ReadByte() ' status flags
            params.Add(New KeyValuePair(Of String, Object)(pname, ReadValue(r)))
        End While

        Dim sql As String = Nothing
        If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            sql = CStr(params(0).Value)
            ' The declaration string in the second parameter is dropped unread, so the types it
            ' declares are ignored, unlike SQL Server, which types the parameters from it.
            params.RemoveRange(0, Math.Min(2, params.Count))
        ElseIf Not Procedures.TryGetValue(name.Replace("[", "").Replace("]", "").Replace("dbo.", ""), sql) Then
            WriteError(w, 2812, "Could not find stored procedure '" & name & "'.")
            Done(w, &HFE, &H2, 0, 0)
            Return
        End If
        Execute(sql, params, w, True)
    End Sub

    ''' <summary>Runs the SQL on SQLite and writes its result sets, the row count and errors as TDS tokens.</summary>
    Private Sub Execute(sql As String, params As List(Of KeyValuePair(Of String, Object)), w As BinaryWriter, isRpc As Boolean)
        Dim doneToken As Byte = If(isRpc, CByte(&HFF), CByte(&HFD)) ' DONEINPROC inside a procedure
        Try
            Using cmd = Db.CreateCommand()
                cmd.CommandText = Translate(sql)
                cmd.CommandTimeout = 1 ' seconds a locked database is waited for
                If params IsNot Nothing Then
                    For Each p In params
                        Dim v = p.Value
                        If TypeOf v Is DateTime Then v = CDate(v).ToString("yyyy-MM-ddTHH:mm:ss.fff")
                        If TypeOf v Is Guid Then v = v.ToString()
                        cmd.Parameters.Add(New SqliteParameter(If(p.Key.StartsWith("@"), p.Key, "@" & p.Key), If(v, DBNull.Value)))
                    Next
                End If
                Using rdr = cmd.ExecuteReader()
                    Do
                        If rdr.FieldCount > 0 Then WriteResultSet(rdr, w, doneToken)
                    Loop While rdr.NextResult()
                    Dim count = rdr.RecordsAffected
                    If isRpc Then
                        If count >= 0 Then Done(w, &HFF, &H11, 0, count)
                        ' The return status is always 0 and no output parameter values are sent
                        ' back, unlike SQL Server, which returns the procedure's RETURN value and
                        ' its output parameters.
                        w.Write(CByte(&H79)) : w.Write(0) ' RETURNSTATUS 0
                        Done(w, &HFE, 0, 0, 0)
                    Else
                        Done(w, &HFD, If(count >= 0, &H10, 0), 0, Math.Max(count, 0))
                    End If
                End Using
            End Using
        Catch ex As SqliteException
            ' Every other SQLite error goes out as number 50000, severity 16, rather than the
            ' number SQL Server would raise for the same fault.
            Dim busy = ex.ErrorCode = SQLiteErrorCode.Busy OrElse ex.ErrorCode = SQLiteErrorCode.Locked
            ' A database held locked by another writer is what SQL Server reports as a deadlock victim.
            WriteError(w, If(busy, 1205, 50000), ex.Message.Replace(vbCrLf, " ").Replace(vbLf, " "), If(busy, CByte(13), CByte(16)))
            Done(w, If(isRpc, &HFE, &HFD), &H2, 0, 0)
        End Try
    End Sub
#End Region

#Region "Values"
    ''' <summary>Reads one RPC parameter: TYPE_INFO then the value (Nothing for NULL).</summary>
    Private Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' INTN, BITN, FLTN, MONEYN, DATETIMN, GUID
                r.ReadByte()
                Dim len = r.ReadByte()
                If len = 0 Then Return Nothing
                Dim b = r.ReadBytes(len)
                Select Case type
                    Case &H26 : Return If(len = 1, CLng(b(0)), If(len = 2, BitConverter.ToInt16(b, 0), If(len = 4, BitConverter.ToInt32(b, 0), BitConverter.ToInt64(b, 0))))
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6E : Return If(len = 4, BitConverter.ToInt32(b, 0), (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000D
                    Case &H6F
                        If len = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))
                    Case Else : Return New Guid(b)
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadByte() : r.ReadByte()
                Dim scale = r.ReadByte()
                Dim len = r.ReadByte()
                If len = 0 Then Return Nothing
                Dim sign = r.ReadByte()
                Dim b(15) As Byte
                r.ReadBytes(len - 1).CopyTo(b, 0)
                Return New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), sign = 0, scale)
            Case &H28, &H2A ' DATEN, DATETIME2N
                Dim scale = If(type = &H2A, r.ReadByte(), CByte(0))
                Dim len = r.ReadByte()
                If len = 0 Then Return Nothing
                Dim b(7) As Byte
                Dim timeLen = len - 3
                r.ReadBytes(timeLen).CopyTo(b, 0)
                Dim time = BitConverter.ToInt64(b, 0)
                Dim d = r.ReadBytes(3)
                Dim days = d(0) Or (CInt(d(1)) << 8) Or (CInt(d(2)) << 16)
                Return New DateTime(1, 1, 1).AddDays(days).AddTicks(CLng(time * Math.Pow(10, 7 - scale)))
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD ' NVARCHAR, VARCHAR, NCHAR, CHAR, VARBINARY, BINARY
                Dim maxLen = r.ReadUInt16()
                Dim isText = type <> &HA5 AndAlso type <> &HAD
                If isText Then r.ReadBytes(5)
                Dim b As Byte()
                If maxLen = &HFFFF Then
                    If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
                    Dim all As New MemoryStream
                    Do
                        Dim chunk = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        all.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                    b = all.ToArray()
                Else
                    Dim len = r.ReadUInt16()
                    If len = &HFFFF Then Return Nothing
                    b = r.ReadBytes(len)
                End If
                If Not isText Then Return b
                Return If(type = &HE7 OrElse type = &HEF, Utf16.GetString(b), Encoding.Default.GetString(b))
            Case Else
                Throw New NotSupportedException("parameter type 0x" & type.ToString("X2"))
        End Select
    End Function

    Private Shared Function FieldValue(rdr As SqliteDataReader, i As Integer) As Object
        If rdr.IsDBNull(i) Then Return Nothing
        Try
            Return rdr.GetValue(i)
        Catch ex As FormatException ' text in a DATETIME column that is not a date SQLite knows
            Return rdr.GetString(i)
        End Try
    End Function

    ''' <summary>COLMETADATA, one ROW per row and DONE; each column's TDS type follows the values SQLite gave.</summary>
    Private Sub WriteResultSet(rdr As SqliteDataReader, w As BinaryWriter, doneToken As Byte)
        Dim n = rdr.FieldCount
        Dim rows As New List(Of Object())
        While rdr.Read()
            Dim row(n - 1) As Object
            For i = 0 To n - 1 : row(i) = FieldValue(rdr, i) : Next
            rows.Add(row)
        End While

        Dim kinds(n - 1) As Type
        For i = 0 To n - 1
            For Each row In rows
                If row(i) Is Nothing Then Continue For
                Dim t = row(i).GetType()
                If t Is GetType(Decimal) OrElse t Is GetType(Single) Then t = GetType(Double)
                If t Is GetType(Byte) OrElse t Is GetType(Int16) Then t = GetType(Int32)
                If kinds(i) Is Nothing Then
                    kinds(i) = t
                ElseIf kinds(i) IsNot t Then
                    kinds(i) = If((kinds(i) Is GetType(Int32) AndAlso t Is GetType(Int64)) OrElse (kinds(i) Is GetType(Int64) AndAlso t Is GetType(Int32)), GetType(Int64), GetType(String))
                End If
            Next
            If kinds(i) IsNot GetType(Int32) AndAlso kinds(i) IsNot GetType(Int64) AndAlso kinds(i) IsNot GetType(Double) AndAlso kinds(i) IsNot GetType(Boolean) AndAlso
               kinds(i) IsNot GetType(DateTime) AndAlso kinds(i) IsNot GetType(Byte()) Then kinds(i) = GetType(String)
        Next
        Dim isMax(n - 1) As Boolean
        For i = 0 To n - 1
            For Each row In rows
                If row(i) Is Nothing Then Continue For
                If kinds(i) Is GetType(String) Then row(i) = Text(row(i))
                If kinds(i) Is GetType(String) AndAlso CStr(row(i)).Length > 4000 Then isMax(i) = True
                If kinds(i) Is GetType(Byte()) AndAlso CType(row(i), Byte()).Length > 8000 Then isMax(i) = True
            Next
        Next

        w.Write(CByte(&H81)) : w.Write(CUShort(n))
        For i = 0 To n - 1
            ' Every column is flagged nullable and typed from the values read, so an empty result
            ' or an all-NULL column goes out as nvarchar; SQL Server takes this metadata from the
            ' column definitions.
            w.Write(0) : w.Write(CUShort(&H9)) ' user type; flags: nullable, updateable unknown
            Select Case kinds(i)
                Case GetType(Int32) : w.Write(New Byte() {&H26, 4})
                Case GetType(Int64) : w.Write(New Byte() {&H26, 8})
                Case GetType(Double) : w.Write(New Byte() {&H6D, 8})
                Case GetType(Boolean) : w.Write(New Byte() {&H68, 1})
                Case GetType(DateTime) : w.Write(New Byte() {&H6F, 8})
                Case GetType(Byte()) : w.Write(CByte(&HA5)) : w.Write(If(isMax(i), &HFFFFUS, 8000US))
                Case Else : w.Write(CByte(&HE7)) : w.Write(If(isMax(i), &HFFFFUS, 8000US)) : w.Write(Collation)
            End Select
            BVarchar(w, rdr.GetName(i))
        Next

        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                Dim v = row(i)
                Select Case kinds(i)
                    Case GetType(Int32) : If v Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(Convert.ToInt32(v))
                    Case GetType(Int64) : If v Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(Convert.ToInt64(v))
                    Case GetType(Double) : If v Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(Convert.ToDouble(v))
                    Case GetType(Boolean) : If v Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(1)) : w.Write(CBool(v))
                    Case GetType(DateTime)
                        If v Is Nothing Then
                            w.Write(CByte(0))
                        Else
                            Dim d = CDate(v)
                            w.Write(CByte(8)) : w.Write((d.Date - New DateTime(1900, 1, 1)).Days)
                            w.Write(CUInt(Math.Min(25919999, Math.Round((d - d.Date).TotalMilliseconds * 0.3))))
                        End If
                    Case Else
                        Dim b = If(v Is Nothing, Nothing, If(TypeOf v Is Byte(), CType(v, Byte()), Utf16.GetBytes(CStr(v))))
                        If isMax(i) Then
                            If b Is Nothing Then
                                w.Write(&HFFFFFFFFFFFFFFFFUL)
                            Else
                                w.Write(CULng(b.Length))
                                If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                                w.Write(0)
                            End If
                        ElseIf b Is Nothing Then
                            w.Write(&HFFFFUS)
                        Else
                            w.Write(CUShort(b.Length)) : w.Write(b)
                        End If
                End Select
            Next
        Next
        Done(w, doneToken, &H11, &HC1, rows.Count)
    End Sub

    Private Shared Function Text(v As Object) As String
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff")
        If TypeOf v Is Double Then Return CDbl(v).ToString(Globalization.CultureInfo.InvariantCulture)
        Return v.ToString()
    End Function
#End Region

#Region "Tokens"
    Private Shared Sub Done(w As BinaryWriter, token As Byte, status As Integer, curCmd As Integer, count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
    End Sub

    Private Shared Sub WriteError(w As BinaryWriter, number As Integer, message As String, Optional severity As Byte = 16)
        Dim server = "StandIn"
        w.Write(CByte(&HAA)) : w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        w.Write(number) : w.Write(CByte(1)) : w.Write(severity)
        w.Write(CUShort(message.Length)) : w.Write(Utf16.GetBytes(message))
        BVarchar(w, server) : BVarchar(w, "") : w.Write(1)
    End Sub

    Private Shared Sub BVarchar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length)) : w.Write(Utf16.GetBytes(s))
    End Sub
#End Region
End Class
