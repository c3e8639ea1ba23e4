Public Class TELLAVELLocalResTests

    Private Const mIni As String = "[Main]" & vbCrLf & "Name = Demo" & vbCrLf & "port=8080" & vbCrLf
    Private Const mRows As String = "INSERT INTO SectionKey VALUES ('Main', 'Name', 'FromRes');"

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
        Dim vFolder As String = NewFolder()
        File.WriteAllText(Path.Combine(vFolder, "app.ini"), mIni)
        MakeRes(Path.Combine(vFolder, "app.res"), mRows)

        Dim vRes As TELLAVELLocalRes = Open(Path.Combine(vFolder, "app.cfg"))

        Assert.Equal(TELLAVELLocalRes.ResType.resIni, vRes.ResourceType)
        Assert.Equal(Path.Combine(vFolder, "app.ini"), vRes.ResourceName)
        Assert.Equal("Demo", Read(vRes, "main", "NAME"))
        Assert.Equal("8080", Read(vRes, "Main", "Port"))
    End Sub

    <Fact>
    Public Sub OpenResFile_OpensTheResWhenThereIsNoIni()
        Dim vFolder As String = NewFolder()
        MakeRes(Path.Combine(vFolder, "app.res"), mRows)

        Dim vRes As TELLAVELLocalRes = Open(Path.Combine(vFolder, "app.cfg"))

        Assert.Equal(TELLAVELLocalRes.ResType.resRes, vRes.ResourceType)
        Assert.Equal(Path.Combine(vFolder, "app.res"), vRes.ResourceName)
        Assert.Equal("FromRes", Read(vRes, "Main", "Name"))
    End Sub

    <Fact>
    Public Sub OpenResFile_CopiesTheSharedIniBeforeTheSharedRes()
        Dim vFolder As String = NewFolder()
        Dim vShared As String = Directory.CreateDirectory(Path.Combine(vFolder, "MultiRes")).FullName
        File.WriteAllText(Path.Combine(vShared, "app.ini"), mIni)
        MakeRes(Path.Combine(vShared, "app.res"), mRows)
        MakeRes(Path.Combine(vShared, "other.res"), mRows)

        Assert.Equal("Demo", Read(Open(Path.Combine(vFolder, "app.cfg")), "Main", "Name"))
        Assert.True(File.Exists(Path.Combine(vFolder, "app.ini")))
        Assert.False(File.Exists(Path.Combine(vFolder, "app.res")))

        Dim vRes As TELLAVELLocalRes = Open(Path.Combine(vFolder, "other.cfg"))
        Assert.Equal(TELLAVELLocalRes.ResType.resRes, vRes.ResourceType)
        Assert.Equal("FromRes", Read(vRes, "Main", "Name"))
    End Sub

    <Fact>
    Public Sub OpenResFile_WithNeitherFileAnywhereNamesBoth()
        Dim vBase As String = Path.Combine(NewFolder(), "app")

        Dim vError As ApplicationException = Assert.Throws(Of ApplicationException)(Sub() Call New TELLAVELLocalRes().OpenResFile(vBase & ".cfg", ""))

        Assert.Contains(vBase & ".ini", vError.Message)
        Assert.Contains(vBase & ".res", vError.Message)
    End Sub

    <Fact>
    Public Sub GetResValue_ThrowsForAMissingKeyInAnIniAndInARes()
        Dim vFolder As String = NewFolder()
        File.WriteAllText(Path.Combine(vFolder, "app.ini"), mIni)
        MakeRes(Path.Combine(vFolder, "data.res"), mRows)

        For Each vRes As TELLAVELLocalRes In {Open(Path.Combine(vFolder, "app.ini")), Open(Path.Combine(vFolder, "data.res"))}
            Assert.Throws(Of ApplicationException)(Function() vRes.GetResValue("Main", "Missing", ""))
            Assert.Throws(Of ApplicationException)(Function() vRes.GetResValue("Missing", "Name", ""))
        Next
    End Sub

    <Fact>
    Public Sub SetResValueAndAddResValue_WriteAnIniAndARes()
        Dim vFolder As String = NewFolder()
        File.WriteAllText(Path.Combine(vFolder, "app.ini"), mIni)
        MakeRes(Path.Combine(vFolder, "data.res"), mRows)

        For Each vFile As String In {Path.Combine(vFolder, "app.ini"), Path.Combine(vFolder, "data.res")}
            Dim vRes As TELLAVELLocalRes = Open(vFile)
            Assert.True(vRes.SetResValue("Main", "Name", "Changed"))
            Assert.True(vRes.AddResValue(" Extra ", " Colour ", " blue "))
            vRes.CloseDB()
            Assert.True(vRes.OpenResFile(vFile, "secret"))

            Assert.Equal("Changed", Read(vRes, "Main", "Name"))
            Assert.Equal("blue", Read(vRes, "Extra", "Colour"))
        Next
    End Sub

    <Fact>
    Public Sub AddSection_WritesAnIniAndARes()
        Dim vFolder As String = NewFolder()
        Dim vIni As String = Path.Combine(vFolder, "app.ini")
        File.WriteAllText(vIni, mIni)
        MakeRes(Path.Combine(vFolder, "data.res"), mRows)

        Assert.True(Open(vIni).AddSection("Added"))
        Assert.Contains("[Added]", File.ReadAllText(vIni))

        Dim vRes As TELLAVELLocalRes = Open(Path.Combine(vFolder, "data.res"))
        Assert.True(vRes.AddSection("Added"))
        Assert.False(vRes.AddSection("Added"))
    End Sub

    <Fact>
    Public Sub CloseDB_StopsTheAccessorsUntilOpenResFileRunsAgain()
        Dim vIni As String = Path.Combine(NewFolder(), "app.ini")
        File.WriteAllText(vIni, mIni)
        Dim vRes As TELLAVELLocalRes = Open(vIni)

        vRes.CloseDB()

        Assert.Equal(TELLAVELLocalRes.ResType.resError, vRes.ResourceType)
        For Each vCall As Action In {Sub() vRes.GetResValue("Main", "Name", ""), Sub() vRes.SetResValue("Main", "Name", "x"),
                                     Sub() vRes.AddResValue("Main", "Name", "x"), Sub() vRes.AddSection("Main")}
            Assert.Equal("Resource file not open yet.", Assert.Throws(Of ApplicationException)(vCall).Message)
        Next
        Assert.True(vRes.OpenResFile(vIni, ""))
        Assert.Equal("Demo", Read(vRes, "Main", "Name"))
    End Sub

End Class
