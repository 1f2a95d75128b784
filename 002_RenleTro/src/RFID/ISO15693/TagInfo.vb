Imports System.Runtime.InteropServices
Imports RenleTro.Utility

Namespace RFID.ISO15693
''' <summary>
''' Needed because the public UID field is UInt64, which is not CLS-compliant.
''' </summary>
<CLSCompliant(False)> _
Public Class TagInfo
    Public InformationFlag As InfoFlag
    Public DSFID As Byte
    Public AFI As Byte
    Public ICRef As Byte

    Public UID As UInt64

    ''' <summary>
    ''' Both fields hold the bytes as read from the tag, one less than the real values, so use the
    ''' Actual properties for counts. Both stay 0 when the memory size is absent, and TotalMemory
    ''' then reports 1.
    ''' </summary>
    Public NumBlocks As Integer
    Public BlockSize As Integer

    Public Sub New()
    End Sub

    Public Sub New(TagUID As UInt64)
        UID = TagUID
    End Sub

    Public ReadOnly Property ActualBlockSize As Integer
        '-- ISO 15693 data block size is "chip implementation dependent" but "lock block" command
        '-- can be used to determine block size. Block size is 32 bits (4 bytes) is most of the tags.
        Get
            Return BlockSize + 1
        End Get
    End Property

    Public ReadOnly Property ActualNumBlocks As Integer
        Get
            Return NumBlocks + 1
        End Get
    End Property

    ''' <summary>
    ''' NumBlocks 27 and BlockSize 3 give 28 blocks of 4 bytes, so 112 bytes.
    ''' </summary>
    Public ReadOnly Property TotalMemory As Integer
        Get
            Return ActualBlockSize * ActualNumBlocks
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Me.UID.ToString("X16")
    End Function

    ''' <summary>
    ''' Any failure, such as a reply too short for the flagged fields, gives Nothing.
    ''' </summary>
    Friend Shared Function TryParse(b As ISO15693Response) As TagInfo
        Try
            Return Parse(b)
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' b.Data must start at the information flags; ISO15693Response.Parse has already removed the
    ''' response flags byte.
    ''' </summary>
    Friend Shared Function Parse(b As ISO15693Response) As TagInfo
        Dim ti As TagInfo
        Dim br As ByteReader
        ' GetSystemInfo response structure is as follows, after command ID code:
        '   INFORMATION-FLAGS   -   one byte
        '   UID                 -   eight bytes
        '   DSFID               ---
        '   AFI                 ---
        '   VICC MEMORY SIZE    ---
        '   IC REFERENSE        -   one byte
        '
        ' Blocks below written in order corresponding to return type structure

        ti = New TagInfo
        ' Reads move through Data in order, and each optional field is read only when its flag is
        ' set. Reordering a read shifts every later field.
        br = New ByteReader(b.Data, True)

        ' Reading and setting InfoFlags
        ti.InformationFlag = CType(br.ReadByte(), InfoFlag)
        ' Reading 8 bytes of UID following the flags byte
        ti.UID = br.ReadUInt64

        ' Reading rest of GetSystemInfo response
        If (ti.InformationFlag And InfoFlag.DSFIDPresent) <> 0 Then ti.DSFID = br.ReadByte
        If (ti.InformationFlag And InfoFlag.AFIPresent) <> 0 Then ti.AFI = br.ReadByte
        If (ti.InformationFlag And InfoFlag.VICCMemorySizePresent) <> 0 Then
            ti.NumBlocks = CType(br.ReadByte, Integer)
            ti.BlockSize = CType(br.ReadByte, Integer)
        End If
        If (ti.InformationFlag And InfoFlag.ICReferencePresent) <> 0 Then ti.ICRef = br.ReadByte
        Return ti
    End Function
End Class
End Namespace
