Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports GardeNix
Imports Mobile_Cart
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.Impinj
Imports RenleTro.Windows.Forms
Imports Xunit

''' <summary>
''' The program's main window started as ControlApp starts it (frmMain on its own UI thread) against
''' the SQL, LLRP reader and I/O board stand-ins; shared by the MobileCart tests. It uses the fixed
''' ports 5084 and 14220, so it lives in the non-parallel Port14220 collection.
''' </summary>
Public Class CartFixture
    Implements IDisposable

    Public Const SqlPort As Integer = 11434
    Public Shared ReadOnly ProductA As New GRAI96(0, 6, 614141UL, 12345UI, 0UL)
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "mobilecart-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly TagFile, InputFile, OutputLog, SqlConnectionString As String
    Public Form As frmMain
    Private ReadOnly Sql, Board As StandIn
    Private ReadOnly Ui As Thread
    Public Reader As StandIn

    Public Sub New()
        Directory.CreateDirectory(Dir)
        TagFile = Path.Combine(Dir, "tags.txt") : File.WriteAllText(TagFile, "")
        InputFile = Path.Combine(Dir, "inputs.txt") : File.WriteAllText(InputFile, "")
        OutputLog = Path.Combine(Dir, "outputs.log")
        SqlConnectionString = "Data Source=127.0.0.1," & SqlPort & ";Initial Catalog=DravotraGalaxy;User ID=GalaxyStation;Password=station"
        Dim schema = Path.Combine(StandIn.RepoRoot, "003_MobileCart", "sql", "schema.sql")
        Sql = New StandIn("SqlServerStandIn", SqlPort & " """ & Path.Combine(Dir, "db.sqlite") & """ """ & schema & """", SqlPort)
        Dim da As New DataAccess(DataAccess.enumDBType.SqlServer, SqlConnectionString)
        da.ExecuteNonQuery("INSERT INTO PRODUCT VALUES ('PALLET-A','Pallet A','T---',614141,12345)")
        StartReader()
        Board = New StandIn("IOBoardStandIn", "--port 14220 --inputs """ & InputFile & """ --log """ & OutputLog & """", 14220)

        Dim s = Mobile_Cart.My.MySettings.Default
        s.SettingsUpgraded = True
        s.StationId = "T1"
        s.SQLConnectionString = SqlConnectionString
        s.DravotraDBConnString = SqlConnectionString
        s.ImpinjIPAddress = "127.0.0.1"
        s.SensorIOIPAddress = "127.0.0.1"
        s.Amazon_Prefixes = "AMZN"
        s.RFID_DisableReadDelay = 0.5
        s.View = "Details"

        Ui = New Thread(Sub()
                            Form = New frmMain()
                            Application.Run(Form)
                        End Sub)
        Ui.IsBackground = True
        Ui.SetApartmentState(ApartmentState.STA)
        Ui.Start()
        Assert.True(WaitFor(Function() Form IsNot Nothing AndAlso Form.IsHandleCreated, 30000))
        WaitForIdle()
    End Sub

    ''' <summary>Waits until the system manager has its event queue (its start is done) and shows Idle.</summary>
    Public Sub WaitForIdle()
        Dim queue = GetType(SystemManager).GetField("mEventQueue", BindingFlags.NonPublic Or BindingFlags.Instance)
        Assert.True(WaitFor(Function() Run(Function() Form.lblStatusValue.Text) = "IDLE" AndAlso queue.GetValue(SysMgr) IsNot Nothing, 60000))
    End Sub

    Public Sub StartReader()
        Reader = New StandIn("LlrpReaderStandIn", "-p 5084 -f """ & TagFile & """", 5084)
    End Sub

    Public Shared Function WaitFor(cond As Func(Of Boolean), Optional ms As Integer = 10000) As Boolean
        Dim until = DateTime.Now.AddMilliseconds(ms)
        While Not cond()
            If DateTime.Now > until Then Return False
            Thread.Sleep(50)
        End While
        Return True
    End Function

    ''' <summary>Runs f on the window's UI thread.</summary>
    Public Function Run(Of T)(f As Func(Of T)) As T
        Dim ar = Form.BeginInvoke(f)
        If Not ar.AsyncWaitHandle.WaitOne(20000) Then
            Throw New TimeoutException("UI thread busy; open: " & String.Join(" | ", Application.OpenForms.Cast(Of Form).Select(Function(w) w.GetType().Name & ": " & w.Text & " " & String.Join(" ", w.Controls.OfType(Of Label)().Select(Function(l) l.Text)))))
        End If
        Return CType(Form.EndInvoke(ar), T)
    End Function

    Public Sub Run(a As Action)
        Run(Function()
                a()
                Return True
            End Function)
    End Sub

    ''' <summary>Starts a on the UI thread without waiting (for actions that open a modal box).</summary>
    Public Sub Post(a As Action)
        Form.BeginInvoke(a)
    End Sub

    ''' <summary>Waits for a BigMessageBox, presses the button with the result, waits until the box has closed and returns its text.</summary>
    Public Function Answer(result As DialogResult, Optional ms As Integer = 15000) As String
        Dim text As String = Nothing
        Dim box As BigMessageBox = Nothing
        Assert.True(WaitFor(Function()
                                text = Run(Function()
                                               box = Application.OpenForms.OfType(Of BigMessageBox)().FirstOrDefault()
                                               If box Is Nothing Then Return Nothing
                                               box.DialogResult = result
                                               Return String.Join(vbLf, box.Controls.OfType(Of Label)().Select(Function(l) l.Text))
                                           End Function)
                                Return text IsNot Nothing
                            End Function, ms), "no message box")
        Assert.True(WaitFor(Function() Not Run(Function() box.Visible), ms), "message box still open")
        Return text
    End Function

    Public Function Member(name As String) As Object
        Dim t = GetType(frmMain)
        Dim f = t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance)
        If f IsNot Nothing Then Return Run(Function() f.GetValue(Form))
        Return Run(Function() t.GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form))
    End Function

    Public Sub Invoke(name As String, ParamArray args As Object())
        Dim m = GetType(frmMain).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance)
        Run(Sub() m.Invoke(Form, args))
    End Sub

    Public ReadOnly Property SysMgr As SystemManager
        Get
            Return CType(Member("mSysMgr"), SystemManager)
        End Get
    End Property

    ''' <summary>Hands one batch of reads to the window as SystemManager's TagRead does.</summary>
    Public Sub Reads(ParamArray hex As String())
        Dim batch As New ArrayList()
        For Each h In hex
            batch.Add(New TagActivity(Enumerable.Range(0, h.Length \ 2).Select(Function(i) Convert.ToByte(h.Substring(i * 2, 2), 16)).ToArray(), New Byte() {}))
        Next
        Invoke("mSysMgr_TagRead", batch)
    End Sub

    Public Shared Function Grai(asset As UInteger, serial As ULong) As String
        Return New GRAI96(0, 6, 614141UL, asset, serial).GetHexString()
    End Function

    Public Shared Function Ascii(text As String) As String
        Return String.Concat(text.Select(Function(c) AscW(c).ToString("X2")))
    End Function

    ''' <summary>Fills the shipment details and picks the tag type item; returns when the order waits.</summary>
    Public Sub StartShipment(item As ToolStripMenuItem, Optional expected As String = "3")
        Run(Sub()
                Form.txtContainer.Text = "C1"
                Form.txtOrderNumber.Text = "ORD1"
                Form.txtQuantityExpected.Text = expected
                Form.cboProduct.SelectedIndex = Form.cboProduct.FindStringExact("PALLET-A")
            End Sub)
        Run(Sub() item.PerformClick())
        Assert.True(WaitFor(Function() Not SysMgr.IsReady))
    End Sub

    ''' <summary>Clears the staging (Cancel Shipment) so the next test starts from Idle.</summary>
    Public Sub CancelShipment()
        Run(Sub() Form.chkSensor.Checked = False)
        Post(Sub() Form.CancelShipmentToolStripMenuItem.PerformClick())
        Answer(DialogResult.Yes)
        Assert.True(WaitFor(Function() SysMgr.IsReady AndAlso Not SysMgr.IsScanning))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The program's reader and I/O board links must be gone before the next test takes their ports.
        Try
            SysMgr.ShutdownWithWait(20000)
            Invoke("TearDownSensorIOBox")
            ' Mono's WinForms is not safe with a second UI thread, so the window's thread ends too.
            Run(Sub() Form.Dispose())
            Ui.Join(10000)
        Catch ex As Exception
        End Try
        Board.Dispose() : Reader.Dispose() : Sql.Dispose()
        Try
            Directory.Delete(Dir, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

<Collection("Port14220")>
Public Class MobileCartTests
    Implements IClassFixture(Of CartFixture)

    Private ReadOnly C As CartFixture

    Public Sub New(fixture As CartFixture)
        C = fixture
    End Sub

    Private Function Rows(sql As String) As DataRowCollection
        Return New DataAccess(DataAccess.enumDBType.SqlServer, C.SqlConnectionString).ExecuteQuery(sql).Tables(0).Rows
    End Function

    ' The window shows station id, date, Reader and Database ONLINE and state Idle.
    <Fact>
    Public Sub StartShowsStationDateOnlineLinksAndIdle()
        Assert.Equal(Mobile_Cart.My.MySettings.Default.StationId, C.Run(Function() C.Form.lblStationIdValue.Text))
        Assert.StartsWith(DateTime.Now.ToString("ddMMMyyyy"), C.Run(Function() C.Form.tsslDateTime.Text))
        Assert.True(CartFixture.WaitFor(Function() C.Run(Function() C.Form.tsslSpeedwayStatusValue.Text) = "ONLINE"))
        Assert.True(CartFixture.WaitFor(Function() C.Run(Function() C.Form.tsslDatabaseStatusValue.Text) = "ONLINE"))
        Assert.Equal("IDLE", C.Run(Function() C.Form.lblStatusValue.Text))
        Assert.Contains("PALLET-A", C.Run(Function() C.Form.cboProduct.Items.Cast(Of Object).Select(Function(o) o.ToString()).ToList()))
    End Sub

    ' An empty order number is refused with its message; the EuropeanUni item then starts the
    ' shipment and the system waits for the sensor.
    <Fact>
    Public Sub EuropeanUniItemStartsShipmentAndEmptyOrderIsRefused()
        C.Post(Sub()
                   C.Form.txtContainer.Text = "C1"
                   C.Form.txtOrderNumber.Text = ""
                   C.Form.EuropeanUniTagsToolStripMenuItem.PerformClick()
               End Sub)
        Assert.Contains("no order number entered", C.Answer(DialogResult.OK))
        C.StartShipment(C.Form.EuropeanUniTagsToolStripMenuItem)
        Assert.True(CartFixture.WaitFor(Function() C.Run(Function() C.Form.lblStatusMessage.Text) = "WAITING Devinewell"))
        Assert.False(C.SysMgr.IsReady)
        C.CancelShipment()
    End Sub

    ' The prefix rule: in Amazon mode reads are decoded as text; one without an allowed
    ' prefix is listed red as a bad tag.
    <Fact>
    Public Sub AmazonShipmentKeepsPrefixedTagsAndMarksOthersBad()
        C.StartShipment(C.Form.AmazonTagsToolStripMenuItem)
        Assert.Equal("WAITING Amazon", C.Run(Function() C.Form.lblStatusMessage.Text))
        C.Reads(CartFixture.Ascii("AMZN00000001"))
        C.Reads(CartFixture.Ascii("XXXX00000002"), CartFixture.Ascii("AMZN00000003"))
        Dim items = C.Run(Function() C.Form.lvTagLog.Items.Cast(Of ListViewItem).Select(Function(i) Tuple.Create(i.Text, i.BackColor)).ToList())
        Assert.Equal(3, items.Count)
        Assert.Equal("AMZN00000001", items(0).Item1)
        Assert.NotEqual(Color.Red, items(0).Item2)
        Assert.Equal(CartFixture.Ascii("XXXX00000002"), items(1).Item1)
        Assert.Equal(Color.Red, items(1).Item2)
        Assert.Equal("AMZN00000003", items(2).Item1)
        C.CancelShipment()
    End Sub

    ' The product match: the reader's tags (sensor box ticked) are listed once each with the
    ' counts; a tag of another product is marked red.
    <Fact>
    Public Sub ScannedTagsAreListedOnceWithCountsAndOtherProductMarked()
        File.WriteAllLines(C.TagFile, {CartFixture.Grai(12345, 1), CartFixture.Grai(12345, 2), CartFixture.Grai(777, 3)})
        Try
            C.StartShipment(C.Form.EuropeanUniTagsToolStripMenuItem)
            C.Run(Sub() C.Form.chkSensor.Checked = True)
            Assert.True(CartFixture.WaitFor(Function() C.Run(Function() C.Form.lvTagLog.Items.Count) = 3))
            Assert.True(CartFixture.WaitFor(Function() CInt(C.Run(Function() C.Form.lblTotalTags.Text)) > 6))
            Assert.Equal(3, C.Run(Function() C.Form.lvTagLog.Items.Count))
            Assert.Equal("3", C.Run(Function() C.Form.lblTagCount.Text))
            Assert.Equal("0", C.Run(Function() C.Form.lblRemaining.Text))
            Dim red = C.Run(Function() C.Form.lvTagLog.Items.Cast(Of ListViewItem).Where(Function(i) i.BackColor = Color.Red).Select(Function(i) CType(i.Tag, GRAI96).AssetType).ToList())
            Assert.Equal({777UI}, red)
        Finally
            File.WriteAllText(C.TagFile, "")
            C.CancelShipment()
        End Try
    End Sub

    ' Input 0 going active while the shipment waits starts reading (Scanning, lamp 3);
    ' its release stops reading after RFID_DisableReadDelay (Waiting, lamp 2).
    <Fact>
    Public Sub SensorInputStartsAndStopsReading()
        C.StartShipment(C.Form.EuropeanUniTagsToolStripMenuItem)
        Assert.True(CartFixture.WaitFor(Function() File.Exists(C.OutputLog) AndAlso File.ReadAllLines(C.OutputLog).LastOrDefault(Function(l) l.StartsWith("OUTPUT 2")) = "OUTPUT 2 1"))
        File.AppendAllText(C.InputFile, "0 0" & vbLf)
        Assert.True(CartFixture.WaitFor(Function() C.Run(Function() C.Form.lblStatusValue.Text) = "SCANNING"))
        Assert.True(CartFixture.WaitFor(Function() C.SysMgr.IsScanning))
        Assert.True(CartFixture.WaitFor(Function() File.ReadAllLines(C.OutputLog).LastOrDefault(Function(l) l.StartsWith("OUTPUT 3")) = "OUTPUT 3 1"))
        File.AppendAllText(C.InputFile, "0 1" & vbLf)
        Assert.True(CartFixture.WaitFor(Function() C.Run(Function() C.Form.lblStatusValue.Text) = "WAITING"))
        Assert.True(CartFixture.WaitFor(Function() Not C.SysMgr.IsScanning))
        Assert.Equal("OUTPUT 2 1", File.ReadAllLines(C.OutputLog).Last(Function(l) l.StartsWith("OUTPUT 2")))
        C.CancelShipment()
    End Sub

    ' Save Shipment writes one readergroup row and one tag row per listed tag; a tag
    ' removed before saving is not saved.
    <Fact>
    Public Sub SaveWritesGroupAndTagRowsWithoutRemovedTag()
        C.StartShipment(C.Form.EuropeanUniTagsToolStripMenuItem)
        C.Reads(CartFixture.Grai(12345, 11), CartFixture.Grai(12345, 12), CartFixture.Grai(12345, 13))
        C.Run(Sub()
                  C.Form.lvTagLog.Items(1).Selected = True
                  C.Form.btnRemoveEntry.PerformClick()
              End Sub)
        Assert.Equal("2", C.Run(Function() C.Form.lblTagCount.Text))
        C.Post(Sub() C.Form.btnStopOrder.PerformClick())
        C.Answer(DialogResult.Yes)
        Assert.True(CartFixture.WaitFor(Function() C.SysMgr.IsReady))

        Dim group = Rows("SELECT date FROM readergroup WHERE upc = 'C1' AND kanban = 'ORD1'")
        Assert.True(group.Count >= 1)
        Dim uri = Function(serial As ULong)
                      Dim g As New GRAI96(0, 6, 614141UL, 12345UI, serial)
                      Return Replace(g.GetEPCTagURIString(), g.UriEpcTagPrefix, "")
                  End Function
        Dim saved = Rows("SELECT uri FROM tag").Cast(Of DataRow).Select(Function(r) r("uri").ToString()).ToList()
        Assert.Contains(uri(11), saved)
        Assert.Contains(uri(13), saved)
        Assert.DoesNotContain(uri(12), saved)
    End Sub

    ' A single read lists each tag once; OK selects the chosen tag in the shipment list.
    <Fact>
    Public Sub SingleReadListsDistinctTagsAndOkSelectsThem()
        C.StartShipment(C.Form.EuropeanUniTagsToolStripMenuItem)
        C.Reads(CartFixture.Grai(12345, 21), CartFixture.Grai(12345, 22))
        ' The Read Single Tag item StartOrder leaves enabled in an EuropeanUni order.
        C.Run(Sub() C.Form.ReadSingleTagAmazonToolStripMenuItem.PerformClick())
        Assert.True(CartFixture.WaitFor(Function() C.SysMgr.IsScanning))
        C.Reads(CartFixture.Grai(12345, 22))
        C.Reads(CartFixture.Grai(12345, 22))
        C.Reads(CartFixture.Grai(12345, 21))
        Assert.Equal(2, C.Run(Function() C.Form.lvSingleRead.Items.Count))
        Assert.Equal(2, C.Run(Function() C.Form.lvTagLog.Items.Count))
        C.Run(Sub()
                  C.Form.lvSingleRead.Items(0).Selected = True
                  C.Form.btnSingleReadOK.PerformClick()
              End Sub)
        Dim selected = C.Run(Function() C.Form.lvTagLog.SelectedItems.Cast(Of ListViewItem).Select(Function(i) CType(i.Tag, GRAI96).SerialNumber).ToList())
        Assert.Equal({22UL}, selected)
        Assert.False(CBool(C.Member("mbSingleReadActive")))
        C.CancelShipment()
    End Sub

    ' Cancel clears the staging and stops the order; the tags are not kept for a save.
    <Fact>
    Public Sub CancelClearsStagingAndStopsOrder()
        C.StartShipment(C.Form.EuropeanUniTagsToolStripMenuItem)
        C.Reads(CartFixture.Grai(12345, 31))
        C.CancelShipment()
        Assert.Equal(0, C.Run(Function() C.Form.lvTagLog.Items.Count))
        Assert.Null(C.Member("mTagList"))
        Assert.True(C.Run(Function() C.Form.btnStartOrder.Enabled))
        Assert.False(CBool(C.Member("scanOnSensor")))
    End Sub

    ' Bad-tag batch: at save every bad tag of the order is reported in one message with its count.
    <Fact>
    Public Sub BadTagsOfTheOrderAreReportedTogetherAtSave()
        C.StartShipment(C.Form.EuropeanUniTagsToolStripMenuItem)
        C.Reads(CartFixture.Grai(555, 41), CartFixture.Grai(555, 42))
        C.Reads(CartFixture.Grai(555, 42))
        C.Reads(CartFixture.Ascii("XXXX"), CartFixture.Grai(556, 43))
        C.Post(Sub() C.Form.btnStopOrder.PerformClick())
        C.Answer(DialogResult.Yes)
        Dim report = C.Answer(DialogResult.OK)
        Assert.StartsWith("3 bad tag(s) found in order:", report)
        Assert.Contains(New GRAI96(0, 6, 614141UL, 556UI, 43UL).GetEPCTagURIString(), report)
        Assert.True(CartFixture.WaitFor(Function() C.SysMgr.IsReady))
        ' Tags of another product are not saved with the order.
        Dim bad As New GRAI96(0, 6, 614141UL, 555UI, 41UL)
        Dim saved = Rows("SELECT uri FROM tag").Cast(Of DataRow).Select(Function(r) r("uri").ToString()).ToList()
        Assert.DoesNotContain(Replace(bad.GetEPCTagURIString(), bad.UriEpcTagPrefix, ""), saved)
    End Sub

    ' Options shows the panel of the chosen node, refuses a blank station id and saves a good
    ' one; the system manager is restarted with it.
    <Fact>
    Public Sub OptionsShowPanelsValidateAndRestartSystemManager()
        Dim oldMgr = C.SysMgr
        C.Post(Sub() C.Form.mnuOptions.PerformClick())
        Dim opts As frmOptions = Nothing
        Assert.True(CartFixture.WaitFor(Function()
                                            opts = C.Run(Function() Application.OpenForms.OfType(Of frmOptions)().FirstOrDefault())
                                            Return opts IsNot Nothing AndAlso C.Run(Function() opts.Visible)
                                        End Function))
        Assert.True(C.Run(Function() opts.pnlGeneral.Visible))
        C.Run(Sub() opts.tvwOptions.SelectedNode = opts.tvwOptions.Nodes("NodeSQLDatabase"))
        Assert.True(C.Run(Function() opts.pnlSQLDatabase.Visible AndAlso Not opts.pnlGeneral.Visible))

        C.Post(Sub()
                   opts.txtStationId.Text = ""
                   opts.btnOK.PerformClick()
               End Sub)
        Assert.Contains("station ID is not specified", C.Answer(DialogResult.No))
        Assert.True(C.Run(Function() opts.Visible AndAlso opts.pnlGeneral.Visible))

        C.Run(Sub()
                  opts.txtStationId.Text = "T2"
                  opts.btnOK.PerformClick()
              End Sub)
        Assert.True(CartFixture.WaitFor(Function() C.Run(Function() C.Form.lblStationIdValue.Text) = "T2"))
        Assert.NotSame(oldMgr, C.SysMgr)
        Assert.Equal("T2", C.SysMgr.StationId)
        C.WaitForIdle()
    End Sub

    ' The View menu changes the list view and keeps the choice in My.Settings.View.
    <Fact>
    Public Sub ViewMenuChangesAndKeepsListView()
        C.Run(Sub() C.Form.SmallIconToolStripMenuItem.PerformClick())
        Assert.Equal(View.SmallIcon, C.Run(Function() C.Form.lvTagLog.View))
        Assert.Equal("SmallIcon", Mobile_Cart.My.MySettings.Default.View)
        C.Run(Sub() C.Form.DetailsToolStripMenuItem.PerformClick())
        Assert.Equal(View.Details, C.Run(Function() C.Form.lvTagLog.View))
        Assert.Equal("Details", Mobile_Cart.My.MySettings.Default.View)
    End Sub

    ' Clicking the status re-checks the reader: connected, nothing to report.
    <Fact>
    Public Sub StatusClickRechecksReader()
        Assert.Equal(CInt(SystemManager.eInitErrMsg.InitESuccess), C.SysMgr.Initialize())
        C.Invoke("lblStatusValue_Click", C.Form.lblStatusValue, EventArgs.Empty)
        Assert.Empty(C.Run(Function() Application.OpenForms.OfType(Of Form)().Where(Function(f) f IsNot C.Form).ToList()))
    End Sub

    ' A lost reader gives Fault (lamp 4) and clicking the status reports it; Reset
    ' Fault with the reader back returns to Idle.
    <Fact>
    Public Sub LostReaderGivesFaultAndResetReturnsToIdle()
        C.Reader.Dispose()
        Try
            ' Any event wakes the system manager's loop, which then checks its links.
            Assert.True(CartFixture.WaitFor(Function() Not C.SysMgr.ReaderIsOnLine))
            C.SysMgr.StopOrder()
            Assert.True(CartFixture.WaitFor(Function() C.Run(Function() C.Form.lblStatusValue.Text) = "FAULT"))
            Assert.True(C.Run(Function() C.Form.btnResetFault.Visible))
            Assert.True(CartFixture.WaitFor(Function() File.ReadAllLines(C.OutputLog).LastOrDefault(Function(l) l.StartsWith("OUTPUT 4")) = "OUTPUT 4 1"))
            Assert.NotEqual(CInt(SystemManager.eInitErrMsg.InitESuccess), C.SysMgr.Initialize())
        Finally
            C.StartReader()
        End Try
        C.Run(Sub() C.Form.btnResetFault.PerformClick())
        C.WaitForIdle()
        Assert.False(C.Run(Function() C.Form.btnResetFault.Visible))
        Assert.True(CartFixture.WaitFor(Function() File.ReadAllLines(C.OutputLog).Last(Function(l) l.StartsWith("OUTPUT 1")) = "OUTPUT 1 1"))
    End Sub

    ' The logo opens the About box with the program's version; Exit asks first and No keeps
    ' the window open.
    <Fact>
    Public Sub AboutShowsVersionAndExitAsksFirst()
        C.Invoke("picLogo_Click", C.Form.picLogo, EventArgs.Empty)
        Dim about = C.Run(Function() Application.OpenForms.OfType(Of AboutBox)().Single())
        Assert.Contains("Version " & GetType(frmMain).Assembly.GetName().Version.ToString(), C.Run(Function() about.lblText.Text))
        C.Run(Sub() about.Close())
        C.Post(Sub() C.Form.mnuExit.PerformClick())
        C.Answer(DialogResult.No)
        Assert.True(C.Run(Function() C.Form.Visible))
    End Sub

    ' The application log fills the log list and the day's log file.
    <Fact>
    Public Sub LogListAndDayFileFill()
        Assert.Contains("System Started", C.Run(Function() String.Join(vbLf, C.Form.lvwAppLog.Items.Cast(Of ListViewItem).Select(Function(i) String.Join(" ", i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))))))
        Dim day = Directory.GetFiles(Path.GetDirectoryName(GetType(RenleTro.Logger.AppLogger).Assembly.Location), "*.Log." & DateTime.Now.ToString("yyyyMMdd") & ".txt")
        Assert.Contains(day, Function(f) File.ReadAllText(f).Contains("System Started"))
    End Sub

End Class
