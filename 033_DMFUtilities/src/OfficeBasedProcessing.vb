Public Class OfficeBasedProcessing

    ' Determines if the extension is for a known Office Filename
    Public Shared Function IsFileAnOfficeDocument(ByRef sFilename As String) As Boolean

        'OLD Microsoft Office File Types:
        ' .DOC,.DOT = WORD
        ' .XLS,.XLT = EXCEL
        ' .PPT,.POT,.PPS = PowerPoint

        'starting with the advent of Office 2007, Microsoft adopted the "OpenOffice" file format for Office
        ' .DOCX,.DOCM,.DOTX,.DOTM = WORD
        ' .XLSX,.XLSM,.XLTX,.XLTM,.XLSB,.XLAM = EXCEL
        ' .PPTX,.PPTM,.POTX,.POTM,.PPAM,.PPSX,.PPSM = PowerPoint

        If UCase$(Right$(sFilename, 4)) = ".DOC" _
            OrElse UCase$(Right$(sFilename, 4)) = ".DOT" _
            OrElse UCase$(Right$(sFilename, 4)) = ".XLS" _
            OrElse UCase$(Right$(sFilename, 4)) = ".XLT" _
            OrElse UCase$(Right$(sFilename, 4)) = ".PPT" _
            OrElse UCase$(Right$(sFilename, 4)) = ".POT" _
            OrElse UCase$(Right$(sFilename, 4)) = ".PPS" _
            OrElse UCase$(Right$(sFilename, 5)) = ".DOCX" _
            OrElse UCase$(Right$(sFilename, 5)) = ".DOCM" _
            OrElse UCase$(Right$(sFilename, 5)) = ".DOTX" _
            OrElse UCase$(Right$(sFilename, 5)) = ".DOTM" _
            OrElse UCase$(Right$(sFilename, 5)) = ".XLSX" _
            OrElse UCase$(Right$(sFilename, 5)) = ".XLSM" _
            OrElse UCase$(Right$(sFilename, 5)) = ".XLTX" _
            OrElse UCase$(Right$(sFilename, 5)) = ".XLTM" _
            OrElse UCase$(Right$(sFilename, 5)) = ".XLSB" _
            OrElse UCase$(Right$(sFilename, 5)) = ".XLAM" _
            OrElse UCase$(Right$(sFilename, 5)) = ".PPTX" _
            OrElse UCase$(Right$(sFilename, 5)) = ".PPTM" _
            OrElse UCase$(Right$(sFilename, 5)) = ".POTX" _
            OrElse UCase$(Right$(sFilename, 5)) = ".POTM" _
            OrElse UCase$(Right$(sFilename, 5)) = ".PPAM" _
            OrElse UCase$(Right$(sFilename, 5)) = ".PPSX" _
            OrElse UCase$(Right$(sFilename, 5)) = ".PPSM" _
            Then

            ' Matching is case-insensitive and uses only the last four or five characters, with
            ' the dot included. For example, "Report.Docx" gives ".Docx" and then ".DOCX", which
            ' is True. "XDOC" has no dot and gives False. A trailing space or any other suffix
            ' also fails.
            Return True

        Else

            ' Every other extension, including .pdf, .vsd or .msg, is not treated as an Office
            ' document.
            Return False

        End If

    End Function

End Class
