Imports System.IO
Imports RenleTro.Utility

Namespace RFID.Impinj

    ''' <summary>
    ''' One tag seen by an LLRP reader, as reported in an RO_ACCESS_REPORT: its EPC and, when the
    ''' reader was asked for it, its serialized TID (hex, empty when none was reported).
    ''' </summary>
    <CLSCompliant(False)>
    Public Class TagActivity
        Public ReadOnly EPCTag As BitSet
        Public ReadOnly SerializedTIDString As String

        Public Sub New(ByVal EPC As Byte(), ByVal TID As Byte())
            EPCTag = New BitSet(ArrayEx.AsString(EPC, "X2", ""))
            SerializedTIDString = ArrayEx.AsString(TID, "X2", "")
        End Sub
    End Class

End Namespace

Namespace RFID.Impinj.LLRP

    ''' <summary>LLRP 1.0.1 message types.</summary>
    Public Enum MessageType
        GET_READER_CAPABILITIES = 1
        GET_READER_CONFIG = 2
        SET_READER_CONFIG = 3
        CLOSE_CONNECTION_RESPONSE = 4
        GET_READER_CAPABILITIES_RESPONSE = 11
        GET_READER_CONFIG_RESPONSE = 12
        SET_READER_CONFIG_RESPONSE = 13
        CLOSE_CONNECTION = 14
        ADD_ROSPEC = 20
        DELETE_ROSPEC = 21
        START_ROSPEC = 22
        STOP_ROSPEC = 23
        ENABLE_ROSPEC = 24
        DISABLE_ROSPEC = 25
        ADD_ROSPEC_RESPONSE = 30
        DELETE_ROSPEC_RESPONSE = 31
        START_ROSPEC_RESPONSE = 32
        STOP_ROSPEC_RESPONSE = 33
        ENABLE_ROSPEC_RESPONSE = 34
        DISABLE_ROSPEC_RESPONSE = 35
        RO_ACCESS_REPORT = 61
        KEEPALIVE = 62
        READER_EVENT_NOTIFICATION = 63
        ENABLE_EVENTS_AND_REPORTS = 64
        KEEPALIVE_ACK = 72
        ERROR_MESSAGE = 100
        CUSTOM_MESSAGE = 1023
    End Enum

    ''' <summary>LLRP 1.0.1 parameter types (1 to 127 are TV, the rest TLV).</summary>
    Public Enum ParameterType
        AntennaID = 1
        PeakRSSI = 6
        EPC96 = 13
        UTCTimestamp = 128
        GeneralDeviceCapabilities = 137
        ReceiveSensitivityTableEntry = 139
        RegulatoryCapabilities = 143
        UHFBandCapabilities = 144
        TransmitPowerLevelTableEntry = 145
        ROSpec = 177
        ROBoundarySpec = 178
        ROSpecStartTrigger = 179
        ROSpecStopTrigger = 182
        AISpec = 183
        AISpecStopTrigger = 184
        InventoryParameterSpec = 186
        KeepaliveSpec = 220
        AntennaConfiguration = 222
        RFReceiver = 223
        RFTransmitter = 224
        ROReportSpec = 237
        TagReportContentSelector = 238
        TagReportData = 240
        EPCData = 241
        ReaderEventNotificationData = 246
        ConnectionAttemptEvent = 256
        ConnectionCloseEvent = 257
        LLRPStatus = 287
        C1G2InventoryCommand = 330
        C1G2RFControl = 335
        C1G2SingulationControl = 336
        Custom = 1023
    End Enum

    ''' <summary>
    ''' Impinj's vendor parameters and messages (carried in Custom parameters and CUSTOM_MESSAGE).
    ''' </summary>
    Public Enum ImpinjSubtype
        EnableExtensions = 21
        EnableExtensionsResponse = 22
        InventorySearchMode = 23
        TagReportContentSelector = 50
        EnableSerializedTID = 51
        SerializedTID = 55
    End Enum

    ''' <summary>
    ''' Field packing: values are written big-endian by their type (Byte 1, Short/UShort 2,
    ''' Integer/UInteger 4, Long/ULong 8 bytes; byte arrays as they are).
    ''' </summary>
    <CLSCompliant(False)>
    Public NotInheritable Class LlrpFields

        Public Const ImpinjVendorId As UInteger = 25882

        Private Sub New()
        End Sub

        Public Shared Function Pack(ByVal ParamArray Values As Object()) As Byte()
            Using w As New ByteWriter()
                For Each v In Values
                    Select Case True
                        Case TypeOf v Is Byte() : w.Write(DirectCast(v, Byte()))
                        Case TypeOf v Is Byte : w.Write(CByte(v))
                        Case TypeOf v Is Short : w.Write(CShort(v))
                        Case TypeOf v Is UShort : w.Write(CUShort(v))
                        Case TypeOf v Is Integer : w.Write(CInt(v))
                        Case TypeOf v Is UInteger : w.Write(CUInt(v))
                        Case TypeOf v Is Long : w.Write(CLng(v))
                        Case TypeOf v Is ULong : w.Write(CULng(v))
                        Case Else : Throw New ArgumentException("Cannot pack " & v.GetType().Name)
                    End Select
                Next
                Return w.Data
            End Using
        End Function

        ''' <summary>A TLV parameter: 6 reserved bits and a 10-bit type, a 16-bit length that counts the 4 header bytes, then the value.</summary>
        Public Shared Function Tlv(ByVal Type As ParameterType, ByVal ParamArray Parts As Byte()()) As Byte()
            Dim value = Parts.SelectMany(Function(p) p).ToArray()
            Return Pack(CUShort(Type And &H3FF), CUShort(4 + value.Length), value)
        End Function

        ''' <summary>A TV parameter: one byte with the top bit set and the 7-bit type, then the value.</summary>
        Public Shared Function Tv(ByVal Type As ParameterType, ByVal Value As Byte()) As Byte()
            Return Pack(CByte(&H80 Or CInt(Type)), Value)
        End Function

        ''' <summary>A Custom parameter of Impinj's.</summary>
        Public Shared Function Impinj(ByVal Subtype As ImpinjSubtype, ByVal ParamArray Parts As Byte()()) As Byte()
            Return Tlv(ParameterType.Custom, Pack(ImpinjVendorId, CUInt(Subtype)), Parts.SelectMany(Function(p) p).ToArray())
        End Function

    End Class

    ''' <summary>A parameter read from a message: its type and its value bytes (header removed).</summary>
    <CLSCompliant(False)>
    Public Class LlrpParameter

        ' Value sizes of the TV parameters 1 to 18; a TV type outside these cannot be skipped.
        Private Shared ReadOnly TvLength As Integer() = {-1, 2, 8, 8, 8, 8, 1, 2, 2, 4, 2, 2, 2, 12, 2, 2, 4, 2, 4}

        Public ReadOnly Type As Integer
        Public ReadOnly IsTV As Boolean
        Public ReadOnly Value As Byte()

        Public Sub New(ByVal Type As Integer, ByVal IsTV As Boolean, ByVal Value As Byte())
            Me.Type = Type
            Me.IsTV = IsTV
            Me.Value = Value
        End Sub

        ''' <summary>A big-endian reader over the value, positioned at Offset.</summary>
        Public Function Reader(Optional ByVal Offset As Integer = 0) As ByteReader
            Dim r As New ByteReader(Value, False)
            r.BaseStream.Position = Offset
            Return r
        End Function

        ''' <summary>The parameters that follow the first Skip bytes (the fixed fields) of the value.</summary>
        Public Function SubParameters(ByVal Skip As Integer) As List(Of LlrpParameter)
            Return ParseList(Value, Skip, Value.Length - Skip)
        End Function

        ''' <summary>The Impinj subtype of a Custom parameter, or -1.</summary>
        Public ReadOnly Property ImpinjSubtype As Integer
            Get
                If Type <> ParameterType.Custom OrElse Value.Length < 8 Then Return -1
                Dim r = Reader()
                If r.ReadUInt32() <> LlrpFields.ImpinjVendorId Then Return -1
                Return CInt(r.ReadUInt32())
            End Get
        End Property

        Public Shared Function ParseList(ByVal Data As Byte(), ByVal Offset As Integer, ByVal Count As Integer) As List(Of LlrpParameter)
            Dim list As New List(Of LlrpParameter)
            Dim pos = Offset
            Dim [end] = Offset + Count
            While pos < [end]
                Dim len As Integer
                If (Data(pos) And &H80) <> 0 Then
                    Dim t = Data(pos) And &H7F
                    If t >= TvLength.Length OrElse TvLength(t) < 0 Then Throw New InvalidDataException("Unknown TV parameter " & t)
                    len = 1 + TvLength(t)
                    If pos + len > [end] Then Throw New InvalidDataException("TV parameter " & t & " runs past its container")
                    list.Add(New LlrpParameter(t, True, Data.Skip(pos + 1).Take(len - 1).ToArray()))
                Else
                    If pos + 4 > [end] Then Throw New InvalidDataException("Truncated parameter header")
                    Dim t = ((CInt(Data(pos)) << 8) Or Data(pos + 1)) And &H3FF
                    len = (CInt(Data(pos + 2)) << 8) Or Data(pos + 3)
                    If len < 4 OrElse pos + len > [end] Then Throw New InvalidDataException("Bad length " & len & " of parameter " & t)
                    list.Add(New LlrpParameter(t, False, Data.Skip(pos + 4).Take(len - 4).ToArray()))
                End If
                pos += len
            End While
            Return list
        End Function

    End Class

    ''' <summary>The LLRPStatus of a response.</summary>
    Public Class LlrpStatus
        Public ReadOnly Code As Integer
        Public ReadOnly Description As String

        Public Sub New(ByVal Code As Integer, ByVal Description As String)
            Me.Code = Code
            Me.Description = Description
        End Sub

        Public ReadOnly Property IsSuccess As Boolean
            Get
                Return Code = 0
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return If(IsSuccess, "Success", "Error " & Code & ": " & Description)
        End Function
    End Class

    ''' <summary>
    ''' An LLRP message: a 10-byte header (3 reserved bits, 3-bit version, 10-bit type; 32-bit
    ''' length that counts the header; 32-bit message id) and the body.
    ''' </summary>
    <CLSCompliant(False)>
    Public Class LlrpMessage

        Public Const HeaderLength As Integer = 10
        Public Const ProtocolVersion As Integer = 1

        Public ReadOnly Type As MessageType
        Public ReadOnly Id As UInteger
        Public ReadOnly Body As Byte()

        Public Sub New(ByVal Type As MessageType, ByVal Id As UInteger, ByVal ParamArray Parts As Byte()())
            Me.Type = Type
            Me.Id = Id
            Me.Body = Parts.SelectMany(Function(p) p).ToArray()
        End Sub

        Public Function ToBytes() As Byte()
            Return LlrpFields.Pack(CUShort((ProtocolVersion << 10) Or (Type And &H3FF)), CUInt(HeaderLength + Body.Length), Id, Body)
        End Function

        ''' <summary>Decodes one whole message (header and body).</summary>
        Public Shared Function Parse(ByVal Data As Byte()) As LlrpMessage
            If Data.Length < HeaderLength Then Throw New InvalidDataException("Truncated LLRP header")
            Dim r As New ByteReader(Data, False)
            Dim word = r.ReadUInt16()
            Dim length = r.ReadUInt32()
            Dim id = r.ReadUInt32()
            If ((word >> 10) And 7) <> ProtocolVersion Then Throw New InvalidDataException("Unsupported LLRP version " & ((word >> 10) And 7))
            If length <> Data.Length Then Throw New InvalidDataException("LLRP length " & length & " but " & Data.Length & " bytes")
            Return New LlrpMessage(CType(word And &H3FF, MessageType), id, Data.Skip(HeaderLength).ToArray())
        End Function

        ''' <summary>Reads the next message from a stream; Nothing when the stream ends.</summary>
        Public Shared Function ReadFrom(ByVal Stream As Stream) As LlrpMessage
            Dim header = ReadExactly(Stream, HeaderLength)
            If header Is Nothing Then Return Nothing
            Dim hr As New ByteReader(header, False)
            hr.ReadUInt16()
            Dim length = CLng(hr.ReadUInt32())
            If length < HeaderLength Then Throw New InvalidDataException("Bad LLRP length " & length)
            Dim body = ReadExactly(Stream, CInt(length - HeaderLength))
            If body Is Nothing Then Return Nothing
            Return Parse(header.Concat(body).ToArray())
        End Function

        Private Shared Function ReadExactly(ByVal Stream As Stream, ByVal Count As Integer) As Byte()
            Dim buf(Count - 1) As Byte
            Dim got = 0
            While got < Count
                Dim n = Stream.Read(buf, got, Count - got)
                If n <= 0 Then Return Nothing
                got += n
            End While
            Return buf
        End Function

        ''' <summary>The parameters after the first Skip bytes (the message's fixed fields).</summary>
        Public Function Parameters(Optional ByVal Skip As Integer = 0) As List(Of LlrpParameter)
            Return LlrpParameter.ParseList(Body, Skip, Body.Length - Skip)
        End Function

        ''' <summary>The LLRPStatus of a response, ERROR_MESSAGE or Impinj custom response; Nothing if it has none.</summary>
        Public Function Status() As LlrpStatus
            Dim skip = If(Type = MessageType.CUSTOM_MESSAGE, 5, 0)
            Dim p = Parameters(skip).FirstOrDefault(Function(x) x.Type = ParameterType.LLRPStatus)
            If p Is Nothing Then Return Nothing
            Dim r = p.Reader()
            Dim code = r.ReadUInt16()
            Dim description = System.Text.Encoding.UTF8.GetString(r.ReadBytes(r.ReadUInt16()))
            Return New LlrpStatus(code, description)
        End Function

        ''' <summary>The tags of an RO_ACCESS_REPORT: EPC (EPC-96 or EPCData) and Impinj serialized TID.</summary>
        Public Function TagReports() As List(Of TagActivity)
            Dim tags As New List(Of TagActivity)
            For Each report In Parameters().Where(Function(p) p.Type = ParameterType.TagReportData)
                Dim epc As Byte() = Nothing
                Dim tid As Byte() = Nothing
                For Each p In report.SubParameters(0)
                    If p.Type = ParameterType.EPC96 AndAlso p.IsTV Then
                        epc = p.Value
                    ElseIf p.Type = ParameterType.EPCData Then
                        Dim r = p.Reader()
                        epc = r.ReadBytes((r.ReadUInt16() + 7) \ 8)
                    ElseIf p.ImpinjSubtype = ImpinjSubtype.SerializedTID Then
                        Dim r = p.Reader(8)
                        tid = r.ReadBytes(r.ReadUInt16() * 2)
                    End If
                Next
                If epc IsNot Nothing Then tags.Add(New TagActivity(epc, tid))
            Next
            Return tags
        End Function

    End Class

End Namespace
