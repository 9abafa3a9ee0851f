Imports System.Collections.Generic
Imports System.ComponentModel
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros

  ''' <summary>
  ''' Defines the base class for model contents which are backed by a Rhinoceros
  ''' model component.
  ''' </summary>
  <Global.Grasshopper.Kernel.Types.TypeName("Model Content")>
  <Global.Grasshopper.Kernel.Types.TypeDescription("Rhino model content")>
  Public MustInherit Class GH_ModelComponentContent
    Inherits GH_ModelContent

    ''' <summary>
    ''' Returns a copy of the attributes of this content.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
      ' Returns a clone so callers cannot change this content's attributes through the result.
      Return CType(Attribs.Clone(), Attributes)
    End Function

    Protected Shadows Property Attribs As Attributes
      Get
        ' Throws if the stored base attributes are not of this nested Attributes type.
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    Protected Sub New(attributes As Attributes)
      MyBase.New(CType(attributes, GH_ModelContent.Attributes))
    End Sub

    Protected Sub New(attributes As Attributes, guid As Guid)
      MyBase.New(CType(attributes, GH_ModelContent.Attributes))
      ReferenceID = guid
    End Sub

    ''' <summary>
    ''' Gets the user text entries of this content.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property UserText As IReadOnlyDictionary(Of String, String)
      Get
        ' Gives a read-only view of the attributes' own list, not a copy. It is Nothing when no
        ' user text is set.
        Return Attribs.UserText
      End Get
    End Property

    ''' <summary>
    ''' Defines the base class for component reference information wrappers.
    ''' </summary>
    ''' <remarks>
    ''' This class is the base class used by all data items.
    ''' </remarks>
    Public MustInherit Class Attributes
      Inherits GH_ModelContent.Attributes

      Protected Sub New()
      End Sub

      ''' <inheritdoc />
      Public Overrides Function ToDetails() As String
        Dim lines As New List(Of String)()
        Dim details As IEnumerable(Of String)

        If (UserText IsNot Nothing AndAlso UserText.Count > 0) Then
          lines.Add("User Text Entries:")
          ' Shows at most six entries. With 9 entries the summary gets six lines plus "3 more
          ' values…". With exactly 7 it gets the singular "1 more value…".
          For index = 0 To Math.Min(UserText.Count, 6) - 1
            lines.Add(String.Format("  {0} = {1}", UserText.ElementAt(index).Key, UserText.ElementAt(index).Value))
          Next
          If (UserText.Count > 6) Then
            If (UserText.Count = 7) Then
              lines.Add(String.Format("  {0} more value…", UserText.Count - 6))
            Else
              lines.Add(String.Format("  {0} more values…", UserText.Count - 6))
            End If
          End If
        End If

        ' Drops blank lines and indents every remaining line by two more spaces.
        details = lines.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x)
        Return String.Join(Environment.NewLine, details)
      End Function

      ''' <inheritdoc />
      Public Overrides Function GetHashCode() As Integer
        Dim hash = MyBase.GetHashCode()

        If (UserText IsNot Nothing) Then
          For Each value In UserText.Values
            ' Only the values are hashed, not the keys. Equal attributes still get equal hashes,
            ' because Equals also compares every value. Two identical values cancel each other out
            ' under Xor.
            hash = hash Xor value.GetHashCode()
          Next
        End If

        Return (hash)
      End Function
      ''' <inheritdoc />
      Public Overrides Function Equals(other As Object) As Boolean
        Return (Equals(TryCast(other, GH_ModelComponentContent.Attributes)))
      End Function
      ''' <inheritdoc />
      Public Overloads Function Equals(other As GH_ModelComponentContent.Attributes) As Boolean
        If (Not MyBase.Equals(CType(other, GH_ModelContent.Attributes))) Then Return (False)

        Dim count = If(UserText?.Count, 0)
        Dim otherCount = If(other.UserText?.Count, 0)
        If (count <> otherCount) Then Return (False)

        If (count <> 0) Then
          ' Entries are paired by position, which works because SortedList keeps keys in sorted
          ' order. The counts were checked just above, so Zip cannot stop early and skip entries.
          For Each pair In UserText.Zip(other.UserText, Function(x, y) (x, y))
            If (Not String.Equals(pair.Item1.Key, pair.Item2.Key, StringComparison.Ordinal)) Then Return (False)
            If (Not String.Equals(pair.Item1.Value, pair.Item2.Value, StringComparison.Ordinal)) Then Return (False)
          Next
        End If

        Return (True)
      End Function

      ''' <summary>
      ''' Gets or sets the user text entries of the model component content.
      ''' </summary>
      Public Property UserText As SortedList(Of String, String)
        Get
          Return (_UserText)
        End Get
        Set(ByVal value As SortedList(Of String, String))
          _UserText = value
        End Set
      End Property

      ''' <inheritdoc />
      Public Overrides Function Clone() As GH_ModelData.Attributes
        Dim clon As GH_ModelComponentContent.Attributes = CType(MyBase.Clone(), GH_ModelComponentContent.Attributes)

        If (UserText IsNot Nothing) Then
          ' Copies the entries into a new list so that editing the clone's user text does not
          ' change this instance. The source keys are already unique, so Add cannot throw here.
          clon.UserText = New SortedList(Of String, String)(UserText.Count)
          For Each value In UserText
            clon.UserText.Add(value.Key, value.Value)
          Next
        End If

        Return (clon)
      End Function

      ''' <inheritdoc />
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If (MyBase.WriteData(writer) = False) Then Return (False)

        ' Keys and values are written in the same sorted order so ReadData can pair them by index.
        Write(writer, "UserTextKeys", UserText?.Select(Function(t) t.Key).ToArray())
        Write(writer, "UserTextValues", UserText?.Select(Function(t) t.Value).ToArray())
        Return (True)
      End Function
      ''' <inheritdoc />
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If (MyBase.ReadData(reader) = False) Then Return (False)

        Dim keysTemp As String() = Nothing
        Read(reader, "UserTextKeys", keysTemp)
        Dim valuesTemp As String() = Nothing
        Read(reader, "UserTextValues", valuesTemp)
        ' If either array is missing, the user text is cleared to Nothing rather than emptied.
        If (keysTemp Is Nothing OrElse valuesTemp Is Nothing) Then
          UserText = Nothing
        Else
          ' Keys and values are stored as parallel arrays and matched by index. Any extra items in
          ' the longer array are dropped, so 3 keys with 2 values load as 2 entries. A duplicate
          ' key in the stored data makes Add throw.
          Dim count = Math.Min(keysTemp.Length, valuesTemp.Length)
          UserText = New SortedList(Of String, String)(count)
          For i = 0 To count - 1
            UserText.Add(keysTemp(i), valuesTemp(i))
          Next
        End If

        Return (True)
      End Function

      Private _UserText As SortedList(Of String, String)

    End Class

    ''' <summary>
    ''' Defines the base class for non-editable Rhino model content enabler.
    ''' </summary>
    Friend Class ModelContentEnabler(Of TModelContent As GH_ModelComponentContent)
      Inherits GH_ModelContent.ModelContentEnabler(Of TModelContent)

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Determine if the content is in a tracked state.
      ''' </summary>
      ''' <param name="content">The content to get the tracking status for.</param>
      ''' <returns>True if the content is tracked.</returns>
      Protected Overridable Function IsContentTracked(content As ModelComponent) As Boolean
        ' Only the presence of the tracking key is checked; the stored value is ignored.
        Return (content.UserDictionary.ContainsKey(Global.Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField))
      End Function
      ''' <summary>
      ''' Determine if the content is in a tracked state and confirm the linked key.
      ''' </summary>
      ''' <param name="content">The content to get the tracking status for.</param>
      ''' <param name="key">The tracking key that should be associated with the content.</param>
      ''' <returns>True if the content is tracked and the key matches.</returns>
      Protected Overridable Function IsContentTracked(content As ModelComponent, key As String) As Boolean
        Dim value As String = Nothing
        ' False when the entry is missing or is not stored as a string.
        Return content.UserDictionary.TryGetString(Global.Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, value) AndAlso value = key
      End Function
      ''' <summary>
      ''' Mark the component as tracked in the content.
      ''' </summary>
      ''' <param name="content">The content to tag.</param>
      ''' <param name="key">The tracking key to store in the content.</param>
      Protected Overridable Sub TrackContent(content As ModelComponent, key As String)
        If (key IsNot Nothing) Then
          content.UserDictionary.Set(Global.Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, key)
        Else
          ' A Nothing key removes the tracking entry, so the content no longer counts as tracked.
          content.UserDictionary.Remove(Global.Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField)
        End If
      End Sub

    End Class

  End Class

End Namespace
