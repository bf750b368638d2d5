''' <summary>
''' This class wraps our DMFClient object to provide asynch improvements, such as allowing
''' the UI to update whilst the webservice call is made asynchronously, allowing for the 
''' user to cancel the webservice call, etc.....
''' </summary>
''' <remarks></remarks>
Public Class DMFSuperPut


    Private Class uploadFileArgs : Inherits System.ComponentModel.DoWorkEventArgs
        Public sServerUrl As String
        Public sSiteURL As String
        Public sLocalFile As String
        Public sList As String
        Public oUpdateXML As Xml.XmlNode
        Public sFolderURL As String
        Public sFileURL As String
        Public bCompressed As Boolean
        Public UserState As Guid
        Public server As RallaVik.DMF.ServiceTypes.Server

        Public Sub New(ByRef sServerUrl As String, ByRef sSiteURL As String, ByVal sLocalFile As String, ByVal sList As String, ByVal oUpdateXML As Xml.XmlNode, ByVal sFolderURL As String, ByVal sFileURL As String, ByVal bCompressed As Boolean, ByVal UserState As Guid, ByVal server As RallaVik.DMF.ServiceTypes.Server)
            ' The whole instance is passed as the worker argument, so its own Argument is left
            ' Nothing.
            MyBase.New(Nothing)
            Me.sServerUrl = sServerUrl
            Me.sSiteURL = sSiteURL
            Me.sLocalFile = sLocalFile
            Me.sList = sList
            Me.oUpdateXML = oUpdateXML
            Me.sFolderURL = sFolderURL
            Me.sFileURL = sFileURL
            Me.bCompressed = bCompressed
            Me.UserState = UserState
            Me.server = server
        End Sub
    End Class

    ''' <summary>
    ''' Reset at the start of every SuperPut and set from the worker once the upload ends.
    ''' </summary>
    Public Property Cancelled As Boolean
    Public Property ErrorMessage As String

    ''' <summary>
    ''' Written by ws_UploadFileCompleted on the worker thread and polled by the wait loop in
    ''' SuperPut on the UI thread.
    ''' </summary>
    Dim blnSucess As Boolean
    Dim blnCallComplete As Boolean
    Dim oSettings As RallaVikSettings
    Dim currentUploadGuid As Guid
    Private ReadOnly oUploadLock As New Object

    ''' <summary>
    ''' Sets the parent object which created this 
    ''' </summary>
    ''' <param name="oNewSet"></param>
    ''' <remarks></remarks>
    Public Sub SetSettings(ByRef oNewSet As RallaVikSettings)
        On Error Resume Next
        oSettings = oNewSet
    End Sub
    Public Function GetSettings() As RallaVikSettings
        Return oSettings
    End Function

    ''' <summary>
    ''' Puts a file to a SharePoint document library.
    ''' </summary>
    ''' <param name="sServer">The URL to an asmx file in web (may be name.asmx)</param>
    ''' <param name="sSiteURL">The URL to a site</param>
    ''' <param name="sLocalFile">The local file location</param>
    ''' <param name="sList">The document library </param>
    ''' <param name="xmlProperties">The properties to be applied with the file put - these values will not replace any document properties, but they will 
    ''' be set as properties of the document.  This can be null (Nothing).</param>
    ''' <param name="sFolderURL">The folder within the document library where document should be placed</param>
    ''' <param name="sFileURL">When putting a new version of a file, the name of the existing file may be specified with this paramter; otherwise this should be
    ''' Nothing.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SuperPut(ByVal sServer As String, _
                             ByVal sSiteURL As String, _
                             ByVal sLocalFile As String, _
                             ByVal sList As String, _
                             ByVal xmlProperties As Xml.XmlDocument, _
                             ByVal sFolderURL As String, _
                             ByVal sFileURL As String, _
                             ByVal server As RallaVik.DMF.ServiceTypes.Server) As Boolean
        ' Blocks the caller until the worker reports an outcome or the user stops waiting, pumping
        ' messages meanwhile. It returns False on any failure. When the user stops waiting, it
        ' returns blnSucess as it stands at that moment.
        Try
            DMFUtilities.Trace.WriteError("SuperPut" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & "START OF SuperPut")

            System.Windows.Forms.Application.DoEvents()
            Dim oTempXML As Xml.XmlDocument
            Dim oNewNode As Xml.XmlNode
            Dim xmlPropertiesRelatedItems As Xml.XmlNode
            Dim sRelatedTo As String
            Dim oLocNode As Xml.XmlNode
            Dim oTmpAttr As Xml.XmlAttribute
            Dim oSend As Xml.XmlNode
            Dim uploadGuid As Guid
            Dim ds As RallaVik.DMF.ServiceTypes.Server
            Dim uploadtimeout As Object
            Dim starttime As DateTime
            Dim timedout As Boolean
            Dim worker As System.ComponentModel.BackgroundWorker


            'Initialise a new xml document to hold the properties
            'Put them in an update xml so they can be given to the putfile method 
            'as the custom properties to set....

            oTempXML = New Xml.XmlDocument()
            oNewNode = oTempXML.CreateNode(Xml.XmlNodeType.Element, "", "customprops", "")
            oTempXML.AppendChild(oNewNode)

            'loop through all the properties and look for the related field

            sRelatedTo = ""
            If Not xmlProperties Is Nothing Then
                For Each xmlPropertiesRelatedItems In xmlProperties.ChildNodes.Item(0).ChildNodes
                    If Not IsNothing(xmlPropertiesRelatedItems.ChildNodes.Item(1)) Then
                        If xmlPropertiesRelatedItems.ChildNodes.Item(1).InnerText = "BDCRelatedField" Then
                            ' XmlNode.Value is Nothing for element nodes, so a property counts only
                            ' when its first child is a text node.
                            If Not xmlPropertiesRelatedItems.ChildNodes.Item(0).Value Is Nothing Then
                                'remember the value of the related field
                                sRelatedTo = xmlPropertiesRelatedItems.ChildNodes.Item(0).InnerText
                            End If
                        End If
                    End If
                Next
                System.Windows.Forms.Application.DoEvents()
                'sets all the properties
                For Each xmlPropertiesRelatedItems In xmlProperties.ChildNodes.Item(0).ChildNodes
                    System.Windows.Forms.Application.DoEvents()
                    If Not xmlPropertiesRelatedItems.ChildNodes.Item(0).Value Is Nothing Then
                        ' Produces for example <property name="Title" type="Text">Report</property>
                        ' under the customprops root.
                        oSend = oTempXML.CreateNode(Xml.XmlNodeType.Element, "", "property", "")
                        If Not xmlPropertiesRelatedItems.ChildNodes.Item(0).Value Is Nothing Then
                            oSend.InnerText = xmlPropertiesRelatedItems.ChildNodes.Item(0).InnerText
                        End If
                        oNewNode.AppendChild(oSend)
                        oTmpAttr = oTempXML.CreateAttribute("name")
                        oTmpAttr.InnerText = xmlPropertiesRelatedItems.Name
                        oSend.Attributes.Append(oTmpAttr)
                        oTmpAttr = oTempXML.CreateAttribute("type")
                        ' Every property sent must have a Type child. Without one this throws and the
                        ' whole put returns False.
                        oTmpAttr.InnerText = xmlPropertiesRelatedItems.SelectSingleNode("Type").InnerText
                        oSend.Attributes.Append(oTmpAttr)

                        System.Windows.Forms.Application.DoEvents()
                    End If
                Next
            End If
            System.Windows.Forms.Application.DoEvents()

            oLocNode = oNewNode


            ''Call web service method
            uploadGuid = Guid.NewGuid
            ' New Uri needs an absolute URL here. A relative value throws and SuperPut returns
            ' False.
            ds = DMFUtilities.ServerCollection.Current.Item(New Uri(sServer))
            uploadtimeout = ds.timeout
            starttime = Date.Now
            timedout = False
            ' Reset before RunWorkerAsync because the instance keeps state between calls, and the
            ' worker may finish at once. Resetting afterwards could overwrite its outcome.
            SyncLock oUploadLock
                currentUploadGuid = uploadGuid
                blnCallComplete = False
                blnSucess = False
                Me.Cancelled = False
                Me.ErrorMessage = ""
            End SyncLock

            ' The file is always sent uncompressed on this path.
            Dim args As New uploadFileArgs(sServer, sSiteURL, sLocalFile, sList, oLocNode, sFolderURL, sFileURL, False, uploadGuid, server)
            'create a new backgroundworker for uploading the file
            worker = New System.ComponentModel.BackgroundWorker
            'Create delegate for the BW's work
            AddHandler worker.DoWork, AddressOf UploadFileDoWork
            ' Required for CancelAsync, which otherwise throws InvalidOperationException.
            worker.WorkerSupportsCancellation = True
            worker.RunWorkerAsync(args)

            While Not timedout AndAlso Not blnCallComplete

                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(100)
                ' ds.timeout is taken as milliseconds. With 30000 the user is asked after about 30
                ' seconds, and answering Yes waits another full period before asking again.
                If uploadtimeout <= (Date.Now - starttime).TotalMilliseconds Then
                    Select Case (MessageBox.Show(DMFUtilities.DMFLanguageCentre._LongRunningUpload, DMFUtilities.DMFLanguageCentre.P195_UploadFiles, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        Case Windows.Forms.DialogResult.No
                            ' CancelAsync only sets CancellationPending. The service call already
                            ' in progress keeps running, and the worker checks the flag only after
                            ' that call returns.
                            worker.CancelAsync()
                            timedout = True
                        Case Else
                            'reset timeout
                            starttime = Date.Now
                    End Select
                End If
            End While

            DMFUtilities.Trace.WriteError("SuperPut" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & "END OF SuperPut")

            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            DMFUtilities.Trace.WriteError("File Upload" & System.Environment.NewLine & ex.ToString & System.Environment.NewLine & "Error uploading file.")

        End Try
        Return blnSucess
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread, so it must not touch the UI. Every path ends in
    ''' ws_UploadFileCompleted so the wait loop can stop.
    ''' </summary>
    Private Sub UploadFileDoWork(ByVal sender As Object, ByVal o As System.ComponentModel.DoWorkEventArgs)

        Dim args As uploadFileArgs = DirectCast(o.Argument, uploadFileArgs)
        Dim worker As System.ComponentModel.BackgroundWorker
        worker = DirectCast(sender, System.ComponentModel.BackgroundWorker)

        Try
            'Create binary reader class
            Dim oRead As IO.BinaryReader
            ' File.Open throws for a missing or locked file, and the Catch turns that into
            ' ErrorMessage.
            oRead = New IO.BinaryReader(IO.File.Open(args.sLocalFile, IO.FileMode.Open, IO.FileAccess.Read))
            If oRead Is Nothing Then
                DMFUtilities.Trace.WriteError("UploadFileUsingWebservice" & System.Environment.NewLine & "Couldn't create binReader file object" & System.Environment.NewLine & Err.Number.ToString & " " & Err.Description)
                Throw New Exception("File could not be opened")
            End If

            'Set file position to Read from
            oRead.BaseStream.Position = 0

            'Create binFile array
            Dim binFile() As Byte
            ' The whole file is held in memory. Convert.ToInt32 throws for files of 2 GB or more,
            ' and that is reported as an upload error.
            Try
                binFile = oRead.ReadBytes(Convert.ToInt32(oRead.BaseStream.Length))
            Finally
                ' Closed before the upload so the local file is not held open during the server call.
                oRead.Close()
            End Try
            If binFile Is Nothing Then
                DMFUtilities.Trace.WriteError("UploadFileUsingWebservice" & System.Environment.NewLine & "Couldn't create binFile file object" & System.Environment.NewLine & Err.Number.ToString & " " & Err.Description)
                Throw New Exception("File could not be read")
            End If

            Dim ws_upload As New RallaVik.DMF.ServiceProxy.DMFServiceClient(args.sSiteURL, args.server)

            Dim response As Xml.XmlNode
            response = ws_upload.UploadFile(binFile, args.sList, args.oUpdateXML, args.sFolderURL, args.sFileURL, args.bCompressed)

            ' A null or empty response counts as a failed upload, and its message becomes
            ' ErrorMessage.
            If response Is Nothing Then
                Throw New Exception("File was not uploaded.")
            End If
            If response.OuterXml = "" Then
                Throw New Exception("File was not uploaded.")
            End If

            ' Cancellation is seen only here, after the server call has returned. An upload that
            ' reached the server after the user stopped waiting is still reported as cancelled.
            SyncLock oUploadLock
                If args.UserState <> currentUploadGuid Then Return
                If worker.CancellationPending Then
                    ws_UploadFileCompleted(True, Nothing)
                Else
                    ws_UploadFileCompleted(False, Nothing)
                End If
            End SyncLock


        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            SyncLock oUploadLock
                If args.UserState <> currentUploadGuid Then Return
                ws_UploadFileCompleted(False, ex)
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Sets blnCallComplete on every path, including its own failure. SuperPut waits on that flag
    ''' with no limit other than the user prompt.
    ''' </summary>
    Private Sub ws_UploadFileCompleted(ByVal cancelled As Boolean, ByVal ex As Exception)
        Try
            If Not IsNothing(ex) Then
                blnSucess = False
                blnCallComplete = True
                ' This server message leaves ErrorMessage empty even though the upload failed.
                If ex.Message.Trim = "Server was unable to process request. ---> Object reference not set to an instance of an object." Then
                Else
                    Me.ErrorMessage = ex.Message
                End If
            Else
                If cancelled Then
                    blnSucess = False
                    blnCallComplete = True
                    Me.Cancelled = True
                Else
                    blnSucess = True
                    blnCallComplete = True
                End If
            End If

        Catch ex1 As Exception
            DMFUtilities.Trace.WriteError(ex1)
            blnSucess = False
            blnCallComplete = True
        End Try
    End Sub

End Class
