Imports System.Diagnostics
Imports System.IO
Imports System.ServiceModel
Imports AddinExpress.MSO
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Outlook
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
End Interface

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public NotInheritable Class LocalServiceStandIn
    Implements ILocalServiceStandIn, IDisposable

    Public ReadOnly Calls As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly _host As ServiceHost
    Private ReadOnly _serviceProcess As Process

    Public Sub New()
        LocalServiceSetup.Ensure()
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Dim shell = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName(), "RallaVik.DMF.LocalService")
            Directory.CreateDirectory(Path.GetDirectoryName(shell))
            File.Copy("/bin/sh", shell)
            Process.Start("chmod", "+x """ & shell & """").WaitForExit()
            _serviceProcess = Process.Start(shell, "-c 'while kill -0 " & Process.GetCurrentProcess().Id & " 2>/dev/null; do sleep 1; done'")
        End If
        _host = New ServiceHost(Me)
        LocalServiceChannel.SupportTaskOperations(_host.AddServiceEndpoint(GetType(ILocalServiceStandIn),
            LocalServiceChannel.CreateBinding("http://vendor.example/localservices"), LocalServiceChannel.GetAddress("PipeDMFCache")))
        _host.Open()
    End Sub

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

    Private Shared Function Connect(outlook As ApplicationClass) As RallaVik.DMF.Outlook.AddinModule
        Dim addIn As New RallaVik.DMF.Outlook.AddinModule()
        Dim comAddIn As New COMAddInClass("RallaVik.DMF.Outlook.AddinModule", addIn, outlook)
        comAddIn.Connect = True
        Return addIn
    End Function

    <Fact(Skip:="Under Mono the start stops at the Outlook pane's host (GetDmfTreeView): its WindowsFormsIntegration ElementHost does not exist there")>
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
End Class
