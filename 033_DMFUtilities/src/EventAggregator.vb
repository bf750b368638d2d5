Imports System.Threading

''' <summary>
''' Subscriptions are keyed by the exact type argument T of Publish. A derived payload published as
''' its own type does not reach subscribers of its base type.
''' </summary>
Public NotInheritable Class EventAggregator
    Private ReadOnly _lock As New Object()
    Private ReadOnly _subscriptions As New Dictionary(Of Type, List(Of ISubscription))
    ''' <summary>
    ''' This non-generic view lets one list hold subscriptions for any T.
    ''' </summary>
    Private Interface ISubscription
        ReadOnly Property ThreadOption() As EventThreadOption
        Function GetHandler() As Action(Of Object)
    End Interface

    Private NotInheritable Class Subscription(Of T)
        Implements ISubscription
        Private ReadOnly _action As DelegateReference
        Private ReadOnly _filter As DelegateReference
        Private _ThreadOption As EventThreadOption
        'This is just added so the user of the subscription 
        'can read html option, and decide whether to force marshalling to UI thread (we require it in this project), or not.
        Public ReadOnly Property ThreadOption() As EventThreadOption Implements ISubscription.ThreadOption
            Get
                Return _ThreadOption
            End Get
        End Property

        ''' <summary>Initializes a new instance of the <see cref="Subscription(Of T)" /> class.</summary>
        ''' <param name="action">The action.</param>
        ''' <param name="filter">The filter.</param>
        ''' <param name="keepAlive">
        ''' If set to <c>true</c> keeps a strong reference to the action and filter, avoiding
        ''' garbage collection.
        ''' </param>
        Public Sub New(action As Action(Of T), filter As Predicate(Of T), threadOption As EventThreadOption, keepAlive As Boolean)
            _action = New DelegateReference([action], keepAlive)
            If filter IsNot Nothing Then
                _filter = New DelegateReference(filter, keepAlive)
            End If
            _ThreadOption = threadOption
        End Sub
        Public Function GetHandler() As Action(Of Object) Implements ISubscription.GetHandler
            ' This is Nothing once a weakly held target has been collected. Publish then prunes
            ' the subscription.
            Dim actionReference = DirectCast(_action.TryGetDelegate(), Action(Of T))
            If actionReference Is Nothing Then
                Return Nothing
            End If

            Dim filterReference As Predicate(Of T) = Nothing
            If _filter IsNot Nothing Then
                filterReference = DirectCast(_filter.TryGetDelegate(), Predicate(Of T))
                ' If the filter's target has been collected, the whole subscription counts as
                ' dead, even if the action's target is still alive.
                If filterReference Is Nothing Then
                    Return Nothing
                End If
            End If
            ' The resolved delegates are captured here. That keeps the targets alive until the
            ' queued or inline call finishes.
            Return Sub(payload)
                       Dim castPayload = CType(payload, T)
                       If filterReference Is Nothing OrElse filterReference(castPayload) Then
                           actionReference(castPayload)
                       End If
                   End Sub
        End Function
    End Class
    ''' <summary>Creates delegate reference.</summary>
    Private NotInheritable Class DelegateReference
        Private ReadOnly _strong As [Delegate]
        Private ReadOnly _weakTarget As WeakReference
        Private ReadOnly _method As Reflection.MethodInfo
        Private ReadOnly _delegateType As Type

        ''' <summary>Initializes a new instance of the <see cref="DelegateReference" /> class.</summary>
        ''' <param name="target">The target delegate.</param>
        ''' <param name="keepAlive">
        ''' If <c>true</c>, registers the target with a strong reference. If <c>false</c> registers
        ''' the target with a <see cref="WeakReference" />.
        ''' </param>
        Public Sub New(target As [Delegate], keepAlive As Boolean)
            If keepAlive OrElse target.Target Is Nothing Then
                _strong = target
            Else
                ' Only the target is held weakly. A weak reference to the delegate itself would be
                ' its sole holder, so the delegate could be collected at once.
                _weakTarget = New WeakReference(target.Target)
                _method = target.Method
                _delegateType = target.[GetType]()
            End If
        End Sub

        ''' <summary>The referenced delegate.</summary>
        ''' <returns>
        ''' A Delegate matching the signature of the reference delegate(for example, Action(Of
        ''' String)), assuming the original target object is still alive. Otherwise null.
        ''' </returns>
        Public Function TryGetDelegate() As [Delegate]
            If _strong IsNot Nothing Then
                Return _strong
            End If

            Dim target = _weakTarget.Target
            ' A new delegate is built on each call from the stored method and the live target.
            Return If(target IsNot Nothing, [Delegate].CreateDelegate(_delegateType, target, _method), Nothing)
        End Function
    End Class

    ''' <summary>
    ''' Adds the specified Action to the subscribers' collection with the specified filter and threading option.
    ''' </summary>
    ''' <typeparam name="T">
    ''' The type of message that the action will be registered for.
    ''' </typeparam>
    ''' <param name="action">The action to publish.</param>
    ''' <param name="threadOption">The thread option.</param>
    ''' <param name="keepSubscriberReferenceAlive">
    ''' If <see langword="true" />, the EventAggregator will keep a strong reference to the subscriber. The default is <see langword="false" />.
    ''' </param>
    ''' <param name="filter">Subscription filter delegate.</param>
    ''' <returns>A <see cref="SubscriptionToken" /> used to unsubscribe from the event.</returns>
    Public Function Subscribe(Of T)(action As Action(Of T), threadOption As EventThreadOption, keepSubscriberReferenceAlive As Boolean, Optional filter As Predicate(Of T) = Nothing) As SubscriptionToken
        ' A Nothing filter means every payload is delivered.
        If action Is Nothing Then Throw New ArgumentNullException("action")

        Dim subscription As New Subscription(Of T)([action], filter, threadOption, keepSubscriberReferenceAlive)

        ' The token keeps this aggregator and the subscription reachable until it is disposed.
        Dim token As New SubscriptionToken(Sub() Unsubscribe(GetType(T), subscription))
        SyncLock _lock
            Dim subs As List(Of ISubscription) = Nothing
            If Not _subscriptions.TryGetValue(GetType(T), subs) Then
                subs = New List(Of ISubscription)()
                _subscriptions.Add(GetType(T), subs)
            End If
            subs.Add(subscription)
        End SyncLock
        Return token
    End Function

    Public Overloads Sub Publish(Of T)(payload As T)
        Dim actionsToExecute = New List(Of KeyValuePair(Of EventThreadOption, Action(Of Object)))()
        SyncLock _lock
            Dim subs As List(Of ISubscription) = Nothing
            If Not _subscriptions.TryGetValue(GetType(T), subs) Then
                ' With no subscribers for T, publishing does nothing.
                Return
            End If

            ' Going backwards keeps RemoveAt(i) from shifting entries not yet visited. It also
            ' means handlers run newest-first.
            For i As Integer = subs.Count - 1 To 0 Step -1
                Dim subscription = subs(i).GetHandler()

                If subscription Is Nothing Then
                    subs.RemoveAt(i)
                Else
                    actionsToExecute.Add(New KeyValuePair(Of EventThreadOption, Action(Of Object))(subs(i).ThreadOption, subscription))
                End If
            Next
        End SyncLock
        ' Handlers run after the lock is released. A handler can then subscribe, publish or
        ' dispose a token without deadlocking or changing the list mid-loop.
        For Each action In actionsToExecute
            If action.Key = EventThreadOption.BackgroundThread Then
                ThreadPool.QueueUserWorkItem(
                    Sub()
                        Try
                            ' An exception escaping a thread-pool work item would end the process,
                            ' so it is logged here instead.
                            action.Value.Invoke(payload)
                        Catch ex As Exception
                            Trace.WriteWarning($"Background handler for {GetType(T).Name} failed: {ex}")
                        End Try
                    End Sub)
            Else
                ' Every option other than BackgroundThread runs inline on the publishing thread.
                ' An exception here reaches the caller and skips the remaining handlers.
                action.Value.Invoke(payload)
            End If
        Next
    End Sub

    ''' <summary>Unsubscribes the specified Action.</summary>
    ''' <param name="eventType">The event type.</param>
    ''' <param name="subscription">The subscription.</param>
    Private Sub Unsubscribe(eventType As Type, subscription As ISubscription)
        SyncLock _lock
            Dim subs As List(Of ISubscription) = Nothing
            If _subscriptions.TryGetValue(eventType, subs) Then
                ' Removal is by reference. If the entry was already pruned, this does nothing.
                subs.Remove(subscription)
            End If
        End SyncLock
    End Sub
End Class

''' <summary>Allows to unsubscribe action without having access to it's owner.</summary>
Public NotInheritable Class SubscriptionToken
    Implements IDisposable
    Private _unsubscribe As Action

    ''' <summary>Initializes a new instance of the <see cref="SubscriptionToken" /> class.</summary>
    ''' <param name="unsubscribe">The callback to execute when the subscription is disposed.</param>
    Friend Sub New(unsubscribe As Action)
        _unsubscribe = unsubscribe
    End Sub

    ''' <summary>Disposes the subscription, removing it from the {{EventAggregator}}.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The exchange makes unsubscribe run at most once, even when Dispose is called repeatedly
        ' or concurrently.
        Dim unsubscribe As Action = Interlocked.Exchange(_unsubscribe, Nothing)
        If unsubscribe IsNot Nothing Then
            unsubscribe()
        End If
    End Sub
End Class
