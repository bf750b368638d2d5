' Warns the user before working with SharePoint files that are checked out, and returns whether to
' go ahead. PromptConfirmCheckedOutItems scans the given items and wraps each checked-out one in a
' CheckedOutFileInfo snapshot. It then shows one of three Yes/No warnings: a named file checked
' out to the current user, a named file checked out to someone else, or a general message for
' several files. Empty input, no checked-out files or any exception all return True, so callers
' only stop when the user answers No.
Imports RallaVik.DMF.Types
Imports RallaVik.DMF.ServiceTypes

Public Class CheckedOutFileHelper

    ''' <summary>
    ''' Snapshot of the checkout fields the dialog text needs; CheckedOut is True for any non-empty
    ''' status other than "None".
    ''' </summary>
    Private Structure CheckedOutFileInfo

        Public FileName As String
        Public CheckedOut As Boolean
        Public CheckedOutToCurrentUser As Boolean
        Public CheckedOutUser As String

        Friend Sub New(item As SPFileItem)
            Me.FileName = item.FileName
            Me.CheckedOut = (Not String.IsNullOrEmpty(item.CheckedOutStatus) AndAlso item.CheckedOutStatus <> "None")
            Me.CheckedOutToCurrentUser = item.CheckedOutToMe
            Me.CheckedOutUser = item.CheckedOutUser
        End Sub

    End Structure

    Public Shared Function PromptConfirmCheckedOutItems(caption As String, items As List(Of SPFileItem)) As Boolean
        Try
            If items Is Nothing OrElse items.Count <= 0 Then
                Return True
            End If

            Dim checkedOutItems = New List(Of CheckedOutFileInfo)

            For Each item In items

                ' This runs before each item, so scanning stops once two checked-out files are
                ' found, because the dialog only tells one file apart from several.
                If checkedOutItems.Count > 1 Then
                    Exit For
                End If

                ' Items without a UniqueID are rebuilt from their path, site and list to read
                ' their status; Guid.Parse throws on a ListID that is not a GUID, and the catch
                ' then returns True.
                If String.IsNullOrEmpty(item.UniqueID) Then

                    Dim fileItem As SPFileItem = SPFileItem.CreateFromFilePath(item.FullFilePath, item.SitePath, Guid.Parse(item.ListID))

                    If Not String.IsNullOrEmpty(fileItem.CheckedOutStatus) AndAlso fileItem.CheckedOutStatus <> "None" Then
                        checkedOutItems.Add(New CheckedOutFileInfo(fileItem))
                    End If
                Else

                    ' Items with a UniqueID count as checked out when CheckedOutUser is non-empty,
                    ' whatever their status says.
                    If Not String.IsNullOrEmpty(item.CheckedOutUser) Then
                        checkedOutItems.Add(New CheckedOutFileInfo(item))
                    End If

                End If
            Next

            If checkedOutItems.Count = 0 Then
                Return True
            End If

            Dim result As DialogResult
            If checkedOutItems.Count = 1 Then
                If checkedOutItems.First.CheckedOutToCurrentUser Then
                    result = MessageBox.Show("You may not be accessing the most up to date version of " + checkedOutItems.First.FileName + " because it is checked out to you." & Environment.NewLine & Environment.NewLine & "Do you want to continue?", caption, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                Else
                    result = MessageBox.Show(checkedOutItems.First.FileName + " is checked out to " + checkedOutItems.First.CheckedOutUser + ". You may not be accessing the most up to date version." & Environment.NewLine & Environment.NewLine & "Do you want to continue?", caption, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                End If

            Else
                result = MessageBox.Show("Your selection contains checked out files. You may not be accessing their most up to date versions." & Environment.NewLine & Environment.NewLine & "Do you want to continue?", caption, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            End If

            Return (result = DialogResult.Yes)
        Catch ex As Exception
            Return True
        End Try
    End Function
End Class
