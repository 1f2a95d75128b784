' Stands in for a DalmeLix S002, S004 or Px RFID reader on a serial line (RenleTro's S002Comm,
' S004Comm, PxComm, S002Control and PxControl talk to it). It answers each StxE2 request frame with a
' well-formed reply frame carrying the identity, tags and block data given on its command line.
'
'   mono DalmeLixReaderStandIn.exe <S002|S004|Px> <serial device> [options]
'     --id TEXT          reader identification (7 ASCII characters, e.g. LF12039)
'     --version A.B      firmware / hardware version bytes (default 1.0)
'     --model N          S002 reader model byte (ReadReaderId1 byte 3, default 3)
'     --tags UID,UID     ISO 15693 tag UIDs as 16 hex digits (also the C270 chip ids of a Px inventory)
'     --blocks HEX       block memory each tag starts with; --block-size N (default 4)
'     --io HEX           IO state the reader reports (S002: 4 bytes, Px: 1 byte); IO writes change it
'     --tag-type N       chip type byte chip detection reports while a tag is in the field (default: the
'                        model's ISO 15693 type, S002 7, S004 2; Px 4, C270)
' Lines on standard input: "error XX" answers the next request with reader error id XX (hex);
' "tags UID,UID" replaces the tags in the field.
'
' On Linux the serial device is one end of a socat pty pair, e.g.
'   socat pty,raw,echo=0,ignoreeof,link=/tmp/dalmelix-reader pty,raw,echo=0,ignoreeof,link=/tmp/dalmelix-host
' with the stand-in on /tmp/dalmelix-reader and the program on /tmp/dalmelix-host; both processes run with
' LD_PRELOAD=stubs/DalmeLixReaderStandIn/bin/ptyshim.so so that Mono's SerialPort opens a pty.
Imports System.IO.Ports
Imports System.Text

