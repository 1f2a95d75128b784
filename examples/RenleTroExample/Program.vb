Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.Impinj

''' <summary>
''' A caller of the RenleTro library: encodes and decodes an EPC, then, given a reader address,
''' runs one inventory on an Impinj Speedway reader over Mach1 and decodes the EPCs it reports.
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
        If args.Length > 0 Then Environment.ExitCode = RunInventory(args(0))
    End Sub

    Private Function RunInventory(ByVal ReaderAddress As String) As Integer
        Dim Reader As New Speedway()
        If Not Reader.ConnectAndWait(ReaderAddress) Then
            Console.WriteLine("no reader at {0}", ReaderAddress)
            Return 1
        End If
        Try
            If Not (Reader.BootModemAndWait() AndAlso Reader.SetRegulatoryRegionAndWait(RegulatoryRegion.Region_USA_FixedPower) _
                    AndAlso Reader.SetTxPower(Mach1Misc.TxPowerdBmToByte(21.0)) AndAlso Reader.Inventory()) Then
                Console.WriteLine("reader refused the set-up")
                Return 2
            End If
            Dim Ntf As InventoryNtf = Reader.GetNextInventoryNtf(2000)
            While Ntf IsNot Nothing
                Dim Epc = EPCAbstract.TryParseByteArray(Ntf.EPC)
                Console.WriteLine("antenna {0}: {1}", Ntf.Antenna, If(Epc Is Nothing, EPCAbstract.AsRawURIString(Ntf.EPC), Epc.GetEPCTagURIString()))
                Ntf = Reader.GetNextInventoryNtf(500)
            End While
            Reader.ModemStopAndWait()
        Finally
            Reader.Disconnect()
        End Try
        Return 0
    End Function
End Module
