' Ribbon callbacks for an Outlook add-in module. The load callback keeps the ribbon object, and
' the state callbacks set enablement and visibility from how many items are selected in the active
' explorer. InsertPicture gets the current mail item through MessageHelper and passes it to
' clsOutlook, logging any failure instead of raising it. GetResourceText returns the text of an
' embedded manifest resource found by name.
#Region "Imports"

Imports Microsoft.Office.Core
Imports AddinExpress.OL
Imports System.IO
Imports System.Reflection

Imports Microsoft.Office.Interop.Outlook

#End Region

Namespace Outlook
Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule
    Implements IRibbonExtensibility

#Region "Ribbon Stuff"

    Public Sub Ribbon_Load(ByVal ribbonUI As IRibbonUI)
        ' Keeps the ribbon object in the module's ribbon field.
        ribbon = ribbonUI
        DMFUtilities.Trace.WriteInformation("Ribbon Load...")
    End Sub

    Public Function getOpenEnabled(ByVal control As IRibbonControl) As Boolean
        Return True
    End Function

    Public Function getSaveEnabled(ByVal control As IRibbonControl) As Boolean
        ' True only while at least one item is selected in the active explorer, so the control is
        ' disabled when nothing is selected.
        Return CurrentInstance.HostApplication.ActiveExplorer.Selection.Count > 0
    End Function

    Public Function IsInsertGroupVisible(ByVal control As IRibbonControl) As Boolean
        Return True
    End Function

    Public Function enableInsert(ByVal control As IRibbonControl) As Boolean
        Return CurrentInstance.HostApplication.ActiveExplorer.Selection.Count > 0
    End Function


    ''' <summary>
    ''' These three use the same selection test as enableInsert but control visibility, so the
    ''' buttons are hidden rather than disabled when nothing is selected.
    ''' </summary>
    Public Function IsInsertPictureButtonVisible(ByVal control As IRibbonControl) As Boolean
        Return CurrentInstance.HostApplication.ActiveExplorer.Selection.Count <> 0
    End Function

    Public Function IsInsertFileButtonVisible(ByVal control As IRibbonControl) As Boolean
        Return CurrentInstance.HostApplication.ActiveExplorer.Selection.Count <> 0
    End Function

    Public Function IsInsertLinkButtonVisible(ByVal control As IRibbonControl) As Boolean
        Return CurrentInstance.HostApplication.ActiveExplorer.Selection.Count <> 0
    End Function


    Public Sub InsertPicture(ByVal control As IRibbonControl, ByVal isInlineResponse As Boolean)
        Try
            Dim objOutlook As New DMFOutlookCore.clsOutlook

            ' The same isInlineResponse flag goes to both the lookup and InsertPicture2007.
            Dim objItem As Object = RallaVik.DMF.OutlookShared.MessageHelper.GetMailItem(CurrentInstance.HostApplication, isInlineResponse, False, Nothing)

            objOutlook.InsertPicture2007(objItem, isInlineResponse)
        Catch ex As System.Exception
            DMFUtilities.Trace.WriteError("Error in InsertLink. " & ex.ToString())
        End Try
    End Sub


    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        For i As Integer = 0 To resourceNames.Length - 1
            ' Matching is ordinal and ignores case, so "a.xml" matches "A.XML". The first matching
            ' name is used.
            If [String].Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                Using resourceReader As StreamReader = New StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        GetResourceText = resourceReader.ReadToEnd()
                        Exit Function
                    End If
                End Using
            End If
        Next
        ' Returns Nothing when no resource name matches.
        GetResourceText = Nothing
    End Function
#End Region

End Class
End Namespace
