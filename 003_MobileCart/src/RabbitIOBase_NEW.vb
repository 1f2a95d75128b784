Imports System.Xml
Imports System.Text
Imports RENTAVIK = RenleTro.RENTAVIK
Imports RenleTro.Logger

''' <summary>
''' U.billion i/o unit class
''' </summary>
Public Class RabbitIOBase_NEW

    ' Types
    Public Delegate Sub InputStateChangedDelegate(ByVal Index As Integer, ByVal NewState As Boolean)

    ' Fields
    Private RentavikSession As RENTAVIK.Session
    Private AppChannel As RENTAVIK.Channel

    ''' <summary>
    ''' Bit n holds the last reported state of input channel n. All inputs read False until the
    ''' unit reports them.
    ''' </summary>
    Private InputBits As UInteger = &H0  ' Inputs
    Private OutputBits As UInteger = &H0  ' Outputs

    ' Events
    Public Event InputStateChanged As InputStateChangedDelegate

    ' Methods

    ''' <summary>
    ''' Initiate the connection to the rabbit and start an application channel.
    ''' </summary>
    ''' <param name="Host">Hostname or IP of the Rabbit to connect to</param>
    ''' <remarks></remarks>
    Public Sub Connect(ByVal Host As String)
        ' Start RENTAVIK protocol with the initiator role
        RentavikSession = RENTAVIK.Session.CreateInitiator(Host, RENTAVIK.Session.DefaultPort)
        RentavikSession.Start()
        ' The interface app is the only channel, so start it
        AppChannel = RentavikSession.StartChannel()
        AddHandler AppChannel.MSGReceived, AddressOf HandleMessageReceived
    End Sub

    ''' <summary>
    ''' Disconnect the RENTAVIK protocol & network connection to the Rabbit
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Disconnect()
        ' Throws NullReferenceException if Connect was never called. Neither field is cleared
        ' here, so IsConnected afterwards relies on the session's own IsConnected.
        RentavikSession.Close()
    End Sub

    ''' <summary>
    ''' Flag if we're connected to the Rabbit
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' The AndAlso order matters: each test guards the dereference after it.
            Return RentavikSession IsNot Nothing AndAlso RentavikSession.IsConnected AndAlso AppChannel IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Empty stub function that sub classes can overload when an input
    ''' is asserted or retracted. Note that the RabbitIOBase_NEW class itself
    ''' raises the InputStateChanged event automatically independently of this
    ''' method.
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <param name="NewState"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnInputStateChanged(ByVal Index As Integer, ByVal NewState As Boolean)
    End Sub

    ''' <summary>
    ''' Return the state of a (0-based) input bit
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Input(ByVal Index As Integer) As Boolean
        Get
            ' A shift on an Integer uses only the low five bits of the count, so Index 32
            ' reads bit 0 and -1 reads bit 31.
            Return (InputBits And (1 << Index)) <> 0
        End Get
    End Property

    ''' <summary>
    ''' Return the state of a (0-based) output bit
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Output(ByVal Index As Integer) As Boolean
        Get
            Return (OutputBits And (1 << Index)) <> 0
        End Get

        Set(ByVal value As Boolean)
            ' The stored state changes only when the Rabbit acknowledged the command; a refused,
            ' timed-out or failed command reports nothing to the caller.
            If SetOutput(Index, value) Then
                If value Then
                    OutputBits = OutputBits Or (1UI << Index)
                Else
                    OutputBits = OutputBits And Not (1UI << Index)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Handle XML data messages from the Rabbit
    ''' </summary>
    ''' <param name="Channel"></param>
    ''' <param name="MSG"></param>
    ''' <remarks></remarks>
    Private Sub HandleMessageReceived(ByVal Channel As RENTAVIK.Channel, ByVal MSG As RENTAVIK.Message)
        ' Every failure is logged and swallowed, so exceptions never escape into the channel's
        ' MSGReceived event.
        Try
            ' Create XMLDocument from payload
            Dim Xml As New XmlDocument
            ' With no resolver, DTDs or external entities named in the payload are not
            ' fetched.
            Xml.XmlResolver = Nothing
            Xml.LoadXml(MSG.Payload)

            ' We only understand one message so far
            Dim root As XmlNode = Xml.DocumentElement
            ' Names are compared case-sensitively, prefix included. Any other root is logged
            ' at Info and dropped.
            Select Case root.Name
                Case "channel-status"       ' Input status update message
                    ProcessChannelStatusXML(Xml)
                Case Else
                    AppLogger.LogMsg(LogLevel.Info, "Unknown XML message type {0}", root.Name)
            End Select
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Failed to processed XML data message from Rabbit: {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handle Channel Status XML messages from the Rabbit
    ''' </summary>
    ''' <param name="Xml"></param>
    ''' <remarks></remarks>
    Private Sub ProcessChannelStatusXML(ByVal Xml As XmlDocument)
        Dim ChannelNum As Integer
        Dim InputState As Boolean
        If ParseChannelStatusXML(Xml, ChannelNum, InputState) Then
            UpdateInputState(ChannelNum, InputState)
        End If
    End Sub

    ''' <summary>
    ''' Parse fields in the Channel Status XML message
    ''' Returns True if successful else False
    ''' Parsed data: Channel number, input state
    ''' </summary>
    ''' <param name="Xml"></param>
    ''' <param name="ChannelNum"></param>
    ''' <param name="InputState"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ParseChannelStatusXML(ByVal Xml As XmlDocument, ByRef ChannelNum As Integer, ByRef InputState As Boolean) As Boolean
        ' Fetch XML root node and confirm it's the expected type
        Dim root As XmlNode = Xml.DocumentElement
        ' Repeats the caller's check so this parser still refuses other documents if it is
        ' called from elsewhere.
        If root.Name <> "channel-status" Then
            Return False
        End If

        Try
            ' Get channel number
            Dim n As XmlNode = root.SelectSingleNode("channel-num")
            If n Is Nothing Then
                Return False
            End If
            ' Non-numeric text throws and is caught below, giving False. ChannelNum may
            ' already be set when False is returned, so callers use it only on True.
            ChannelNum = CType(n.InnerText, Integer)

            ' Get channel state
            n = root.SelectSingleNode("input-state")
            If n Is Nothing Then
                Return False
            End If
            ' Accepts "true" or "false" in any case, and numeric text too: "1" gives True and
            ' "0" gives False.
            InputState = CType(n.InnerText, Boolean)

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Failed to parse channel-status XML message: {0}", ex.Message)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Update internal input state data and raise events if necessary
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <param name="NewState"></param>
    ''' <remarks></remarks>
    Private Sub UpdateInputState(ByVal Index As Integer, ByVal NewState As Boolean)
        ' Get the current state and compare
        Dim bm As UInteger = CUInt(1 << Index)
        Dim CurState As Boolean = (InputBits And bm) <> 0
        If NewState <> CurState Then
            ' State has changed. update state and raise event
            If NewState Then
                InputBits = InputBits Or bm
            Else
                InputBits = InputBits And Not bm
            End If
            ' Raised synchronously from the MSGReceived handler, on whatever thread the
            ' channel raises that on. Repeated reports of an unchanged state raise nothing.
            RaiseEvent InputStateChanged(Index, NewState)
            OnInputStateChanged(Index, NewState)
        End If
    End Sub

    ''' <summary>
    ''' Set output number [Index] to [NewState]. Returns True if the Rabbit acknowledged the command.
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <param name="NewState"></param>
    ''' <remarks></remarks>
    Private Function SetOutput(ByVal Index As Integer, ByVal NewState As Boolean) As Boolean
        Try
            ' Build message to set output
            Dim sb As New StringBuilder
            Dim settings As New XmlWriterSettings
            ' Without the declaration the payload is just the element, e.g.
            ' <set-output><channel-num>2</channel-num><input-state>true</input-state></set-output>.
            settings.OmitXmlDeclaration = True
            settings.Encoding = Encoding.UTF8
            Dim writer As XmlWriter = XmlWriter.Create(sb, settings)
            writer.WriteStartElement("set-output")
            writer.WriteElementString("channel-num", Index.ToString)
            ' Sends lowercase true or false, the same text form the status parser accepts.
            writer.WriteElementString("input-state", IIf(NewState, "true", "false").ToString)
            writer.WriteEndElement()
            ' Close flushes the writer into sb. Reading sb before this can give incomplete
            ' XML.
            writer.Close()

            ' Send message
            Return SendCommand(sb.ToString)
        Catch ex As Exception
            ' Any exception, including one from an unset AppChannel before Connect, is
            ' reported only as False.
            Return False
        End Try
    End Function

    '''
    ''' Use a StartGPIOMonitor command to invoke all rising/falling state change reports
    '''
    Private Function RequestGPIOMonitorMessages() As Boolean
        Try
            ' Build monitor request message
            Dim sb As New StringBuilder
            Dim settings As New XmlWriterSettings
            settings.OmitXmlDeclaration = True
            settings.Encoding = Encoding.UTF8
            Dim writer As XmlWriter = XmlWriter.Create(sb, settings)
            writer.WriteStartElement("start-channel-monitor")
            writer.WriteElementString("monitor-all", "false")
            writer.WriteEndElement()
            writer.Close()

            ' Send message
            SendCommand(sb.ToString)
            ' True means only that no exception occurred. The reply result from SendCommand is
            ' not checked.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Send given command text to the rabbit and wait for a reply
    ''' </summary>
    ''' <param name="CmdText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SendCommand(ByVal CmdText As String) As Boolean

        ' Send the command
        Dim Result As Boolean = False
        Dim reply As RENTAVIK.Reply = New RENTAVIK.Reply()
        AppChannel.SendMSG(CmdText, reply)

        ' Wait for a reply and get & log the result
        If reply.WaitForReply(1000, False) Then
            ' Only a DATAOK reply counts as acknowledged. Any other reply type, or no reply,
            ' gives False with a warning logged.
            If reply.Type = RENTAVIK.MessageType.DATAOK Then
                Result = True
            Else
                AppLogger.LogMsg(LogLevel.Warning, "Failed to get DATAOK reply from Rabbit (reply type was {0})", reply.Type)
            End If
        Else
            AppLogger.LogMsg(LogLevel.Warning, "Timed out waiting for reply from Rabbit")
        End If

        ' Return boolean result with acknowledgement of success/failure
        Return Result

    End Function

End Class
