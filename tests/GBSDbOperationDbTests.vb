Public Class GBSDbOperationDbTests

    Private Const mTable As String = "CREATE TABLE Customer (Id INTEGER PRIMARY KEY, Name VARCHAR(50));" &
        "INSERT INTO Customer VALUES (1, 'Ann'), (2, 'Bob');"

    Private ReadOnly mFolder As String = NewFolder()
    Private ReadOnly mDb As New GBSDbOperation

    ''' <summary>
    ''' A resource database whose sections describe the Access database app.mdb and the SQL Server
    ''' database app in the test's folder, both holding the Customer table.
    ''' </summary>
    Public Sub New()
        MakeDb(Path.Combine(mFolder, "app.mdb"), mTable)
        MakeDb(Path.Combine(mFolder, "app.db"), mTable)
        Assert.True(mDb.OpenResFile(MakeRes(Path.Combine(mFolder, "app.res"),
            "INSERT INTO SectionKey VALUES ('Access', 'DbType', '1'), ('Access', 'dbpath', '" & mFolder & "'), ('Access', 'dbname', 'app.mdb')," &
            "('AppAccess', 'dbtype', '1'), ('AppAccess', 'dbpath', ''), ('AppAccess', 'dbname', 'app.mdb')," &
            "('Sql', 'dbtype', '2'), ('Sql', 'servername', '" & mFolder & "'), ('Sql', 'dbname', 'app'), ('Sql', 'userid', 'sa'), ('Sql', 'password', 'pw')," &
            "('NoType', 'dbname', 'app.mdb'), ('OtherType', 'dbtype', '3'), ('Missing', 'dbtype', '1'), ('Missing', 'dbname', 'none.mdb');"), ""))
    End Sub

    Private Function Names(ByVal vDS As DataSet) As String
        Return String.Join(",", vDS.Tables.Cast(Of DataTable).Select(Function(vDT) vDT.TableName & ":" & vDT.Rows.Count))
    End Function

    <Fact>
    Public Sub MakeConnection_ConnectsToAccessAndToSqlServer()
        Assert.True(mDb.MakeConnection("Access"))
        Assert.True(mDb.DbConnected)
        Assert.Equal(Path.Combine(mFolder, "app.mdb"), mDb.DbName)
        Assert.Null(mDb.GetDBConnection)

        Assert.True(mDb.MakeConnection(mFolder, "AppAccess"))
        Assert.Equal(Path.Combine(mFolder, "app.mdb"), mDb.DbName)

        Assert.True(mDb.MakeConnection("Sql"))
        Assert.Equal("app", mDb.DbName)
        Assert.NotNull(mDb.GetDBConnection)
    End Sub

    <Fact>
    Public Sub MakeConnection_FailsForNoOrAnotherDbTypeAndForAMissingDatabase()
        For Each vSection As String In {"NoType", "OtherType"}
            Assert.False(mDb.MakeConnection(vSection))
            Assert.Equal("Invalid Database Type in Resource File. System quit.", mDb.GetLastException.Message)
        Next

        Assert.False(mDb.MakeConnection(mFolder, "Missing"))
        Assert.False(mDb.DbConnected)
        Assert.Equal(14, mDb.GetLastErrorCode)
    End Sub

    <Fact>
    Public Sub ExecuteSQL_RunsOnAccessAndSqlServerAndReportsTheProviderError()
        Dim vDS As DataSet = Nothing
        For Each vSection As String In {"Access", "Sql"}
            Assert.True(mDb.MakeConnection(vSection))

            Assert.True(mDb.ExecuteSQL("UPDATE Customer SET Name = '" & vSection & "' WHERE Id = 1"))
            Assert.True(mDb.OpenRs(vDS, "SELECT Name FROM Customer WHERE Id = 1"))
            Assert.Equal(vSection, vDS.Tables(0).Rows(0)(0).ToString)

            Assert.False(mDb.ExecuteSQL("UPDATE Nowhere SET Name = ''"))
            Assert.Equal(1, mDb.GetLastErrorCode)
            Assert.Contains("Nowhere", mDb.GetLastException.Message)
        Next
    End Sub

    <Fact>
    Public Sub OpenRs_FillsADataSetWithNamedTablesAndADataTable()
        Dim vDS As DataSet = Nothing
        Dim vDT As DataTable = Nothing
        Dim vBoth As String = "SELECT * FROM Customer; SELECT * FROM Customer WHERE Id = 2"
        For Each vSection As String In {"Access", "Sql"}
            Assert.True(mDb.MakeConnection(vSection))

            Assert.True(mDb.OpenRs(vDS, vBoth))
            Assert.Equal("Table:2,Table1:1", Names(vDS))
            Assert.True(mDb.OpenRs(vDS, vBoth, {"All", ""}))
            Assert.Equal("All:2,Table1:1", Names(vDS))
            Assert.True(mDb.OpenRs(vDT, "SELECT Name FROM Customer WHERE Id = 2", "Second"))
            Assert.Equal("Second", vDT.TableName)
            Assert.Equal("Bob", vDT.Rows(0)("Name").ToString)

            Assert.False(mDb.OpenRs(vDS, "SELECT * FROM Nowhere"))
            Assert.Equal(1, mDb.GetLastErrorCode)
        Next
    End Sub

    <Fact>
    Public Sub CloseDB_ThenOpenResFileAndMakeConnectionWorkAgain()
        Assert.True(mDb.MakeConnection("Access"))

        mDb.CloseDB()

        Assert.False(mDb.DbConnected)
        Assert.False(mDb.GetResValue("Access", "dbname", ""))
        Assert.True(mDb.OpenResFile(Path.Combine(mFolder, "app.res"), ""))
        Assert.True(mDb.MakeConnection("Sql"))
        Assert.True(mDb.ExecuteSQL("DELETE FROM Customer"))
    End Sub

End Class
