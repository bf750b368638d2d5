Imports System.Threading
Imports log4net.Appender

Public Class TraceAndResourceTests

    Public Sub New()
        LocalServiceSetup.Ensure()
    End Sub

    <Fact>
    Public Sub Trace_WritesErrorsFromEverySourceAndDropsInformationBelowTheLevel()
        Dim appender As New MemoryAppender()
        log4net.Config.BasicConfigurator.Configure(appender)

        ' The level comes from the user options: Exception (errors only) unless changed. Setting it
        ' wires the other loggers, as the static constructor does when the options can be read.
        DMFUtilities.Trace.Level = RallaVik.DMF.ServiceTypes.TraceLevel.Exception
        DMFUtilities.Trace.WriteInformation("info-below-level")
        DMFUtilities.Trace.WriteError("error-from-trace")
        RallaVik.SharePoint.Types.Logger.WriteError("error-from-types")
        RallaVik.SharePoint.WebServices.Core.CallerSettings.logger.LogError("error-from-web-services")

        Dim messages As String() = {}
        For i = 1 To 100
            messages = appender.GetEvents().Select(Function(e) e.RenderedMessage).ToArray()
            If messages.Contains("error-from-web-services") Then Exit For
            ' Trace's static constructor starts the queue's consumer only if the user options could be read at
            ' its first use, which another test class may have made before the options were there.
            If i = 50 AndAlso messages.Length = 0 Then
                GetType(DMFUtilities.Trace).GetMethod("MonitorLogQueueAsync", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing)
            End If
            Thread.Sleep(100)
        Next
        Assert.Contains("error-from-trace", messages)
        Assert.Contains("error-from-types", messages)
        Assert.Contains("error-from-web-services", messages)
        Assert.DoesNotContain("info-below-level", messages)
    End Sub

    <Fact>
    Public Sub FileTypeImages_LoadFromTheResources()
        Dim images = DMFUtilities.ImageListHelper.GetDMFImages()
        Assert.True(images.Images.ContainsKey("ICDOCX"))
        Assert.True(images.Images.ContainsKey("wss_logo"))
        Assert.Equal(16, images.Images("FOLDER").Width)
    End Sub
End Class
