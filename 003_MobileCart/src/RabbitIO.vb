' Mirrors a remote I/O unit's digital inputs and outputs as 32-bit masks and exchanges XML
' messages with it over a RENTAVIKControl client. Connect replaces any old client, subscribes to
' its DataReceived event, starts it and then sends a state query. Incoming XML is parsed into an
' index and a state, and a real change updates the input mask before it raises InputStateChanged
' and then calls OnInputStateChanged. RabbitIO overrides that hook to raise a narrower event for
' input 0. Output writes build an XML command and update the cached output mask only if sending
' did not throw.
Imports System.Xml
Imports RenleTro.Logger

Public Class RabbitIO
    Inherits RabbitIOBase_OLD

    Public Const DIG_IN_PALLET_SCAN As Integer = 0

    Public Delegate Sub SpecificInputStateChangedDelegate(ByVal NewState As Boolean)

    Public Event ProductScanStateChanged As SpecificInputStateChangedDelegate


    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' True when raw input bit 0 is clear, so the property inverts the stored level.
    ''' </summary>
    Public ReadOnly Property ProductScan() As Boolean
        Get
            Return Not MyBase.Input(DIG_IN_PALLET_SCAN)
        End Get
    End Property

    ''' <summary>
    ''' Runs after the base class has raised InputStateChanged. Changes on other indices are ignored
    ''' here.
    ''' </summary>
    Protected Overrides Sub OnInputStateChanged(ByVal Index As Integer, ByVal NewState As Boolean)
        Select Case Index
            Case DIG_IN_PALLET_SCAN
                RaiseEvent ProductScanStateChanged(NewState)
        End Select
    End Sub
End Class


''' <summary>
''' Keeps a 32-bit input mask updated from XML notices and sends XML commands over RENTAVIKControl.
''' </summary>
Public Class RabbitIOBase_OLD
    Public Delegate Sub InputStateChangedDelegate(ByVal Index As Integer, ByVal NewState As Boolean)

    Public Event InputStateChanged As InputStateChangedDelegate

    Private m_Client As RENTAVIKControl = Nothing
    ''' <summary>
    ''' Only HandleResponse writes this mask, so it holds the last state reported by the device, not
    ''' a value read on demand.
    ''' </summary>
    Private m_InputState As UInt32 = 0
    ''' <summary>
    ''' Only the Output setter changes this mask. It records what was commanded, not what the device
    ''' reports.
    ''' </summary>
    Private m_OutputState As UInt32 = 0

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Errors are logged and not rethrown, so callers must check IsConnected to know whether the
    ''' connection succeeded.
    ''' </summary>
    Public Overridable Sub Connect(ByVal IPAddress As String)
        Try
            If m_Client IsNot Nothing Then
                ' The handler is removed before the old client stops, so a replaced client cannot
                ' keep feeding responses into the shared masks.
                RemoveHandler m_Client.DataReceived, AddressOf m_Client_DataReceived
                m_Client.Stop()
            End If
            m_Client = New RENTAVIKControl(Net.IPAddress.Parse(IPAddress))

            AddHandler m_Client.DataReceived, AddressOf m_Client_DataReceived
            m_Client.Start()

            ' Pauses the calling thread for one second after Start, then sends the state query.
            ' The query's result is not checked.
            Threading.Thread.Sleep(1000)

            QueryInitialState()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Connect Error: {0}", ex.Message)
        End Try
    End Sub

    Public Overridable Sub Disconnect()
        ' Needs a client created by Connect. The client object is kept, so a later Connect can
        ' still unhook and replace it.
        m_Client.Stop()
    End Sub

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Try
                Return m_Client IsNot Nothing AndAlso m_Client.IsConnected
            Catch ex As Exception
                ' Any other failure surfaces as this generic exception.
                Throw New Exception("Error checking connection state")
            End Try
        End Get
    End Property


    Default Public ReadOnly Property Input(ByVal Index As Integer) As Boolean
        Get
            Return (m_InputState And (1 << Index)) <> 0
        End Get
    End Property

    Public Property Output(ByVal Index As Integer) As Boolean
        Get
            ' Reads the cached commanded state only. No message is sent to the device.
            Return (m_OutputState And (1 << Index)) <> 0
        End Get
        Set(ByVal value As Boolean)
            ' The stored state changes only when the command was sent; failures are logged.
            If SendSetOutputCommand(Index, value) Then
                If value Then
                    m_OutputState = m_OutputState Or (1UI << Index)
                Else
                    m_OutputState = m_OutputState And Not (1UI << Index)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The send result is discarded and no analog state is cached, so a failed send shows only in
    ''' the log.
    ''' </summary>
    Public Sub AnalogOutput(ByVal Channel As Integer, ByVal Value As Double)
        SendSetAnalogOutputCommand(Channel, Value)
    End Sub

    ''' <summary>
    ''' Left empty so that subclasses can react to input changes without subscribing to their own
    ''' event.
    ''' </summary>
    Protected Overridable Sub OnInputStateChanged(ByVal Index As Integer, ByVal NewState As Boolean)

    End Sub

    ''' <summary>
    ''' Any parse failure, including malformed XML thrown by LoadXml, is caught here and logged.
    ''' This way one bad packet does not stop later packets from being handled.
    ''' </summary>
    Private Sub m_Client_DataReceived(ByVal client As RENTAVIKControl, ByVal PacketType As String, ByVal ChanNum As Integer, ByVal msg As String)
        Try
            HandleResponse(msg)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Uncaught remote IO client data receive exception: " & ex.Message)
        End Try
    End Sub

    Private Sub HandleResponse(ByVal response As String)
        Dim xml As New XmlDocument
        xml.LoadXml(response)

        ' Only InpStateChnd roots are acted on. Any other root element is ignored without notice.
        Select Case xml.DocumentElement.Name
            Case "InpStateChnd"
                Dim iInputIdx As Integer
                Dim bState As Boolean

                If ParseInputStateChanged(xml, iInputIdx, bState) Then
                    ' Indices 0 to 31 give a valid mask. The shift count wraps modulo 32, so
                    ' 32 maps to bit 0.
                    Dim intMask As UInt32 = 1UI << iInputIdx

                    Dim oldState As Boolean = (m_InputState And intMask) <> 0
                    ' Repeated notices with the same state are dropped. For example, mask 0101
                    ' with index 1 and state true becomes 0111 and raises (1, True), and an
                    ' identical second notice raises nothing.
                    If bState <> oldState Then
                        If bState Then
                            m_InputState = m_InputState Or intMask
                        Else
                            m_InputState = m_InputState And Not intMask
                        End If

                        RaiseEvent InputStateChanged(iInputIdx, bState)
                        OnInputStateChanged(iInputIdx, bState)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Returns False when the root, the InputIndex element or the State element is missing, or when
    ''' the text fails to convert. The ByRef outputs may be partly written on failure, so callers
    ''' must use them only when the result is True.
    ''' </summary>
    Private Function ParseInputStateChanged(ByVal xml As XmlDocument, ByRef InputIdx As Integer, ByRef State As Boolean) As Boolean

        Dim root As XmlNode = xml.DocumentElement
        If root.Name <> "InpStateChnd" Then Return False

        Try
            Dim Node As XmlNode

            Node = root.SelectSingleNode("InputIndex")
            If Node Is Nothing Then Return False
            InputIdx = CInt(Node.InnerText)

            Node = root.SelectSingleNode("State")
            If Node Is Nothing Then Return False
            ' VB's CBool accepts "True"/"False" and numeric text, so "1" gives True and "0" gives
            ' False.
            State = CBool(Node.InnerText)

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Remote client XML parse exception: {0}", ex.Message)
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Output(3) = True sends
    ''' &lt;SetOutpState&gt;&lt;InputIndex&gt;3&lt;/InputIndex&gt;&lt;State&gt;1&lt;/State&gt;&lt;/SetOutpState&gt;.
    ''' The output index travels in an element named InputIndex.
    ''' </summary>
    Private Function SendSetOutputCommand(ByVal OutputIdx As Integer, ByVal State As Boolean) As Boolean
        Try
            Dim sb As New System.Text.StringBuilder
            Dim settings As New Xml.XmlWriterSettings
            settings.OmitXmlDeclaration = True
            settings.Encoding = System.Text.Encoding.UTF8
            Dim xml As XmlWriter = XmlWriter.Create(sb, settings)

            xml.WriteStartElement("SetOutpState")
            xml.WriteElementString("InputIndex", OutputIdx.ToString)
            xml.WriteElementString("State", IIf(State, "1", "0").ToString)
            xml.WriteEndElement()

            xml.Close()

            ' If m_Client is Nothing or the send throws, the exception is caught and False is
            ' returned, so the Output setter leaves the mask unchanged.
            m_Client.SendPacket("IOCNTRL", 1, sb.ToString)
            Return True
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Set output error: {0}", ex.Message)
            Return False
        End Try
    End Function

    Private Function SendSetAnalogOutputCommand(ByVal ChannelIdx As Integer, ByVal Value As Double) As Boolean
        Try
            Dim sb As New System.Text.StringBuilder
            Dim settings As New Xml.XmlWriterSettings
            settings.OmitXmlDeclaration = True
            settings.Encoding = System.Text.Encoding.UTF8
            Dim xml As XmlWriter = XmlWriter.Create(sb, settings)

            xml.WriteStartElement("SetAnalogOutp")
            xml.WriteElementString("ChannelIndex", ChannelIdx.ToString)
            ' Formats with the invariant culture, so 2.5 is always sent as "2.5".
            xml.WriteElementString("Voltage", Value.ToString(Globalization.CultureInfo.InvariantCulture))
            xml.WriteEndElement()

            xml.Close()

            m_Client.SendPacket("IOCNTRL", 1, sb.ToString)
            Return True
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Set analog output error: {0}", ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Unlike the other senders, this one returns False on failure without logging anything.
    ''' </summary>
    Private Function QueryInitialState() As Boolean
        Try
            Dim sb As New System.Text.StringBuilder
            Dim settings As New Xml.XmlWriterSettings
            settings.OmitXmlDeclaration = True
            settings.Encoding = System.Text.Encoding.UTF8
            Dim xml As XmlWriter = XmlWriter.Create(sb, settings)

            xml.WriteStartElement("QryInitState")
            xml.WriteElementString("Flg", "0")
            xml.WriteEndElement()

            xml.Close()

            m_Client.SendPacket("IOCNTRL", 1, sb.ToString)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

End Class
