Imports System.Web
Imports RallaVik.DMF.ServiceTypes

''' <summary>
''' Various utility methods for working with URLs.
''' </summary>
Public Class UrlUtility
	''' <summary>
	''' The string which if it appears within a Url to indicate that the Url
	''' is a SharePoint File History Url (e.g. "/_vti_history/").
	''' </summary>
	Private Const _isHistoryUrlContainingString As String = "/_vti_history/"
	''' <summary>
	''' Used for Split and Trim. It is also turned into "/" with New String(_urlSeparator).
	''' </summary>
	Private Shared ReadOnly _urlSeparator As Char() = "/".ToCharArray()
	''' <summary>
	''' Checked one character at a time by EscapeUriReservedCharacters. "%" is included so that
	''' a literal percent sign is escaped as well.
	''' </summary>
	Private Shared ReadOnly _uriReservedCharSet As String() = {"!", "#", "$", "&", "'", "(", ")", "*", "+", ",", ":", ";", "=", "?", "@", "[", "]", "%"}

	''' <summary>
	''' Gets the name of the leaf component of a url.
	''' </summary>
	''' <param name="url">Input string; may be a path to a file or folder.</param>
	''' <returns>
	''' 	<para>For a file url, this function will return the filename; currently, however,
	'''   as this function was written to support MatterCenter/SharePoint, it will
	'''   return all characters at the end of the input string after its last
	'''   forward slash regardless of whether or not those characters represent
	'''   a valid file name.</para>
	'''   <para>For a folder or SharePoint/legacy DMS container url, this function will return the container name.</para>
	''' </returns>
	Public Shared Function GetLeafName(url As String) As String
		Return GetContainerUrlAndLeafComponents(url).Item2
	End Function

	''' <summary>
	''' Gets the url of the container of a url that is pointing to an object in a folder or folder-like container.
	''' </summary>
	''' <param name="url">Input string; may be a path to a file or folder.</param>
	''' <returns>
	''' Returns the url of the container of <paramref name="url"/> when
	''' <paramref name="url"/> is pointing to an object in a folder 
	''' or folder-like container.  An empty string when the container of <paramref name="url"/>
	''' can not be determined because the given url is not pointing to an object in a
	''' folder or folder-like container.
	''' </returns>
	Public Shared Function GetContainerUrl(url As String) As String
		Return GetContainerUrlAndLeafComponents(url).Item1
	End Function

	''' <summary>
	''' Gets the container url of a given url that is pointing to an object in a folder or folder-like
	''' container along side the leaf component.  The url is split at its last forward slash.
	''' </summary>
	''' <param name="url">Input string; may be a path to a file or folder.</param>
	''' <returns>
	''' 	<para>The container url and leaf name of the url.  The return type is <see cref="System.ValueTuple{String,String}"/> where
	''' the container path is the Item1 property and the leaf name is the Item2 property.</para>
	''' 	<para>If <paramref name="url"/> is null, whitespace or contains no forward slash, this function
	''' returns empty strings for both components.</para>
	''' </returns>
	Public Shared Function GetContainerUrlAndLeafComponents(url As String) As (String, String)
		If String.IsNullOrWhiteSpace(url) Then
			Return (String.Empty, String.Empty)
		End If
		' Splits at the last "/". For example, "a/b/c.docx" gives ("a/b", "c.docx"), "a/b/"
		' gives ("a/b", ""), and "/x" gives ("", "x").
		Dim lastIndex As Integer = url.LastIndexOf(New String(_urlSeparator), StringComparison.OrdinalIgnoreCase)
		' If a forward slash is not found then neither component can be determined.
		If lastIndex < 0 Then
			Return (String.Empty, String.Empty)
		End If
		Return (url.Substring(0, lastIndex), url.Substring(lastIndex + 1))
	End Function

	''' <summary>
	''' Determines if the provided url is for a SharePoint file history.
	''' </summary>
	''' <param name="url">The Url to check.  May be <c>Null</c>.</param>
	''' <returns><c>True</c> if the provided Url is a SharePoint history url; otherwise <c>False</c>.</returns>
	Public Shared Function IsSharePointFileHistoryUrl(url As String) As Boolean
		If String.IsNullOrWhiteSpace(url) Then
			Return False
		End If
		' A match at position 0 is not counted, so the marker must come after at least one
		' character.
		Return (url.IndexOf(_isHistoryUrlContainingString, StringComparison.OrdinalIgnoreCase) > 0)
	End Function

	''' <summary>
	''' Converts a SharePoint File History url to a regular Sharepoint Active File Url
	''' </summary>
	''' <param name="path">SharePoint file history url</param>
	''' <returns>Standard SharePoint file url</returns>
	Public Shared Function ConvertSharePointFileHistoryUrlToRegularUrl(path As String) As String
		If Not IsSharePointFileHistoryUrl(path) Then
			Return path
		End If
		' Removes the "_vti_history" segment and the segment right after it, then rejoins the
		' rest with "/". For example, "/sites/a/_vti_history/512/Docs/f.docx" becomes
		' "/sites/a/Docs/f.docx".
		Dim elements = path.Split("/"c).ToList()
		elements.RemoveRange(elements.IndexOf("_vti_history"), 2)
		path = String.Join("/", elements)
		Return path
	End Function

	''' <summary>
	''' Decodes a URL that may or may not already be encoded.  If the url has already been decoded
	''' it should not be double decoded as issues may arise such as the inclusion of a forward slash
	''' in the name of a file or folder as a double encoded forward slash "%2F". After decoding
	''' double encoded characters will become single encoded and therefor break the url.
	''' </summary>
	''' <param name="url">Encoded url</param>
	''' <returns>Decoded url</returns>
	Public Shared Function Decode(url As String) As String
		' A literal "+" is turned into "%2B" first so that UrlDecode keeps it as "+" instead
		' of turning it into a space. For example, "a+b%20c" gives "a+b c".
		Return HttpUtility.UrlDecode(url.Replace("+", "%2B"))
	End Function

	''' <summary>
	''' Decodes a URL that may or may not already be encoded.  If the url has already been decoded
	''' it should not be double decoded as issues may arise such as the inclusion of a forward slash
	''' in the name of a file or folder as a double encoded forward slash "%2F". After decoding
	''' double encoded characters will become single encoded and therefor break the url.  Trims leading and
	''' trailing space as well as leading and trailing forward slashes.
	''' </summary>
	''' <param name="url">Encoded url</param>
	''' <returns>Decoded url</returns>
	Public Shared Function DecodeAndTrim(url As String) As String
		' Spaces are trimmed before slashes. For example, " /Docs/f.docx/ " gives
		' "Docs/f.docx", but "/ x /" gives " x ".
		Return HttpUtility.UrlDecode(url.Replace("+", "%2B")).Trim(" "c).Trim(_urlSeparator)
	End Function

	''' <summary>
	''' <para>Gets the server url (scheme and host) and the server relative Url of the object pointed to by the provided path.</para>
	''' <para> Example:
	'''    "https://example.sharepoint.com/sites/team/shared documents/your file.docx" -> ("https://example.sharepoint.com", "/sites/team/shared documents/your file.docx")</para>
	''' </summary>
	''' <param name="url">The URL of a file or folder.</param>
	''' <returns>Item1 of the returned <see cref="Tuple"/> contains the server URL.  Item 2 contains
	''' the server's relative URL.</returns>
	Public Shared Function GetServerRelativeUrlComponents(url As String) As Tuple(Of String, String)
		If String.IsNullOrWhiteSpace(url) Then
			Trace.WriteWarning("Url is IsNullOrWhiteSpace. Cannot determine ServerUrl or Path")
			Return New Tuple(Of String, String)(String.Empty, String.Empty)
		End If
		url = url.TrimEnd(_urlSeparator)
		If url.StartsWith(New String(_urlSeparator)) Then
			Trace.WriteWarning($"Url ""{url}"" is in ServerRelativeUrl format. Cannot determine ServerUrl")
			Return New Tuple(Of String, String)(String.Empty, url)
		End If
		If Not url.Contains("://") Then
			Trace.WriteWarning($"Invalid URL. Cannot determine Server Url or ServerRelativeUrl for provided Url ""{url}"".")
			Return New Tuple(Of String, String)(String.Empty, String.Empty)
		End If
		Dim urlParts = url.Split(_urlSeparator, StringSplitOptions.None)
		' With no fourth part, or an empty one, there is no path, so the whole url is the
		' server url and the path is "/".
		If urlParts.Length <= 3 OrElse String.IsNullOrEmpty(urlParts(3)) Then
			Return New Tuple(Of String, String)(url, "/")
		End If
		Dim serverUrl As String = String.Join(New String(_urlSeparator), urlParts, 0, 3)
		Dim serverRelativeUrl As String = $"/{String.Join(New String(_urlSeparator), urlParts, 3, urlParts.Length - 3)}"
		Return New Tuple(Of String, String)(serverUrl, serverRelativeUrl)
	End Function

	''' <summary>
	''' Gets the server relative URL from a URL to a SharePoint document.
	''' </summary>
	''' <param name="url">The URL input (of a file or folder).</param>
	''' <returns>The server relative URL on success; otherwise an empty string.</returns>
	Public Shared Function GetServerRelativeUrlFromUrl(url As String) As String
		Return GetServerRelativeUrlComponents(url).Item2
	End Function

	''' <summary>
	''' Gets the Server URL from a URL.
	''' </summary>
	''' <param name="url">URL from which to obtain the Server URL.</param>
	''' <returns>The Server URL or <c>Empty</c> if <paramref name="url"/> was <c>Empty</c>.</returns>
	Public Shared Function GetServerUrlFromUrl(url As String) As String
		Return GetServerRelativeUrlComponents(url).Item1
	End Function

	''' <summary>
	''' <para>Escapes characters in a url component that could lead to errors if not escaped.  For safety, it is recommended
	''' you call <see cref="EscapeAndEncodeUrlComponent"/> to escape and encode the value in one function call to be the
	''' safest.  After escaping the value, it should be encoded for use in a url.</para>
	''' <para>This method should be used sparingly because it does not encode values for use in a Url.</para>
	''' </summary>
	''' <param name="urlComponent">The value of the component to escape.</param>
	''' <returns>The escaped, but not encoded urlComponent.</returns>
	Public Shared Function EscapeReservedUrlComponentCharacters(urlComponent As String) As String
		'Have to Replace the apostrophes in the urlComponent with a ''
		Return urlComponent.Replace("'", "''")
	End Function

	''' <summary>
	''' <para>Escapes and encodes characters that appear in a url component.  This serves as a replacement to the now deprecated
	''' <see cref="HttpUtility.UrlPathEncode"/> that was causing problems because it encodes a percent sign incorrectly.</para>
	''' </summary>
	''' <param name="urlComponent">An individual piece of a url such as a url's container url or leaf value (e.g. in http://contoso/hello/there, /hello is a container path and there is the leaf value).</param>
	''' <returns><paramref name="urlComponent"/> with specific characters escaped and encoded.</returns>
	Public Shared Function EscapeAndEncodeUrlComponent(urlComponent As String) As String
		Return Uri.EscapeDataString(EscapeReservedUrlComponentCharacters(urlComponent))
	End Function

	''' <summary>
	''' <para>Escapes and encodes parts of a url to make the url safe.  See <see cref="EscapeAndEncodeUrlComponent"/> for more details about this function</para>
	''' <para>Note that this function will automatically replace escaped forward slashes ("%2F" will become "/") so that folder and file
	''' names will not become encoded in url components.</para>
	''' </summary>
	''' <param name="urlComponent">A url component such as a file name or folder name.</param>
	''' <returns>The Url Component escaped, encoded, and with no encoded forward slashes.</returns>
	Public Shared Function EscapeAndEncodeServerRelativeUrlComponent(urlComponent As String) As String
		Dim url As String = EscapeAndEncodeUrlComponent(urlComponent)

		Return ReplaceEscapeCharacters(url, New String() {"/"})
	End Function

	''' <summary>
	''' Escapes the protocol of a URL string but retains the protocol.
	''' </summary>
	''' <param name="url">URL string to process</param>
	''' <returns>Escaped protocol string</returns>
	Public Shared Function EscapeUriReservedCharacters(url As String) As String

		Dim urlParts As String() = url.Split(New String() {"://"}, StringSplitOptions.None)
		Dim protocol As String = urlParts(0)
		Dim urlPathParts As String
		If urlParts.Length > 1 Then
			urlPathParts = String.Join("://", urlParts, 1, urlParts.Length - 1)
		Else
			protocol = ""
			urlPathParts = url
		End If

		Dim characters As New List(Of String)
		For i As Integer = 0 To urlPathParts.Length - 1
			Dim iCharacter As String = urlPathParts.Substring(i, 1)
			If _uriReservedCharSet.Any(Function(c) iCharacter = c) Then
				iCharacter = Uri.EscapeDataString(iCharacter)
			End If
			characters.Add(iCharacter)
		Next

		Dim result As String = String.Join("", characters)

		If Not String.IsNullOrWhiteSpace(protocol) Then
			Return $"{protocol}{"://"}{result}"
		End If

		Return result
	End Function

	''' <summary>
	''' <para>Replaces the Escape Characters with the appropriate characters.  Generally, 
	''' if a given character (e.g. a "/" or "(") is escaped before it is encoded, one
	''' would replace escaped and encoded enterpath with the freshly escaped but not 
	''' encoded character.</para>
	''' <example>"Some%20Site%2FSomeFolder" and a "/" would be replaces with "Some%20Site/SomeFolder"</example>
	''' </summary>
	''' <param name="urlComponent">A url to replace characters within.</param>
	''' <param name="charactersToReplace">The characters to replace that have been encoded and escaped.  Generally commonly encoded</param>
	''' <returns></returns>
	Private Shared Function ReplaceEscapeCharacters(urlComponent As String, charactersToReplace As IEnumerable(Of String)) As String
		For Each iCharacter As String In charactersToReplace
			Dim iEscapedString As String = Uri.EscapeDataString(iCharacter)

			urlComponent = urlComponent.Replace(iEscapedString, iCharacter)
		Next iCharacter

		Return urlComponent
	End Function

	''' <summary>
	''' Attempts to create a <see cref="Uri"/> from a Url string after escaping and encoding particular characters.
	''' </summary>
	''' <param name="url">Url to create the <see cref="Uri"/> object. Should be a server relative Url.  If a server Url is provided, the function will instead return the bare url.</param>
	''' <returns>Unescaped, unencoded server relative path from. If the path is a full url, it will return the path it is given.</returns>
	Public Shared Function CreateUri(url As String) As Uri
		If String.IsNullOrWhiteSpace(url) Then
			Trace.WriteError("Could not create a Uri from empty url.")
			Return Nothing
		End If
		' Urls not recognised by ServerUtils.Is365 are decoded and passed to Uri whole, with
		' no per-segment encoding.
		If Not ServerUtils.Is365(url) Then
			Dim result As Uri = Nothing
			If Not Uri.TryCreate(Decode(url), UriKind.Absolute, result) Then
				Trace.WriteError($"Could not create a Uri from {url}.")
			End If
			Return result
		End If

		Dim urlComponents As Tuple(Of String, String) = UrlUtility.GetServerRelativeUrlComponents(url)

		Dim serverUrl As String = urlComponents.Item1
		Dim serverRelativePath As String = urlComponents.Item2

		' Server-relative or malformed input has no server part. In that case this returns
		' Nothing rather than building a relative Uri.
		If String.IsNullOrWhiteSpace(serverUrl) Then
			Trace.WriteError($"Could not create a Uri from {url}. GetServerRelativeUrlComponents returned an empty string for the ServerUrl component.")
			Return Nothing
		End If

		' Only the path is encoded segment by segment. The scheme, host and any port come from
		' serverUrl as they are.
		Return New UriBuilder(serverUrl) With {.Path = EncodeUrlComponents(serverRelativePath)}.Uri
	End Function

	''' <summary>
	''' Attempts to create a <see cref="Uri"/> from a Url string after escaping and encoding particular characters.
	''' </summary>
	''' <param name="url">Url to create the <see cref="Uri"/> object. Should be a server relative Url.</param>
	''' <param name="uri">Output <see cref="Uri"/> object.</param>
	''' <returns>True if a Uri is successfully created.  False otherwise</returns>
	''' <seealso cref="Uri"/>
	Public Shared Function TryCreateUri(url As String, ByRef uri As Uri) As Boolean
		' True exactly when CreateUri returned an object.
		uri = CreateUri(url)
		Return uri IsNot Nothing
	End Function

	''' <summary>
	''' Gets an encoded absolute url from a path.
	''' </summary>
	''' <param name="url"></param>
	''' <returns></returns>
	Public Shared Function CreateEncodedAbsoluteUri(url As String) As String
		Dim uri As Uri = CreateUri(url)
		' Callers must pass a url that CreateUri can resolve, because a Nothing result is not
		' handled here.
		Return uri.AbsoluteUri
	End Function

	''' <summary>
	''' Escapes the components of a Server Relative Url.  Implementation can likely be replaced by
	''' a Uri Builder.
	''' </summary>
	''' <param name="serverRelativePath">Server relative url to be encoded.</param>
	''' <returns>Encoded version of <paramref name="serverRelativePath"/>.</returns>
	Public Shared Function EncodeUrlComponents(serverRelativePath As String) As String
		' Nothing, an empty string and "/" are returned unchanged.
		If String.IsNullOrEmpty(serverRelativePath) OrElse serverRelativePath = "/" Then
			Return serverRelativePath
		End If
		' Each segment is escaped separately, so "/" stays a separator. An existing "%"
		' becomes "%25", so the input must already be decoded. For example, "/sites/my
		' docs/a#1.docx" gives "/sites/my%20docs/a%231.docx".
		Dim urlComponents As String() = serverRelativePath.Split(_urlSeparator, StringSplitOptions.None)

		For i As Integer = 0 To urlComponents.Length - 1
			urlComponents(i) = Uri.EscapeDataString(urlComponents(i))
		Next
		serverRelativePath = String.Join("/", urlComponents)
		Return serverRelativePath
	End Function

	''' <summary>
	''' Gets the string from a uri without any additional encoding and removes any trailing
	''' forward slashes.
	''' </summary>
	''' <param name="uri">Uri object to convert to string</param>
	''' <returns>String from uri without additional encoding</returns>
	Public Shared Function GetUriString(uri As Uri) As String
		If uri Is Nothing Then Return String.Empty
		Return uri.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped).TrimEnd(_urlSeparator) & uri.LocalPath
	End Function

	''' <summary>
	''' Converts the ProtocolHandlerUri to a standard URL Uri that a browser or web client can open
	''' The protocol handler Uri must be escaped because inappropriate characters will not open correctly.
	''' </summary>
	''' <param name="uri">Uri string to decode if it is dmf:http or dmfs:https</param>
	''' <returns>String unaltered, or the de-escaped and decoded url string</returns>
	Public Shared Function ConvertProtocolHandlerUriToUrl(uri As String) As String
		' Strings of four characters or fewer are too short to carry a "dmf:" prefix and
		' anything after it.
		If String.IsNullOrWhiteSpace(uri) OrElse uri.Length <= 4 Then
			Return uri
		End If
		Dim result As String
		If uri.StartsWith("dmf://https://", StringComparison.OrdinalIgnoreCase) OrElse uri.StartsWith("dmf://http://", StringComparison.OrdinalIgnoreCase) Then
			result = System.Uri.UnescapeDataString(uri.Substring(6))
		ElseIf uri.StartsWith("dmf:https://", StringComparison.OrdinalIgnoreCase) OrElse uri.StartsWith("dmf:http://", StringComparison.OrdinalIgnoreCase) Then
			' Substring(4) strips "dmf:" and keeps the embedded scheme.
			result = System.Uri.UnescapeDataString(uri.Substring(4))
		ElseIf uri.StartsWith("dmfs://", StringComparison.OrdinalIgnoreCase) AndAlso uri.Length > 7 Then
			result = $"https://{System.Uri.UnescapeDataString(uri.Substring(7))}"
		ElseIf uri.StartsWith("dmf://", StringComparison.OrdinalIgnoreCase) AndAlso uri.Length > 6 Then
			result = $"http://{System.Uri.UnescapeDataString(uri.Substring(6))}"
		Else
			result = uri
		End If
		Return result
	End Function

	''' <summary>
	''' Converts the Url to a DMF Protocol Handler URL.  dmfs: for https and dmf: for http.
	''' The URL Uri must be escaped because inappropriate characters will not open correctly.
	''' Currently, this function converts https to dmfs and any other text to dmf.
	''' </summary>
	''' <param name="url">URL string to Encode</param>
	''' <returns>String that is now an Escaped DMF URI</returns>
	Public Shared Function ConvertUrlToProtocolHandlerUri(url As String) As String
		If String.IsNullOrWhiteSpace(url) OrElse url.Length <= 7 Then
			Return url
		End If
		If IsUriADmfProtocolLink(url) Then
			' Sometimes a URL can already be ENCODED.
			' In that convert it back to a regular URL and then re-encode it.
			Dim plainUrl As String = ConvertProtocolHandlerUriToUrl(url)
			Dim schemeEnd As Integer = plainUrl.IndexOf("://", StringComparison.Ordinal)
			url = If(schemeEnd < 0, EncodeUrlComponents(plainUrl), plainUrl.Substring(0, schemeEnd + 3) & EncodeUrlComponents(plainUrl.Substring(schemeEnd + 3)))
		End If
		Return If(url.StartsWith("https", StringComparison.OrdinalIgnoreCase), $"dmfs://{url.Substring(8)}", $"dmf://{url.Substring(7)}")
	End Function

	''' <summary>
	''' Tests to see if argument is a DMF Protocol URI string, meaning that VSTO can handle the URI string.
	''' </summary>
	''' <param name="uri">Uri string to be tested</param>
	''' <returns>True if the string is a DMF protocol handler uri</returns>
	Public Shared Function IsUriADmfProtocolLink(uri As String) As Boolean
		If String.IsNullOrWhiteSpace(uri) OrElse uri.Length <= 4 Then
			Return False
		End If
		' Only the prefix is checked, case-insensitively. Whatever follows it is not
		' validated.
		If uri.StartsWith("dmf:", StringComparison.OrdinalIgnoreCase) OrElse uri.StartsWith("dmfs:", StringComparison.OrdinalIgnoreCase) Then
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' Gets the maximum possible url length based on the server type.
	''' See: https://support.office.com/en-us/article/Invalid-file-names-and-file-types-in-OneDrive-OneDrive-for-Business-and-SharePoint-64883a5d-228e-48f5-b3d2-eb39e07630fa
	''' </summary>
	''' <param name="buildType"></param>
	Public Shared Function GetMaxUrlLengthForServerType(buildType As ServerBuildType) As Integer
		' SharePoint Online gets 400 characters; every other build type gets 260.
		Select Case buildType
			Case ServerBuildType.SPOnline
				Return 400
			Case Else
				Return 260
		End Select
	End Function

	''' <summary>
	''' Determines if the provided url is too long be used by a function.
	''' </summary>
	''' <param name="url">Url to test.</param>
	''' <returns>True if is too long as determined by <see cref="UrlIsWithinLimits"/>; otherwise false.</returns>
	Public Shared Function UrlTooLong(url As String) As Boolean
		Return Not UrlIsWithinLimits(url)
	End Function

	''' <summary>
	''' Determines whether if the specified Url does not exceed the maximum possible path and file
	''' name lengths.
	''' </summary>
	''' <param name="url">Url from which to calculate the lengths within the specified url.</param>
	''' <returns>.<c>True</c> if the path and leaf values of the given url are
	''' shorter than  the maximum path and file name lengths respectively;
	''' otherwise <c>False</c>. Returns <c>False</c> for <c>Empty</c> or
	''' null Urls.</returns>
	Public Shared Function UrlIsWithinLimits(url As String) As Boolean
		If String.IsNullOrWhiteSpace(url) Then
			Return False
		End If

		' Determine the max url length based on the server type.
		Dim maxUrlLength = GetMaxUrlLengthForServerType(ServerCollection.GetServerBuildType(url))

		' Confirm the url itself is within the limits.
		If url.Length > maxUrlLength Then
			Return False
		End If

		' Check the length of the filename (leaf value) portion of the url.
		Dim pathLeaf = GetContainerUrlAndLeafComponents(url)

		' Get maximum length of the filename, including the extension, from the container path.
		Dim maxFilenameLength = DMFStringProcessing.GetMaxFilenameLength(pathLeaf.Item1)

		' A leaf exactly at the limit passes. A url ending in "/" has an empty leaf, which
		' always passes this check.
		Return pathLeaf.Item2.Length <= maxFilenameLength
	End Function
End Class
