''' <summary>The <c>DMFFileIcon</c> static class returns the DMF icon string, given a file extension.</summary>
''' <remarks>Yes, this class could be called FileIcon, simply, however, that could conflict in the global namespace, so we call it DMFFileIcon.</remarks>
Public NotInheritable Class DMFFileIcon

    ''' <summary>The <c>GetFileIcon()</c> function returns the DMF icon name to be used, given the Windows document extension. 
    ''' The function will be casted the Extension or sExtension to UCase.</summary>
    '''<param name="sExtension">The file extension or name of the format.</param>
    '''<returns>The name of the DMF icon for the given extension.</returns>
    ''' <example>
    ''' <code language="Visual Basic"><![CDATA[
    '''  'This example returns the DMF icon name for .DOC.
    '''    Public Sub test()
    '''        MsgBox(DMFFileIcon.GetFileIcon("DOC"))
    '''    End Sub
    ''' ]]></code>
    ''' </example>
    Public Shared Function GetFileIcon(ByVal sExtension As String) As String
        On Error Resume Next
        ' Input is the extension without the dot, trimmed and upper-cased: " docx " gives ICDOCX,
        ' but ".docx" matches nothing and gives ICGEN.
        Select Case Trim(UCase(sExtension))
            '  SWITCH THRU LIST ( must switch thru ALL possible related files and their variants)
            ' 1. Key off Extension and return corresponding Bitmap name
            'MICROSOFT

            'OUTLOOK
            Case "MSG" : Return "ICMSG"

            'WORD
            Case "DOC" : Return "ICDOC"
            ' Select Case uses the first matching Case, so an extension listed twice only ever
            ' returns its first entry.
            Case "DOT" : Return "ICDOT"
            Case "DOCX" : Return "ICDOCX"
            ' Macro-enabled formats share the icon of their plain Open XML counterpart, so DOCM
            ' gives ICDOCX.
            Case "DOCM" : Return "ICDOCX"
            Case "DOTX" : Return "ICDOTX"
            Case "DOTM" : Return "ICDOTX"

            'EXCEL
            Case "XLS" : Return "ICXLS"
            Case "XLT" : Return "ICXLT"
            Case "XLSX" : Return "ICXLSX"
            Case "XLSM" : Return "ICXLSX"
            Case "XLSB" : Return "ICXLSX"
            Case "XLAM" : Return "ICXLSX"
            Case "XLTX" : Return "ICXLTX"
            Case "XLTM" : Return "ICXLTX"

            'POWERPOINT
            Case "PPT" : Return "ICPPT"
            Case "PPS" : Return "ICPPS"
            Case "POT" : Return "ICPOT"
            Case "PPTX" : Return "ICPPTX"
            Case "PPTM" : Return "ICPPTX"
            Case "PPAM" : Return "ICPPTX"
            Case "POTX" : Return "ICPOTX"
            Case "POTM" : Return "ICPOTX"
            ' PPSX and PPSM return the template icon ICPOTX, while legacy PPS has its own ICPPS.
            Case "PPSX" : Return "ICPOTX"
            Case "PPSM" : Return "ICPOTX"

            ' BITMAP
            Case "BMP" : Return "ICBMP"

            ' JPG
            Case "JPG" : Return "ICJPEG"
            Case "JPEG" : Return "ICJPEG"

            ' GIF
            Case "GIF" : Return "ICGIF"

            ' ZIP
            Case "ZIP" : Return "ICZIP"

            'PDF
            Case "PDF" : Return "ICPDF"
            Case "PDFX" : Return "ICPDF"

            ' ASCII
            Case "TXT" : Return "ICTXT"
            'RTF
            Case "RTF" : Return "ICRTF"
            'LOG
            Case "LOG" : Return "ICTXT"
            'SQL
            Case "SQL" : Return "ICTXT"
            'XML
            Case "XML" : Return "ICXML"
            'HTML
            Case "HTM" : Return "ICHTM"
            Case "HTML" : Return "ICHTM"
            Case "MHT" : Return "ICHTM"

            'VISIO
            Case "VSD" : Return "ICVSD"
            Case "VSS" : Return "ICVSS"
            Case "VST" : Return "ICVST"
            ' TIF returns ICTIF but TIFF, below, returns ICGIF; the two spellings do not share an
            ' icon.
            Case "TIF" : Return "ICTIF"

            'WINDOWS MEDIA PLAYER
            Case "WMV" : Return "ICWMV"

            'WORKSHARE COMPARE
            Case "WDF" : Return "Workshare"
            ' Not every returned name carries the IC prefix; keep names such as "Workshare", "DWG"
            ' and "AVI16" exactly as written.
            Case "W3" : Return "Workshare"

            ' EMAIL
            Case "EML" : Return "ICEML"

            'DRAWINGS
            Case "DWG" : Return "DWG"

            'IMAGES
            Case "PNG" : Return "ICGIF"
            Case "TIFF" : Return "ICGIF"
            Case "EPS" : Return "ICGIF"

            ' SYSTEM FILES
            Case "INI" : Return "ICTXT"
            Case "CSS" : Return "ICTXT"
            ' CSV uses the legacy Excel icon ICXLS rather than a text icon.
            Case "CSV" : Return "ICXLS"
            Case "ACCDB" : Return "ICACCDB"

            ' INFOPATH
            Case "XSN" : Return "ICXSN"

            'REPORTING SERVICE
            Case "RDL" : Return "16doc_sp"
            Case "RSDS" : Return "datasource"

            'INSTALLER
            Case "MSI" : Return "ICMSI"

            'Server Code
            Case "ASPX" : Return "ICASPX"

            'Media Files
            Case "AVI" : Return "AVI16"
            Case "WAV" : Return "WAV16"

            'WORDPERFECT
            Case "WPD" : Return "ICWPD"
            ' Unlisted, empty or Nothing extensions all get ICGEN.
            Case Else : Return "ICGEN"

        End Select

    End Function

End Class
