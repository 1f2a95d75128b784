' Wraps a device frame as a response whose id byte means either a command or an error. An id above
' 127 is read as an error. ToString prints the command name and hex data bytes, or the error name.
' FromFrame turns a base frame into a response and passes Nothing through unchanged.
Imports RenleTro.Utility

Namespace RFID.DalmeLix.S004
    Friend Class S004Response
        Inherits StxE2Frame

        Public Sub New(ByVal b As StxE2Frame)
            MyBase.New(b)
        End Sub

        Public Sub New(ByVal b As Byte, ByVal f As Byte())
            mFrameId = b
            SetData(f)
        End Sub

        ''' <summary>
        ''' CmdId and ErrId read and write the same mFrameId byte, so check IsError to know which
        ''' reading is meaningful.
        ''' </summary>
        Public Property CmdId As CommandId
            Get
                Return CType(mFrameId, CommandId)
            End Get

            Set(ByVal value As CommandId)
                mFrameId = value
            End Set
        End Property


        Public Property ErrId As ErrorId
            Get
                Return CType(mFrameId, ErrorId)
            End Get

            Set(ByVal value As ErrorId)
                mFrameId = value
            End Set
        End Property

        Public ReadOnly Property IsError() As Boolean
            Get
                ' The high bit marks an error: id 129 is an error, while 5 is a command.
                Return (mFrameId > 127)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Dim s As String = Nothing
            If Not IsError() Then
                s = String.Format("[{0}]", S004Support.CommandIdToString(CmdId))
                If Not mData Is Nothing Then
                    For Each bb As Byte() In mData
                        s += bb.AsString(" ", "x2") + " "
                    Next

                    ' Removes the space left after the last data group.
                    s = s.TrimEnd(" "c)
                End If
            Else
                s = String.Format("[{0}]: Error={1}", FrameId, S004Support.ErrorIdToString(ErrId))
            End If

            Return s
        End Function

        Public Shared Function FromFrame(b As StxE2Frame) As S004Response
            If Not b Is Nothing Then
                Return New S004Response(b)
            End If

            ' Nothing in gives Nothing out.
            Return Nothing
        End Function
    End Class
End Namespace
