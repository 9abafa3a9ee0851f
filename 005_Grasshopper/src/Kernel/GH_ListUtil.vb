Imports System.Collections.Generic

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Provides static methods for manipulating lists.
  ''' </summary>
  Public NotInheritable Class GH_ListUtil
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Removes all null/nothing/nill references reference from a list of T.
    ''' </summary>
    ''' <typeparam name="T">Type parameter.</typeparam>
    ''' <param name="L">List instance.</param>
    ''' <returns>Returns a copy of the original list without any null elements. 
    ''' The original list is not affected by this method.</returns>
    Public Shared Function RemoveNullRefs(Of T)(ByVal L As List(Of T)) As List(Of T)
      ' A Nothing list gives Nothing. Otherwise a new list is always returned, even when no
      ' element was removed.
      If (L Is Nothing) Then Return Nothing

      ' The source count is an upper bound on the result, so the capacity is preset to it.
      Dim rc As New List(Of T)(L.Count)
      For i As Integer = 0 To L.Count - 1
        ' For value-type T no element is Nothing, so every element is kept. The counting methods
        ' below behave the same way for value types.
        If (L(i) IsNot Nothing) Then rc.Add(L(i))
      Next

      Return rc
    End Function

    ''' <summary>
    ''' Counts all null/nothing/nill references in a list of T. The list is not 
    ''' affected by this method.
    ''' </summary>
    ''' <typeparam name="T">Type parameter.</typeparam>
    ''' <param name="L">List instance.</param>
    ''' <returns>All null or nothing references in a list of T.</returns>
    Public Shared Function CountNullRefs(Of T)(ByVal L As List(Of T)) As Integer
      ' A Nothing list counts as having no nulls.
      If (L Is Nothing) Then Return 0

      Dim count As Integer = 0
      For i As Integer = 0 To L.Count - 1
        If (L(i) Is Nothing) Then count += 1
      Next

      Return count
    End Function

    ''' <summary>
    ''' Counts all non-null, non-nothing and non-nill references in a list of T. 
    ''' The list is not affected by this method.
    ''' </summary>
    ''' <typeparam name="T">Type parameter.</typeparam>
    ''' <param name="L">List instance.</param>
    ''' <returns>All non-null, non-nothing and non-nill references in a list of T.</returns>
    Public Shared Function CountNonNullRefs(Of T)(ByVal L As List(Of T)) As Integer
      If (L Is Nothing) Then Return 0

      Dim rc As Integer = 0
      For i As Integer = 0 To L.Count - 1
        If (L(i) IsNot Nothing) Then rc += 1
      Next

      Return rc
    End Function

    ''' <summary>
    ''' Verifies that a list contains at least N safe items.
    ''' </summary>
    ''' <typeparam name="T">Type parameter.</typeparam>
    ''' <param name="L">List instance.</param>
    ''' <param name="N">Number of items to validate.</param>
    ''' <returns>True if the list contains at least N non-nill, non-nothing and non-null references.</returns>
    Public Shared Function EnsureNonNullCount(Of T)(ByVal L As List(Of T), ByVal N As Integer) As Boolean
      ' This check comes before the Nothing check, so N <= 0 succeeds even for a Nothing list.
      If (N <= 0) Then Return True
      If (L Is Nothing) Then Return False

      Dim count As Integer = 0
      For i As Integer = 0 To L.Count - 1
        If (L(i) IsNot Nothing) Then
          count += 1
          ' Stops scanning as soon as the Nth non-null element is found.
          If (count >= N) Then Return True
        End If
      Next
      Return False
    End Function

    ''' <summary>
    ''' Scans the list until it finds the first item that can be properly referenced.
    ''' </summary>
    ''' <typeparam name="T">Type parameter.</typeparam>
    ''' <param name="L">List instance.</param>
    ''' <returns>
    ''' Index of the first non-null, non-nill or non-nothing reference.
    ''' -1 if no such item exists in the list.
    ''' </returns>
    Public Shared Function FirstNonNullItem(Of T)(ByVal L As List(Of T)) As Integer
      ' Returns -1 for a Nothing, empty or all-null list.
      If (L Is Nothing) Then Return -1

      For i As Integer = 0 To L.Count - 1
        If (L(i) IsNot Nothing) Then Return i
      Next

      Return -1
    End Function
  End Class
End Namespace
