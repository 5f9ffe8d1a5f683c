' The jobs of FENTEDOR.DataBase on a SQLite file in a temporary folder.
Public Class DataBaseTests

    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so each test gets its own database
    ''' file and fresh rows.
    ''' </summary>
    Private ReadOnly _file As String = IO.Path.Combine(IO.Path.GetTempPath(), "fentedor-" & Guid.NewGuid.ToString & ".db")

    Public Sub New()
        ' SetDatabasePath comes before any command; the first test shows it creates the file.
        SetDatabasePath(_file)
        ' AUTOINCREMENT numbers the rows in insert order: apple is 1, pear is 2 and plum is 3.
        ' Later tests rely on these ids.
        ExecuteCommand("CREATE TABLE tblItems ([ID] Integer PRIMARY KEY AUTOINCREMENT NOT NULL, [Name] Text, [Amount] Integer, [Price] Real)")
        For Each item In {"'apple', 3, 1.5", "'pear', 1, 2.25", "'plum', 2, 0.75"}
            ExecuteCommand("INSERT INTO tblItems (Name, Amount, Price) VALUES (" & item & ")")
        Next
    End Sub

    <Fact>
    Public Sub SetDatabasePathCreatesTheFileAndConnectionsOpenAndClose()
        Assert.True(IO.File.Exists(_file))
        OpenConnection()
        Assert.Equal(ConnectionState.Open, DB_Connection_SQLite.State)
        CloseConnection()
        Assert.Equal(ConnectionState.Closed, DB_Connection_SQLite.State)
    End Sub

    <Fact>
    Public Sub ExecuteCommandGivesEmptyTextOrTheError()
        ' A command that succeeds returns an empty string; one that fails returns SQLite's error
        ' text.
        Assert.Equal("", ExecuteCommand("UPDATE tblItems SET Amount = 9 WHERE Name = 'pear'"))
        Assert.Contains("syntax error", ExecuteCommand("UPDAT tblItems"))
    End Sub

    <Fact>
    Public Sub DeleteTableRecordsByNameAndByTable()
        Assert.Equal("", DeleteTableRecords("tblItems"))
        Assert.Equal(0, LoadData("tblItems").Rows.Count)
        ' The DataTable overload reports success as a Boolean instead of as text.
        Assert.True(DeleteTableRecords(New DataTable With {.TableName = "tblItems"}))
        Assert.Contains("no such table", DeleteTableRecords("tblMissing"))
        Assert.False(DeleteTableRecords(New DataTable With {.TableName = "tblMissing"}))
    End Sub

    <Fact>
    Public Sub LoadDataByNameTableFilterColumnsSortAndLimit()
        Assert.Equal(3, LoadData("tblItems").Rows.Count)
        Assert.Equal(3, LoadData(New DataTable With {.TableName = "tblItems"}).Rows.Count)
        ' The filter Amount > 1 keeps apple (3) and plum (2), and the column list "Name" leaves
        ' one column.
        Dim filtered = LoadData(New DataTable With {.TableName = "tblItems"}, "Amount > 1", "Name")
        Assert.Equal(1, filtered.Columns.Count)
        Assert.Equal(2, filtered.Rows.Count)
        ' All three rows pass the filter; sorted by price descending they are pear 2.25, apple 1.5
        ' and plum 0.75.
        Dim sorted = LoadData(New DataTable With {.TableName = "tblItems"}, "Amount > 0", "Name", "Price Desc")
        Assert.Equal("pear", sorted.Rows(0)("Name"))
        ' Sorted by Amount, the order is pear 1, plum 2, apple 3. The limit "2" keeps pear and
        ' plum, and the result is named after its table.
        Dim limited = LoadData("tblItems", "", "*", "Amount", "2")
        Assert.Equal({"pear", "plum"}, limited.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
        Assert.Equal("tblItems", limited.TableName)
    End Sub

    <Fact>
    Public Sub SaveDataWritesBackTheRowLoadedWithAnAdapter()
        Dim tbl As New DataTable With {.TableName = "tblItems"}
        Dim adapter As New SQLite.SQLiteDataAdapter
        ' Pear has id 2 and comes back first. The adapter used here is kept so that SaveData can
        ' write the edit back through it.
        LoadData(tbl, adapter, 2)
        Assert.Equal("pear", tbl.Rows(0)("Name"))
        tbl.Rows(0)("Name") = "quince"
        SaveData(tbl, adapter)
        Assert.Equal(1, LoadData("tblItems", "Name = 'quince' And ID = 2").Rows.Count)
    End Sub

    <Fact>
    Public Sub TransactionCommitsAndLocksUntilItEnds()
        Assert.False(IsDbLocked())
        Assert.True(BeginTransaction())
        Assert.True(IsDbLocked())
        ExecuteCommand("INSERT INTO tblItems (Name) VALUES ('fig')")
        Assert.True(EndTransaction())
        Assert.False(IsDbLocked())
        ' Closing the connection before reading shows that the insert was committed, not just
        ' visible inside the open transaction.
        CloseConnection()
        Assert.Equal(1, LoadData("tblItems", "Name = 'fig'").Rows.Count)
        ' With no transaction open, EndTransaction reports False.
        Assert.False(EndTransaction())
    End Sub

    <Fact>
    Public Sub AFailedCommitRollsBack()
        ExecuteCommand("PRAGMA foreign_keys = ON")
        ' A deferred foreign key is checked only at COMMIT. The insert of item 99, which does not
        ' exist, succeeds, and EndTransaction then fails, releases the lock and leaves no row
        ' behind.
        ExecuteCommand("CREATE TABLE tblOrders (ID Integer PRIMARY KEY, Item Integer REFERENCES tblItems(ID) DEFERRABLE INITIALLY DEFERRED)")
        BeginTransaction()
        ExecuteCommand("INSERT INTO tblOrders (Item) VALUES (99)")
        Assert.False(EndTransaction())
        Assert.False(IsDbLocked())
        Assert.Equal(0, LoadData("tblOrders").Rows.Count)
    End Sub

    <Fact>
    Public Sub OptionsAreAddedUpdatedAndRead()
        ' SaveOptions throws until CheckOptionsTable has created tblOptions; calling
        ' CheckOptionsTable twice must be harmless.
        Assert.ThrowsAny(Of Exception)(Sub() Transactions.SaveOptions("color", "red"))
        CheckOptionsTable()
        CheckOptionsTable()
        Transactions.SaveOptions("color", "red")
        ' A key containing an apostrophe checks that keys are quoted correctly.
        Transactions.SaveOptions("it's", "quoted")
        Transactions.SaveOptions("color", "blue")
        Assert.Equal("blue", GetOptions("color"))
        Assert.Equal("quoted", GetOptions("it's"))
        Assert.Null(GetOptions("missing"))
        ' Saving color a second time updates its row instead of adding one, so two rows remain.
        Assert.Equal(2, LoadData("tblOptions").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveByKeyAddsThenUpdatesOnAnyKeyTable()
        ExecuteCommand("CREATE TABLE tblSettings ([ID] Integer PRIMARY KEY AUTOINCREMENT NOT NULL, [Key] Text, [Value] Text)")
        SaveByKey("tblSettings", "size", "10")
        ' The second save under the same key replaces the value, leaving one row with the value
        ' "12".
        SaveByKey("tblSettings", "size", "12")
        Dim rows = LoadData("tblSettings").Rows
        Assert.Equal(1, rows.Count)
        Assert.Equal("12", rows(0)("Value"))
        Assert.ThrowsAny(Of Exception)(Sub() SaveByKey("tblMissing", "size", "10"))
    End Sub

    <Fact>
    Public Sub IsTableExistsByNameAndByTable()
        Assert.True(IsTableExists("tblItems"))
        Assert.True(IsTableExists(New DataTable With {.TableName = "tblItems"}))
        Assert.False(IsTableExists("tblMissing"))
        Assert.False(IsTableExists(New DataTable With {.TableName = "tblMissing"}))
    End Sub

    <Fact>
    Public Sub CheckForDuplicateValueOfEachType()
        ' Text matches without regard to case, so "APPLE" finds apple, and an apostrophe in the
        ' value must not break the query.
        Assert.True(CheckForDuplicateValue("tblItems", "Name", "APPLE"))
        Assert.False(CheckForDuplicateValue("tblItems", "Name", "o'range"))
        Assert.True(CheckForDuplicateValue("tblItems", "Amount", 2))
        Assert.False(CheckForDuplicateValue("tblItems", "Amount", 5))
        Assert.True(CheckForDuplicateValue("tblItems", "Price", 2.25))
        Assert.False(CheckForDuplicateValue("tblItems", "Price", 2.5))
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes 2.25 as "2,25", so the price must still match when the current culture uses
        ' a comma as its decimal separator.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(CheckForDuplicateValue("tblItems", "Price", 2.25))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub SerializationRoundTrips()
        Dim record As New SingleFile("a.txt", Enumerations.ChangeTypes.Renamed, "b.txt")
        Dim xml = SerializeObject(record)
        ' The XML round trip must restore both paths and the change type.
        Dim back As SingleFile = DeserializeObject(xml, New SingleFile)
        Assert.Equal({"a.txt", "b.txt"}, {back.FilePath, back.OldPath})
        Assert.Equal(Enumerations.ChangeTypes.Renamed, back.Change)
        ' Result blocks until the asynchronous serialization completes.
        Dim contract = SerializeObjectAsync(record).Result
        Assert.Equal("b.txt", DeserializeObjectAsync(Of SingleFile)(contract).Result.OldPath)
    End Sub

End Class
