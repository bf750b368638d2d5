Imports System.IO
Imports System.Runtime.InteropServices
Imports RallaVik.DMF.WPFExtensions

Namespace WISDOMDMFWrapper
    ''' <summary>
    ''' The COM object the PDF reader's plug-in broker creates (by its ProgId) and calls through
    ''' WISDOMDMFWrap. Each member hands over to ComHelper; the tree is the DMF explorer's (003).
    ''' </summary>
    <Guid("6E0C2A52-6F0B-4C53-9A57-2D3E8B1F4C71")>
    <ProgId("WISDOMDMFWrapper.DMFWrapper")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComVisible(True)>
    Public Class DMFWrapper
        Implements WISDOMDMFWrap

        ''' <summary>Shows the DMF tree (003's DMFTreeView) in a modal window.</summary>
        Public Sub ShowTreeView() Implements WISDOMDMFWrap.ShowTreeView
            DMFApplication.Current.EnsureSynchronizationContext()
            Dim window As New System.Windows.Window With {
                .Title = ComHelper.GetResource("_DMF_BrandNameLong"),
                .Width = 400,
                .Height = 600,
                .Content = RallaVik.DMF.Interop.Controls.DMFTreeView.Create()
            }
            window.ShowDialog()
        End Sub

        ''' <summary>Saves the file to SharePoint; the dialog offers the file's own type.</summary>
        Public Sub SaveFile(filePath As String) Implements WISDOMDMFWrap.SaveFile
            ComHelper.SaveFile(filePath, New List(Of String) From {Path.GetExtension(filePath)})
        End Sub

        ''' <summary>A PDF picked in SharePoint (its encoded URL), "" when none.</summary>
        Public Function ShowOpenDialog() As String Implements WISDOMDMFWrap.ShowOpenDialog
            Return ComHelper.ShowOpenDialog(New List(Of String) From {".pdf"}, "PDF")
        End Function

        Public Function GetResourceKey(Key As String) As String Implements WISDOMDMFWrap.GetResourceKey
            Return ComHelper.GetResource(Key)
        End Function

        ''' <summary>types is comma separated, e.g. ".pdf,.docx".</summary>
        Public Sub ShowOpenDialogWithTypes(types As String, typeDescription As String, ByRef selectedItemUrl As String) Implements WISDOMDMFWrap.ShowOpenDialogWithTypes
            selectedItemUrl = ComHelper.ShowOpenDialog(ComHelper.GetCommaSeparatedValues(types), typeDescription)
        End Sub

        Public Sub EnsureUncPath(url As String, ByRef uncPath As String) Implements WISDOMDMFWrap.EnsureUncPath
            ComHelper.EnsureUncPath(url, uncPath)
        End Sub

        Public Sub EnsureApplication() Implements WISDOMDMFWrap.EnsureApplication
            ComHelper.EnsureApplication()
        End Sub
    End Class
End Namespace
