Imports RenleTro.RFID.EPCglobal

''' <summary>
''' A caller of the RenleTro library: encodes and decodes an EPC.
''' </summary>
Module Program
    Sub Main(args As String())
        ' GRAI-96: company prefix 0614141 (partition 5), asset type 12345, serial 400.
        Dim grai = EPCAbstract.ParseURI("urn:epc:tag:grai-96:3.0614141.12345.400")
        Console.WriteLine("GRAI-96 hex      {0}", grai.GetHexString())
        Dim back = EPCAbstract.ParseHexString(grai.GetHexString())
        Console.WriteLine("decoded tag URI  {0}", back.GetEPCTagURIString())
        Console.WriteLine("pure identity    {0}", back.GetPureIdURIString())
        Console.WriteLine("raw URI          {0}", back.GetRawURIString())
    End Sub
End Module
