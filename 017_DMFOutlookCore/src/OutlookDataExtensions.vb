Imports System.Runtime.CompilerServices
Imports RallaVik.DMF.Extensibility.PEF
Imports RallaVik.DMF.WPFExtensions

''' <summary>
''' The e-mail data members this project calls on the PEF contracts: the tracking-tag column of an e-mail's properties
''' and the id an upload entry's Arg carries for an item (its entry ID); a string's encoded absolute URI (UrlUtility's).
''' </summary>
Public Module OutlookDataExtensions

    <Extension>
    Public Sub SetMvTrackingTagColumn(emailProperties As IEmailProperties, trackingServer As String, predictiveFilingType As String, mvTag As String)
        OutlookItemsUtils.SetMvTrackingTagColumn(emailProperties, trackingServer, predictiveFilingType, mvTag)
    End Sub

    <Extension>
    Public Function OutlookStringId(outlookData As IOutlookData) As String
        Return outlookData.EntryId
    End Function

    <Extension>
    Friend Function CreateEncodedAbsoluteUri(url As String) As String
        Return DMFUtilities.UrlUtility.CreateEncodedAbsoluteUri(url)
    End Function

End Module
