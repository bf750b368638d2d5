''' <summary>
''' Holds one session's settings: brand, product and host application names and versions, licence
''' codes, a save location, parallel server name, user and password arrays, and an ActionXML
''' document describing the current save or open action. The constructor fills the fields through
''' the setters in sequence and then hands the finished object to CommonFunctions.saveSettings. The
''' Initialise methods swap ActionXML for a fixed skeleton per action. Credential lookups match a
''' server's authority against the name array. EnsureAServerExists obtains a new server when the
''' collection is empty.
''' </summary>
<System.Runtime.InteropServices.ProgIdAttribute("RallaVikSettings_NET.RallaVikSettings")>
Public Class RallaVikSettings
    Public bUserWarnedOutlookOffline As Boolean
    ''' <summary>
    ''' Name, user and password arrays are parallel, so the same index describes one server; each
    ''' has 101 slots (0 to 100), and the lookups start at slot 1, so they never read slot 0.
    ''' </summary>
    Dim sWebserviceServerNameArray(100) As String
    Dim sWebserviceServerUserArray(100) As String '2004-11-08
    Dim sWebserviceServerPassArray(100) As String '2004-11-08
    ''' <summary>
    ''' Upper bound for the credential lookups; when it is 0 or less they return an empty string
    ''' without looking.
    ''' </summary>
    Dim iWebserviceServerIndex As Integer
    Dim sBrandName As String
    Dim sRallaVikVersion As String
    Dim sRallaVikRevision As String
    Dim sPersonalXML As String
    Dim sApplicationName As String
    Dim sApplicationVersion As String
    Dim bLogWebserviceResponses As Boolean '2005-06-17
    Public ActionXML As Xml.XmlDocument
    Public sDefaultSaveLocation As String
    Public Const ActionCancelled As String = "<cancel />"
    ''' <summary>
    ''' The host window that the open dialog (DMFPipe.SingleOpenGetLocation) is centred on.
    ''' </summary>
    Public Property ParentWindowHandle As IntPtr

    ''' <summary>
    ''' Kept as one string exactly as passed in; nothing in this class parses it.
    ''' </summary>
    Private sValidLicenceCodesForFunctionality As String

	Public ReadOnly Property ProductLicenceCode As String
		Get
			' Only the last folder name of the application's base directory is used; for example a
			' base directory ending in Output gives DMF, and an unlisted folder name is returned
			' unchanged.
			Dim baseDirectory As New System.IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)


			Select Case baseDirectory.Name
				Case "Adobe Plug-in"
					Return "PDFSave"
				Case "Output"
					Return "DMF"
				Case Else
					Return baseDirectory.Name
			End Select

		End Get
	End Property

    Public Sub New(ByVal sBrand As String, ByVal sAppHost As String, ByVal sHostAppVersion As String, ByVal sValidLicenceCodesForFunctionality As String)
        ' With Resume Next a failing step is skipped and the rest still run; the trace lines print
        ' Err.Number and Err.Description, so any error raised so far shows up in the log.
        On Error Resume Next
        DMFUtilities.DMFLanguageCentre.SetLanguageForCurrentThread()
        Dim sTempLocation As String = DMFUtilities.WindowsUtils.TempLocation
        CreateRallaVikMessageFolderIfNotThere(sTempLocation, sBrand)
        Dim sLocalAppSettingsFolder As String = IO.Path.Combine(sTempLocation)
        CreateRallaVikMessageFolderIfNotThere(sLocalAppSettingsFolder, sBrand)

        DMFUtilities.Trace.WriteInformation("RallaVikSettings.New" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & "START OF FUNCTION")

        Dim sVersion As String = My.Application.Info.Version.ToString
        ' Only the build part of the assembly version is kept as the revision, converted from
        ' Integer to String.
        Dim sRevision As String = My.Application.Info.Version.Build
        SetRevision(sRevision)

        SetBrandName(sBrand)

        ' The variable is reused here to hold the personal.xml path inside the temp location.
        sLocalAppSettingsFolder = sTempLocation & "\personal.xml"
        SetPersonalXML(sLocalAppSettingsFolder)

        SetVersion(sVersion)

        SetApplicationName(sAppHost)
        SetApplicationVersion(sHostAppVersion)

        SetWebserviceLogging(True) '2005-06-17 Initially true, so we can get OCX version to log as well


        SetValidLicenceCodesForFunctionality(sValidLicenceCodesForFunctionality)

		' Called last, after every setter, so the fully populated object is handed over.
		CommonFunctions.saveSettings(Me)

        DMFUtilities.Trace.WriteInformation("RallaVikSettings.New" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & "END OF FUNCTION")
    End Sub
    Private Sub CreateRallaVikMessageFolderIfNotThere(ByRef sUserRallaVikFolder As String, ByRef sBrand As String)
        On Error Resume Next
        ' Dir with vbDirectory returns an empty string when nothing is found, so MkDir runs only
        ' then; any error, such as a missing parent folder, is ignored.
        If Dir(sUserRallaVikFolder, vbDirectory) = "" Then
            MkDir(sUserRallaVikFolder)
        End If
    End Sub

    ''' <summary>
    ''' DMFFileList is not setup up to show a list where there are no servers available.  This is often the case on a first-time run, no storage
    ''' server is set up whatever.  DMF should always wait for an active server to be set up.  This function calls for a new
    ''' server to be set up, IF there are no servers, and if no server is set up - or no server settings are in existance - then use returns
    ''' false.
    ''' </summary>
    ''' <remarks></remarks>
	Public Function EnsureAServerExists(ByVal treeView As DMFSharePointTreeView) As Boolean
		Try
			Dim serverdeleted As Boolean = False
			' Any existing server ends the check at once, with no new server requested.
			If DMFUtilities.ServerCollection.Current.Count > 0 Then
				Return True
			End If

			Dim newserver As RallaVik.DMF.ServiceTypes.Server = RallaVik.DMF.ServiceTypes.Server.GetNewServer()

			Dim frmParent As Form
			frmParent = treeView.FindForm


			' A new server whose delete flag is set is not added, and False is returned.
			If newserver.delete Then
				Return False
			End If

			' The collection is saved before the tree refreshes, so the new server is stored
			' before it is shown.
			DMFUtilities.ServerCollection.Current.Add(newserver)
			DMFUtilities.ServerCollection.Current.Save()

			treeView.RefreshRootNode()

			Return True
		Catch ex As Exception
			' Any failure is logged, shown as a generic error and reported as False.
			DMFUtilities.Trace.WriteError(ex)
			DMFUtilities.DMFMessageBox.ShowError()
			Return False
		End Try
	End Function


    Public Property WebserviceServerUserArray() As String()
        Get
            ' These getters return the arrays themselves, so a caller changing an element changes
            ' these settings; a setter replaces the whole array.
            Return sWebserviceServerUserArray
        End Get
        Set(ByVal value As String())
            sWebserviceServerUserArray = value
        End Set
    End Property

    Public Property WebserviceServerPassArray() As String()
        Get
            Return sWebserviceServerPassArray
        End Get
        Set(ByVal value As String())
            sWebserviceServerPassArray = value
        End Set
    End Property


    Public Property WebserviceServerNameArray() As String()
        Get
            Return sWebserviceServerNameArray
        End Get
        Set(ByVal value As String())
            sWebserviceServerNameArray = value
        End Set
    End Property

    Public Sub SetValidLicenceCodesForFunctionality(ByVal sCodes As String)
        sValidLicenceCodesForFunctionality = sCodes
    End Sub

    Public Function GetValidLicenceCodesForFunctionality() As String
        Return sValidLicenceCodesForFunctionality
    End Function

    Friend Sub SetApplicationVersion(ByRef sNew As String)
        sApplicationVersion = sNew
    End Sub

    Public Function GetApplicationName() As String
        Return sApplicationName
    End Function


    Public Sub InitialiseStandardSaveOptions()
        On Error Resume Next
        ' Each Initialise method replaces ActionXML with a fresh, empty skeleton for one action:
        ' save here, multiopen and multisave below.
        ActionXML = New Xml.XmlDocument
        ActionXML.LoadXml("<save><options><lockfilename /><types /><checkvisible /><checkoption /><forcemode /></options><fileinfo><defaultfilename /><currenttype /><currenttitle /><currentprops /></fileinfo></save>")

        'Don't do any events when in the Office app
        If System.Diagnostics.Process.GetCurrentProcess.ProcessName.ToUpperInvariant <> "WINWORD" AndAlso _
            System.Diagnostics.Process.GetCurrentProcess.ProcessName.ToUpperInvariant <> "EXCEL" OrElse _
            System.Diagnostics.Process.GetCurrentProcess.ProcessName.ToUpperInvariant = "POWERPNT" Then
            ' AndAlso binds tighter than OrElse, so this runs when the process is neither of the
            ' first two names, or is the third; DoEvents then lets pending window messages be
            ' handled.
            Application.DoEvents()
        End If

    End Sub

    Public Sub InitialiseStandardMultiOpenOptions()
        On Error Resume Next
        ActionXML = New Xml.XmlDocument
        ActionXML.LoadXml("<multiopen><options><typedescription /><type /><checkvisible /><checkoption /><forcemode /></options><files /></multiopen>")

    End Sub

    Public Sub InitialiseStandardMultiSaveOptions()
        On Error Resume Next
        ActionXML = New Xml.XmlDocument
        ActionXML.LoadXml("<multisave><options><type /><checkvisible /><checkoption /><forcemode /></options><files /></multisave>")

    End Sub

    Friend Sub SetApplicationName(ByRef sNew As String)
        sApplicationName = sNew
    End Sub

    Friend Sub SetPersonalXML(ByRef sNew As String)
        sPersonalXML = sNew
    End Sub

    Public Function GetVersion() As String
        Return sRallaVikVersion
    End Function

    Friend Sub SetVersion(ByVal sNew As String)
        sRallaVikVersion = sNew
    End Sub

    Friend Sub SetRevision(ByVal sNew As String)
        sRallaVikRevision = sNew
    End Sub

    ''' <summary>
    ''' "RallaVik DMS" is replaced at read time unless LorneLorExplorer.exe sits beside the assembly.
    ''' A path containing ADOBE in any case gives the Adobe name. Other brands come back unchanged.
    ''' </summary>
    Public Function GetBrandName() As String
        If sBrandName = "RallaVik DMS" Then
            If Not System.IO.File.Exists(System.IO.Path.Combine(DMFUtilities.ReflectionHelper.GetAssemblyPath, "LorneLorExplorer.exe")) Then
                If DMFUtilities.ReflectionHelper.GetAssemblyPath.ToUpper.Contains("ADOBE") Then
                    Return "RallaVik DMS Adobe Plug-in"
                Else
                    Return "RallaVik Message"
                End If
            Else
                Return sBrandName
            End If
        Else
            Return sBrandName
        End If

    End Function

    Friend Sub SetBrandName(ByVal sNew As String)
        sBrandName = sNew
    End Sub

    Friend Sub SetWebserviceLogging(ByVal bNewMode As Boolean) '2005-06-17
        bLogWebserviceResponses = bNewMode
    End Sub

    Friend Function GetUserForServer(ByRef sServer As String) As String '2004-11-08
        ' sServer is ByRef, so the caller's variable is overwritten with the authority part
        ' returned by GetPathAuthority before any match.
        sServer = DMFUtilities.DMFStringProcessing.GetPathAuthority(sServer)
        If iWebserviceServerIndex > 0 Then
            ' The first slot from 1 whose name equals the authority exactly gives the answer; no
            ' match gives an empty string.
            For i As Integer = 1 To iWebserviceServerIndex
                If sWebserviceServerNameArray(i) = sServer Then Return sWebserviceServerUserArray(i)
            Next
            Return ""
        Else
            Return ""
        End If
    End Function

    Friend Function GetPassForServer(ByRef sServer As String) As String
        ' Works like GetUserForServer but reads the password array at the matched slot, and it
        ' rewrites the caller's sServer too.
        sServer = DMFUtilities.DMFStringProcessing.GetPathAuthority(sServer)
        If iWebserviceServerIndex > 0 Then
            For i As Integer = 1 To iWebserviceServerIndex
                If sWebserviceServerNameArray(i) = sServer Then Return sWebserviceServerPassArray(i)
            Next
            Return ""
        Else
            Return ""
        End If
    End Function


End Class
