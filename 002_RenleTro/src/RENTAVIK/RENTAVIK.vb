Option Explicit On
Option Strict On

Imports System.Threading
Imports RenleTro.Logger


Imports System.Threading.AutoResetEvent

Namespace RENTAVIK


 ''' <summary>
  ''' The Reply object encapsulates and fully manages message
  ''' send/receive pairs which are handled synchronously. This
  ''' class also takes care of any "nesting" of received messages.
  ''' Dependent on the send/receive flow, a number of pending
  ''' replies may have been invoked, however, only the latest of
  ''' those can ever be answered. Thus, in handling an incoming
  ''' received message, the parent channel will automatically
  ''' abort (and remove) any pending replies.
  ''' </summary>
  ''' <remarks></remarks>
<CLSCompliant(True)>
Public Class Reply

    ''' <summary>
    ''' An AutoResetEvent keeps a Set until one wait consumes it, so a reply that arrives before
    ''' WaitForReply is called is not lost. Each Set releases one waiter.
    ''' </summary>
    Private AR As AutoResetEvent
    Private RepliedTo As Boolean
    Private Msg As Message

    Public Sub New()
        RepliedTo = False
        Msg = Nothing
        AR = New AutoResetEvent(False)
    End Sub

    ''' <summary>
    ''' If .WaitForReply times out or is aborted this will remain false
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsComplete() As Boolean
        Get
            Return RepliedTo
        End Get
    End Property

    ''' <summary>
    ''' Msg is Nothing until a reply arrives and again after Abort, so Type and Payload throw unless
    ''' IsComplete is True.
    ''' </summary>
    Public ReadOnly Property Type() As MessageType
        Get
            Return Msg.Type
        End Get
    End Property

    Public ReadOnly Property Payload() As String
        Get
            Return Msg.Payload
        End Get
    End Property

    ''' <summary>
    ''' This function waits for a reply to an outstanding message request is
    ''' received. Once the message has been received, this function
    ''' returns.
    ''' </summary>
    ''' <param name="millisecondsTimeout"></param>
    ''' <param name="exitContext">
    ''' An explicit context synchronization domain is exited prior to
    ''' the thread blocking, and is re-entered when the thread returns
    ''' </param>
    ''' <returns>true if set; otherwise, is false</returns>
    ''' <remarks></remarks>
    Public Function WaitForReply(ByVal millisecondsTimeout As Integer, Optional ByVal exitContext As Boolean = False) As Boolean
        ' The wait result is ignored; the return value is RepliedTo, which is False after a
        ' timeout or Abort. Once a reply has arrived, a later call waits out its full timeout but
        ' still returns True, because RepliedTo stays set.
        AR.WaitOne(millisecondsTimeout, exitContext)
        Return RepliedTo
    End Function

    ''' <summary>
    ''' This function is invoked by the channel when a reply has been
    ''' received. The waiting thread is signalled to unblock.
    ''' </summary>
    ''' <param name="Msg">
    ''' The message received on the channel in question
    ''' </param>
    ''' <remarks></remarks>
    Protected Friend Sub SetMessage(ByVal Msg As Message)
        ' Msg and RepliedTo are assigned before the event is set, so the released thread reads the
        ' complete reply.
        Me.Msg = Msg
        RepliedTo = True
        AR.Set()
    End Sub


    ''' <summary>
    ''' This function is invoked by the channel to abort a pending
    ''' reply. The waiting thread is released without a message.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Sub Abort()
        ' RepliedTo is cleared before the release, so WaitForReply returns False.
        Msg = Nothing
        RepliedTo = False
        AR.Set()  ' signal consumers to leave the premise
    End Sub
End Class


