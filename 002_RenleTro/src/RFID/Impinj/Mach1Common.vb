' Encodes and decodes parameters as flat byte sequences in four layouts. Mandatory fixed values
' appear as their bytes alone. Mandatory variable arrays are a UInt16 byte count followed by the
' elements. Optional parameters put an id byte in front of either of those forms. Mach1ParamWriter
' appends to one ByteWriter in call order, and Mach1ParamReader walks one ByteReader forward. The
' stream carries no type tags, so the reader must call the Read methods matching the writer's
' calls in the same order, using PeekOptParamId to choose between optional parameters.
Imports RenleTro.Utility
Namespace RFID.Impinj
''' <summary>
''' Decodes a parameter byte array one value at a time. The caller picks each Read method, because
''' only the optional id byte tells one parameter from another.
''' </summary>
Public Class Mach1ParamReader
    ''' <summary>
    ''' A single cursor shared by every Read method, so each call starts where the previous one
    ''' stopped.
    ''' </summary>
    Private mReader As ByteReader

    Public Sub New(ByVal Data() As Byte)

        ' The array is wrapped as is and not parsed ahead; all decoding happens lazily as the Read
        ' methods are called.
        mReader = New ByteReader(Data, False)

    End Sub

    Public ReadOnly Property EndOfData() As Boolean
        Get
            ' True once every byte has been consumed, and true immediately when Data is empty.
            Return (mReader.BaseStream.Position = mReader.BaseStream.Length)
        End Get
    End Property

    Public Function PeekOptParamId() As Byte
        Dim ParamId As Byte
        ' PeekByte reports whether a byte was available; on success the id is returned so the
        ' caller can choose the matching ReadOpt method.
        If mReader.PeekByte(ParamId) Then Return ParamId
        ' Reached when PeekByte reports no byte, for example at the end of the data; EndOfData
        ' tells that case apart from a real id of 0.
        Return 0
    End Function

#Region "Mandatory, Fixed length"

    ''' <summary>
    ''' Mandatory fixed values carry no id and no length, so the caller must already know the type
    ''' at this position.
    ''' </summary>
    Public Function ReadManFixBoolean() As Boolean
        Return mReader.ReadBoolean()
    End Function

    Public Function ReadManFixUInt8() As Byte
        Return mReader.ReadByte()
    End Function

    Public Function ReadManFixUInt16() As UInt16
        Return mReader.ReadUInt16()
    End Function

    Public Function ReadManFixUInt32() As UInt32
        Return mReader.ReadUInt32()
    End Function

    Public Function ReadManFixUint64() As UInt64
        Return mReader.ReadUInt64()
    End Function

    Public Function ReadManFixInt8() As SByte
        Return mReader.ReadSByte()
    End Function

    Public Function ReadManFixInt16() As Int16
        Return mReader.ReadInt16()
    End Function

    Public Function ReadManFixInt32() As Int32
        Return mReader.ReadInt32()
    End Function

    Public Function ReadManFixInt64() As Int64
        Return mReader.ReadInt64()
    End Function

#End Region

#Region "Mandatory, variable length"

    Public Function ReadManVarUInt8() As Byte()
        ' The prefix counts bytes, not elements, matching what WriteManVar writes.
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        Dim valueCount As Integer = byteCount \ 1
        ' With a byte count of 0 this declares values(-1), an empty array, and the loop below does
        ' not run.
        Dim values(valueCount - 1) As Byte
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadByte()
        Next
        Return values
    End Function

    Public Function ReadManVarUInt16() As UInt16()
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        ' Integer division turns the byte count into an element count, for example 6 bytes giving
        ' 3 UInt16 values.
        Dim valueCount As Integer = byteCount \ 2
        Dim values(valueCount - 1) As UInt16
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadUInt16()
        Next
        Return values
    End Function

    Public Function ReadManVarUInt32() As UInt32()
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        ' For example, a prefix of 12 gives 12 \ 4 = 3 UInt32 values.
        Dim valueCount As Integer = byteCount \ 4
        Dim values(valueCount - 1) As UInt32
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadUInt32()
        Next
        Return values
    End Function

    Public Function ReadManVarUInt64() As UInt64()
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        ' For example, a prefix of 16 gives 2 UInt64 values.
        Dim valueCount As Integer = byteCount \ 8
        Dim values(valueCount - 1) As UInt64
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadUInt64()
        Next
        Return values
    End Function

    Public Function ReadManVarSByte() As SByte()
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        ' Single-byte elements, so the element count equals the byte count.
        Dim valueCount As Integer = byteCount \ 1
        Dim values(valueCount - 1) As SByte
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadSByte()
        Next
        Return values
    End Function

    Public Function ReadManVarInt16() As Int16()
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        Dim valueCount As Integer = byteCount \ 2
        Dim values(valueCount - 1) As Int16
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadInt16()
        Next
        Return values
    End Function

    Public Function ReadManVarInt32() As Int32()
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        Dim valueCount As Integer = byteCount \ 4
        Dim values(valueCount - 1) As Int32
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadInt32()
        Next
        Return values
    End Function

    Public Function ReadManVarInt64() As Int64()
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        Dim valueCount As Integer = byteCount \ 8
        Dim values(valueCount - 1) As Int64
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadInt64()
        Next
        Return values
    End Function

