Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports RallaVik.DMF.ServiceTypes

Public Class ChannelFactories

    ''' <summary>
    ''' List of open ChannelFactories.
    ''' </summary>
    Private Shared _Factories As List(Of IChannelFactory)

    ''' <summary>
    ''' Used for Synchronization to avoid corruption of the 
    ''' Factories list.
    ''' </summary>
    Private Shared FactoryLock As Object = New Object()

    ''' <summary>
    ''' The list of Factories as a property to avoid Uninitialized 
    ''' calls as a member variable. 
    ''' </summary>
    Private Shared ReadOnly Property Factories() As List(Of IChannelFactory)
        Get
            ' This is reached only from inside FactoryLock blocks, so the list is created once.
            If (_Factories Is Nothing) Then
                _Factories = New List(Of IChannelFactory)()
            End If
            Return _Factories
        End Get
    End Property

    ''' <summary>
    ''' Adds an IChannelFactory to the list of Factories TS.
    ''' </summary>
    ''' <param name="factory">The factory to add.</param>
    Public Shared Sub Add(factory As IChannelFactory)

        SyncLock (FactoryLock)
            Factories.Add(factory)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes clsoed channels from the Factories TS.
    ''' </summary>
    Public Shared Sub RemoveClosed()
        SyncLock (FactoryLock)

            ' Closed factories are gathered first and removed afterwards. Removing from Factories
            ' inside the For Each would break the enumerator.
            Dim removeFactories As New List(Of IChannelFactory)()

            For Each factory As IChannelFactory In Factories

                ' Since Closed is a terminal state
                ' a simple check for Equivlence should be safe
                If (factory.State = CommunicationState.Closed) Then
                    removeFactories.Add(factory)
                End If
            Next

            For Each factory As IChannelFactory In removeFactories

                Factories.Remove(factory)
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Close off and dispose of all open ChannelFactories.
    ''' </summary>
    Public Shared Sub CloseAll()
        SyncLock (FactoryLock)
            ' Clean off any other factories might have been
            ' closed in other ways but had not yet been removed.
            For Each factory As IChannelFactory In Factories
                Try
                    factory.Close()
                Catch ex As Exception
                    ' Close throws on a faulted factory. Abort still moves it to Closed, so
                    ' RemoveClosed below drops it.
                    factory.Abort()
                End Try
            Next
            ' This re-enters FactoryLock on the same thread. Monitor locks are reentrant, so it
            ' does not deadlock.
            RemoveClosed()
        End SyncLock

    End Sub

End Class
