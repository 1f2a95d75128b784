' Builds and parses framed messages and packs or unpacks the typed fields they carry. StxNGFrame
' lays a frame out as a start byte, an address byte, a two-byte id, a two-byte data length, the
' data and a one-byte additive checksum. Parse takes one such frame from the front of a receive
' buffer and trims the buffer. StxNGPayload holds the id and data without the framing: AppendData
' overloads build the data field by field, and the Get or Parse overloads read it back. The Parse
' overloads move a shared index, so fields come back in the order they were appended.
Option Strict On
Option Explicit On

Imports System.Text

Namespace RFID.DalmeLix
Public Class StxNGFrame

	Public Const SOF As Byte = &H1 'Start of Frame
	''' <summary>
	''' Seven bytes: start, address, two id bytes, two length bytes and the checksum. A frame with
	''' no data is exactly this long, and Parse adds the data length to it.
	''' </summary>
	Public Const MIN_FRAME_LENGTH As Integer = 4 + 2 + 1

	Public Const MAX_STRING_LENGTH As Integer = 100

	Protected mAdrs As Byte = 0
	Protected mFrameId As UInt16 = 0
	''' <summary>
	''' Starts as an empty array rather than Nothing, so DataLen, FrameLength and GetFrameBytes work
	''' before any SetData.
	''' </summary>
	Protected mData As Byte() = {}

	Public Sub New()

	End Sub

	''' <summary>
	''' SetData copies Data, so later changes to the caller's array do not reach the frame. A
	''' Nothing array throws on Data.Length.
	''' </summary>
	Public Sub New(FrameId As UInt16, Data As Byte())
		Me.New()
		mFrameId = FrameId
		SetData(Data)
	End Sub

	Public Sub New(Payload As StxNGPayload)
		Me.New()
		mFrameId = Payload.PayloadId
		SetData(Payload.Data)
	End Sub

	Public Sub New(Adrs As Byte)
		Me.New()
		mAdrs = Adrs
	End Sub

	Public Sub New(Adrs As Byte, FrameId As UInt16, Data As Byte())
		Me.New()
		mAdrs = Adrs
		mFrameId = FrameId
		SetData(Data)
	End Sub

	Public Sub New(Adrs As Byte, Payload As StxNGPayload)
		Me.New()
		mAdrs = Adrs
		mFrameId = Payload.PayloadId
		SetData(Payload.Data)
	End Sub

	Public Property Adrs As Byte
		Get
			Return mAdrs
		End Get
		Set(value As Byte)
			mAdrs = value
		End Set
	End Property

	Public Property FrameId As UInt16
		Get
			Return mFrameId
		End Get
		Set(value As UInt16)
			mFrameId = value
		End Set
	End Property

	Public ReadOnly Property DataLen As UInt16
		Get
			' CUShort throws OverflowException once the data exceeds 65535 bytes, which the two
			' length bytes cannot express.
			Return CUShort(mData.Length)
		End Get
	End Property

	Public ReadOnly Property FrameLength As Integer
		Get
			' With 3 data bytes this is 1 + 1 + 2 + 2 + 3 + 1 = 10.
			Return 1 + 1 + 2 + 2 + mData.Length + 1
		End Get
	End Property

	Public Sub SetData(Data As Byte())
		' ReDim to Length - 1 makes exactly Length elements. An empty source gives ReDim
		' mData(-1), which is an empty array.
		ReDim mData(Data.Length - 1)
		Array.Copy(Data, mData, Data.Length)
	End Sub

	Public Sub SetData(Data As Byte(), Length As Integer)
		ReDim mData(Length - 1)
		Array.Copy(Data, mData, Length)
	End Sub

	Public Sub SetData(Data As Byte(), Index As Integer, Length As Integer)
		ReDim mData(Length - 1)
		Array.Copy(Data, Index, mData, 0, Length)
	End Sub

	''' <summary>
	''' Replaces the caller's variable with a new array holding a copy. An Index or Length beyond
	''' the data makes Array.Copy throw.
	''' </summary>
	Public Sub GetData(ByRef Bytes As Byte())
		ReDim Bytes(mData.Length - 1)
		Array.Copy(mData, Bytes, mData.Length)
	End Sub

	Public Sub GetData(ByRef Bytes As Byte(), Length As Integer)
		ReDim Bytes(Length - 1)
		Array.Copy(mData, Bytes, Length)
	End Sub

	Public Sub GetData(ByRef Bytes As Byte(), Index As Integer, Length As Integer)
		ReDim Bytes(Length - 1)
		Array.Copy(mData, Index, Bytes, 0, Length)
	End Sub

	''' <summary>
	''' The payload keeps this frame's own data array, because the StxNGPayload constructor stores
	''' the array it is given without copying it.
	''' </summary>
	Public Function GetPayload() As StxNGPayload
		Return New StxNGPayload(mFrameId, mData)
	End Function

	Public Function GetFrameBytes() As Byte()
		Dim FrameBytes() As Byte

		ReDim FrameBytes(FrameLength - 1)
		FrameBytes(0) = SOF
		FrameBytes(1) = mAdrs
		' The id goes at offsets 2-3 and the length at 4-5, both reversed from BitConverter order.
		' Parse reads them back with GetInReverse, so the two sides must stay matched.
		Utility.ArrayEx.PutInReverse(BitConverter.GetBytes(mFrameId), FrameBytes, 2)

		Utility.ArrayEx.PutInReverse(BitConverter.GetBytes(DataLen), FrameBytes, 4)
		Array.Copy(mData, 0, FrameBytes, 6, mData.Length)
		FrameBytes(FrameBytes.Length - 1) = CalcChecksum(FrameBytes, 0, FrameBytes.Length - 1)

		Return FrameBytes
	End Function

	Public Overrides Function ToString() As String
		Return String.Format("Adrs: 0x{0:X2}, FrameId: 0x{1:X4}, DataLen: {2}, Data(Len={2}): {3}", mAdrs, FrameId, DataLen, Utility.ArrayEx.AsString(mData, "X2", " "))
	End Function

	Public Shared Function CalcChecksum(Bytes() As Byte) As Byte
		Return CalcChecksum(Bytes, 0, Bytes.Length)
	End Function

	Public Shared Function CalcChecksum(Bytes() As Byte, Length As Integer) As Byte
		Return CalcChecksum(Bytes, 0, Length)
	End Function

	''' <summary>
	''' Adds the bytes and keeps the low eight bits: 0xF0 + 0x20 = 0x110 gives 0x10. The loop runs
	''' from Index up to Length - 1, so Length acts as an end position; with Index 0, as in every
	''' call here, it equals a byte count.
	''' </summary>
	Public Shared Function CalcChecksum(Bytes() As Byte, Index As Integer, Length As Integer) As Byte
		Dim Sum As Integer = 0
		For I As Integer = Index To Length - 1
			Sum += Bytes(I)
		Next
		Return CByte(Sum And &HFF)
	End Function

	''' <summary>
	''' Any exception from Parse becomes Nothing. Parse reassigns Bytes only at its clearing and
	''' trimming steps, so a failure before those leaves the buffer as it was passed.
	''' </summary>
	Public Shared Function TryParse(ByRef Bytes() As Byte) As StxNGFrame
		Try
			Return Parse(Bytes)
		Catch ex As Exception

		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Returns Nothing with the buffer untouched when it is empty or holds less than a whole frame,
	''' so the caller can append more bytes and retry. Returns Nothing with the buffer emptied when
	''' the start byte or checksum is wrong. A parsed frame is cut from the front of Bytes, and any
	''' bytes after it are kept.
	''' </summary>
	Public Shared Function Parse(ByRef Bytes() As Byte) As StxNGFrame
		If (Bytes Is Nothing) OrElse (Bytes.Length = 0) Then Return Nothing

		' A wrong first byte discards the whole buffer, not just that byte. This check runs before
		' the length check, so even a lone stray byte is dropped.
		If Bytes(0) <> SOF Then
			Logger.AppLogger.LogMsg(Logger.LogLevel.Error, "Invalid SOF byte found: 0x{0:X2}", Bytes(0))
			ReDim Bytes(-1)
			Return Nothing
		End If

		If Bytes.Length < MIN_FRAME_LENGTH Then
			Return Nothing
		End If

		' If the length bytes give 3, FrameLength is 7 + 3 = 10, so at least ten bytes must have
		' arrived.
		Dim DataLen As Integer = BitConverter.ToUInt16(Utility.ArrayEx.GetInReverse(Bytes, 4, 2), 0)
		Dim FrameLength As Integer = MIN_FRAME_LENGTH + DataLen
		If Bytes.Length < FrameLength Then
			Return Nothing
		End If

		' A checksum that does not match the bytes before it marks a frame corrupted in transit; it
		' empties the buffer, as a bad first byte does.
		If CalcChecksum(Bytes, 0, FrameLength - 1) <> Bytes(FrameLength - 1) Then
			ReDim Bytes(-1)
			Return Nothing
		End If

		Dim Frame As New StxNGFrame
		Frame.Adrs = Bytes(1)
		Frame.FrameId = BitConverter.ToUInt16(Utility.ArrayEx.GetInReverse(Bytes, 2, 2), 0)
		Frame.SetData(Bytes, 6, DataLen)

		' Counts the bytes that follow this frame. When that count is zero, NewBytes(-1) is empty
		' and the buffer ends up empty.
		Dim Shortfall As Integer = Bytes.Length - Frame.FrameLength
		Dim NewBytes(Shortfall - 1) As Byte
		Array.Copy(Bytes, Frame.FrameLength, NewBytes, 0, Shortfall)
		Bytes = NewBytes

		Return Frame
	End Function

End Class

Public Class StxNGPayload

	Public Const MAX_STRING_LENGTH As Integer = 100

	Protected mPayloadId As UInt16 = 0
	Protected mData As Byte() = {}

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(PayloadId As UInt16)
		Me.New()
		mPayloadId = PayloadId
	End Sub

	Public Sub New(Payload As StxNGPayload)
		Me.New()
		mPayloadId = Payload.mPayloadId
		mData = Payload.mData
	End Sub

	''' <summary>
	''' Stores Data itself, so the caller and this payload see each other's changes; the copy
	''' constructor above shares arrays the same way.
	''' </summary>
	Public Sub New(PayloadId As UInt16, Data As Byte())
		Me.New()
		mPayloadId = PayloadId
		mData = Data
	End Sub

	Public Property PayloadId As UInt16
		Get
			Return mPayloadId
		End Get
		Set(value As UInt16)
			mPayloadId = value
		End Set
	End Property

	Public ReadOnly Property Data As Byte()
		Get
			Return mData
		End Get
	End Property

	Public ReadOnly Property DataLength As Integer
		Get
			Return mData.Length
		End Get
	End Property

	Public Sub Clear()
		mPayloadId = 0
		ClearData()
	End Sub

	Public Sub ClearData()
		' Leaves an empty array, not Nothing, so DataLength and AppendData keep working.
		ReDim mData(-1)
	End Sub

	Public Sub SetData(Data As Byte())
		ReDim mData(Data.Length - 1)
		Array.Copy(Data, mData, Data.Length)
	End Sub

	Public Sub SetData(Data As Byte(), Length As Integer)
		ReDim mData(Length - 1)
		Array.Copy(Data, mData, Length)
	End Sub

	Public Sub SetData(Data As Byte(), Index As Integer, Length As Integer)
		ReDim mData(Length - 1)
		Array.Copy(Data, Index, mData, 0, Length)
	End Sub

	Public Sub GetData(ByRef Bytes As Byte())
		ReDim Bytes(mData.Length - 1)
		Array.Copy(mData, Bytes, mData.Length)
	End Sub

	Public Sub GetData(ByRef Bytes As Byte(), Length As Integer)
		ReDim Bytes(Length - 1)
		Array.Copy(mData, Bytes, Length)
	End Sub

	Public Sub GetData(ByRef Bytes As Byte(), Index As Integer, Length As Integer)
		ReDim Bytes(Length - 1)
		Array.Copy(mData, Index, Bytes, 0, Length)
	End Sub

	Public Sub AppendData(Value As Byte())
		Dim PrevLength As Integer = mData.Length
		' ReDim Preserve grows the array by Value.Length and keeps the existing bytes ahead of the
		' new ones.
		ReDim Preserve mData(mData.Length - 1 + Value.Length)
		Array.Copy(Value, 0, mData, PrevLength, Value.Length)
	End Sub

	''' <summary>
	''' Truncates to MAX_STRING_LENGTH characters, then adds a zero terminator unless one is already
	''' last, so at most 101 bytes are added; "AB" adds 41 42 00. Encoding.ASCII writes one byte per
	''' character and turns non-ASCII characters into '?'.
	''' </summary>
	Public Sub AppendData(Str As String)
		If Str.Length > MAX_STRING_LENGTH Then
			Str = Str.Substring(0, MAX_STRING_LENGTH)
		End If
		If Str.Length = 0 OrElse Str(Str.Length - 1) <> vbNullChar Then
			Str &= vbNullChar
		End If
		AppendData(Encoding.ASCII.GetBytes(Str))
	End Sub

	Public Sub AppendData(Value As Boolean)
		' IIf returns Object, hence the CByte; true is stored as 1 and false as 0.
		AppendData(CByte(IIf(Value, 1, 0)))
	End Sub

	Public Sub AppendData(Value As Byte)
		AppendAndReverse(New Byte() {Value})
	End Sub

	''' <summary>
	''' The And widens to Integer first, so -2 becomes 254 (0xFE) and CByte does not overflow as it
	''' would on a negative value.
	''' </summary>
	Public Sub AppendData(Value As SByte)
		' One byte in two's complement, as GetInt8 reads it.
		AppendData(CByte(Value And &HFF))
	End Sub

	Public Sub AppendData(Value As UInt16)
		' Multi-byte values go through AppendAndReverse, and the Get readers use
		' GetBytesInReverse, so the two orders stay paired.
		AppendAndReverse(BitConverter.GetBytes(Value))
	End Sub

	Public Sub AppendData(Value As Int16)
		AppendAndReverse(BitConverter.GetBytes(Value))
	End Sub

	Public Sub AppendData(Value As UInt32)
		AppendAndReverse(BitConverter.GetBytes(Value))
	End Sub

	Public Sub AppendData(Value As Int32)
		AppendAndReverse(BitConverter.GetBytes(Value))
	End Sub

	''' <summary>
	''' Array.Copy throws ArgumentException when Index + Length runs past the data.
	''' </summary>
	Public Function GetBytes(Index As Integer, Length As Integer) As Byte()
		Dim Bytes(Length - 1) As Byte
		Array.Copy(mData, Index, Bytes, 0, Length)
		Return Bytes
	End Function

	Public Function GetVersionLong(Index As Integer) As Byte()
		Return GetBytes(Index, 3)
	End Function

	Public Function GetVersionShort(Index As Integer) As Byte()
		Return GetBytes(Index, 2)
	End Function

	''' <summary>
	''' Reads the four bytes in BitConverter's own order with no reversal, unlike GetUInt32, so the
	''' same bytes can give different values from the two methods.
	''' </summary>
	Public Function GetIPAdrs(Index As Integer) As UInt32
		Return BitConverter.ToUInt32(mData, Index)
	End Function

	Public Function GetString(Index As Integer) As String
		' IndexOf returns -1 when no zero byte follows Index, which the first branch turns into
		' Nothing. A zero exactly at Index gives an empty string.
		Dim NullIndex As Integer = Array.IndexOf(mData, CByte(0), Index)
		If NullIndex < Index Then
			Return Nothing
		ElseIf NullIndex = Index Then
			Return ""
		Else
			Return Encoding.ASCII.GetString(mData, Index, NullIndex - Index)
		End If
	End Function

	Public Function GetBoolean(Index As Integer) As Boolean
		Return (mData(Index) <> 0)
	End Function

	Public Function GetUInt8(Index As Integer) As Byte
		Return mData(Index)
	End Function

	Public Function GetInt8(Index As Integer) As SByte
		Return Utility.Functions.ByteToSByte(mData(Index))
	End Function

	Public Function GetUInt16(Index As Integer) As UInt16
		Return BitConverter.ToUInt16(GetBytesInReverse(Index, 2), 0)
	End Function

	Public Function GetInt16(Index As Integer) As Int16
		Return BitConverter.ToInt16(GetBytesInReverse(Index, 2), 0)
	End Function

	Public Function GetUInt24(Index As Integer) As UInt32
		Dim HiByte As Byte = GetUInt8(Index)
		Dim LowWord As UInt16 = GetUInt16(Index + 1)
		' The byte at Index becomes bits 16-23 and the following word fills bits 0-15, so 0x12
		' followed by a word read as 0x3456 gives 0x123456. The shift binds tighter than Or.
		Return CUInt(HiByte) << 16 Or LowWord
	End Function

	Public Function GetUInt32(Index As Integer) As UInt32
		Return BitConverter.ToUInt32(GetBytesInReverse(Index, 4), 0)
	End Function

	Public Function GetInt32(Index As Integer) As Int32
		Return BitConverter.ToInt32(GetBytesInReverse(Index, 4), 0)
	End Function

	Public Function GetUInt48(Index As Integer) As UInt64
		Dim HiWord As UInt16 = GetUInt16(Index)
		Dim LowDWord As UInt32 = GetUInt32(Index + 2)
		' A word read as 0x0001 followed by a double word read as 0x00000002 gives 0x000100000002.
		Return CULng(HiWord) << 32 Or LowDWord
	End Function

	Public Function GetUInt64(Index As Integer) As UInt64
		Return BitConverter.ToUInt64(GetBytesInReverse(Index, 8), 0)
	End Function

	Public Function GetInt64(Index As Integer) As Int64
		Return BitConverter.ToInt64(GetBytesInReverse(Index, 8), 0)
	End Function

	''' <summary>
	''' Each Parse method reads with its Get counterpart at ParseIndex and then advances the index
	''' by the field's width. If the read throws, ParseIndex is left unchanged.
	''' </summary>
	Public Function ParseBytes(ByRef ParseIndex As Integer, Length As Integer) As Byte()
		Dim Bytes() As Byte = GetBytes(ParseIndex, Length)
		ParseIndex += Length
		Return Bytes
	End Function

	Public Function ParseVersionLong(ByRef ParseIndex As Integer) As Byte()
		Dim Bytes() As Byte = GetVersionLong(ParseIndex)
		ParseIndex += 3
		Return Bytes
	End Function

	Public Function ParseVersionShort(ByRef ParseIndex As Integer) As Byte()
		Dim Bytes() As Byte = GetVersionShort(ParseIndex)
		ParseIndex += 2
		Return Bytes
	End Function

	Public Function ParseIPAdrs(ByRef ParseIndex As Integer) As UInt32
		Dim Value As UInt32 = GetIPAdrs(ParseIndex)
		ParseIndex += 4
		Return Value
	End Function

	Public Function ParseString(ByRef ParseIndex As Integer) As String
		Dim Value As String = GetString(ParseIndex)
		' Advances by the character count plus the terminator, which equals the byte count because
		' ASCII decoding gives one character per byte. With no terminator, GetString returns
		' Nothing and Value.Length throws.
		ParseIndex += Value.Length + 1
		Return Value
	End Function

	Public Function ParseBoolean(ByRef ParseIndex As Integer) As Boolean
		Dim Value As Boolean = GetBoolean(ParseIndex)
		ParseIndex += 1
		Return Value
	End Function

	Public Function ParseUInt8(ByRef ParseIndex As Integer) As Byte
		Dim Value As Byte = GetUInt8(ParseIndex)
		ParseIndex += 1
		Return Value
	End Function

	Public Function ParseInt8(ByRef ParseIndex As Integer) As SByte
		Dim Value As SByte = GetInt8(ParseIndex)
		ParseIndex += 1
		Return Value
	End Function

	Public Function ParseUInt16(ByRef ParseIndex As Integer) As UInt16
		Dim Value As UInt16 = GetUInt16(ParseIndex)
		ParseIndex += 2
		Return Value
	End Function

	Public Function ParseInt16(ByRef ParseIndex As Integer) As Int16
		Dim Value As Int16 = GetInt16(ParseIndex)
		ParseIndex += 2
		Return Value
	End Function

	Public Function ParseUInt24(ByRef ParseIndex As Integer) As UInt32
		Dim Value As UInt32 = GetUInt24(ParseIndex)
		ParseIndex += 3
		Return Value
	End Function

	Public Function ParseUInt32(ByRef ParseIndex As Integer) As UInt32
		Dim Value As UInt32 = GetUInt32(ParseIndex)
		ParseIndex += 4
		Return Value
	End Function

	Public Function ParseInt32(ByRef ParseIndex As Integer) As Int32
		Dim Value As Int32 = GetInt32(ParseIndex)
		ParseIndex += 4
		Return Value
	End Function

	Public Function ParseUInt48(ByRef ParseIndex As Integer) As UInt64
		Dim Value As UInt64 = GetUInt48(ParseIndex)
		ParseIndex += 6
		Return Value
	End Function

	Public Function ParseUInt64(ByRef ParseIndex As Integer) As UInt64
		Dim Value As UInt64 = GetUInt64(ParseIndex)
		ParseIndex += 8
		Return Value
	End Function

	Public Function ParseInt64(ByRef ParseIndex As Integer) As Int64
		Dim Value As Int64 = GetInt64(ParseIndex)
		ParseIndex += 8
		Return Value
	End Function

	Public Overrides Function ToString() As String
		Return String.Format("PayloadId: 0x{0:X4}, Data[{0}]: {1}", PayloadId, Utility.ArrayEx.AsString(mData, "X2", " "))
	End Function

	Protected Sub AppendAndReverse(Bytes() As Byte)
		Utility.ArrayEx.AppendAndReverse(Bytes, mData)
	End Sub

	Protected Function GetBytesInReverse(Index As Integer, Length As Integer) As Byte()
		Return Utility.ArrayEx.GetInReverse(mData, Index, Length)
	End Function

End Class
End Namespace
