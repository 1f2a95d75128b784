' Talks to a reader over an Ethernet or serial link using StxE2Frame framing. A connect call first
' drops any earlier link and clears the receive buffer, then subscribes OnRxBytes to the new
' connection's DataRx event. TxCommand resets the shared receive signal and sends a copy of the
' frame. OnRxBytes collects incoming bytes, parses whole frames out of them and stores each one in
' mRxEventA, where RxResponse waits for it. A command is therefore expected to be followed by
' TxCommand and then RxResponse, in that order.
Imports RenleTro.Communications
Imports RenleTro.Utility
Imports System.IO.Ports

Namespace RFID.DalmeLix
Public Class StxE2

  ''' <summary>
  ''' Stays False until a connect method has assigned a connection; after that it reflects the
  ''' connection's own state.
  ''' </summary>
  Public ReadOnly Property IsConnected As Boolean
    Get
      If mConnectionManager Is Nothing Then
        Return False
      Else
        Return mConnectionManager.IsConnected
      End If
    End Get
  End Property

  Public Sub ConnectEthernet(ByVal IPAddress As String, Optional ByVal Port As Integer = 4000)

    ' Disconnecting first detaches OnRxBytes from the old link, so its bytes can't mix into the
    ' new stream. Clearing mBuffer drops leftovers of a partial frame from the previous link.
    Me.Disconnect()
    mBuffer = {}

    Dim cm As New EthernetConnection
    mConnectionManager = cm
    ' The handler is attached before Connect, so bytes that arrive as soon as the link opens still
    ' reach OnRxBytes.
    AddHandler mConnectionManager.DataRx, AddressOf OnRxBytes
    cm.Connect(IPAddress, Port)

  End Sub

  Public Sub ConnectSerial(ByVal ComPort As String, Optional ByVal BaudRate As Integer = 115200, Optional ByVal Parity As System.IO.Ports.Parity = IO.Ports.Parity.None, Optional ByVal DataBits As Integer = 8, Optional ByVal StopBits As System.IO.Ports.StopBits = IO.Ports.StopBits.One)

    Me.Disconnect()
    mBuffer = {}

    Dim cm As New SerialConnection
    mConnectionManager = cm
    AddHandler mConnectionManager.DataRx, AddressOf OnRxBytes
    cm.Connect(ComPort, BaudRate, Parity, DataBits, StopBits)

  End Sub

  ''' <summary>
  ''' mConnectionManager is kept after disconnecting, so IsConnected asks the closed connection
  ''' rather than returning False from the Nothing check.
  ''' </summary>
  Public Sub Disconnect()

    If mConnectionManager IsNot Nothing Then
      RemoveHandler mConnectionManager.DataRx, AddressOf OnRxBytes
      mConnectionManager.Disconnect()
    End If

  End Sub

  ''' <summary>
  ''' Resetting the event before sending keeps a frame left from an earlier command from satisfying
  ''' the next RxResponse. Any exception, including a send with no connection yet, ends in False.
  ''' </summary>
  Public Function TxCommand(ByVal Frame As StxE2Frame) As Boolean

    Try

      mRxEventA.Event.Reset()

      Dim _Frame As New StxE2Frame(Frame)
      LogDbugCommTx("TxFrame:", _Frame)

      Dim frameBytes As Byte() = _Frame.GetFrameBytes
      Return Me.mConnectionManager.Send(frameBytes, frameBytes.Length)

    Catch
    End Try

    Return False
  End Function

  ''' <summary>
  ''' Timeout is in milliseconds, and -1 waits without limit; Nothing is returned on timeout. The
  ''' event is manual-reset, so it stays signalled, and repeated calls return the same frame until
  ''' the next TxCommand resets it.
  ''' </summary>
  Public Function RxResponse(Optional ByVal Timeout As Integer = -1) As StxE2Frame
    If mRxEventA.Event.WaitOne(Timeout, False) Then
      Return mRxEventA.RxFrame
    End If
    Return Nothing
  End Function

  Private Sub OnRxBytes(ByVal CommManager As ByteStreamIO, ByVal Bytes As Byte(), ByVal ByteCount As Integer)

    ' TryParse removes each parsed frame from bytecollector. It returns Nothing and leaves the
    ' bytes in place while a frame is still incomplete. It empties them when the header byte is
    ' unknown or the CRC does not match.
    Dim bytecollector As Byte() = ArrayEx.Join(mBuffer, mBuffer.Length, Bytes, ByteCount)
    ' When one chunk holds several frames, each is stored in turn and only the last remains in
    ' RxFrame.
    Do While bytecollector.Length > 0

      Dim frame As StxE2Frame = StxE2Frame.TryParse(bytecollector)
      If frame Is Nothing Then
        Exit Do
      End If

      LogDbugCommRx("RxFrame:", frame)
      mRxEventA.Set(frame)

    Loop

    ' Keeps the bytes of a frame that is not yet complete, so the next DataRx chunk is appended to
    ' them.
    mBuffer = bytecollector

  End Sub

  Private Shared Sub LogDbugCommTx(ByVal Msg As String, ByVal Frame As StxE2Frame)
  End Sub

  Private Shared Sub LogDbugCommRx(ByVal Msg As String, ByVal Frame As StxE2Frame)
  End Sub

  ''' <summary>
  ''' Set stores the frame before signalling, so a thread woken by WaitOne reads the new frame
  ''' rather than the old one.
  ''' </summary>
  Public Class RxPayloadEvent
    Public [Event] As System.Threading.ManualResetEvent = New System.Threading.ManualResetEvent(False)
    Public RxFrame As StxE2Frame = Nothing
    Public Sub [Set](ByVal RxFrame As StxE2Frame)
      Me.RxFrame = RxFrame
      Me.Event.Set()
    End Sub
  End Class

  Private mConnectionManager As ByteStreamIO
  ''' <summary>
  ''' Holds the unparsed tail between DataRx calls; it starts empty because Join reads its Length.
  ''' </summary>
  Private mBuffer As Byte() = {}
  Private mRxEventA As RxPayloadEvent = New RxPayloadEvent

End Class
End Namespace