#End Region

#Region "Optional, fixed length"

    Public Function ReadOptFixUInt8() As Byte
        ' The leading byte is the parameter id written by WriteOptFix; it is read only to move
        ' past it, and only the value is returned.
        Dim foo As Byte = mReader.ReadByte()
        Return mReader.ReadByte()
    End Function

    Public Function ReadOptFixUInt16() As UInt16
        ' Same layout for every width: one id byte, then the value's bytes.
        Dim foo As Byte = mReader.ReadByte()
        Return mReader.ReadUInt16()
    End Function

    Public Function ReadOptFixUInt32() As UInt32
        Dim foo As Byte = mReader.ReadByte()
        Return mReader.ReadUInt32()
    End Function

    Public Function ReadOptFixUInt64() As UInt64
        Dim foo As Byte = mReader.ReadByte()
        Return mReader.ReadUInt64()
    End Function

    Public Function ReadOptFixInt8() As SByte
        Dim foo As Byte = mReader.ReadByte()
        Return mReader.ReadSByte()
    End Function

    Public Function ReadOptFixInt16() As Int16
        Dim foo As Byte = mReader.ReadByte()
        Return mReader.ReadInt16()
    End Function

    Public Function ReadOptFixInt32() As Int32
        Dim foo As Byte = mReader.ReadByte()
        Return mReader.ReadInt32()
    End Function

    Public Function ReadOptFixInt64() As Int64
        Dim foo As Byte = mReader.ReadByte()
        Return mReader.ReadInt64()
    End Function

#End Region

#Region "Optional, variable length"

    Public Function ReadOptVarUInt8() As Byte()
        ' Layout is id byte, UInt16 byte count, then the elements, which is what WriteOptVar
        ' produces.
        Dim foo As Byte = mReader.ReadByte()
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        ' The id is not checked against anything; PeekOptParamId is how a caller learns it before
        ' calling here.
        Dim valueCount As Integer = byteCount \ 1
        Dim values(valueCount - 1) As Byte
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadByte()
        Next
        Return values
    End Function

    Public Function ReadOptVarUInt16() As UInt16()
        Dim foo As Byte = mReader.ReadByte()
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        ' For example, id 5, count 4 and two UInt16 values decode to a 2-element array after 1 + 2
        ' + 4 = 7 bytes are consumed.
        Dim valueCount As Integer = byteCount \ 2
        Dim values(valueCount - 1) As UInt16
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadUInt16()
        Next
        Return values
    End Function

    Public Function ReadOptVarUInt32() As UInt32()
        Dim foo As Byte = mReader.ReadByte()
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        Dim valueCount As Integer = byteCount \ 4
        Dim values(valueCount - 1) As UInt32
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadUInt32()
        Next
        Return values
    End Function

    Public Function ReadOptVarUInt64() As UInt64()
        Dim foo As Byte = mReader.ReadByte()
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        Dim valueCount As Integer = byteCount \ 8
        Dim values(valueCount - 1) As UInt64
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadUInt64()
        Next
        Return values
    End Function

    Public Function ReadOptVarInt8() As SByte()
        Dim foo As Byte = mReader.ReadByte()
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        Dim valueCount As Integer = byteCount \ 1
        Dim values(valueCount - 1) As SByte
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadSByte()
        Next
        Return values
    End Function

    Public Function ReadOptVarInt16() As Int16()
        Dim foo As Byte = mReader.ReadByte()
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        Dim valueCount As Integer = byteCount \ 2
        Dim values(valueCount - 1) As Int16
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadInt16()
        Next
        Return values
    End Function

    Public Function ReadOptVarInt32() As Int32()
        Dim foo As Byte = mReader.ReadByte()
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        Dim valueCount As Integer = byteCount \ 4
        Dim values(valueCount - 1) As Int32
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadInt32()
        Next
        Return values
    End Function

    Public Function ReadOptVarInt64() As Int64()
        Dim foo As Byte = mReader.ReadByte()
        Dim byteCount As UInt16 = mReader.ReadUInt16()
        Dim valueCount As Integer = byteCount \ 8
        Dim values(valueCount - 1) As Int64
        For i As Integer = 0 To valueCount - 1
            values(i) = mReader.ReadInt64()
        Next
        Return values
    End Function

