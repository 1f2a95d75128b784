' Models one frame of the StxE2 serial protocol, both for building outgoing frames and for parsing
' incoming ones. The header byte selects one of four layouts. Only STANDARD and NOTSECURED carry
' an address byte, then all carry a frame id and a length byte, and only STANDARD and NOTADDRESSED
' end in a 16-bit CRC. GetFrameBytes writes the fields in that order, and Parse reads them back
' from the front of a receive buffer and trims what it consumed. Both use CalcCRC over the bytes
' after the header. Data is held as a list of byte blocks, because a length byte of 0xFF marks
' variable framing where each block carries its own length.
Imports System.Text
Imports RenleTro.Utility

Namespace RFID.DalmeLix
Public Class StxE2Frame

  Public Enum StxE2FrameType As Byte
    STANDARD = 2
    NOTSECURED = 6
    NOTADDRESSED = 14
    FASTMODE = 30
  End Enum

  ''' <summary>
  ''' Overhead bytes with no data: STANDARD is header, address, id, length and two CRC bytes (6).
  ''' NOTSECURED drops the CRC (4). NOTADDRESSED drops the address (5). FASTMODE drops both (3).
  ''' </summary>
  Private Const MINFRAMELENGTH_0 As Integer = 6
  Private Const MINFRAMELENGTH_1 As Integer = 4
  Private Const MINFRAMELENGTH_2 As Integer = 5
  Private Const MINFRAMELENGTH_3 As Integer = 3

  Public Const MAX_STRING_LENGTH As Integer = 100

