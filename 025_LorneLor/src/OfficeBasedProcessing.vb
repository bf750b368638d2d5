' Office helpers layered on a base processing class and exposed to COM under a ProgId.
' MakeSureFileInRecentFiles adds a file to an Office application's recent-files list unless a
' case-insensitive match on path plus name already exists. GetOfficeFileNameFormat builds a
' document name from a configured pattern, replacing tokens with the trimmed name and built-in
' document properties. GetAttachmentTempLocation downloads a list item file into the temp folder
' and returns its path. The first two suppress runtime errors, so a failing step is skipped rather
' than reported.
Imports rallavik.office.utilities
Imports DMFUtilities
Imports RallaVik.DMF.ServiceTypes

<System.Runtime.InteropServices.ProgId("OfficeBasedProcessing_NET.OfficeBasedProcessing")> _
Public Class OfficeBasedProcessing
    Inherits DMFUtilities.OfficeBasedProcessing

    Public Overloads Sub MakeSureFileInRecentFiles(sFilename As String, oApplication As Object)
        Dim i As Integer
        Dim found As Boolean
        If String.IsNullOrWhiteSpace(sFilename) Then
            Return
        End If

        ' From here a failing late-bound call falls through to the next statement; if reading the
        ' count fails, the loop is skipped and Add is still attempted.
        On Error Resume Next

        Dim rf = oApplication.RecentFiles
        Dim recentFileCount As Integer = rf.count
        ' The recent-files collection is indexed from 1, and the loop keeps scanning after a
        ' match.
        For i = 1 To recentFileCount
            ' Path and name are joined with "/", so path "C:\Docs" and name "a.docx" compare as
            ' "c:\docs/a.docx"; sFilename must use that same separator to count as present.
            If LCase(rf(i).Path & "/" & rf(i).Name) = LCase(sFilename) Then
                found = True
            End If
        Next i

        If found = False Then
            oApplication.RecentFiles.Add(sFilename)
        End If
    End Sub

    ''---------------------------------------------------------------
    ''- return the auto rename of the document in OLE format (no file system constraints)
    ''---------------------------------------------------------------
    Public Overloads Shared Function GetOfficeFileNameFormat(sName As String, oBuiltInDocumentProperties As Object) As String
        ' A failing property read leaves its token unreplaced; a failing settings read leaves the
        ' pattern empty, which then becomes "(Name)".
        On Error Resume Next

        Dim sBuffer As String

        sBuffer = Trim(sName)
        sBuffer = DMFStringProcessing.RemoveFileSuffix(sBuffer)
        GetOfficeFileNameFormat = DMFSettings.Current.OfficeFileNameFormat.Value
        If GetOfficeFileNameFormat = "" Then
            'if not set, return (Name)
            GetOfficeFileNameFormat = "(Name)"
        End If
        ' Replace matches tokens case-sensitively. With pattern "(Author) - (Title)", Author
        ' "Sales" and Title "Plan", the result is "Sales - Plan".
        If InStr(1, GetOfficeFileNameFormat, "(Name)", vbTextCompare) > 0 Then _
                GetOfficeFileNameFormat = Replace(GetOfficeFileNameFormat, "(Name)", Trim(sBuffer))
        If InStr(1, GetOfficeFileNameFormat, "(Author)", vbTextCompare) > 0 Then _
                GetOfficeFileNameFormat = Replace(GetOfficeFileNameFormat, "(Author)", Trim(oBuiltInDocumentProperties("Author").value))
        If InStr(1, GetOfficeFileNameFormat, "(Title)", vbTextCompare) > 0 Then _
                GetOfficeFileNameFormat = Replace(GetOfficeFileNameFormat, "(Title)", Trim(oBuiltInDocumentProperties("Title").value))
        If InStr(1, GetOfficeFileNameFormat, "(Subject)", vbTextCompare) > 0 Then _
                GetOfficeFileNameFormat = Replace(GetOfficeFileNameFormat, "(Subject)", Trim(oBuiltInDocumentProperties("Subject").value))
        If InStr(1, GetOfficeFileNameFormat, "(Keywords)", vbTextCompare) > 0 Then _
                GetOfficeFileNameFormat = Replace(GetOfficeFileNameFormat, "(Keywords)", Trim(oBuiltInDocumentProperties("Keywords").value))
        If InStr(1, GetOfficeFileNameFormat, "(Category)", vbTextCompare) > 0 Then _
                GetOfficeFileNameFormat = Replace(GetOfficeFileNameFormat, "(Category)", Trim(oBuiltInDocumentProperties("Category").value))

        ' Date tokens format the "Creation date" property with current-culture month names; the
        ' ddmmmyy form still gives a four-digit year and a time, while the _NoTime forms give the
        ' date only.
        If InStr(1, GetOfficeFileNameFormat, "(Created_ddmmmyy)", vbTextCompare) > 0 Then _
                GetOfficeFileNameFormat = Replace(GetOfficeFileNameFormat, "(Created_ddmmmyy)", CDate(oBuiltInDocumentProperties("Creation date").value).ToString("ddMMMyyyy HH:mm.ss"))
        If InStr(1, GetOfficeFileNameFormat, "(Created_yyyymmdd)", vbTextCompare) > 0 Then _
                GetOfficeFileNameFormat = Replace(GetOfficeFileNameFormat, "(Created_yyyymmdd)", CDate(oBuiltInDocumentProperties("Creation date").value).ToString("yyyyMMdd HH.mm.ss"))

        If InStr(1, GetOfficeFileNameFormat, "(Created_ddmmmyy_NoTime)", vbTextCompare) > 0 Then _
                 GetOfficeFileNameFormat = Replace(GetOfficeFileNameFormat, "(Created_ddmmmyy_NoTime)", CDate(oBuiltInDocumentProperties("Creation date").value).ToString("ddMMMyy"))
        If InStr(1, GetOfficeFileNameFormat, "(Created_yyyymmdd_NoTime)", vbTextCompare) > 0 Then _
                 GetOfficeFileNameFormat = Replace(GetOfficeFileNameFormat, "(Created_yyyymmdd_NoTime)", CDate(oBuiltInDocumentProperties("Creation date").value).ToString("yyyyMMdd"))
    End Function

    ''returns the full path to the saved file
    Public Overloads Async Function GetAttachmentTempLocation(ByVal oThisSettings As RallaVikSettings, ByVal sOpenAddress As String, ByVal sFilename As String, ByVal sListId As String, ByVal server As Server) As Task(Of String)
        ' An empty address or file name returns "" without downloading anything.
        If sOpenAddress = "" OrElse sFilename = "" Then
            Return ""
        End If

        Dim sUser As String
        Dim sPass As String
        If oThisSettings.GetUserForServer(sOpenAddress) <> "" Then
            sUser = oThisSettings.GetUserForServer(sOpenAddress)
            sPass = oThisSettings.GetPassForServer(sOpenAddress)
        End If

        Dim sTempLocation As String
        ' The file keeps its own name directly under the temp folder, so two attachments with the
        ' same name map to the same path.
        sTempLocation = WindowsUtils.TempLocation() & "\" & sFilename

        ' sListId must be a GUID string; otherwise New Guid throws and the returned task faults.
        Dim Item = RallaVik.DMF.Types.SPFileItem.CreateFromFilePath(sOpenAddress, String.Empty, New Guid(sListId))

        ' The path is returned only after the download finishes; a failed download faults the task
        ' instead.
        Await Item.Download(sTempLocation, Guid.Empty)

        Return sTempLocation
    End Function
End Class
