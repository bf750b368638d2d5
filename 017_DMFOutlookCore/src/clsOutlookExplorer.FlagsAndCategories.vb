Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Xml
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes.ServiceContracts
Imports RallaVik.SharePoint.Types
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Win32
Imports DMFUtilities
Imports DMFUtilities.DMFUtils
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization
Imports RallaVik.DMF.ServiceTypes


Partial Public Class clsOutlookExplorer
    Implements IDisposable
#Region " Data Member Declarations "



#End Region

#Region "Saved flag, Not Auto Filed flag and Save Location category "

    ''' <summary>
    ''' Add DMF saved flag and save location category to mail item
    ''' </summary>
    ''' <param name="outlookApplication"></param>
    ''' <param name="item"></param>
    ''' <param name="usedFilingRule"></param>
    ''' <param name="flagText"></param>
    ''' <param name="flagColor"></param>
    ''' <param name="fileSaveUrl"></param>
    ''' <remarks></remarks>
    Private Shared Sub AddSavedFlagToEmailItem(ByVal outlookApplication As Object, ByVal item As Object,
                                               ByVal usedFilingRule As RulesProvider,
                                               ByVal flagText As String,
                                               ByVal flagColor As Outlook.OlCategoryColor,
                                               ByVal fileSaveUrl As String)
        'set saved flag and save location category
        Trace.WriteInformation($"Trying to add saved flag '{flagText}' with color '{flagColor}'.")
        Dim fDMFAdd As Outlook.NameSpace = CType(outlookApplication, Outlook.Application).GetNamespace("MAPI")
        Dim mi As Object = Nothing
        Try
            ' A failed conversion ends the method here, so neither the saved flag, the
            ' not-auto-filed removal nor the save location category is applied.
            mi = EnsureItemIsValidOutlookItem(item, mi)
        Catch ex As Exception
            Trace.WriteInformation($"Item is not a valid Outlook item. Saved flag '{flagText}' will not be set.")
            Return
        End Try
        ' The language must be set before any resource strings are read, so the flag text looked
        ' up in RemoveNotAutoFiledFlag matches the localised text written to the item.
        DMFLanguageCentre.SetLanguageForCurrentThread()
        ' The saved category is added to the master category list before the item is tagged, so it
        ' carries flagColor rather than a default colour.
        EnsureCategoryExists(fDMFAdd, flagText, flagColor)
        ' The already converted item is passed in so that it is not converted a second time. This
        ' call saves the item itself whenever it removes a category.
        RemoveNotAutoFiledFlag(item, mi, usedFilingRule)
        Try
            ' IsCategoryFlagSet matches whole entries, so the flag is not appended twice.
            If IsNothing(mi.Categories) OrElse Not IsCategoryFlagSet(mi, flagText) Then
                'get the separator from the registry
                Dim separator As String = Utils.RetrieveEmailCategoryListSeparatorFromRegistry()
                ' The separator is followed by a space, e.g. "Red" with separator "," becomes
                ' "Red, Saved".
                mi.Categories = mi.Categories & String.Format("{0} ", separator) & flagText
                mi.Save()
                Trace.WriteInformation($"Saved flag category '{flagText}' with color '{flagColor}' was added successfully")
            End If
        Catch ex As Exception
            Trace.WriteInformation($"Unable to persist saved flag category '{flagText}' : {ex}")
        End Try
        ' The save location category is only applied when the item has a categories string after
        ' the saved flag step.
        If Not IsNothing(If(mi Is Nothing, Nothing, mi.Categories)) Then
            If DMFSettings.Current.EnableEmailSaveLocationCategory.Value Then
                SetSaveLocationCategory(mi, fDMFAdd, fileSaveUrl)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Set save location category for mail item
    ''' </summary>
    ''' <param name="mailObject"></param>
    ''' <param name="ns"></param>
    ''' <param name="fileSaveUrl"></param>
    ''' <remarks></remarks>
    Private Shared Sub SetSaveLocationCategory(ByVal mailObject As Object, ByVal ns As Outlook.NameSpace, ByVal fileSaveUrl As String)
        ' The original categories are kept so they can be written back if any step below throws.
        Dim cat As Object = mailObject.Categories
        Try
            Dim path As Object = fileSaveUrl.Substring(0, fileSaveUrl.LastIndexOf("/", StringComparison.OrdinalIgnoreCase))
            ' The order matters: the location is created in grey, assigned to the item, then
            ' removed from the master list, so the master list does not gain one entry per save
            ' location while the item keeps the URL text.
            EnsureCategoryExists(ns, CStr(path), Outlook.OlCategoryColor.olCategoryColorGray)
            AddOrReplaceExistingLocationCategory(mailObject, CStr(path))
            RemoveCategoryFromTable(ns, CStr(path))
        Catch ex As Exception
            Trace.WriteError($"Unable to set save location category {ex}")
            mailObject.Categories = cat
            mailObject.Save()
        End Try
    End Sub
    ''' <summary>
    ''' Check if category exists
    ''' </summary>
    ''' <param name="ns"></param>
    ''' <param name="flagText"></param>
    ''' <param name="flagColor"></param>
    ''' <remarks></remarks>
    Private Shared Function EnsureCategoryExists(ByVal ns As Outlook.NameSpace, ByVal flagText As String,
                                                 ByVal flagColor As Outlook.OlCategoryColor)
        Try
            ' Any exception here, including one from Add, is logged as the category already
            ' existing and is swallowed, so the caller carries on.
            If IsNothing(ns.Categories.Item(flagText)) Then
                ns.Categories.Add(flagText, flagColor)
            End If
        Catch ex As Exception
            Trace.WriteInformation($"Saved flag '{flagText}' already exists.")
        End Try
    End Function

    ''' <summary>
    ''' Checks if the flag is already set on the item
    ''' </summary>
    ''' <param name="mailObject"></param>
    ''' <param name="flagText"></param>
    ''' <returns>true if the flag is already set on the item</returns>
    ''' <remarks></remarks>
    Private Shared Function IsCategoryFlagSet(ByVal mailObject As Object, ByVal flagText As String) As Boolean
        Dim isSet As Boolean
        ' Contains is only a substring pre-check. The loop below confirms an exact entry, so
        ' "Saved" inside "Saved Old" does not count.
        Dim result As Boolean = If(IsNothing(mailObject.Categories), False, mailObject.Categories.Contains(flagText))
        If result Then
            'check if the flag text is actually part of the flag category
            'get the separator from the registry
            Dim separator As String = Utils.RetrieveEmailCategoryListSeparatorFromRegistry()
            'split the flags into a list
            Dim flags As List(Of String) = CStr(mailObject.Categories).Split(CChar(separator)).ToList
            For Each flag As String In flags
                'trim whitespaces
                flag = flag.Trim
                'if it matches
                If Not String.IsNullOrEmpty(flag) Then
                    ' The comparison is exact and case-sensitive after trimming.
                    If flag = flagText Then
                        Trace.WriteInformation($"Flag '{flagText}' is already set.")
                        isSet = True
                        Exit For
                    End If
                End If
            Next
        Else
            isSet = False
        End If
        Return isSet
    End Function

    ''' <summary>
    ''' Remove 'Not Auto Filed' flag from the mail item
    ''' </summary>
    ''' <param name="item"></param>
    ''' <param name="mi"></param>
    ''' <param name="usedFilingRule"></param>
    ''' <remarks></remarks>
    Private Shared Sub RemoveNotAutoFiledFlag(ByVal item As Object, ByVal mi As Object, ByVal usedFilingRule As RulesProvider)
        Try
            ' mi is ByVal, so a conversion made here is not seen by the caller.
            If IsNothing(mi) Then
                'try to convert to a valid outlook item
                Try
                    mi = EnsureItemIsValidOutlookItem(item, mi)
                Catch ex As Exception
                    Trace.WriteInformation($"Item is not a valid Outlook item. Save flag will not be set.")
                    Return
                End Try
            End If

            DMFLanguageCentre.SetLanguageForCurrentThread()
            Dim flagText As String = CStr(System.Windows.Application.Current.Resources("_DMF_NotAutoFiled"))
            ' Items filed by CEF use a different marker text, and only that one text is removed.
            If IsFiledByCef(usedFilingRule) Then
                flagText = CStr(System.Windows.Application.Current.Resources("_DMF_NotAutoFiledByCEF"))
            End If
            If Not IsNothing(mi.Categories) AndAlso mi.Categories.Contains(flagText) Then
                'get the separator from the registry
                Dim separator As String = Utils.RetrieveEmailCategoryListSeparatorFromRegistry()
                'split the flags into a list
                Dim flags As List(Of String) = CStr(mi.Categories).Split(CChar(separator)).ToList
                Dim newFlags As New List(Of String)
                For Each flag As String In flags
                    'trim whitespaces
                    flag = flag.Trim
                    'if it matches
                    If Not String.IsNullOrEmpty(flag) Then
                        If Not flag = flagText Then
                            newFlags.Add(flag)
                        End If
                    End If
                Next
                'combine remaining categories
                mi.Categories = String.Join(String.Format("{0} ", separator), newFlags.ToArray)
                mi.Save()
                Trace.WriteInformation($"clsOutlookExplorer - removed category '{flagText}' successful")
            End If
        Catch ex As Exception
            Trace.WriteInformation($"Unable to remove not auto filed category: {ex}")
        End Try
    End Sub

    ''' <summary>
    ''' Add 'Not Auto Filed' flag to mail item categories
    ''' </summary>
    ''' <param name="application"></param>
    ''' <param name="item"></param>
    ''' <param name="rulesProvider"></param>
    ''' <remarks></remarks>
    Public Shared Sub AddProfilingRequiredFlag(ByVal application As Object, ByVal item As Object, ByVal rulesProvider As RulesProvider)
        Trace.WriteInformation($"Trying to add 'Not Auto Filed' flag to email item. Rules provider: {rulesProvider}")
        Dim fDMFAdd As Outlook.NameSpace = CType(application, Outlook.Application).GetNamespace("MAPI")
        Dim mi As Object = Nothing
        Try
            mi = EnsureItemIsValidOutlookItem(item, mi)
        Catch ex As Exception
            Trace.WriteInformation($"Item is not a valid Outlook item. Not Auto Filed flag will not be set.")
            Return
        End Try
        DMFLanguageCentre.SetLanguageForCurrentThread()
        Dim category As Outlook.OlCategoryColor = Outlook.OlCategoryColor.olCategoryColorBlue
        Dim flagText As String = CStr(System.Windows.Application.Current.Resources("_DMF_NotAutoFiled"))
        If IsFiledByCef(rulesProvider) Then
            flagText = CStr(System.Windows.Application.Current.Resources("_DMF_NotAutoFiledByCEF"))
        End If

        Trace.WriteInformation($"Adding category flag {flagText} with color {category}.")

        Try
            If IsNothing(fDMFAdd.Categories.Item(flagText)) Then
                fDMFAdd.Categories.Add(flagText, category)
            End If
        Catch ex As Exception
            Trace.WriteInformation($"Flag {flagText} already exists.")
        End Try

        Try
            ' A null categories string is checked first, so IsCategoryFlagSet is only reached when
            ' there is text to split.
            If IsNothing(mi.Categories) OrElse Not IsCategoryFlagSet(mi, flagText) Then
                'get the separator from the registry
                Dim separator As String = Utils.RetrieveEmailCategoryListSeparatorFromRegistry()
                mi.Categories = mi.Categories & String.Format("{0} ", separator) & flagText
                mi.Save()

                Trace.WriteInformation($"{NameOf(AddProfilingRequiredFlag)}: Category {flagText} was added successfully")
            End If
        Catch ex As Exception
            Trace.WriteInformation($"Unable to persist Not Auto Filed category: {ex}")
        End Try
    End Sub

    ''' <summary>
    ''' Adds or replaces the existing save location category
    ''' </summary>
    ''' <param name="mailObject"></param>
    ''' <param name="saveLocationUrl"></param>
    ''' <remarks></remarks>
    Public Shared Sub AddOrReplaceExistingLocationCategory(mailObject As Object, saveLocationUrl As String)
        ' Nothing is done when the item or its categories string is null, so a location is never
        ' added to an item without categories.
        If IsNothing(If(mailObject Is Nothing, Nothing, mailObject.Categories)) = False Then
            'get the separator from the registry
            Dim separator As String = Utils.RetrieveEmailCategoryListSeparatorFromRegistry()
            'split the flags into a list
            Dim flags As List(Of String) = CStr(mailObject.Categories).Split(CChar(separator)).ToList
            Dim newFlagsList As New List(Of String)
            Dim categoryAdded As Boolean = False
            For Each flag As String In flags
                'trim whitespaces
                flag = flag.Trim
                'if it matches
                If flag.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse flag.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                    'replace the location with the new one
                    If categoryAdded = False Then
                        flag = saveLocationUrl
                        categoryAdded = True
                    Else
                        ' if we already have one save location category, we expect only one
                        Continue For
                    End If
                End If
                'build new flags list
                newFlagsList.Add(flag)
            Next
            ' If no location entry was found, the new one is appended at the end.
            If Not categoryAdded Then
                newFlagsList.Add(saveLocationUrl)
            End If
            'save new flags list
            mailObject.Categories = String.Join(separator, newFlagsList.ToArray)
            mailObject.Save()

        End If
    End Sub


    Public Shared Sub RemoveCategoryFromTable(ns As Outlook.NameSpace, category As String)
        Try
            Dim categories As Outlook.Categories = ns.Categories

            If categories Is Nothing Then Return
            If categories.Count <= 0 Then Return
            Dim categoryName As String = String.Empty
            For Each outlookCategory As Outlook.Category In categories
                ' The match ignores case, but Remove is given the stored name so its exact casing
                ' is used.
                If outlookCategory.Name.Equals(category, StringComparison.OrdinalIgnoreCase) Then
                    categoryName = outlookCategory.Name
                    Exit For
                End If
            Next
            If String.IsNullOrWhiteSpace(categoryName) Then Return
            categories.Remove(categoryName)
        Catch ex As Exception
            Trace.WriteError($"Could not remove category ""{category}"" {ex}")
        End Try
    End Sub

#End Region

#Region " Service Calls "
    ''' <summary>
    ''' Get PEF information from local knowledge
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Function GetPefLicenceDetailsXml() As Xml.XmlDocument
        Dim licenseDetails As New Xml.XmlDocument
        Dim gotDetails As String = String.Empty

        ' The lambda replaces licenseDetails. If the call does not run, an empty XmlDocument is
        ' returned.
        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(s)
                                                                   licenseDetails = s.GetPEFLicenseDetails()
                                                               End Sub)

        If Not String.IsNullOrEmpty(gotDetails) Then
            'get the updated license server from the service
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(s) s.ApplyServerDetails())
        End If
        Return licenseDetails
    End Function

#End Region

End Class
