''' <summary>
''' Checks TELLAVELLocalRes, which takes a file name, swaps its extension for .ini or .res, and
''' reads settings from whichever file it finds, preferring the ini. The constructor puts app.ini,
''' app.res and a lone data.res in a new folder for each test. The res rows say FromRes and the ini
''' says Demo, so a read shows which file was opened. Unlike GBSDbOperation, failures here throw
''' ApplicationException instead of returning False, and after CloseDB every accessor throws until
''' OpenResFile runs again.
''' </summary>
Public Class TELLAVELLocalResTests

    ''' <summary>
    ''' The spaces around = and the lowercase port check that ini names and values are trimmed and
    ''' matched without regard to case.
    ''' </summary>
    Private Const mIni As String = "[Main]" & vbCrLf & "Name = Demo" & vbCrLf & "port=8080" & vbCrLf
    ''' <summary>
    ''' FromRes differs from the ini's Demo, so reading Main/Name shows which file was opened.
    ''' </summary>
    Private Const mRows As String = "INSERT INTO SectionKey VALUES ('Main', 'Name', 'FromRes');"

    Private ReadOnly mFolder As String = NewFolder()
    Private ReadOnly mIniFile As String = Path.Combine(mFolder, "app.ini")
    Private ReadOnly mResFile As String = Path.Combine(mFolder, "data.res")

    ''' <summary>app.ini and app.res, and data.res with no ini beside it, in the test's folder.</summary>
    Public Sub New()
        File.WriteAllText(mIniFile, mIni)
        ' app.res shares app.ini's base name, for the test where the ini wins.
        MakeRes(Path.Combine(mFolder, "app.res"), mRows)
        MakeRes(mResFile, mRows)
    End Sub

    ''' <summary>
    ''' Opens with the password secret whatever the file, and asserts that the open succeeded.
    ''' </summary>
    Private Function Open(ByVal vFile As String) As TELLAVELLocalRes
        Dim vRes As New TELLAVELLocalRes
        Assert.True(vRes.OpenResFile(vFile, "secret"))
        Return vRes
    End Function

    Private Function Read(ByVal vRes As TELLAVELLocalRes, ByVal vSection As String, ByVal vKey As String) As String
        Dim vValue As String = ""
        Assert.True(vRes.GetResValue(vSection, vKey, vValue))
        Return vValue
    End Function

    <Fact>
    Public Sub OpenResFile_PrefersTheIniAndGetResValueReadsIt()
        ' app.cfg does not exist. Its base name leads to app.ini, which is taken ahead of app.res.
        Dim vRes As TELLAVELLocalRes = Open(Path.Combine(mFolder, "app.cfg"))

        Assert.Equal(TELLAVELLocalRes.ResType.resIni, vRes.ResourceType)
        Assert.Equal(mIniFile, vRes.ResourceName)
        ' Section and key match regardless of case, so main and NAME find Name in [Main].
        Assert.Equal("Demo", Read(vRes, "main", "NAME"))
        Assert.Equal("8080", Read(vRes, "Main", "Port"))
    End Sub

    <Fact>
    Public Sub OpenResFile_OpensTheResWhenThereIsNoIni()
        ' No data.ini exists, so data.res is opened and ResourceName gives its full path.
        Dim vRes As TELLAVELLocalRes = Open(Path.Combine(mFolder, "data.cfg"))

        Assert.Equal(TELLAVELLocalRes.ResType.resRes, vRes.ResourceType)
        Assert.Equal(mResFile, vRes.ResourceName)
        Assert.Equal("FromRes", Read(vRes, "Main", "Name"))
    End Sub

    <Fact>
    Public Sub OpenResFile_CopiesTheSharedIniBeforeTheSharedRes()
        ' MultiRes holds shared.ini, shared.res and other.res, and none of them is in the test
        ' folder yet.
        Dim vShared As String = Directory.CreateDirectory(Path.Combine(mFolder, "MultiRes")).FullName
        File.WriteAllText(Path.Combine(vShared, "shared.ini"), mIni)
        MakeRes(Path.Combine(vShared, "shared.res"), mRows)
        MakeRes(Path.Combine(vShared, "other.res"), mRows)

        ' For shared, only the ini is copied up and read, so shared.res stays absent. other has no
        ' ini, so its res is copied and read.
        Assert.Equal("Demo", Read(Open(Path.Combine(mFolder, "shared.cfg")), "Main", "Name"))
        Assert.True(File.Exists(Path.Combine(mFolder, "shared.ini")))
        Assert.False(File.Exists(Path.Combine(mFolder, "shared.res")))

        Dim vRes As TELLAVELLocalRes = Open(Path.Combine(mFolder, "other.cfg"))
        Assert.Equal(TELLAVELLocalRes.ResType.resRes, vRes.ResourceType)
        Assert.Equal("FromRes", Read(vRes, "Main", "Name"))
    End Sub

    <Fact>
    Public Sub OpenResFile_WithNeitherFileAnywhereNamesBoth()
        Dim vBase As String = Path.Combine(mFolder, "none")

        ' Neither none.ini nor none.res exists, so opening throws, and the message names both
        ' candidates.
        Dim vError As ApplicationException = Assert.Throws(Of ApplicationException)(Sub() Call New TELLAVELLocalRes().OpenResFile(vBase & ".cfg", ""))

        Assert.Contains(vBase & ".ini", vError.Message)
        Assert.Contains(vBase & ".res", vError.Message)
    End Sub

    <Fact>
    Public Sub GetResValue_ThrowsForAMissingKeyInAnIniAndInARes()
        For Each vRes As TELLAVELLocalRes In {Open(mIniFile), Open(mResFile)}
            ' A missing key and a missing section both throw, for ini and res alike, where
            ' GBSDbOperation returns False.
            Assert.Throws(Of ApplicationException)(Function() vRes.GetResValue("Main", "Missing", ""))
            Assert.Throws(Of ApplicationException)(Function() vRes.GetResValue("Missing", "Name", ""))
        Next
    End Sub

    <Fact>
    Public Sub SetResValueAndAddResValue_WriteAnIniAndARes()
        For Each vFile As String In {mIniFile, mResFile}
            Dim vRes As TELLAVELLocalRes = Open(vFile)
            Assert.True(vRes.SetResValue("Main", "Name", "Changed"))
            ' Section, key and value are all stored trimmed, so Extra, Colour and blue read back.
            Assert.True(vRes.AddResValue(" Extra ", " Colour ", " blue "))
            ' Closing and reopening makes the reads come from the written file.
            vRes.CloseDB()
            Assert.True(vRes.OpenResFile(vFile, "secret"))

            Assert.Equal("Changed", Read(vRes, "Main", "Name"))
            Assert.Equal("blue", Read(vRes, "Extra", "Colour"))
        Next
    End Sub

    <Fact>
    Public Sub AddSection_WritesAnIniAndARes()
        Assert.True(Open(mIniFile).AddSection("Added"))
        ' An ini section is written as an [Added] header line.
        Assert.Contains("[Added]", File.ReadAllText(mIniFile))

        Dim vRes As TELLAVELLocalRes = Open(mResFile)
        Assert.True(vRes.AddSection("Added"))
        ' Adding the same section to a res a second time returns False rather than throwing.
        Assert.False(vRes.AddSection("Added"))
    End Sub

    <Fact>
    Public Sub CloseDB_StopsTheAccessorsUntilOpenResFileRunsAgain()
        Dim vRes As TELLAVELLocalRes = Open(mIniFile)

        vRes.CloseDB()

        Assert.Equal(TELLAVELLocalRes.ResType.resError, vRes.ResourceType)
        ' Each accessor, reading or writing, throws the same message instead of returning False.
        For Each vCall As Action In {Sub() vRes.GetResValue("Main", "Name", ""), Sub() vRes.SetResValue("Main", "Name", "x"),
                                     Sub() vRes.AddResValue("Main", "Name", "x"), Sub() vRes.AddSection("Main")}
            Assert.Equal("Resource file not open yet.", Assert.Throws(Of ApplicationException)(vCall).Message)
        Next
        ' The same object reopens the ini, and after another CloseDB it reopens the res, so
        ' CloseDB leaves nothing that ties it to one file.
        Assert.True(vRes.OpenResFile(mIniFile, ""))
        Assert.Equal("Demo", Read(vRes, "Main", "Name"))

        vRes.CloseDB()
        Assert.True(vRes.OpenResFile(mResFile, "secret"))
        Assert.Equal(TELLAVELLocalRes.ResType.resRes, vRes.ResourceType)
        Assert.Equal("FromRes", Read(vRes, "Main", "Name"))
    End Sub

End Class
