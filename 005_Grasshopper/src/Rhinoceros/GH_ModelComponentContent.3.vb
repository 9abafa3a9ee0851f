' Base for model content that carries Rhino model components, adding a user-text dictionary to the
' shared attributes and a generic enabler that tracks components by key. UserText is a SortedList,
' so its index order is key order; hashing, equality, cloning and serialization all walk it by
' index. The outer class exposes the attributes strongly typed and read-only, and builds its
' details text from the component's name and type name.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports System.ComponentModel

Imports GH_IO.Serialization

Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros
  <TypeName("Model Content")>
  <TypeDescription("Rhino model content")>
  Public MustInherit Class GH_ModelComponentContent
    Inherits GH_ModelContent

#Region "accessors"

    ''' <summary>
    ''' The name is trimmed and an empty type falls back to "(Unnamed)". Example: name "  Wall "
    ''' with type "Layer" gives "T[Layer] N[Wall]"; with no Content at all the result is
    ''' "T[(Unnamed)] N[]".
    ''' </summary>
    Public Overrides Function ToDetails() As String
      Dim name As String = Content?.Name
      If Not String.IsNullOrEmpty(name) Then name = name.Trim() Else name = String.Empty
      Dim type As String = Content?.TypeName
      If String.IsNullOrEmpty(type) Then type = "(Unnamed)"
      If type.Length > 0 OrElse name.Length > 0 Then
        Return String.Concat("T[", type, "] N[", name, "]")
      Else
        Return Nothing
      End If
    End Function

    Public Shadows Function ToAttributes() As Attributes
      Return Attribs
    End Function
    Protected Shadows Property Attribs As Attributes
      Get
        Return MyBase.Attribs
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' A read-only view of the attributes' dictionary; Nothing when no attributes are set.
    ''' </summary>
    <HiddenProperty>
    Public ReadOnly Property UserText As IReadOnlyDictionary(Of String, String)
      Get
        Return Attribs?.UserText
      End Get
    End Property

#End Region

#Region "nested types"

    Public MustInherit Class Attributes
      Inherits GH_ModelContent.Attributes

      Protected Sub New()
      End Sub

      ''' <summary>
      ''' Starts from the entry count and XORs in each key hash and value hash, a Nothing value
      ''' counting as String.Empty. Example: one entry gives 1 Xor hash(key) Xor hash(value); XOR
      ''' makes the result independent of order.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        If UserText Is Nothing Then Return 0
        Dim hash As Integer = UserText.Count()
        For index = 0 To UserText.Count() - 1
          hash = hash Xor UserText.Keys(index).GetHashCode() Xor If(UserText.Values(index), String.Empty).GetHashCode()
        Next
        Return hash
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        Return TypeOf other Is Attributes AndAlso Equals(CType(other, Attributes))
      End Function
      ''' <summary>
      ''' Since SortedList keeps keys ordered, comparing entries index by index pairs equal keys
      ''' between both lists. Besides matching entries, equality also requires the very same
      ''' Document instance.
      ''' </summary>
      Public Overloads Function Equals(other As Attributes) As Boolean
        If other Is Nothing Then Return False
        If Not Object.ReferenceEquals(Me, other) Then
          If Not Object.ReferenceEquals(Me.Document, other.Document) Then Return False
          If Me.UserText.Count() <> other.UserText.Count() Then Return False
          For index = 0 To Me.UserText.Count() - 1
            If Me.UserText.Keys(index) <> other.UserText.Keys(index) OrElse Me.UserText.Values(index) <> other.UserText.Values(index) Then Return False
          Next
        End If
        Return True
      End Function

      Public Property UserText As New SortedList(Of String, String)

      ''' <summary>
      ''' The clone gets its own SortedList copy, so changing its user text leaves the original
      ''' unchanged.
      ''' </summary>
      Public Overrides Function Clone() As GH_ModelData.Attributes
        Dim clone = DirectCast(MyBase.Clone(), Attributes)
        If UserText IsNot Nothing Then clone.UserText = New SortedList(Of String, String)(UserText)
        Return clone
      End Function

      ''' <summary>
      ''' After the base data, writes a "count" item followed by indexed "key" and "value" items
      ''' numbered 0 to count-1, in sorted key order.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False

        writer.SetInt32("count", UserText.Count())
        For index = 0 To UserText.Count() - 1
          writer.SetString("key", index, UserText.Keys(index))
          writer.SetString("value", index, UserText.Values(index))
        Next

        Return True
      End Function
      ''' <summary>
      ''' Entries are added to whatever UserText already holds; SortedList.Add throws
      ''' ArgumentException when a key is already present.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False

        Dim count = reader.GetInt32("count")
        For index = 0 To count - 1
          Dim key = reader.GetString("key", index)
          Dim value = reader.GetString("value", index)
          UserText.Add(key, value)
        Next

        Return True
      End Function

    End Class
    ''' <summary>
    ''' Shared enabler for component content: a component counts as tracked when TryGetKey finds a
    ''' key for it, and TrackContent adds it to the document tracker under the given key.
    ''' </summary>
    Friend Class ModelContentEnabler(Of TModelContent As GH_ModelComponentContent)
      Inherits GH_ModelContent.ModelContentEnabler(Of TModelContent)

      Public Sub New()
      End Sub

      Protected Overridable Function IsContentTracked(content As ModelComponent) As Boolean
        Dim key As String = Nothing
        Return IsContentTracked(content, key)
      End Function
      Protected Overridable Function IsContentTracked(content As ModelComponent, key As String) As Boolean
        Return TryGetKey(content, key)
      End Function
      Protected Overridable Sub TrackContent(content As ModelComponent, key As String)
        Super.DocumentTracker.TryAddContent(content, key)
      End Sub

    End Class

#End Region

  End Class
End Namespace
