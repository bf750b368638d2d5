Public Class AppContextHelper
    Private Shared s_processName As String
    Private Shared s_outlookModuleVersionNumber As Integer

    ''' <summary>
    ''' Setting this switch to False lets System.Net use the operating system's default TLS versions
    ''' instead of a fixed list.
    ''' </summary>
    Public Shared Sub SetDefaultTlsVersions()
        AppContext.SetSwitch("Switch.System.Net.DontEnableSystemDefaultTlsVersions", False)
    End Sub

	Public Shared ReadOnly Property ProcessName As String
		Get
			If Not String.IsNullOrWhiteSpace(s_processName) Then
				Return s_processName
			End If
			' Avoid initialization of the version number in IsOutlook if
			' all we need from Process.GetCurrentProcess() is the name.
			s_processName = Process.GetCurrentProcess().ProcessName
			Return s_processName
		End Get
	End Property

	Public Shared ReadOnly Property OutlookModuleVersionNumber As Integer
		Get
			' -1 means the host is not Outlook. The version field is filled only by the first-call
			' path in IsOutlook.
			If Not IsOutlook Then Return -1
			Return s_outlookModuleVersionNumber
		End Get
	End Property

	Public Shared ReadOnly Property IsOutlook As Boolean
		Get
			' Strangely, Process.GetCurrentProcess().MainModule.FileVersionInfo.FileMajorPart
			' is a relatively expensive call. Use s_processName as a proxy for whether
			' s_outlookModuleVersionNumber has been initialized already.
			If Not String.IsNullOrWhiteSpace(s_processName) Then
				' This will be the usual case.
				Return ProcessName.StartsWith("Outlook", StringComparison.OrdinalIgnoreCase)
			End If
			' First time in we call Process.GetCurrentProcess() so we can read
			' FileMajorPart from the main module's FileVersionInfo.
			Dim currentProcess As Process = Process.GetCurrentProcess()
			' s_processName doubles as the flag that the expensive version read below has already
			' run.
			s_processName = currentProcess.ProcessName
			' This reads the main module's major version for any host. OutlookModuleVersionNumber
			' hides the value unless the name starts with "Outlook".
			s_outlookModuleVersionNumber = currentProcess.MainModule.FileVersionInfo.FileMajorPart
			Return s_processName.StartsWith("Outlook", StringComparison.OrdinalIgnoreCase)
		End Get
	End Property

	Public Shared ReadOnly Property IsExplorer As Boolean
		Get
			' The name checks below match whole process names, case-insensitively. The Foxit and
			' Adobe checks accept any name containing the text.
			Return ProcessName.Equals("LorneLorExplorer", StringComparison.OrdinalIgnoreCase)
		End Get
	End Property

	Public Shared ReadOnly Property IsWord As Boolean
		Get
			Return ProcessName.Equals("WinWord", StringComparison.OrdinalIgnoreCase)
		End Get
	End Property

	Public Shared ReadOnly Property IsExcel As Boolean
		Get
			Return ProcessName.Equals("Excel", StringComparison.OrdinalIgnoreCase)
		End Get
	End Property

	Public Shared ReadOnly Property IsPowerPoint As Boolean
		Get
			Return ProcessName.Equals("PowerPnt", StringComparison.OrdinalIgnoreCase)
		End Get
	End Property

    Public Shared ReadOnly Property IsFoxit As Boolean
        Get
            'C:\Program Files (x86)\Foxit Software\Foxit PhantomPDF\FoxitPhantomPDF.exe
            Return ProcessName.IndexOf("Foxit", StringComparison.OrdinalIgnoreCase) >= 0
        End Get
    End Property
    Public Shared ReadOnly Property IsAdobe As Boolean
        Get
            'C:\Program Files (x86)\Adobe\Acrobat\Acrobat.exe
            Return ProcessName.IndexOf("Adobe", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                ProcessName.IndexOf("PluginBroker", StringComparison.OrdinalIgnoreCase) >= 0
        End Get
    End Property
    Public Shared ReadOnly Property IsOffice As Boolean
        Get
            ' IsOutlook is checked first, so on a first call this can trigger the module version
            ' read.
            Return IsOutlook OrElse IsWord OrElse IsExcel OrElse IsPowerPoint
        End Get
    End Property
End Class
