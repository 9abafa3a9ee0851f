' Builds a SortedList from a sequence through key and element selectors, presizing it when the
' source is an ICollection.
Namespace Grasshopper.Rhinoceros

  Friend Module EnumerableExtensions

    Public Function ToSortedList(Of TSource, TKey, TElement)(source As IEnumerable(Of TSource), keySelector As Func(Of TSource, TKey), elementSelector As Func(Of TSource, TElement)) As SortedList(Of TKey, TElement)
      Dim collection As ICollection = TryCast(source, ICollection)
      Dim capacity As Integer = If(collection IsNot Nothing, collection.Count, 0)
      Dim list As New SortedList(Of TKey, TElement)(capacity)
      For Each item As TSource In source
        ' SortedList.Add throws on a duplicate key.
        list.Add(keySelector(item), elementSelector(item))
      Next
      Return list
    End Function

  End Module

End Namespace
