''' <summary>
''' Checks how GBSDbOperation opens and edits its resource, a SQLite database whose SectionKey rows
''' hold a section, a key and a value. Each test makes its own folder and resource file with Store's
''' helpers, opens it with OpenResFile, and reads it back through GetResValue, GetResSectionValue or
''' a reopened file. The file may be a .res opened directly, a .res copied from a multires
''' subfolder, or an ini whose SharedResource section names a SQL Server database and an encrypted
''' password. Failures return False and leave a code and an exception to read, but a lookup that
''' finds nothing sets no code.
''' </summary>
Public Class GBSDbOperationResTests

    ''' <summary>
    ''' Two keys in Main and one in Other, three rows in all. Other has no Section row, yet its
    ''' value is still read below.
    ''' </summary>
    Private Const mRows As String = "INSERT INTO Section VALUES ('Main');" &
        "INSERT INTO SectionKey VALUES ('Main', 'Name', 'Demo');" &
        "INSERT INTO SectionKey VALUES ('Main', 'Port', '8080');" &
        "INSERT INTO SectionKey VALUES ('Other', 'Name', 'Else');"

    Private Function Read(ByVal vDb As GBSDbOperation, ByVal vSection As String, ByVal vKey As String) As String
        Dim vValue As String = ""
        Assert.True(vDb.GetResValue(vSection, vKey, vValue))
        Return vValue
    End Function

    <Fact>
    Public Sub OpenResFile_LoadsTheResAndHandsItBackAsSharedPelican()
        Dim vFile As String = MakeRes(Path.Combine(NewFolder(), "app.res"), mRows)
        Dim vDb As New GBSDbOperation
        Dim vDS As DataSet = Nothing

        ' The file has no password, yet opening it with one succeeds.
        Assert.True(vDb.OpenResFile(vFile, "secret"))
        Assert.Equal("Demo", Read(vDb, "Main", "Name"))
        ' This overload also hands back the resource as a DataSet. Its SharedPelican table holds
        ' every SectionKey row: 2 + 1 = 3.
        Assert.True(vDb.OpenResFile(vFile, "secret", vDS))

        Assert.Equal(3, vDS.Tables("SharedPelican").Rows.Count)
    End Sub

    <Fact>
    Public Sub OpenResFile_CopiesAMissingResFromTheMultiresFolder()
        Dim vFolder As String = NewFolder()
        ' Only multires/app.res exists. OpenResFile copies it to the requested path before opening
        ' it, so the copy exists afterwards and reads like the source.
        MakeRes(Path.Combine(Directory.CreateDirectory(Path.Combine(vFolder, "multires")).FullName, "app.res"), mRows)
        Dim vDb As New GBSDbOperation

        Assert.True(vDb.OpenResFile(Path.Combine(vFolder, "app.res"), "secret"))

        Assert.True(File.Exists(Path.Combine(vFolder, "app.res")))
        Assert.Equal("8080", Read(vDb, "Main", "Port"))
    End Sub

    <Fact>
    Public Sub OpenResFile_FailsForAMissingFileAndForOneThatIsNoDatabase()
        Dim vFolder As String = NewFolder()
        ' This file exists but SQLite cannot read it as a database, while missing.res cannot be
        ' opened at all. Both must fail.
        File.WriteAllText(Path.Combine(vFolder, "text.res"), "This is not a database, only some text that fills the header.")
        Dim vDb As New GBSDbOperation

        For Each vFile As String In {"missing.res", "text.res"}
            Assert.False(vDb.OpenResFile(Path.Combine(vFolder, vFile), "secret"))
            Assert.NotEqual(0, vDb.GetLastErrorCode)
            Assert.NotNull(vDb.GetLastException)
            ' After a failed open, no resource value can be read.
            Assert.False(vDb.GetResValue("Main", "Name", ""))
        Next
    End Sub

    <Fact>
    Public Sub OpenResFile_OpensTheSqlServerDatabaseThatAnIniNames()
        Dim vFolder As String = NewFolder()
        ' ServerName and DbName shared map to <folder>/shared.db, so the resource rows are made
        ' there.
        MakeRes(Path.Combine(vFolder, "shared.db"), mRows)
        Dim vIni As String = Path.Combine(vFolder, "app.ini")
        Dim vDb As New GBSDbOperation

        Dim vIniText As String = "[SharedResource]" & vbLf & "ServerName=" & vFolder & vbLf & "DbName=shared" & vbLf & "UserID=sa" & vbLf

        ' A password that is not cipher text cannot be decrypted, so opening the ini fails with
        ' this message.
        File.WriteAllText(vIni, vIniText & "DbPassword=not encrypted" & vbLf)
        Assert.False(vDb.OpenResFile(vIni, ""))
        Assert.Contains("Unable to open resource file", vDb.GetLastException.Message)

        File.WriteAllText(vIni, vIniText & "DbPassword=" & Encrypt("dbsecret") & vbLf)
        Assert.True(vDb.OpenResFile(vIni, ""))
        Assert.Equal("Demo", Read(vDb, "Main", "Name"))
    End Sub

    <Fact>
    Public Sub GetResSectionValue_CopiesASectionOrTheWholeResource()
        Dim vDb As New GBSDbOperation
        Assert.True(vDb.OpenResFile(MakeRes(Path.Combine(NewFolder(), "app.res"), mRows), ""))
        Dim vDT As DataTable = Nothing

        ' The table is named after the section and holds the section's two rows.
        Assert.True(vDb.GetResSectionValue("Main", vDT))
        Assert.Equal("Main", vDT.TableName)
        Assert.Equal(2, vDT.Rows.Count)
        ' GetResValueSection also fills a table with the section's rows, and the value sits in the
        ' KeyValue column.
        Assert.True(vDb.GetResValueSection("Other", vDT))
        Assert.Equal("Else", vDT.Rows(0)("KeyValue").ToString)
        ' Without a section name, the table holds every SectionKey row: 3.
        Assert.True(vDb.GetResSectionValue(vDT))
        Assert.Equal(3, vDT.Rows.Count)

        ' Lookups that find nothing return False, set vDT to Nothing and leave GetLastErrorCode at
        ' 0, unlike a failed open.
        Assert.False(vDb.GetResSectionValue("Missing", vDT))
        Assert.Null(vDT)
        Assert.False(vDb.GetResValue("Main", "Missing", ""))
        Assert.False(vDb.GetResValue("Missing", "Name", ""))
        Assert.Equal(0, vDb.GetLastErrorCode)
    End Sub

    <Fact>
    Public Sub AddSectionAddResValueAndSetResValue_WriteTheResourceDatabase()
        Dim vFile As String = MakeRes(Path.Combine(NewFolder(), "app.res"), mRows)
        Dim vDb As New GBSDbOperation
        Assert.True(vDb.OpenResFile(vFile, ""))

        Assert.True(vDb.AddSection("Added"))
        ' The value is stored trimmed, so " blue " reads back as blue.
        Assert.True(vDb.AddResValue("Added", "Colour", " blue "))
        Assert.True(vDb.SetResValue("Main", "Name", "Changed"))
        ' Reopening reads the file afresh, which proves both changes reached the database.
        Assert.True(vDb.OpenResFile(vFile, ""))

        Assert.Equal("blue", Read(vDb, "Added", "Colour"))
        Assert.Equal("Changed", Read(vDb, "Main", "Name"))
        ' 19 is SQLite's constraint error code, so a second Added section and a second Colour key
        ' in Added are both refused.
        For Each vAdded As Boolean In {vDb.AddSection("Added"), vDb.AddResValue("Added", "Colour", "red")}
            Assert.False(vAdded)
            Assert.Equal(19, vDb.GetLastErrorCode)
        Next
    End Sub

End Class
