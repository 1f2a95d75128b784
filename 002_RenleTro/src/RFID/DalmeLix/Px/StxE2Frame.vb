Imports RenleTro.Utility

Namespace RFID.DalmeLix.Px

    ''' <summary>
    ''' Base class for all Px commands
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class PxCommand
        Inherits StxE2Frame

        ''' <summary>
        ''' Every command built from a CommandId uses the non-addressed frame type.
        ''' </summary>
        Private Const MsgFrameType As StxE2FrameType = StxE2FrameType.NOTADDRESSED

        ''' <summary>
        ''' Take an existing StxE2Frame and re-cast it as a PxCommand
        ''' </summary>
        ''' <param name="oFrame">Frame to recast</param>
        ''' <remarks></remarks>
        Sub New(ByVal oFrame As StxE2Frame)
            MyBase.New(oFrame)
        End Sub

        ''' <summary>
        ''' Create a new PxCommand
        ''' </summary>
        ''' <param name="lCmdId">Command ID for this request</param>
        ''' <remarks></remarks>
        Sub New(ByVal lCmdId As CommandId)
            MyBase.New(MsgFrameType)
            CmdId = lCmdId
        End Sub

        ''' <summary>
        ''' Create a new PxCommand with arguments added
        ''' </summary>
        ''' <param name="lCmdId">Command ID for this request</param>
        ''' <param name="data">parameters to add to this request</param>
        ''' <remarks></remarks>
        Sub New(ByVal lCmdId As CommandId, ByVal data() As Byte)
            MyBase.New(MsgFrameType)
            CmdId = lCmdId
            ' The ID is set before the data, so an ID out of range throws before any data is
            ' attached.
            SetData(data)
        End Sub

        ''' <summary>
        ''' Get/Set the CommandID
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property CmdId() As CommandId
            Get
                Return mFrameId
            End Get
            Set(ByVal value As CommandId)
                ' PxResponse.Failed treats an ID above 0x7F as an error, so a command ID must stay
                ' below 0x80 to be told apart from one.
                If (value > &H7F) Then Throw New ArgumentOutOfRangeException("CmdId", value, "CmdId must be < 0x80")
                mFrameId = value
            End Set
        End Property


        ''' <summary>
        ''' String representation of this command
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            Dim SB As String = PxSupport.CommandIdToString(CmdId) & " : "
            ' With no data, only the name and the " : " separator are returned.
            If mData Is Nothing Then Return SB

            ' Each data array is appended with no separator between arrays.
            For Each CurrData As Byte() In mData
                SB &= ArrayEx.AsString(CurrData)
            Next
            Return SB
        End Function


    End Class

    ''' <summary>
    ''' Base class for all Px responses
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class PxResponse
        Inherits StxE2Frame

        ''' <summary>
        ''' Transform an existing StxE2Frame into a PxResponse
        ''' </summary>
        ''' <param name="oFrame">Frame to transform</param>
        ''' <remarks></remarks>
        Sub New(ByVal oFrame As StxE2Frame)
            MyBase.New(oFrame)
        End Sub

        ''' <summary>
        ''' Create a new Px Response
        ''' </summary>
        ''' <param name="lCmdId">CmdId passed traced with command</param>
        ''' <remarks></remarks>
        Sub New(ByVal lCmdId As Byte, ByVal data() As Byte)
            ' The byte is either the echoed command ID or, above 0x7F, an error ID.
            mFrameId = lCmdId
            SetData(data)
        End Sub

        ''' <summary>
        ''' Get the original Request Command ID, <commandid>, that this
        '''response refers to
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property CmdId() As CommandId
            Get
                ' CmdId and ErrId read the same byte; Failed tells which reading applies.
                Return mFrameId
            End Get
            Set(ByVal value As CommandId)
            End Set
        End Property

        ''' <summary>
        ''' if command failed, this contains the Error Id
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ErrId() As ErrorId
            Get
                Return mFrameId
            End Get
            Set(ByVal value As ErrorId)
                mFrameId = value
            End Set
        End Property


        ''' <summary>
        ''' Did the command fail?
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Failed() As Boolean
            Get
                ' An ID above 0x7F marks the response as failed.
                Return (mFrameId > &H7F)
            End Get
        End Property

        ''' <summary>
        ''' String representation of this response
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            Dim sb As String = Nothing

            If Not Me.Failed Then
                sb = String.Format("CmdId: {0}, ", PxSupport.CommandIdToString(CmdId))
                ' A successful response with no data ends after "CmdId: name, ".
                If mData Is Nothing Then Return sb
                For Each CurrData As Byte() In mData
                    sb &= ArrayEx.AsString(CurrData)
                Next
            Else
                ' The raw ID is printed as two hex digits, so 133 shows as "0x85".
                sb = String.Format("CmdId: 0x{0:X2}, Error '{1}'", FrameId, PxSupport.ErrorIdToString(ErrId))
            End If
            Return sb
        End Function

        ''' <summary>
        ''' Try to convert an StxE2Frame into an PxResponse
        ''' </summary>
        ''' <param name="oFrame">Frame to try to convert</param>
        ''' <returns>PxResponse if conversion succeeds, Nothing otherwise</returns>
        Public Shared Function ConvertToPxResponse(ByVal oFrame As StxE2Frame) As PxResponse
            ' Any frame that is not Nothing is wrapped without checking its content; use Failed to
            ' detect an error.
            If Not oFrame Is Nothing Then
                Return New PxResponse(oFrame)
            Else
                Return Nothing
            End If

        End Function


    End Class


End Namespace
