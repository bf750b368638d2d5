' Stateless helpers for cleaning and checking strings and for preparing XML queries; the methods
' share no state and can be called in any order, and several return an empty value rather than
' throwing on empty input.
Imports Aspose.Pdf
Imports RallaVik.DMF.ServiceTypes.DMFExceptions
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes.ServiceContracts
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Security
Imports System.Diagnostics
Imports System.Windows
Imports System.Text.RegularExpressions

Public Class StringUtils

    ''' <summary>
    ''' Strips every leading "{" and every trailing "}", so "{{id}}" gives "id"; input must not be
    ''' Nothing.
    ''' </summary>
    Public Shared Function TrimBraces(input As String) As String
        Return input.TrimStart("{"c).TrimEnd("}"c)
    End Function

    Public Shared Function EscapeToXmlSafe(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If
        ' Text that IsValidText rejects is not escaped; the method returns an empty string for it
        ' instead, as it does for null or empty input.
        If SecurityElement.IsValidText(value) Then
            Return SecurityElement.Escape(value)
        End If
        Return String.Empty
    End Function

    Public Shared Function UnescapeXml(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If

        ' "&amp;" is replaced last, so "&amp;lt;" becomes "&lt;" and not "<".
        Return value.
            Replace("&apos;", "'").
            Replace("&quot;", """").
            Replace("&gt;", ">").
            Replace("&lt;", "<").
            Replace("&amp;", "&")
    End Function

    Public Shared Function IsGuid(ByVal stringValue As String) As Boolean
        Try
            ' The pattern has no anchors, so a GUID inside a longer string, such as one wrapped in
            ' braces, also matches.
            Dim guidPattern As String = "[a-fA-F0-9]{8}(-[a-fA-F0-9]{4}){3}-[a-fA-F0-9]{12}"
            If String.IsNullOrEmpty(stringValue) Then Return False
            Dim isGuidExpression As New Regex(guidPattern)
            Return isGuidExpression.IsMatch(stringValue)
        Catch ex As Exception
            Trace.WriteError(ex)
            Return False
        End Try
    End Function

    Public Shared Function GetNs(doc As XmlDocument) As XmlNamespaceManager
        ' Prefixes s, rs and z are registered so XPath queries run through this manager can name
        ' them.
        Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
        nsmgr.AddNamespace("s", "uuid:BDC6E3F0-6DA3-11d1-A2A3-00AA00C14882")
        nsmgr.AddNamespace("rs", "urn:schemas-microsoft-com:rowset")
        nsmgr.AddNamespace("z", "#RowsetSchema")
        Return nsmgr
    End Function

    Public Shared Function GetPipeSeparatedTrimmedSplitCollection(input As String) As IList(Of String)
        Return GetTrimmedSplitCollection(input, "|")
    End Function

    Public Shared Function GetTrimmedSplitCollection(input As String, separator As String) As IList(Of String)
        If String.IsNullOrWhiteSpace(input) Then Return New List(Of String)
        If String.IsNullOrEmpty(separator) Then Return New List(Of String) From {input}
        ' Empty pieces are dropped before trimming, so "a | | b" split on "|" yields "a", "", "b".
        Dim collection = input.Split(New String() {separator}, StringSplitOptions.RemoveEmptyEntries)
        Return (From s In collection Select s.Trim).ToList
    End Function
End Class
