Imports System.Runtime.Serialization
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

    <DataContract>
    Public Class Shelf
        <DataMember> Public Property Book As Book
        <DataMember> Public Property Label As Object
    End Class

    <DataContract>
    Public Class Book
        <DataMember> Public Property Title As String
    End Class

    <DataContract>
    Public Class Novel
        Inherits Book
    End Class

    <DataContract>
    Public Class Series(Of T)
        Inherits Book
        <DataMember> Public Property Volume As T
    End Class

    ''' <summary>
    ''' A derived type is written under its own name and read back where its base type is declared; a type that the data
    ''' names where it is not expected (where Object is declared, or as the generic argument of an expected type) is refused
    ''' instead of created.
    ''' </summary>
    <Fact>
    Public Sub DataContractDeSerialize_ReadsDerivedTypesOfTheDeclaredType_ButNoOtherTypeTheDataNames()
        Dim novel = Serializer.DataContractSerialize(New Shelf With {.Book = New Novel With {.Title = "Emma"}})
        Assert.Equal("Emma", Assert.IsType(Of Novel)(CType(Serializer.DataContractDeSerialize(novel, GetType(Shelf)), Shelf).Book).Title)

        ' the type's full name and its assembly, as the resolver writes a type that is not known
        Dim labelled = Serializer.DataContractSerialize(New Shelf()).Replace("<Label i:nil=""true""/>",
            "<Label i:type=""a:System.Version"" xmlns:a=""mscorlib"" xmlns:b=""http://schemas.datacontract.org/2004/07/System"">" &
            "<b:_Build>-1</b:_Build><b:_Major>1</b:_Major><b:_Minor>2</b:_Minor><b:_Revision>-1</b:_Revision></Label>")
        Assert.Throws(Of SerializationException)(Function() Serializer.DataContractDeSerialize(labelled, GetType(Shelf)))
        Dim series = Serializer.DataContractSerialize(New Shelf With {.Book = New Series(Of Version) With {.Volume = New Version(3, 0)}})
        Assert.Throws(Of SerializationException)(Function() Serializer.DataContractDeSerialize(series, GetType(Shelf)))
    End Sub
End Class
