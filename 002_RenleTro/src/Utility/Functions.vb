Imports System.Runtime.CompilerServices

Namespace Utility

  ''' <summary>
  ''' Small shared helpers and constants used across RenleTro.
  ''' </summary>
  <CLSCompliant(False)>
  Public Module Functions

    ''' <summary>Prefix of an EPC raw URI (the same text as EPCAbstract's).</summary>
    Public Const URI_RAW_PREFIX As String = RFID.EPCglobal.EPCAbstract.URI_RAW_PREFIX

    ''' <summary>
    ''' A URI with four colon-separated parts before "bits.x&lt;hex&gt;", for example
    ''' "urn:epc:id:idpat:96.x3034…": the bit count and the hex-encoded identifier.
    ''' </summary>
    Public Const RegExUriPureIdL3 As String = "^urn:epc:[A-Za-z0-9-]+:[A-Za-z0-9-]+:\d+\.x[0-9A-Fa-f]+$"

    ''' <summary>Reinterprets the bits of a byte as a signed byte (&amp;HFF gives -1).</summary>
    Public Function ByteToSByte(ByVal Value As Byte) As SByte
      If Value > 127 Then Return CSByte(CInt(Value) - 256)
      Return CSByte(Value)
    End Function

    ''' <summary>
    ''' Each byte as two upper-case hex digits after Prefix, joined by Separator: {1, &amp;HAB}
    ''' with ", " and "0x" gives "0x01, 0xAB".
    ''' </summary>
    <Extension()>
    Public Function AsString(ByVal Data As Byte(), ByVal Separator As String, ByVal Prefix As String) As String
      If Data Is Nothing Then Return ""
      Return String.Join(Separator, Data.Select(Function(b) Prefix & b.ToString("X2")))
    End Function

  End Module

End Namespace
