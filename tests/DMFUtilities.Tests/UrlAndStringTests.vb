Imports DMFUtilities
Imports RallaVik.DMF.ServiceTypes

Public Class UrlAndStringTests

    <Theory>
    <InlineData("dmf://https://host/sites/a%20b/doc.docx", "https://host/sites/a b/doc.docx")>
    <InlineData("dmf:http://host/a%23b", "http://host/a#b")>
    <InlineData("dmfs://host/x%20y", "https://host/x y")>
    <InlineData("dmf://host/x", "http://host/x")>
    <InlineData("https://host/x%20y", "https://host/x%20y")>
    <InlineData("dmf:", "dmf:")>
    Public Sub ConvertProtocolHandlerUriToUrl_TurnsEachDmfFormIntoItsUrl(uri As String, expected As String)
        Assert.Equal(expected, UrlUtility.ConvertProtocolHandlerUriToUrl(uri))
    End Sub

    <Fact>
    Public Sub ConvertSharePointFileHistoryUrlToRegularUrl_KeepsAFolderNamedLikeTheSite()
        Assert.Equal("http://host/sites/team/Docs/team/plan.docx",
                     UrlUtility.ConvertSharePointFileHistoryUrlToRegularUrl("http://host/sites/team/_vti_history/1536/Docs/team/plan.docx"))
    End Sub

    <Fact>
    Public Sub InvalidCharacters_OnlineKeepsWhatOnPremisesRemoves()
        Assert.Equal("myfile#1..docx", DMFStringProcessing.RemoveInvalidCharacters("my:file#1..docx", is365:=True, useStrictRemoval:=False))
        Assert.Equal("myfile1.docx", DMFStringProcessing.RemoveInvalidCharacters("my:file#1..docx", is365:=False, useStrictRemoval:=False))
        Assert.Equal("a_b_c", DMFStringProcessing.ReplaceInvalidCharacters("a/b|c ", is365:=True, useStrictRemoval:=False, replacementChar:="_"))
        Assert.Equal(String.Empty, DMFStringProcessing.RemoveInvalidCharacters("   "))
    End Sub

    <Fact>
    Public Sub LengthLimits_FollowTheServerBuildType()
        Assert.Equal(400, UrlUtility.GetMaxUrlLengthForServerType(ServerBuildType.SPOnline))
        Assert.Equal(260, UrlUtility.GetMaxUrlLengthForServerType(ServerBuildType.SP2016))
        Assert.Equal(255, DMFStringProcessing.GetMaxFilenameLengthForServerType(ServerBuildType.SP2013))
        Assert.Equal(128, DMFStringProcessing.GetMaxFilenameLengthForServerType(ServerBuildType.None))
    End Sub

    <Fact>
    Public Sub VersionAndSuffixHelpers()
        Assert.Equal("16", DMFStringProcessing.GetMajorVersion("16.0.4351.1000"))
        Assert.Equal("a.b", DMFStringProcessing.RemoveFileSuffix("a.b.docx"))
        Assert.Equal(".config", DMFStringProcessing.RemoveFileSuffix(".config"))
        Assert.Equal({"a", "b c"}, StringUtils.GetPipeSeparatedTrimmedSplitCollection(" a | b c |"))
    End Sub
End Class
