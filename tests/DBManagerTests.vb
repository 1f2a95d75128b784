Imports Mobile_Cart
Imports GardeNix
Imports Xunit

''' <summary>DBManager's product, production status and tag commission calls against the SQL Server stand-in.</summary>
<Collection("SqlServerStandIn")>
Public Class DBManagerTests
    Implements IDisposable

    ''' <summary>
    ''' The fixture comes from the "SqlServerStandIn" collection and is shared by its tests. Its
    ''' connection string feeds both Mgr and the direct DataAccess query that checks the tag
    ''' commission row.
    ''' </summary>
    Private ReadOnly Db As SqlStandInFixture
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so every test gets its own DBManager and
    ''' its own open connection.
    ''' </summary>
    Private ReadOnly Mgr As New DBManager

    Public Sub New(fixture As SqlStandInFixture)
        Db = fixture
        ' The assertion right after this makes construction fail, and with it the test, when the
        ' database did not open, rather than letting later calls fail one by one.
        Mgr.OpenDatabase(Db.SqlConnectionString, 15)
        Assert.True(Mgr.IsOpen)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after each test, so each connection opened in the constructor is closed again.
        Mgr.CloseDatabase()
    End Sub

    ' Product: insert, update, look up, list and delete one product; an unknown id is found as Nothing.
    <Fact>
    Public Sub ProductInsertUpdateLookupListDelete()
        Dim p As New Globals.ProductRecord
        p.ProductId = "DBM-1"
        p.Description = "Crate"
        p.SetTagPositionSetFromString("T-T-")
        p.GRAI96CompanyPrefix = 614141UL
        p.GRAI96AssetType = 88UI
        Assert.True(Mgr.InsertProduct(p))
        p.Description = "Crate, blue"
        p.GRAI96AssetType = 89UI
        ' The lookup below finds "DBM-1" with asset type 89, so the update matched the row by its
        ' unchanged ProductId and not by the changed asset type.
        Assert.True(Mgr.UpdateProduct(p))

        Dim found As Globals.ProductRecord = Nothing
        Assert.True(Mgr.LookupProductById("DBM-1", found))
        ' All four fields are compared as strings in one array, so one failure shows them all. The
        ' tag positions round-trip through their string form.
        Assert.Equal({"Crate, blue", "T-T-", "614141", "89"}, {found.Description, found.GetTagPositionSetAsString(), found.GRAI96CompanyPrefix.ToString(), found.GRAI96AssetType.ToString()})
        Dim list As List(Of Globals.ProductRecord) = Nothing
        Assert.True(Mgr.GetProductList(list))
        ' Single fails on zero or on two rows with this id.
        Assert.Equal("Crate, blue", list.Single(Function(r) r.ProductId = "DBM-1").Description)

        Assert.True(Mgr.DeleteProductById("DBM-1"))
        ' The second delete returns False because nothing is left to remove.
        Assert.False(Mgr.DeleteProductById("DBM-1"))
        ' The lookup still returns True for a missing id and sets found to Nothing. Its result
        ' reports that the query ran, not that a row matched.
        Assert.True(Mgr.LookupProductById("DBM-1", found))
        Assert.Null(found)
    End Sub

    ' Production status: insert, update the last serial, look it up; another asset type has none.
    <Fact>
    Public Sub ProductionStatusInsertUpdateLookup()
        Dim s As New Globals.ProductionStatusRecord
        s.GRAI96CompanyPrefix = 614141UL
        s.GRAI96AssetType = 4242UI
        s.LastGRAI96SerialNumber = 10UL
        s.Timestamp = New DateTime(2026, 12, 15, 9, 0, 0)
        Assert.True(Mgr.InsertProductionStatus(s))
        s.LastGRAI96SerialNumber = 11UL
        Assert.True(Mgr.UpdateProductionStatus(s))

        Dim found As Globals.ProductionStatusRecord = Nothing
        Assert.True(Mgr.LookupProductionStatus(614141UL, 4242UI, found))
        Assert.Equal(11UL, found.LastGRAI96SerialNumber)
        ' A different asset type under the same prefix is another key, so no row matches: True
        ' comes back with Nothing.
        Assert.True(Mgr.LookupProductionStatus(614141UL, 4243UI, found))
        Assert.Null(found)
    End Sub

    ' Tag commission: one TAG_COMMISSION_LOG row with the record's values.
    <Fact>
    Public Sub LogTagCommissionWritesRow()
        Dim t As New Globals.TagCommissionRecord
        t.GRAI96 = "331800966C00304000000007"
        t.TagQty = 2
        t.StationId = "DBM"
        t.Timestamp = New DateTime(2026, 12, 15, 9, 30, 15)
        Assert.True(Mgr.LogTagCommission(t))
        ' The row is read back through a separate DataAccess, not through DBManager, so the test
        ' checks what was stored. Single requires exactly one row for STATION_ID 'DBM'.
        Dim row = New DataAccess(DataAccess.enumDBType.SqlServer, Db.SqlConnectionString).ExecuteQuery("SELECT GRAI96, TAG_QTY, TIMESTAMP FROM TAG_COMMISSION_LOG WHERE STATION_ID = 'DBM'").Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal("331800966C00304000000007", row(0).ToString())
        Assert.Equal("2", row(1).ToString())
        Assert.Equal(t.Timestamp, CDate(row(2)))
    End Sub
End Class
