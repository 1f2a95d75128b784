Imports RenleTro.Utility

Namespace RFID.DalmeLix.S002

    ''' <summary>
    ''' Class to hold the data for a response that will be returned from the S0xx reader.  This class has an S0xx command string as its input.  The CmdId and a byte array for the data will be extracted from the command string and set within this object for later use.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class S002Response
        Inherits StxE2Frame

        ''' <summary>
        ''' Creates an instance of the S0xx response based on the given StxE2Frame.
        ''' </summary>
        ''' <param name="Frame">The StxE2Frame as returned from the reader.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal Frame As StxE2Frame)
            ' Takes its frame id and data from a frame already received from the reader.
            MyBase.New(Frame)
        End Sub

        ''' <summary>
        ''' Creates an instance of the S0xx response based on the given frame Id and data.
        ''' </summary>
        ''' <param name="FrameId">The frame Id to assign to this reply.</param>
        ''' <param name="Data">The data to assign to this reply.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal FrameId As Byte, ByVal Data As Byte())
            ' There is no explicit base constructor call, so the base parameterless constructor
            ' runs and the frame type is whatever it sets.
            mFrameId = FrameId
            SetData(Data)
        End Sub

        ''' <summary>
        ''' Function to create an instance of the S002Response class based on a StxE2Frame object.
        ''' </summary>
        ''' <param name="Frame">Frame to construct the S002Respone from.</param>
        ''' <returns>S0xx Begin referring to the reader message.</returns>
        ''' <remarks></remarks>
        Public Shared Function FromStxFrame(ByVal Frame As StxE2Frame) As S002Response

            ' Nothing in gives Nothing out, so callers test the result rather than catching an
            ' exception.
            If Frame IsNot Nothing Then
                Return New S002Response(Frame)
            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' If it is a response to a command, this is the command Id to which the response belongs.
        ''' </summary>
        ''' <value>Command Id</value>
        ''' <returns>Command Id</returns>
        ''' <remarks></remarks>
        Public Property CmdId As CommandId
            Get
                ' CmdId and ErrorId both read and write the same mFrameId. IsError decides which
                ' one is meaningful.
                Return CType(MyBase.mFrameId, CommandId)
            End Get
            Set(ByVal value As CommandId)
                ' Unlike the command classes there is no range check, because a reply id above 127
                ' is a valid error id.
                MyBase.mFrameId = value
            End Set
        End Property

        ''' <summary>
        ''' If the message is not a valid command or had an error in processing the command, the Error ID is given.
        ''' </summary>
        ''' <value>Error ID</value>
        ''' <returns>Error ID</returns>
        ''' <remarks></remarks>
        Public Property ErrorId() As ErrorId
            Get
                Return CType(MyBase.mFrameId, S002.ErrorId)
            End Get
            Set(ByVal value As ErrorId)
                MyBase.mFrameId = value
            End Set
        End Property


        ''' <summary>
        ''' Indicates if the message contains an error.  Returns True if the messgage contains an ErrorId, False otherwise.
        ''' </summary>
        ''' <returns>Boolean that indicates it the response contains an error response or not.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsError() As Boolean
            Get
                ' Frame ids 0 to 127 are command replies and 128 to 255 are error codes. For
                ' example, 133 is an error and 5 is a command reply.
                Return (MyBase.mFrameId > 127)
            End Get
        End Property

        ''' <summary>
        ''' Provides a message to give the user a description of the contents of this class.
        ''' </summary>
        ''' <returns>The message providing the data assigned to this class.</returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            Dim RetString As String = Nothing

            If Not IsError Then

                ' Build the string containing the command Id and data within this claas.
                RetString = String.Format("[{0}]", S002Support.CommandIdToString(CmdId))

                If mData IsNot Nothing Then

                    For Each dat As Byte() In mData
                        ' A space follows each array and the last one is trimmed after the loop,
                        ' so arrays end up separated by single spaces.
                        RetString &= dat.AsString(", ", "0x") & " "
                    Next

                    ' Trim the last space off the end.
                    RetString = RetString.TrimEnd(" "c)

                End If
            Else
                ' Build the string containing the error Id within this claas.
                RetString = String.Format("Id: 0x{0:X02}, ErrorId: {1}", FrameId, S002Support.ErrorIdToString(ErrorId))
            End If

            Return RetString

        End Function

    End Class

End Namespace
