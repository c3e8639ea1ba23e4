Public Class GBSDbOperationDbTests

    ''' <summary>
    ''' Two rows, Id 1 Ann and Id 2 Bob. A query for Id 2 gives one row whose Name is Bob, and
    ''' SELECT * gives two.
    ''' </summary>
    Private Const mTable As String = "CREATE TABLE Customer (Id INTEGER PRIMARY KEY, Name VARCHAR(50));" &
        "INSERT INTO Customer VALUES (1, 'Ann'), (2, 'Bob');"

    ''' <summary>
    ''' Each instance gets a new folder, so no test sees another test's files.
    ''' </summary>
    Private ReadOnly mFolder As String = NewFolder()
    Private ReadOnly mDb As New GBSDbOperation

    ''' <summary>
    ''' A resource database whose sections describe the Access database app.mdb and the SQL Server
    ''' database app in the test's folder, both holding the Customer table, and the MV database mv.
    ''' </summary>
    Public Sub New()
        MakeDb(Path.Combine(mFolder, "app.mdb"), mTable)
        MakeDb(Path.Combine(mFolder, "app.db"), mTable)
        MakeDb(Path.Combine(mFolder, "mv.db"), "CREATE TABLE CUSTOMER (CTYNO TEXT, CONO TEXT, NAME TEXT);")
        ' Access and AppAccess use dbtype 1 with dbpath and dbname, and AppAccess leaves the
        ' folder to the caller. Sql and Mv use dbtype 2 with servername, dbname, userid and
        ' password. NoType, OtherType, Missing and SqlMissing are the failure cases. Access spells
        ' its key DbType, so its passing tests show that keys match without regard to case.
        Assert.True(mDb.OpenResFile(MakeRes(Path.Combine(mFolder, "app.res"),
            "INSERT INTO SectionKey VALUES ('Access', 'DbType', '1'), ('Access', 'dbpath', '" & mFolder & "'), ('Access', 'dbname', 'app.mdb')," &
            "('AppAccess', 'dbtype', '1'), ('AppAccess', 'dbpath', ''), ('AppAccess', 'dbname', 'app.mdb')," &
            "('Sql', 'dbtype', '2'), ('Sql', 'servername', '" & mFolder & "'), ('Sql', 'dbname', 'app'), ('Sql', 'userid', 'sa'), ('Sql', 'password', 'pw')," &
            "('Mv', 'dbtype', '2'), ('Mv', 'servername', '" & mFolder & "'), ('Mv', 'dbname', 'mv'), ('Mv', 'userid', 'u'), ('Mv', 'password', 'p'), ('Mv', 'timeout', '30')," &
            "('NoType', 'dbname', 'app.mdb'), ('OtherType', 'dbtype', '3'), ('Missing', 'dbtype', '1'), ('Missing', 'dbname', 'none.mdb')," &
            "('SqlMissing', 'dbtype', '2'), ('SqlMissing', 'servername', '" & mFolder & "'), ('SqlMissing', 'dbname', 'none');"), ""))
    End Sub

    ''' <summary>
    ''' Describes a DataSet as name:rowcount for each table, for example Table:2,Table1:1, so one
    ''' assertion checks both the names and the sizes.
    ''' </summary>
    Private Function Names(ByVal vDS As DataSet) As String
        Return String.Join(",", vDS.Tables.Cast(Of DataTable).Select(Function(vDT) vDT.TableName & ":" & vDT.Rows.Count))
    End Function

    <Fact>
    Public Sub MakeConnection_ConnectsToAccessAndToSqlServer()
        Assert.True(mDb.MakeConnection("Access"))
        Assert.True(mDb.DbConnected)
        ' For Access, DbName holds the full path: dbpath joined with dbname.
        Assert.Equal(Path.Combine(mFolder, "app.mdb"), mDb.DbName)
        Assert.Null(mDb.GetDBConnection)

        ' AppAccess has an empty dbpath, so the folder passed first supplies it, and the path
        ' matches the Access section's.
        Assert.True(mDb.MakeConnection(mFolder, "AppAccess"))
        Assert.Equal(Path.Combine(mFolder, "app.mdb"), mDb.DbName)

        Assert.True(mDb.MakeConnection("Sql"))
        ' For SQL Server, DbName is the dbname value alone rather than a file path, and a
        ' connection object is now handed out.
        Assert.Equal("app", mDb.DbName)
        Assert.NotNull(mDb.GetDBConnection)
    End Sub

    <Fact>
    Public Sub MakeConnection_FailsForNoOrAnotherDbTypeAndForAMissingDatabase()
        For Each vSection As String In {"NoType", "OtherType"}
            ' A missing dbtype and the value 3 both fail to name a known kind, so both give the
            ' same message.
            Assert.False(mDb.MakeConnection(vSection))
            Assert.Equal("Invalid Database Type in Resource File. System quit.", mDb.GetLastException.Message)
        Next

        For Each vSection As String In {"Missing", "SqlMissing"}
            Assert.False(mDb.MakeConnection(mFolder, vSection))
            Assert.False(mDb.DbConnected)
            Assert.Equal(14, mDb.GetLastErrorCode)
        Next
    End Sub

    <Fact>
    Public Sub ExecuteSQL_RunsOnAccessAndSqlServerAndReportsTheProviderError()
        Dim vDS As DataSet = Nothing
        ' The same steps run over both connection kinds, so the loop checks that the two routes
        ' behave alike.
        For Each vSection As String In {"Access", "Sql"}
            Assert.True(mDb.MakeConnection(vSection))

            ' Writing the section's name into row 1 and reading it back proves that the update
            ' reached the database the section names.
            Assert.True(mDb.ExecuteSQL("UPDATE Customer SET Name = '" & vSection & "' WHERE Id = 1"))
            Assert.True(mDb.OpenRs(vDS, "SELECT Name FROM Customer WHERE Id = 1"))
            Assert.Equal(vSection, vDS.Tables(0).Rows(0)(0).ToString)

            ' No table Nowhere exists. SQLite reports code 1 with the table's name in its message,
            ' and both come back through the provider's exception.
            Assert.False(mDb.ExecuteSQL("UPDATE Nowhere SET Name = ''"))
            Assert.Equal(1, mDb.GetLastErrorCode)
            Assert.Contains("Nowhere", mDb.GetLastException.Message)
        Next
    End Sub

    <Fact>
    Public Sub OpenRs_FillsADataSetWithNamedTablesAndADataTable()
        Dim vDS As DataSet = Nothing
        Dim vDT As DataTable = Nothing
        ' Two statements give two result sets: first both customers, then Bob alone.
        Dim vBoth As String = "SELECT * FROM Customer; SELECT * FROM Customer WHERE Id = 2"
        For Each vSection As String In {"Access", "Sql"}
            Assert.True(mDb.MakeConnection(vSection))

            Assert.True(mDb.OpenRs(vDS, vBoth))
            ' Unnamed result sets take the default names Table and Table1.
            Assert.Equal("Table:2,Table1:1", Names(vDS))
            Assert.True(mDb.OpenRs(vDS, vBoth, {"All", ""}))
            ' vDS is passed again, yet only this call's two tables appear. The first name replaces
            ' Table, while the empty second name leaves the default Table1.
            Assert.Equal("All:2,Table1:1", Names(vDS))
            ' The DataTable overload names its single table from the third argument.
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

        ' CloseDB closes the resource file as well. No resource value can be read until
        ' OpenResFile runs again.
        mDb.CloseDB()

        Assert.False(mDb.DbConnected)
        Assert.False(mDb.GetResValue("Access", "dbname", ""))
        Assert.True(mDb.OpenResFile(Path.Combine(mFolder, "app.res"), ""))
        ' After CloseDB, the same object can reopen the resource and connect to another section.
        Assert.True(mDb.MakeConnection("Sql"))
        Assert.True(mDb.ExecuteSQL("DELETE FROM Customer"))
    End Sub

    <Fact>
    Public Sub MakeConnection_ToAnMVDatabaseRunsStatementsAndQueriesUntilCloseDB()
        Dim vDS As DataSet = Nothing
        Dim vDT As DataTable = Nothing
        ' With True as the third argument, the Mv section opens an MV connection. Its timeout key
        ' of 30 is what DbTimeOut reports.
        Assert.True(mDb.MakeConnection(mFolder, "Mv", True))
        Assert.True(mDb.IsMvDb)
        Assert.Equal(30, mDb.DbTimeOut)

        Assert.True(mDb.ExecuteSQL("INSERT INTO CUSTOMER VALUES ('01', '02', 'Ann')", "ADDCUST"))
        Assert.True(mDb.OpenRs(vDS, "SELECT * FROM CUSTOMER", "GETCUST"))
        ' With no names given, the one table is named after the procedure, GETCUST, and it holds
        ' the row just inserted.
        Assert.Equal("GETCUST:1", Names(vDS))
        ' A names array replaces the procedure's name as the table name.
        Assert.True(mDb.OpenRs(vDS, "SELECT * FROM CUSTOMER", {"Customers"}, "GETCUST"))
        Assert.Equal("Customers:1", Names(vDS))
        Assert.True(mDb.OpenRs(vDT, "SELECT NAME FROM CUSTOMER", "Names", "GETCUST"))
        Assert.Equal("Ann", vDT.Rows(0)("NAME").ToString)

        ' The MV route reports SQLite's code 1 for a missing table, as the other routes do.
        Assert.False(mDb.OpenRs(vDS, "SELECT * FROM NOWHERE", "GETCUST"))
        Assert.Equal(1, mDb.GetLastErrorCode)
        Assert.Contains("NOWHERE", mDb.GetLastException.Message)

        ' After CloseDB even an MV overload returns False, so the connection must be made again
        ' before use.
        mDb.CloseDB()
        Assert.False(mDb.DbConnected)
        Assert.False(mDb.ExecuteSQL("DELETE FROM CUSTOMER", "DELCUST"))
    End Sub

    <Fact>
    Public Sub ExecuteSQL_WritesTablesToTheMVFiles()
        Dim vDS As DataSet = Nothing
        Assert.True(mDb.MakeConnection(mFolder, "Mv", True))
        ' The table has only NAME. The fixed fields come from the parameter text.
        Dim vNames As New DataTable("CUSTOMER")
        vNames.Columns.Add("NAME")
        vNames.Rows.Add("Ann")

        ' CTYNO=01;CONO=02 fills those two fields on each written row, so Ann is stored as 01, 02,
        ' Ann.
        Assert.True(mDb.ExecuteSQL(vNames.Copy, "CUSTOMER", "CTYNO=01;CONO=02"))
        ' This overload writes and then reads the whole file back, so vDS holds both Ann rows: the
        ' one above and this one, stored as 03, 04, Ann.
        Assert.True(mDb.ExecuteSQL(vDS, vNames.Copy, "CUSTOMER", "CTYNO=03;CONO=04"))
        Assert.Equal("CUSTOMER:2", Names(vDS))
        ' Bob is set on a copy, so vNames keeps Ann. The DataSet overload writes each table into
        ' the file of the table's name, CUSTOMER, with no fixed fields.
        Dim vBob As New DataSet
        vBob.Tables.Add(vNames.Copy)
        vBob.Tables(0).Rows(0)("NAME") = "Bob"
        Assert.True(mDb.ExecuteSQL(vBob))

        ' CTYNO and CONO are null on Bob's row, so IFNULL turns them into empty text. ROWID orders
        ' the rows as written: 0102Ann, 0304Ann, Bob.
        Assert.True(mDb.OpenRs(vDS, "SELECT IFNULL(CTYNO, '') || IFNULL(CONO, '') || NAME FROM CUSTOMER ORDER BY ROWID", "GETCUST"))
        Assert.Equal({"0102Ann", "0304Ann", "Bob"}, vDS.Tables(0).Rows.Cast(Of DataRow).Select(Function(vRow) vRow(0).ToString))
    End Sub

    <Fact>
    Public Sub TheMVAndThePlainOverloadsRefuseTheOtherKindOfConnection()
        Dim vDS As DataSet = Nothing
        Dim vDT As DataTable = Nothing
        Assert.True(mDb.MakeConnection(mFolder, "Mv", True))
        ' All four calls run while the array is built, before the loop checks their results. Each
        ' is a non-MV overload, refused once the connection is MV.
        For Each vRan As Boolean In {mDb.ExecuteSQL("DELETE FROM CUSTOMER"), mDb.OpenRs(vDS, "SELECT 1"),
                                     mDb.OpenRs(vDS, "SELECT 1", {"One"}), mDb.OpenRs(vDT, "SELECT 1", "One")}
            Assert.False(vRan)
            Assert.Equal("This method is not applicable for MV database.", mDb.GetLastException.Message)
        Next

        ' Reconnecting the same object to Access turns IsMvDb off, and the MV-only overloads are
        ' then refused in turn.
        Assert.True(mDb.MakeConnection("Access"))
        Assert.False(mDb.IsMvDb)
        For Each vRan As Boolean In {mDb.ExecuteSQL(vDS, New DataTable, "CUSTOMER", ""), mDb.ExecuteSQL(New DataSet),
                                     mDb.ExecuteSQL(New DataTable, "CUSTOMER", ""), mDb.ExecuteSQL("DELETE FROM Customer", "DELCUST")}
            Assert.False(vRan)
            Assert.Equal("This method is applicable for MV database only.", mDb.GetLastException.Message)
        Next
    End Sub

End Class
