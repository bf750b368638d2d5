' Collects trace messages from any thread into a bounded, ordered dataflow queue and writes them
' to a log4net logger from a single background consumer started by the shared constructor. Each
' queued item carries the stack captured at the call site. For each item, the consumer works out
' the calling class, method, process, assembly and Windows version from that stack and stores them
' as log4net thread-context properties, then logs the message at its level. Error items are also
' sent to the telemetry client with the same properties. The shared constructor applies the
' configured level and removes trace files older than three days.
Imports System.IO
Imports log4net
Imports log4net.Core
Imports log4net.Repository.Hierarchy
Imports System.Collections.Concurrent
Imports System.Threading.Tasks.Dataflow
Imports DMFUtilities.WindowsUtils
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes

Partial Public Class Trace

	Private Shared ReadOnly s_log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
	''' <summary>
	''' When 20 items are waiting, SendAsync returns a pending task instead of blocking. The Write
	''' methods never await that task, so callers do not wait on logging.
	''' </summary>
	Private Shared ReadOnly s_logQueue As BufferBlock(Of LogQueueItem) = New BufferBlock(Of LogQueueItem)(New DataflowBlockOptions With {.BoundedCapacity = 20, .EnsureOrdered = True})
	Private Const CallingMethodKey As String = "CallingMethod"
	Private Const AssemblyVersionKey As String = "AssemblyVersion"
	Private Const CallingProcessKey As String = "CallingProcess"
	Private Const CallingClassKey As String = "CallingClass"
	Private Const WindowsVersionKey As String = "WindowsVersion"
	Private Const StackTraceKey As String = "StackTrace"

	Public Shared ReadOnly Property Provider As New TraceProvider

	Private Shared Property OutlookVersion As String = String.Empty
	Private Shared Property ExcelVersion As String = String.Empty
	Private Shared Property PowerPointVersion As String = String.Empty
	Private Shared Property WordVersion As String = String.Empty
	Private Shared Property AdobeVersion As String = String.Empty
	Private Shared Property ExplorerVersion As String = String.Empty
	Private Shared Property LocalServiceVersion As String = String.Empty

	Public Shared Property WindowsVersion As String = String.Empty
	Public Shared Property AssemblyVersion As String = String.Empty

	''' <summary>
	''' Stays at Exception until the shared constructor or a caller assigns Level.
	''' </summary>
	Private Shared _level As TraceLevel = TraceLevel.Exception


	''' <summary>
	''' This variable is used to determine the trace level the user wants. 1 = error, 2=warn, 3=info
	''' </summary>
	Public Shared Property Level As TraceLevel
		Get
			Return _level
		End Get
		Set(ByVal value As TraceLevel)
			' Every assignment also hands the same Provider to the two external logging hooks,
			' even when the level does not change.
			_level = value
			RallaVik.SharePoint.WebServices.Core.CallerSettings.logger = Provider
			RallaVik.SharePoint.Types.Logger.Provider = Provider

			' A level outside these three cases leaves the log4net logger's level as it was.
			Select Case _level
				Case TraceLevel.Information
					CType(s_log.Logger, Logger).Level = log4net.Core.Level.Info

				Case TraceLevel.Warning
					CType(s_log.Logger, Logger).Level = log4net.Core.Level.Warn

				Case TraceLevel.Exception
					CType(s_log.Logger, Logger).Level = log4net.Core.Level.Error

			End Select
		End Set
	End Property

	Shared Sub New()
		Try
			' A failure here skips the remaining steps, including cleanup.
			Level = DMFSettings.Current.LoggingLevel.Value
			Select Case _level
				Case TraceLevel.Information
					CType(s_log.Logger, Logger).Level = log4net.Core.Level.Info

				Case TraceLevel.Warning
					CType(s_log.Logger, Logger).Level = log4net.Core.Level.Warn

				Case TraceLevel.Exception
					CType(s_log.Logger, Logger).Level = log4net.Core.Level.Error

			End Select
			DeleteTraceFiles(False)
		Catch ex As Exception

		End Try
		' This sits outside the Try, so the consumer starts even when reading settings or deleting
		' files fails.
		Call Task.Run(Async Function()
						  Await MonitorLogQueueAsync()
					  End Function)
	End Sub

	''' <summary>
	''' Only ExceptionLogQueueItem entries reach telemetry, so string-only errors are logged but not
	''' sent. The context properties read here were set on this same thread by
	''' EnsureStackFramesAndProperties earlier in the same loop iteration.
	''' </summary>
	Private Shared Sub LogExceptionToInsights(logItem As LogQueueItem)
		Dim exceptionLogItem As ExceptionLogQueueItem = TryCast(logItem, ExceptionLogQueueItem)
		If exceptionLogItem Is Nothing Then

		Else
			Dim properties As IDictionary(Of String, String) = New Dictionary(Of String, String)()
			properties.Add(AssemblyVersionKey, ThreadContext.Properties(AssemblyVersionKey).ToString())
			properties.Add(CallingMethodKey, ThreadContext.Properties(CallingMethodKey).ToString())
			properties.Add(CallingProcessKey, ThreadContext.Properties(CallingProcessKey).ToString())
			properties.Add(CallingClassKey, ThreadContext.Properties(CallingClassKey).ToString())
			properties.Add(StackTraceKey, exceptionLogItem.Exception.StackTrace)

			TelemetryServiceClient.TrackException(exceptionLogItem.Exception, properties)
		End If
	End Sub

	''' <summary>
	''' Returns the string value from the registry located in the path with the key.
	''' </summary>
	Private Shared Function GetStringFromRegistry(ByVal path As String, ByVal key As String) As String
		' Returns "" when the subkey is missing, when the value is missing (ToString on Nothing
		' throws and is caught) or when access is denied.
		GetStringFromRegistry = ""
		Try
			Using localRegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(path)
				If localRegKey Is Nothing Then
					GetStringFromRegistry = ""
					Exit Function
				End If

				GetStringFromRegistry = localRegKey.GetValue(key).ToString()
			End Using
		Catch
			GetStringFromRegistry = ""
		End Try
	End Function

	''' <summary>Writes the error to the log file</summary>
	''' <param name="ex"></param>
	Public Shared Sub WriteError(ByVal ex As Exception)
		Try
			If ex IsNot Nothing Then
				' Errors are queued whatever Level is set to. A Nothing exception still produces
				' an entry, with an empty message.
				s_logQueue.SendAsync((New ExceptionLogQueueItem(ex, GetStackFrames, TraceLevel.Exception)))
			Else
				s_logQueue.SendAsync(New LogQueueItem(String.Empty, GetStackFrames, TraceLevel.Exception))
			End If
		Catch e As Exception

		End Try
	End Sub

	''' <summary>Writes the error to the log file</summary>
	''' <param name="message"></param>
	Public Shared Sub WriteError(ByVal message As String)
		' Unlike warnings and information, this overload checks neither Level nor the logger
		' state.
		s_logQueue.SendAsync(New LogQueueItem(message, GetStackFrames, TraceLevel.Exception))
	End Sub

	Public Shared Sub WriteWarning(ByVal message As String)
		' Two gates apply: the Level property and log4net's own enabled flag. For example, with
		' Level = Warning (2 in the Level summary), WriteInformation (3) fails the first test and
		' returns, while this method passes it.
		If Not Level >= TraceLevel.Warning Then
			Exit Sub
		End If
		If Not s_log.IsWarnEnabled Then
			Exit Sub
		End If
		s_logQueue.SendAsync(New LogQueueItem(message, GetStackFrames, TraceLevel.Warning))
	End Sub

	Public Shared Sub WriteInformation(ByVal message As String)
		If Not Level >= TraceLevel.Information Then
			Exit Sub
		End If
		If Not s_log.IsInfoEnabled Then
			Exit Sub
		End If
		s_logQueue.SendAsync(New LogQueueItem(message, GetStackFrames, TraceLevel.Information))
	End Sub

	''' <summary>Information-level entries under the names other parts call.</summary>
	Public Shared Sub WriteVerbose(ByVal message As String)
		WriteInformation(message)
	End Sub

	Public Shared Sub WriteEvent(ByVal message As String)
		WriteInformation(message)
	End Sub

	Public Shared Function GetProcessVersionWithBitness(processName As String) As String
		Const bitnessFormat As String = "{0} {1}"
		Dim version As String = GetProcessVersion(processName)
		' Reports the bitness of the current process, not of the OS. An unrecognised process
		' yields an empty version, which gives " 64 bit" with a leading space.
		Dim bitness = If(Environment.Is64BitProcess, "64 bit", "32 bit")

		Return String.Format(bitnessFormat, version, bitness)
	End Function

	''' <summary>
	''' Runs on the consumer thread just before each log call, so the thread-context properties
	''' describe the item about to be written.
	''' </summary>
	Private Shared Sub EnsureStackFramesAndProperties(stackFrames As StackFrame())
		EnsureAssemblyVersion()
		EnsureWindowsVersionProperty()
		EnsureCallingMethodProperty(stackFrames)
	End Sub

	Private Shared Function NormalizeMessage(ByRef message As String) As String
		' Real tab characters become spaces, and the two-character text backslash-t is removed,
		' because VB strings have no escapes. A Nothing message returns Nothing.
		Return message?.Replace(vbTab, " ").Replace("\t", "")
	End Function

	Private Shared Sub EnsureCallingMethodProperty(stackFrames As StackFrame())
		' Any failure is swallowed, which leaves the class and method properties from the previous
		' item on this thread.
		Try
			Dim callingClass As String
			Dim callingMethod As String
			Dim stackTraceMethods = GetStackTraceMethods(stackFrames)

			callingClass = stackTraceMethods.Item1
			callingMethod = stackTraceMethods.Item2

			EnsureProcessProperty()
			EnsureCallingClassProperty(callingClass)
			EnsureCallingMethodProperty(callingMethod)

		Catch ex As Exception

		End Try
	End Sub

	Private Shared Sub EnsureCallingMethodProperty(methodName As String)
		log4net.ThreadContext.Properties(CallingMethodKey) = methodName
	End Sub

	Private Shared Sub EnsureProcessProperty()
		Try
			Dim processName = System.Diagnostics.Process.GetCurrentProcess().ProcessName
			Dim processVersion = GetProcessVersionWithBitness(processName)

			' The version text already includes bitness. For example, a process "MyHost" missing
			' from the GetProcessVersion list gives "MyHost  64 bit" with two spaces.
			log4net.ThreadContext.Properties(CallingProcessKey) = String.Format("{0} {1}", processName, processVersion)
		Catch
			log4net.ThreadContext.Properties(CallingProcessKey) = String.Empty
		End Try
	End Sub

	Private Shared Sub EnsureCallingClassProperty(className As String)
		log4net.ThreadContext.Properties(CallingClassKey) = className
	End Sub

	Private Shared Sub EnsureAssemblyVersion()
		Try
			' The value is cached after the first call. "Unknown" is not whitespace, so a failure
			' is cached as well.
			If Not String.IsNullOrWhiteSpace(AssemblyVersion) Then
				Exit Sub
			End If

			AssemblyVersion = $"DMF {System.Reflection.Assembly.GetExecutingAssembly.GetName.Version}"
		Catch ex As Exception
			AssemblyVersion = "Unknown"
		Finally
			log4net.ThreadContext.Properties(AssemblyVersionKey) = AssemblyVersion
		End Try
	End Sub

	Private Shared Sub EnsureWindowsVersionProperty()
		Const keyPath As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion"
		Const windowsProductNameKey As String = "ProductName"
		Const windowsCurrentVersionKey As String = "CurrentVersion"
		Const windowsBuildKey As String = "CurrentBuild"
		Const windowsUbrKey As String = "UBR" ' https://en.wikipedia.org/wiki/Windows_10_version_history#Version_2004_(May_2020_Update)
		Const versionTemplate As String = " {0}"
		Const buildTemplate As String = " Build {0}.{1}"

		' A cached value is reused unless it is "Unknown", in which case the registry is read
		' again on every item.
		If Not String.IsNullOrWhiteSpace(WindowsVersion) Then
			If Not WindowsVersion.Equals("Unknown") Then
				log4net.ThreadContext.Properties(WindowsVersionKey) = WindowsVersion
				Exit Sub
			End If
		End If

		Try
			Dim windowsName As String = GetStringFromRegistry(keyPath, windowsProductNameKey)
			Dim windowsCurrentVersion As String = GetStringFromRegistry(keyPath, windowsCurrentVersionKey)
			Dim windowsBuild As String = GetStringFromRegistry(keyPath, windowsBuildKey)
			Dim windowsUbr As String

			Try
				' GetStringFromRegistry handles its own errors, so a missing UBR value arrives
				' here as "" and not "0".
				windowsUbr = GetStringFromRegistry(keyPath, windowsUbrKey)
			Catch ex As Exception
				windowsUbr = "0"
			End Try

			WindowsVersion = "Unknown"

			' With no ProductName the result stays "Unknown". For example, "Windows 10 Pro",
			' "6.3", "19045" and "1234" give "Windows 10 Pro 6.3 Build 19045.1234 64 bit " with a
			' trailing space.
			If windowsName <> "" Then
				WindowsVersion = windowsName
				WindowsVersion &= If(windowsCurrentVersion <> "", String.Format(versionTemplate, windowsCurrentVersion), "")
				WindowsVersion &= String.Format(buildTemplate, windowsBuild, windowsUbr)
				WindowsVersion &= If(Environment.Is64BitOperatingSystem, " 64 bit ", " 32 bit ")
			End If
		Catch ex As Exception
			WindowsVersion = "Unknown"
		End Try
		log4net.ThreadContext.Properties(WindowsVersionKey) = WindowsVersion
	End Sub

	''' <summary>
	''' Returns the application name and the calling method name from the stack trace.
	''' </summary>
	Private Shared Function GetStackTraceMethods(stackFrames As StackFrame()) As Tuple(Of String, String)
		' List of methods we want to skip so we can get the methods off the stack that actually called the trace object.
		Dim ignoredMethods As New List(Of String) From {
			"WriteInformation",
			"WriteError",
			"WriteWarning",
			"SetLoggerCallingMethod",
			"Trace",
			"Main"
		}
		' ignoredMethods is compared against type names as well as method names, so entries such
		' as "Trace" exclude whole classes.
		Dim ignoredClasses As New List(Of String) From {
			"RallaVik.SharePoint.Types.Logger"
		}

		' Frames run from innermost outward. The first frame whose type and method are not ignored
		' and whose full type name starts with the prefix in the condition is taken as the caller.
		' If none qualifies, the result is a pair of empty strings.
		For Each frame In stackFrames
			Dim method = frame.GetMethod
			' DeclaringType can be Nothing for global or dynamic methods, and those frames are
			' skipped.
			Dim declaringType = method.DeclaringType

			If Not IsNothing(declaringType) Then
				' skip operations on classes we called from some internal methods
				If Not ignoredMethods.Contains(declaringType.Name) AndAlso
					Not ignoredMethods.Contains(method.Name) AndAlso
					Not ignoredClasses.Contains(declaringType.FullName) AndAlso
					declaringType.FullName.StartsWith("RallaVik") Then
					Return New Tuple(Of String, String)(declaringType.FullName, method.Name)
				End If
			End If

		Next

		Return New Tuple(Of String, String)(String.Empty, String.Empty)
	End Function

	''' <summary>
	''' Called on the writer's thread at the Write call, so the caller is still on the stack. This
	''' method's own frame belongs to Trace and is filtered out later.
	''' </summary>
	Private Shared Function GetStackFrames() As StackFrame()
		Dim currentStack As New StackTrace

		Return currentStack.GetFrames
	End Function

	Private Shared Function GetProcessVersion(processName As String) As String
		' The name is compared in upper case. Each known host caches its version in its own
		' property, so the lookup runs once per host.
		Select Case processName.ToUpperInvariant
			Case "OUTLOOK"
				If Not String.IsNullOrWhiteSpace(OutlookVersion) Then
					Return OutlookVersion
				End If

				' For the host applications, the version comes from the main module's file
				' version. The last two cases use this assembly's version instead.
				OutlookVersion = Process.GetCurrentProcess().MainModule.FileVersionInfo.FileVersion.ToString()
				Return OutlookVersion
			Case "EXCEL"
				If Not String.IsNullOrWhiteSpace(ExcelVersion) Then
					Return ExcelVersion
				End If

				ExcelVersion = Process.GetCurrentProcess().MainModule.FileVersionInfo.FileVersion.ToString()
				Return ExcelVersion
			Case "POWERPNT"
				If Not String.IsNullOrWhiteSpace(PowerPointVersion) Then
					Return PowerPointVersion
				End If

				PowerPointVersion = Process.GetCurrentProcess().MainModule.FileVersionInfo.FileVersion.ToString()
				Return PowerPointVersion
			Case "WINWORD"
				If Not String.IsNullOrWhiteSpace(WordVersion) Then
					Return WordVersion
				End If

				WordVersion = Process.GetCurrentProcess().MainModule.FileVersionInfo.FileVersion.ToString()
				Return WordVersion
			Case "ACRORD32"
				If Not String.IsNullOrWhiteSpace(AdobeVersion) Then
					Return AdobeVersion
				End If

				AdobeVersion = Process.GetCurrentProcess().MainModule.FileVersionInfo.FileVersion.ToString()
				Return AdobeVersion
			Case "LORNELOREXPLORER"
				If Not String.IsNullOrWhiteSpace(ExplorerVersion) Then
					Return ExplorerVersion
				End If

				ExplorerVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
				Return ExplorerVersion
			Case "RALLAVIK.DMF.LOCALSERVICE"
				If Not String.IsNullOrWhiteSpace(LocalServiceVersion) Then
					Return LocalServiceVersion
				End If

				LocalServiceVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
				Return LocalServiceVersion
		End Select

		' Unrecognised process names get an empty version, which is not cached.
		Return String.Empty
	End Function

	Public Shared Sub DeleteAllTraceFiles()
		DeleteTraceFiles(True)
	End Sub
	''' <summary>Deletes the trace files older than three days, or all trace files when deleteNewFiles is set</summary>
	Private Shared Sub DeleteTraceFiles(deleteNewFiles As Boolean)
		Try
			Dim threeDaysAgo = DateTime.Now.AddDays(-3)
			' A missing trace folder makes GetFiles throw, which is caught below. For example, a
			' matching file last written four days ago is deleted, and one written two days ago is
			' kept unless deleteNewFiles is True.
			Dim fileList = From f As FileInfo In New DirectoryInfo(TraceLocation).GetFiles()
						   Where IsTraceFile(f.Name) AndAlso (deleteNewFiles OrElse f.LastWriteTime < threeDaysAgo)

			For Each file As IO.FileInfo In fileList
				TryDeleteFile(file)
			Next
		Catch ex As Exception
			System.Diagnostics.Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	Private Shared Function IsTraceFile(name As String) As Boolean

		' The prefix match ignores case, so "errortrace.log" counts as a trace file.
		Return name.StartsWith("ERRORTRACE", StringComparison.OrdinalIgnoreCase) _
			OrElse name.StartsWith("WEBSERVICETRACE", StringComparison.OrdinalIgnoreCase) _
			OrElse name.StartsWith("JobTrace", StringComparison.OrdinalIgnoreCase)
	End Function

	Private Shared Sub TryDeleteFile(file As FileInfo)
		' A file that cannot be deleted, for example one held open by the logger, is reported and
		' skipped without stopping the loop.
		Try
			file.Delete()
		Catch ex As Exception
			System.Diagnostics.Trace.WriteLine(ex.ToString)
		End Try
	End Sub

	Private Shared Async Function MonitorLogQueueAsync() As Task
		' OutputAvailableAsync returns False only after the block is completed and drained. Until
		' then the loop keeps waiting for items.
		Do While Await s_logQueue.OutputAvailableAsync
			' A failure on one item drops that item and moves on to the next.
			Try
				Dim nextLogItem = Await s_logQueue.ReceiveAsync

				EnsureStackFramesAndProperties(nextLogItem.CallStack)

				Select Case nextLogItem.Level
					Case TraceLevel.Information
						s_log.Info(NormalizeMessage(nextLogItem.Message))

					Case TraceLevel.Warning
						s_log.Warn(NormalizeMessage(nextLogItem.Message))

					Case TraceLevel.Exception
						s_log.Error(NormalizeMessage(nextLogItem.Message))
						LogExceptionToInsights(nextLogItem)
				End Select
			Catch
			End Try
		Loop
	End Function

End Class
