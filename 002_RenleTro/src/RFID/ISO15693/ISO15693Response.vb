' Models an ISO 15693 tag reply and decodes raw reply bytes into it. Parse reads the first byte as
' response flags. If the error flag is set, it reads the second byte as an error code; otherwise
' everything after the flags byte becomes data. The TryParse overloads wrap Parse and turn any
' exception into Nothing; one of them first copies a slice out of a larger buffer.
Imports System.Runtime.InteropServices
Imports RenleTro.Utility

Namespace RFID.ISO15693
Public Class ISO15693Response
    Protected mResponseFlags As ResponseFlags
    Protected mErrorId As Byte
    Protected mData() As Byte = {}
    Protected mIsVariableLength As Boolean

    Public Sub New(Flags As ResponseFlags)
        mResponseFlags = Flags
    End Sub

    Public Sub New(Flags As ResponseFlags, ErrId As Byte)
        mResponseFlags = Flags
        mErrorId = ErrId
        mData = {}
    End Sub

    Public Sub New(Flags As ResponseFlags, data() As Byte)
        mResponseFlags = Flags
        mData = data
    End Sub


    Public Sub SetData(Data() As Byte)
        mData = Data
    End Sub

    Public ReadOnly Property Data() As Byte()
        Get
            Return mData
        End Get
    End Property

    Public ReadOnly Property DataLength() As Integer
        Get
            Return mData.Length
        End Get
    End Property

    Public Property ErrId As ErrorId
        Get
            Return CType(mErrorId, ErrorId)
        End Get
        Set(ByVal Value As ErrorId)
            mErrorId = CByte(Value)
        End Set
    End Property

    Public ReadOnly Property IsError As Boolean
        Get
            Return (mResponseFlags And ResponseFlags.Error) <> 0
        End Get
    End Property

    Public Overrides Function ToString() As String
        If Not IsError Then _
            Return String.Format(RFID_ResponseToStringTemplate, mResponseFlags, mData.AsString(" ", ""))
        Return String.Format(RFID_ToStringErrorTemplate, mResponseFlags, ErrId)
    End Function

    ''' <summary>
    ''' Parse never sets this flag, so it stays False unless a caller assigns it.
    ''' </summary>
    Public Property IsVariableLength As Boolean
        Get
            Return mIsVariableLength
        End Get
        Set(ByVal Value As Boolean)
            mIsVariableLength = Value
        End Set
    End Property

    Public Shared Function TryParse(Bytes() As Byte, StartIndex As Integer, Length As Integer) As ISO15693Response
        Try
            ' A Length of 0 gives an empty copy, which Parse turns into Nothing. A range outside
            ' Bytes makes Array.Copy throw, and that exception is caught below.
            Dim byteCopy(Length - 1) As Byte
            Array.Copy(Bytes, StartIndex, byteCopy, 0, Length)
            Return Parse(byteCopy)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function TryParse(ByVal Bytes() As Byte) As ISO15693Response
        Try
            Return Parse(Bytes)
        Catch
        End Try
        Return Nothing
    End Function
    Public Shared Function Parse(ByVal Bytes() As Byte) As ISO15693Response
        If Bytes Is Nothing OrElse Bytes.Length = 0 Then _
            Return Nothing

        Dim resp As New ISO15693Response(CType(Bytes(0), ResponseFlags))
        ' An error reply that holds only the flags byte makes Bytes(1) throw. Parse lets that
        ' exception propagate, while TryParse returns Nothing.
        If resp.IsError Then
            resp.ErrId = CType(Bytes(1), ErrorId)
        Else
            ' For {flags, &H11, &H22} the data becomes {&H11, &H22}. A non-error reply of only the
            ' flags byte gives tmp(-1), which is an empty array.
            Dim tmp(Bytes.Length - 2) As Byte
            Array.Copy(Bytes, 1, tmp, 0, Bytes.Length - 1)
            resp.SetData(tmp)
        End If
        Return resp
    End Function
End Class
End Namespace
