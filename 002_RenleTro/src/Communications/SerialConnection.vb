' Wraps one serial port: Connect opens it with the given line settings, a 1000 ms write timeout
' and a 1500 ms read timeout, then reports the connection as up. RaiseDataReceived is the single
' intake path, reading whatever bytes are waiting into an array of exactly that size for OnDataRx.
' Send clears unread input and then writes synchronously. Disconnect closes the port, which also
' ends the polling thread where one runs.
Imports System.IO.Ports
Imports RenleTro.Logger

Namespace Communications
''' <summary>
''' Serial port implementation of ByteStreamIO. Bytes arriving on the port are passed up through
''' OnDataRx from the port's DataReceived event (polled on Mono, which never raises it).
''' </summary>
Public Class SerialConnection
    Inherits ByteStreamIO
    Const WRITE_TIMEOUT As Integer = 1000 'Time to wait for data to transfer
    Const READ_TIMEOUT As Integer = 1500 'Time to wait for data

    Private mSerialPort As SerialPort


    Public Overrides ReadOnly Property IsConnected() As Boolean
        Get
            Return mSerialPort IsNot Nothing AndAlso mSerialPort.IsOpen
        End Get
    End Property

    Public Function Connect(ByVal ComPort As String, ByVal BaudRate As Integer, ByVal Parity As Parity, ByVal DataBits As Integer, ByVal StopBits As StopBits) As Boolean
        Try
            mSerialPort = New SerialPort(ComPort, BaudRate, Parity, DataBits, StopBits)
            mSerialPort.ReadTimeout = READ_TIMEOUT
            mSerialPort.WriteTimeout = WRITE_TIMEOUT
            mSerialPort.Open()
            AddHandler mSerialPort.DataReceived, AddressOf RaiseDataReceived
            ' Mono never raises DataReceived, so there a background thread polls the same handler.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then
                ' The loop tests this captured port, so the thread ends once that port is closed,
                ' for example by Disconnect.
                Dim port As SerialPort = mSerialPort
                Dim poll As New System.Threading.Thread(Sub()
                                                            While port.IsOpen
                                                                ' RaiseDataReceived ignores both of its arguments,
                                                                ' so Nothing is passed as the event data. The 5 ms
                                                                ' sleep keeps the poll from spinning and delays
                                                                ' handling of arriving bytes by roughly that long.
                                                                RaiseDataReceived(port, Nothing)
                                                                System.Threading.Thread.Sleep(5)
                                                            End While
                                                        End Sub)
                poll.IsBackground = True
                poll.Start()
            End If
            OnConnectionStatusChanged(True)
            Return True
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "SerialPortIO.Connect - {0}", ex.Message)
            Return False
        End Try
    End Function

    Public Overrides Sub Disconnect()
        Try
            mSerialPort.Close()
            OnConnectionStatusChanged(False)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "SerialPortIO.Disconnect - {0}", ex.Message)
        End Try
    End Sub

    Public Overrides Function [Send](Buffer() As Byte, Size As Integer) As Boolean
        Try
            ' Unread received bytes are dropped before writing, so data read after this Send holds
            ' only what arrived after the discard.
            mSerialPort.DiscardInBuffer()
            mSerialPort.DiscardInBuffer()
            ' The write blocks until done; if it takes longer than 1000 ms a timeout is thrown and
            ' Send returns False.
            mSerialPort.Write(Buffer, 0, Size)
            Return True
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "SerialPortIO.Send - {0}", ex.Message)
            Return False
        End Try
    End Function

    Private Sub RaiseDataReceived(sender As Object, e As SerialDataReceivedEventArgs)
        Dim NumBytes As Integer
        Dim RxBuf() As Byte
        Try
            ' BytesToRead is sampled once. With 12 bytes waiting, a 12-byte array is filled and
            ' passed on as (RxBuf, 12); with none waiting, nothing is raised.
            NumBytes = mSerialPort.BytesToRead
            If NumBytes > 0 Then
                ReDim RxBuf(NumBytes - 1)
                mSerialPort.Read(RxBuf, 0, NumBytes)
                MyBase.OnDataRx(RxBuf, NumBytes)
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "SerialPortIO.RaiseDataReceived - {0}", ex.Message)
        End Try
    End Sub

End Class
End Namespace
