''' <summary>
''' The legacy e-mail filing dialog's data keys: what it stores on Outlook items.
''' </summary>
Public Class EMailFilingForm

    ''' <summary>The recently used filing locations the dialog keeps per item.</summary>
    Public Class RecentlyUsedDataProvider

        ''' <summary>The item property name under which the recent locations are stored.</summary>
        Public Const OwningApplicationKey As String = "RallaVik.DMF.EmailFiling.RecentlyUsed"

    End Class

End Class
