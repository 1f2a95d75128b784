' Holds one ISO 15693 request: request flags, a command byte and a data payload. The constructors
' fill these fields and the properties expose them. ToString renders all three through a format
' template.
Imports RenleTro.Utility

Namespace RFID.ISO15693
Public Class ISO15693Command
    Protected mRequestFlags As RequestFlags
    Protected mCommandId As Byte
    Protected mData() As Byte = {}

    ''' <summary>
    ''' The command byte stays 0, and the data stays the empty array set by the field initializer.
    ''' </summary>
    Public Sub New(Flags As RequestFlags)
        '' <summary>Initializes a new instance of ISO15693Command where command code is not present</summary>
        mRequestFlags = Flags
    End Sub

    Public Sub New(Flags As RequestFlags, CmdId As CommandId)
        '' <summary>Initializes a new instance of ISO15693Command without data</summary>
        mRequestFlags = Flags
        mCommandId = CmdId
    End Sub

    Public Sub New(Flags As RequestFlags, CmdId As CommandId, Data() As Byte)
        mRequestFlags = Flags
        mCommandId = CmdId
        ' A Nothing payload keeps the empty array. Otherwise the bytes are copied, so later
        ' changes to the caller's array do not reach this command.
        If Data IsNot Nothing Then
            ReDim mData(Data.Length - 1)
            Array.Copy(Data, mData, Data.Length)
        End If
    End Sub

    Public Property Flags As RequestFlags
        Get
            Return mRequestFlags
        End Get
        Set(ByVal Value As RequestFlags)
            mRequestFlags = Value
        End Set
    End Property

    Public Property CmdId As Byte
        Get
            Return mCommandId
        End Get
        Set(ByVal Value As Byte)
            mCommandId = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the constructor, this stores the caller's array itself without copying it. DataLength
    ''' and ToString read mData, so it should not be Nothing.
    ''' </summary>
    Public Sub SetData(ByVal Data() As Byte)
        mData = Data
    End Sub

    Public ReadOnly Property Data As Byte()
        Get
            Return mData
        End Get
    End Property

    Public ReadOnly Property DataLength As Integer
        Get
            Return mData.Length
        End Get
    End Property

    '-- Overridden Functions
    Public Overrides Function ToString() As String
        Return String.Format(RFID_ToStringTemplate, Flags, CmdId, mData.AsString(" ", ""))
    End Function

End Class
End Namespace
