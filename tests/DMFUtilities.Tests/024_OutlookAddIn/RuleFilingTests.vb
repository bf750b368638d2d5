Imports System.Diagnostics
Imports System.IO
Imports System.ServiceModel
Imports System.Xml.Linq
Imports Microsoft.Office.Interop.Outlook
Imports RallaVik.DMF.Extensibility.Outlook
Imports RallaVik.DMF.Outlook.Rules
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.ServiceTypes.ServiceContracts

''' <summary>
''' The local service (023) as Outlook's users have it, started from the build's output folder on this process's ports,
''' with the SharePoint stand-in (stubs/SharePointServer) on a copy of its example data, registered as the user's server.
''' The add-in in this process takes its options and servers as in the other tests (LocalServiceSetup).
''' </summary>
Public NotInheritable Class LocalServiceAndSharePoint
    Implements IDisposable

    Public ReadOnly SharePointUrl As String
    Public ReadOnly Data As String
    Public ReadOnly Server As Server
    Private ReadOnly _processes As New List(Of Process)

    Public Sub New()
        LocalServiceSetup.Ensure()
        Dim output = Path.GetDirectoryName(New Uri(GetType(LocalServiceAndSharePoint).Assembly.CodeBase).LocalPath)
        Dim root = output
        While Not Directory.Exists(Path.Combine(root, "stubs", "SharePointServer"))
            root = Path.GetDirectoryName(root)
        End While
        Dim bin = Path.Combine(root, "bin"), example = Path.Combine(root, "stubs", "SharePointServer", "example")
        Data = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        For Each file In Directory.GetFiles(example, "*", SearchOption.AllDirectories)
            Dim target = Path.Combine(Data, file.Substring(example.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        SharePointUrl = "http://127.0.0.1:" & port
        _processes.Add(Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(bin, "SharePointServer.exe")}"" ""{Data}"" {port}") With {.UseShellExecute = False}))
        Dim service As New ProcessStartInfo("mono", """" & Path.Combine(bin, "RallaVik.DMF.LocalService.exe") & """") With {.UseShellExecute = False}
        service.EnvironmentVariables("HOME") = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        service.EnvironmentVariables("MONO_GAC_PREFIX") = Path.Combine(bin, "monogac")
        _processes.Add(Process.Start(service))
        _processes.Add(LocalServiceStandIn.StartNamesake())

        Dim type = ServerType.GetServerType(4)
        Server = New Server With {.Title = "Stand-in farm", .path = New Uri(SharePointUrl & "/"), .timeout = 15000, .ServerType = type,
            .webServicePath = type.defaultServicePath, .isMOSS = True, .isServer2010 = True, .IsLite = False, .Is365 = False, .search = True, .BrowseResultSource = ""}
        LocalServiceSetup.Servers.Add(Server)
        ' The service opens its endpoints one after another, the telemetry one last: the add-in may connect once it answers.
        Dim binding = LocalServiceChannel.CreateBinding("http://rallavik.com.au/localservices")
        For i = 0 To 120
            Dim telemetry = New ChannelFactory(Of ITelemetryService)(binding, LocalServiceChannel.GetAddress("PipeDMFTelemetryProxy"))
            Try
                telemetry.CreateChannel().CheckReady()
                Exit For
            Catch ex As Exception When i < 120 AndAlso (TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException OrElse TypeOf ex Is Net.Sockets.SocketException)
                telemetry.Abort()
                Threading.Thread.Sleep(500)
            End Try
        Next
        Dim registry = New ChannelFactory(Of IRegistryServicesNoCallBack)(binding, LocalServiceChannel.GetAddress("PipeDMFRegistry"))
        LocalServiceChannel.SupportTaskOperations(registry.Endpoint)
        registry.CreateChannel().SaveServersAsync(New List(Of Server) From {Server}).Wait()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        LocalServiceSetup.Servers.Remove(Server)
        For Each p In _processes
            If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill()
        Next
    End Sub
End Class

''' <summary>
''' Filing by rules through the add-in as the stand-in Outlook connects it, into the SharePoint stand-in through the local
''' service.
''' </summary>
Public Class RuleFilingTests
    Implements IClassFixture(Of LocalServiceAndSharePoint)

    Private ReadOnly _farm As LocalServiceAndSharePoint

    Public Sub New(farm As LocalServiceAndSharePoint)
        _farm = farm
    End Sub

    ''' <summary>The user's rules of the scope (incoming or outgoing rules): one enabled rule that files mails whose subject holds "contract" to the library.</summary>
    Private Function ContractRule(scope As String, library As String) As String
        Dim rules As IWorkflowRules = If(scope = "Incoming", New IncomingWorkflowRules(), CType(New OutgoingWorkflowRules(), IWorkflowRules))
        Dim rule As WorkflowRule = If(scope = "Incoming", New IncomingWorkflowRule("Contracts", library, _farm.SharePointUrl), CType(New OutgoingWorkflowRule("Contracts", library, _farm.SharePointUrl), WorkflowRule))
        rule.Scope = scope
        rule.RuleEnabled = True
        rule.Expressions = New List(Of IWorkflowExpression) From {New WorkflowExpression With {.MailProperty = New ExpressionProperty("Subject", "Subject"), .Keywords = "contract"}}
        rules.Rules.Add(rule)
        Return rules.SerializeWorkflowRulesToString(rules)
    End Function

    ''' <summary>What the add-in reports of its saves, in order.</summary>
    Private Shared Function Saves(addIn As RallaVik.DMF.Outlook.AddinModule) As Concurrent.ConcurrentQueue(Of String)
        Dim reported As New Concurrent.ConcurrentQueue(Of String)
        AddHandler CType(addIn, RallaVik.DMF.OutlookShared.IDmfAddInModule).BackstageEvents.FileSaved, Sub(s, e) reported.Enqueue("saved: " & e.Error)
        AddHandler CType(addIn, RallaVik.DMF.OutlookShared.IDmfAddInModule).BackstageEvents.FileSaving, Sub(s, e) reported.Enqueue("saving: " & e.ConfigurationInformationText)
        Return reported
    End Function

    ''' <summary>
    ''' Waits for the add-in's save report, then checks that the mail landed in the library of the SharePoint stand-in as its
    ''' message file (the subject in it), its item titled with the subject, and that the mail is marked as saved there.
    ''' </summary>
    Private Sub AssertFiled(saves As Concurrent.ConcurrentQueue(Of String), mail As MailItemClass, library As String)
        Dim deadline = DateTime.Now.AddSeconds(60)
        While Not saves.Any(Function(x) x.StartsWith("saved: ")) AndAlso DateTime.Now < deadline
            Threading.Thread.Sleep(200)
        End While
        Assert.Equal("saved: ", saves.Last())
        Dim filed = Directory.GetFiles(Path.Combine(_farm.Data, "sites", "team", "Shared Documents"), "*" & mail.Subject & ".eml")
        Assert.Contains(mail.Subject, Text.Encoding.Unicode.GetString(IO.File.ReadAllBytes(Assert.Single(filed))))
        Dim list = XDocument.Load(Path.Combine(_farm.Data, "sites", "team", "Shared Documents", "_list.xml"))
        Assert.Equal(mail.Subject, list.Root.Elements("item").Single(Function(i) i.@file = Path.GetFileName(filed(0))).Elements("field").Single(Function(f) f.@name = "Title").Value)
        Assert.Equal({DMFUtilities.DMFLanguageCentre._SavedToSharePoint(), library}, mail.Categories.Split(","c).Where(Function(c) c.Trim() <> "").Select(Function(c) c.Trim()))
    End Sub

    <Fact>
    Public Sub AReceivedMailMatchingAnIncomingRule_IsUploadedToTheRulesLibrary()
        Dim library = _farm.SharePointUrl & "/sites/team/Shared Documents"
        Dim options = DMFUtilities.DMFSettings.Current
        options.EnableIncomingRules.Value = True
        options.IncomingRules.Value = ContractRule("Incoming", library)
        Try
            Dim outlook As New ApplicationClass()
            Dim addIn = OutlookAddInTests.Connect(outlook)
            Dim saves = RuleFilingTests.Saves(addIn)
            Dim mail = CType(outlook.CreateItem(OlItemType.olMailItem), MailItemClass)
            mail.Subject = "Contract 19 review"
            mail.SenderEmailAddress = "ann@example.com"
            mail.To = "test.user@example.com"
            mail.Sent = True
            mail.SentOn = DateTime.Now

            ' The Inbox is monitored; the mail that arrives there matches the user's incoming rule, so no message is shown.
            Dim inbox = CType(outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox), FolderClass)
            Assert.Equal(0, OutlookAddInTests.RunClosingMessageBoxes(Sub() inbox.ItemsObject.Insert(mail), 0))

            ' The rule's library is read through the local service from the SharePoint stand-in; the mail is uploaded there
            ' without a prompt (automatic filing), as its message file, through the local service's upload job.
            AssertFiled(saves, mail, library)
        Finally
            options.EnableIncomingRules.Value = False
            options.IncomingRules.Value = String.Empty
        End Try
    End Sub

    <Fact>
    Public Sub ASentMailMatchingAnOutgoingRule_IsUploadedToTheRulesLibraryAfterSend()
        Dim library = _farm.SharePointUrl & "/sites/team/Shared Documents"
        Dim options = DMFUtilities.DMFSettings.Current
        options.SaveOnSend.Value = True
        options.SaveOnSendRules.Value = ContractRule("Outgoing", library)
        Try
            Dim outlook As New ApplicationClass()
            Dim addIn = OutlookAddInTests.Connect(outlook)
            Dim saves = RuleFilingTests.Saves(addIn)
            Dim mail = CType(outlook.CreateItem(OlItemType.olMailItem), MailItemClass)
            mail.Subject = "Contract 17 signed"
            mail.To = "bob@example.com"
            mail.Body = "Attached."

            ' Sent Items is monitored (the profile's primary mailbox); the mail that arrives there matches the rule.
            mail.Send()

            Assert.True(mail.Sent)
            ' The rule's library is read through the local service from the SharePoint stand-in; the mail is uploaded there
            ' without a properties prompt (automatic filing), as its message file (the subject in it), through the local service's
            ' upload job (its CSOM context sees the file PUT after it read the library).
            AssertFiled(saves, mail, library)
            Assert.Equal({"saving: Saving Outgoing Email with Personal Rules...", "saving: ", "saved: "}, saves)
        Finally
            options.SaveOnSend.Value = False
            options.SaveOnSendRules.Value = String.Empty
        End Try
    End Sub
End Class
