' Talks to a reader over an Ethernet or serial link by wrapping payloads in StxNGFrame. Connecting
' drops any earlier link, clears the receive buffer and subscribes OnRxBytes to the connection's
' DataRx event. TxCommand resets the shared receive signal and sends the frame, logging any
' failure as critical. OnRxBytes parses received bytes into frames and signals mRxEventA.
' RxResponse waits on that signal and returns the payload of the last frame stored.
Imports RenleTro.Logger
Imports RenleTro.Communications
Imports RenleTro.Utility
Imports System.IO.Ports

Namespace RFID.DalmeLix
Public Class StxNG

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

    ' Disconnecting first detaches the old handler, and clearing mBuffer drops a partial frame
    ' from the previous link.
    Me.Disconnect()
    mBuffer = {}

    Dim ec As New EthernetConnection
    mConnectionManager = ec
    AddHandler mConnectionManager.DataRx, AddressOf OnRxBytes
    ec.Connect(IPAddress, Port)

  End Sub

  Public Sub ConnectSerial(ByVal ComPort As String, Optional ByVal BaudRate As Integer = 115200, Optional ByVal Parity As System.IO.Ports.Parity = IO.Ports.Parity.None, Optional ByVal DataBits As Integer = 8, Optional ByVal StopBits As System.IO.Ports.StopBits = IO.Ports.StopBits.One)

    Me.Disconnect()
    mBuffer = {}

    Dim ec As New SerialConnection
    mConnectionManager = ec
    AddHandler mConnectionManager.DataRx, AddressOf OnRxBytes
    ec.Connect(ComPort, BaudRate, Parity, DataBits, StopBits)

  End Sub

  Public Sub Disconnect()

    If mConnectionManager IsNot Nothing Then
      RemoveHandler mConnectionManager.DataRx, AddressOf OnRxBytes
      mConnectionManager.Disconnect()
    End If

  End Sub

  Public Function TxCommand(ByVal Payload As StxNGPayload) As Boolean
    ' Without an address argument, commands go out with address 0.
    Return Me.TxCommand(0, Payload)
  End Function

  Public Function TxCommand(ByVal Adrs As Byte, ByVal Payload As StxNGPayload) As Boolean

    Try

      ' The event is reset before sending, so a response left from an earlier command cannot
      ' satisfy the next RxResponse.
      mRxEventA.Event.Reset()

      Dim Frame As New StxNGFrame(Adrs, Payload)
      LogDbugCommTx("TxFrame:", Frame)

      Dim frameBytes As Byte() = Frame.GetFrameBytes
      Return Me.mConnectionManager.Send(frameBytes, frameBytes.Length)

    Catch ex As Exception
      ' Any failure, including sending before a connection exists, is logged with its message and
      ' then yields False.
      AppLogger.LogMsg(LogLevel.Critical, "Error tx payload: {0}", ex.Message)
    End Try

    Return False

  End Function

  ''' <summary>
  ''' Timeout is in milliseconds, and -1 waits without limit. The manual-reset event stays
  ''' signalled, so repeated calls return the payload of the same frame until the next TxCommand.
  ''' </summary>
  Public Function RxResponse(Optional ByVal Timeout As Integer = -1) As StxNGPayload
    If mRxEventA.Event.WaitOne(Timeout, False) Then
      Return mRxEventA.RxFrame.GetPayload
    End If
    Return Nothing
  End Function

  Private Sub OnRxBytes(ByVal CommManager As ByteStreamIO, ByVal Bytes As Byte(), ByVal ByteCount As Integer)

    ' Appends the new chunk to leftover bytes. The loop stops when TryParse returns Nothing, and
    ' whatever remains in bytecollector is kept for the next chunk.
    Dim bytecollector As Byte() = ArrayEx.Join(mBuffer, mBuffer.Length, Bytes, ByteCount)
    Do While bytecollector.Length > 0

      Dim frame As StxNGFrame = StxNGFrame.TryParse(bytecollector)
      If frame Is Nothing Then
        Exit Do
      End If

      LogDbugCommRx("RxFrame:", frame)
      ' With several frames in one chunk, only the last stays in RxFrame.
      mRxEventA.Set(frame)

    Loop

    mBuffer = bytecollector

  End Sub

  Private Shared Sub LogDbugCommTx(ByVal Msg As String, ByVal Frame As StxNGFrame)
  End Sub

  Private Shared Sub LogDbugCommRx(ByVal Msg As String, ByVal Frame As StxNGFrame)
  End Sub

  Friend Class RxFrameEvent
    Public [Event] As System.Threading.ManualResetEvent = New System.Threading.ManualResetEvent(False)
    Public RxFrame As StxNGFrame = Nothing
    ''' <summary>
    ''' The frame is stored before the event is set, so a woken RxResponse reads the new frame.
    ''' </summary>
    Public Sub [Set](ByVal RxFrame As StxNGFrame)
      Me.RxFrame = RxFrame
      Me.Event.Set()
    End Sub
  End Class

  Private mConnectionManager As ByteStreamIO
  ''' <summary>
  ''' Starts empty because OnRxBytes reads its Length before any data has arrived.
  ''' </summary>
  Private mBuffer As Byte() = {}
  Private mRxEventA As RxFrameEvent = New RxFrameEvent

End Class
End Namespace