Public Module Program

    Private Class Tag
        Public UID As ULong
        Public Memory As Byte()
        Public DSFID As Byte
        Public AFI As Byte
    End Class

    ' Request ids each reader answers (its serial protocol).
    Private ReadOnly S002Ids As New Dictionary(Of String, Byte) From {
        {"Reset", 1}, {"Id1", 2}, {"Id2", 3}, {"RFOn", 4}, {"RFOff", 5}, {"TagType", 6}, {"IO", 8}, {"TagID", 9}, {"TagC", &HA}, {"ISO", &HB}, {"Timings", &HC}}
    Private ReadOnly S004Ids As New Dictionary(Of String, Byte) From {
        {"Reset", 1}, {"Id", 2}, {"RFOn", 3}, {"RFOff", 4}, {"TagType", 5}, {"ISO", 6}}
    Private ReadOnly PxIds As New Dictionary(Of String, Byte) From {
        {"Reset", 1}, {"Id", 2}, {"RFOn", 3}, {"RFOff", 4}, {"Power", 5}, {"TagType", 7}, {"IO", 8}, {"C270", 9}, {"ISO", &HA}}

    Private Const UNKNOWN_COMMAND As Byte = &HF0
    Private Const INCORRECT_NUMBER_OF_DATA As Byte = &HF3
    Private Const S002_NO_TAG_DETECTED As Byte = &H82
    Private Const S002_INCORRECT_LOCATION_C270 As Byte = &H8F
    Private Const ISO_ADDRESS_FLAG As Byte = &H20
    Private Const ISO_INVENTORY_FLAG As Byte = &H4

    Private mModel As String
    Private mIds As Dictionary(Of String, Byte)
    Private mIdText As String = "LF00000"
    Private mVersion As Byte() = {1, 0}
    Private mReaderModel As Byte = 3
    Private mBlockSize As Integer = 4
    Private mBlocks As Byte() = New Byte(31) {}
    Private mIO As Byte() = {0, 0, 0, 0}
    Private mTagType As Byte
    Private mTags As New List(Of Tag)
    Private mPendingError As Integer = -1
    Private ReadOnly mLock As New Object

    Public Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: DalmeLixReaderStandIn <S002|S004|Px> <serial device> [--id TEXT] [--version A.B] [--model N] [--tags UID,...] [--blocks HEX] [--block-size N] [--io HEX] [--tag-type N]")
            Return 2
        End If
        mModel = args(0).ToUpperInvariant()
        Select Case mModel
            Case "S002" : mIds = S002Ids : mTagType = 7
            Case "S004" : mIds = S004Ids : mTagType = 2
            Case "PX" : mIds = PxIds : mTagType = 4
            Case Else
                Console.Error.WriteLine("unknown reader model " & args(0))
                Return 2
        End Select
        Dim tagText As String = ""
        For i As Integer = 2 To args.Length - 2 Step 2
            Dim value As String = args(i + 1)
            Select Case args(i)
                Case "--id" : mIdText = value
                Case "--version" : mVersion = value.Split("."c).Select(Function(p) Byte.Parse(p)).ToArray()
                Case "--model" : mReaderModel = Byte.Parse(value)
                Case "--tags" : tagText = value
                Case "--blocks" : mBlocks = FromHex(value)
                Case "--block-size" : mBlockSize = Integer.Parse(value)
                Case "--io" : mIO = FromHex(value)
                Case "--tag-type" : mTagType = Byte.Parse(value)
            End Select
        Next
        SetTags(tagText)

        Dim port As New SerialPort(args(1), 38400, Parity.None, 8, StopBits.One)
        port.Open()
        Console.Error.WriteLine("DalmeLix {0} reader stand-in on {1}, {2} tag(s)", args(0), args(1), mTags.Count)
        Dim input As New System.Threading.Thread(AddressOf ReadConsole) With {.IsBackground = True}
        input.Start()
        Serve(port)
        Return 0
    End Function

    Private Sub SetTags(text As String)
        Dim tags As New List(Of Tag)
        For Each uid As String In text.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            tags.Add(New Tag With {.UID = Convert.ToUInt64(uid.Trim(), 16), .Memory = CType(mBlocks.Clone(), Byte())})
        Next
        SyncLock mLock
            mTags = tags
        End SyncLock
    End Sub

    Private Sub ReadConsole()
        Do
            Dim line As String = Console.In.ReadLine()
            If line Is Nothing Then Return
            Dim parts As String() = line.Trim().Split(New Char() {" "c}, 2)
            Select Case parts(0).ToLowerInvariant()
                Case "error" : SyncLock mLock : mPendingError = Convert.ToByte(parts(1), 16) : End SyncLock
                Case "tags" : SetTags(If(parts.Length > 1, parts(1), ""))
            End Select
        Loop
    End Sub

    ''' <summary>Reads request frames from the port and writes one reply for each.</summary>
    Private Sub Serve(port As SerialPort)
        Dim buffer As New List(Of Byte)
        Dim chunk(255) As Byte
        Do
            Dim n As Integer
            Try
                n = port.Read(chunk, 0, chunk.Length)
            Catch ex As TimeoutException
                Continue Do
            End Try
            For i As Integer = 0 To n - 1
                buffer.Add(chunk(i))
            Next
            Do
                Dim request As Frame = Frame.TakeFrom(buffer)
                If request Is Nothing Then Exit Do
                Dim bytes As Byte()
                Try
                    bytes = Answer(request).GetBytes()
                Catch ex As Exception
                    ' A request too short or malformed for its command gets the reader's data-count error.
                    Console.Error.WriteLine("bad request {0:X2}: {1}", request.Id, ex.Message)
                    bytes = New Frame With {.Header = request.Header, .Address = request.Address, .Id = INCORRECT_NUMBER_OF_DATA}.GetBytes()
                End Try
                port.Write(bytes, 0, bytes.Length)
            Loop
        Loop
    End Sub

    Private Function Answer(request As Frame) As Frame
        Dim reply As New Frame With {.Header = request.Header, .Address = request.Address, .Id = request.Id}
        SyncLock mLock
            If mPendingError >= 0 Then
                reply.Id = CByte(mPendingError)
                mPendingError = -1
                Return reply
            End If
        End SyncLock
        Dim data As Byte() = request.Data
        Dim name As String = mIds.FirstOrDefault(Function(p) p.Value = request.Id).Key
        Select Case name
            Case "Reset", "RFOn", "RFOff"
            Case "Id1"
                reply.Blocks.Add({mVersion(0), mVersion(1), 0, mReaderModel})
            Case "Id", "Id2"
                reply.Blocks.Add(mVersion.Concat(Encoding.ASCII.GetBytes(mIdText)).ToArray())
            Case "TagType"
                ' The type of the tag in the field (0: none); S004 asked for more (mode 1 or 2) adds its
                ' id and then its block memory.
                Dim tag As Tag = Tags().FirstOrDefault()
                Dim detected As New List(Of Byte) From {If(tag Is Nothing, CByte(0), mTagType)}
                If mModel = "S004" AndAlso tag IsNot Nothing AndAlso data(0) > 0 Then detected.AddRange(BitConverter.GetBytes(tag.UID))
                If mModel = "S004" AndAlso tag IsNot Nothing AndAlso data(0) > 1 Then detected.AddRange(tag.Memory)
                reply.Blocks.Add(detected.ToArray())
            Case "IO"
                If data.Length > 0 Then WriteIO(data)
                If Not (mModel = "PX" AndAlso data.Length > 0) Then reply.Blocks.Add(If(mModel = "PX", New Byte() {mIO(0)}, mIO))
            Case "TagID"
                ' C210 id read: the id of the tag in the field, least significant byte first.
                Dim tag As Tag = Tags().FirstOrDefault()
                If tag Is Nothing Then reply.Id = S002_NO_TAG_DETECTED Else reply.Blocks.Add(BitConverter.GetBytes(tag.UID))
            Case "TagC"
                AnswerC270(data, reply)
            Case "Timings"
                reply.Blocks.Add({0, 0})
            Case "Power"
                reply.Blocks.Add({0})
            Case "C270"
                reply.IsVariableLength = True
                For Each t As Tag In Tags()
                    reply.Blocks.Add(BitConverter.GetBytes(t.UID))
                Next
            Case "ISO"
                AnswerISO(data, reply)
            Case Else
                reply.Id = UNKNOWN_COMMAND
        End Select
        Return reply
    End Function

    ''' <summary>
    ''' Keeps an IO write. Px sends its output byte; S002 sends the signal detection flag (2) and the
    ''' VIO1-4 (bits 0-3) / DIO1-4 (bits 4-7) mask, which read back in IO bytes 0 and 1.
    ''' </summary>
    Private Sub WriteIO(data As Byte())
        SyncLock mLock
            If mModel = "PX" Then
                mIO(0) = data(0)
            Else
                mIO(0) = CByte(If((data(0) And 2) <> 0, &H80, 0) Or (data(1) And &HF))
                mIO(1) = CByte(data(1) >> 4)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' C270 block read: first block, block count, then a time slot (Int32, big-endian: the tag of that
    ''' slot) or family code and application (the first tag). A tag's blocks are its UID (blocks 0 and 1,
    ''' least significant byte first) and then its block memory; each 4-byte block goes out byte-reversed.
    ''' </summary>
    Private Sub AnswerC270(data As Byte(), reply As Frame)
        Dim first As Integer = data(0)
        Dim count As Integer = data(1)
        Dim tag As Tag
        If data.Length >= 6 Then
            tag = Tags().ElementAtOrDefault((CInt(data(2)) << 24) Or (CInt(data(3)) << 16) Or (CInt(data(4)) << 8) Or data(5))
        Else
            tag = Tags().FirstOrDefault()
        End If
        If tag Is Nothing Then reply.Id = S002_NO_TAG_DETECTED : Return
        Dim memory As Byte() = BitConverter.GetBytes(tag.UID).Concat(tag.Memory).ToArray()
        If (first + count) * 4 > memory.Length Then reply.Id = S002_INCORRECT_LOCATION_C270 : Return
        Dim blocks As New List(Of Byte)
        For b As Integer = first To first + count - 1
            blocks.AddRange(memory.Skip(b * 4).Take(4).Reverse())
        Next
        reply.Blocks.Add(blocks.ToArray())
    End Sub

    Private Function Tags() As List(Of Tag)
        SyncLock mLock
            Return mTags
        End SyncLock
    End Function

    ''' <summary>
    ''' An ISO 15693 request carried as request type, ISO flags, ISO command and its data. S002 and S004
    ''' put a status byte (0 = a tag answered, 4 = no tag answered) ahead of the tag's ISO reply; Px
    ''' returns the ISO reply alone.
    ''' </summary>
    Private Sub AnswerISO(data As Byte(), reply As Frame)
        Dim flags As Byte = data(1)
        Dim command As Byte = data(2)
        Dim args As Byte() = data.Skip(3).ToArray()
        Dim withStatus As Boolean = mModel <> "PX"
        If command = &H1 Then
            ' Inventory: one block per tag: status, flags, DSFID, UID (least significant byte first).
            reply.IsVariableLength = True
            For Each t As Tag In Tags()
                reply.Blocks.Add((New Byte() {0, 0, t.DSFID}).Concat(BitConverter.GetBytes(t.UID)).ToArray())
            Next
            Return
        End If
        Dim tag As Tag = Nothing
        If (flags And ISO_INVENTORY_FLAG) = 0 AndAlso (flags And ISO_ADDRESS_FLAG) <> 0 Then
            Dim uid As ULong = BitConverter.ToUInt64(args, 0)
            args = args.Skip(8).ToArray()
            tag = Tags().FirstOrDefault(Function(x) x.UID = uid)
        Else
            tag = Tags().FirstOrDefault()
        End If
        If tag Is Nothing Then
            reply.Blocks.Add(If(withStatus, New Byte() {4}, New Byte() {1, &HF}))
            Return
        End If
        Dim iso As Byte() = TagAnswer(tag, command, args)
        reply.Blocks.Add(If(withStatus, (New Byte() {0}).Concat(iso).ToArray(), iso))
    End Sub

    ''' <summary>The tag's own ISO 15693 reply: flags byte 0 and data, or flags 1 and an ISO error code.</summary>
    Private Function TagAnswer(tag As Tag, command As Byte, args As Byte()) As Byte()
        Dim bs As Integer = mBlockSize
        Dim blockCount As Integer = tag.Memory.Length \ bs
        Select Case command
            Case &H20, &H23 ' read single / multiple blocks
                Dim first As Integer = args(0)
                Dim count As Integer = If(command = &H23, args(1) + 1, 1)
                If first + count > blockCount Then Return {1, &H10}
                Return (New Byte() {0}).Concat(tag.Memory.Skip(first * bs).Take(count * bs)).ToArray()
            Case &H21, &H24 ' write single / multiple blocks
                Dim first As Integer = args(0)
                Dim count As Integer = If(command = &H24, args(1) + 1, 1)
                Dim offset As Integer = If(command = &H24, 2, 1)
                If first + count > blockCount OrElse args.Length < offset + count * bs Then Return {1, &H10}
                Array.Copy(args, offset, tag.Memory, first * bs, count * bs)
                Return {0}
            Case &H27 ' write AFI
                tag.AFI = args(0) : Return {0}
            Case &H29 ' write DSFID
                tag.DSFID = args(0) : Return {0}
            Case &H22, &H28, &H2A ' lock block, AFI, DSFID
                Return {0}
            Case &H2B ' get system information: info flags, UID, DSFID, AFI, block count - 1, block size - 1, IC reference
                Return (New Byte() {0, &HF}).Concat(BitConverter.GetBytes(tag.UID)).Concat(
                    New Byte() {tag.DSFID, tag.AFI, CByte(blockCount - 1), CByte(bs - 1), 0}).ToArray()
            Case Else
                Return {1, 1}
        End Select
    End Function

    Private Function FromHex(text As String) As Byte()
        Dim bytes(text.Length \ 2 - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = Convert.ToByte(text.Substring(i * 2, 2), 16)
        Next
        Return bytes
    End Function

End Module

''' <summary>
''' One StxE2 frame: header (2 or 6: with an address byte; 14 or 30: without), id, data length, data,
''' then for the secured types 2 and 14 a CRC-16 (reflected polynomial 0x8408, start 0, sent high byte
''' first) over everything after the header. A length of 0xFF starts variable-length data: blocks of a
''' length byte and data, ended by 0xFF. A reply has the type and address of its request.
''' </summary>
Friend Class Frame
    Public Header As Byte
    Public Address As Byte
    Public Id As Byte
    Public IsVariableLength As Boolean
    Public Blocks As New List(Of Byte())

    Public ReadOnly Property Data As Byte()
        Get
            Return Blocks.SelectMany(Function(b) b).ToArray()
        End Get
    End Property

    Private Shared Function HasAddress(header As Byte) As Boolean
        Return header = 2 OrElse header = 6
    End Function

    Private Shared Function CrcLength(header As Byte) As Integer
        Return If(header = 2 OrElse header = 14, 2, 0)
    End Function

    ''' <summary>Takes one whole fixed-length request off the front of the buffer; Nothing while incomplete.</summary>
    Public Shared Function TakeFrom(buffer As List(Of Byte)) As Frame
        Do
            If buffer.Count = 0 Then Return Nothing
            Dim h As Byte = buffer(0)
            If h <> 2 AndAlso h <> 6 AndAlso h <> 14 AndAlso h <> 30 Then
                buffer.RemoveAt(0)
                Continue Do
            End If
            Dim i As Integer = If(HasAddress(h), 2, 1)
            If buffer.Count < i + 2 Then Return Nothing
            Dim length As Integer = buffer(i + 1)
            Dim total As Integer = i + 2 + length + CrcLength(h)
            If buffer.Count < total Then Return Nothing
            Dim bytes As Byte() = buffer.Take(total).ToArray()
            If CrcLength(h) > 0 AndAlso (CInt(bytes(total - 2)) << 8 Or bytes(total - 1)) <> CalcCRC(bytes, 1, total - 2) Then
                Console.Error.WriteLine("bad CRC, byte dropped")
                buffer.RemoveAt(0)
                Continue Do
            End If
            buffer.RemoveRange(0, total)
            Dim f As New Frame With {.Header = h, .Id = bytes(i)}
            If HasAddress(h) Then f.Address = bytes(1)
            f.Blocks.Add(bytes.Skip(i + 2).Take(length).ToArray())
            Return f
        Loop
    End Function

    Public Function GetBytes() As Byte()
        Dim b As New List(Of Byte) From {Header}
        If HasAddress(Header) Then b.Add(Address)
        b.Add(Id)
        If IsVariableLength Then
            b.Add(&HFF)
            For Each block As Byte() In Blocks
                b.Add(CByte(block.Length))
                b.AddRange(block)
            Next
            b.Add(&HFF)
        Else
            Dim d As Byte() = Data
            b.Add(CByte(d.Length))
            b.AddRange(d)
        End If
        If CrcLength(Header) > 0 Then
            Dim crc As Integer = CalcCRC(b.ToArray(), 1, b.Count)
            b.Add(CByte(crc >> 8))
            b.Add(CByte(crc And &HFF))
        End If
        Return b.ToArray()
    End Function

    Public Shared Function CalcCRC(bytes As Byte(), first As Integer, last As Integer) As Integer
        Dim crc As Integer = 0
        For i As Integer = first To last - 1
            crc = crc Xor bytes(i)
            For j As Integer = 0 To 7
                crc = If((crc And 1) <> 0, (crc >> 1) Xor &H8408, crc >> 1)
            Next
        Next
        Return crc
    End Function
End Class
