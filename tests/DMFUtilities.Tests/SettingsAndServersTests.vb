Imports DMFUtilities

Public Class SettingsAndServersTests

    Public Sub New()
        LocalServiceSetup.Ensure()
    End Sub

    <Fact>
    Public Sub DMFSettings_ValueWrittenToTheRegistryIsReadBack()
        Dim openCsv = DMFSettings.Current.OpenCsvInExcel
        Try
            openCsv.Value = True
            openCsv.Update()
            Dim reread As New RallaVik.DMF.ServiceTypes.UserOptions(IO.Path.Combine(IO.Path.GetTempPath(), "DMFUtilities.Tests"))
            Assert.True(reread.OpenCsvInExcel.Value)
            Assert.True(FileHelper.IsSupportedExcelType("list.CSV"))
        Finally
            openCsv.Value = False
            openCsv.Update()
        End Try
        Assert.False(FileHelper.IsSupportedExcelType("list.csv"))
    End Sub

    <Fact>
    Public Sub RenameRegistryKey_CopiesValuesIntoASubkeyTheDestinationAlreadyHas()
        Dim root = Microsoft.Win32.Registry.CurrentUser
        Dim source = $"{RegistryLocations.softwareRoot}\RenameTestFrom"
        Dim destination = $"{RegistryLocations.softwareRoot}\RenameTestTo"
        Try
            Using k = root.CreateSubKey(source & "\Files")
                k.SetValue("a.docx", "old")
                k.SetValue("b.docx", "kept")
            End Using
            Using k = root.CreateSubKey(destination & "\Files")
                k.SetValue("a.docx", "new")
            End Using

            DMFRegistryInterface.RenameRegistryKey("RenameTestFrom", "RenameTestTo")

            Assert.Null(root.OpenSubKey(source))
            Using k = root.OpenSubKey(destination & "\Files")
                Assert.Equal("new", k.GetValue("a.docx"))
                Assert.Equal("kept", k.GetValue("b.docx"))
            End Using
        Finally
            root.DeleteSubKeyTree(source, False)
            root.DeleteSubKeyTree(destination, False)
        End Try
    End Sub

    <Fact>
    Public Sub ServerCollection_AddFindRemove()
        Dim servers As New ServerCollection
        Dim intranet = NewServer("Intranet", "http://intranet.example:8080/")
        servers.Add(intranet)
        servers.Add(NewServer("Intranet", "http://other.example/"))
        Assert.Equal(1, servers.Count)

        Assert.Same(intranet, servers("/Intranet/"))
        Assert.Same(intranet, servers("http://intranet.example:8080/sites/team"))
        Assert.Same(intranet, servers(New Uri("http://INTRANET.example:8080/")))
        Assert.Same(intranet, servers(0))
        Assert.Null(servers("http://intranet.example/"))
        Assert.Null(servers("not a url"))

        servers.Remove(intranet)
        Assert.Equal(0, servers.Count)
        Assert.Null(servers("Intranet"))
    End Sub

    <Fact>
    Public Sub ServerCollection_FindsAServerBesideANewServerWithoutAPath()
        Dim servers As New ServerCollection
        Dim unsaved = RallaVik.DMF.ServiceTypes.Server.GetNewServer()
        unsaved.Title = "New server"
        servers.Add(unsaved)
        Dim intranet = NewServer("Intranet", "http://intranet.example:8080/")
        servers.Add(intranet)

        Assert.Same(intranet, servers(New Uri("http://intranet.example:8080/sites/team")))
        Assert.Same(intranet, servers("Intranet"))
    End Sub

    <Fact>
    Public Sub ServerCollection_CurrentInTheLocalServiceComesFromTheCallback()
        LocalServiceSetup.Servers.Add(NewServer("Callback", "https://callback.example/"))
        Assert.Equal("Callback", ServerCollection.Current("https://callback.example/sites/x").Title)
    End Sub

End Class
