' Saves dragged Outlook items to a destination list. It asks a service client for the
' destination's list details and builds an email uploader aimed at that list. It then prepares the
' items with ProcessEmailAsync and passes the uploader to SaveEmailObjectsAsync. The uploader's
' args and completion handler are set between those two awaited calls.
Imports System.Web
Imports Microsoft.Office.Interop
Imports System.Windows.Forms
Imports RallaVik.DMF
Imports System.Linq
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.Extensibility
Imports RallaVik.DMF.Extensibility.PEF
Imports System.Collections.Generic


Partial Public Class clsOutlookExplorer
    Implements IDisposable

    Public Async Function SaveByDrag_DMFPipe_NewAsync(ByVal filter As SPListFilter, ByVal oExplorer As Object, ByVal sCurrentUser As String, ByVal oItems As IOutlookItems, ByVal outlookMefExplorer As IOutlookExplorer, ByVal oSaveSettings As LorneLor.RallaVikSettings) As Task

        'get the default title field from the selected destination
        Dim listTitle As Object = String.Empty

        If filter IsNot Nothing Then
            listTitle = filter.LocationUriString
        End If

        Dim svc As New RallaVik.DMF.ServiceProxy.DMFServiceClient(listTitle, DMFUtilities.ServerCollection.Current(filter.WebAppUrl))

        'default title field
        Dim xDoc As XDocument = XDocument.Parse(svc.GetListDetailsFromURL(listTitle, True).OuterXml)
        ' Both this value and destinationName come from the same "name" attribute of the first
        ' "list" element, and First throws if the response has no such element.
        Dim defaultTitleField As String = CStr(xDoc.Descendants("list").First.Attribute("name"))
        Dim destinationName As String = CStr(xDoc.Descendants("list").First.Attribute("name"))

        'Move documents
        Dim lfu As RallaVik.DMF.FileOperations.ListFileUploader = New EmailListFileUploader(CStr(listTitle), defaultTitleField, destinationName, DMFUtilities.ServerCollection.Current(filter.WebAppUrl))

        Dim attachmentToSave As New List(Of String) From {"msg"}

        ' The items are prepared into the uploader before anything is saved.
        Await ProcessEmailAsync(oExplorer.Application, oItems, outlookMefExplorer, Nothing, lfu, sCurrentUser, attachmentToSave, oItems.IncomingFieldCondition, False, False)
        lfu.args = oItems
        ' The handler is attached before saving, so a completion raised during
        ' SaveEmailObjectsAsync reaches lfu_uploadCompleted.
        AddHandler lfu.uploadCompleted, AddressOf lfu_uploadCompleted
        Await SaveEmailObjectsAsync(lfu, outlookMefExplorer, sCurrentUser, False, EmailRulesOptions.None, True, Nothing)
    End Function

End Class
