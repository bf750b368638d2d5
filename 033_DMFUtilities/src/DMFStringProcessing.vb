' Shared string helpers for file names, site URLs, list values and XML tags, with no instance
' state. The core is ReplaceInvalidCharacters: every Remove/Replace…Characters overload narrows
' its arguments and ends there, relying on the forbidden-character tables and the private
' TrimStartLoop and TrimEndLoop. The site-URL helpers share GetRootServer, which recognises the
' ServerDummyTerminal prefix that GetMyServerDummy adds, so the two round-trip. The length helpers
' combine a server build type lookup with the URL limits from UrlUtility.
Imports System.Globalization
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml

Imports RallaVik.DMF.ServiceTypes

Public Class DMFStringProcessing

    ''' <summary>
    ''' Nine characters Windows rejects in file names; ReplaceInvalidCharacters removes them in
    ''' every mode.
    ''' </summary>
    Public Shared ReadOnly WindowsSystemForbiddenFilenameCharacters As String() = {"""",
                                                                                  "*",
                                                                                  ":",
                                                                                  "<",
                                                                                  ">",
                                                                                  "?",
                                                                                  "/",
                                                                                  "\",
                                                                                  "|"}

    ''' <summary>
    ''' Assigns the same array reference, so the 365 list is exactly the Windows list, and a change
    ''' to either array's elements shows in both.
    ''' </summary>
    Public Shared ReadOnly Office365ForbiddenFilenameCharacters As String() = WindowsSystemForbiddenFilenameCharacters

    ''' <summary>
    ''' Union keeps the nine base characters first and adds six more without duplicates, giving
    ''' fifteen. This table is used only when strict removal applies.
    ''' </summary>
    Public Shared ReadOnly OnPremForbiddenFilenameCharacters As String() = Office365ForbiddenFilenameCharacters.Union({
                                                                                                                        "~",
                                                                                                                        "#",
                                                                                                                        "%",
                                                                                                                        "&",
                                                                                                                        "{",
                                                                                                                        "}"}).ToArray

    ''' <summary>
    ''' Returns the text before the first dot: "16.0.4266" gives "16". The invariant decimal
    ''' separator is always ".", so the fallback runs only when no dot exists, and then the whole
    ''' string comes back ("7" gives "7").
    ''' </summary>
    Public Shared Function GetMajorVersion(ByVal version As String) As String
        Dim br As String
        Dim index As Integer = version.IndexOf(CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator, StringComparison.Ordinal)

        If index >= 0 Then
            br = version.Substring(0, index)
        Else
            index = version.IndexOf(".".ToCharArray(), StringComparison.Ordinal)
            br = If(index >= 0, version.Substring(0, index), version)
        End If

        Return br
    End Function

    ''' <summary>
    ''' Finds the last period with 1-based InStr, starting at position 2 so a leading dot is not
    ''' taken as a suffix. "a.b.txt" finds periods at 2 and 4 and returns "a.b"; ".cfg" and "readme"
    ''' come back unchanged.
    ''' </summary>
    Public Shared Function RemoveFileSuffix(ByVal sFile As String) As String
        Dim sChar As Short
        Dim sLastPeriod As Short

        sChar = InStr(2, sFile, ".", CompareMethod.Text)

        If sChar <> 0 Then 'if we found a period
            Do While sChar <> 0
                sLastPeriod = sChar
                sChar = InStr(sChar + 1, sFile, ".", CompareMethod.Text)
            Loop
            sFile = Left(sFile, sLastPeriod - 1)
            Return sFile
        Else
            Return sFile
        End If
    End Function

    Public Shared Function GetPathAuthority(ByVal path As String) As String
        If IsNothing(path) OrElse path.Trim = String.Empty Then
            Return String.Empty
        End If

        Return New Uri(path).GetLeftPart(UriPartial.Authority)
    End Function

    ''' <summary>
    ''' The host, with the port when it is not the scheme's default: "https://a:8443/b" gives "a:8443".
    ''' </summary>
    Public Shared Function GetPathHostPort(ByVal path As String) As String
        If IsNothing(path) OrElse path.Trim = String.Empty Then
            Return String.Empty
        End If

        Return New Uri(path).Authority
    End Function

    Public Shared Function GetDecodedUrl(path As String) As String
        Return HttpUtility.UrlDecode(path)
    End Function

    Private Shared Function GetRootServer(ByVal sSite As String) As String
        On Error Resume Next
        Dim sPosition As Short
        If Left(sSite, Len(DMFStringTerminals.ServerDummyTerminal())) = DMFStringTerminals.ServerDummyTerminal() Then
            Return Right(sSite, Len(sSite) - Len(DMFStringTerminals.ServerDummyTerminal()))
        End If

        sPosition = InStr(1, sSite, "//", CompareMethod.Text)
        sPosition = CShort(sPosition + 2)
        sPosition = InStr(sPosition, sSite, "/", CompareMethod.Text)

        If sPosition = 0 Then
            Return sSite
        Else
            Return Left(sSite, sPosition - 1)
        End If
    End Function

    Public Shared Function GetSubSiteForListPurposes(ByVal sSite As String) As String
        On Error Resume Next
        If sSite = GetRootServer(sSite) Then
            Return ""
        Else
            Return Replace(sSite, GetRootServer(sSite) & "/", "")
        End If
    End Function

    ''' <summary>
    ''' Backslash, angle brackets and both quote marks become percent escapes, but "&amp;" becomes
    ''' the word "and", so the original ampersand cannot be recovered.
    ''' </summary>
    Public Shared Function ListContentEncode(ByVal sInput As String) As String
        On Error Resume Next
        Dim sTmp As String
        sTmp = sInput
        sTmp = Replace(sTmp, "\", "%5C")
        sTmp = Replace(sTmp, "&", "and")
        sTmp = Replace(sTmp, "<", "%3C")
        sTmp = Replace(sTmp, ">", "%3E")
        sTmp = Replace(sTmp, """", "%22")
        sTmp = Replace(sTmp, "'", "%27")

        Return sTmp

    End Function


    ''' <summary>
    ''' Decodes _xHHHH_ tokens only for the listed punctuation and the space. Replace compares
    ''' case-sensitively, so uppercase-hex forms such as "_x002A_" and unlisted tokens are left as
    ''' they are.
    ''' </summary>
    Public Shared Function SpecialLowDecode(ByVal sInput As String) As String

        sInput = Replace(sInput, "_x0020_", " ")
        sInput = Replace(sInput, "_x002a_", "*")


        sInput = Replace(sInput, "_x003c_", "<")
        sInput = Replace(sInput, "_x003e_", ">")
        sInput = Replace(sInput, "_x003f_", "?")

        sInput = Replace(sInput, "_x002f_", "/")
        sInput = Replace(sInput, "_x0027_", "'")

        sInput = Replace(sInput, "_x0022_", Chr(34))
        sInput = Replace(sInput, "_x003a_", ":")
        sInput = Replace(sInput, "_x003b_", ";")
        sInput = Replace(sInput, "_x007b_", "{")
        sInput = Replace(sInput, "_x007d_", "}")
        sInput = Replace(sInput, "_x0028_", "(")
        sInput = Replace(sInput, "_x0029_", ")")
        sInput = Replace(sInput, "_x0026_", "&")
        sInput = Replace(sInput, "_x005e_", "^")
        sInput = Replace(sInput, "_x0025_", "%")
        sInput = Replace(sInput, "_x0024_", "$")
        sInput = Replace(sInput, "_x0023_", "#")
        sInput = Replace(sInput, "_x0040_", "@")
        sInput = Replace(sInput, "_x002e_", ".")
        sInput = Replace(sInput, "_x002c_", ",")
        sInput = Replace(sInput, "_x0021_", "!")
        sInput = Replace(sInput, "_x007e_", "~")
        sInput = Replace(sInput, "_x0060_", "`")
        sInput = Replace(sInput, "_x002d_", "-")
        sInput = Replace(sInput, "_x002b_", "+")
        sInput = Replace(sInput, "_x003d_", "=")
        sInput = Replace(sInput, "_x007c_", "|")
        sInput = Replace(sInput, "_x005c_", "\")

        Return sInput
    End Function

    ''' <summary>
    ''' Strips every leading and trailing dot: "..a.b.." gives "a.b", and inner dots stay.
    ''' </summary>
    Public Shared Function TrimDotsFromStartAndEndOfFileName(ByVal sFilename As String) As String

        sFilename = DMFStringProcessing.TrimEndLoop(sFilename, ".")

        sFilename = DMFStringProcessing.TrimStartLoop(sFilename, ".")

        Return sFilename

    End Function

    ''' <summary>
    ''' Lenient mode removes the nine base characters, turns tabs and line breaks into spaces and
    ''' trims trailing dots and spaces. It keeps the six extra characters and any leading dots.
    ''' </summary>
    Public Shared Function RemoveInvalidAttachmentCharacters(ByVal sInputString As String) As String
        Return ReplaceInvalidCharacters(sInputString,
                                        is365:=True,
                                        useStrictRemoval:=False,
                                        replacementChar:=String.Empty)
    End Function

    Public Shared Function ReplaceInvalidAttachmentCharacters(ByVal sInputString As String, replacementChar As String) As String
        Return ReplaceInvalidCharacters(sInputString,
                                        is365:=True,
                                        useStrictRemoval:=False,
                                        replacementChar:=replacementChar)
    End Function

    ''' <summary>
    ''' Strict non-365 mode removes all fifteen characters, collapses dot runs and trims both ends.
    ''' </summary>
    Public Shared Function RemoveInvalidCharacters(ByVal sInputString As String) As String
        Return RemoveInvalidCharacters(sInputString, is365:=False, useStrictRemoval:=True)
    End Function

    ''' <summary>
    ''' useStrictRemoval is always True here, so the result is the same for any server.
    ''' </summary>
    <Obsolete("Older existing method to remove invalid characters, which does not consider Office 365 unique characters. Suggest using RemoveInvalidCharacters(ByVal sInputString As String) if Server may be nullOr RemoveInvalidCharacters(ByVal sInputString As String, server As Server, useStrictRemoval As Boolean) instead", False)>
    Public Shared Function RemoveInvalidCharacters(ByVal sInputString As String, server As Server) As String
        Return RemoveInvalidCharacters(sInputString, server, useStrictRemoval:=True)
    End Function

    ''' <summary>
    ''' is365 is True only when a server is given and its nullable Is365 holds True. A null server
    ''' also forces strict removal, so the lenient pass runs only for a known 365 server with
    ''' useStrictRemoval False.
    ''' </summary>
    Public Shared Function RemoveInvalidCharacters(ByVal sInputString As String, server As Server, useStrictRemoval As Boolean) As String
        Dim is365 As Boolean = If(server IsNot Nothing AndAlso server.Is365.HasValue,
                                  server.Is365.Value,
                                  False)

        useStrictRemoval = useStrictRemoval OrElse server Is Nothing

        Return RemoveInvalidCharacters(sInputString, is365, useStrictRemoval)
    End Function

    Public Shared Function RemoveInvalidCharacters(ByVal sInputString As String, is365 As Boolean, useStrictRemoval As Boolean) As String
        Return ReplaceInvalidCharacters(sInputString, is365, useStrictRemoval, replacementChar:="")
    End Function

    ''' <summary>
    ''' Null, empty or whitespace-only input returns "". Replacements follow table order, and a
    ''' replacement equal to a forbidden character is deleted when that character's turn comes. With
    ''' ":" as the replacement, "a*b" becomes "a:b" at the "*" step and then "ab" at the ":" step.
    ''' </summary>
    Public Shared Function ReplaceInvalidCharacters(ByVal sInputString As String, is365 As Boolean, useStrictRemoval As Boolean, replacementChar As String) As String
        If String.IsNullOrWhiteSpace(sInputString) Then
            Return String.Empty
        End If

        Dim sTmp As String
        sTmp = sInputString

        'It appears that patterns are incorrectly handled by the Replace function, even when ReplacementChar is empty string:
        'Question about VB.NET String.Replace, .Trim etc --> https://social.msdn.microsoft.com/Forums/en-US/6f95a83b-67cc-4d99-8cfd-5b8bbc622657/question-about-vbnet-stringreplace-trim-etc?forum=vbgeneral
        'Replace() Converts Wildcards to Literal Characters? --> https://stackoverflow.com/questions/27068663/replace-converts-wildcards-to-literal-characters

        For Each forbiddenChar In Office365ForbiddenFilenameCharacters
            Dim newChar = If(forbiddenChar <> replacementChar, replacementChar, String.Empty)
            sTmp = sTmp.Replace(forbiddenChar, newChar)
        Next

        ' Each tab, line feed or carriage return becomes one space, so a CR LF pair turns into two
        ' spaces.
        sTmp = Regex.Replace(sTmp, "\t|\n|\r", " ")

        If (Not is365) OrElse useStrictRemoval Then
            For Each forbiddenChar In OnPremForbiddenFilenameCharacters
                Dim newChar = If(forbiddenChar <> replacementChar, replacementChar, String.Empty)

                sTmp = sTmp.Replace(forbiddenChar, newChar)
            Next

            ' Collapses any run of dots to one: "a...b" becomes "a..b" after one Replace and "a.b"
            ' after the next.
            While sTmp.IndexOf("..", StringComparison.OrdinalIgnoreCase) >= 0
                sTmp = sTmp.Replace("..", ".")
            End While

            ' Dots are trimmed before spaces, so " .a" loses only its space and keeps the dot,
            ' giving ".a".
            sTmp = DMFStringProcessing.TrimStartLoop(sTmp, ".")

            sTmp = DMFStringProcessing.TrimStartLoop(sTmp, " ")
        End If

        ' This trailing trim runs in both modes. Because dots go first, "a. " ends as "a.".
        sTmp = DMFStringProcessing.TrimEndLoop(sTmp, ".")

        sTmp = DMFStringProcessing.TrimEndLoop(sTmp, " ")

        Return sTmp
    End Function


    ''' <summary>
    ''' Every caller shown passes a one-character string, which TrimStart receives as a character,
    ''' so it strips every leading copy at once. The loop stops once the text no longer starts with
    ''' it, including when the text becomes empty.
    ''' </summary>
    Private Shared Function TrimStartLoop(ByVal target As String, remove As String) As String

        While target.StartsWith(remove, StringComparison.OrdinalIgnoreCase)

            target = target.TrimStart(remove)
        End While

        Return target

    End Function

    Private Shared Function TrimEndLoop(ByVal target As String, remove As String) As String

        While target.EndsWith(remove, StringComparison.OrdinalIgnoreCase)

            target = target.TrimEnd(remove)
        End While

        Return target

    End Function

    ''' <summary>
    ''' Deletes, rather than decodes, the escapes for ' " &gt; &lt; and \ that ListContentEncode and
    ''' HTMLEncode produce. "%26" and "%20" stay, and matching is case-sensitive, so lowercase "%3e"
    ''' stays too.
    ''' </summary>
    Public Shared Function StripOutHTMLEncoding(ByVal sEmailActor As String) As String
        sEmailActor = Replace(sEmailActor, "%27", "")
        sEmailActor = Replace(sEmailActor, "%22", "")
        sEmailActor = Replace(sEmailActor, "%3E", "")
        sEmailActor = Replace(sEmailActor, "%3C", "")

        sEmailActor = Replace(sEmailActor, "%5C", "")

        Return sEmailActor

    End Function

    ''' <summary>
    ''' Produces percent escapes, not HTML entities. Unlike ListContentEncode, "&amp;" becomes "%26"
    ''' and a space becomes "%20"; "%" itself is not escaped.
    ''' </summary>
    Public Shared Function HTMLEncode(ByVal sInput As String) As String
        On Error Resume Next
        Dim sTmp As String
        sTmp = sInput
        sTmp = Replace(sTmp, "\", "%5C")
        sTmp = Replace(sTmp, "&", "%26")
        sTmp = Replace(sTmp, "<", "%3C")
        sTmp = Replace(sTmp, ">", "%3E")
        sTmp = Replace(sTmp, """" & "", "%22")
        sTmp = Replace(sTmp, " ", "%20")
        sTmp = Replace(sTmp, "'", "%27")

        Return sTmp
    End Function

    ''' <summary>
    ''' "report.docx" gives "docx"; a name without an extension gives "".
    ''' </summary>
    Public Shared Function GetFileExtension(ByVal sFilename As String) As String
        Return System.IO.Path.GetExtension(sFilename).Replace(".", "")
    End Function

    ''' <summary>
    ''' Any exception returns the input unchanged. Lookup values are split on "#" and the
    ''' odd-indexed pieces are joined, each after a space. "1;#Alpha;#2;#Beta" splits into "1;",
    ''' "Alpha;", "2;", "Beta" and returns " Alpha; Beta"; input with no "#" comes back as is.
    ''' </summary>
    Public Shared Function FormatAttribute(value As String, islookup As Boolean, isUrl As Boolean) As String

        Try
            If islookup Then
                Dim s() As String = Regex.Split(value, "#")
                Dim terms As String = String.Empty
                If s.Count > 1 Then
                    For j As Integer = 0 To s.GetLength(0) - 1
                        Dim part As String = s(j)
                        'Terms use odd entries
                        If (j + 1) Mod 2 = 0 Then
                            terms &= Convert.ToString(" ") & part
                        End If
                    Next j
                    Return terms
                Else
                    Return value
                End If
            Else

                If isUrl Then

                    Dim url As String = value
                    If url.IndexOf(", ", StringComparison.OrdinalIgnoreCase) > 0 Then
                        url = url.Substring(0, url.IndexOf(", ", StringComparison.OrdinalIgnoreCase))
                    End If

                    If url.Trim = "," Then
                        url = String.Empty
                    End If

                    Return url
                Else

                    ' Other values keep only the text after the first ";#": "3;#Gamma" gives
                    ' "Gamma".
                    If value.Contains(";#") Then
                        Return value.Substring(value.IndexOf(";#", StringComparison.OrdinalIgnoreCase) + 2)
                    Else
                        Return value
                    End If


                End If
            End If

        Catch ex2 As Exception
            Return value

        End Try

    End Function

    ''' <summary>
    ''' Prefixes the marker to the child's root server. GetRootServer strips that marker again, so
    ''' passing the result back to it yields the root.
    ''' </summary>
    Public Shared Function GetMyServerDummy(ByVal sChildSite As String) As String

        Return DMFStringTerminals.ServerDummyTerminal() & GetRootServer(sChildSite)
    End Function

    Public Shared Function GetChildNiceName(ByVal sParent As String, ByVal sChild As String) As String

        Return Replace(sChild, sParent & "/", "")
    End Function

    ''' <summary>
    ''' The String overload catches its own parse failures, so this catch sees only a tag that CStr
    ''' cannot convert. It logs the error and returns Nothing.
    ''' </summary>
    Public Shared Function ConvertTagIntoXMLNode(ByVal sTag As Object) As XmlNode
        Try
            Return ConvertTagIntoXMLNode(CStr(sTag))
        Catch ex As Exception

            Trace.WriteError("ConvertTagIntoXMLNode" & Environment.NewLine _
                     & CStr(Err.Number) & Environment.NewLine _
                    & Err.Description & Environment.NewLine _
                    & "Tag couldn't be converted into string ")

            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Wrapping the tag in &lt;doc&gt; lets a bare fragment parse, and the wrapper's first child is
    ''' returned. "&lt;a/&gt;&lt;b/&gt;" yields only &lt;a/&gt;, leading text yields a text node,
    ''' and an empty tag yields Nothing without logging. Malformed markup is logged and returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function ConvertTagIntoXMLNode(ByVal sTag As String) As XmlNode
        Try
            Dim xd As New Xml.XmlDocument

            xd.LoadXml("<doc>" & sTag & "</doc>")
            Return xd.ChildNodes(0).ChildNodes(0)
        Catch ex As Exception

            Trace.WriteError("ConvertTagIntoXMLNode" & Environment.NewLine _
                & CStr(Err.Number) & Environment.NewLine _
                & Err.Description & Environment.NewLine _
                & "Tag couldn't be converted into XML Node --> Tag '" & sTag & "'")

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Takes the file name part and cuts off the extension's length: "C:\d\report.final.docx" gives
    ''' "report.final". The ByRef argument is not changed.
    ''' </summary>
    Public Shared Function GetFilenameWithoutExtension(ByRef sFilename As String) As String
        Return System.IO.Path.GetFileName(sFilename).Substring(0, System.IO.Path.GetFileName(sFilename).Length - System.IO.Path.GetExtension(sFilename).Length)
    End Function

    ''' <summary>
    ''' TrimEnd and TrimStart strip every slash at the joint, so "a//" and "/b" join as "a/b"; an
    ''' empty first argument gives "/b".
    ''' </summary>
    Public Shared Function JoinPaths(arg1 As String, arg2 As String) As String

        'paths should not end and start with '/' character when joined manually with a `&`
        arg1 = arg1.TrimEnd("/")

        arg2 = arg2.TrimStart("/")

        Return arg1 & "/" & arg2

    End Function

    ''' <summary>
    ''' Determine a maximum length for a given filename that when combined with the given container url does not exceed MaxUrlLength for Server Type.
    ''' </summary>
    ''' <param name="containerUrl">A container url (list, library or folder) to check max filename length within</param>
    ''' <returns></returns>
    Public Shared Function GetMaxFilenameLength(containerUrl As String) As Integer

        'paths should not end and start with '/' character when joined manually with a `&`
        containerUrl = containerUrl?.TrimEnd("/")

        ' A blank URL returns the URL limit for None, not a filename limit.
        If String.IsNullOrWhiteSpace(containerUrl) Then
            Return UrlUtility.GetMaxUrlLengthForServerType(ServerBuildType.None)
        End If

        Dim buildType = ServerCollection.GetServerBuildType(containerUrl)

        Dim maxUrlLength = UrlUtility.GetMaxUrlLengthForServerType(buildType)

        Dim serverRelativeUrl = UrlUtility.GetServerRelativeUrlFromUrl(containerUrl)

        ' The room left for the file name is the build type's URL limit minus the length of the
        ' container's server-relative URL.
        Dim maxFileLength = maxUrlLength - serverRelativeUrl.Length

        Dim maxFilenameLength = GetMaxFilenameLengthForServerType(buildType)

        ' The smaller of that room and the build type's filename cap wins. With 300 characters of
        ' room against a 255 cap the result is 255; with 100 it is 100.
        Return If(maxFileLength > maxFilenameLength, maxFilenameLength, maxFileLength)

    End Function

    ''' <summary>
    ''' Determine a maximum length for a filename for a specific `ServerBuildType`.
    ''' </summary>
    ''' <param name="buildType"></param>
    ''' <returns></returns>
    Public Shared Function GetMaxFilenameLengthForServerType(buildType As ServerBuildType) As Integer

        Select Case buildType
            Case ServerBuildType.SPOnline
                Return 255
            Case ServerBuildType.SP2016
                Return 255
            Case ServerBuildType.SP2013

                Return 255
            ' None and any other build type fall back to 128.
            Case Else

                Return 128
        End Select

    End Function

    ''' <summary>
    ''' Determine a maximum length of a filename for a process that when opened will avoid errors due to MaxUrlLength.
    ''' </summary>
    ''' <param name="processName">The name of the process that will open the file.</param>
    ''' <returns></returns>
    Public Shared Function GetMaxFilenameLengthForProcess(processName As String) As Integer
        ' ToUpperInvariant makes the match case-insensitive, and a Nothing name stays Nothing and
        ' falls to Case Else, giving 255. Names must match exactly, so "WINWORD.EXE" also gets
        ' 255.
        Dim pNameUpper = processName?.ToUpperInvariant

        Select Case pNameUpper
            Case "WINWORD"
                Return 223
            Case "EXCEL"
                Return 202
            Case "POWERPNT"
                Return 244
            Case Else
                Return 255
        End Select
    End Function

End Class
