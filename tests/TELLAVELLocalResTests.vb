Public Class TELLAVELLocalResTests

    <Fact>
    Public Sub OpenResFile_PrefersTheIniAndGetResValueReadsIt()
        Dim vFolder As String = NewFolder()
        File.WriteAllText(Path.Combine(vFolder, "app.ini"), "[Main]" & vbCrLf & "Name = Demo" & vbCrLf & "port=8080" & vbCrLf)
        MakeRes(Path.Combine(vFolder, "app.res"), "INSERT INTO SectionKey VALUES ('Main', 'Name', 'FromRes');")
        Dim vRes As New TELLAVELLocalRes
        Dim vValue As String = ""

        Assert.True(vRes.OpenResFile(Path.Combine(vFolder, "app.cfg"), ""))

        Assert.Equal(TELLAVELLocalRes.ResType.resIni, vRes.ResourceType)
        Assert.Equal(Path.Combine(vFolder, "app.ini"), vRes.ResourceName)
        Assert.True(vRes.GetResValue("main", "NAME", vValue))
        Assert.Equal("Demo", vValue)
        Assert.True(vRes.GetResValue("Main", "Port", vValue))
        Assert.Equal("8080", vValue)
    End Sub

End Class