''' <summary>
''' The message control object derives from the channel on which
''' the message is being dispatched and is used to issue replies
''' to the message being reported.
''' </summary>
''' <remarks></remarks>
<CLSCompliant(True)>
Public Class Message
    Private Chx As Channel          ' channel on which message was issued
    Private Typ As MessageType      ' Message type
    Private Snr As Byte             ' Message Sequence Number
    Private Spl As String           ' Message Payload

    ''' <summary>
    ''' The type of message being sent or received
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Type() As MessageType
        Get
            Return Typ
        End Get
    End Property

    ''' <summary>
    ''' The channel on which the message was issued
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Channel() As Channel
        Get
            Return Chx
        End Get
    End Property

    Public ReadOnly Property ChanNum() As Byte
        Get
            Return Chx.Number
        End Get
    End Property


    ''' <summary>
    ''' Message sequence number for the type of message issued
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MsgNum() As Byte
        Get
            Return Snr
        End Get
    End Property

    ''' <summary>
    ''' The size of the message being received
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Size() As Integer
        Get
            ' The constructors and the setter store "" in place of Nothing, so this branch is only
            ' a guard.
            If Spl Is Nothing Then
                Return 0
            End If
            Return Spl.Length
        End Get
    End Property

    ''' <summary>
    ''' A reference to the (raw) message payload
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Payload() As String
        Get
            If Spl Is Nothing Then
                Return ""
            End If
            Return Spl
        End Get
        Set(ByVal Value As String)
            ' Nothing is stored as "", so Size and Payload never see Nothing.
            If Value Is Nothing Then
                Value = ""
            End If
            Spl = Value
        End Set
    End Property

    ''' <summary>
    ''' This function sends a reply message back to the sender of
    ''' this message. The payload is as specified in the argument
    ''' list and may be modified to suit the general CR/LF
    ''' standard to the language host in which the program is being
    ''' executed.
    ''' </summary>
    ''' <param name="SendPayload">The payload to be sent</param>
    ''' <remarks></remarks>
    Public Sub SendRPY(ByVal SendPayload As String)
        ' Replies reuse this message's sequence number instead of the channel counter, so the
        ' receiving side can pair them with its pending MSG.
        Channel.SendMessage(New Message(Chx, MessageType.RPY, Snr, SendPayload))
    End Sub

    ''' <summary>
    ''' Answers are not explictly replied to, however, contain
    ''' information related to a message. They are handled by the
    ''' channel and are posted responses that can be queried "on-
    ''' demand".
    ''' </summary>
    ''' <param name="SendPayload">
    ''' The payload of the message being posted is intended to
    ''' be of the same format to its parent message
    ''' </param>
    ''' <remarks></remarks>
    Public Sub SendANS(ByVal SendPayload As String)
        Channel.SendMessage(New Message(Chx, MessageType.ANS, Snr, SendPayload))
    End Sub

    ''' <summary>
    ''' This function sends no reply. The message is simply neglected
    ''' and no other action is taken.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SendNUL()
        ' NUL carries the sequence number and an empty payload.
        Channel.SendMessage(New Message(Chx, MessageType.NUL, Snr))
    End Sub

    ''' <summary>
    ''' If for whatever reason the message cannot be processed this
    ''' function (if invoked) is replied to and, in most cases, would
    ''' constitute a fatal application error.
    ''' </summary>
    ''' <param name="ErrCode">
    ''' A mandatory error code for the respective error
    ''' </param>
    ''' <param name="Message">
    ''' An optional message containing additional error information (and should
    ''' preferrably be in CSV syntax, however, current format is free-text)
    ''' </param>
    ''' <remarks></remarks>
    Public Sub SendERR(ByVal ErrCode As Integer, Optional ByVal Message As String = Nothing)
        Dim ErrMsg As String

        ' Example: SendERR(42, "bad frame") gives the payload 42, "bad frame"; with no Message it
        ' gives 42, "".
        ErrMsg = String.Format("{0}, ""{1}""", ErrCode, Message)
        Channel.SendMessage(New Message(Chx, MessageType.ERR, Snr, ErrMsg))
    End Sub


    ''' <summary>
    ''' All messages have specific context and are handled in the
    ''' parent channel object. Once a message is sent, it is automatically
    ''' assigned a sequence number.
    ''' </summary>
    ''' <param name="Channel">
    ''' The channel to which the related message applied
    ''' </param>
    ''' <param name="Type">
    ''' The type of message being sent or received
    ''' </param>
    ''' <param name="MsgNum">
    ''' The sequence number to uniquely identify the message
    ''' </param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Channel As Channel, ByVal Type As MessageType, _
            ByVal MsgNum As Byte)
        Chx = Channel
        Typ = Type
        Snr = MsgNum
        Spl = ""
    End Sub

    ''' <summary>
    ''' All messages have specific context and are handled in the
    ''' parent channel object. Once a message is sent, it is automatically
    ''' assigned a sequence number.
    ''' </summary>
    ''' <param name="Channel">
    ''' The channel to which the related message applied
    ''' </param>
    ''' <param name="Type">
    ''' The type of message being sent or received
    ''' </param>
    ''' <param name="MsgNum">
    ''' The sequence number to uniquely identify the message
    ''' </param>
    ''' <param name="Payload">
    ''' Embedded payload (message body) found in the message
    ''' </param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Channel As Channel, ByVal Type As MessageType, _
            ByVal MsgNum As Byte, _
            ByVal Payload As String)
        Chx = Channel
        Typ = Type
        Snr = MsgNum
        ' Nothing becomes "", so Size, Payload and any frame built from this message never handle
        ' Nothing.
        If Payload Is Nothing _
        Then Payload = ""
        Spl = Payload
    End Sub

End Class

''' <summary>
''' One wire unit: a text header line followed by the payload.
''' </summary>
<CLSCompliant(True)>
Public Class Frame

    Const DEFAULT_PAYLOAD As String = ""


    ''' <summary>
    ''' The specific message type to be sent in the header
    ''' </summary>
    ''' <remarks></remarks>
    Private Typ As MessageType

    ''' <summary>
    ''' The channel to which this messate is being dispatched
    ''' </summary>
    ''' <remarks></remarks>
    Private Chx As Channel

    ''' <summary>
    ''' The sequence number associated with the message
    ''' </summary>
    ''' <remarks></remarks>
    Private Snr As Byte

    ''' <summary>
    ''' The body of the message to be sent
    ''' </summary>
    ''' <remarks></remarks>
    Private Spl As String


