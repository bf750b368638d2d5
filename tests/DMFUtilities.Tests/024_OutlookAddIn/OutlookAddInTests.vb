Imports System.Diagnostics
Imports System.IO
Imports System.ServiceModel
Imports AddinExpress.MSO
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Outlook
Imports RallaVik.DMF.Extensibility.Outlook
Imports RallaVik.DMF.Outlook.Rules
Imports RallaVik.DMF.Extensibility.Email
Imports RallaVik.DMF.ServiceProxy

''' <summary>
''' The local service's ILocalDMFServiceNoCallBack as the add-in's start calls it (same contract name and namespace),
''' hosted on LocalServiceChannel's PipeDMFCache address. Off Windows a process named RallaVik.DMF.LocalService (a copy
''' of sh that ends with the tests) runs, so the clients find a service and start no launcher.
''' </summary>
<ServiceContract(Name:="ILocalDMFServiceNoCallBack", Namespace:="http://vendor.example/localservices")>
Public Interface ILocalServiceStandIn
    <OperationContract> Function CheckReady() As Boolean
    <OperationContract> Function IsServiceRunning() As Boolean
    <OperationContract> Function GetCorporateEmailFilingConfig() As String
    <OperationContract> Function GetPEFServerUrl() As String
    <OperationContract> Function GetClientExactFileName() As String
    <OperationContract> Function IsEntryIdInCache(entryId As String, subject As String, sentTime As DateTime) As String
    <OperationContract> Sub UpdateEntryIdToCache(entryId As String, subject As String, sentTime As DateTime, operation As String, saveOnSendOperation As String)
End Interface

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public NotInheritable Class LocalServiceStandIn
    Implements ILocalServiceStandIn, IDisposable

    Public ReadOnly Calls As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly _host As ServiceHost
    Private ReadOnly _serviceProcess As Process

    Public Sub New()
        LocalServiceSetup.Ensure()
        _serviceProcess = StartNamesake()
        _host = New ServiceHost(Me)
        LocalServiceChannel.SupportTaskOperations(_host.AddServiceEndpoint(GetType(ILocalServiceStandIn),
            LocalServiceChannel.CreateBinding("http://vendor.example/localservices"), LocalServiceChannel.GetAddress("PipeDMFCache")))
        _host.Open()
    End Sub

    ''' <summary>Off Windows: a process named RallaVik.DMF.LocalService (a copy of sh that ends with the tests).</summary>
    Friend Shared Function StartNamesake() As Process
        If Environment.OSVersion.Platform <> PlatformID.Unix Then Return Nothing
        Dim shell = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName(), "RallaVik.DMF.LocalService")
        Directory.CreateDirectory(Path.GetDirectoryName(shell))
        File.Copy("/bin/sh", shell)
        Process.Start("chmod", "+x """ & shell & """").WaitForExit()
        Return Process.Start(shell, "-c 'while kill -0 " & Process.GetCurrentProcess().Id & " 2>/dev/null; do sleep 1; done'")
    End Function

    Public Function CheckReady() As Boolean Implements ILocalServiceStandIn.CheckReady
        Return True
    End Function

    Public Function IsServiceRunning() As Boolean Implements ILocalServiceStandIn.IsServiceRunning
        Calls.Enqueue(NameOf(IsServiceRunning))
        Return True
    End Function

    Public Function GetCorporateEmailFilingConfig() As String Implements ILocalServiceStandIn.GetCorporateEmailFilingConfig
        Calls.Enqueue(NameOf(GetCorporateEmailFilingConfig))
        Return String.Empty
    End Function

    Public Function GetPEFServerUrl() As String Implements ILocalServiceStandIn.GetPEFServerUrl
        Calls.Enqueue(NameOf(GetPEFServerUrl))
        Return String.Empty
    End Function

    ''' <summary>No exact file name (the PEF naming) is configured.</summary>
    Public Function GetClientExactFileName() As String Implements ILocalServiceStandIn.GetClientExactFileName
        Calls.Enqueue(NameOf(GetClientExactFileName))
        Return String.Empty
    End Function

    ''' <summary>The mail whose save on send did not finish: held in the cache until the add-in removes it.</summary>
    Public PendingEntryId As String

    Public Function IsEntryIdInCache(entryId As String, subject As String, sentTime As DateTime) As String Implements ILocalServiceStandIn.IsEntryIdInCache
        Return If(entryId = PendingEntryId, "Save", Nothing)
    End Function

    Public Sub UpdateEntryIdToCache(entryId As String, subject As String, sentTime As DateTime, operation As String, saveOnSendOperation As String) Implements ILocalServiceStandIn.UpdateEntryIdToCache
        Calls.Enqueue($"{NameOf(UpdateEntryIdToCache)} {entryId} {subject} {operation} {saveOnSendOperation}")
        If entryId = PendingEntryId Then PendingEntryId = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _host.Abort()
        If _serviceProcess IsNot Nothing AndAlso Not _serviceProcess.HasExited Then _serviceProcess.Kill()
    End Sub
End Class

''' <summary>
''' The Outlook add-in (024) started as Outlook starts it: a stand-in Outlook connects RallaVik.DMF.Outlook.AddinModule
''' through the Add-in Express stand-in (AddinInitialize, ribbon, forms manager, Outlook events, AddinStartupComplete).
''' </summary>
Public Class OutlookAddInTests
    Implements IClassFixture(Of LocalServiceStandIn)

    Private ReadOnly _service As LocalServiceStandIn

    Public Sub New(service As LocalServiceStandIn)
        _service = service
    End Sub

    ''' <summary>Connects the add-in to the stand-in Outlook as Outlook does (also for the other add-in test classes).</summary>
    Friend Shared Function Connect(outlook As ApplicationClass) As RallaVik.DMF.Outlook.AddinModule
        Dim addIn As New RallaVik.DMF.Outlook.AddinModule()
        Dim comAddIn As New COMAddInClass("RallaVik.DMF.Outlook.AddinModule", addIn, outlook)
        comAddIn.Connect = True
        Return addIn
    End Function

    <Fact>
    Public Sub Connecting_RunsTheStartToItsEnd()
        Dim outlook As New ApplicationClass()
        Dim addIn = Connect(outlook)

        ' AddinStartupComplete is an Async Sub: its last service call (IsServiceRunning) shows that it got there.
        Dim deadline = DateTime.Now.AddSeconds(60)
        While Not _service.Calls.Contains("IsServiceRunning") AndAlso DateTime.Now < deadline
            Threading.Thread.Sleep(100)
        End While

        Assert.Contains("IsServiceRunning", _service.Calls)
        Assert.Same(outlook, addIn.HostApplication)
        Assert.Equal("RallaVik.DMF.Outlook.SharePointItemView", RallaVik.DMF.Outlook.AddinModule.FileListForm.FormClassName)
        Assert.Contains("customUI", addIn.RibbonXml(ADXAddinModule.ExplorerRibbonId))
    End Sub

    <Fact>
    Public Sub AutomationService_AnswersGetItemProperties_ForAStoredItem()
        Dim outlook As New ApplicationClass()
        Dim mail = CType(outlook.CreateItem(OlItemType.olMailItem), MailItem)
        mail.Subject = "Quarterly report"
        mail.Move(outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox))
        Dim addIn As New RallaVik.DMF.Outlook.AddinModule()
        Dim comAddIn As New COMAddInClass("RallaVik.DMF.Outlook.AddinModule", addIn, outlook)
        comAddIn.Connect = True

        ' Other processes reach the add-in through Outlook's COM add-in object.
        Dim automation = CType(comAddIn.Object, IDmfOutlookAddIn)
        Dim stored = outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox).Items.Item(1)
        Dim properties = automation.GetItemProperties(stored)

        Assert.Equal("Quarterly report", properties.EmailProp_Subject)
        Assert.NotNull(addIn.AutomationService)
    End Sub

    <Fact>
    Public Sub OfflineCheck_AnOnlineExchangeMailboxThatLostItsConnection_CountsAsDisconnected()
        Dim outlook As New ApplicationClass()
        CType(outlook.Session, NameSpaceClass).ExchangeConnectionMode = OlExchangeConnectionMode.olDisconnected

        Assert.True(RallaVik.DMF.Outlook.AddinModule.IsOutlookOfflineOrDisconnected(outlook))
    End Sub

    ''' <summary>Runs the job on a worker, closing the message boxes it shows, until it has shown <paramref name="expected"/>; returns how many it showed.</summary>
    Friend Shared Function RunClosingMessageBoxes(job As System.Action, expected As Integer) As Integer
        Dim shown As New HashSet(Of Windows.Forms.Form)
        Dim worker = Threading.Tasks.Task.Run(job)
        Dim deadline = DateTime.Now.AddSeconds(60)
        While (Not worker.Wait(200) OrElse shown.Count < expected) AndAlso DateTime.Now < deadline
            For Each form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(f) f.IsHandleCreated).ToList()
                If shown.Add(form) Then form.BeginInvoke(New System.Action(AddressOf form.Close))
            Next
        End While
        worker.GetAwaiter().GetResult()
        Return shown.Count
    End Function

    <Fact>
    Public Sub SaveToSharePointButton_WithOneMailSelected_StartsTheSaveOfThatMail()
        Dim outlook As New ApplicationClass()
        Dim mail = CType(outlook.CreateItem(OlItemType.olMailItem), MailItem)
        mail.Subject = "Invoice 4711"
        outlook.ActiveExplorerObject.Select(mail.Move(outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox)))
        Dim addIn = Connect(outlook)
        Dim save = addIn.GetContainer().Components.OfType(Of ADXRibbonButton)().Single(Function(b) b.Id = "OESharePointSave")
        Dim before = _service.Calls.Count

        ' The button's handler hands the selection to 016's MessageHelper.SaveSelectedAsync, which asks the local service
        ' for the predictive filing server and passes the mail to 017's BulkEmailSave_DMFPipeAsync. Its next step,
        ' clsOutlookExplorer.ProcessEmailAsync, asks for the exact file name; without one the user picks the library in the
        ' WPF save dialog, whose window classes Mono cannot load; the pipeline reports a failed save in a message box.
        Dim messages = RunClosingMessageBoxes(Sub() save.Click(outlook.ActiveExplorer().Selection), 1)

        Assert.Contains("GetPEFServerUrl", _service.Calls.Skip(before))
        Assert.Contains("GetClientExactFileName", _service.Calls.Skip(before))
        Assert.Equal(1, messages)
    End Sub

    <Fact>
    Public Sub ItemSend_WithSaveOnSendNoRules_HoldsBackAMailWhoseSaveDidNotFinish_AndLetsTheRuleFileItNextTime()
        Dim rules As New OutgoingWorkflowRules()
        rules.Rules.Add(New OutgoingWorkflowRule("Invoices", "https://sp.example/sites/fin/Invoices", "https://sp.example") With {
            .Scope = "Outgoing", .RuleEnabled = True,
            .Expressions = New List(Of IWorkflowExpression) From {New WorkflowExpression With {.MailProperty = New ExpressionProperty("Subject", "Subject"), .Keywords = "invoice"}}})
        Dim options = DMFUtilities.DMFSettings.Current
        options.SaveOnSendNoRules.Value = True
        options.SaveOnSend.Value = True
        options.SaveOnSendRules.Value = rules.SerializeWorkflowRulesToString(rules)
        Try
            Dim outlook As New ApplicationClass()
            Connect(outlook)
            Dim mail = CType(outlook.CreateItem(OlItemType.olMailItem), MailItemClass)
            mail.Subject = "Invoice 4712 for March"
            mail.To = "bob@example.com"
            _service.PendingEntryId = mail.EntryID

            ' Outlook raises ItemSend through Add-in Express; the local service still holds the mail from an earlier save on
            ' send that did not finish, so the add-in cancels the send, forgets the entry and tells the user.
            Dim messages = RunClosingMessageBoxes(AddressOf mail.Send, 1)

            Assert.False(mail.Sent)
            Assert.Equal(1, messages)
            Assert.Contains($"UpdateEntryIdToCache {mail.EntryID} {mail.Subject} Delete Save", _service.Calls)

            ' Sent again: the user's outgoing rule matches, so the mail goes out and the rule files it.
            RunClosingMessageBoxes(AddressOf mail.Send, 0)

            Assert.True(mail.Sent)
            Assert.Contains(mail, CType(outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail), FolderClass).ItemsObject.List)
            Assert.Contains($"UpdateEntryIdToCache {mail.EntryID} {mail.Subject} Add ProcessOutgoingRule", _service.Calls)
        Finally
            options.SaveOnSendNoRules.Value = False
            options.SaveOnSend.Value = False
            options.SaveOnSendRules.Value = String.Empty
        End Try
    End Sub
End Class
