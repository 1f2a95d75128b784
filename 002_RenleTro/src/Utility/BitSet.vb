Option Explicit On
Option Strict On
Option Infer Off

Imports System

Namespace Utility

''' <summary>
''' Bit n is stored in byte n \ 8 at position n Mod 8, so the lowest bits are in byte 0. aSize can
''' be smaller than aBytes.Length * 8, which leaves spare high bits in the last byte.
''' </summary>
<CLSCompliant(False)>
Public Class BitSet
  Implements ICloneable, IComparable, IEquatable(Of BitSet)

  Private aSize As Integer
  Private aBytes As Byte()

#Region " * Constructors * "

  ''' <summary>
  ''' Constructs a new BitSet.
  ''' </summary>
  ''' <param name="NumBits">The nuMbers of bits this set should be able to hold.
  ''' (The internal array will be allocated in bytes only.  Thus, passing lower numbers than there are already bytes allocated will have no effect.)</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal NumBits As Integer)
    aSize = NumBits
    ' Rounds up to whole bytes, so 13 bits need 2 bytes. NumBits of 0 gives an empty array.
    Dim Bytes As Integer = ((NumBits + 7) \ 8)
    ReDim aBytes(Bytes - 1)
    Reset()
  End Sub

  ''' <summary>
  ''' Creates a new BitSet that is a copy of the original.
  ''' </summary>
  ''' <param name="BitSet">The BitSet to copy.</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal BitSet As BitSet)
    aSize = BitSet.Size
    ' This takes a separate copy, so the shift operators can change the new set without touching
    ' their operand.
    ReDim Me.aBytes(BitSet.aBytes.Length - 1)
    Array.Copy(BitSet.aBytes, Me.aBytes, BitSet.aBytes.Length)
  End Sub

  ''' <summary>
  ''' Creates a new BitSet that is a copy of the original.
  ''' </summary>
  ''' <param name="ByteArray">The byte array to copy.</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal ByteArray As Byte())
    ' Every bit of the supplied bytes is valid, so Size is a whole multiple of 8.
    Me.aSize = ByteArray.Length * 8
    ReDim aBytes(ByteArray.Length - 1)
    Array.Copy(ByteArray, aBytes, ByteArray.Length)
  End Sub

  ''' <summary>
  ''' Creates a BitSet from hex digits written highest bit first, the form GetHexString gives:
  ''' "1234" holds bytes {&amp;H34, &amp;H12} and 16 bits.
  ''' </summary>
  Public Sub New(ByVal HexString As String)
    Me.New(HexString.Length * 4)
    For i As Integer = 0 To aBytes.Length - 1
      Dim start As Integer = HexString.Length - 2 * (i + 1)
      Dim digits As String = If(start < 0, HexString.Substring(0, 1), HexString.Substring(start, 2))
      aBytes(i) = Byte.Parse(digits, Globalization.NumberStyles.AllowHexSpecifier)
    Next i
  End Sub

#End Region

#Region " * Public Properties * "

  ''' <summary>
  ''' Returns true if any bits are set.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property Any() As Boolean
    Get
      ' Checks whole bytes, which includes any set bits past Size in the last byte.
      For Each Value As Byte In aBytes
        If Value <> 0 Then Return True
      Next
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Returns true if no bits are set.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property None() As Boolean
    Get
      For Each Value As Byte In aBytes
        If Value <> 0 Then Return False
      Next
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Returns the number of set bits.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>Might be regarded as somewhat slow.</remarks>
  Public ReadOnly Property Count() As Integer
    Get
      ' Counts all eight bits of every byte, including any past Size.
      Dim FoundBits As Integer = 0
      For i As Integer = 0 To (aBytes.Length - 1)
        For j As Integer = 0 To 7
          Dim mask As Byte = CByte(1 << (j And 7))
          If (Me.aBytes(i) And mask) <> 0 Then
            FoundBits += 1
          End If
        Next j
      Next i
      Return FoundBits
    End Get
  End Property

  ''' <summary>
  ''' Gets the number of bits which can be stored in this set.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property Size() As Integer
    Get
      Return Me.aSize
    End Get
  End Property

#End Region

#Region " * Public Methods * "

  ''' <summary>
  ''' Changes the size of this set.
  ''' If NumBits < Size then the internal array will contain all of the original bits but some of them will not be valid if accessed.
  ''' If NumBits > Size then the internal array will contain all of the original bits and the new bits should be set false.
  ''' </summary>
  ''' <param name="NumBits">The new size of the set.</param>
  ''' <remarks></remarks>
  Public Sub Resize(ByVal NumBits As Integer)
    Dim OldSize As Integer = Me.aSize
    Me.aSize = NumBits
    ' Shrinking removes whole high bytes only. Any bits past the new Size inside the kept last
    ' byte stay as they were.
    Dim Bytes As Integer = ((NumBits + 7) \ 8)
    'Note: if Bytes > Length of original array, the new bytes should be 0 (False)
    ReDim Preserve aBytes(Bytes - 1)
    For i As Integer = OldSize To Math.Min(NumBits, ((OldSize + 7) \ 8) * 8) - 1
      Me.Reset(i)
    Next i
  End Sub

  ''' <summary>
  ''' Shifts a copy, so Value is left unchanged.
  ''' </summary>
  Public Overloads Shared Operator >>(ByVal Value As BitSet, ByVal Amount As Integer) As BitSet
    Dim NewValue As BitSet = New BitSet(Value)
    NewValue.RightShift(Amount)
    Return NewValue
  End Operator

  Public Overloads Shared Operator <<(ByVal Value As BitSet, ByVal Amount As Integer) As BitSet
    Dim NewValue As BitSet = New BitSet(Value)
    NewValue.LeftShift(Amount)
    Return NewValue
  End Operator

  ''' <summary>
  ''' In a left shift, unused bits are moved to the left.  The number of bits moved depends on the amount shifted.
  ''' Example:
  '''   00001000
  ''' << The LSB is to the right in bit shifting.
  ''' left shifted four times =
  '''   10000000
  ''' </summary>
  ''' <param name="ShiftBits"></param>
  ''' <remarks></remarks>
  Public Sub LeftShift(ByVal ShiftBits As Integer)
    ' A negative amount shifts right instead. Bits pushed past the top byte are lost, and Size
    ' does not change.
    If ShiftBits = 0 Then Exit Sub
    If ShiftBits > 0 Then 'Left shift
      Dim ShiftBytes As Integer = (ShiftBits \ 8)
      If ShiftBytes > 0 Then 'Need to shift entire bytes
        ' Runs from high to low so that each source byte is read before it is overwritten. For
        ' example, a shift of 10 on three bytes first moves bytes up by one, then shifts the bits
        ' by 2.
        For i As Integer = (Me.aBytes.Length - 1) To ShiftBytes Step -1
          Me.aBytes(i) = Me.aBytes(i - ShiftBytes)
        Next i
        For i As Integer = (Math.Min(ShiftBytes, Me.aBytes.Length) - 1) To 0 Step -1
          Me.aBytes(i) = 0
        Next i
      End If
      ShiftBits = ShiftBits Mod 8 'Reduce to less than 1 byte
      If ShiftBits > 0 Then 'Need to shift individual bits
        ' Runs from high to low so that aBytes(i - 1) is still unshifted when its top bits carry
        ' into aBytes(i). With a 3-bit shift, the carry is aBytes(i - 1) >> 5.
        For i As Integer = (Me.aBytes.Length - 1) To 0 Step -1
          Me.aBytes(i) = CByte(Me.aBytes(i) << (ShiftBits And 7))
          If i > 0 Then
            Me.aBytes(i) = CByte(Me.aBytes(i) Or CByte(Me.aBytes(i - 1) >> ((8 - ShiftBits) And 7)))
          End If
        Next i
      End If
    Else 'Right shift
      RightShift(-ShiftBits)
    End If
  End Sub

  ''' <summary>
  '''In a right shift, unused bits are moved to the right.  The number of bits moved depends on the amount shifted.
  ''' Example:
  '''   00001000
  ''' << The LSB is to the right in bit shifting.
  ''' right shifted three times =
  '''   00000001
  ''' </summary>
  ''' <param name="ShiftBits">How many bits the set should be shifted.</param>
  ''' <remarks></remarks>
  Public Sub RightShift(ByVal ShiftBits As Integer)
    If ShiftBits = 0 Then Exit Sub
    If ShiftBits > 0 Then 'Right shift
      Dim ShiftBytes As Integer = (ShiftBits \ 8)
      If ShiftBytes > 0 Then 'Need to shift entire bytes
        ' Runs from low to high so that each source byte is read before it is overwritten.
        For i As Integer = 0 To (Me.aBytes.Length - 1 - ShiftBytes)
          Me.aBytes(i) = Me.aBytes(i + ShiftBytes)
        Next i
        For i As Integer = Math.Max(Me.aBytes.Length - ShiftBytes, 0) To Me.aBytes.Length - 1
          Me.aBytes(i) = 0
        Next i
      End If
      ShiftBits = ShiftBits Mod 8 'Reduce to less than 1 byte
      If ShiftBits > 0 Then 'Need to shift individual bits
        ' Runs from low to high so that aBytes(i + 1) is still unshifted when its low bits carry
        ' into the top of aBytes(i).
        For i As Integer = 0 To (Me.aBytes.Length - 1)
          Me.aBytes(i) = CByte(Me.aBytes(i) >> (ShiftBits And 7))
          If i < Me.aBytes.Length - 1 Then
            Me.aBytes(i) = CByte(Me.aBytes(i) Or CByte(Me.aBytes(i + 1) << ((8 - ShiftBits) And 7)))
          End If
        Next i
      End If
    ElseIf ShiftBits < 0 Then 'Left shift
      LeftShift(-ShiftBits)
    End If
  End Sub

  ''' <summary>
  ''' Flips the settings of all bits.  (If they were on they are now off and vice versa.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub Flip()
    'Note that Flip will also set bits for unused trailing bits in aBytes(last) when converted to one's complement (those bits should remain unset).
    'To combat this, calculate what the last byte should be (get mask for number of valid bits) and then 'and' (mask) after one-complement operations.

    For i As Integer = 0 To (Me.aBytes.Length - 2)
      Me.aBytes(i) = CByte(Me.aBytes(i) Xor &HFF) 'Take one's complement
    Next i

    ' The mask covers the valid bits in the last byte. For aSize 13: 13 Mod 8 = 5, 1 << 5 = &H20,
    ' and minus 1 gives &H1F, which is five bits.
    Dim mask As Byte = CByte(1 << (Me.aSize Mod 8 And 7)) 'Calculate size and only the trailing bits so changes in source don't impact this too much
    If Me.aSize Mod 8 = 0 Then
      mask = &HFF
    Else
      mask = CByte(mask - 1) 'So that we can 'and' with all true bits and get the valid portion of the high bit
    End If

    'Take one's complement and then cancel out the trailing bits in the last (highest) byte
    Me.aBytes(Me.aBytes.Length - 1) = CByte(Me.aBytes(Me.aBytes.Length - 1) Xor mask)
  End Sub

  ''' <summary>
  ''' Flips the setting of the specified bit.
  ''' </summary>
  ''' <param name="BitNum">0 based index of bit to flip.</param>
  ''' <remarks></remarks>
  Public Sub Flip(ByVal BitNum As Integer)
    If BitNum >= Me.aSize Then Throw New IndexOutOfRangeException
    Dim i As Integer = (BitNum \ 8) 'The byte index
    ' BitNum 10 maps to byte 1 with mask &H04.
    Dim mask As Byte = CByte(1 << (BitNum Mod 8 And 7)) 'The bit index in the byte
    Me.aBytes(i) = CByte(Me.aBytes(i) Xor mask)
  End Sub

  ''' <summary>
  ''' Turns all bits off.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub Reset()
    For i As Integer = 0 To (Me.aBytes.Length - 1)
      Me.aBytes(i) = 0
    Next i
  End Sub

  ''' <summary>
  ''' Turns the specified bit off.
  ''' </summary>
  ''' <param name="BitNum">0 based index of bit to reset.</param>
  ''' <remarks></remarks>
  Public Sub Reset(ByVal BitNum As Integer)
    If BitNum >= Me.aSize Then Throw New IndexOutOfRangeException
    Dim i As Integer = (BitNum \ 8) 'The byte index
    Dim mask As Byte = CByte(1 << (BitNum Mod 8 And 7)) 'The bit index in the byte
    Me.aBytes(i) = CByte(Me.aBytes(i) And (Not mask))
  End Sub

  ''' <summary>
  ''' Turns all bits on.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub [Set]()
    'Note that Flip will also set bits for unused trailing bits in aBytes(last) when converted to one's complement (those bits should remain unset).
    'To combat this, calculate what the last byte should be (get mask for number of valid bits) and then 'and' (mask) after one-complement operations.
    For i As Integer = 0 To (Me.aBytes.Length - 2)
      Me.aBytes(i) = &HFF
    Next i

    Dim mask As Byte = CByte(1 << (Me.aSize Mod 8 And 7)) 'Calculate size and only the trailing bits so changes in source don't impact this too much
    If Me.aSize Mod 8 = 0 Then
      mask = &HFF
    Else
      mask = CByte(mask - 1) 'So that we can 'and' with all true bits and get the valid portion of the high bit
    End If

    ' Assigning the mask, rather than ORing it, also clears the last byte's bits past Size.
    Me.aBytes(Me.aBytes.Length - 1) = mask
  End Sub

  ''' <summary>
  ''' Turns the specified bit in the index on.
  ''' </summary>
  ''' <param name="BitNum">0 based index of bit to set.</param>
  ''' <remarks></remarks>
  Public Sub [Set](ByVal BitNum As Integer)
    If BitNum >= Me.aSize Then Throw New IndexOutOfRangeException
    Dim i As Integer = (BitNum \ 8) 'The byte index
    Dim mask As Byte = CByte(1 << (BitNum Mod 8 And 7)) 'The bit index in the byte
    Me.aBytes(i) = CByte(Me.aBytes(i) Or mask)
  End Sub

  ''' <summary>
  ''' Allows specification of the state of a certain bit index.
  ''' </summary>
  ''' <param name="BitNum">0 based index of bit to set.</param>
  ''' <param name="State">The state to set the bit to.
  ''' True for on, False for off.</param>
  ''' <remarks></remarks>
  Public Sub SetState(ByVal BitNum As Integer, ByVal State As Integer)
    If BitNum >= Me.aSize Then Throw New IndexOutOfRangeException
    Dim i As Integer = (BitNum \ 8) 'The byte index
    Dim mask As Byte = CByte(1 << (BitNum Mod 8 And 7)) 'The bit index in the byte
    Dim value As Byte = Me.aBytes(i)
    ' Clears the bit first so that any State other than 0 sets it and 0 clears it.
    value = CByte(value And (Not mask)) 'Turn bit off
    If State <> 0 Then 'Turn bit on
      value = CByte(value Or mask)
    End If
    Me.aBytes(i) = value
  End Sub

  ''' <summary>
  ''' Returns 1 or 0, not a Boolean.
  ''' </summary>
  Public Function Test(ByVal BitNum As Integer) As Integer
    If BitNum >= Me.aSize Then Throw New IndexOutOfRangeException
    Dim i As Integer = (BitNum \ 8) 'The byte index
    Dim mask As Byte = CByte(1 << (BitNum Mod 8))
    If (Me.aBytes(i) And mask) <> 0 Then
      Return 1
    End If
    Return 0
  End Function

  ''' <summary>
  ''' Byte based functions.
  ''' </summary>
  ''' <param name="Data"></param>
  ''' <param name="LastBit"></param>
  ''' <param name="FirstBit"></param>
  ''' <remarks></remarks>
  Public Sub SetBits(ByVal Data As ULong, ByVal LastBit As Integer, ByVal FirstBit As Integer)
    ' Writes the bits of Data from FirstBit upward, lowest bit first, up to LastBit. For example,
    ' Data 5 with bits 2 to 7 sets bits 2 and 4 and clears bits 3 and 5 to 7.
    Dim i As Integer = FirstBit
    While (i <= LastBit)
      Me.SetState(i, CInt(Data Mod 2))
      Data >>= 1
      i += 1
    End While
  End Sub

  Public Sub SetBits(ByVal Data As Byte, ByVal LastBit As Integer, ByVal FirstBit As Integer)
    SetBits(CULng(Data), LastBit, FirstBit)
  End Sub

  Public Sub SetBits(ByVal Data As Integer, ByVal LastBit As Integer, ByVal FirstBit As Integer)
    ' Under default overflow checking, a negative Data throws OverflowException in CULng.
    SetBits(CULng(Data), LastBit, FirstBit)
  End Sub

  Public Sub SetBits(ByVal Data As UInteger, ByVal LastBit As Integer, ByVal FirstBit As Integer)
    SetBits(CULng(Data), LastBit, FirstBit)
  End Sub

  Public Function GetBits(ByVal LastBit As Integer, ByVal FirstBit As Integer) As ULong
    Dim ret As ULong = 0
    ' Reads from LastBit down, so LastBit becomes the most significant bit of the result. Bits 4,
    ' 3, 2 holding 1, 0, 1 give 5. A range of more than 64 bits loses its top bits.
    Dim i As Integer = LastBit
    While (i >= FirstBit)
      ret <<= 1
      If Me.Test(i) <> 0 Then
        ret = ret Or 1UL
      End If
      i -= 1
    End While
    Return ret
  End Function

  ''' <summary>
  ''' Gets a copy of the bit set as a byte array
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetBytes() As Byte()
    Dim ba As Byte() = New Byte(Me.aBytes.Length - 1) {}
    Array.Copy(Me.aBytes, ba, Me.aBytes.Length)
    Return ba
  End Function

  ''' <summary>
  ''' Gets a copy of the binary representation of the bit set sorted as highest bit to lowest bit.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetBinString() As String
    Dim ret As String = ""
    ' Highest byte first, eight characters per byte, so the length is aBytes.Length * 8 even when
    ' Size is not a multiple of 8.
    For i As Integer = (Me.aBytes.Length - 1) To 0 Step -1
      For j As Integer = 7 To 0 Step -1
        Dim mask As Byte = CByte(1 << (j Mod 8))
        If (Me.aBytes(i) And mask) <> 0 Then
          ret &= "1"
        Else
          ret &= "0"
        End If
      Next j
    Next i
    Return ret
  End Function

  ''' <summary>
  ''' Gets a copy of the hex representation of the bit set sorted as highest bit to lowest bit.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetHexString() As String
    Dim ret As String = ""
    For i As Integer = (Me.aBytes.Length - 1) To 0 Step -1
      ' Highest byte first, two digits each. For example, bytes {&H34, &H12} give "1234".
      ret &= Me.aBytes(i).ToString("X2")
    Next i
    Return ret
  End Function

#End Region

#Region " * ICloneable * "

  Public Function Clone() As Object Implements ICloneable.Clone
    Return New BitSet(Me)
  End Function

#End Region

#Region " * IComparable * "

  ''' <summary>
  ''' Compares two BitSets and returns if the current instance is less than, equal to, or greater than the passed BitSet.
  ''' This comparison compares all bytes sequentially with no regard to the quantity of set bits.
  ''' (This means that if two BitSets contain values but have then sorted as different lengths then this method will return 0 (equal)
  ''' for the length of the shorter byte array while returning (- 1) (less) if the shorter is the value set and 1 (greater) if the longer is the value set.)
  ''' </summary>
  ''' <param name="obj"></param>
  ''' <returns></returns>
  ''' <remarks>Will throw an exception if the passed object is not a BitSet.
  ''' To avoid exception it is suggested that the passed object be checked before a call to CompareTo.</remarks>
  Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
    Dim bitset As BitSet = (TryCast(obj, BitSet))
    ' Returning 1 ranks this instance above Nothing and above any object that is not a BitSet.
    If bitset Is Nothing Then Return 1 'If we aren't comparing against another BitSet then let the caller be larger

    ' Compares from byte 0, which holds the lowest bits, and ignores Size. So {&H01, &H00} ranks
    ' above {&H00, &H01}, even though its bit value is smaller.
    For i As Integer = 0 To (Math.Min(aBytes.Length, bitset.aBytes.Length) - 1)
      If Me.aBytes(i) < bitset.aBytes(i) Then
        Return -1 'We are lower
      ElseIf Me.aBytes(i) > bitset.aBytes(i) Then
        Return 1 'We are higher
      End If
    Next i

    If aBytes.Length < bitset.aBytes.Length Then Return -1
    If aBytes.Length > bitset.aBytes.Length Then Return 1
    Return 0 'We are equal

  End Function

#End Region

#Region " * IEquatable(Of BitSet) * "

  ''' <summary>
  ''' Equal means the same bytes and the same byte count, whatever each set's Size is. Nothing is
  ''' never equal.
  ''' </summary>
  Public Overloads Function Equals(ByVal other As BitSet) As Boolean Implements IEquatable(Of BitSet).Equals
    Return (CompareTo(other) = 0)
  End Function

#End Region

End Class

End Namespace
