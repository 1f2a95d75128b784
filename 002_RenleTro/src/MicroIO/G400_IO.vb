Imports System.Xml
Imports RenleTro.Logger
Imports RenleTro.Threading

Namespace MicroIO

''' <summary>
''' One input change reported by the I/O board. State 0 means the input is active. Index and State
''' both &amp;HFF mean several inputs changed at once: bit n of InputRegister is then the state of
''' input n.
''' </summary>
Public Class InputChange
    Private mIndex As Byte
    Private mState As Byte
    Private mInputRegister As Integer

    Public Sub New(ByVal Index As Byte, ByVal State As Byte, ByVal InputRegister As Integer)
        mIndex = Index
        mState = State
        mInputRegister = InputRegister
    End Sub

    Public ReadOnly Property Index() As Byte
        Get
            Return mIndex
        End Get
    End Property

    Public ReadOnly Property State() As Byte
        Get
            Return mState
        End Get
    End Property

    Public ReadOnly Property InputRegister() As Integer
        Get
            Return mInputRegister
        End Get
    End Property
End Class

''' <summary>
''' Base of the I/O board drivers: one worker thread (ThreadManager) and the delegates of their
''' events.
''' </summary>
Public MustInherit Class IOControl
    Inherits ThreadManager

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As Object, ByVal isConnected As Boolean)
    Public Delegate Sub InputChangedDelegate(ByVal sender As Object, ByVal e As InputChange)
End Class

''' <summary>
''' The sensor I/O board over a RENTAVIK session (initiator, one application channel). The worker
''' thread connects, asks the board to report its input changes, reconnects when the link is lost,
''' and closes the session on shutdown. Outputs are XML commands the board acknowledges with DATAOK.
''' </summary>
Public Class G400_IO
    Inherits IOControl

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event InputChanged As InputChangedDelegate

    ''' <summary>Output that tells the machine the cart is ready.</summary>
    Private Const SYSTEM_READY_OUTPUT As Integer = 0
    Private Const RETRY_INTERVAL As Integer = 2000
    Private Const POLL_INTERVAL As Integer = 250
    Private Const REPLY_TIMEOUT As Integer = 1000

    Private mHost As String
    Private mPort As Integer
    Private mSession As RENTAVIK.Session
    Private mChannel As RENTAVIK.Channel
    Private mSendLock As New Object()
    ''' <summary>The ready state last asked for; sent again after each connect.</summary>
    Private mSystemReady As Boolean?

    Public Sub New(ByVal Host As String, ByVal Port As Integer)
        mHost = Host
        mPort = Port
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "G400_IO " & mHost
        End Get
    End Property

    ''' <summary>
    ''' Sets the system-ready output; while the board is not connected the state is kept and sent
    ''' once it connects.
    ''' </summary>
    Public Sub SetSystemReadyState(ByVal Ready As Boolean)
        mSystemReady = Ready
        SetOutput(SYSTEM_READY_OUTPUT, Ready)
    End Sub

    Protected Overrides Sub ThreadMain()
        Do
            If mChannel Is Nothing Then
                Try
                    Connect()
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Error, "{0}: connect failed: {1}", Name, ex.Message)
                End Try
            ElseIf Not mSession.IsConnected Then
                AppLogger.LogMsg(LogLevel.Warning, "{0}: connection lost", Name)
                Drop()
            End If
        Loop Until ShutdownEvent.WaitOne(If(mChannel Is Nothing, RETRY_INTERVAL, POLL_INTERVAL), False)

        If mChannel IsNot Nothing Then
            If mSession.IsConnected Then mSession.Close()
            Drop()
        End If
    End Sub

    Private Sub Connect()
        Dim s As RENTAVIK.Session = RENTAVIK.Session.CreateInitiator(mHost, mPort)
        If s Is Nothing Then Return
        s.Start()
        Dim ch As RENTAVIK.Channel = s.StartChannel()
        AddHandler ch.MSGReceived, AddressOf OnMessageReceived
        SyncLock mSendLock
            mSession = s
            mChannel = ch
        End SyncLock
        AppLogger.LogMsg(LogLevel.Info, "{0}: connected to {1}:{2}", Name, mHost, mPort)
        SendCommand("<start-channel-monitor><monitor-all>false</monitor-all></start-channel-monitor>")
        RaiseEvent ConnectionStatusChanged(Me, True)
        If mSystemReady.HasValue Then SetOutput(SYSTEM_READY_OUTPUT, mSystemReady.Value)
    End Sub

    Private Sub Drop()
        SyncLock mSendLock
            RemoveHandler mChannel.MSGReceived, AddressOf OnMessageReceived
            mChannel = Nothing
            mSession = Nothing
        End SyncLock
        RaiseEvent ConnectionStatusChanged(Me, False)
    End Sub

    Private Function SetOutput(ByVal Index As Integer, ByVal State As Boolean) As Boolean
        Return SendCommand(String.Format("<set-output><channel-num>{0}</channel-num><input-state>{1}</input-state></set-output>", _
                                         Index, IIf(State, "true", "false")))
    End Function

    ''' <summary>
    ''' Sends one command on the application channel and waits for the board's DATAOK.
    ''' </summary>
    Private Function SendCommand(ByVal CmdText As String) As Boolean
        SyncLock mSendLock
            If mChannel Is Nothing Then Return False
            Dim reply As New RENTAVIK.Reply()
            mChannel.SendMSG(CmdText, reply)
            If Not reply.WaitForReply(REPLY_TIMEOUT, False) Then
                AppLogger.LogMsg(LogLevel.Warning, "{0}: timed out waiting for reply", Name)
                Return False
            End If
            If reply.Type <> RENTAVIK.MessageType.DATAOK Then
                AppLogger.LogMsg(LogLevel.Warning, "{0}: command refused ({1}: {2})", Name, reply.Type, reply.Payload)
                Return False
            End If
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Input reports from the board:
    ''' &lt;channel-status&gt;&lt;channel-num&gt;&lt;input-state&gt;&lt;input-register&gt;.
    ''' </summary>
    Private Sub OnMessageReceived(ByVal Channel As RENTAVIK.Channel, ByVal Msg As RENTAVIK.Message)
        Try
            Dim d As New XmlDocument()
            d.XmlResolver = Nothing
            d.LoadXml(Msg.Payload)
            Dim root As XmlElement = d.DocumentElement
            If root.Name <> "channel-status" Then
                AppLogger.LogMsg(LogLevel.Info, "{0}: unknown message {1}", Name, root.Name)
                Return
            End If
            Dim reg As XmlNode = root.SelectSingleNode("input-register")
            RaiseEvent InputChanged(Me, New InputChange(CByte(root.SelectSingleNode("channel-num").InnerText), _
                                                        CByte(root.SelectSingleNode("input-state").InnerText), _
                                                        If(reg Is Nothing, 0, CInt(reg.InnerText))))
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "{0}: bad input message: {1}", Name, ex.Message)
        End Try
    End Sub

End Class

End Namespace
