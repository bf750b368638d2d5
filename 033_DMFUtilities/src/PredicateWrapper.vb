' Turns a two-parameter test plus a stored argument into a Predicate(Of T), so callers can filter
' by a value without writing a closure.
Imports System

#Region "Delegates and Wrapper"
Public Delegate Function PredicateWrapperDelegate(Of T, A)(item As T, arg As A) As Boolean

Public Class PredicateWrapper(Of T, A)
   Private _argument As A
   Private _wrapperDelegate As PredicateWrapperDelegate(Of T, A)

   Public Sub New(
      argument As A,
      wrapperDelegate As PredicateWrapperDelegate(Of T, A))
      _argument = argument
      _wrapperDelegate = wrapperDelegate
   End Sub

   Private Function InnerPredicate(item As T) As Boolean
      Return _wrapperDelegate.Invoke(item, _argument)
   End Function

   ''' <summary>
   ''' Implicit conversion: the returned delegate points at this wrapper's InnerPredicate, so every
   ''' call passes the argument stored at construction.
   ''' </summary>
   Public Shared Widening Operator CType(wrapper As PredicateWrapper(Of T, A)) As Predicate(Of T)
      Return AddressOf wrapper.InnerPredicate
   End Operator
End Class
#End Region