#End Region

End Class

''' <summary>
''' Builds a parameter byte array by appending each Write call's bytes to one buffer in order.
''' </summary>
Public Class Mach1ParamWriter
    ''' <summary>
    ''' Upper bound, in bytes, on the element data of a variable-length parameter; the 2-byte count
    ''' and any id byte are not included.
    ''' </summary>
    Private Const DataLengthMax As UInt16 = 1023
    ''' <summary>
    ''' Holds every byte written so far; no method removes or rewrites bytes.
    ''' </summary>
    Private mWriter As ByteWriter

    Public Sub New()

        mWriter = New ByteWriter()

    End Sub

    Public ReadOnly Property Data() As Byte()
        Get
            ' Gives the bytes accumulated so far, so it is read after all parameters have been
            ' written.
            Return mWriter.Data
        End Get
    End Property

#Region "Mandatory, Fixed length"

    ''' <summary>
    ''' Mandatory fixed values are written bare, with no id or length, and are read back with the
    ''' ReadManFix method of the same type.
    ''' </summary>
    Public Sub WriteManFix(ByVal value As Byte)
        mWriter.Write(value)
    End Sub

    Public Sub WriteManFix(ByVal value As UInt16)
        mWriter.Write(value)
    End Sub

    Public Sub WriteManFix(ByVal value As UInt32)
        mWriter.Write(value)
    End Sub

    Public Sub WriteManFix(ByVal value As UInt64)
        mWriter.Write(value)
    End Sub

    Public Sub WriteManFix(ByVal value As SByte)
        mWriter.Write(value)
    End Sub

    Public Sub WriteManFix(ByVal value As Int16)
        mWriter.Write(value)
    End Sub

    Public Sub WriteManFix(ByVal value As Int32)
        mWriter.Write(value)
    End Sub

    Public Sub WriteManFix(ByVal value As Int64)
        mWriter.Write(value)
    End Sub

#End Region

#Region "Mandatory, variable length"

    Public Sub WriteManVar(ByVal values() As Byte)
        ' The byte count is the element count times the element size; a null array throws on
        ' values.Length before anything is written.
        Dim length As UInt16 = values.Length * 1
        ' The check comes before the count is written, so a rejected array leaves Data unchanged.
        If length > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        ' This count is what ReadManVar divides by the element size to rebuild the array.
        mWriter.Write(length)
        For Each value As Byte In values
            mWriter.Write(value)
        Next
    End Sub

    Public Sub WriteManVar(ByVal values() As UInt16)
        ' At 2 bytes each, the largest accepted array has 511 elements (1022 bytes); 512 elements
        ' make 1024 and throw.
        Dim length As UInt16 = values.Length * 2
        If length > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        mWriter.Write(length)
        For Each value As UInt16 In values
            mWriter.Write(value)
        Next
    End Sub

    Public Sub WriteManVar(ByVal values() As UInt32)
        ' At 4 bytes each, up to 255 elements fit (1020 bytes); 256 elements give 1024 and throw.
        Dim length As UInt16 = values.Length * 4
        If length > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        mWriter.Write(length)
        For Each value As UInt32 In values
            mWriter.Write(value)
        Next
    End Sub

    Public Sub WriteManVar(ByVal values() As UInt64)
        ' At 8 bytes each, up to 127 elements fit (1016 bytes); 128 give 1024 and throw.
        Dim length As UInt16 = values.Length * 8
        If length > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        mWriter.Write(length)
        For Each value As UInt64 In values
            mWriter.Write(value)
        Next
    End Sub

    Public Sub WriteManVar(ByVal values() As SByte)
        ' One byte per element, so up to 1023 elements are accepted.
        Dim length As UInt16 = values.Length * 1
        If length > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        mWriter.Write(length)
        For Each value As SByte In values
            mWriter.Write(value)
        Next
    End Sub

    Public Sub WriteManVar(ByVal values() As Int16)
        ' Same limit as the UInt16 overload: up to 511 elements.
        Dim length As UInt16 = values.Length * 2
        If length > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        mWriter.Write(length)
        For Each value As Int16 In values
            mWriter.Write(value)
        Next
    End Sub

    Public Sub WriteManVar(ByVal values() As Int32)
        ' Same limit as the UInt32 overload: up to 255 elements.
        Dim length As UInt16 = values.Length * 4
        If length > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        mWriter.Write(length)
        For Each value As Int32 In values
            mWriter.Write(value)
        Next
    End Sub

    Public Sub WriteManVar(ByVal values() As Int64)
        ' Same limit as the UInt64 overload: up to 127 elements.
        Dim length As UInt16 = values.Length * 8
        If length > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        mWriter.Write(length)
        For Each value As Int64 In values
            mWriter.Write(value)
        Next
    End Sub

