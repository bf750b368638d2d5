''' <summary>
''' Predicate that tests an item against one extra argument and returns whether it matches.
''' </summary>
Public Delegate Function PredicateWrapperDelegate(Of T, A)(item As T, argument As A) As Boolean
