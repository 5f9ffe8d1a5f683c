' The SQL Server branch of each job group, through the SQL Server stand-in in stubs/SqlServer.
Public Class SqlServerFixture
    Implements IDisposable

    ''' <summary>
    ''' Finds a free port by binding a listener to port 0 and reading the port it was given, then
    ''' releases it so the TDS server thread can bind that port with a new temporary database file.
    ''' </summary>
    Public Sub New()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "fentedor-sql-" & Guid.NewGuid.ToString & ".db")
        ' As a background thread, the server does not keep the test process alive once the tests
        ' finish.
        Dim server As New Threading.Thread(Sub() SqlServerStandIn.TdsServer.Main({port.ToString, file})) With {.IsBackground = True}
        server.Start()
        ' Tries to connect up to 50 times, 100 ms apart (about five seconds), and leaves the loop
        ' at the first connection that succeeds.
        For attempt = 1 To 50
            Try
                Using client As New Net.Sockets.TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        SetDatabasePath("Server=127.0.0.1," & port & ";User Id=sa;Password=x;Encrypt=false")
        ' The three seeded rows (apple 3, pear 1, plum 2) are the values that the filtering and
        ' duplicate tests below depend on.
        ExecuteCommand("CREATE TABLE tblItems ([ID] Integer PRIMARY KEY AUTOINCREMENT NOT NULL, [Name] Text, [Amount] Integer)")
        ExecuteCommand("INSERT INTO tblItems (Name, Amount) VALUES ('apple', 3), ('pear', 1), ('plum', 2)")
    End Sub

    ' The SQLite tests keep their branch afterwards.
    Public Sub Dispose() Implements IDisposable.Dispose
        DB_Connection_SQL = Nothing
    End Sub
End Class

''' <summary>
''' IClassFixture makes every test here share one fixture, so rows added by one test, such as fig,
''' remain in tblItems for the others.
''' </summary>
Public Class SqlServerTests
    Implements IClassFixture(Of SqlServerFixture)

    <Fact>
    Public Sub OptionsAreAddedUpdatedAndRead()
        CheckOptionsTable()
        Transactions.SaveOptions("color", "red")
        Transactions.SaveOptions("size", "10")
        Transactions.SaveOptions("color", "blue")
        Assert.Equal("blue", GetOptions("color"))
        Assert.Null(GetOptions("missing"))
        ' Saving "color" a second time updates its row instead of adding one, which leaves two
        ' rows.
        Assert.Equal(2, LoadData("tblOptions").Rows.Count)
    End Sub

    <Fact>
    Public Sub LoadDataFiltersSortsAndLimits()
        ' Amount > 1 keeps apple (3) and plum (2), ordering by Amount puts plum first, and the
        ' limit of 1 keeps only plum.
        Dim rows = LoadData(New DataTable With {.TableName = "tblItems"}, "Amount > 1", "Name", "Amount", "1").Rows
        Assert.Equal(1, rows.Count)
        Assert.Equal("plum", rows(0)("Name"))
    End Sub

    <Fact>
    Public Sub SaveByKeyAddsThenUpdates()
        ExecuteCommand("CREATE TABLE tblSettings ([ID] Integer PRIMARY KEY AUTOINCREMENT NOT NULL, [Key] Text, [Value] Text)")
        SaveByKey("tblSettings", "width", "10")
        SaveByKey("tblSettings", "width", "12")
        ' The second save under the same key replaces the value, so only "12" remains.
        Assert.Equal({"12"}, LoadData("tblSettings").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Value"))))
    End Sub

    <Fact>
    Public Sub IsTableExistsAndDuplicates()
        Assert.True(IsTableExists("tblItems"))
        Assert.False(IsTableExists("tblMissing"))
        Assert.True(CheckForDuplicateValue("tblItems", "Name", "pear"))
        ' 7 matches none of the seeded amounts.
        Assert.False(CheckForDuplicateValue("tblItems", "Amount", 7))
    End Sub

    <Fact>
    Public Sub DeleteTableRecordsEmptiesTheTable()
        ExecuteCommand("CREATE TABLE tblScratch ([ID] Integer, [Name] Text)")
        ExecuteCommand("INSERT INTO tblScratch VALUES (1, 'x')")
        ' An empty string signals success, while a failed statement returns its error text, as the
        ' last test checks.
        Assert.Equal("", DeleteTableRecords("tblScratch"))
        Assert.Equal(0, LoadData("tblScratch").Rows.Count)
    End Sub

    <Fact>
    Public Sub TransactionInsertsAndCommits()
        CheckOptionsTable()
        Assert.True(BeginTransaction())
        Assert.Equal("", ExecuteCommand("INSERT INTO tblItems (Name, Amount) VALUES ('fig', 5)"))
        Transactions.SaveOptions("inside", "yes")
        Assert.True(EndTransaction())
        Assert.False(IsDbLocked())
        Assert.True(CheckForDuplicateValue("tblItems", "Name", "fig"))
        Assert.Equal("yes", GetOptions("inside"))
    End Sub

    <Fact>
    Public Sub ABadStatementGivesItsErrorText()
        Assert.Contains("syntax error", ExecuteCommand("SELEC 1"))
    End Sub
End Class
