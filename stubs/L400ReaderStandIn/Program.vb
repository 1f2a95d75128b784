' Stands in for a DalmeLix L400 RFID reader reached over TCP (StxNG frames), as RenleTro's
' L400Comm and L400Control drive it. It answers each command frame with a well-formed reply
' carrying the data it was given: system information, Ethernet and RF configuration,
' passwords, the tags in its field and their ISO 15693 block memory. While reading runs it
' queues a tag event for each tag in the field, handed out by the poll command.
'
' Start: mono L400ReaderStandIn.exe [key=value ...] [file=settings.txt]
' Keys (also accepted one per line on standard input while it runs):
'   port=4000  hwref= hwver=1.0  fwref= fwver=1.0.0  name= description= location= email=  uptime=seconds
'   dhcp=0  ip=a.b.c.d  mask=  gateway=  dns=  mac=hex12
'   rf=TagType,emitmask,rcvmask,power_mW   radio.hwver=1.0.0  radio.fwver=1.0  channels=  iosets=
'   pwdcheck=0|1  password=Level:text  keys=keypad byte
'   tag=TagType:hexdata[:signal]  blocks=uidhex:hexdata  remove=uidhex  clear  quit
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports RenleTro.RFID.DalmeLix.L400

''' <summary>
''' Main applies the key=value settings from the arguments, derives the factory settings from them,
''' and then serves each TCP client on its own background thread while standard input keeps feeding
''' Apply. Every command and every later setting is handled under the one Sync lock, so all clients
''' and the console share one reader state. Readable and writable values live as byte arrays keyed
''' by command id and key bytes, and save, load and factory reset copy whole dictionaries. Tag reads
''' go to the back of the event queue, ISO 15693 block results to its front, and polls take them
''' from the front.
''' </summary>
Public Module Program

    Private Const SOF As Byte = &H1
    Private Const BLOCK_SIZE As Integer = 4
    Private Const MEMORY_BLOCKS As Integer = 64
    Private Const MAX_EVENTS_PER_POLL As Integer = 16
    Private Const MAX_PATTERNS As Integer = 15

    ''' <summary>A reply the reader gives as an error id instead of the command id.</summary>
    Private Class ReaderError
        Inherits Exception
        Public ReadOnly Id As ErrorId
        Public Sub New(Id As ErrorId)
            MyBase.New(Id.ToString())
            Me.Id = Id
        End Sub
    End Class

    ''' <summary>A tag in the reader's field.</summary>
    Private Class FieldTag
        Public Type As TagType
        Public Data As Byte()
        Public Signal As Byte = 80
        Public Memory As Byte() = New Byte(MEMORY_BLOCKS * BLOCK_SIZE - 1) {}
        Public ReadOnly Property Uid As String
            Get
                Return HexOf(Data, 0, Math.Min(8, Data.Length))
            End Get
        End Property
    End Class

    Private ReadOnly Sync As New Object
    Private ReadOnly StartTime As DateTime = DateTime.UtcNow

    'Given data
    Private Port As Integer = 4000
    Private Info As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Factory As New Dictionary(Of String, Byte())
    Private Passwords As New Dictionary(Of Byte, String)
    Private Tags As New List(Of FieldTag)
    Private PendingMemory As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
    Private Keys As Byte = 0
    Private Mac As Byte() = New Byte(5) {}

    'Reader state
    Private Settings As New Dictionary(Of String, Byte())
    Private Saved As Dictionary(Of String, Byte())
    Private Lcd As String() = {"", ""}
    Private Login As AccessLevel = AccessLevel.Anonymous
    Private RFOn As Boolean
    Private Reading As Boolean
    Private Patterns As New List(Of Byte())
    Private Events As New LinkedList(Of Byte())
    Private ReadCount As UInteger
    Private WriteCount As UInteger
    Private Connections As Integer
    Private TotalConnections As Integer
    Private LastConnection As UInteger
    Private BytesSent As UInteger
    Private BytesReceived As UInteger

    Public Function Main(args As String()) As Integer
        Info("hwver") = "1.0" : Info("fwver") = "1.0.0" : Info("radio.hwver") = "1.0.0" : Info("radio.fwver") = "1.0"
        Info("ip") = "127.0.0.1" : Info("mask") = "255.0.0.0" : Info("gateway") = "127.0.0.1" : Info("dns") = "127.0.0.1"
        Info("rf") = "ISO15693,1,1,1000"
        Try
            For Each a In args
                Apply(a)
            Next
            Factory = MakeFactorySettings()
        Catch ex As Exception
            Console.Error.WriteLine("L400 stand-in: bad setting: " & ex.Message)
            Return 2
        End Try
        Settings = New Dictionary(Of String, Byte())(Factory)
        Saved = New Dictionary(Of String, Byte())(Factory)

        Dim listener As New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        Console.WriteLine("L400 stand-in listening on 127.0.0.1:{0} with {1} tag(s)", Port, Tags.Count)
        Dim acceptThread As New System.Threading.Thread(Sub() AcceptLoop(listener)) With {.IsBackground = True}
        acceptThread.Start()

        'Standard input takes further settings (tags coming and going) until it ends or says quit
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing AndAlso line.Trim().ToLowerInvariant() <> "quit"
            Try
                SyncLock Sync
                    Apply(line)
                End SyncLock
            Catch ex As Exception
                Console.Error.WriteLine("L400 stand-in: bad setting: " & ex.Message)
            End Try
            line = Console.ReadLine()
        Loop
        If line Is Nothing Then System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite)
        listener.Stop()
        Return 0
    End Function

#Region "Settings"

    Private Sub Apply(setting As String)
        setting = setting.Trim()
        If setting = "" OrElse setting.StartsWith("#") Then Return
        Dim eq = setting.IndexOf("="c)
        Dim key = If(eq < 0, setting, setting.Substring(0, eq)).Trim().ToLowerInvariant()
        Dim value = If(eq < 0, "", setting.Substring(eq + 1).Trim())
        Select Case key
            Case "file"
                For Each l In File.ReadAllLines(value)
                    Apply(l)
                Next
            Case "port" : Port = Integer.Parse(value)
            Case "password"
                Dim parts = value.Split(New Char() {":"c}, 2)
                Passwords(CByte(ParseEnum(Of AccessLevel)(parts(0)))) = parts(1)
            Case "keys" : Keys = CByte(value)
            Case "mac" : Mac = BytesOf(value)
            Case "tag"
                Dim parts = value.Split(":"c)
                Dim t As New FieldTag With {.Type = ParseEnum(Of TagType)(parts(0)), .Data = BytesOf(parts(1))}
                If parts.Length > 2 Then t.Signal = CByte(parts(2))
                Tags.RemoveAll(Function(x) x.Uid = t.Uid)
                Dim mem As Byte() = Nothing
                If PendingMemory.TryGetValue(t.Uid, mem) Then Array.Copy(mem, t.Memory, Math.Min(mem.Length, t.Memory.Length))
                Tags.Add(t)
                If Reading AndAlso RFOn Then QueueTagRead(t)
            Case "blocks"
                Dim parts = value.Split(":"c)
                Dim mem = BytesOf(parts(1))
                PendingMemory(parts(0)) = mem
                For Each t In Tags.Where(Function(x) String.Equals(x.Uid, parts(0), StringComparison.OrdinalIgnoreCase))
                    Array.Clear(t.Memory, 0, t.Memory.Length)
                    Array.Copy(mem, t.Memory, Math.Min(mem.Length, t.Memory.Length))
                Next
            Case "remove" : Tags.RemoveAll(Function(x) String.Equals(x.Uid, value, StringComparison.OrdinalIgnoreCase))
            Case "clear" : Tags.Clear()
            Case Else : Info(key) = value
        End Select
    End Sub

    ''' <summary>The readable and writable settings as they stand at start and after a factory reset.</summary>
    Private Function MakeFactorySettings() As Dictionary(Of String, Byte())
        Dim f As New Dictionary(Of String, Byte())
        Dim eth As New List(Of Byte) From {If(Flag("dhcp"), CByte(1), CByte(0))}
        For Each k In {"ip", "mask", "gateway", "dns"}
            eth.AddRange(IPAddress.Parse(Info(k)).GetAddressBytes())
        Next
        f(SettingKey(CommandId.CMD_SYSMGT_ETHNET_NFO_GET, {})) = eth.ToArray()
        f(SettingKey(CommandId.CMD_SYSMGT_STX2_PORTS_GET, {})) = New Wire().U16(CUShort(Port)).U16(0).ToArray()

        Dim rf = Info("rf").Split(","c)
        f(SettingKey(CommandId.CMD_RF_CFG_GET, {0})) = New Wire().U8(CByte(ParseEnum(Of TagType)(rf(0)))).U32(UInteger.Parse(rf(1))).U32(UInteger.Parse(rf(2))).U32(0).U16(UShort.Parse(rf(3))).ToArray()
        f(SettingKey(CommandId.CMD_PWD_CHECK_CONFIG_GET, {})) = {If(Flag("pwdcheck"), CByte(1), CByte(0))}
        f(SettingKey(CommandId.CMD_LOCAL_UI_BACKLGHT_GET, {})) = {1}
        f(SettingKey(CommandId.CMD_SYSMGT_COM_BRATE_GET, {})) = {CByte(BaudRates.BAUD_115200)}
        Return f
    End Function

    Private Function Flag(key As String) As Boolean
        Dim v As String = Nothing
        Return Info.TryGetValue(key, v) AndAlso (v = "1" OrElse v.ToLowerInvariant() = "true")
    End Function

    Private Function Text(key As String) As String
        Dim v As String = Nothing
        If Info.TryGetValue(key, v) Then Return v
        Return ""
    End Function

    Private Function ParseEnum(Of T As Structure)(value As String) As T
        Return CType([Enum].Parse(GetType(T), value.Trim(), True), T)
    End Function

    ''' <summary>"1.2.3" as version bytes, padded or cut to Length.</summary>
    Private Function VersionOf(value As String, length As Integer) As Byte()
        Dim parts = value.Split("."c)
        Dim b(length - 1) As Byte
        For i = 0 To Math.Min(length, parts.Length) - 1
            b(i) = CByte(parts(i))
        Next
        Return b
    End Function

#End Region

#Region "Link"

    Private Sub AcceptLoop(listener As TcpListener)
        Do
            Dim client As TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch ex As Exception
                Return
            End Try
            Dim t As New System.Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    ''' <summary>Answers the frames of one client until it closes the link.</summary>
    Private Sub Serve(client As TcpClient)
        SyncLock Sync
            Connections += 1 : TotalConnections += 1
            LastConnection = CUInt((DateTime.UtcNow - New DateTime(1980, 1, 1)).TotalSeconds)
        End SyncLock
        Try
            Using client
                Dim stream = client.GetStream()
                Dim pending As New List(Of Byte)
                Dim chunk(8191) As Byte
                Do
                    Dim n = stream.Read(chunk, 0, chunk.Length)
                    If n <= 0 Then Exit Do
                    pending.AddRange(chunk.Take(n))
                    Dim frame As Byte() = Nothing
                    Do While TakeFrame(pending, frame)
                        Dim reply = Answer(frame)
                        stream.Write(reply, 0, reply.Length)
                        SyncLock Sync
                            BytesReceived += CUInt(frame.Length) : BytesSent += CUInt(reply.Length)
                        End SyncLock
                    Loop
                Loop
            End Using
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Finally
            SyncLock Sync
                Connections -= 1
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Cuts the next whole frame (SOF, address, id, length, data, checksum) off the front of
    ''' Pending. Bytes before a SOF and frames with a wrong checksum are dropped.
    ''' </summary>
    Private Function TakeFrame(pending As List(Of Byte), ByRef frame As Byte()) As Boolean
        Do
            Dim start = pending.IndexOf(SOF)
            If start < 0 Then pending.Clear() : Return False
            If start > 0 Then pending.RemoveRange(0, start)
            If pending.Count < 7 Then Return False
            Dim length = 7 + (CInt(pending(4)) << 8 Or pending(5))
            If pending.Count < length Then Return False
            frame = pending.Take(length).ToArray()
            pending.RemoveRange(0, length)
            If Checksum(frame, length - 1) = frame(length - 1) Then Return True
            Console.Error.WriteLine("L400 stand-in: frame with a wrong checksum dropped")
        Loop
    End Function

    Private Function Checksum(bytes As Byte(), count As Integer) As Byte
        Dim sum As Integer = 0
        For i = 0 To count - 1
            sum += bytes(i)
        Next
        Return CByte(sum And &HFF)
    End Function

    ''' <summary>The reply frame to one command frame: same address, the command id and its data, or an error id.</summary>
    Private Function Answer(frame As Byte()) As Byte()
        Dim id = CUShort(CInt(frame(2)) << 8 Or frame(3))
        Dim payload = frame.Skip(6).Take(frame.Length - 7).ToArray()
        Dim replyId As UShort = id
        Dim data As Byte()
        Try
            SyncLock Sync
                data = Handle(CType(id, CommandId), payload)
            End SyncLock
        Catch ex As ReaderError
            replyId = CUShort(ex.Id)
            data = {}
        Catch ex As IndexOutOfRangeException
            replyId = CUShort(ErrorId.WrongNumberOfParameters)
            data = {}
        End Try
        Dim w As New Wire
        w.U8(SOF).U8(frame(1)).U16(replyId).U16(CUShort(data.Length)).Bytes(data)
        Dim bytes = w.ToArray()
        Return w.U8(Checksum(bytes, bytes.Length)).ToArray()
    End Function

#End Region

#Region "Commands"

    Private Function Handle(cmd As CommandId, p As Byte()) As Byte()
        Select Case cmd
            Case CommandId.CMD_SYSMGT_SYSINFO_GET
                If p.Length = 0 Then
                    Dim uptime = If(Text("uptime") = "", 0UI, UInteger.Parse(Text("uptime"))) + CUInt((DateTime.UtcNow - StartTime).TotalSeconds)
                    Return New Wire().Str(Text("hwref")).Bytes(VersionOf(Text("hwver"), 2)).Str(Text("fwref")).Bytes(VersionOf(Text("fwver"), 3)) _
                        .Str(Text("name")).Str(Text("description")).Str(Text("location")).Str(Text("email")).U32(uptime).ToArray()
                End If
                Dim texts = Encoding.ASCII.GetString(p).Split(ChrW(0))
                If texts.Length < 4 Then Throw New ReaderError(ErrorId.WrongNumberOfParameters)
                Info("description") = texts(0) : Info("location") = texts(1) : Info("email") = texts(2)
                Return {}
            Case CommandId.CMD_SYSMGT_COM_BRATE_GET : Return Setting(cmd, p, 0, 1)
            Case CommandId.CMD_SYSMGT_COM_STATUS_GET
                Return New Wire().Bytes(Setting(CommandId.CMD_SYSMGT_COM_BRATE_GET, {}, 0, 1)).U32(0).U16(0).U16(0).U32(0).U32(0).ToArray()
            Case CommandId.CMD_SYSMGT_USB_STATUS_GET : Return {0}
            Case CommandId.CMD_SYSMGT_ETHNET_NFO_GET : Return Setting(cmd, p, 0, 17)
            Case CommandId.CMD_SYSMGT_ETHNET_STATUS_GET
                Dim eth = Setting(CommandId.CMD_SYSMGT_ETHNET_NFO_GET, {}, 0, 17)
                Return New Wire().Bytes(Mac).U8(1).Bytes(eth.Skip(1).ToArray()).U32(LastConnection) _
                    .U16(CUShort(Connections)).U16(CUShort(TotalConnections)).U32(BytesSent).U32(BytesReceived).ToArray()
            Case CommandId.CMD_SYSMGT_HEARTBEAT_GET : Return Setting(cmd, p, 0, 1)
            Case CommandId.CMD_SYSMGT_STX2_PORTS_GET : Return Setting(cmd, p, 0, 4)
            Case CommandId.CMD_SYSMGT_STX2_PORTS_STATUS_GET : Return New Wire().U16(CUShort(Port)).U16(0).ToArray()

            Case CommandId.CMD_LOCAL_UI_BACKLGHT_GET : Return Setting(cmd, p, 0, 1)
            Case CommandId.CMD_LOCAL_UI_LCD_GET : Return Setting(cmd, p, 0, 1)
            Case CommandId.CMD_LOCAL_UI_LCD_DISPLAY
                If p.Length < 2 OrElse p(p.Length - 1) <> 0 Then Throw New ReaderError(ErrorId.WrongNumberOfParameters)
                If p(0) > 1 Then Throw New ReaderError(ErrorId.CommandParameterOutOfRange)
                Lcd(p(0)) = Encoding.ASCII.GetString(p, 1, p.Length - 2)
                Console.WriteLine("LCD line {0}: {1}", p(0), Lcd(p(0)))
                Return {}
            Case CommandId.CMD_LOCAL_UI_KEYPAD_READ : Return {Keys}

            ' A clock value written here is stored like any other setting and read back unchanged
            ' from then on, so unlike a real-time clock it does not advance once set; until then
            ' the host's local time is reported.
            Case CommandId.CMD_RTC_CONFIG_GET
                Dim now = DateTime.Now
                Return Setting(cmd, p, 0, 6, New Byte() {CByte(Math.Max(0, now.Year - 2000)), CByte(now.Month), CByte(now.Day), CByte(now.Hour), CByte(now.Minute), CByte(now.Second)})

            Case CommandId.CMD_PWD_CHECK_CONFIG_GET : Return Setting(cmd, p, 0, 1)
            Case CommandId.CMD_PWD_CHECK_STATUS_GET : Return Setting(CommandId.CMD_PWD_CHECK_CONFIG_GET, {}, 0, 1)
            Case CommandId.CMD_PWD_SET
                If p.Length < 2 OrElse p(p.Length - 1) <> 0 Then Throw New ReaderError(ErrorId.WrongNumberOfParameters)
                Passwords(p(0)) = Encoding.ASCII.GetString(p, 1, p.Length - 2)
                Return {}
            Case CommandId.CMD_PWD_LOGIN
                If p.Length < 1 OrElse p(p.Length - 1) <> 0 Then Throw New ReaderError(ErrorId.WrongNumberOfParameters)
                Dim given = Encoding.ASCII.GetString(p, 0, p.Length - 1)
                For Each pwd In Passwords
                    If pwd.Value = given Then
                        Login = CType(pwd.Key, AccessLevel)
                        Console.WriteLine("Login: {0}", Login)
                        Return {pwd.Key}
                    End If
                Next
                Console.WriteLine("Login refused")
                Throw New ReaderError(ErrorId.WrongPassword)
            Case CommandId.CMD_PWD_LOGOUT
                Login = AccessLevel.Anonymous
                Return {}

            Case CommandId.CMD_DIAG_SPEED_BENCH
                If p.Length = 2 Then Return Enumerable.Range(0, CInt(p(0)) << 8 Or p(1)).Select(Function(i) CByte(i And &HFF)).ToArray()
                Return p
            Case CommandId.CMD_DIAG_REBOOT
                RFOn = False : Reading = False : Login = AccessLevel.Anonymous : Events.Clear()
                Return {}

            Case CommandId.CMD_RADIO_GET_COUNT : Return {1}
            Case CommandId.CMD_RADIO_INFO
                Radio(p, 1)
                Return New Wire().Str(Text("hwref")).Bytes(VersionOf(Text("radio.hwver"), 3)).Str(Text("fwref")).Bytes(VersionOf(Text("radio.fwver"), 2)) _
                    .U8(CByte(If(Text("channels") = "", "16", Text("channels")))).U8(CByte(If(Text("iosets") = "", "0", Text("iosets")))).ToArray()
            Case CommandId.CMD_RADIO_CFG_SAVE
                Radio(p, 1)
                Saved = New Dictionary(Of String, Byte())(Settings)
                Return {}
            Case CommandId.CMD_RADIO_CFG_LOAD
                Radio(p, 1)
                Settings = New Dictionary(Of String, Byte())(Saved)
                Return {}
            Case CommandId.CMD_RADIO_CFG_FACTORY
                Radio(p, 1)
                Settings = New Dictionary(Of String, Byte())(Factory)
                Return {}
            Case CommandId.CMD_RADIO_CHAN_STATUS_GET
                Radio(p, 2)
                Return New Wire().U16(&H10).U32(ReadCount).U32(WriteCount).ToArray()

            Case CommandId.CMD_RF_CFG_GET
                Radio(p, 1, 16)
                Return Setting(cmd, p, 1, 15)
            Case CommandId.CMD_RF_TURN_ON : Radio(p, 1) : RFOn = True : Return {}
            Case CommandId.CMD_RF_TURN_OFF : Radio(p, 1) : RFOn = False : Return {}
            Case CommandId.CMD_RF_IS_ON : Radio(p, 1) : Return {If(RFOn, CByte(1), CByte(0))}
            Case CommandId.CMD_RF_UHF_PATTERN_CLEAR : Radio(p, 1) : Patterns.Clear() : Return {}
            Case CommandId.CMD_RF_UHF_PATTERN_COUNT_GET : Radio(p, 1) : Return {CByte(Patterns.Count)}
            Case CommandId.CMD_RF_UHF_PATTERN_GET
                Radio(p, 2)
                If p(1) < 1 OrElse p(1) > Patterns.Count Then Throw New ReaderError(ErrorId.CommandParameterOutOfRange)
                Return Patterns(p(1) - 1)
            Case CommandId.CMD_RF_UHF_PATTERN_SET
                Radio(p, 20)
                If Patterns.Count >= MAX_PATTERNS Then Throw New ReaderError(ErrorId.MultiplexerIsFull)
                Patterns.Add(p.Skip(1).ToArray())
                Return {}

            Case CommandId.CMD_TAG_TYPE_GET : Radio(p, 3, 5) : Return Setting(cmd, p, 3, 2)
            Case CommandId.CMD_TAG_EVENT_SUPPORTED_MASK_GET : Radio(p, 1) : Return New Wire().U32(CUInt(TagEventMask.TagNew)).U8(0).ToArray()
            Case CommandId.CMD_TAG_EVENT_MASK_GET : Radio(p, 1, 5) : Return Setting(cmd, p, 1, 4)
            Case CommandId.CMD_TAG_CAP_READ : Radio(p, 1) : Return New Wire().U16(CUShort(ReadModeMask.Multiplexer)).ToArray()
            Case CommandId.CMD_TAG_READ_MODE_GET : Radio(p, 1, 3) : Return Setting(cmd, p, 1, 2)
            Case CommandId.CMD_TAG_READ_MODE_PARAM_GET : Radio(p, 4, 6) : Return Setting(cmd, p, 4, 2)
            Case CommandId.CMD_TAG_READ_START
                Radio(p, 1)
                If Not RFOn Then Throw New ReaderError(ErrorId.RFFieldIsOFF)
                If Not Reading Then
                    Reading = True
                    For Each t In Tags
                        QueueTagRead(t)
                    Next
                End If
                Return {}
            Case CommandId.CMD_TAG_READ_STOP : Radio(p, 1) : Reading = False : Return {}
            Case CommandId.CMD_TAG_ISREADING : Radio(p, 1) : Return {If(Reading, CByte(1), CByte(0))}
            Case CommandId.CMD_READER_POLL
                Radio(p, 1)
                Dim taken As New List(Of Byte())
                Do While Events.Count > 0 AndAlso taken.Count < MAX_EVENTS_PER_POLL
                    taken.Add(Events.First.Value)
                    Events.RemoveFirst()
                Loop
                Dim w As New Wire
                w.U8(If(Events.Count = 0, CByte(1), CByte(0))).U16(CUShort(taken.Count))
                For Each e In taken
                    w.Bytes(e)
                Next
                Return w.ToArray()

            Case CommandId.CMD_ISO15693_RAW_COMMAND
                'Acknowledged only: the stand-in does not run raw ISO 15693 commands on its tags
                If p.Length < 5 Then Throw New ReaderError(ErrorId.WrongNumberOfParameters)
                Radio(p, p.Length)
                Return {}
            Case CommandId.CMD_ISO15693_WRITE
                Dim at = 3
                Dim tag = Addressed(p, 2, at)
                Dim block = p(1)
                Dim data = p.Skip(at).ToArray()
                If data.Length <> BLOCK_SIZE Then Throw New ReaderError(ErrorId.WrongNumberOfParameters)
                TagOperation(tag, block, 1, data)
                Return {}
            Case CommandId.CMD_ISO15693_WRITE_MULTI, CommandId.CMD_ISO15693_READ_MULTI
                Dim at = 4
                Dim tag = Addressed(p, 3, at)
                Dim first = p(1), count = p(2)
                Dim data As Byte() = Nothing
                If cmd = CommandId.CMD_ISO15693_WRITE_MULTI Then
                    data = p.Skip(at).ToArray()
                    If data.Length <> count * BLOCK_SIZE Then Throw New ReaderError(ErrorId.WrongNumberOfParameters)
                ElseIf p.Length <> at + 1 Then
                    Throw New ReaderError(ErrorId.WrongNumberOfParameters)
                End If
                TagOperation(tag, first, count, data)
                Return {}
        End Select
        Throw New ReaderError(ErrorId.UnknownCommand)
    End Function

    Private Function SettingKey(cmd As CommandId, key As Byte()) As String
        Return CUShort(cmd).ToString("X4") & ":" & HexOf(key, 0, key.Length)
    End Function

    ''' <summary>
    ''' A setting read with its key (KeyLength bytes) and written with the key and the value
    ''' (ValueLength bytes). A setting never written reads as Default (zeros if none).
    ''' </summary>
    Private Function Setting(cmd As CommandId, p As Byte(), keyLength As Integer, valueLength As Integer, Optional [default] As Byte() = Nothing) As Byte()
        If p.Length = keyLength Then
            Dim v As Byte() = Nothing
            If Settings.TryGetValue(SettingKey(cmd, p), v) Then Return v
            Return If([default], New Byte(valueLength - 1) {})
        ElseIf p.Length = keyLength + valueLength Then
            Settings(SettingKey(cmd, p.Take(keyLength).ToArray())) = p.Skip(keyLength).ToArray()
            Return {}
        End If
        Throw New ReaderError(ErrorId.WrongNumberOfParameters)
    End Function

    ''' <summary>Checks the payload length (one of Lengths, or at least the first) and that it names radio 0.</summary>
    Private Sub Radio(p As Byte(), ParamArray lengths As Integer())
        If p.Length < lengths(0) OrElse (lengths.Length > 1 AndAlso Not lengths.Contains(p.Length)) OrElse (lengths.Length = 1 AndAlso p.Length <> lengths(0)) Then
            Throw New ReaderError(ErrorId.WrongNumberOfParameters)
        End If
        If p(0) <> 0 Then Throw New ReaderError(ErrorId.UnknownRadioSubsystem)
    End Sub

    ''' <summary>
    ''' The tag an ISO 15693 command is for: the one with the UID that follows the address-mode
    ''' byte, or without addressing the first ISO 15693 tag in the field (Nothing when none).
    ''' At is moved past the UID.
    ''' </summary>
    Private Function Addressed(p As Byte(), modeAt As Integer, ByRef at As Integer) As FieldTag
        If p.Length < at OrElse p(0) <> 0 Then Throw New ReaderError(If(p.Length < at, ErrorId.WrongNumberOfParameters, ErrorId.UnknownRadioSubsystem))
        If Not RFOn Then Throw New ReaderError(ErrorId.RFFieldIsOFF)
        If p(modeAt) = CByte(AddressMode.AddressedCommand) Then
            If p.Length < at + 8 Then Throw New ReaderError(ErrorId.WrongNumberOfParameters)
            Dim uid = HexOf(p, at, 8)
            at += 8
            Return Tags.FirstOrDefault(Function(t) t.Uid = uid)
        End If
        Return Tags.FirstOrDefault(Function(t) t.Type = TagType.ISO15693)
    End Function

    ''' <summary>
    ''' Writes Data into (or, when Data is Nothing, reads) Count blocks of the tag from block
    ''' First, and puts the outcome in front of the event queue as the tag's answer: ISO 15693
    ''' code 0 and the block data read (or the UID), code &amp;H10 for blocks the tag does not
    ''' have, or a "no tag response" status when no such tag is in the field.
    ''' </summary>
    Private Sub TagOperation(tag As FieldTag, first As Integer, count As Integer, data As Byte())
        Dim info As UShort = 0
        Dim body As Byte() = {}
        If tag Is Nothing Then
            info = &H100
        ElseIf count < 1 OrElse (first + count) * BLOCK_SIZE > tag.Memory.Length Then
            info = &H10
        ElseIf data IsNot Nothing Then
            Array.Copy(data, 0, tag.Memory, first * BLOCK_SIZE, data.Length)
            WriteCount += 1UI
            body = tag.Data.Take(8).ToArray()
        Else
            body = tag.Memory.Skip(first * BLOCK_SIZE).Take(count * BLOCK_SIZE).ToArray()
            ReadCount += 1UI
        End If
        Events.AddFirst(TagEventBytes(TagEventType.TagRead, If(tag Is Nothing, TagType.ISO15693, tag.Type), If(tag Is Nothing, CByte(0), tag.Signal), info, body))
    End Sub

    Private Sub QueueTagRead(tag As FieldTag)
        ReadCount += 1UI
        Events.AddLast(TagEventBytes(TagEventType.TagRead, tag.Type, tag.Signal, 0, tag.Data))
    End Sub

    ''' <summary>
    ''' One event as the poll reply carries it: size, radio, type, 48-bit time stamp (ms since
    ''' 1980), then channel, tag type, a reserved byte, signal, tag info, data length and data.
    ''' </summary>
    Private Function TagEventBytes(type As TagEventType, tagType As TagType, signal As Byte, info As UShort, data As Byte()) As Byte()
        Dim ms = CULng((DateTime.UtcNow - New DateTime(1980, 1, 1)).TotalMilliseconds)
        Dim body = New Wire().U8(0).U8(type).U16(CUShort(ms >> 32)).U32(CUInt(ms And &HFFFFFFFFUL)) _
            .U8(0).U8(tagType).U8(0).U8(signal).U16(info).U16(CUShort(data.Length)).Bytes(data).ToArray()
        Return New Wire().U16(CUShort(body.Length + 2)).Bytes(body).ToArray()
    End Function

#End Region

#Region "Bytes"

    Private Function HexOf(b As Byte(), index As Integer, count As Integer) As String
        Return String.Concat(b.Skip(index).Take(count).Select(Function(x) x.ToString("X2")))
    End Function

    Private Function BytesOf(hex As String) As Byte()
        hex = hex.Replace(" ", "").Replace("-", "")
        Return Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
    End Function

    ''' <summary>Builds reply data; numbers go out big-endian, texts null-terminated ASCII.</summary>
    Private Class Wire
        Private ReadOnly mBytes As New List(Of Byte)
        Public Function U8(v As Byte) As Wire
            mBytes.Add(v) : Return Me
        End Function
        Public Function U16(v As UShort) As Wire
            mBytes.Add(CByte(v >> 8)) : mBytes.Add(CByte(v And &HFF)) : Return Me
        End Function
        Public Function U32(v As UInteger) As Wire
            Return U16(CUShort(v >> 16)).U16(CUShort(v And &HFFFFUI))
        End Function
        Public Function Bytes(v As Byte()) As Wire
            mBytes.AddRange(v) : Return Me
        End Function
        Public Function Str(v As String) As Wire
            Return Bytes(Encoding.ASCII.GetBytes(v & ChrW(0)))
        End Function
        Public Function ToArray() As Byte()
            Return mBytes.ToArray()
        End Function
    End Class

#End Region

End Module
