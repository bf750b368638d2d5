Imports LorneLor
Imports RallaVik.DMF.ServiceTypes

Public Class Log4NetConfigTests

    Public Sub New()
        LocalServiceSetup.Ensure()
    End Sub

    <Fact>
    Public Sub GetConfig_NamesTheFileAfterTheProcess_AndTakesTheLevelFromTheSettings()
        Dim logging = DMFUtilities.DMFSettings.Current.LoggingLevel
        Dim saved = logging.Value
        Try
            logging.Value = TraceLevel.Warning
            Dim config = Log4NetConfig.GetConfig()
            Assert.Equal("log4net", config.Name)
            Assert.Equal("WARN", config.SelectSingleNode("root/level/@value").Value)
            Dim process = Diagnostics.Process.GetCurrentProcess()
            Dim pattern = config.SelectSingleNode("appender/datePattern/@value").Value
            Assert.Contains(process.ProcessName & "_" & process.Id, pattern)
            Assert.DoesNotContain("{", pattern)

            logging.Value = TraceLevel.Information
            Assert.Equal("INFO", Log4NetConfig.GetConfig().SelectSingleNode("root/level/@value").Value)
            ' the level written in the embedded file
            Assert.Equal("ERROR", Log4NetConfig.GetConfigWithoutLogLevelUpdate().SelectSingleNode("root/level/@value").Value)
        Finally
            logging.Value = saved
        End Try
    End Sub
End Class
