' Filters and projects a sequence in one pass. SelectWhere checks its arguments at once and hands
' off to a lazy iterator. The iterator calls the delegate for each element and yields only the
' results the delegate accepts.
Imports System.Runtime.CompilerServices

Friend Module LinqExt
  <Extension()>
  Public Function SelectWhere(Of TSource, TResult)(ByVal source As System.Collections.Generic.IEnumerable(Of TSource), ByVal predicate As WhereSelectDelegate(Of TSource, TResult)) As System.Collections.Generic.IEnumerable(Of TResult)
    If source Is Nothing Then Throw New ArgumentNullException("source")
    If predicate Is Nothing Then Throw New ArgumentNullException("predicate")
    Return WhereIterator(Of TSource, TResult)(source, predicate)
  End Function

  Private Iterator Function WhereIterator(Of TSource, TResult)(ByVal source As System.Collections.Generic.IEnumerable(Of TSource), ByVal predicate As WhereSelectDelegate(Of TSource, TResult)) As System.Collections.Generic.IEnumerable(Of TResult)
    ' Starts at -1 and is incremented before each call, so the first element gets index 0.
    Dim index = -1
    For Each element In source
      index += 1
      Dim res As TResult
      If CBool(predicate(element, index, res)) Then Yield res
    Next
  End Function

  Public Delegate Function WhereSelectDelegate(Of TSource, TResult)(ByVal source As TSource, ByVal index As Integer, ByRef selectRes As TResult) As Object
End Module
