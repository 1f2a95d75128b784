' Stands in for the Impinj Speedway reader that the program drives over LLRP 1.0.1 (TCP 5084,
' LLRPControl). It accepts client connections on 127.0.0.1, announces each with a
' READER_EVENT_NOTIFICATION (ConnectionAttemptEvent, Success), answers every message with its
' response and, while a started ROSpec runs, sends RO_ACCESS_REPORTs carrying the tags it was given.
'
' Usage: LlrpReaderStandIn.exe [-p PORT] [-f TAGFILE] [EPC[:TID] ...]
'   PORT     listening port (default 5084)
'   TAGFILE  one tag per line, "EPC" or "EPC TID" (hex; blank lines and # comments skipped);
'            the file is read again when it changes, so tags can be added while it runs
'   EPC:TID  tags given on the command line (hex)
' Everything it receives and sends is written to the console.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text


    Public Class TagEntry
        Public EPC As Byte()
        Public TID As Byte()
    End Class

    Public Module Program

        Private mPort As Integer = 5084
        Private mTagFile As String
        Private mTagFileTime As DateTime
        Private mCmdTags As New List(Of TagEntry)
        Private mFileTags As New List(Of TagEntry)
        Private ReadOnly mTagLock As New Object

        Public Function Main(args As String()) As Integer
            Dim i = 0
            While i < args.Length
                Select Case args(i)
                    Case "-p" : i += 1 : mPort = CInt(args(i))
                    Case "-f" : i += 1 : mTagFile = args(i)
                    Case Else
                        Dim parts = args(i).Split(":"c)
                        mCmdTags.Add(New TagEntry With {.EPC = HexToBytes(parts(0)), .TID = If(parts.Length > 1, HexToBytes(parts(1)), Nothing)})
                End Select
                i += 1
            End While

            ' Listens on the loopback address only and gives each connection its own ROSpecs,
            ' enabled set and keepalive setting, which are all lost when it closes; an LLRP reader
            ' listens on its network interfaces and keeps added ROSpecs on the reader across
            ' connections until they are deleted.
            Dim listener As New TcpListener(IPAddress.Loopback, mPort)
            listener.Start()
            Console.WriteLine("LLRP reader stand-in listening on 127.0.0.1:{0}, {1} tag(s)", mPort, CurrentTags.Count)
            Do
                Dim client = listener.AcceptTcpClient()
                Dim conn As New ReaderConnection(client)
                Dim t As New System.Threading.Thread(AddressOf conn.Run) With {.IsBackground = True}
                t.Start()
            Loop
        End Function

        ''' <summary>The tags to report now: those of the command line and those of the tag file.</summary>
        Public Function CurrentTags() As List(Of TagEntry)
            SyncLock mTagLock
                If mTagFile IsNot Nothing AndAlso File.Exists(mTagFile) AndAlso File.GetLastWriteTimeUtc(mTagFile) <> mTagFileTime Then
                    mTagFileTime = File.GetLastWriteTimeUtc(mTagFile)
                    mFileTags = New List(Of TagEntry)
                    For Each line In File.ReadAllLines(mTagFile)
                        Dim text = line.Trim()
                        If text = "" OrElse text.StartsWith("#") Then Continue For
                        Dim parts = text.Split(New Char() {" "c, vbTab(0), ":"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                        mFileTags.Add(New TagEntry With {.EPC = HexToBytes(parts(0)), .TID = If(parts.Length > 1, HexToBytes(parts(1)), Nothing)})
                    Next
                    Console.WriteLine("tag file read: {0} tag(s)", mFileTags.Count)
                End If
                Return mCmdTags.Concat(mFileTags).ToList()
            End SyncLock
        End Function

        Public Function HexToBytes(hex As String) As Byte()
            hex = hex.Replace(" ", "").Replace("-", "")
            Dim b((hex.Length \ 2) - 1) As Byte
            For i = 0 To b.Length - 1
                b(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
            Next
            Return b
        End Function

        Public Function BytesToHex(b As Byte()) As String
            Return BitConverter.ToString(b).Replace("-", "")
        End Function

    End Module

    ''' <summary>Big-endian field writer for LLRP messages and parameters.</summary>
    Public Class Fields
        Public ReadOnly Buffer As New List(Of Byte)
        Public Function U8(v As Integer) As Fields
            Buffer.Add(CByte(v And &HFF)) : Return Me
        End Function
        Public Function U16(v As Integer) As Fields
            Buffer.Add(CByte((v >> 8) And &HFF)) : Buffer.Add(CByte(v And &HFF)) : Return Me
        End Function
        Public Function U32(v As Long) As Fields
            U16(CInt((v >> 16) And &HFFFF)) : U16(CInt(v And &HFFFF)) : Return Me
        End Function
        Public Function U64(v As Long) As Fields
            U32((v >> 32) And &HFFFFFFFFL) : U32(v And &HFFFFFFFFL) : Return Me
        End Function
        Public Function Raw(b As IEnumerable(Of Byte)) As Fields
            Buffer.AddRange(b) : Return Me
        End Function
        Public Function Utf8v(s As String) As Fields
            Dim b = Encoding.UTF8.GetBytes(s)
            U16(b.Length) : Buffer.AddRange(b) : Return Me
        End Function
        ''' <summary>A TLV parameter: 6 reserved bits and a 10-bit type, 16-bit length (header included), the value.</summary>
        Public Function Tlv(type As Integer, value As Fields) As Fields
            U16(type And &H3FF) : U16(4 + value.Buffer.Count) : Buffer.AddRange(value.Buffer) : Return Me
        End Function
        ''' <summary>A TV parameter: 1 bit set and a 7-bit type, then the fixed-size value.</summary>
        Public Function Tv(type As Integer, value As Fields) As Fields
            U8(&H80 Or type) : Buffer.AddRange(value.Buffer) : Return Me
        End Function
        Public Shared Function Make() As Fields
            Return New Fields
        End Function
    End Class

    ''' <summary>A parameter found in a message: its type and where its value lies.</summary>
    Public Class Param
        Public Type As Integer
        Public Data As Byte()
        Public Start As Integer     ' first value byte
        Public [End] As Integer     ' one past the last value byte

        Public Function U8(offset As Integer) As Integer
            Return Data(Start + offset)
        End Function
        Public Function U16(offset As Integer) As Integer
            Return (CInt(Data(Start + offset)) << 8) Or Data(Start + offset + 1)
        End Function
        Public Function U32(offset As Integer) As Long
            Return (CLng(U16(offset)) << 16) Or U16(offset + 2)
        End Function
        Public Function S16(offset As Integer) As Integer
            Dim v = U16(offset)
            Return If(v >= &H8000, v - &H10000, v)
        End Function
        ''' <summary>The sub-parameters after the first skip bytes of the value.</summary>
        Public Function Children(skip As Integer) As List(Of Param)
            Return Parse(Data, Start + skip, [End])
        End Function
        Public Function Child(skip As Integer, type As Integer) As Param
            Return Children(skip).FirstOrDefault(Function(p) p.Type = type)
        End Function

        ' Sizes of the TV parameters (type 1..18) that may appear in what the client sends.
        Private Shared ReadOnly TvSize As Integer() = {0, 2, 8, 8, 8, 8, 1, 2, 2, 4, 2, 2, 2, 12, 2, 2, 4, 2, 4}

        Public Shared Function Parse(data As Byte(), start As Integer, [end] As Integer) As List(Of Param)
            Dim list As New List(Of Param)
            Dim pos = start
            While pos < [end]
                If (data(pos) And &H80) <> 0 Then
                    Dim t = data(pos) And &H7F
                    list.Add(New Param With {.Type = t, .Data = data, .Start = pos + 1, .[End] = pos + 1 + TvSize(t)})
                    pos += 1 + TvSize(t)
                Else
                    Dim t = ((CInt(data(pos)) << 8) Or data(pos + 1)) And &H3FF
                    Dim len = (CInt(data(pos + 2)) << 8) Or data(pos + 3)
                    If len < 4 Then Exit While
                    list.Add(New Param With {.Type = t, .Data = data, .Start = pos + 4, .[End] = pos + len})
                    pos += len
                End If
            End While
            Return list
        End Function
    End Class

    ''' <summary>One client connection: answers its messages and runs its inventory.</summary>
    Public Class ReaderConnection

        Private Const VendorImpinj As Long = 25882
        Private ReadOnly mClient As TcpClient
        Private ReadOnly mStream As NetworkStream
        Private ReadOnly mWriteLock As New Object
        Private mNextId As Long = 1
        Private mOpen As Boolean = True

        ' ROSpecs added: id -> (enabled, spec parameter)
        Private ReadOnly mSpecs As New Dictionary(Of Long, Param)
        Private ReadOnly mEnabled As New HashSet(Of Long)
        Private mRunningSpec As Long = -1
        Private mKeepalive_ms As Long = 0
        Private mExtensions As Boolean = False

        ' Capability tables: index -> value (power in dBm x 100, sensitivity in dB)
        Public Shared ReadOnly PowerTable As New SortedDictionary(Of Integer, Integer)
        Public Shared ReadOnly SensitivityTable As New SortedDictionary(Of Integer, Integer)

        Shared Sub New()
            ' 10.00 to 32.50 dBm in 0.25 dB steps, and -80 to -30 dB in 1 dB steps.
            For i = 1 To 91
                PowerTable(i) = 1000 + (i - 1) * 25
            Next
            For i = 1 To 51
                SensitivityTable(i) = -80 + (i - 1)
            Next
        End Sub

        Public Sub New(client As TcpClient)
            mClient = client
            mStream = client.GetStream()
        End Sub

        Private Sub Log(fmt As String, ParamArray args As Object())
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") & " " & String.Format(fmt, args))
        End Sub

        Public Sub Run()
            Log("client connected from {0}", mClient.Client.RemoteEndPoint)
            Try
                ' ReaderEventNotificationData: UTCTimestamp, ConnectionAttemptEvent(Success)
                Send(63, 0, Fields.Make().Tlv(246, Fields.Make() _
                    .Tlv(128, Fields.Make().U64(UtcMicroseconds())) _
                    .Tlv(256, Fields.Make().U16(0))))
                Dim keep As New System.Threading.Thread(AddressOf KeepaliveLoop) With {.IsBackground = True}
                keep.Start()
                Dim inv As New System.Threading.Thread(AddressOf InventoryLoop) With {.IsBackground = True}
                inv.Start()
                While mOpen
                    Dim header = ReadExact(10)
                    If header Is Nothing Then Exit While
                    Dim type = ((CInt(header(0)) << 8) Or header(1)) And &H3FF
                    Dim version = (header(0) >> 2) And 7
                    Dim length = (CLng(header(2)) << 24) Or (CLng(header(3)) << 16) Or (CLng(header(4)) << 8) Or header(5)
                    Dim id = (CLng(header(6)) << 24) Or (CLng(header(7)) << 16) Or (CLng(header(8)) << 8) Or header(9)
                    Dim body = If(length > 10, ReadExact(CInt(length - 10)), New Byte() {})
                    If body Is Nothing Then Exit While
                    Try
                        Handle(type, version, id, body)
                    Catch ex As Exception When TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is ArgumentException
                        Send(100, id, Status(100, "malformed message"))
                    End Try
                End While
            Catch ex As IOException
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
            Catch ex As InvalidOperationException
            End Try
            mOpen = False
            mRunningSpec = -1
            Try
                mClient.Close()
            Catch
            End Try
            Log("client connection closed")
        End Sub

        Private Function ReadExact(count As Integer) As Byte()
            Dim buf(count - 1) As Byte
            Dim got = 0
            While got < count
                Dim n = mStream.Read(buf, got, count - got)
                If n <= 0 Then Return Nothing
                got += n
            End While
            Return buf
        End Function

        Private Shared Function UtcMicroseconds() As Long
            Return (DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).Ticks \ 10
        End Function

        Private Sub Send(type As Integer, id As Long, body As Fields)
            Dim msg = Fields.Make().U16((1 << 10) Or type).U32(10 + body.Buffer.Count).U32(id).Raw(body.Buffer)
            SyncLock mWriteLock
                mStream.Write(msg.Buffer.ToArray(), 0, msg.Buffer.Count)
            End SyncLock
        End Sub

        Private Shared Function Status(code As Integer, Optional text As String = "") As Fields
            Return Fields.Make().Tlv(287, Fields.Make().U16(code).Utf8v(text))
        End Function

        Private Sub Handle(type As Integer, version As Integer, id As Long, body As Byte())
            Log("received message type {0} id {1} ({2} bytes)", type, id, body.Length)
            If version <> 1 Then
                Send(100, id, Status(110, "unsupported version"))
                Return
            End If
            Select Case type
                Case 1  ' GET_READER_CAPABILITIES
                    Send(11, id, Capabilities())
                Case 2  ' GET_READER_CONFIG
                    ' GET_READER_CONFIG is answered with a success status only and none of the
                    ' requested configuration parameters, whereas an LLRP reader includes the
                    ' configuration that was asked for.
                    Send(12, id, Status(0))
                Case 3  ' SET_READER_CONFIG
                    ' Only AntennaConfiguration, which is just logged, and KeepaliveSpec have any
                    ' effect here; every other parameter is ignored and the response is always
                    ' success, whereas an LLRP reader applies the settings it is given.
                    For Each p In Param.Parse(body, 1, body.Length)
                        Select Case p.Type
                            Case 222 : LogAntennaConfiguration(p, "SET_READER_CONFIG")
                            Case 220
                                mKeepalive_ms = If(p.U8(0) = 1, p.U32(1), 0)
                                Log("keepalive every {0} ms", mKeepalive_ms)
                        End Select
                    Next
                    Send(13, id, Status(0))
                Case 14 ' CLOSE_CONNECTION
                    Send(4, id, Status(0))
                    mOpen = False
                Case 20 ' ADD_ROSPEC
                    ' The ROSpec is stored without validation, so its state, triggers and
                    ' parameters are never checked, whereas an LLRP reader refuses an invalid
                    ' ROSpec with an error status.
                    Dim spec = Param.Parse(body, 0, body.Length).FirstOrDefault(Function(p) p.Type = 177)
                    If spec Is Nothing Then
                        Send(30, id, Status(103, "ROSpec missing"))
                    ElseIf mSpecs.ContainsKey(spec.U32(0)) Then
                        Send(30, id, Status(100, "ROSpec id in use"))
                    Else
                        mSpecs(spec.U32(0)) = spec
                        LogSpec(spec)
                        Send(30, id, Status(0))
                    End If
                Case 21 ' DELETE_ROSPEC
                    Dim specId = ReadU32(body, 0)
                    If specId = 0 Then
                        mSpecs.Clear() : mEnabled.Clear() : mRunningSpec = -1
                        Send(31, id, Status(0))
                    ElseIf mSpecs.Remove(specId) Then
                        mEnabled.Remove(specId)
                        If mRunningSpec = specId Then mRunningSpec = -1
                        Send(31, id, Status(0))
                    Else
                        Send(31, id, Status(100, "no such ROSpec"))
                    End If
                Case 22 ' START_ROSPEC
                    Dim specId = ReadU32(body, 0)
                    If Not mEnabled.Contains(specId) Then
                        Send(32, id, Status(100, "ROSpec not enabled"))
                    Else
                        mRunningSpec = specId
                        Log("inventory started (ROSpec {0})", specId)
                        Send(32, id, Status(0))
                    End If
                Case 23 ' STOP_ROSPEC
                    Dim specId = ReadU32(body, 0)
                    If Not mSpecs.ContainsKey(specId) Then
                        Send(33, id, Status(100, "no such ROSpec"))
                    Else
                        If mRunningSpec = specId Then mRunningSpec = -1 : Log("inventory stopped")
                        Send(33, id, Status(0))
                    End If
                Case 24, 25 ' ENABLE_ROSPEC, DISABLE_ROSPEC
                    Dim specId = ReadU32(body, 0)
                    Dim targets = If(specId = 0, mSpecs.Keys.ToList(), mSpecs.Keys.Where(Function(k) k = specId).ToList())
                    If targets.Count = 0 AndAlso specId <> 0 Then
                        Send(type + 10, id, Status(100, "no such ROSpec"))
                    Else
                        For Each k In targets
                            If type = 24 Then
                                mEnabled.Add(k)
                            Else
                                mEnabled.Remove(k)
                                If mRunningSpec = k Then mRunningSpec = -1
                            End If
                        Next
                        Send(type + 10, id, Status(0))
                    End If
                Case 64 ' ENABLE_EVENTS_AND_REPORTS (no response)
                Case 72 ' KEEPALIVE_ACK
                Case 1023 ' CUSTOM_MESSAGE
                    Dim vendor = ReadU32(body, 0)
                    Dim subtype = body(4)
                    If vendor = VendorImpinj AndAlso subtype = 21 Then ' IMPINJ_ENABLE_EXTENSIONS
                        mExtensions = True
                        Send(1023, id, Fields.Make().U32(VendorImpinj).U8(22).Raw(Status(0).Buffer))
                    Else
                        Send(100, id, Status(109, "unsupported custom message"))
                    End If
                Case Else
                    Send(100, id, Status(109, "unsupported message"))
            End Select
        End Sub

        Private Shared Function ReadU32(b As Byte(), offset As Integer) As Long
            Return (CLng(b(offset)) << 24) Or (CLng(b(offset + 1)) << 16) Or (CLng(b(offset + 2)) << 8) Or b(offset + 3)
        End Function

        ''' <summary>
        ''' The capabilities are fixed and do not describe any real hardware: four antennas and the
        ''' fixed power and sensitivity tables built in the shared constructor.
        ''' </summary>
        Private Function Capabilities() As Fields
            Dim general = Fields.Make().U16(4).U16(&H4000).U32(VendorImpinj).U32(1).Utf8v("LLRP reader stand-in")
            For Each e In SensitivityTable
                general.Tlv(139, Fields.Make().U16(e.Key).U16(e.Value))
            Next
            general.Tlv(141, Fields.Make().U16(0).U16(0))
            For a = 1 To 4
                general.Tlv(140, Fields.Make().U16(a).U16(1).U8(1))
            Next
            Dim band = Fields.Make()
            For Each e In PowerTable
                band.Tlv(145, Fields.Make().U16(e.Key).U16(e.Value))
            Next
            Return Status(0).Tlv(137, general).Tlv(143, Fields.Make().U16(840).U16(1).Tlv(144, band))
        End Function

        Private Sub LogAntennaConfiguration(p As Param, where As String)
            Dim text As New StringBuilder
            text.AppendFormat("{0}: antenna {1}", where, p.U16(0))
            For Each c In p.Children(2)
                Select Case c.Type
                    Case 223 : text.AppendFormat(", receiver sensitivity index {0} ({1} dB)", c.U16(0), Lookup(SensitivityTable, c.U16(0)))
                    Case 224 : text.AppendFormat(", transmit power index {0} ({1} dBm x 100)", c.U16(4), Lookup(PowerTable, c.U16(4)))
                    Case 330
                        For Each s In c.Children(1)
                            Select Case s.Type
                                Case 335 : text.AppendFormat(", mode {0}", s.U16(0))
                                Case 336 : text.AppendFormat(", session {0}", s.U8(0) >> 6)
                                Case 1023 : If s.U32(0) = VendorImpinj AndAlso s.U32(4) = 23 Then text.AppendFormat(", search mode {0}", s.U16(8))
                            End Select
                        Next
                End Select
            Next
            Log(text.ToString())
        End Sub

        Private Shared Function Lookup(table As SortedDictionary(Of Integer, Integer), index As Integer) As String
            Return If(table.ContainsKey(index), table(index).ToString(), "invalid")
        End Function

        Private Sub LogSpec(spec As Param)
            Log("ROSpec {0} added, antennas {1}", spec.U32(0), String.Join(",", SpecAntennas(spec)))
            For Each ai In spec.Children(6).Where(Function(p) p.Type = 183)
                Dim skip = 2 + 2 * ai.U16(0)
                For Each ips In ai.Children(skip).Where(Function(p) p.Type = 186)
                    For Each ac In ips.Children(3).Where(Function(p) p.Type = 222)
                        LogAntennaConfiguration(ac, "ADD_ROSPEC")
                    Next
                Next
            Next
        End Sub

        Private Shared Function SpecAntennas(spec As Param) As List(Of Integer)
            Dim list As New List(Of Integer)
            For Each ai In spec.Children(6).Where(Function(p) p.Type = 183)
                For i = 0 To ai.U16(0) - 1
                    list.Add(ai.U16(2 + 2 * i))
                Next
            Next
            Return list
        End Function

        ''' <summary>The TagReportContentSelector bits and whether serialized TIDs were asked for.</summary>
        Private Shared Sub ReportContent(spec As Param, ByRef selector As Integer, ByRef withTid As Boolean)
            selector = 0 : withTid = False
            Dim report = spec.Child(6, 237)
            If report Is Nothing Then Return
            For Each c In report.Children(3)
                If c.Type = 238 Then selector = c.U16(0)
                If c.Type = 1023 AndAlso c.U32(0) = VendorImpinj AndAlso c.U32(4) = 50 Then
                    For Each e In c.Children(8)
                        If e.Type = 1023 AndAlso e.U32(4) = 51 AndAlso e.U16(8) = 1 Then withTid = True
                    Next
                End If
            Next
        End Sub

        Private Sub KeepaliveLoop()
            Try
                Dim last = DateTime.Now
                While mOpen
                    System.Threading.Thread.Sleep(100)
                    If mKeepalive_ms > 0 AndAlso (DateTime.Now - last).TotalMilliseconds >= mKeepalive_ms Then
                        last = DateTime.Now
                        Send(62, NextId(), Fields.Make())
                    End If
                End While
            Catch ex As Exception
                mOpen = False
            End Try
        End Sub

        Private Function NextId() As Long
            mNextId += 1
            Return mNextId
        End Function

        ''' <summary>While a ROSpec runs, reports every given tag on the spec's antennas every 250 ms.</summary>
        Private Sub InventoryLoop()
            Dim antennaTurn = 0
            Dim seen As New Dictionary(Of String, Integer)
            Try
                While mOpen
                    ' Reports every 250 ms while the spec runs and ignores the ROSpec's start and
                    ' stop triggers, the AISpec stop trigger and the ROReportSpec trigger, whereas
                    ' an LLRP reader runs and reports as those triggers specify.
                    System.Threading.Thread.Sleep(250)
                    Dim specId = mRunningSpec
                    If specId < 0 OrElse Not mSpecs.ContainsKey(specId) Then Continue While
                    Dim spec = mSpecs(specId)
                    Dim antennas = SpecAntennas(spec).Where(Function(a) a <> 0).ToList()
                    If antennas.Count = 0 Then antennas = New List(Of Integer) From {1, 2, 3, 4}
                    Dim selector As Integer, withTid As Boolean
                    ReportContent(spec, selector, withTid)
                    Dim tags = CurrentTags()
                    If tags.Count = 0 Then Continue While
                    Dim report = Fields.Make()
                    Dim now = UtcMicroseconds()
                    For Each tag In tags
                        Dim data = Fields.Make()
                        If tag.EPC.Length = 12 Then
                            data.Tv(13, Fields.Make().Raw(tag.EPC))
                        Else
                            data.Tlv(241, Fields.Make().U16(tag.EPC.Length * 8).Raw(tag.EPC))
                        End If
                        If (selector And &H8000) <> 0 Then data.Tv(9, Fields.Make().U32(specId))
                        If (selector And &H1000) <> 0 Then data.Tv(1, Fields.Make().U16(antennas(antennaTurn Mod antennas.Count)))
                        ' Peak RSSI is always -55 dBm, first-seen and last-seen timestamps are
                        ' both the send time, and the seen count is always 1, whereas an LLRP
                        ' reader reports the values it measures for each tag.
                        If (selector And &H400) <> 0 Then data.Tv(6, Fields.Make().U8(CByte(256 - 55)))
                        If (selector And &H200) <> 0 Then data.Tv(2, Fields.Make().U64(now))
                        If (selector And &H100) <> 0 Then data.Tv(4, Fields.Make().U64(now))
                        If (selector And &H80) <> 0 Then data.Tv(8, Fields.Make().U16(1))
                        If withTid AndAlso tag.TID IsNot Nothing Then
                            Dim tid = Fields.Make().U32(VendorImpinj).U32(55).U16(tag.TID.Length \ 2).Raw(tag.TID)
                            data.Tlv(1023, tid)
                        End If
                        report.Tlv(240, data)
                    Next
                    antennaTurn += 1
                    Send(61, NextId(), report)
                    Log("RO_ACCESS_REPORT sent: {0} tag(s)", tags.Count)
                End While
            Catch ex As Exception
                mOpen = False
            End Try
        End Sub

    End Class

