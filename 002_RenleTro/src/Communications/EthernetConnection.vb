' Connects to a TCP endpoint and then receives continuously. Connect waits up to 1000 ms for the
' connection, raises the connected status and starts the first asynchronous receive. Each
' completion arrives in ReadCallback on another thread, which hands the bytes to OnDataRx and
' starts the next receive, so at most one receive is pending while the link is up. Send writes
' synchronously on the caller's thread through the same socket. The connection is reported lost by
' Disconnect, or when a receive returns zero bytes or an error code.
Imports System.Net.Sockets
Imports System.Net
Imports RenleTro.Logger

Namespace Communications
Public Class EthernetConnection
    Inherits ByteStreamIO
    ''' <summary>
    ''' One constant bounds three waits, each 1000 ms: the connect wait in Connect, and the socket's
    ''' synchronous send and receive timeouts.
    ''' </summary>
    Const CONNECT_TIMEOUT As Integer = 1000
    Private mConnectionSoc As Socket

    ' State object for reading client data asynchronously
    Private Class StateObject
        ''' <summary>
        ''' Each asynchronous receive asks for at most this many bytes, so one OnDataRx call carries
        ''' between 1 and 8192 bytes.
        ''' </summary>
        Public Const BufferSize As Integer = 8192

        ' Receive buffer.
        Public Buffer(BufferSize - 1) As Byte
        ' Client socket.
        Public workSocket As Socket = Nothing
    End Class

    Public Overrides ReadOnly Property IsConnected() As Boolean
        Get
            ' Returns False before the first Connect. After that it reflects the socket's
            ' Connected flag, which gives the state as of the most recent I/O operation.
            If mConnectionSoc Is Nothing Then Return False
            If mConnectionSoc.Connected Then Return True
            Return False
        End Get
    End Property

    Public Function Connect(ByVal IPAddress As String, ByVal Port As Integer) As Boolean
        Dim AsyncResult As System.IAsyncResult

        Try
            mConnectionSoc = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            mConnectionSoc.ReceiveTimeout = CONNECT_TIMEOUT
            mConnectionSoc.SendTimeout = CONNECT_TIMEOUT
            ' Turns off Nagle batching so that short writes go out at once instead of waiting to
            ' be combined.
            mConnectionSoc.NoDelay = True


            AsyncResult = mConnectionSoc.BeginConnect(IPAddress, Port, Nothing, Nothing)
            If Not AsyncResult Is Nothing Then
                ' Returns True once the connect finishes within 1000 ms, whether it succeeded or
                ' failed; False means the connect is still pending.
                Dim Success As Boolean = AsyncResult.AsyncWaitHandle.WaitOne(CONNECT_TIMEOUT, False)
                If Success Then
                    ' A refused or failed connect also completes; EndConnect throws for it.
                    mConnectionSoc.EndConnect(AsyncResult)
                    OnConnectionStatusChanged(True)
                    ' A fresh state object carries the buffer that ReadCallback gets back through
                    ' AsyncState.
                    Dim state As New StateObject
                    ' Begin receiving the data from the remote device.
                    mConnectionSoc.BeginReceive(state.Buffer, 0, StateObject.BufferSize, SocketFlags.None, _
                                     New AsyncCallback(AddressOf ReadCallback), state)
                    Return True
                Else
                    ' Closing first ends the pending connect, so EndConnect does not wait for the
                    ' system's own timeout; it then throws, and the Catch below returns False.
                    mConnectionSoc.Close()
                    mConnectionSoc.EndConnect(AsyncResult)
                    Return False
                End If
            Else
                ' No connection socket.
                mConnectionSoc.Close()
                Return False
            End If
        Catch ex As SocketException
            ' Reached when EndConnect reports a refused connection, or a timed-out one after the
            ' Close above; in both cases Connect returns False.
            AppLogger.LogMsg(LogLevel.Critical, "EthernetTCPIO.Connect - {0}", ex.Message)
            Return False
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "EthernetTCPIO.Connect - {0}", ex.Message)
            mConnectionSoc.Close()
            Return False
        End Try
    End Function

    Public Overrides Sub Disconnect()
        Try
            ' Shutdown before Close lets queued data go out and tells the peer the connection is
            ' ending. If Shutdown throws, for example on a socket that is not connected, Close and
            ' the status event are skipped and only the log entry remains.
            mConnectionSoc.Shutdown(SocketShutdown.Both)
            mConnectionSoc.Close()
            OnConnectionStatusChanged(False)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "EthernetTCPIO.Disconnect - {0}", ex.Message)
        End Try
    End Sub

    Public Overrides Function [Send](Buffer() As Byte, Size As Integer) As Boolean
        Try
            Dim bRet As Boolean = False
            ' This is a blocking send. It returns True only when the socket reports that all Size
            ' bytes were taken; a send that cannot finish within SendTimeout throws and comes back
            ' as False.
            If mConnectionSoc.Send(Buffer, Size, SocketFlags.None) = Size Then
                bRet = True
            Else
                bRet = False
            End If
            Return bRet
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "EthernetTCPIO.Send - {0}", ex.Message)
            Return False
        End Try
    End Function

    Private Sub ReadCallback(ByVal ar As System.IAsyncResult)
        Try
            ' After Disconnect closes the socket, the pending receive completes here; this check
            ' keeps the loop from starting another receive at that point.
            If mConnectionSoc.Connected Then
                ' Retrieve the state object and the handler socket
                ' from the asynchronous state object.

                Dim state As StateObject = TryCast(ar.AsyncState, StateObject)
                If (state IsNot Nothing) Then
                    ' Read data from the remote device.
                    Dim ErrCode As SocketError
                    Dim bytesRead As Integer = mConnectionSoc.EndReceive(ar, ErrCode)
                    ' Zero bytes with Success means the peer closed its side, so the loop stops
                    ' and the connection is reported lost.
                    If bytesRead > 0 And ErrCode = SocketError.Success Then
                        Me.OnDataRx(state.Buffer, bytesRead)
                        ' The filled array goes to OnDataRx and a new one replaces it, so a
                        ' handler that keeps the received array does not see it overwritten by the
                        ' next receive.
                        state.Buffer = New Byte(StateObject.BufferSize) {}
                        mConnectionSoc.BeginReceive(state.Buffer, 0, StateObject.BufferSize, SocketFlags.None, New AsyncCallback(AddressOf ReadCallback), state)
                    Else
                        OnConnectionStatusChanged(False)
                    End If
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "EthernetTCPIO.ReadCallback - {0}", ex.Message)
        End Try
    End Sub


End Class
End Namespace
