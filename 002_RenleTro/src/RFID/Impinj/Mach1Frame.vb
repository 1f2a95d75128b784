Imports RenleTro.Utility

Namespace RFID.Impinj

    ''' <summary>
    ''' One Mach1 message: start of frame (&amp;HEE), message type byte (category in the low four
    ''' bits, notification flag), message id, payload length (UInt16, big-endian), payload.
    ''' </summary>
    Public Class Mach1Frame

        Public Const StartOfFrame As Byte = &HEE
        Public Const HeaderLength As Integer = 5
        Public Const MaxDataLength As Integer = 1023
        ''' <summary>Set in the message type byte of a notification; clear in commands and responses.</summary>
        Public Const NotificationFlag As Byte = &H20

        Private mType As Byte
        Private mMID As Byte
        Private mData As Byte()

        Public Sub New(ByVal Category As CommandSetCodes, ByVal Command As ManagementCmdCodes, Optional ByVal Data As Byte() = Nothing)
            Me.New(CByte(Category), CByte(Command), Data)
        End Sub

        Public Sub New(ByVal Category As CommandSetCodes, ByVal Command As OperationCmdCodes, Optional ByVal Data As Byte() = Nothing)
            Me.New(CByte(Category), CByte(Command), Data)
        End Sub

        Private Sub New(ByVal MessageType As Byte, ByVal MID As Byte, ByVal Data As Byte())
            If Data Is Nothing Then Data = New Byte() {}
            If Data.Length > MaxDataLength Then Throw New ArgumentException(String.Format("Data must be {0} bytes or less", MaxDataLength))
            mType = MessageType
            mMID = MID
            mData = Data
        End Sub

        Public ReadOnly Property Data() As Byte()
            Get
                Return mData
            End Get
        End Property

        Public ReadOnly Property Category() As CommandSetCodes
            Get
                Return CType(mType And &HF, CommandSetCodes)
            End Get
        End Property

        Public ReadOnly Property MID() As Byte
            Get
                Return mMID
            End Get
        End Property

        ''' <summary>Message type byte and message id as sent; a response and its command share it.</summary>
        Public ReadOnly Property Header() As UInt16
            Get
                Return CUShort((CUShort(mType) << 8) Or mMID)
            End Get
        End Property

        ''' <summary>Category and message id, without the notification flag.</summary>
        Public ReadOnly Property MessageId() As UInt16
            Get
                Return Mach1Misc.BuildFrameHeader(Category, mMID)
            End Get
        End Property

        Public ReadOnly Property IsResponse() As Boolean
            Get
                Return (mType And NotificationFlag) = 0
            End Get
        End Property

        Public Function GetFrameBytes() As Byte()
            Dim bytes(HeaderLength + mData.Length - 1) As Byte
            bytes(0) = StartOfFrame
            bytes(1) = mType
            bytes(2) = mMID
            bytes(3) = CByte(mData.Length >> 8)
            bytes(4) = CByte(mData.Length And &HFF)
            Array.Copy(mData, 0, bytes, HeaderLength, mData.Length)
            Return bytes
        End Function

        ''' <summary>
        ''' Takes the first whole frame off the front of Buffer and returns it. Bytes before a start
        ''' of frame are dropped. Returns Nothing, leaving the incomplete frame in Buffer, when no
        ''' whole frame is there yet.
        ''' </summary>
        Public Shared Function TryParse(ByRef Buffer As Byte()) As Mach1Frame
            Dim start As Integer = Array.IndexOf(Buffer, StartOfFrame)
            If start < 0 Then
                Buffer = New Byte() {}
                Return Nothing
            End If

            If Buffer.Length - start < HeaderLength Then
                Buffer = ArrayEx.GetSubset(Buffer, start, Buffer.Length - start)
                Return Nothing
            End If

            Dim length As Integer = (CInt(Buffer(start + 3)) << 8) Or Buffer(start + 4)
            If Buffer.Length - start < HeaderLength + length Then
                Buffer = ArrayEx.GetSubset(Buffer, start, Buffer.Length - start)
                Return Nothing
            End If

            Dim frame As New Mach1Frame(Buffer(start + 1), Buffer(start + 2), ArrayEx.GetSubset(Buffer, start + HeaderLength, length))
            Dim used As Integer = start + HeaderLength + length
            Buffer = ArrayEx.GetSubset(Buffer, used, Buffer.Length - used)
            Return frame
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("Mach1Frame {0:X4} [{1}]", Header, BitConverter.ToString(mData))
        End Function

    End Class

End Namespace
