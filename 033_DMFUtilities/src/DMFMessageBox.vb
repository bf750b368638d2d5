' Wraps Windows Forms message boxes so that every dialog carries a brand title read from the
' running WPF application's resources, and turns exceptions into user-facing error text. Each Show
' method passes its message, that title, a button set and an icon to MessageBox.Show, and the
' question variants return the user's DialogResult. The exception overload of ShowError inspects
' the message text, picks a DMFLanguageCentre message and routes it through ShowError or
' ShowInformation. Callers must run where Application.Current is set, since the title lookup
' depends on it.
Imports System.Windows

Public Class DMFMessageBox
    ''' <summary>
    ''' Read again on every call rather than cached; a missing resource key returns Nothing, and
    ''' ToString on Nothing throws.
    ''' </summary>
    Private Shared ReadOnly Property BrandNameLong() As String
        Get
            Return Application.Current.Resources("_DMF_BrandNameLong").ToString
        End Get
    End Property
    Public Shared Sub ShowMessage(msg As String)
        System.Windows.Forms.MessageBox.Show(msg, BrandNameLong, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.None)
    End Sub
    Public Shared Sub ShowInformation(msg As String)
        System.Windows.Forms.MessageBox.Show(msg, BrandNameLong, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Asterisk)
    End Sub
    ''' <summary>
    ''' Shows the generic error text with the error icon.
    ''' </summary>
    Public Shared Sub ShowError()
        ShowError(DMFLanguageCentre._GenericError)
    End Sub
    Public Shared Sub ShowError(ex As Exception, brand As String, path As String, Optional server As RallaVik.DMF.ServiceTypes.Server = Nothing)
        Try
            ' Checks run in order and the first match wins, so a message holding both "503" and
            ' "401" gets the timeout text. The server title is passed only when path is non-empty
            ' and a server is given; otherwise the title is empty.
            If ex.Message.Contains("503") OrElse ex.Message.ToLower.Contains("timed out") OrElse ex.Message.ToLower.Contains("timeout") Then
                If Not String.IsNullOrEmpty(path) Then
                    If Not IsNothing(server) Then
                        ShowError(DMFLanguageCentre._GenericTimeout(brand, server.Title))
                    Else
                        ShowError(DMFLanguageCentre._GenericTimeout(brand, ""))
                    End If

                Else
                    ShowError(DMFLanguageCentre._GenericTimeout(brand, ""))
                End If
            ElseIf ex.Message.Contains("enough quota is available to process this command") Then
                ShowError(DMFLanguageCentre._GenericQuotaError)
            ElseIf ex.Message.ToLower.Contains("spquerythrottledexception") OrElse ex.Message.StartsWith(Application.Current.Resources("_DMF_LiteThresholdLimitMessage").ToString) OrElse ex.Message.StartsWith(Application.Current.Resources("_DMF_ListViewThresholdLimitPhrase").ToString) Then
                ShowError(DMFLanguageCentre._QueryThrottleMessage)
            ElseIf ex.Message.ToLower.Contains("401") Then
                ' A 401 is shown with the information icon rather than the error icon.
                ShowInformation(DMFLanguageCentre._AccessDenied)
            Else
                ShowError(DMFLanguageCentre._GenericError)
            End If
        Catch ex2 As Exception
            Trace.WriteError(ex2)
            ShowError(DMFLanguageCentre._GenericError)
        End Try
    End Sub
    Public Shared Sub ShowError(msg As String)
        System.Windows.Forms.MessageBox.Show(msg, BrandNameLong, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
    End Sub
    ''' <summary>
    ''' Writes only to the trace and shows no dialog.
    ''' </summary>
    Public Shared Sub ShowDebugError(msg As String)
        Trace.WriteError(msg)
    End Sub
    ''' <summary>
    ''' Closing the box with Escape or the close button also returns Cancel.
    ''' </summary>
    Public Shared Function ShowYesNoCancel(msg As String) As Windows.Forms.DialogResult
        Return System.Windows.Forms.MessageBox.Show(msg, BrandNameLong, Windows.Forms.MessageBoxButtons.YesNoCancel, Windows.Forms.MessageBoxIcon.Question)
    End Function
    Public Shared Function ShowYesNo(msg As String) As Windows.Forms.DialogResult
        Return System.Windows.Forms.MessageBox.Show(msg, BrandNameLong, Windows.Forms.MessageBoxButtons.YesNo, Windows.Forms.MessageBoxIcon.Question)
    End Function
    Public Shared Sub ShowOk(msg As String)
        System.Windows.Forms.MessageBox.Show(msg, BrandNameLong, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
    End Sub
    Public Shared Sub ShowOk(msg As String, icon As Windows.Forms.MessageBoxIcon)
        System.Windows.Forms.MessageBox.Show(msg, BrandNameLong, Windows.Forms.MessageBoxButtons.OK, icon)
    End Sub
    Public Shared Function ShowOkCancel(msg As String) As Windows.Forms.DialogResult
        Return System.Windows.Forms.MessageBox.Show(msg, BrandNameLong, Windows.Forms.MessageBoxButtons.OKCancel, Windows.Forms.MessageBoxIcon.Question)
    End Function
End Class
