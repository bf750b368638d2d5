' Builds the log4net configuration from an XML resource embedded in the assembly. LoadConfig reads
' the resource and replaces the {app} and {pid} tokens in each appender datePattern value with the
' current process name and id. GetConfig also rewrites the logger levels from the DMF logging
' setting, while GetConfigWithoutLogLevelUpdate skips that step.
Imports RallaVik.DMF

Public Class Log4NetConfig
    Public Shared Function GetConfig() As Xml.XmlElement
        Dim doc = LoadConfig()
        UpdateLogLevel(doc)
        Return doc.DocumentElement
    End Function

    Public Shared Function GetConfigWithoutLogLevelUpdate() As Xml.XmlElement
        Dim doc = LoadConfig()
        Return doc.DocumentElement
    End Function

    Private Shared Function LoadConfig() As Xml.XmlDocument
        Using configStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("LorneLor.log4netConfig.xml")
            Dim doc As New Xml.XmlDocument
            doc.Load(configStream)
            SetPerProcessFileNames(doc)
            Return doc
        End Using
    End Function

    Private Shared Sub SetPerProcessFileNames(doc As Xml.XmlDocument)
        Dim curProcess = Diagnostics.Process.GetCurrentProcess
        For Each Attrib As Xml.XmlAttribute In doc.SelectNodes("/log4net/appender/datePattern/@value")
            ' For example, the value "log-{app}-{pid}" in a process named "viewer" with id 4120
            ' becomes "log-viewer-4120".
            Attrib.Value = Attrib.Value.Replace("{app}", curProcess.ProcessName).Replace("{pid}", curProcess.Id.ToString)
        Next
    End Sub

    ''' <summary>
    ''' The root level is updated along with every logger level. Emergency maps to ERROR, Problem to
    ''' WARN and Diagnostic to INFO; any other TraceLevel leaves the levels in the file unchanged.
    ''' </summary>
    Public Shared Sub UpdateLogLevel(doc As Xml.XmlDocument)
        Dim rootLogLevelAttrib = DirectCast(doc.SelectSingleNode("/log4net/root/level/@value"), Xml.XmlAttribute)

        Dim attributesToUpdate = (From Attrib As Xml.XmlAttribute In doc.SelectNodes("/log4net/logger/level/@value")).ToList

        If rootLogLevelAttrib IsNot Nothing Then
            attributesToUpdate.Insert(0, rootLogLevelAttrib)
        End If

        Dim logLevel As ServiceTypes.TraceLevel = DMFUtilities.DMFSettings.Current.LoggingLevel.Value
        For Each attr In attributesToUpdate
            Select Case logLevel
                Case ServiceTypes.TraceLevel.Emergency
                    attr.Value = "ERROR"
                Case ServiceTypes.TraceLevel.Problem
                    attr.Value = "WARN"
                Case ServiceTypes.TraceLevel.Diagnostic
                    attr.Value = "INFO"
            End Select
        Next
    End Sub

End Class
