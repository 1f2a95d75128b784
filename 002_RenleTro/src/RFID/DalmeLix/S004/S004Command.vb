Imports RenleTro.Utility

Namespace RFID.DalmeLix.S004

    ''' <summary>
    ''' Class to hold the data for a command that will be sent to the S0xx reader.
    ''' </summary>
    ''' <remarks>By setting the CmdId and the data this class derives from the starTransmission 
    ''' class and will create the properly formatted command string that will be sent to the reader.</remarks>
    Friend Class S004Command
        Inherits StxE2Frame

        ''' <summary>
        ''' Every command from this class uses the FASTMODE frame type. The frame type and the use
        ''' of S004Support are the only ways this class differs from S002Command.
        ''' </summary>
        Private Const S004_COMMAND_FRAME_TYPE As StxE2FrameType = StxE2FrameType.FASTMODE

        ''' <summary>
        ''' Creates an S0xx class with the given command Id.
        ''' </summary>
        ''' <param name="CmdId">Command Id.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal CmdId As CommandId)
            ' The base constructor runs first so the frame type is fixed before CmdId is assigned.
            ' An out-of-range id throws here, so no object is created.
            MyBase.New(S004_COMMAND_FRAME_TYPE)

            Me.CmdId = CmdId

        End Sub

        ''' <summary>
        ''' Creates an S0xx class with the given command Id and data array.
        ''' </summary>
        ''' <param name="CmdId">Command Id.</param>
        ''' <param name="Data">Data to place in the created command string</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal CmdId As CommandId, ByVal Data As Byte())
            MyBase.New(S004_COMMAND_FRAME_TYPE)

            Me.CmdId = CmdId
            Me.SetData(Data)

        End Sub

        ''' <summary>
        ''' Creates an S0xx class with the given command Id and list of data arrays.
        ''' </summary>
        ''' <param name="CmdId">Command Id.</param>
        ''' <param name="List">List of arrays to place in the created command string</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal CmdId As CommandId, ByVal List As List(Of Byte()))
            MyBase.New(S004_COMMAND_FRAME_TYPE)

            Me.CmdId = CmdId
            ' Each array is added to mData as its own entry without going through SetData.
            ' ToString prints the entries in list order.
            Me.mData.AddRange(List)

        End Sub

        ''' <summary>
        ''' Command Id to place in the created command.
        ''' </summary>
        ''' <value>Command Id</value>
        ''' <returns>Command Id</returns>
        ''' <remarks></remarks>
        Public Property CmdId() As CommandId
            Get
                Return CType(MyBase.mFrameId, CommandId)
            End Get
            Set(ByVal value As CommandId)
                ' Keeps the id in the range 0 to 127. S002Response reads a frame id above 127 as
                ' an error code, so a command id must stay below that range.
                If value > 127 Then
                    Throw New ArgumentOutOfRangeException("CmdId", value, "The command Id must be less than 128.")
                End If
                MyBase.mFrameId = value
            End Set
        End Property

        ''' <summary>
        ''' Creates an S0xx command string that contains the command Id, data length and data in the proper format.
        ''' </summary>
        ''' <returns>S0xx command string that contains the command Id, data length and data in the proper format.</returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            ' This text is only for display. It is the command name in brackets followed by each
            ' data array.
            Dim RetString As String

            ' Build the string containing the data within this command object.
            RetString = String.Format("[{0}]", S004Support.CommandIdToString(CmdId))

            ' With no data, the result is the bracketed command name alone.
            If mData IsNot Nothing Then

                For Each dat As Byte() In mData
                    ' Arrays are appended back to back with no separator between them, unlike
                    ' S002Response, which puts a space between them.
                    RetString &= dat.AsString(", ", "0x")
                Next

            End If

            Return RetString

        End Function

    End Class

End Namespace
