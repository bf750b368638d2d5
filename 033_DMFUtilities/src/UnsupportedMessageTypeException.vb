''' <summary>
''' Exceptions generated when DMF user tries to save a non-standard DMF item type for native file support.
''' </summary>
Public Class UnsupportedMessageTypeException
	Inherits Exception

	''' <summary>
	''' ID of the unsupported EntryID
	''' </summary>
	Public EntryID As String
	Public Sub New(id As String)
		EntryID = id
	End Sub

	''' <summary>
	''' The text is looked up in the current language pack each time it is read, not fixed at
	''' construction.
	''' </summary>
	Public Overrides ReadOnly Property Message As String
		Get
			Return DMFLanguageCentre._SaveInvalidType()
		End Get
	End Property
End Class
