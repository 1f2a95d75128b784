Imports System.IO
Imports System.Reflection
Imports GardeNix
Imports Mobile_Cart
Imports OpenNETCF.Desktop.Communication
Imports Xunit

''' <summary>
''' The handheld sync through the program's window (CartFixture): "Sync With Handheld" against the handheld stand-in's
''' device folder. Shares the fixed ports of the MobileCart tests, hence the Port14220 collection.
''' </summary>
<Collection("Port14220")>
Public Class HandHeldSyncTests
    Implements IClassFixture(Of SyncCartFixture)

    ''' <summary>The program window again, after the pooled SQL connections to an earlier fixture's stand-in are dropped.</summary>
    Public Class SyncCartFixture
        Inherits CartFixture

        Shared Sub New()
            System.Data.SqlClient.SqlConnection.ClearAllPools()
        End Sub
    End Class

    Private ReadOnly C As CartFixture

    Public Sub New(fixture As SyncCartFixture)
        C = fixture
    End Sub

    ''' <summary>Starts the sync and presses OK on each message box it opens, up to its summary; returns "caption: text" of each.</summary>
    Private Function Sync() As List(Of String)
        Dim texts As New List(Of String)
        Dim answered As New HashSet(Of Form)
        C.Post(Sub() C.Form.mnuSyncHandHeld.PerformClick())
        Assert.True(CartFixture.WaitFor(Function()
                                            Dim t = C.Run(Function()
                                                              Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso Not answered.Contains(f))
                                                              If box Is Nothing Then Return Nothing
                                                              answered.Add(box)
                                                              box.DialogResult = DialogResult.OK
                                                              Return box.Text & ": " & CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                                          End Function)
                                            If t IsNot Nothing Then texts.Add(t)
                                            Return t IsNot Nothing AndAlso t.StartsWith(RESULTS)
                                        End Function, 20000), "no sync summary; seen: " & String.Join(" | ", texts))
        Return texts
    End Function

    ' The commission file (in \HD\CollectionData\) and the association file (in \HD\) are pulled
    ' and removed from the handheld; their tags are written to TAG_COMMISSION_LOG, repeated scans
    ' counted; the commission file is kept in the collection directory and the association file
    ' renamed as processed. With no handheld docked the not-found message is shown.
    <Fact>
    Public Sub SyncPullsFilesLogsTagsAndMovesFiles()
        Dim device = Path.Combine(C.Dir, "device")
        Dim hd = Path.Combine(device, "HD")
        Directory.CreateDirectory(Path.Combine(hd, "CollectionData"))
        Dim a = CartFixture.Grai(12345, 501), b = CartFixture.Grai(12345, 502), d = CartFixture.Grai(12345, 503)
        Dim rec = Function(grai As String, station As String) "<TagRecord><GRAI96>" & grai & "</GRAI96><StationId>" & station & "</StationId><TimeScanned>2026-12-15 08:00:00</TimeScanned></TagRecord>"
        File.WriteAllText(Path.Combine(hd, "CollectionData", "Commission1.xml"), "<TagCommission><UTCTimeStamp>2026-12-15 07:59:00</UTCTimeStamp>" & rec(a, "HH1") & rec(b, "HH1") & rec(a, "HH1") & "</TagCommission>")
        File.WriteAllText(Path.Combine(hd, "TagAssociation1.xml"), "<TagAssociation>" & rec(d, "HH2") & rec(d, "HH2") & "</TagAssociation>")
        Dim moved = ActiveSyncManager.DesktopDirectory & COLLECTION_DATA & "Commission1.xml"
        Dim desktop = Path.GetDirectoryName(ActiveSyncManager.DesktopDirectory & "x")
        Try
            Environment.SetEnvironmentVariable(RAPI.DeviceFolderVariable, device)
            Dim texts = Sync()
            Assert.True(texts.Count = 1, String.Join(" | ", texts))
            Assert.Contains("Associated tag " & d, texts(0))

            Dim rows = New DataAccess(DataAccess.enumDBType.SqlServer, C.SqlConnectionString).ExecuteQuery("SELECT GRAI96, TAG_QTY, STATION_ID FROM TAG_COMMISSION_LOG WHERE STATION_ID IN ('HH1','HH2') ORDER BY GRAI96").Tables(0).Rows
            Assert.Equal({a & " 2 HH1", b & " 1 HH1", d & " 2 HH2"}, rows.Cast(Of DataRow).Select(Function(r) r(0).ToString() & " " & r(1).ToString() & " " & r(2).ToString()).ToArray())

            Assert.Empty(Directory.GetFiles(hd, "*", SearchOption.AllDirectories))
            Assert.True(File.Exists(moved))
            Assert.False(File.Exists(Path.Combine(desktop, "TagAssociation1.xml")))
            Assert.Single(Directory.GetFiles(desktop, "TagAssociation1.xml*.processed"))

            Environment.SetEnvironmentVariable(RAPI.DeviceFolderVariable, Nothing)
            texts = Sync()
            Assert.Equal(ActiveSyncManager.ERR_HAND_HELD_TITLE & ": " & ActiveSyncManager.ERR_HAND_HELD_NOT_FOUND, texts(0))
        Finally
            Environment.SetEnvironmentVariable(RAPI.DeviceFolderVariable, Nothing)
            File.Delete(moved)
            For Each f In Directory.GetFiles(desktop, "TagAssociation1.xml*")
                File.Delete(f)
            Next
        End Try
    End Sub
End Class