#Region "Properties"

  Public ReadOnly Property MinimumFrameLength As Integer
    Get
      ' A header byte outside the enum gives 0, so no length check in Parse applies to it; Parse
      ' rejects such headers before this is read.
      Select Case Me.FrameType
        Case StxE2FrameType.STANDARD
          Return MINFRAMELENGTH_0
        Case StxE2FrameType.NOTSECURED
          Return MINFRAMELENGTH_1
        Case StxE2FrameType.NOTADDRESSED
          Return MINFRAMELENGTH_2
        Case StxE2FrameType.FASTMODE
          Return MINFRAMELENGTH_3
      End Select
      Return 0
    End Get
  End Property

  Public ReadOnly Property HeaderLength As Integer
    Get
      ' Counts the fixed bytes before the data: four with an address byte, three without.
      Select Case CType(mHeader, StxE2FrameType)
        Case StxE2FrameType.STANDARD
          Return 4
        Case StxE2FrameType.NOTSECURED
          Return 4
        Case StxE2FrameType.NOTADDRESSED
          Return 3
        Case StxE2FrameType.FASTMODE
          Return 3
      End Select
      Return 0
    End Get
  End Property

  ''' <summary>
  ''' FrameType and Header share mHeader, so setting either one changes the other.
  ''' </summary>
  Public Property FrameType As StxE2FrameType
    Get
      Return CType(mHeader, StxE2FrameType)
    End Get
    Set(ByVal value As StxE2FrameType)
      mHeader = value
    End Set
  End Property
  Protected mHeader As Byte

  Public Property Header As Byte
    Get
      Return mHeader
    End Get
    Set(ByVal value As Byte)
      mHeader = value
    End Set
  End Property

  Public Property Adrs As Byte
    Get
      Return mAdrs
    End Get
    Set(ByVal value As Byte)
      mAdrs = value
    End Set
  End Property
  Protected mAdrs As Byte = 0

  Public Property FrameId As Byte
    Get
      Return mFrameId
    End Get
    Set(ByVal value As Byte)
      mFrameId = value
    End Set
  End Property
  Protected mFrameId As Byte = 0

  Public Property IsVariableLength As Boolean
    Get
      Return mIsVariableLength
    End Get
    Set(ByVal value As Boolean)
      mIsVariableLength = value
    End Set
  End Property
  Protected mIsVariableLength As Boolean = False

  Public ReadOnly Property Data As List(Of Byte())
    Get
      Return mData
    End Get
  End Property
  Protected mData As New List(Of Byte())

  Public ReadOnly Property DataLen As Byte
    Get
      Dim l As Integer = 0
      If mData IsNot Nothing Then
        For Each p As Byte() In mData
          l += p.Length
        Next

      End If
      Return l
    End Get
  End Property

  ''' <summary>
  ''' Example of a fixed frame: STANDARD with 3 data bytes is 6 + 3 = 9 bytes. Example of a variable
  ''' frame: STANDARD with blocks of 2 and 1 bytes is 6 + 3 + 2 + 1 = 12 bytes.
  ''' </summary>
  Public ReadOnly Property FrameLength As Integer
    Get
      If mIsVariableLength Then
        ' Each block has its own length byte, and a 0xFF byte ends the blocks.
        Return MinimumFrameLength + DataLen + mData.Count + 1
      Else
        Return MinimumFrameLength + DataLen
      End If
    End Get
  End Property

#End Region

#Region "Public methods"

  Public Sub New()
  End Sub

  Public Sub New(ByVal Header As Byte)
    mHeader = Header
  End Sub

  ''' <summary>
  ''' Copies header, address, id and the block list into a new list that refers to the same block
  ''' arrays. IsVariableLength is not copied and stays False.
  ''' </summary>
  Public Sub New(ByVal Frame As StxE2Frame)
    mHeader = Frame.Header
    mAdrs = Frame.Adrs
    mFrameId = Frame.FrameId
    SetData(Frame.Data)
  End Sub

  ''' <summary>
  ''' Each SetData overload replaces the block list rather than appending to it.
  ''' </summary>
  Public Sub SetData(ByVal Data As Byte())
    mData = New List(Of Byte())
    mData.Add(Data)
  End Sub

  Public Sub SetData(ByVal Data As List(Of Byte()))
    mData = New List(Of Byte())
    mData.AddRange(Data)
  End Sub

  ''' <summary>
  ''' Copies the first Length bytes so the frame does not keep the caller's array.
  ''' </summary>
  Public Sub SetData(ByVal Data As Byte(), ByVal Length As Integer)
    Dim newdata As Byte() = New Byte(0 To Length - 1) {}
    Array.Copy(Data, newdata, Length)
    SetData(newdata)
  End Sub

  Public Sub SetData(ByVal Data As Byte(), ByVal Index As Integer, ByVal Length As Integer)
    Dim newdata As Byte() = New Byte(0 To Length - 1) {}
    Array.Copy(Data, Index, newdata, 0, Length)
    SetData(newdata)
  End Sub

  ''' <summary>
  ''' Gives the caller a new list, so adding or removing blocks in it leaves mData unchanged.
  ''' </summary>
  Public Sub GetData(ByRef Bytes As List(Of Byte()))
    Bytes = New List(Of Byte())
    Bytes.AddRange(mData)
  End Sub

#End Region

