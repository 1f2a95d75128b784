' Stand-in for an Impinj Speedway reader speaking the Mach1 protocol on TCP (the device that
' RenleTro.RFID.Impinj.Speedway and MobileCart's ReaderControl talk to). It listens on
' 127.0.0.1:49380, sends the socket-connection notification to each client, answers every command
' frame with its response and the notifications that follow it, and reports the tags it is given.
'
' Usage: Mach1ReaderStandIn.exe [-port N] [-epcs FILE] [-read HEXWORDS] [-write RESULT] [-lock RESULT] [EPC[@ANTENNA] ...]
'   EPC[@ANTENNA]  a tag's EPC in hex, seen on antenna 1 to 4 (default 1); FILE holds one such tag a
'                  line and is read again at each inventory start
'   -read          the words each tag's user memory starts with (hex, e.g. 3000,1234)
'   -write/-lock   the result code a tag write / lock notification carries (default 0, success)
' Each tag keeps its memory by bank (0 passwords, 1 CRC, PC and EPC, 2 TID, 3 user); reads answer
' from it and writes change it. Access goes to the tag a halted inventory stopped at, otherwise to the
' first tag an enabled antenna sees.

Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Module Program

    ' Frame layout: start of frame, message type (category, notification flag), message id,
    ' payload length (UInt16, big-endian), payload.
    Const SOF As Byte = &HEE
    Const NtfFlag As Byte = &H20
    Const Mgmt As Byte = &H0
    Const Oper As Byte = &H1
    Const ProtocolError As Byte = &HF

    ' Modem states
    Const StateOff As Byte = 0
    Const StateIdle As Byte = 1
    Const StateInventory As Byte = 2

    Dim Port As Integer = 49380
    Dim EpcArgs As New List(Of String)
    Dim EpcFile As String = Nothing
    Dim ReadWords As UInt16() = New UInt16() {}
    Dim WriteResult As Byte = 0
    Dim LockResult As Byte = 0
    ReadOnly Started As DateTime = DateTime.Now
    Const UserMemoryBytes As Integer = 64
    ReadOnly Memories As New Dictionary(Of String, Byte()())

    Sub Main(ByVal args As String())
        Dim i As Integer = 0
        While i < args.Length
            Select Case args(i).ToLowerInvariant()
                Case "-port" : i += 1 : Port = CInt(args(i))
                Case "-epcs" : i += 1 : EpcFile = args(i)
                Case "-read" : i += 1 : ReadWords = args(i).Split(","c).Select(Function(w) Convert.ToUInt16(w, 16)).ToArray()
                Case "-write" : i += 1 : WriteResult = CByte(args(i))
                Case "-lock" : i += 1 : LockResult = CByte(args(i))
                Case Else : EpcArgs.Add(args(i))
            End Select
            i += 1
        End While

        Dim listener As New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        Dim logger As New System.Threading.Thread(Sub()
                                                      For Each line As String In LogQueue.GetConsumingEnumerable()
                                                          Console.WriteLine(line)
                                                      Next
                                                  End Sub)
        logger.IsBackground = True
        logger.Start()
        Log(String.Format("Mach1 reader stand-in listening on 127.0.0.1:{0}", Port))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New System.Threading.Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    ''' <summary>The tags to report: from the command line, then from the file.</summary>
    Function Tags() As List(Of KeyValuePair(Of Byte(), Integer))
        Dim lines As New List(Of String)(EpcArgs)
        If EpcFile IsNot Nothing AndAlso File.Exists(EpcFile) Then lines.AddRange(File.ReadAllLines(EpcFile))
        Dim result As New List(Of KeyValuePair(Of Byte(), Integer))
        For Each line As String In lines
            Dim parts = line.Trim().Split("@"c)
            If parts(0).Length = 0 Then Continue For
            Dim epc(parts(0).Length \ 2 - 1) As Byte
            For b As Integer = 0 To epc.Length - 1
                epc(b) = Convert.ToByte(parts(0).Substring(2 * b, 2), 16)
            Next
            result.Add(New KeyValuePair(Of Byte(), Integer)(epc, If(parts.Length > 1, CInt(parts(1)), 1)))
        Next
        Return result
    End Function

    ''' <summary>A tag's memory banks as bytes of big-endian words, made when the tag is first used.</summary>
    Function Memory(ByVal epc As Byte()) As Byte()()
        SyncLock Memories
            Dim key As String = BitConverter.ToString(epc)
            Dim banks As Byte()() = Nothing
            If Not Memories.TryGetValue(key, banks) Then
                Dim user(Math.Max(UserMemoryBytes, ReadWords.Length * 2) - 1) As Byte
                Array.Copy(ReadWords.SelectMany(Function(w) BE16(w)).ToArray(), user, ReadWords.Length * 2)
                banks = {New Byte(7) {}, Cat(New Byte() {0, 0}, BE16((epc.Length \ 2) << 11), epc), New Byte(3) {}, user}
                Memories(key) = banks
            End If
            Return banks
        End SyncLock
    End Function

    Class Connection
        Public Stream As NetworkStream
        Public State As Byte = StateOff
        Public TxPower As Byte = 0
        Public TxPowerPerAntenna As Byte() = Nothing
        Public Antennas As Byte = &HF
        Public FlushOption As Byte = 0
        Public Halted As Byte() = Nothing

        Public Sub Send(ByVal type As Byte, ByVal mid As Byte, ByVal payload As Byte())
            Dim frame(4 + payload.Length) As Byte
            frame(0) = SOF
            frame(1) = type
            frame(2) = mid
            frame(3) = CByte(payload.Length >> 8)
            frame(4) = CByte(payload.Length And &HFF)
            Array.Copy(payload, 0, frame, 5, payload.Length)
            SyncLock Me
                Stream.Write(frame, 0, frame.Length)
            End SyncLock
        End Sub

        Public Sub Notify(ByVal category As Byte, ByVal mid As Byte, ParamArray payload As Byte())
            Send(category Or NtfFlag, mid, payload)
        End Sub
    End Class

    Sub Serve(ByVal client As TcpClient)
        Dim c As New Connection()
        Try
            client.NoDelay = True
            c.Stream = client.GetStream()
            Log("Client connected")
            c.Notify(Mgmt, 0, 0) ' socket connection status: successful
            Dim header(4) As Byte
            Do
                ' Find the start of frame, then read the rest of the header and the payload.
                Do
                    If Not ReadExactly(c.Stream, header, 0, 1) Then Exit Sub
                Loop Until header(0) = SOF
                If Not ReadExactly(c.Stream, header, 1, 4) Then Exit Sub
                Dim payload((CInt(header(3)) << 8 Or header(4)) - 1) As Byte
                If Not ReadExactly(c.Stream, payload, 0, payload.Length) Then Exit Sub
                Log(String.Format("Command {0:X2} {1:X2} [{2}]", header(1), header(2), BitConverter.ToString(payload)))
                Answer(c, header(1), header(2), payload)
            Loop
        Catch ex As Exception
            Log("Connection ended: " & ex.Message)
        Finally
            client.Close()
            Log("Client gone")
        End Try
    End Sub

    ''' <summary>
    ''' Log lines are written by a thread of their own, so a console nobody reads cannot hold up
    ''' the answers.
    ''' </summary>
    ReadOnly LogQueue As New System.Collections.Concurrent.BlockingCollection(Of String)

    Sub Log(ByVal line As String)
        LogQueue.Add(line)
    End Sub

    Function ReadExactly(ByVal s As Stream, ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Boolean
        While count > 0
            Dim n As Integer = s.Read(buffer, offset, count)
            If n <= 0 Then Return False
            offset += n
            count -= n
        End While
        Return True
    End Function

    Function BE16(ByVal v As Integer) As Byte()
        Return New Byte() {CByte((v >> 8) And &HFF), CByte(v And &HFF)}
    End Function

    Function BE32(ByVal v As UInt32) As Byte()
        Return New Byte() {CByte(v >> 24), CByte((v >> 16) And &HFF), CByte((v >> 8) And &HFF), CByte(v And &HFF)}
    End Function

    Function Cat(ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(p) p).ToArray()
    End Function

    Sub Answer(ByVal c As Connection, ByVal type As Byte, ByVal mid As Byte, ByVal p As Byte())
        Dim ok As Byte() = {0}
        If type = Mgmt Then
            Select Case mid
                Case 0 : c.Send(type, mid, BE32(&H1000000UI)) ' MCS version 1.0.0.0
                Case 1 : c.Send(type, mid, Cat(BE32(&H1000000UI), BE32(&H1000000UI), BE32(&H1000000UI), BE32(CUInt((DateTime.Now - Started).TotalSeconds))))
                Case 2 ' boot modem
                    c.Send(type, mid, ok)
                    c.Notify(Mgmt, 2, 1) ' boot in progress
                    c.State = StateIdle
                    c.Notify(Mgmt, 2, 0) ' boot successful
                Case 3 : c.State = StateOff : c.Send(type, mid, ok)
                Case 4 : c.Send(type, mid, New Byte() {c.State})
                Case 5 : c.Send(type, mid, ok)
                Case 6
                    If p.Length >= 2 AndAlso p(0) = 1 Then c.FlushOption = p(1)
                    c.Send(type, mid, ok)
                Case 7 : c.Send(type, mid, New Byte() {1, c.FlushOption})
                Case Else : Invalid(c, type, mid)
            End Select
        ElseIf type = Oper Then
            Select Case mid
                Case 0 : c.Send(type, mid, BE32(&H1000000UI)) ' OCS version 1.0.0.0
                Case 1 ' regulatory region
                    c.Send(type, mid, ok)
                    c.Notify(Oper, 7, 0)
                Case 2 ' Tx power: power, then optional per-antenna list (id 1, length, values)
                    c.TxPower = p(0)
                    c.TxPowerPerAntenna = If(p.Length > 4 AndAlso p(1) = 1, p.Skip(4).ToArray(), Nothing)
                    c.Send(type, mid, ok)
                Case 3
                    If c.TxPowerPerAntenna Is Nothing Then
                        c.Send(type, mid, New Byte() {c.TxPower})
                    Else
                        c.Send(type, mid, Cat(New Byte() {c.TxPower, 1}, BE16(c.TxPowerPerAntenna.Length), c.TxPowerPerAntenna))
                    End If
                Case 4 : c.Antennas = p(0) : c.Send(type, mid, ok)
                Case 5 : c.Send(type, mid, New Byte() {c.Antennas})
                Case 6 ' check antenna: all four connected
                    c.Send(type, mid, ok)
                    c.Notify(Oper, 5, 0, 4, 1, 1, 1, 1)
                Case 7, 8, 9, &HD : c.Send(type, mid, ok) ' Gen2 params, inventory report, Rx config, report inventory
                Case &HA, &HB ' start / continue inventory; a halt option (id 15 first) reports one tag
                    c.Send(type, mid, ok)
                    c.State = StateInventory
                    Dim halt As Boolean = p.Length > 0 AndAlso p(0) = 15
                    For Each tag In Tags()
                        Dim mask As Byte = CByte(1 << (tag.Value - 1))
                        If (c.Antennas And mask) = 0 Then Continue For
                        c.Notify(Oper, 0, Cat(BE16(tag.Key.Length), Memory(tag.Key)(1).Skip(4).Take(tag.Key.Length).ToArray(), New Byte() {1, mask}))
                        If halt Then c.Halted = tag.Key : Exit For
                    Next
                Case &HC ' stop
                    If c.State = StateInventory Then
                        c.Send(type, mid, ok)
                        c.State = StateIdle
                        c.Halted = Nothing
                        c.Notify(Oper, 2, 0) ' stopped as a result of the command
                    Else
                        Invalid(c, type, mid)
                    End If
                Case &HE, &HF ' tag read / write: bank, word address, then the word count (0: to the bank's end) or the words
                    c.Send(type, mid, ok)
                    Dim target As Byte() = If(c.Halted, Tags().Where(Function(t) (c.Antennas And (1 << (t.Value - 1))) <> 0).Select(Function(t) t.Key).FirstOrDefault())
                    Dim ntf As Byte = If(mid = &HE, CByte(8), CByte(9))
                    If target Is Nothing Then c.Notify(Oper, ntf, 1, 0, 0) : Exit Select ' no tag reply
                    Dim bank As Byte() = Memory(target)(p(0))
                    Dim offset As Integer = ((CInt(p(1)) << 8) Or p(2)) * 2
                    If mid = &HE Then
                        Dim count As Integer = If(p(3) = 0, bank.Length - offset, p(3) * 2)
                        If count < 0 OrElse offset + count > bank.Length Then
                            c.Notify(Oper, 8, 3, 0, 0) ' memory overrun
                        Else
                            c.Notify(Oper, 8, Cat(New Byte() {0}, BE16(count), bank.Skip(offset).Take(count).ToArray()))
                        End If
                    Else ' the error row is the first word address written
                        Dim words As Byte() = p.Skip(5).Take((CInt(p(3)) << 8) Or p(4)).ToArray()
                        Dim result As Byte = If(WriteResult <> 0, WriteResult, If(offset + words.Length > bank.Length, CByte(3), CByte(0)))
                        If result = 0 Then Array.Copy(words, 0, bank, offset, words.Length)
                        c.Notify(Oper, 9, result, p(1), p(2))
                    End If
                Case &H10 ' tag lock
                    c.Send(type, mid, ok)
                    c.Notify(Oper, &HA, LockResult)
                Case Else : Invalid(c, type, mid)
            End Select
        Else
            Invalid(c, type, mid)
        End If
    End Sub

    ''' <summary>A command not run: the protocol-error notification echoes its header and the modem state.</summary>
    Sub Invalid(ByVal c As Connection, ByVal type As Byte, ByVal mid As Byte)
        c.Notify(ProtocolError, 0, type, mid, c.State)
    End Sub

End Module
