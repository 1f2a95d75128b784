Imports System.IO

Namespace Utility

  ''' <summary>
  ''' Writes values into a growing byte buffer. Like ByteReader it is big-endian unless
  ''' IsLittleEndian is set: multi-byte values are reversed from the machine's little-endian order.
  ''' </summary>
  <CLSCompliant(False)>
  Public Class ByteWriter
    Inherits BinaryWriter

    Protected mIsLittleEndian As Boolean

    Public Sub New()
      Me.New(False)
    End Sub

    Public Sub New(ByVal IsLittleEndian As Boolean)
      MyBase.New(New MemoryStream())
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
    ''' The bytes written so far (still readable after Close).
    ''' </summary>
    Public ReadOnly Property Data() As Byte()
      Get
        Return CType(OutStream, MemoryStream).ToArray()
      End Get
    End Property

    Public Overrides Sub Write(ByVal value As Short)
      WriteOrdered(BitConverter.GetBytes(value))
    End Sub

    Public Overrides Sub Write(ByVal value As UShort)
      WriteOrdered(BitConverter.GetBytes(value))
    End Sub

    Public Overrides Sub Write(ByVal value As Integer)
      WriteOrdered(BitConverter.GetBytes(value))
    End Sub

    Public Overrides Sub Write(ByVal value As UInteger)
      WriteOrdered(BitConverter.GetBytes(value))
    End Sub

    Public Overrides Sub Write(ByVal value As Long)
      WriteOrdered(BitConverter.GetBytes(value))
    End Sub

    Public Overrides Sub Write(ByVal value As ULong)
      WriteOrdered(BitConverter.GetBytes(value))
    End Sub

    Private Sub WriteOrdered(ByVal b() As Byte)
      If BitConverter.IsLittleEndian <> mIsLittleEndian Then Array.Reverse(b)
      MyBase.Write(b)
    End Sub

  End Class

End Namespace