#Region "Serialize Methods"

  ''' <summary>
  ''' The buffer is sized by FrameLength, and the fields are then written in place, so the CRC slots
  ''' must be the last two bytes.
  ''' </summary>
  Public Function GetFrameBytes() As Byte()

    Dim idx As Integer = 0
    Dim buffer As Byte() = New Byte(0 To Me.FrameLength - 1) {}
    buffer(0) = mHeader

    Select Case FrameType

      Case StxE2FrameType.STANDARD, StxE2FrameType.NOTSECURED

        buffer(1) = mAdrs
        buffer(2) = mFrameId
        ' The length byte holds the total of all blocks, as DataLen sums them.
        buffer(3) = DataLen
        idx = 4
        For Each b As Byte() In mData
          Array.Copy(b, 0, buffer, idx, b.Length)
          idx += b.Length
        Next

        ' The CRC covers the bytes from index 1 up to, but not including, the last two. The header
        ' and the CRC slots are left out. For a 9-byte frame that is bytes 1 to 6. A NOTSECURED
        ' frame has no CRC.
        If FrameType = StxE2FrameType.STANDARD Then
          ' The CRC bytes are put high byte first, which is the order Parse reads them back in.
          ArrayEx.PutInReverse(BitConverter.GetBytes(CalcCRC(buffer, 1, buffer.Length - 2)), buffer, buffer.Length - 2)
        End If

      Case StxE2FrameType.NOTADDRESSED, StxE2FrameType.FASTMODE

        buffer(1) = mFrameId
        buffer(2) = DataLen
        idx = 3
        For Each b As Byte() In mData
          Array.Copy(b, 0, buffer, idx, b.Length)
          idx += b.Length
        Next

        ' A FASTMODE frame has no CRC.
        If FrameType = StxE2FrameType.NOTADDRESSED Then
          ' Same CRC rule as the addressed layout: it starts at the frame id in byte 1 and ends at
          ' the last data byte.
          ArrayEx.PutInReverse(BitConverter.GetBytes(CalcCRC(buffer, 1, buffer.Length - 2)), buffer, buffer.Length - 2)
        End If

    End Select
    Return buffer
  End Function

  Public Overrides Function ToString() As String

    Dim s As String = Nothing
    Select Case CType(mHeader, StxE2FrameType)
      Case StxE2FrameType.STANDARD, StxE2FrameType.NOTSECURED
        s = String.Format("Hdr:{0:x2}, Adrs:{1:x2}, Id:{2:x2}, Dlen:{3:x2}", mHeader, mAdrs, FrameId, DataLen)
      Case StxE2FrameType.NOTADDRESSED, StxE2FrameType.FASTMODE
        s = String.Format("Hdr:{0:x2}, Id:{1:x2}, Dlen:{2:x2}", mHeader, FrameId, DataLen)
      Case Else
        s = String.Format("Hdr:{0:x2}, Adrs:{1:x2}, Id:{2:x2}, Dlen:{3:x2}", mHeader, mAdrs, FrameId, DataLen)
    End Select

    If mData IsNot Nothing Then
      ' Several blocks are each followed by a line break, while a single block is appended on the
      ' same line as the header fields.
      If mData.Count > 1 Then
        For Each b As Byte() In mData
          s &= ArrayEx.AsString(b, "X2", " ") & vbCrLf
        Next
      ElseIf mData.Count = 1 Then
        s &= ArrayEx.AsString(mData(0), "X2", " ")
      End If
    End If

    Return s

  End Function

  Public Shared Function CalcCRC(ByVal Bytes As Byte()) As UShort
    Return CalcCRC(Bytes, 0, Bytes.Length)
  End Function

  Public Shared Function CalcCRC(ByVal Bytes As Byte(), ByVal Length As Integer) As UShort
    Return CalcCRC(Bytes, 0, Length)
  End Function

  ''' <summary>
  ''' A bitwise CRC-16 over the reflected CCITT polynomial (0x8408 is 0x1021 bit-reversed), starting
  ''' at 0 with no final XOR. The loop runs from Index to Length - 1, so Length is an exclusive end
  ''' index, not a count: Index 1 with Length 7 covers bytes 1 to 6. Worked example: the single byte
  ''' 0x01 gives 0x1189.
  ''' </summary>
  Public Shared Function CalcCRC(ByVal Bytes As Byte(), ByVal Index As Integer, ByVal Length As Integer) As UShort
    Dim CRC As Integer = &H0

    For i As Integer = Index To Length - 1
      CRC = (CRC Xor Bytes(i))
      For j As Integer = 0 To 7
        If Convert.ToBoolean((CRC And &H1)) Then
          CRC = ((CRC >> 1) Xor &H8408)
        Else
          CRC = (CRC >> 1)
        End If
      Next
    Next

    Return CUShort(CRC)

  End Function

#End Region

