Imports System.IO
Imports System.Net.Sockets
Imports GardeNix
Imports OpenNETCF.Desktop.Communication
Imports Xunit

Public Class GardeNixTests

    ''' <summary>
    ''' Each call makes and returns a new directory named by a GUID, so tests never share one.
    ''' HandHeldTests reuses it, and only its device folder is deleted afterwards.
    ''' </summary>
    Friend Shared Function TempDir() As String
        Dim d = Path.Combine(Path.GetTempPath(), "gardenix-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    <Fact>
    Public Sub StatusSnoopSendsPairsToConnectedClientsUnlessMasked()
        ' Initialize comes before Start. The client below connects to the port Start listens on,
        ' 15000.
        StatusSnoop.Initialize()
        StatusSnoop.Start()
        Try
            Using client As New TcpClient("127.0.0.1", 15000)
                Dim until = DateTime.Now.AddSeconds(5)
                ' The server registers the client on its own, so the test polls up to 5 s for it.
                ' Pairs sent before then would have no connected client to reach.
                Do Until StatusSnoop.IsAnyoneConnected() OrElse DateTime.Now > until
                    System.Threading.Thread.Sleep(50)
                Loop
                Assert.True(StatusSnoop.IsAnyoneConnected())

                Dim masked As New StatusSnoop.NameValuePairCollection
                masked.Add(New StatusSnoop.NameValuePair("NAME", "Hidden"))
                masked.Add(New StatusSnoop.NameValuePair("DATA", "1"))
                ' With this bit set in Logging.Mask, the first SendData sends nothing; had it gone
                ' out, the bytes read below would begin with Hidden's pair. The mask is cleared
                ' before the second send.
                Logging.Mask = 1 << 28
                StatusSnoop.SendData(masked)
                Logging.Mask = 0

                Dim pairs As New StatusSnoop.NameValuePairCollection
                pairs.Add(New StatusSnoop.NameValuePair("NAME", "Reader"))
                pairs.Add(New StatusSnoop.NameValuePair("DATA", "ONLINE"))
                StatusSnoop.SendData(pairs)

                ' Each pair goes out as its value wrapped in tags of its name, concatenated in
                ' order with no separator, in ASCII.
                Dim expected = "<NAME>Reader</NAME><DATA>ONLINE</DATA>"
                client.ReceiveTimeout = 5000
                Dim buf(expected.Length - 1) As Byte, got = 0
                ' TCP may deliver the bytes in pieces, so reading repeats until the buffer holds
                ' the expected length or the stream ends. ReceiveTimeout turns a missing reply
                ' into an exception instead of a hang.
                Do While got < buf.Length
                    Dim n = client.GetStream().Read(buf, got, buf.Length - got)
                    If n = 0 Then Exit Do
                    got += n
                Loop
                Assert.Equal(expected, System.Text.Encoding.ASCII.GetString(buf, 0, got))
            End Using
        Finally
            ' Stopped in Finally so the port is released even when an assertion fails.
            StatusSnoop.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub RegistryAndExceptionHelpers()
        Assert.True(Utilities.RegCreateKey("Software\GardeNixTests"))
        Assert.True(Utilities.RegSetValue("Software\GardeNixTests", "Colour", "blue"))
        Assert.Equal("blue", Utilities.RegGetValue("Software\GardeNixTests", "Colour"))
        Assert.Equal("text/plain", Utilities.getMIMEType(".txt"))

        Dim inner As New IOException("disk")
        Dim ex As New Exception("outer", New InvalidOperationException("middle", inner))
        ' Matching is by the type of the sample instance passed in. The IOException two levels
        ' down is found, and getInnerException returns that very instance, or Nothing when no
        ' level matches.
        Assert.True(Utilities.searchExceptions(ex, New IOException()))
        Assert.Same(inner, Utilities.getInnerException(ex, New IOException()))
        Assert.Null(Utilities.getInnerException(ex, New ArgumentException()))
        ' Replacing vbCrLf with ": " lets the check pass whether the type name and message are
        ' joined by a line break or by a colon.
        Assert.Contains("IOException: disk", Utilities.getFullErrorMessage(ex).Replace(vbCrLf, ": "))
    End Sub

    <Fact>
    Public Sub ALPDecryptionGivesTheTextBack()
        For Each plain In {"x", "Password1", "The quick brown fox ~ 0123456789"}
            Dim secret = Utilities.ALPEncryption.EncryptWithALP(plain)
            ' NotEqual rules out an identity transform, which would make the round trip pass
            ' trivially.
            Assert.NotEqual(plain, secret)
            Assert.Equal(plain, Utilities.ALPEncryption.DecryptWithALP(secret))
        Next
    End Sub

    <Fact>
    Public Sub SecondsToTimeCarriesIntoMinutesAndHours()
        Assert.Equal("00:00:59", Utilities.SecondsToTime(59))
        ' 3725 = 3600 + 120 + 5, hence 01:02:05. 100000 = 27 x 3600 + 46 x 60 + 40 shows that
        ' hours are not wrapped at 24.
        Assert.Equal("01:02:05", Utilities.SecondsToTime(3725))
        Assert.Equal("27:46:40", Utilities.SecondsToTime(100000))
    End Sub

    <Fact>
    Public Sub FileMovesNumberNameClashes()
        ' Backslashes so the paths match the separator the test joins with. Both folders are new
        ' and empty.
        Dim src = TempDir().Replace("/", "\"), dest = TempDir().Replace("/", "\")
        For Each name In {"a.txt", "b.txt", "c.txt"}
            File.WriteAllText(src & "\" & name, name)
        Next
        File.WriteAllText(dest & "\a.txt", "old")
        ' a.txt and a (1).txt already exist, so the next move has to go to a (2).txt.
        File.WriteAllText(dest & "\a (1).txt", "old")

        ' The four-argument form takes source folder, source name, destination folder and wanted
        ' name, and returns the name actually used.
        Assert.Equal("a (2).txt", Utilities.ExtendedFileMove(src, "a.txt", dest, "a.txt"))
        Assert.Equal("b.txt", Utilities.ExtendedFileMove(src & "\b.txt", dest, "b.txt"))
        ' b.txt now exists from the move above, so the two-path move of c.txt gets b (1).txt. The
        ' contents read next show which file went where.
        Assert.Equal("b (1).txt", Utilities.ExtendedFileMove(src & "\c.txt", dest & "\b.txt"))
        Assert.Equal("a.txt", File.ReadAllText(dest & "\a (2).txt"))
        Assert.Equal("c.txt", File.ReadAllText(dest & "\b (1).txt"))
        ' a.txt has already left src, so moving it again throws. Assert.Throws requires exactly
        ' the Exception type.
        Assert.Throws(Of Exception)(Function() Utilities.ExtendedFileMove(src, "a.txt", dest, "z.txt"))
    End Sub

    ''' <summary>
    ''' Preorder walk: each child, then its own descendants, so the texts of controls nested inside
    ''' containers are seen too.
    ''' </summary>
    Private Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    <Fact>
    Public Sub SplashShowsTitleAndEndsWhenItsFadeIsDone()
        ' Gives this thread its message queue first: Mono attaches a timer started on a thread
        ' without one only when a window is activated, and Load's wait comes before that.
        Application.DoEvents()
        Using splash As New frmSplash(), t As New Timer With {.Interval = 200}
            ' Fires once after 200 ms (Stop comes first) and zeroes the Shared rates, ending the
            ' fade. These fields are class-wide, so they apply to every frmSplash.
            AddHandler t.Tick, Sub()
                                   t.Stop()
                                   frmSplash.opacityRate = 0
                                   frmSplash.maximizeRate = False
                                   frmSplash.minimizeRate = False
                               End Sub
            t.Start()
            splash.Show()
            ' Collected right after Show, while the splash is still open.
            Dim texts = AllControls(splash).Select(Function(c) c.Text).ToList()
            Assert.Contains("GardeNix", texts)
            Assert.Contains("783", texts)
            splash.Close()
        End Using
    End Sub

    <Fact>
    Public Sub SpinWidgetStartsStopsAndResets()
        Using host As New Form(), spin As New SpinWidget With {.Interval = 20}
            host.Controls.Add(spin)
            ' The host is shown first so the widget sits in a visible window when it starts.
            host.Show()
            spin.StartAndShow()
            System.Threading.Thread.Sleep(100)
            ' Sleep lets about five 20 ms intervals pass, and DoEvents then runs the queued ticks
            ' on this thread.
            Application.DoEvents()
            spin.Stop()
            spin.Reset()
            spin.StopAndHide()
            Assert.False(spin.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub FrontEndOpens()
        Using f As New frmFrontEnd()
            f.Show()
            Application.DoEvents()
            Assert.True(f.Visible)
            ' The form's caption is its class name.
            Assert.Equal("frmFrontEnd", f.Text)
        End Using
    End Sub
End Class

''' <summary>The handheld stand-in's folder is named by a process-wide environment variable: tests that set it share this collection.</summary>
<Collection("HandHeld")>
Public Class HandHeldTests
    <Fact>
    Public Sub HandHeldFilesGoBothWaysAndStateEventsAreRaised()
        Dim device = GardeNixTests.TempDir()
        Directory.CreateDirectory(Path.Combine(device, "HD"))
        ' Points RAPI at this folder; the HD folder inside it is the handheld's \HD root. The
        ' variable is process-wide, hence the shared collection.
        Environment.SetEnvironmentVariable(RAPI.DeviceFolderVariable, device)
        Dim mgr = ActiveSyncManager.GetInstance()
        ' The manager is one per process: an earlier test may have left it connected.
        mgr.RAPIDisconnect()
        ' The handlers are kept in variables so Finally can remove exactly them. The manager is
        ' process-wide and would otherwise keep appending to these lists in later tests.
        Dim rapiStates As New List(Of ActiveSyncManager.RAPIStates)
        Dim syncStates As New List(Of ActiveSyncManager.ActiveSyncStates)
        Dim onRapi As ActiveSyncManager.RAPIStateChangeDelegate = Sub(s, st) rapiStates.Add(st)
        Dim onSync As ActiveSyncManager.ActiveSyncStateChangeDelegate = Sub(s, st) syncStates.Add(st)
        AddHandler mgr.RAPIStateChange, onRapi
        AddHandler mgr.ActiveSyncStateChange, onSync
        Try
            Assert.True(mgr.IsDevicePresent)
            mgr.CreateHHDirectory("\HD\Data")
            Assert.True(Directory.Exists(Path.Combine(device, "HD", "Data")))

            Dim local = Path.Combine(GardeNixTests.TempDir(), "out.xml")
            File.WriteAllText(local, "<a/>")
            ' A relative name is placed under \HD\, and the full handheld path is returned.
            Assert.Equal("\HD\Data\in.xml", mgr.CopyFileTohandHeld(local, "Data\in.xml", False))
            Assert.Equal("<a/>", File.ReadAllText(Path.Combine(device, "HD", "Data", "in.xml")))
            Assert.Equal({"in.xml"}, mgr.ListHHFiles("Data\").ToArray())

            File.WriteAllText(Path.Combine(device, "HD", "moves.txt"), "m")
            Dim pulled = mgr.CopyFileToDesktop("moves.txt", False)
            ' The returned path is DesktopDirectory joined directly with the name, so
            ' DesktopDirectory ends with a separator. The copy is deleted because that folder is
            ' shared.
            Assert.Equal(ActiveSyncManager.DesktopDirectory & "moves.txt", pulled)
            Assert.Equal("m", File.ReadAllText(pulled))
            File.Delete(pulled)
            Assert.True(mgr.DeleteFileFromHandHeld("moves.txt"))
            Assert.False(File.Exists(Path.Combine(device, "HD", "moves.txt")))

            ' The first two recorded RAPI states must be Connected then Disconnected; any later
            ' ones are ignored.
            Assert.Equal({ActiveSyncManager.RAPIStates.Connected, ActiveSyncManager.RAPIStates.Disconnected}, rapiStates.Take(2).ToArray())
            Assert.Contains(ActiveSyncManager.ActiveSyncStates.Active, syncStates)
            Assert.Contains(ActiveSyncManager.ActiveSyncStates.Inactive, syncStates)
            mgr.RAPIDisconnect()
            Directory.Delete(device, True)
            ' With the device folder gone, the device counts as absent.
            Assert.False(mgr.IsDevicePresent)
        Finally
            RemoveHandler mgr.RAPIStateChange, onRapi
            RemoveHandler mgr.ActiveSyncStateChange, onSync
            ' Cleared so later HandHeld tests start with no device folder set.
            Environment.SetEnvironmentVariable(RAPI.DeviceFolderVariable, Nothing)
        End Try
    End Sub
End Class
