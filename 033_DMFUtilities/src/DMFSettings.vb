Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.ServiceTypes.ServiceContracts
Imports RallaVik.DMF.ServiceProxy

''' <summary>
''' Class that represents present DMF User settings.
''' </summary>
Public Class DMFSettings


	''' <summary>
	''' Options are fetched from the registry service on the first read of Current. Lazy's
	''' default mode lets only one thread run the fetch.
	''' </summary>
	Private Shared s_current As New Lazy(Of UserOptions)(Function()
															 Return GetUserOptions()
														 End Function)

	''' <summary>
	''' The local service process does not subscribe, because its Current reads always go
	''' through the callback instead.
	''' </summary>
	Shared Sub New()
		If Not LocalServiceCallbacks.IsLocalServiceProcess Then
			AddHandler RegistryServiceEvents.Current.UserOptionsChanged, AddressOf OnUserOptionsChanged
		End If
	End Sub

	''' <summary>
	''' Gets or sets the current user settings.
	''' </summary>
	''' <value>
	''' The current user settings.
	''' </value>
	Public Shared Property Current As UserOptions
		Get
			If LocalServiceCallbacks.IsLocalServiceProcess Then
				Return LocalServiceCallbacks.GetUserOptionsCallback.Invoke()
			End If

			' A fetch that returned Nothing is not kept. Replacing the Lazy makes the next
			' read call the service again.
			If s_current.IsValueCreated AndAlso IsNothing(s_current.Value) Then
				s_current = New Lazy(Of UserOptions)(Function()
														 Return GetUserOptions()
													 End Function)
			End If
			Return s_current.Value
		End Get
		Set(value As UserOptions)
			' The assigned value is captured as it is. Later reads return it until a change
			' event or another set replaces it.
			s_current = New Lazy(Of UserOptions)(Function()
													 Return value
												 End Function)
		End Set
	End Property


	Private Shared Function GetUserOptions() As UserOptions
		Dim getOptions As UserOptions = Nothing

		' This returns Nothing unless the channel call assigns getOptions.
		ServiceClient.RegistryServiceNoCallBack.RunOnChannel(Sub(proxy As IRegistryServicesNoCallBack)
																 getOptions = proxy.GetUserOptions()
															 End Sub)

		Return getOptions
	End Function


	''' <summary>
	''' Called when the RegistryServiceEvent's UserOptionsChanged event is fired
	''' so we can update our current UserOptions to the most recent values.
	''' </summary>
	''' <param name="sender">Sender object firing the user options changed event.</param>
	''' <param name="e">Event data for the user options changed event.</param>
	Private Shared Sub OnUserOptionsChanged(sender As Object, e As UserOptionsChangedEventArgs)
		' The event's options replace the cached ones without calling the service again.
		s_current = New Lazy(Of UserOptions)(Function()
												 Return e.UserOptions
											 End Function)
	End Sub
End Class
