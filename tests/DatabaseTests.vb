Imports System.Data.SqlClient
Imports System.IO
Imports GardeNix
Imports RenleTro.Data
Imports Xunit

''' <summary>Runs the SQL Server stand-in once for the collection, on a new temp database made from the schema.</summary>
Public Class SqlStandInFixture
    Implements IDisposable

    ''' <summary>
    ''' Fixed TCP port that the StandIn process is started on and that SqlConnectionString dials.
    ''' Because it is fixed, only one fixture can run at a time, and the single collection fixture
    ''' below provides that.
    ''' </summary>
    Public Const Port As Integer = 11433
    ''' <summary>
    ''' A new GUID in "N" form (32 hex digits, no hyphens) makes the file name unique per fixture,
    ''' so a run does not pick up an earlier run's database. Dispose deletes it.
    ''' </summary>
    Public ReadOnly DbFile As String = Path.Combine(Path.GetTempPath(), "mobilecart-" & Guid.NewGuid().ToString("N") & ".sqlite")
    ' The form of the program's SQLConnectionString setting.
    Public ReadOnly SqlConnectionString As String = "Data Source=127.0.0.1," & Port & ";Initial Catalog=DravotraGalaxy;User ID=GalaxyStation;Password=station"
    ''' <summary>
    ''' The ODBC and CE strings open DbFile directly, the same file named on the StandIn command
    ''' line, so those two database types work on the very file the process was given.
    ''' </summary>
    Public ReadOnly OdbcConnectionString As String = "Driver=/usr/lib/x86_64-linux-gnu/odbc/libsqlite3odbc.so;Database=" & DbFile
    Public ReadOnly CeConnectionString As String = "Data Source=" & DbFile
    ''' <summary>
    ''' Started by the constructor and stopped in Dispose, so the process runs for the collection's
    ''' whole lifetime.
    ''' </summary>
    Private ReadOnly Server As StandIn

    Public Sub New()
        Dim schema = Path.Combine(StandIn.RepoRoot, "003_MobileCart", "sql", "schema.sql")
        ' Arguments are the port, then the database and schema paths, each in double quotes so a
        ' path with spaces stays one argument, e.g. 11433 "<temp>/mobilecart-<guid>.sqlite"
        ' "<repo>/003_MobileCart/sql/schema.sql".
        Server = New StandIn("SqlServerStandIn", Port & " """ & DbFile & """ """ & schema & """", Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is stopped before the file is deleted, so it is no longer using the file
        ' when File.Delete runs.
        Server.Dispose()
        File.Delete(DbFile)
    End Sub
End Class

''' <summary>
''' xUnit creates one SqlStandInFixture for every class marked with this collection name and
''' disposes it after the last of them. Classes in one collection do not run in parallel, which the
''' fixed port and shared file need.
''' </summary>
<CollectionDefinition("SqlServerStandIn")>
Public Class SqlServerStandInCollection
    Implements ICollectionFixture(Of SqlStandInFixture)
End Class

<Collection("SqlServerStandIn")>
Public Class DataAccessTests
    ''' <summary>
    ''' Shared with ConnectionManagerTests and never reset between tests. Each test therefore
    ''' inserts rows under its own ids or values (G1-, SP-, 700001, R16, R17), so its queries do not
    ''' match another test's rows.
    ''' </summary>
    Private ReadOnly Db As SqlStandInFixture

    Public Sub New(fixture As SqlStandInFixture)
        Db = fixture
    End Sub

    ''' <summary>
    ''' SqlServer maps to the SQL string, ODBC to the ODBC string, and every other value, here
    ''' SQLServerCE, to the CE string.
    ''' </summary>
    Private Function ConnectionString(type As DataAccess.enumDBType) As String
        Return If(type = DataAccess.enumDBType.SqlServer, Db.SqlConnectionString, If(type = DataAccess.enumDBType.ODBC, Db.OdbcConnectionString, Db.CeConnectionString))
    End Function

    ' The program's product query, a non-query and a scalar on each database type.
    <Theory>
    <InlineData(DataAccess.enumDBType.SqlServer)>
    <InlineData(DataAccess.enumDBType.ODBC)>
    <InlineData(DataAccess.enumDBType.SQLServerCE)>
    Public Sub QueryNonQueryAndScalar(type As DataAccess.enumDBType)
        Dim da As New DataAccess(type, ConnectionString(type))
        ' Appending the enum's integer value gives each of the three theory cases its own product
        ' id and description within the shared database.
        Dim id = "G1-" & CInt(type)

        ' Values are positional: product id, description, a flag string, company prefix and asset
        ' type, matching the columns read back below. ExecuteNonQuery returns the affected row
        ' count, 1 here.
        Assert.Equal(1, da.ExecuteNonQuery("INSERT INTO PRODUCT VALUES ('" & id & "','Pallet " & CInt(type) & "','TT--',614141,7)"))
        Dim ds = da.ExecuteQuery("SELECT companyprefix, assettype, productid FROM product WHERE productid = '" & id & "'")
        Assert.Equal("DataAccessDS", ds.DataSetName)
        ' Single fails on zero rows as well as on more than one, so it checks both that the insert
        ' took and that the id is unique.
        Dim row = ds.Tables(0).Rows.Cast(Of DataRow).Single()
        ' Comparing ToString forms keeps the check independent of the numeric type each provider
        ' returns for the column.
        Assert.Equal("614141", row("companyprefix").ToString())
        Assert.Equal("7", row("assettype").ToString())
        Assert.Equal("Pallet " & CInt(type), da.executeScalar("SELECT DESCRIPTION FROM PRODUCT WHERE PRODUCT_ID = '" & id & "'"))
    End Sub

    ' Stored procedures by name with parameters (SQL Server only).
    <Fact>
    Public Sub StoredProcedures()
        Dim da As New DataAccess(DataAccess.enumDBType.SqlServer, Db.SqlConnectionString)
        ' SP-B is inserted before SP-A, so the expected order SP-A, SP-B cannot come from
        ' insertion order.
        da.ExecuteNonQuery("INSERT INTO PRODUCT VALUES ('SP-B','Bin','T---',700001,2)")
        da.ExecuteNonQuery("INSERT INTO PRODUCT VALUES ('SP-A','Box','TT--',700001,1)")

        ' The prefix is passed as a Long in a named SqlParameter. Only the two rows above carry
        ' 700001, so exactly those come back.
        Dim ds = da.ExecuteSP("", "GetProductsByCompanyPrefix", {New SqlParameter("@companyprefix", 700001L)})
        Assert.Equal({"SP-A", "SP-B"}, ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PRODUCT_ID"))).ToArray())

        Dim args = {New SqlParameter("@grai96", "urn:epc:id:grai:0614141.00007.42"), New SqlParameter("@tagqty", 3),
                    New SqlParameter("@stationid", "G1-SP"), New SqlParameter("@timestamp", New DateTime(2026, 12, 15, 8, 0, 0))}
        Assert.Equal(1, da.executeSPNonQuery("LogTagCommission", args))
        Assert.Equal("3", da.executeScalar("SELECT TAG_QTY FROM TAG_COMMISSION_LOG WHERE STATION_ID = 'G1-SP'"))
    End Sub

    ' A server error reaches the caller as DataAccess's wrapped exception around the SqlException.
    <Fact>
    Public Sub ServerErrorIsWrapped()
        Dim da As New DataAccess(DataAccess.enumDBType.SqlServer, Db.SqlConnectionString)
        ' xUnit's Assert.Throws matches the exact type, so a SqlException escaping unwrapped, or
        ' any Exception subclass, fails here.
        Dim ex = Assert.Throws(Of Exception)(Sub() da.ExecuteQuery("SELECT * FROM NoSuchTable"))
        Assert.Equal("Error in ExecuteQuery", ex.Message)
        Dim inner = ex.InnerException
        ' Walks the InnerException chain to the first SqlException, so the test holds however many
        ' wrapping layers lie between. If none is found, inner ends as Nothing and reading its
        ' Message fails the test.
        While inner IsNot Nothing AndAlso Not TypeOf inner Is SqlException
            inner = inner.InnerException
        End While
        Assert.Contains("NoSuchTable", inner.Message)
    End Sub
End Class

<Collection("SqlServerStandIn")>
Public Class ConnectionManagerTests
    Private ReadOnly Db As SqlStandInFixture

    ''' <summary>
    ''' Empty subclasses, so the tests get instances of each manager with its inherited behaviour
    ''' unchanged.
    ''' </summary>
    Private Class StationDb
        Inherits SqlConnectionManager
    End Class

    Private Class StationOdbc
        Inherits ODBCConnectionManager
    End Class

    Public Sub New(fixture As SqlStandInFixture)
        Db = fixture
    End Sub

    ' Open the shared connection, write a row built with AsValueString, read it back.
    <Fact>
    Public Sub SqlConnectionManagerWritesAndReadsBack()
        Dim mgr As New StationDb
        mgr.OpenDatabase(Db.SqlConnectionString, 5)
        Assert.True(mgr.IsOpen)
        ' The 250 ms part makes the exact-equality read-back below also check that milliseconds
        ' survive AsValueString and the column.
        Dim stamp As New DateTime(2026, 12, 15, 9, 30, 15, 250)

        ' Values are positional: GRAI96, TAG_QTY, STATION_ID, TIMESTAMP. The row is found below by
        ' 'urn:O''Neil', so AsValueString must write the quote doubled for the literal to parse
        ' and match.
        Dim sql = String.Format("INSERT INTO TAG_COMMISSION_LOG VALUES ({0},{1},{2},{3})", SqlConnectionManager.AsValueString("urn:O'Neil", 28, False),
                                SqlConnectionManager.AsValueString(4), SqlConnectionManager.AsValueString("R16", 20, False), SqlConnectionManager.AsValueString(stamp))
        Assert.Equal(1, mgr.ExecuteNonQuery(sql))
        Assert.Equal(stamp, mgr.ExecuteSingleItemQuery("SELECT TIMESTAMP FROM TAG_COMMISSION_LOG WHERE GRAI96 = 'urn:O''Neil'"))
        ' The next test also uses it to read a non-count value (100), so it returns what the query
        ' yields rather than counting rows itself.
        Assert.Equal(1, mgr.ExecuteCountQuery("SELECT COUNT(*) FROM TAG_COMMISSION_LOG WHERE STATION_ID = 'R16'"))
        mgr.CloseDatabase()
        Assert.False(mgr.IsOpen)
    End Sub

    ' A write that meets a locked database (error 1205) is tried once more and then succeeds.
    <Fact>
    Public Sub SqlConnectionManagerRetriesAfterDeadlock()
        Dim mgr As New StationDb
        mgr.OpenDatabase(Db.SqlConnectionString, 5)
        ' A separate unpooled connection holds the lock, so it is distinct from mgr's connection
        ' and really closes when the Using block ends.
        Using locker As New SqlConnection(Db.SqlConnectionString & ";Pooling=false")
            locker.Open()
            Dim cmd = locker.CreateCommand()
            ' Takes the database's write lock on this connection, so mgr's insert meets the locked
            ' database described above.
            cmd.CommandText = "BEGIN IMMEDIATE TRANSACTION"
            cmd.ExecuteNonQuery()
            ' Its own thread, so that a busy thread pool cannot hold the commit back.
            Dim release As New System.Threading.Thread(Sub()
                                                           ' The lock is held for 1.3 s and then committed. The
                                                           ' insert can succeed only after this commit has run.
                                                           System.Threading.Thread.Sleep(1300)
                                                           cmd.CommandText = "COMMIT"
                                                           cmd.ExecuteNonQuery()
                                                       End Sub)
            release.Start()
            Dim written As Integer
            Try
                written = mgr.ExecuteNonQuery("INSERT INTO PRODUCTION_STATUS VALUES (614141, 9, 100, '2026-12-15T10:00:00.000')")
            Finally
                ' Joined in Finally, capped at 10 s, so the release thread is done with cmd before
                ' locker is disposed, even when the insert throws.
                release.Join(10000)
            End Try
            Assert.Equal(1, written)
        End Using
        ' Reading back the inserted serial number 100 shows the retried row was really stored, not
        ' merely reported as written.
        Assert.Equal(100, mgr.ExecuteCountQuery("SELECT LAST_GRAI_96_SERIAL_NUMBER FROM PRODUCTION_STATUS WHERE GRAI_96_ASSET_TYPE = 9"))
    End Sub

    ' The same over ODBC (SQLite ODBC driver on the stand-in's database file).
    <Fact>
    Public Sub OdbcConnectionManagerWritesAndReadsBack()
        Dim mgr As New StationOdbc
        mgr.OpenDatabase(Db.OdbcConnectionString)
        Assert.True(mgr.IsOpen)
        Assert.Equal(1, mgr.ExecuteNonQuery("INSERT INTO Assignments VALUES ('R17', " & ODBCConnectionManager.AsValueString("urn:R17", 50, False) & ", NULL)"))
        Assert.Equal("R17", mgr.ExecuteSingleItemQuery("SELECT ShipmentID FROM Assignments WHERE GRAI96 = 'urn:R17'"))
        Assert.Equal(1, mgr.ExecuteCountQuery("SELECT COUNT(*) FROM Assignments WHERE GRAI96 = 'urn:R17'"))
        mgr.CloseDatabase()
    End Sub
End Class
