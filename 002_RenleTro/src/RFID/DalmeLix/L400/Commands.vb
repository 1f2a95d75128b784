Imports RenleTro.Utility

Namespace RFID.DalmeLix.L400
    ''' <summary>
    ''' This class represent a command that the client send to the reader
    ''' </summary>
    ''' <remarks>This class will check the direction in the command Id before 
    ''' setting the PayloadId</remarks>
    Friend Class L400Command
        Inherits StxNGPayload

        Public Sub New(Other As StxNGPayload)
            MyBase.New(Other)
        End Sub


        ''' <summary>
        ''' Base constructor, without all the data
        ''' </summary>
        ''' <param name="CmdIdParam"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal CmdIdParam As CommandId)
            ' The CmdId setter range check runs before any data is attached, so an id above &H7FFF
            ' throws and no payload is built. The same order holds in every constructor below.
            Me.CmdId = CmdIdParam
        End Sub

        ''' <summary>
        ''' Will also set the data
        ''' </summary>
        ''' <param name="CmdIdParam"></param>
        ''' <param name="Data"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal CmdIdParam As CommandId, ByVal Data() As Byte)
            Me.CmdId = CmdIdParam
            MyBase.SetData(Data)
        End Sub

        Public Sub New(ByVal CmdIdParam As CommandId, ByVal Data As Boolean)
            Me.CmdId = CmdIdParam
            MyBase.AppendData(Data)
        End Sub

        Public Sub New(ByVal CmdIdParam As CommandId, ByVal Data As Byte)
            Me.CmdId = CmdIdParam
            MyBase.AppendData(Data)
        End Sub

        Public Sub New(ByVal CmdIdParam As CommandId, ByVal Data As UInt16)
            Me.CmdId = CmdIdParam
            MyBase.AppendData(Data)
        End Sub

        Public Sub New(ByVal CmdIdParam As CommandId, ByVal Data As UInt32)
            Me.CmdId = CmdIdParam
            MyBase.AppendData(Data)
        End Sub


        Public Property CmdId() As CommandId
            Get
                Return CType(mPayloadId, CommandId)
            End Get
            Set(ByVal Value As CommandId)
                ' The top bit of the 16-bit id is reserved, since L400Response.IsError treats any
                ' id above &H7FFF as an error code. A command must therefore stay at or below
                ' 32767.
                If Value > 32767 Then Throw New ArgumentOutOfRangeException("CmdId", Value, "CmdId can not be greater than 32767 (&H7FFF)")
                mPayloadId = CType(Value, UInt16)
            End Set
        End Property

        ''' <summary>
        ''' Will show the command Id as string
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0} ({1:X4})", Misc.CommandIdToString(CmdId), mData.AsString("", ""))
        End Function

    End Class

    ''' <summary>
    ''' This class represent a response to a command
    ''' </summary>
    Friend Class L400Response
        Inherits StxNGPayload

        Public Sub New(ByVal Other As StxNGPayload)
            MyBase.New(Other)
        End Sub
        Public Sub New(ByVal PayloadIdParam As UInt16, ByVal Data() As Byte)
            mPayloadId = PayloadIdParam
            MyBase.SetData(Data)
        End Sub

        ''' <summary>
        ''' The setter ignores the value, so a response keeps the id it was received with.
        ''' </summary>
        Public Property CmdId() As CommandId
            Get
                Return CType(mPayloadId, CommandId)
            End Get
            Set(ByVal Value As CommandId)
                'NO-OP
            End Set
        End Property

        ''' <summary>
        ''' Returns the error id
        ''' </summary>
        Public Property ErrorId() As ErrorId
            Get
                ' This reads the same stored id as CmdId, and the value is meaningful as an error
                ' only when IsError is True.
                Return CType(mPayloadId, ErrorId)
            End Get
            Set(ByVal Value As ErrorId)
                mPayloadId = CType(Value, UInt16)
            End Set
        End Property

        Public ReadOnly Property IsError() As Boolean
            Get
                ' Error replies are those with the top bit of the id set, from &H8000 to &HFFFF.
                Return mPayloadId > &H7FFF
            End Get
        End Property

        ''' <summary>
        ''' Will show the command Id or error Id as string
        ''' </summary>
        Public Overrides Function ToString() As String
            If Not Me.IsError Then
                Return String.Format("{0} ({1:X4})", Misc.CommandIdToString(Me.CmdId), mData.AsString("", ""))
            Else
                Return String.Format("Error: {0} (0x{1:X4})", Misc.ErrorIdToString(Me.ErrorId), Me.PayloadId)
            End If
        End Function

        ''' <summary>
        ''' A Nothing payload returns Nothing, so callers can pass a failed read straight through.
        ''' </summary>
        Public Shared Function Create(Base As StxNGPayload) As L400Response
            If Base Is Nothing Then
                Return Nothing
            Else
                Return New L400Response(Base)
            End If
        End Function
    End Class
End Namespace