#Region "Deserialize Methods"

  ''' <summary>
  ''' Any exception gives Nothing, and Bytes is left unchanged, because it is reassigned only after
  ''' a successful parse, an unknown header or a wrong CRC.
  ''' </summary>
  Public Shared Function TryParse(ByRef Bytes As Byte()) As StxE2Frame
    Try
      Return Parse(Bytes)
    Catch
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' There are three outcomes. A complete frame is returned and cut from the front of Bytes. An
  ''' incomplete frame returns Nothing and leaves Bytes untouched for the next chunk. An unknown
  ''' header or a bad CRC returns Nothing and empties Bytes.
  ''' </summary>
  Public Shared Function Parse(ByRef Bytes As Byte()) As StxE2Frame

    If Bytes Is Nothing OrElse Bytes.Length = 0 Then
      Return Nothing
    End If

    If Not [Enum].IsDefined(GetType(StxE2FrameType), Bytes(0)) Then
      Bytes = {}
      Return Nothing
    End If

    Dim frame As New StxE2Frame(Bytes(0))
    ' This length check comes before any field is read, so the address, id and length reads stay
    ' inside the array.
    If Bytes.Length < frame.MinimumFrameLength Then
      Return Nothing
    End If

    Dim i As Integer = 1 ' index of next byte
    Select Case frame.FrameType
      Case StxE2FrameType.STANDARD, StxE2FrameType.NOTSECURED
        frame.Adrs = Bytes(i)
        i += 1
      Case StxE2FrameType.NOTADDRESSED, StxE2FrameType.FASTMODE
        'no address byte in frame
    End Select
    frame.FrameId = Bytes(i)
    i += 1

    ' A length byte of 0xFF switches to variable framing; any other value is the plain data
    ' length.
    Dim DataLen As Integer = Bytes(i)
    i += 1

    Dim DataLen2 As Integer = 0

    If DataLen <> &HFF Then

      frame.IsVariableLength = False

      ' Bytes.Length minus the overhead is the room left for data and CRC. For example, STANDARD
      ' with length 3 needs at least 9 bytes.
      If DataLen > (Bytes.Length - frame.MinimumFrameLength) Then
        Return Nothing
      End If
      frame.SetData(Bytes, i, DataLen)

    Else

      frame.IsVariableLength = True

      Dim foundEom As Boolean = False
      Dim tempList As New List(Of Byte())

      ' Each block is a length byte followed by that many bytes, and a 0xFF length ends the list.
      ' For example, 02 AA BB 01 CC FF gives the blocks {AA BB} and {CC}.
      While i <= Bytes.Length - 1
        DataLen2 = Bytes(i)
        If DataLen2 = &HFF Then
          frame.SetData(tempList)
          foundEom = True
          Exit While
        End If
        ' The block would run past the end of the buffer, so the frame is not complete yet.
        If Bytes.Length < i + 1 + DataLen2 Then
          Return Nothing
        End If
        Dim tmp As Byte() = New Byte(0 To DataLen2 - 1) {}
        Array.Copy(Bytes, i + 1, tmp, 0, DataLen2)
        tempList.Add(tmp)
        i += (DataLen2 + 1)
      End While

      ' No terminator has arrived yet, so Parse waits for more bytes.
      If Not foundEom Then
        Return Nothing
      End If

    End If

    ' A STANDARD or NOTADDRESSED frame whose CRC (high byte first) does not match its bytes was
    ' corrupted on the line; it is dropped with the whole buffer, as an unknown header is.
    If frame.FrameType = StxE2FrameType.STANDARD OrElse frame.FrameType = StxE2FrameType.NOTADDRESSED Then
      ' The received CRC is read as high byte then low byte. If the two CRC bytes of a variable
      ' frame have not arrived, this read throws, and TryParse returns Nothing with the buffer
      ' kept.
      If (CInt(Bytes(frame.FrameLength - 2)) << 8 Or Bytes(frame.FrameLength - 1)) <> CalcCRC(Bytes, 1, frame.FrameLength - 2) Then
        Bytes = {}
        Return Nothing
      End If
    End If

    ' The bytes after the frame move to a new array, and because Bytes is ByRef the caller sees
    ' the trimmed buffer. For example, a 12-byte buffer holding a 9-byte frame leaves 3 bytes.
    Dim newLen As Integer = Bytes.Length - frame.FrameLength
    Dim newdata As Byte() = New Byte(0 To newLen - 1) {}
    Array.Copy(Bytes, frame.FrameLength, newdata, 0, newLen)
    Bytes = newdata
    Return frame

  End Function

#End Region

End Class
End Namespace
