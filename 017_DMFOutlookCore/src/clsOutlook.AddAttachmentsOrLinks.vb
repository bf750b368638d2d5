' Shows an insert dialog and, once the user confirms it, inserts the chosen items into one email
' as attachments or links. The settings come back updated by the insert call, or unchanged on
' cancel or error.
Option Explicit On
Option Strict On

#If ADDIN Then
Imports RallaVik.ProgressBar
#End If

Imports Microsoft.Office.Interop
Imports System
Imports System.Threading
Imports RallaVik.DMF
Imports System.Web

Imports System.Threading.Tasks


Imports RallaVik.DMF.Types

Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.Office.Interop

Imports RallaVik.DMF.Utilities
Imports RallaVik.DMF.Types.Extensions
Imports System.Windows
Imports LorneLor

Partial Class clsOutlook

    Public Async Function AddAttachmentsOrLinksToSingleEmail(oSettings As RallaVikSettings, oThisEmail As Object, isInlineResponse As Boolean, isInsertLink As Boolean) As Task(Of RallaVikSettings)
        ' Declared before the Try so the Finally block can close the dialog even if a later step
        ' throws. It stays Nothing if the constructor itself fails.
        Dim dlg As RallaVik.DMF.WPFExtensions.Windows.InsertDialog = Nothing
        Try
            dlg = New RallaVik.DMF.WPFExtensions.Windows.InsertDialog(isInsertLink)
            ' GetValueOrDefault turns a Nothing dialog result into False, so only an explicit True
            ' goes on.
            If Not dlg.ShowDialog().GetValueOrDefault() Then Return oSettings

            ' A cancel or close of the dialog, or a cancel in the settings' ActionXML, returns the
            ' settings unchanged; Finally still closes the dialog.
            If oSettings.ActionXML.InnerXml = "<cancel />" Then Return oSettings

            ' The dialog's own choice decides link versus attachment. isInsertLink only configures
            ' the dialog.
            Dim asLink As Boolean = dlg.AsLink
            oSettings = Await InsertMultiAttachmentsIntoEmailWithFullDetails(dlg.SelectedListItems, oThisEmail, isInlineResponse, asLink, oSettings, dlg.VersionToInsert)
        Catch ex As Exception
            ' Errors are only traced, so the caller gets oSettings as last assigned.
            DMFUtilities.Trace.WriteError("Error inserting attachment. " & ex.ToString)
        Finally
            If Not IsNothing(SynchronizationContext.Current) Then
                ' Send runs the close synchronously on the current context.
                SynchronizationContext.Current.Send(Sub(s)
                                                        If Not IsNothing(dlg) Then
                                                            dlg.Close()
                                                            dlg = Nothing
                                                        End If
                                                    End Sub, Nothing)
            End If

        End Try

        Return oSettings
    End Function

End Class
