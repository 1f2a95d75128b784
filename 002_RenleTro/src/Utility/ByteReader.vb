' Reads binary data from a byte array through BinaryReader, decoding 16-, 32- and 64-bit integers
' in either byte order as chosen by IsLittleEndian, which can be changed between reads. Each
' integer read takes its raw bytes, reverses them when big-endian is selected, and converts them
' with BitConverter.
Imports System
Imports System.IO

Namespace Utility

  <CLSCompliant(False)>
  Public Class ByteReader
    Inherits BinaryReader

    Protected mIsLittleEndian As Boolean

    Public Sub New(ByVal Data As Byte(), ByVal IsLittleEndian As Boolean)
      MyBase.New(New MemoryStream(Data, False))
      mIsLittleEndian = IsLittleEndian
    End Sub

    Public Property IsLittleEndian() As Boolean
      Get
        Return mIsLittleEndian
      End Get
      Set(ByVal value As Boolean)
        mIsLittleEndian = value
      End Set
    End Property

    ''' <summary>
    ''' Reads one byte and seeks back so the next read sees it again; returns False without reading
    ''' when the stream cannot seek.
    ''' </summary>
    Public Overridable Function PeekByte(ByRef Value As Byte) As Boolean
      If Me.BaseStream.CanSeek = False Then Return False
      Dim position As Long = Me.BaseStream.Position
      Value = ReadByte()
      Me.BaseStream.Position = position
      Return True
    End Function

    Public Overrides Function ReadInt16() As Short
      Dim buffer As Byte() = MyBase.ReadBytes(2)
      Me.InlineReverse(buffer)
      Return BitConverter.ToInt16(buffer, 0)
    End Function

    Public Overrides Function ReadInt32() As Integer
      Dim buffer As Byte() = MyBase.ReadBytes(4)
      Me.InlineReverse(buffer)
      Return BitConverter.ToInt32(buffer, 0)
    End Function

    Public Overrides Function ReadInt64() As Long
      Dim buffer As Byte() = MyBase.ReadBytes(8)
      Me.InlineReverse(buffer)
      Return BitConverter.ToInt64(buffer, 0)
    End Function

    Public Overrides Function ReadUInt16() As UShort
      Dim buffer As Byte() = MyBase.ReadBytes(2)
      Me.InlineReverse(buffer)
      Return BitConverter.ToUInt16(buffer, 0)
    End Function

    Public Overrides Function ReadUInt32() As UInteger
      Dim buffer As Byte() = MyBase.ReadBytes(4)
      Me.InlineReverse(buffer)
      Return BitConverter.ToUInt32(buffer, 0)
    End Function

    Public Overrides Function ReadUInt64() As ULong
      Dim buffer As Byte() = MyBase.ReadBytes(8)
      Me.InlineReverse(buffer)
      Return BitConverter.ToUInt64(buffer, 0)
    End Function

    ''' <summary>
    ''' BitConverter uses the machine's byte order; on a little-endian machine, big-endian bytes 12
    ''' 34 are reversed to 34 12 and decode as &amp;H1234.
    ''' </summary>
    Private Sub InlineReverse(ByVal b() As Byte)
      If mIsLittleEndian = False Then Array.Reverse(b)
    End Sub

  End Class

End Namespace