#Region "Properties"

    ''' <summary>
    ''' Type of message being sent
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Type() As MessageType
        Get
            Return Typ
        End Get
    End Property

    ''' <summary>
    ''' Message type as a string
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TypeAsString() As String
        Get
            Return GetMessageTypeString(Typ)
        End Get
    End Property

    ''' <summary>
    ''' A reference to the channel to which the current message is being sent
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Channel() As Channel
        Get
            Return Chx
        End Get
    End Property

    ''' <summary>
    ''' The message sequence number
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MsgNum() As Byte
        Get
            Return Snr
        End Get
    End Property

    ''' <summary>
    ''' The size of the message being dispatched
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Size() As Integer
        Get
            ' Throws when Spl is Nothing. The four-argument constructor and the Payload setter
            ' store Nothing as given, so callers must pass a string.
            Return Spl.Length
        End Get
    End Property


    ''' <summary>
    ''' A reference to the message payload
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Payload() As String
        Get
            Return Spl
        End Get
        Set(ByVal Value As String)
            Spl = Value
        End Set
    End Property
#End Region


#Region "Functions"

    ''' <summary>
    ''' This constructor creates a new frame object for a yet unspecified
    ''' payload
    ''' </summary>
    ''' <param name="Channel"></param>
    ''' <param name="Type"></param>
    ''' <param name="MsgNum"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Channel As Channel, _
       ByVal Type As MessageType, _
       ByVal MsgNum As Byte)
        Chx = Channel
        Typ = Type
        Snr = MsgNum
        Spl = DEFAULT_PAYLOAD
    End Sub

    ''' <summary>
    ''' This constructor creates a new frame object with the given
    ''' payload
    ''' </summary>
    ''' <param name="Channel"></param>
    ''' <param name="Type"></param>
    ''' <param name="MsgNum"></param>
    ''' <param name="Payload"></param>
    ''' <remarks></remarks>

    Public Sub New(ByVal Channel As Channel, _
                   ByVal Type As MessageType, _
                   ByVal MsgNum As Byte, _
                   ByVal Payload As String)
        Chx = Channel
        Typ = Type
        Snr = MsgNum
        Spl = Payload
    End Sub

    ''' <summary>
    ''' This function builds a valid header depending on the parameters
    ''' specified in the constructor
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildHeader() As String
        ' Header fields are separated by spaces inside angle brackets and end with CR/LF, the form
        ' Session.ReceiveBytes parses. Example: an MSG on channel 1 with sequence 7 and payload
        ' "hello" gives "<MSG 1 7 5>" followed by CR/LF.
        Return "<" & _
               GetMessageTypeString(Typ) & " " & _
               Chx.Number & " " & _
               MsgNum & " " & _
               Me.Size & ">" & vbCrLf
    End Function

    ''' <summary>
    ''' This function overrides ToString by providing the complete header
    ''' and message payload associated with the frame object
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        ' The payload follows the header with no terminator, so a receiver needs the size field to
        ' find its end.
        Return "" & BuildHeader() & Spl
    End Function

    ''' <summary>
    ''' This function returns the complete frame (header and payload)
    ''' encoded as UTF-8 bytes
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBytes() As Byte()
        Return System.Text.Encoding.UTF8.GetBytes(ToString())
    End Function

    ''' <summary>
    ''' Converts a message type coded as a string to a MessageType
    ''' enumeration. If the message is undefined, then the return value
    ''' will be MessageType.UNK. No runtime error is thrown.
    ''' </summary>
    ''' <param name="TypeStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetMessageType(ByVal TypeStr As String) As MessageType
        ' Matching is exact and case-sensitive. Any other text, including Nothing, becomes UNK
        ' without an exception.
        Select Case TypeStr
            Case "UNK" : Return MessageType.UNK
            Case "MSG" : Return MessageType.MSG
            Case "ANS" : Return MessageType.ANS
            Case "RPY" : Return MessageType.RPY
            Case "NUL" : Return MessageType.NUL
            Case "ERR" : Return MessageType.ERR
            Case "DATAOK" : Return MessageType.DATAOK
            Case Else : Return MessageType.UNK
        End Select
    End Function

    ''' <summary>
    ''' Returns the message type as string
    ''' </summary>
    ''' <param name="Type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetMessageTypeString(ByVal Type As MessageType) As String
        ' Values outside the enumeration are written as "UNK".
        Select Case Type
            Case MessageType.UNK : Return "UNK"
            Case MessageType.MSG : Return "MSG"
            Case MessageType.ANS : Return "ANS"
            Case MessageType.RPY : Return "RPY"
            Case MessageType.NUL : Return "NUL"
            Case MessageType.ERR : Return "ERR"
            Case MessageType.DATAOK : Return "DATAOK"
            Case Else : Return "UNK"
        End Select
    End Function
#End Region

End Class

''' <summary>
''' One numbered channel on a session. It keeps at most one pending outgoing MSG with its Reply, and
''' raises MSGReceived for incoming MSG frames.
''' </summary>
<CLSCompliant(True)>
Public Class Channel


    ''' <summary>
    ''' Declares the delegate for handling or behaviours common to received
    ''' messages dispatched by a given channel.
    ''' </summary>
    ''' <param name="Channel">Channel on which a message was received</param>
    ''' <param name="msg">Copy of the message just received</param>
    ''' <remarks></remarks>
    Public Delegate Sub MSGReceivedDelegate(Channel As Channel, msg As Message)

    ''' <summary>
    ''' Is invoked when the root cause (a message with specific sender
    ''' ID, specific destination ID, sequence number and message type)
    ''' is received by the specified Connection. The responsibility for
    ''' handling is passed on from the channel object to the user, who is
    ''' the holder of the event handler.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event MSGReceived As MSGReceivedDelegate


    Private mSession As Session         ' dataport used for send/receive
    Private mNumber As Byte             ' channel number
    ''' <summary>
    ''' Counter for outgoing MSG sequence numbers, from 0 to 255.
    ''' </summary>
    Private SeqNum As Byte              ' for numbering of messages (MSG sequence)

    ''' <summary>
    ''' pMsg and pRpy are set together on send and cleared together when any non-MSG frame is
    ''' accepted.
    ''' </summary>
    Private pMsg As Message             ' parent (pending) message
    Private pRpy As Reply               ' parent (pending) reply object


    ''' <summary>
    ''' This property returns the dataport with which the message is being
    ''' associated. The property is read-only.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Session() As Session
        Get
            Return mSession
        End Get
    End Property

    ''' <summary>
    ''' This property returns the channel number with which the current
    ''' channel object is associated. Channel numbering resets with
    ''' the assignment of 0 to the root channel, 1 to the first channel,
    ''' and so on.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Number() As Byte
        Get
            Return mNumber
        End Get
    End Property

    Public Function SendMSG(Payload As String, Reply As Reply) As Boolean
        ' The message takes the current number before the counter advances. For example, SeqNum 4
        ' sends MSG 4 and leaves 5 for the next send.
        Dim Msg As New Message(Me, MessageType.MSG, SeqNum, Payload)

        NextMsgNum()

        ' pMsg and pRpy are stored before transmitting, so a reply that arrives before SendFrame
        ' returns still finds them.
        pMsg = Msg
        pRpy = Reply
        Return TransmitMessage(Msg)
    End Function

    ''' <summary>
    ''' Channel 0 starts with a pending MSG of sequence 0, so the peer's first reply on it must
    ''' carry 0, and the counter moves to 1 for the first SendMSG.
    ''' </summary>
    Public Shared Function CreateChannelZero(ByVal Session As RENTAVIK.Session, ByVal Reply As Reply) As Channel
        Dim c0 As New Channel(Session, 0)

        c0.pMsg = New Message(c0, MessageType.MSG, 0, Nothing) ' force zero
        c0.NextMsgNum()

        c0.pRpy = Reply
        Return c0
    End Function


    ''' <summary>
    ''' This constructor directly maps a channel number (channel identifier)
    ''' to the provided dataport. Multiple channels may be assigned
    ''' to one dataport.
    ''' </summary>
    ''' <param name="Session">The dataport object for the new channel</param>
    ''' <param name="ChanNum">The channel number</param>
    ''' <remarks></remarks>
    Protected Friend Sub New(ByVal Session As Session, _
            ByVal ChanNum As Byte)
        mSession = Session
        mNumber = ChanNum
        SeqNum = 0

    End Sub

    ''' <summary>
    ''' This function causes the respective channel to be closed
    ''' and any outstanding replies flushed.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close()
        Me.Session.CloseChannel(Me, 200)
    End Sub

    ''' <summary>
    ''' This function is invoked by the message object in order to send
    ''' the respective message to the device 
    ''' </summary>
    ''' <param name="Msg"></param>
    ''' <remarks></remarks>
    Protected Friend Sub SendMessage(ByVal Msg As Message)
        TransmitMessage(Msg)
    End Sub

    ''' <summary>
    ''' This function is invoked by the message handler when a complete
    ''' frame is received from sender. The frame is associated with the
    ''' respective channel object and the appropriate processing done
    ''' </summary>
    ''' <param name="f">The complete frame received by the message handler</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend Function PostFrame(ByVal f As Frame) As Boolean
        ' Frames that fail the sequence check are dropped here without reaching a Reply or the
        ' MSGReceived handlers.
        If Not IsMatch(f) Then Return False

        Return MakeMESSAGE(f)
    End Function

    ''' <summary>
    ''' This function aborts the outstanding reply, if any.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Sub AbortPendingReply()
        ' pMsg and pRpy stay set, so a reply that arrives later with the matching number is still
        ' accepted and delivered to this Reply.
        If pRpy IsNot Nothing Then pRpy.Abort()
    End Sub

#Region "Message Handlers"

    Private Function TransmitMessage(ByVal b As Message) As Boolean
        Dim msg As New Frame(Me, b.Type, b.MsgNum, b.Payload)
        Return mSession.SendFrame(msg)
    End Function

    Private Function MakeMESSAGE(ByVal b As Frame) As Boolean
        Dim msg As New Message(b.Channel, b.Type, b.MsgNum, b.Payload)

        Select Case msg.Type
            ' Handlers run synchronously on the thread that called PostFrame. With no handlers
            ' attached, the message is dropped.
            Case MessageType.MSG
                ' An incoming message from the host has been received; it is
                ' passed on to the handlers of MSGReceived
                RaiseEvent MSGReceived(Me, msg)

            Case Else
                ' All other message types are handled as replies and are passed
                ' to the pending Reply object, which releases the waiting thread

                Dim rpy As Reply = pRpy

                ' Pending state is copied to a local and cleared before SetMessage wakes the
                ' waiter, so a new MSG sent by that thread at once is not wiped. Because ANS, RPY,
                ' NUL and ERR all clear it, one MSG can be answered by only one such frame;
                ' IsMatch rejects any second one.
                pMsg = Nothing           ' remove to flag reply has been serviced
                pRpy = Nothing

                If rpy IsNot Nothing Then rpy.SetMessage(msg)

        End Select

        Return False
    End Function


    ''' <summary>
    ''' This function validates that a given frame is associated with the given
    ''' channel. 
    ''' </summary>
    ''' <param name="f"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsMatch(ByVal f As Frame) As Boolean
        ' Incoming MSG frames are always accepted. Every other type needs a pending MSG with the
        ' same sequence number.
        If f.Type <> MessageType.MSG Then
            If pMsg Is Nothing Then
                AppLogger.LogMsg(LogLevel.Error, _
                                "Fatal error in chan {0} - " & _
                                "no pending sequence number", Me.Number)
                Return False
            End If

            If f.MsgNum <> pMsg.MsgNum Then
                AppLogger.LogMsg(LogLevel.Error, _
                                "Fatal error in chan {0} - " & _
                                "unexpected sequence number", Me.Number)
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Sets the next message sequence number
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub NextMsgNum()
        ' The explicit wrap avoids an OverflowException from Byte arithmetic, which VB checks by
        ' default. For example, the counter runs 254, 255, then 0.
        If (SeqNum < 255) _
        Then SeqNum += CByte(1) _
        Else SeqNum = 0
    End Sub
#End Region

End Class

End Namespace