#End Region

#Region "Optional, fixed length"

    ''' <summary>
    ''' The id byte comes first so a reader can peek at it to see which parameter follows; the value
    ''' is written after it with no length.
    ''' </summary>
    Public Sub WriteOptFix(ByVal ParamId As Byte, ByVal value As Byte)
        mWriter.Write(ParamId)
        mWriter.Write(value)
    End Sub

    ''' <summary>
    ''' For example, id 3 and value 0x0102 add 1 + 2 = 3 bytes.
    ''' </summary>
    Public Sub WriteOptFix(ByVal ParamId As Byte, ByVal value As UInt16)
        mWriter.Write(ParamId)
        mWriter.Write(value)
    End Sub

    Public Sub WriteOptFix(ByVal ParamId As Byte, ByVal value As UInt32)
        mWriter.Write(ParamId)
        mWriter.Write(value)
    End Sub

    Public Sub WriteOptFix(ByVal ParamId As Byte, ByVal value As UInt64)
        mWriter.Write(ParamId)
        mWriter.Write(value)
    End Sub

    Public Sub WriteOptFix(ByVal ParamId As Byte, ByVal value As SByte)
        mWriter.Write(ParamId)
        mWriter.Write(value)
    End Sub

    Public Sub WriteOptFix(ByVal ParamId As Byte, ByVal value As Int16)
        mWriter.Write(ParamId)
        mWriter.Write(value)
    End Sub

    Public Sub WriteOptFix(ByVal ParamId As Byte, ByVal value As Int32)
        mWriter.Write(ParamId)
        mWriter.Write(value)
    End Sub

    Public Sub WriteOptFix(ByVal ParamId As Byte, ByVal value As Int64)
        mWriter.Write(ParamId)
        mWriter.Write(value)
    End Sub

#End Region

#Region "Optional, variable length"

    Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As Byte)
        ' The length is checked before the id is written, so a rejected array adds no bytes
        ' to Data.
        If values.Length * 1 > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        mWriter.Write(ParamId)
        WriteManVar(values)
    End Sub

    Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As UInt16)
        ' Checking here, before the id is written, keeps a rejected array from leaving a lone id
        ' byte in Data.
        If values.Length * 2 > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        mWriter.Write(ParamId)
        ' WriteManVar repeats the check and then writes the byte count and the elements, giving
        ' the id, count, elements layout that ReadOptVar reads.
        WriteManVar(values)
    End Sub

    Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As UInt32)
        ' For example, 300 UInt32 values are 1200 bytes, over 1023, so this throws and nothing is
        ' written.
        If values.Length * 4 > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        mWriter.Write(ParamId)
        WriteManVar(values)
    End Sub

    Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As UInt64)
        ' The limit gives at most 127 UInt64 values here.
        If values.Length * 8 > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        mWriter.Write(ParamId)
        WriteManVar(values)
    End Sub

    Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As SByte)
        If values.Length * 1 > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        mWriter.Write(ParamId)
        WriteManVar(values)
    End Sub

    Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As Int16)
        If values.Length * 2 > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        mWriter.Write(ParamId)
        WriteManVar(values)
    End Sub

    Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As Int32)
        If values.Length * 4 > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        mWriter.Write(ParamId)
        WriteManVar(values)
    End Sub

    Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As Int64)
        ' The limit gives at most 127 Int64 values, the same as the UInt64 overload.
        If values.Length * 8 > DataLengthMax Then Throw New ArgumentException(String.Format("Length must be {0} bytes or less", DataLengthMax))
        mWriter.Write(ParamId)
        WriteManVar(values)
    End Sub

#End Region

End Class
End Namespace
