' Decides whether a farm's licence covers any of a set of product codes and returns a receipt for
' the best matching product. The public entry point first looks for a cached licence XML in the
' temp folder, named after the farm. If the cache is missing, or its best product expires within
' ten days, it fetches a fresh licence from the farm service and writes it over the cache. Every
' document must pass an RSA signature check before products are read, using a key loaded from an
' embedded resource. Product selection keeps the listed product with the latest expiry, and each
' failure is traced and usually shown to the user, ending in Nothing.
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Xml.Serialization
Imports rallavik.office.utilities
Imports RallaVik.DMF.Utilities

Public Class RallaVikXMLLicensing
    Private Shared Function GetExpectedLicenceXMLNameForFarm(ByVal sFarm As String) As String
        On Error Resume Next

        GetExpectedLicenceXMLNameForFarm = LCase(sFarm)
        GetExpectedLicenceXMLNameForFarm = Replace(GetExpectedLicenceXMLNameForFarm, "://", "_") & ".xml"
        GetExpectedLicenceXMLNameForFarm = Replace(GetExpectedLicenceXMLNameForFarm, ":", "$")
    End Function

    ''' <summary>
    ''' Asks the farm service for the licence matching the configured ProductLicenceCode and copies
    ''' the returned element into a standalone XmlDocument. Any exception is traced and yields
    ''' Nothing, so callers only ever receive a document or Nothing.
    ''' </summary>
    Private Shared Function GetNewLicenceFromFarm(ByVal sFarm As String, server As RallaVik.DMF.ServiceTypes.Server) As XmlDocument
        Try

            Dim client As New RallaVik.DMF.ServiceProxy.DMFServiceClient(sFarm, server)
            Dim sProductLicenceLoader0 As XmlElement
            sProductLicenceLoader0 = TryCast(client.GetFarmLicence(CommonFunctions.getSettings().ProductLicenceCode), XmlElement)
            Dim sProductLicenceLoader As New XmlDocument()
            ' Whitespace must be preserved before loading, otherwise the signed content is
            ' normalised and the later signature check computes a different digest.
            sProductLicenceLoader.PreserveWhitespace = True
            sProductLicenceLoader.LoadXml(sProductLicenceLoader0.OuterXml)

            Dim a0 As XmlDocument
            a0 = sProductLicenceLoader

            ' A "status" attribute on the root marks an error reply from the service, whose detail
            ' is in the root's inner XML; a normal licence root has no such attribute.
            If Not IsNothing(a0.ChildNodes.Item(0).Attributes.GetNamedItem("status")) Then
                Dim strStatus As String = a0.ChildNodes.Item(0).Attributes.GetNamedItem("status").InnerText
                MsgBox(DMFUtilities.DMFLanguageCentre.P259_CouldNotFindCorrectLicenceForFarmX(sFarm, CommonFunctions.getSettings().GetBrandName()), vbExclamation)
                DMFUtilities.Trace.WriteError("GetNewLicenceFromFarm" & System.Environment.NewLine & "0" & System.Environment.NewLine & "STATUS:" & strStatus & " DETAIL:" & a0.ChildNodes.Item(0).InnerXml)
                GetNewLicenceFromFarm = Nothing
            Else
                GetNewLicenceFromFarm = a0
            End If

            ' Pumps pending window messages so the UI stays responsive between these blocking
            ' service and file calls.
            System.Windows.Forms.Application.DoEvents()

        Catch ex As Exception
            ' Searches the whole exception text, including inner exceptions and type names, to
            ' pick out password or wrong-path failures and give them a more specific trace
            ' message.
            If ex.ToString().ToLowerInvariant().Contains("invalidpasswordexception") Then
                DMFUtilities.Trace.WriteError("GetNewLicenceFromFarm" & System.Environment.NewLine & "0" & System.Environment.NewLine & "Error getting licence because the password was incorrect for this user or there is no site collection at the path specified in the server settings for the server (" & sFarm & "). " & ex.ToString())
            Else
                DMFUtilities.Trace.WriteError("GetNewLicenceFromFarm" & System.Environment.NewLine & "0" & System.Environment.NewLine & "Error getting licence. " & ex.ToString())
            End If

            GetNewLicenceFromFarm = Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Reads the cached licence for the farm and returns Nothing, after tracing and a message, when
    ''' the document is empty or badly signed; otherwise it hands the document to product selection.
    ''' Err.Number and Err.Description in the traces carry any error raised while loading.
    ''' </summary>
    Private Shared Function GetTheOptimalLocalLicence(ByVal sValidLicenceCodes As String, _
                       ByVal sFarm As String) As RallaVikLicenceReceipt
        On Error Resume Next

        Dim strXMLFileName As String = GetExpectedFarmXMLFileName(sFarm)

        Dim oLicence As New Xml.XmlDocument()
        oLicence.Load(strXMLFileName)

        If oLicence Is Nothing Then
            DMFUtilities.Trace.WriteError("GetTheOptimalLocalLicence" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & "No licence document found. Licence check failed and functionality cancelled.")
            MsgBox(DMFUtilities.DMFLanguageCentre.P259_CouldNotFindCorrectLicenceForFarmX(sFarm, CommonFunctions.getSettings().GetBrandName()), vbExclamation)
            GetTheOptimalLocalLicence = Nothing
            Return GetTheOptimalLocalLicence
        ElseIf Trim(oLicence.OuterXml) = "" Then
            DMFUtilities.Trace.WriteError("GetTheOptimalLocalLicence" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & "No licence document found. Licence check failed and functionality cancelled.")
            MsgBox(DMFUtilities.DMFLanguageCentre.P259_CouldNotFindCorrectLicenceForFarmX(sFarm, CommonFunctions.getSettings().GetBrandName()), vbExclamation)
            GetTheOptimalLocalLicence = Nothing
            Return GetTheOptimalLocalLicence
        ElseIf IsLicenceXMLSignedCorrectly(oLicence) = False Then
            DMFUtilities.Trace.WriteError("GetTheOptimalLocalLicence" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & "Licence document is not signed correctly. Licence check failed and functionality cancelled.")
            MsgBox(DMFUtilities.DMFLanguageCentre.P259_CouldNotFindCorrectLicenceForFarmX(sFarm, CommonFunctions.getSettings().GetBrandName()), vbExclamation)
            GetTheOptimalLocalLicence = Nothing
            Return GetTheOptimalLocalLicence
        End If

        GetTheOptimalLocalLicence = GetOptimalLicenceApplicableForFunctionality(sValidLicenceCodes, oLicence)
    End Function

    Private Shared Function GetTheOptimalServerLicence(ByVal sValidLicenceCodes As String, _
                       ByVal sFarm As String) As RallaVikLicenceReceipt
        On Error Resume Next
        sFarm = sFarm.Trim("/"c)
        Dim objReturn As RallaVikLicenceReceipt = Nothing
        Dim strXMLFileName As String = GetExpectedFarmXMLFileName(sFarm)
        Dim oLicence As XmlDocument = GetNewLicenceFromFarm(sFarm, DMFUtilities.ServerCollection.Current(sFarm))
        System.Windows.Forms.Application.DoEvents()
        oLicence.Save(strXMLFileName)
        System.Windows.Forms.Application.DoEvents()
        If oLicence Is Nothing Then
            DMFUtilities.Trace.WriteError("GetTheOptimalServerLicence" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & "No licence document found. Licence check failed and functionality cancelled.")
            MsgBox(DMFUtilities.DMFLanguageCentre.P259_CouldNotFindCorrectLicenceForFarmX(sFarm, CommonFunctions.getSettings().GetBrandName()), vbExclamation, CommonFunctions.getSettings().GetBrandName())
        ElseIf Trim(oLicence.OuterXml) = "" Then
            DMFUtilities.Trace.WriteError("GetTheOptimalServerLicence" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & "No licence document found. Licence check failed and functionality cancelled.")
            MsgBox(DMFUtilities.DMFLanguageCentre.P259_CouldNotFindCorrectLicenceForFarmX(sFarm, CommonFunctions.getSettings().GetBrandName()), vbExclamation, CommonFunctions.getSettings().GetBrandName())
        ElseIf IsLicenceXMLSignedCorrectly(oLicence) = False Then
            DMFUtilities.Trace.WriteError("GetTheOptimalServerLicence" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & "Licence document is not signed correctly. Licence check failed and functionality cancelled.")
            MsgBox(DMFUtilities.DMFLanguageCentre.P259_CouldNotFindCorrectLicenceForFarmX(sFarm, CommonFunctions.getSettings().GetBrandName()), vbExclamation, CommonFunctions.getSettings().GetBrandName())
        Else
            Return GetOptimalLicenceApplicableForFunctionality(sValidLicenceCodes, oLicence)
        End If
        Return objReturn
    End Function

    ''' <summary>
    ''' The cache lives in the temp location as "FARMLICENCE_" plus the derived name, for example
    ''' "...\FARMLICENCE_http_farm$8080.xml".
    ''' </summary>
    Private Shared Function GetExpectedFarmXMLFileName(ByVal sFarm As String) As String
        GetExpectedFarmXMLFileName = DMFUtilities.WindowsUtils.TempLocation() & "\FARMLICENCE_" & GetExpectedLicenceXMLNameForFarm(sFarm)
    End Function

    ''' <summary>
    ''' Convenience overload that always lets the expiry check prompt the user.
    ''' </summary>
    Public Function GetRallaVikLicenceForProductOnFarm(ByVal sValidLicenceCodes As String, ByVal sFarm As String) As RallaVikLicenceReceipt
        Return GetRallaVikLicenceForProductOnFarm(sValidLicenceCodes, sFarm, True)
    End Function

    ''' <summary>
    ''' Prefers the cached licence and only contacts the server when there is no cache or the cached
    ''' product is near expiry. A final expiry check applies to whichever path produced the receipt.
    ''' With promptUser False that check is skipped, so an expired receipt is returned unchanged and
    ''' the caller has to compare expirydate itself.
    ''' </summary>
    Public Function GetRallaVikLicenceForProductOnFarm(ByVal sValidLicenceCodes As String, ByVal sFarm As String, promptUser As Boolean) As RallaVikLicenceReceipt
        On Error Resume Next
        ' check that we have a valid licence for the product
        DMFUtilities.Trace.WriteInformation("GetRallaVikLicenceForProductOnFarm" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & "START-->FARM:" & sFarm & " VALID:" & sValidLicenceCodes)
        ' Settings are checked first because the service call, the brand name and the product code
        ' all read them.
        If CommonFunctions.getSettings() Is Nothing Then
            DMFUtilities.Trace.WriteError("GetRallaVikLicenceForProductOnFarm" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & "No settings object found. Licence check failed and functionality cancelled.")
            MsgBox(DMFUtilities.DMFLanguageCentre.P259_CouldNotFindCorrectLicenceForFarmX(sFarm, CommonFunctions.getSettings().GetBrandName()), vbExclamation, CommonFunctions.getSettings().GetBrandName())
            GetRallaVikLicenceForProductOnFarm = Nothing
            Return GetRallaVikLicenceForProductOnFarm
        ElseIf IO.File.Exists(GetExpectedFarmXMLFileName(sFarm)) Then
            GetRallaVikLicenceForProductOnFarm = GetTheOptimalLocalLicence(sValidLicenceCodes, sFarm)
            If GetRallaVikLicenceForProductOnFarm Is Nothing Then
                DMFUtilities.Trace.WriteError("CheckRallaVikLicenceForProductOnFarm" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & "Licence doesn't support " & sValidLicenceCodes & " functionality. Licence check failed and functionality cancelled.")
                GetRallaVikLicenceForProductOnFarm = Nothing
                Return GetRallaVikLicenceForProductOnFarm
            ElseIf GetRallaVikLicenceForProductOnFarm.expirydate < Now OrElse DateDiff(DateInterval.Day, Now, GetRallaVikLicenceForProductOnFarm.expirydate) < 10 Then
                GetRallaVikLicenceForProductOnFarm = Nothing
                GetRallaVikLicenceForProductOnFarm = GetTheOptimalServerLicence(sValidLicenceCodes, sFarm)
                System.Windows.Forms.Application.DoEvents()
            End If
        Else
            GetRallaVikLicenceForProductOnFarm = GetTheOptimalServerLicence(sValidLicenceCodes, sFarm)
        End If

        ' When neither path produced a receipt, the failure is traced without a message here,
        ' since the helpers have already shown one.
        If GetRallaVikLicenceForProductOnFarm Is Nothing Then
            DMFUtilities.Trace.WriteError("CheckRallaVikLicenceForProductOnFarm" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & "Licence doesn't support " & sValidLicenceCodes & " functionality. Licence check failed and functionality cancelled.")
            GetRallaVikLicenceForProductOnFarm = Nothing
            Exit Function
        ElseIf GetRallaVikLicenceForProductOnFarm.expirydate < Now AndAlso promptUser Then
            MsgBox(DMFUtilities.DMFLanguageCentre._LicenceExpired(GetRallaVikLicenceForProductOnFarm.name, Format(GetRallaVikLicenceForProductOnFarm.expirydate, "dd MMM yyyy")), vbExclamation, CommonFunctions.getSettings().GetBrandName())
            DMFUtilities.Trace.WriteError("IsLicenceApplicableForFunctionality" & System.Environment.NewLine & "0" & System.Environment.NewLine & DMFUtilities.DMFLanguageCentre.P269_LicenceWarning(GetRallaVikLicenceForProductOnFarm.name, Format(GetRallaVikLicenceForProductOnFarm.expirydate, "dd MMM yyyy")))
            GetRallaVikLicenceForProductOnFarm = Nothing
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' On Error Resume Next means any exception from loading the key or from VerifyXml skips the
    ''' assignment, so the function keeps its default of False and the licence is treated as
    ''' unsigned.
    ''' </summary>
    Private Shared Function IsLicenceXMLSignedCorrectly(ByVal oLicence As XmlDocument) As Boolean
        On Error Resume Next

        Err.Clear()

        Dim objRallaVikCrypto As System.Security.Cryptography.RSACryptoServiceProvider
        objRallaVikCrypto = GetRallaVikRSACryptoServiceProvider()
        System.Windows.Forms.Application.DoEvents()
        IsLicenceXMLSignedCorrectly = VerifyXml(oLicence, objRallaVikCrypto)
        System.Windows.Forms.Application.DoEvents()
    End Function

    ''' <summary>
    ''' Reads an RSA key stored as XML in the embedded resource "LorneLor.DMFLicenseKey.xml" and
    ''' loads it into a new provider with FromXmlString. On any failure it traces and returns
    ''' Nothing, which VerifyXml then rejects with an exception that the caller turns into False.
    ''' </summary>
    Private Shared Function GetRallaVikRSACryptoServiceProvider() As System.Security.Cryptography.RSACryptoServiceProvider
        Dim strBadgedLicenceKey As String = String.Empty

        Try

            'read from an embedded resource
            Dim assem As System.Reflection.Assembly
            assem = System.Reflection.Assembly.GetExecutingAssembly()
            Dim strmReturn As System.IO.Stream = Nothing
            strmReturn = assem.GetManifestResourceStream("LorneLor.DMFLicenseKey.xml")

            'now do the actual file loading
            Dim strmReader As New System.IO.StreamReader(strmReturn)
            strBadgedLicenceKey = strmReader.ReadToEnd()
            strmReader.Close()

            Dim objCrypto As System.Security.Cryptography.RSACryptoServiceProvider = Nothing
            objCrypto = New System.Security.Cryptography.RSACryptoServiceProvider

            objCrypto.FromXmlString(strBadgedLicenceKey)

            Return objCrypto
        Catch objEx As Exception
            Dim strMessage = "The RallaVik License is invalid for the current Server. Please re-activate the SharePoint Farm. Failed to load RallaVik License Key"
            DMFUtilities.Trace.WriteError("GetRallaVikRSACryptoServiceProvider" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & strMessage)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Verifies the document's XML digital signature against the given key. The document must hold
    ''' exactly one Signature element: none or several raise a CryptographicException rather than
    ''' returning False. CheckSignature validates the digests of the referenced content and the
    ''' signature value. The reference scan then demands that the signature covers the entire
    ''' document, not just a fragment.
    ''' </summary>
    Private Shared Function VerifyXml(Doc As XmlDocument, Key As System.Security.Cryptography.RSA) As Boolean
        If Doc Is Nothing Then
            Throw New ArgumentException("Doc")
        End If
        If Key Is Nothing Then
            Throw New ArgumentException("Key")
        End If
        ' Create a new SignedXml object and pass it 
        ' the XML document class.
        Dim signedXml As New SignedXml(Doc)

        ' Find the "Signature" node and create a new 
        ' XmlNodeList object.
        Dim nodeList = Doc.GetElementsByTagName("Signature")

        ' Throw an exception if no signature was found.
        If nodeList.Count <= 0 Then
            Throw New System.Security.Cryptography.CryptographicException("Verification failed: No Signature was found in the document.")
        End If

        ' Only one signature for the entire XML document
        ' is supported.  Throw an exception 
        ' if more than one signature was found.
        If nodeList.Count >= 2 Then
            Throw New System.Security.Cryptography.CryptographicException("Verification failed: More that one signature was found for the document.")
        End If

        ' Load the first <signature> node.  
        signedXml.LoadXml(DirectCast(nodeList(0), XmlElement))

        ' Check the signature.
        If Not signedXml.CheckSignature(Key) Then
            Return False
        End If

        ' The signature must cover the whole document.
        For Each objReference As Reference In signedXml.SignedInfo.References
            ' An empty reference URI means "this whole document" in XML-DSig, so at least one such
            ' reference must exist; a Nothing URI is skipped rather than treated as empty.
            If objReference.Uri IsNot Nothing AndAlso objReference.Uri.Length = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Scans the root element's children and keeps, among "product" elements whose code is listed
    ''' in sValidLicenceCodes, the one with the latest expiry. It returns a receipt typed "server"
    ''' built from the root's farmid and that product's code, name and expiry. Other child elements
    ''' are ignored. When nothing matches, it traces, shows the list of codes and returns Nothing.
    ''' </summary>
    Private Shared Function GetOptimalLicenceApplicableForFunctionality(ByVal sValidLicenceCodes As String, _
                       ByVal oLicence As XmlDocument) As RallaVikLicenceReceipt
        On Error Resume Next
        DMFUtilities.Trace.WriteInformation("GetOptimalLicenceApplicableForFunctionality" & System.Environment.NewLine & Err.Number & System.Environment.NewLine & Err.Description & System.Environment.NewLine & "FINDING OPTIMAL LICENCE FOR '" & sValidLicenceCodes & "'")

        GetOptimalLicenceApplicableForFunctionality = Nothing
        Dim objOptimalServerLicence As RallaVikLicenceReceipt = Nothing
        For Each objNode As XmlNode In oLicence.ChildNodes.Item(0).ChildNodes
            If objNode.Name = "product" Then
                ' Codes are matched with their brackets, so with a valid list of "[A][AB]" a
                ' product coded "A" matches only "[A]" and never the inside of "[AB]".
                If InStr(sValidLicenceCodes, "[" & objNode.Attributes.GetNamedItem("code").InnerText & "]") > 0 Then
                    ' valid product ... keep it if it expires later than the current optimal one
                    If Not objOptimalServerLicence Is Nothing Then
                        ' Only a strictly later expiry replaces the current choice, so among
                        ' products with equal expiry the first one in document order wins. For
                        ' example, if both listed codes A and B are present and B expires later
                        ' than A, B becomes the receipt.
                        If CDate(objNode.Attributes.GetNamedItem("expirydate").InnerText) > objOptimalServerLicence.expirydate Then
                            ' new optimal server licence
                            objOptimalServerLicence = Nothing
                            objOptimalServerLicence = New LorneLor.RallaVikLicenceReceipt("server", oLicence.ChildNodes.Item(0).Attributes.GetNamedItem("farmid").InnerText, objNode.Attributes.GetNamedItem("code").InnerText, objNode.Attributes.GetNamedItem("name").InnerText, CDate(objNode.Attributes.GetNamedItem("expirydate").InnerText))
                        End If
                    Else
                        objOptimalServerLicence = New LorneLor.RallaVikLicenceReceipt("server", oLicence.ChildNodes.Item(0).Attributes.GetNamedItem("farmid").InnerText, objNode.Attributes.GetNamedItem("code").InnerText, objNode.Attributes.GetNamedItem("name").InnerText, CDate(objNode.Attributes.GetNamedItem("expirydate").InnerText))
                    End If
                End If
            End If
        Next
        If Not objOptimalServerLicence Is Nothing Then
            GetOptimalLicenceApplicableForFunctionality = objOptimalServerLicence
        Else
            ' This failure shows its own message because the callers only trace when they receive
            ' Nothing.
            DMFUtilities.Trace.WriteError("GetOptimalLicenceApplicableForFunctionality" & System.Environment.NewLine & "0" & System.Environment.NewLine & "RallaVik didn't find a valid licence for product codes '" & sValidLicenceCodes & "' in the server license.")
            MsgBox("RallaVik didn't find a valid licence for product codes '" & sValidLicenceCodes & "' in the server license. Authentication failed.", vbExclamation)
            GetOptimalLicenceApplicableForFunctionality = Nothing
        End If


    End Function

End Class
