' Wraps a NameValueCollection of document user text and exposes it both as a read-only dictionary
' and as a positional list of key/value pairs. Instances come from a RhinoDoc string table, an
' existing collection or a pair sequence. The Remove, Merge, Ensure and Update range methods and
' their operators return new instances, and CollectionForWrite copies the underlying collection
' only on the first actual change. Values pass through UserTextExtensions.ToInternalValue on the
' way in and ToExternalValue on the way out. A default instance holds no collection, while every
' empty instance built by the constructors shares Empty's collection, so equality can often
' short-circuit on a reference check.
Imports System.Collections.Specialized
Imports Grasshopper.Kernel.Equivalence
Imports GH_IO
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Runtime

Namespace Grasshopper.Rhinoceros

  ''' <summary>
  ''' Represents a set of document user text keys and their associated values.
  ''' </summary>
  <DebuggerDisplay("Count = {Count}")>
  Public Structure ModelUserText
    Implements GH_ISerializable
    Implements IReadOnlyList(Of KeyValuePair(Of String, String))
    Implements IReadOnlyDictionary(Of String, String)
    Implements IEquatable(Of ModelUserText)
    Implements IEquivatable(Of ModelUserText)
    Implements IStructuralEquatable

    ''' <summary>
    ''' Represents an empty user text collection.
    ''' </summary>
    Public Shared ReadOnly Empty As New ModelUserText

    ''' <summary>
    ''' Gives Empty a real zero-length collection, so Empty is not default (IsDefault False, IsEmpty
    ''' True); constructors then reuse this one collection for every empty result.
    ''' </summary>
    Shared Sub New()
      Empty.CollectionForRead = CollectionForWrite()
    End Sub

    ''' <summary>
    ''' The <see cref="IEqualityComparer"/> that will be used for comparing keys, 
    ''' that is user text keys are compared using a case-insensitive invariant culture comparer.
    ''' </summary>
    Friend Shared ReadOnly KeyComparer As IEqualityComparer(Of String) = StringComparer.InvariantCultureIgnoreCase

    ''' <summary>
    ''' The <see cref="IEqualityComparer"/> that will be used for determining equality of values.
    ''' </summary>
    Friend Shared ReadOnly ValueComparer As IEqualityComparer(Of String) = StringComparer.InvariantCulture

    ' most of the time we only access the collection for reading purposes
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Private CollectionForRead As NameValueCollection

    ''' <summary>
    ''' Allocates a fresh collection; the shared constructor is the only caller, and it uses it to
    ''' seed Empty.
    ''' </summary>
    Private Shared Function CollectionForWrite() As NameValueCollection
      Return New NameValueCollection
    End Function

    ''' <summary>
    ''' Copy-on-write helper: while target still refers to the caller's current collection, it
    ''' replaces target with a copy, or with a new collection when current is Nothing, and returns
    ''' it. Later calls find target already detached and return it unchanged. For example, a merge
    ''' with two changes copies once on the first change and writes the second into that same copy,
    ''' while a call with no changes leaves target equal to current and allocates nothing.
    ''' </summary>
    Private Shared Function CollectionForWrite(current As NameValueCollection, ByRef target As NameValueCollection) As NameValueCollection
      If ReferenceEquals(current, target) Then
        target = If(current Is Nothing, New NameValueCollection, New NameValueCollection(current))
      End If
      Return target
    End Function

    ''' <summary>
    ''' Only the count and the last stored entry feed the hash, with the key hashed
    ''' case-insensitively and the raw value hashed invariantly. A default instance gives 0 and an
    ''' empty one Int32.MinValue. For three entries the result is 3 Xor hash(last key) Xor hash(last
    ''' value).
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      If CollectionForRead Is Nothing Then
        Return 0
      End If
      If CollectionForRead.Count = 0 Then
        Return Int32.MinValue
      End If
      Return CollectionForRead.Count Xor
             KeyComparer.GetHashCode(CollectionForRead.GetKey(CollectionForRead.Count - 1)) Xor
             ValueComparer.GetHashCode(CollectionForRead.Get(CollectionForRead.Count - 1))
    End Function

    ''' <summary>
    ''' A raw NameValueCollection is first wrapped by the Friend constructor, so a zero-length one
    ''' becomes Empty's collection and matches any empty instance by reference; any other object
    ''' that is not a ModelUserText is unequal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
      If TypeOf obj Is NameValueCollection Then
        Return Equals(New ModelUserText(CType(obj, NameValueCollection)))
      End If
      Return TypeOf obj Is ModelUserText AndAlso Equals(CType(obj, ModelUserText))
    End Function

    Public Overloads Function Equals(other As ModelUserText) As Boolean Implements IEquatable(Of ModelUserText).Equals
      ' Same reference covers two default instances, two empty instances sharing Empty's
      ' collection, and a range-method result that changed nothing.
      If ReferenceEquals(CollectionForRead, other.CollectionForRead) Then
        Return True
      End If
      If CollectionForRead Is Nothing OrElse other.CollectionForRead Is Nothing Then
        Return False
      End If
      If CollectionForRead.Count <> other.CollectionForRead.Count Then
        Return False
      End If
      ' Entries are compared pairwise by position, so the same entries in a different order are
      ' unequal; the values seen here are the externalized ones produced by the enumerator.
      For Each pair In Me.Zip(other, Function(left, right) (left, right))
        If Not KeyComparer.Equals(pair.Item1.Key, pair.Item2.Key) Then
          Return False
        End If

        If Not ValueComparer.Equals(pair.Item1.Value, pair.Item2.Value) Then
          Return False
        End If
      Next
      Return True
    End Function

    ''' <summary>
    ''' When either side is default, the decision goes to the comparer as a nullable pair, with
    ''' Nothing for the default side; otherwise the structural Equals below compares values using
    ''' the comparer as an IEqualityComparer.
    ''' </summary>
    Private Function Equivalents(other As ModelUserText, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of ModelUserText).Equivalents
      If Me.IsDefault OrElse other.IsDefault Then
        Return comparer.Equivalents(Of ModelUserText)(If(Not Me.IsDefault, New ModelUserText?(Me), Nothing),
                                  If(Not other.IsDefault, New ModelUserText?(other), Nothing))
      End If

      Return Equals(other, TryCast(comparer, IEqualityComparer))
    End Function

    ''' <summary>
    ''' Follows the IEquatable Equals step by step, except that values are compared with the
    ''' supplied comparer; keys still use KeyComparer.
    ''' </summary>
    Private Overloads Function Equals(other As Object, comparer As IEqualityComparer) As Boolean Implements IStructuralEquatable.Equals
      If Not TypeOf other Is ModelUserText Then
        Return False
      End If

      Dim otherUserText = DirectCast(other, ModelUserText)
      Dim otherCollection As NameValueCollection = otherUserText.CollectionForRead
      If ReferenceEquals(CollectionForRead, otherCollection) Then
        Return True
      End If
      If CollectionForRead Is Nothing OrElse otherCollection Is Nothing Then
        Return False
      End If
      If CollectionForRead.Count <> otherCollection.Count Then
        Return False
      End If
      For Each pair In Me.Zip(otherUserText, Function(left, right) (left, right))
        If Not KeyComparer.Equals(pair.Item1.Key, pair.Item2.Key) Then
          Return False
        End If

        If Not comparer.Equals(pair.Item1.Value, pair.Item2.Value) Then
          Return False
        End If
      Next
      Return True
    End Function

    ''' <summary>
    ''' Counterpart of the structural Equals: count and last key as in GetHashCode, with the last
    ''' raw value hashed by the supplied comparer.
    ''' </summary>
    Private Overloads Function GetHashCode(comparer As IEqualityComparer) As Integer Implements IStructuralEquatable.GetHashCode
      If CollectionForRead Is Nothing Then
        Return 0
      End If

      If CollectionForRead.Count = 0 Then
        Return Int32.MinValue
      End If

      Return CollectionForRead.Count Xor
             KeyComparer.GetHashCode(CollectionForRead.GetKey(CollectionForRead.Count - 1)) Xor
             comparer.GetHashCode(CollectionForRead.Get(CollectionForRead.Count - 1))

    End Function

    ''' <summary>
    ''' Both operators go through the IEquatable Equals, so entry order matters and keys match
    ''' case-insensitively.
    ''' </summary>
    Public Shared Operator =(left As ModelUserText, right As ModelUserText) As Boolean
      Return left.Equals(right)
    End Operator

    Public Shared Operator <>(left As ModelUserText, right As ModelUserText) As Boolean
      Return Not left.Equals(right)
    End Operator

    ''' <summary>
    ''' Count is re-read on each step and every pair goes through Item(index), so yielded values are
    ''' externalized; default and empty instances yield nothing.
    ''' </summary>
    Private Iterator Function Enumerator() As IEnumerator(Of KeyValuePair(Of String, String))
      If IsDefaultOrEmpty Then
        Return
      End If

      Dim index As Integer = 0
      While index < Count
        Yield Me.Item(index)
        index += 1
      End While

    End Function

    ''' <summary>
    ''' The collection reference and its length are captured when enumeration starts; keys are
    ''' yielded as stored, without conversion.
    ''' </summary>
    Private Iterator Function KeysEnumerator() As IEnumerable(Of String)
      Dim collection = CollectionForRead

      Dim length = If(collection Is Nothing, 0, collection.Count)
      ' if the length of the collection did not change, we could cache the instance
      For index As Integer = 0 To length - 1
        Yield collection.GetKey(index)
      Next

    End Function

    ''' <summary>
    ''' Like KeysEnumerator, but each value passes through ToExternalValue, matching what Item and
    ''' the pair enumerator return.
    ''' </summary>
    Private Iterator Function ValuesEnumerator() As IEnumerable(Of String)
      Dim collection = CollectionForRead

      Dim length = If(collection Is Nothing, 0, collection.Count)
      ' if the length of the collection did not change, we could cache the instance
      For index As Integer = 0 To length - 1
        Yield UserTextExtensions.ToExternalValue(collection.Get(index))
      Next

    End Function

    Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of String, String)) Implements IEnumerable(Of KeyValuePair(Of String, String)).GetEnumerator
      Return Enumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return Enumerator()
    End Function

    Public ReadOnly Property Count As Integer Implements IReadOnlyCollection(Of KeyValuePair(Of String, String)).Count
      Get
        ' A default instance reports 0, which also makes IsEmpty True for it.
        Return If(CollectionForRead Is Nothing, 0, CollectionForRead.Count)
      End Get
    End Property

    Default Public ReadOnly Property Item(key As String) As String Implements IReadOnlyDictionary(Of String, String).Item
      Get
        ' On a default instance the null-conditional passes Nothing to ToExternalValue instead of
        ' throwing.
        Return UserTextExtensions.ToExternalValue(CollectionForRead?.Get(key))
      End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As KeyValuePair(Of String, String) Implements IReadOnlyList(Of KeyValuePair(Of String, String)).Item
      Get
        ' Indexing an empty array makes any index on a default instance throw
        ' IndexOutOfRangeException.
        If CollectionForRead Is Nothing Then
          Return Array.Empty(Of KeyValuePair(Of String, String))()(index)
        End If
        Return New KeyValuePair(Of String, String)(CollectionForRead.GetKey(index),
                                                   UserTextExtensions.ToExternalValue(CollectionForRead.Get(index)))
      End Get
    End Property

    Public ReadOnly Property Keys As IEnumerable(Of String) Implements IReadOnlyDictionary(Of String, String).Keys
      Get
        Return KeysEnumerator()
      End Get
    End Property

    Public Function ContainsKey(key As String) As Boolean Implements IReadOnlyDictionary(Of String, String).ContainsKey
      ' Checks the raw stored value, so a key holding CommonObject.EmptyUserString still counts as
      ' present; a default instance contains nothing.
      Return CollectionForRead?.Item(key) IsNot Nothing
    End Function

    Public Function TryGetValue(key As String, <System.Runtime.InteropServices.Out> ByRef value As String) As Boolean Implements IReadOnlyDictionary(Of String, String).TryGetValue
      ' Success depends on the externalized value, so a stored value that ToExternalValue turns
      ' into Nothing reads as missing.
      value = UserTextExtensions.ToExternalValue(CollectionForRead?.Item(key))
      Return value IsNot Nothing
    End Function

    Public ReadOnly Property Values As IEnumerable(Of String) Implements IReadOnlyDictionary(Of String, String).Values
      Get
        Return ValuesEnumerator()
      End Get
    End Property

    ''' <summary>
    ''' True only when no collection exists, as for New ModelUserText or Nothing; Empty and other
    ''' empty instances are not default.
    ''' </summary>
    Public ReadOnly Property IsDefault As Boolean
      Get
        Return CollectionForRead Is Nothing
      End Get
    End Property

    Public ReadOnly Property IsEmpty As Boolean
      Get
        Return Count = 0
      End Get
    End Property

    Public ReadOnly Property IsDefaultOrEmpty As Boolean
      Get
        Return IsDefault OrElse IsEmpty
      End Get
    End Property

    ''' <summary>
    ''' A Nothing document gives a default instance. Otherwise the string table is read into a new
    ''' collection, allocated at the first non-null value with capacity for the whole table; if no
    ''' value is found, the instance keeps Empty's shared collection. Values are stored through
    ''' ToInternalValue, and a later entry with the same key replaces an earlier one.
    ''' </summary>
    Friend Sub New(document As RhinoDoc)
      If document Is Nothing Then
        CollectionForRead = Nothing
        Exit Sub
      End If

      Dim stringTable = document.Strings
      Dim expectedLength As Integer = stringTable.Count
      Dim current As NameValueCollection = Empty.CollectionForRead
      Dim target As NameValueCollection = current
      ' The upper bound is the table count itself, so indices 0 through Count are read; any index
      ' whose value comes back Nothing is skipped by the check below.
      For index As Integer = 0 To expectedLength ' not -1
        Dim key As String = stringTable.GetKey(index)
        Dim value As String = stringTable.GetValue(index)
        If value IsNot Nothing Then
          If ReferenceEquals(current, target) Then
            target = New NameValueCollection(expectedLength)
          End If
          target(key) = UserTextExtensions.ToInternalValue(value)
        End If
      Next
      Me.CollectionForRead = target
    End Sub

    ''' <summary>
    ''' Will test for a zero length <paramref name="collection"/> and 
    ''' use the static <see cref="Empty"/> instance instead
    ''' </summary>
    Friend Sub New(collection As NameValueCollection)
      ' The given collection is stored as the same object, not copied; zero-length input maps to
      ' Empty's collection, and Nothing yields a default instance.
      CollectionForRead = If(collection IsNot Nothing AndAlso collection.Count = 0, Empty.CollectionForRead, collection)
    End Sub

    ''' <summary>
    ''' Creates a new instance with the specified <paramref name="source"/> settings.
    ''' </summary>
    Public Sub New(source As IEnumerable(Of KeyValuePair(Of String, String)))
      If source Is Nothing Then
        CollectionForRead = Nothing
        Exit Sub
      End If
      ' Only a source that is a non-generic IDictionary supplies a capacity hint; other sequences
      ' start at 0.
      Dim expectedLength As Integer = If(TryCast(source, IDictionary)?.Count, 0)
      Dim current As NameValueCollection = Empty.CollectionForRead
      Dim target As NameValueCollection = current
      ' Pairs with a Nothing value are skipped and a repeated key overwrites its earlier value, so
      ' an all-Nothing source gives an empty instance, not a default one.
      For Each pair In source
        If pair.Value IsNot Nothing Then
          If ReferenceEquals(current, target) Then
            target = New NameValueCollection(expectedLength)
          End If
          target(pair.Key) = UserTextExtensions.ToInternalValue(pair.Value)
        End If
      Next
      CollectionForRead = target
    End Sub

    ''' <summary>
    ''' A Nothing source or a default instance returns this instance unchanged. A pair with a value
    ''' removes its key only when the stored value equals ToInternalValue of that value under
    ''' ValueComparer; a pair with a Nothing value removes the key whatever it holds. For example,
    ''' {A=1, B=2} minus (A,1) and (B,3) removes A and keeps B.
    ''' </summary>
    Public Function RemoveRange(source As IEnumerable(Of KeyValuePair(Of String, String))) As ModelUserText
      If source Is Nothing Then
        Return Me
      End If

      Dim current As NameValueCollection = CollectionForRead
      If current Is Nothing Then
        ' asked to remove from an uninitialized collection
        Return Me
      End If
      Dim target As NameValueCollection = current
      ' will be CollectionForWrite only if there is at least 1 match
      For Each pair In source
        If pair.Key IsNot Nothing Then
          If pair.Value IsNot Nothing Then
            Dim inTarget = UserTextExtensions.ToInternalValue(pair.Value)
            ' Reads from target, so a key already removed earlier in this call no longer holds the
            ' value being matched.
            If Not ValueComparer.Equals(target.Get(pair.Key), inTarget) Then
              Continue For
            End If
          End If
          ' A Nothing-valued pair triggers the copy even when its key is absent.
          CollectionForWrite(current, target).Remove(pair.Key)
        End If
      Next
      ' With no match, target is still current and the result shares this instance's collection; a
      ' result emptied by removals is mapped to Empty's collection by the constructor.
      Return New ModelUserText(target)
    End Function

    Public Function RemoveRange(keys As IEnumerable(Of String)) As ModelUserText
      If keys Is Nothing Then
        Return Me
      End If

      Dim current As NameValueCollection = CollectionForRead
      If current Is Nothing Then
        ' asked to remove from an uninitialized collection
        Return Me
      End If
      Dim target As NameValueCollection = current
      ' will be CollectionForWrite only if there is at least 1 match
      For Each key In keys
        ' Only keys that currently have a value cause a copy and a removal.
        If key IsNot Nothing AndAlso target.Get(key) IsNot Nothing Then
          CollectionForWrite(current, target).Remove(key)
        End If
      Next
      Return New ModelUserText(target)
    End Function

    ''' <summary>
    ''' Adds or overwrites each pair whose key and value are both set. Each comparison is against
    ''' the original collection, not against writes made earlier in the same call. Merging into a
    ''' default instance also works, because CollectionForWrite starts a new collection when current
    ''' is Nothing.
    ''' </summary>
    Public Function MergeRange(source As IEnumerable(Of KeyValuePair(Of String, String))) As ModelUserText
      If source Is Nothing Then
        Return Me
      End If

      Dim current As NameValueCollection = CollectionForRead
      Dim target As NameValueCollection = current
      For Each writeUserText In source
        If writeUserText.Key Is Nothing OrElse writeUserText.Value Is Nothing Then
          Continue For
        End If

        Dim inCollection = If(current Is Nothing, Nothing, current.Get(writeUserText.Key))
        ' Values already equal are skipped, so a source matching the current content returns an
        ' instance sharing the same collection.
        Dim inTarget = UserTextExtensions.ToInternalValue(writeUserText.Value)

        ' I need to add or update
        If Not ValueComparer.Equals(inCollection, inTarget) Then
          ' need to copy
          CollectionForWrite(current, target)(writeUserText.Key) = inTarget
        End If
      Next

      Return New ModelUserText(target)
    End Function

    ''' <summary>
    ''' Sets every non-Nothing key to CommonObject.EmptyUserString, copying only when some key does
    ''' not already hold exactly that value; VB string inequality is used here, not ValueComparer.
    ''' </summary>
    Public Function MergeRange(source As IEnumerable(Of String)) As ModelUserText
      If source Is Nothing Then
        Return Me
      End If

      Dim current As NameValueCollection = CollectionForRead
      Dim target As NameValueCollection = current
      For Each key In source
        If key Is Nothing Then
          Continue For
        End If

        ' I need to add or update
        If If(current Is Nothing, Nothing, current.Get(key)) <> CommonObject.EmptyUserString Then
          ' need to copy
          CollectionForWrite(current, target)(key) = CommonObject.EmptyUserString
        End If
      Next

      Return New ModelUserText(target)
    End Function

    ''' <summary>
    ''' A Nothing source returns Nothing, which for this structure is the default instance, unlike
    ''' RemoveRange and MergeRange, which return the current one. A pair is written only when its
    ''' key is absent from the original collection or holds CommonObject.EmptyUserString, so any
    ''' other existing value is kept.
    ''' </summary>
    Public Function EnsureRange(source As IEnumerable(Of KeyValuePair(Of String, String))) As ModelUserText
      If source Is Nothing Then
        Return Nothing
      End If

      Dim current As NameValueCollection = CollectionForRead
      Dim target As NameValueCollection = current
      For Each writeUserText In source
        If writeUserText.Key Is Nothing OrElse writeUserText.Value Is Nothing Then
          Continue For
        End If

        Dim inCollection = If(current Is Nothing, Nothing, current.Get(writeUserText.Key))

        If inCollection Is Nothing OrElse inCollection = CommonObject.EmptyUserString Then
          ' same effect as adding
          CollectionForWrite(current, target)(writeUserText.Key) = UserTextExtensions.ToInternalValue(writeUserText.Value)
        End If
      Next

      Return New ModelUserText(target)
    End Function

    ''' <summary>
    ''' Also returns the default instance for a Nothing argument; keys already present in the
    ''' original collection are left untouched whatever their value.
    ''' </summary>
    Public Function EnsureRange(keys As IEnumerable(Of String)) As ModelUserText
      If keys Is Nothing Then
        Return Nothing
      End If

      Dim current As NameValueCollection = CollectionForRead
      Dim target As NameValueCollection = current
      For Each key In keys
        If key Is Nothing Then
          Continue For
        End If

        Dim inCollection = If(current Is Nothing, Nothing, current.Get(key))

        If inCollection Is Nothing AndAlso inCollection <> CommonObject.EmptyUserString Then
          ' same effect as adding
          CollectionForWrite(current, target)(key) = CommonObject.EmptyUserString
        End If
      Next

      Return New ModelUserText(target)
    End Function

    ''' <summary>
    ''' Returns the default instance when the source is Nothing or this instance is default. Only
    ''' keys already present are rewritten, and only when the converted value differs, so the key
    ''' set never grows.
    ''' </summary>
    Public Function UpdateRange(source As IEnumerable(Of KeyValuePair(Of String, String))) As ModelUserText
      If source Is Nothing OrElse CollectionForRead Is Nothing Then
        Return Nothing
      End If

      Dim current As NameValueCollection = CollectionForRead
      Dim target As NameValueCollection = current
      For Each writeUserText In source
        If writeUserText.Key Is Nothing OrElse writeUserText.Value Is Nothing Then
          Continue For
        End If

        Dim inCollection = current.Get(writeUserText.Key)

        If inCollection IsNot Nothing Then
          Dim inTarget = UserTextExtensions.ToInternalValue(writeUserText.Value)
          If Not ValueComparer.Equals(inCollection, inTarget) Then
            ' same effect as adding
            CollectionForWrite(current, target)(writeUserText.Key) = inTarget
          End If
        End If
      Next

      Return New ModelUserText(target)
    End Function

    ''' <summary>
    ''' Resets each present key to CommonObject.EmptyUserString unless it already holds that value;
    ''' absent and Nothing keys are ignored, and a default instance or Nothing argument gives the
    ''' default instance.
    ''' </summary>
    Public Function UpdateRange(keys As IEnumerable(Of String)) As ModelUserText
      If keys Is Nothing OrElse CollectionForRead Is Nothing Then
        Return Nothing
      End If

      Dim current As NameValueCollection = CollectionForRead
      Dim target As NameValueCollection = current
      For Each key In keys
        If key Is Nothing Then
          Continue For
        End If

        Dim inCollection = current.Get(key)

        If inCollection IsNot Nothing AndAlso inCollection <> CommonObject.EmptyUserString Then
          ' same effect as adding
          CollectionForWrite(current, target)(key) = CommonObject.EmptyUserString
        End If
      Next

      Return New ModelUserText(target)
    End Function

    ''' <summary>
    ''' Creates a new instance by removing <paramref name="right"/> from the current set.
    ''' </summary>
    Public Shared Operator -(left As ModelUserText, right As IEnumerable(Of KeyValuePair(Of String, String))) As ModelUserText
      Return left.RemoveRange(right)
    End Operator

    ''' <summary>
    ''' Creates a new instance by removing <paramref name="right"/> from the current set.
    ''' </summary>
    Public Shared Operator -(left As ModelUserText, right As IEnumerable(Of String)) As ModelUserText
      Return left.RemoveRange(right)
    End Operator

    ''' <summary>
    ''' Creates a new instance by adding or replacing <paramref name="right"/> in the current set.
    ''' </summary>
    Public Shared Operator +(left As ModelUserText, right As IEnumerable(Of KeyValuePair(Of String, String))) As ModelUserText
      Return left.MergeRange(right)
    End Operator

    ''' <summary>
    ''' Creates a new instance by adding or replacing <paramref name="right"/> in the current set.
    ''' </summary>
    Public Shared Operator +(left As ModelUserText, right As IEnumerable(Of String)) As ModelUserText
      Return left.MergeRange(right)
    End Operator

    ''' <summary>
    ''' Creates a new instance by adding <paramref name="right"/> where missing in the current set.
    ''' </summary>
    Public Shared Operator Or(left As ModelUserText, right As IEnumerable(Of KeyValuePair(Of String, String))) As ModelUserText
      ' With a Nothing right-hand side, Or and And give the default instance, while + and - give
      ' left back.
      Return left.EnsureRange(right)
    End Operator

    ''' <summary>
    ''' Creates a new instance by adding <paramref name="right"/> where missing in the current set.
    ''' </summary>
    Public Shared Operator Or(left As ModelUserText, right As IEnumerable(Of String)) As ModelUserText
      Return left.EnsureRange(right)
    End Operator

    ''' <summary>
    ''' Creates a new instance by updating existing <paramref name="right"/> in the current set.
    ''' </summary>
    Public Shared Operator And(left As ModelUserText, right As IEnumerable(Of KeyValuePair(Of String, String))) As ModelUserText
      Return left.UpdateRange(right)
    End Operator

    ''' <summary>
    ''' Creates a new instance by updating existing <paramref name="right"/> in the current set.
    ''' </summary>
    Public Shared Operator And(left As ModelUserText, right As IEnumerable(Of String)) As ModelUserText
      Return left.UpdateRange(right)
    End Operator

    ''' <summary>
    ''' A default instance writes no entries, which Read turns back into a default instance.
    ''' Otherwise Count is followed by indexed Keys and Values entries holding the externalized
    ''' values from the enumerator, so an empty instance writes only a Count of 0.
    ''' </summary>
    Private Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
      If CollectionForRead Is Nothing Then
        Return True
      End If
      writer.SetInt32("Count", Count)
      If Count > 0 Then
        Dim index As Integer = 0
        For Each pair In Me
          writer.SetString("Keys", index, pair.Key)
          writer.SetString("Values", index, pair.Value)
          index += 1
        Next
      End If
      Return True
    End Function

    ''' <summary>
    ''' Only a default instance can be populated; one that already holds a collection throws
    ''' NotSupportedException. Without a Count entry the instance stays default.
    ''' </summary>
    Private Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
      If CollectionForRead IsNot Nothing Then
        Throw New NotSupportedException()
      End If
      Dim length As Integer = -1
      If reader.TryGetInt32("Count", length) Then
        ' The query is lazy, so the reader is read while the pair constructor enumerates it; that
        ' constructor reapplies ToInternalValue, drops Nothing values and maps a zero count to
        ' Empty's collection.
        Dim userText = From index In Enumerable.Range(0, length)
                       Select New KeyValuePair(Of String, String)(
                         key:=reader.GetString("Keys", index),
                         value:=reader.GetString("Values", index))
        Me.CollectionForRead = New ModelUserText(userText).CollectionForRead
      End If
      Return True
    End Function

  End Structure

End Namespace
