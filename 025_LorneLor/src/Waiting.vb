''' <summary>
''' Counts Start and Finish calls to show picWaiting; count starts at 1, so hiding it needs one more
''' Finish than Start.
''' </summary>
Public Class Waiting
    Private count As Int32 = 1

    Public Sub Start()
        count += 1
        picWaiting.Visible = True
    End Sub

    Public Sub Finish()
        If count > 0 Then
            count -= 1
        End If
        If count = 0 Then
            picWaiting.Visible = False
        End If
    End Sub

End Class
