' Wraps a Rhino render material or environment as Grasshopper model data. The nested Attributes
' class holds the RenderContent, moves its name, notes and tags into the model path, notes and
' tags, and writes them back onto the copy made when cloning. It stores the content as XML, and
' hashes and compares it by type id, text, field values and the child tree, recursively. From and
' FromId send materials and environments to their own Attributes subclasses. The nested
' ModelContentEnabler marks content as tracked by keeping a key in a dedicated field of the
' content.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq

Imports GH_IO.Serialization

Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Render
Imports Rhino.Render.Fields


Namespace Grasshopper.Rhinoceros.Render

  ''' <summary>
  ''' Represents a render content item stored in Rhino render content.
  ''' </summary>
  <TypeName("Render Content")>
  <TypeDescription("Rhino render content")>
  Partial Public MustInherit Class ModelRenderContent
    Inherits ModelContent

    ''' <summary>
    ''' Clones this item's user attributes.
    ''' </summary>
    ''' <returns>A duplicate of this item's user attributes.</returns>
    Public Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function
    ''' <summary>
    ''' Gets or sets the attributes specific to this type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        ' Narrows the base attributes to this nested type; DirectCast throws if the base holds
        ' attributes of another type.
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        ' A missing content or type name falls back to the base name; a content type name of
        ' "Material" gives "Model Material".
        Dim t = Attribs.RenderContent?.TypeName

        If String.IsNullOrEmpty(t) Then
          Return MyBase.TypeName
        Else
          Return String.Format("Model {0}", t)
        End If
      End Get
    End Property

#Region " constructors "
    Protected Friend Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    Protected Friend Sub New(attributes As Attributes, id As Guid)
      MyBase.New(attributes, id)
    End Sub
#End Region

  End Class


#Region "attributes"

  Partial Public MustInherit Class ModelRenderContent

    ''' <summary>
    ''' Keeps the Rhino render content with its name, notes and tags cleared, so that those values
    ''' live only in Path, Notes and Tags while the object is held here.
    ''' </summary>
    Public MustInherit Class Attributes
      Inherits ModelContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      Public Overrides Function ToDetails() As String
        Dim ll = New List(Of String)
        Dim ff = From x In ll Where Not String.IsNullOrWhiteSpace(x)
        Dim ls = From x In ff Select ("  " & x)
        Return String.Join(Environment.NewLine, ls)
      End Function

      Protected Friend Sub New()
        MyBase.New()
      End Sub
      Protected Sub New(ByVal content As RenderContent)
        ' Path, Notes and Tags are read before the content's own copies are blanked below.
        Path = CType(If(content.Name, String.Empty), ModelContentName)
        Notes = content.Notes
        Tags = CType(content.Tags, ModelTags)

        _RenderContent = content

        ' RenderMaterial and -Environment are contained in document tables and we don't want to serialize them.
        If _RenderContent IsNot Nothing Then
          _RenderContent.Name = String.Empty
          _RenderContent.Notes = String.Empty
          _RenderContent.Tags = String.Empty
        End If
      End Sub

      Protected Friend Property RenderContent As RenderContent
        Get
          Return _RenderContent
        End Get
        Set(value As RenderContent)
          _RenderContent = value
          ' Clearing the cached hash makes the next hash request recompute it from the new
          ' content.
          _RenderHash = Nothing
        End Set
      End Property
      Private _RenderContent As RenderContent
      ''' <summary>
      ''' Lazily filled cache of the content hash; Nothing means it has not been computed for the
      ''' current content.
      ''' </summary>
      Private _RenderHash As Integer?

      Private Overloads Function GetRenderHashCode(comparer As IEqualityComparer) As Integer
        If Not _RenderHash.HasValue Then
          _RenderHash = GetRenderHashCode(_RenderContent, comparer)
        End If
        Return _RenderHash.Value
      End Function
      ''' <summary>
      ''' Combines with XOR the hashes of the type id, name, notes, tags, every field value and,
      ''' recursively, every child, so the result does not depend on field or child order; a missing
      ''' content hashes to 0.
      ''' </summary>
      Private Overloads Shared Function GetRenderHashCode(content As RenderContent, comparer As IEqualityComparer) As Integer
        If content Is Nothing Then Return 0
        Dim hash As Integer = 0

        hash = hash Xor comparer.GetHashCode(content.TypeId)
        hash = hash Xor comparer.GetHashCode(content.Name)
        hash = hash Xor comparer.GetHashCode(content.Notes)
        hash = hash Xor comparer.GetHashCode(content.Tags)

        For Each field In content.Fields
          hash = hash Xor comparer.GetHashCode(field.ValueAsObject())
        Next

        For Each child In GetChilds(content)
          hash = hash Xor GetRenderHashCode(child, comparer)
        Next

        Return hash
      End Function
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' Base attribute hash combined with the cached content hash, matching Equivalents, which
        ' checks both the base attributes and the content.
        Return MyBase.GetHashCode(comparer) Xor
               Me.GetRenderHashCode(comparer)
      End Function

      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        ' A non-Attributes object becomes Nothing here and is handed to Equivalents that way.
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function
      Private Function ModelRenderContentAttributes_IEquatable_Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        If Not MyBase.Equivalents(other, comparer) Then Return False

        ' Uses the shared RenderContent comparison below, not reference equality.
        If Not Equals(_RenderContent, other._RenderContent) Then Return False

        Return True
      End Function
      Private Function ModelRenderContentAttributes_IEquatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function

      ''' <summary>
      ''' Two contents are equal when they have the same type id, case-insensitively equal name,
      ''' notes and tags, the same field names with equal values, and children that match in order.
      ''' </summary>
      Public Overloads Shared Function Equals(left As RenderContent, right As RenderContent) As Boolean
        If ReferenceEquals(left, right) Then Return True
        If left Is Nothing OrElse right Is Nothing Then Return False

        If left.TypeId <> right.TypeId Then Return False

        If Not String.Equals(left.Name, right.Name, StringComparison.OrdinalIgnoreCase) Then Return False
        If Not String.Equals(left.Notes, right.Notes, StringComparison.OrdinalIgnoreCase) Then Return False
        If Not String.Equals(left.Tags, right.Tags, StringComparison.OrdinalIgnoreCase) Then Return False

        Dim leftFields = left.Fields
        Dim rightFields = right.Fields
        ' Each left field must have a right field of the same name with an equal value.
        For Each LeftField In leftFields
          Dim rightField = rightFields.GetField(LeftField.Name)
          If rightField Is Nothing Then Return False
          If Not Object.Equals(LeftField.ValueAsObject(), rightField.ValueAsObject()) Then Return False
        Next
        ' Each field on the right must also exist on the left.
        For Each RightFieldItem In rightFields
          If leftFields.GetField(RightFieldItem.Name) Is Nothing Then Return False
        Next

        Dim leftChilds = GetChilds(left).ToArray()
        Dim rightChilds = GetChilds(right).ToArray()

        ' Child counts must match before pairing, because Zip would stop at the shorter list.
        If leftChilds.Length <> rightChilds.Length Then Return False

        ' Children are paired by position; each pair must agree on slot name (ignoring case), slot
        ' on state and slot amount, then match recursively through this same method.
        Return leftChilds.Zip(rightChilds, Function(L, R) (L, R)).All(Function(child) As Boolean
                                                                       If Not String.Equals(child.Item1.ChildSlotName, child.Item2.ChildSlotName, StringComparison.OrdinalIgnoreCase) Then Return False
                                                                       If Not Object.Equals(left.ChildSlotOn(child.Item1.ChildSlotName), right.ChildSlotOn(child.Item2.ChildSlotName)) Then Return False
                                                                       If Not Object.Equals(left.ChildSlotAmount(child.Item1.ChildSlotName), right.ChildSlotAmount(child.Item2.ChildSlotName)) Then Return False
                                                                       Return Equals(child.Item1, child.Item2)
                                                                     End Function)
      End Function

      ''' <summary>
      ''' Walks the direct children only: the first child, then each NextSibling until one is
      ''' Nothing; a content with no first child yields nothing.
      ''' </summary>
      Private Shared Iterator Function GetChilds(content As RenderContent) As IEnumerable(Of RenderContent)
        Dim mChild = content.FirstChild
        If mChild Is Nothing Then Exit Function

        Yield mChild

        Dim mNext As RenderContent
        Do

          mNext = mChild.NextSibling

          If mNext IsNot Nothing Then
            Yield mNext
          End If

          mChild = mNext

        Loop While mChild IsNot Nothing
      End Function

      Friend Overloads Shared Function FromId(document As RhinoDoc, id As Guid) As Attributes
        ' Materials are searched first, so a material wins over an environment with the same id.
        Dim component As RenderContent = document.RenderMaterials.Find(id)
        If component Is Nothing Then
          component = document.RenderEnvironments.Find(id)
        End If
        ' A failed lookup passes Nothing, and From then returns Nothing.
        Return [From](component, document)
      End Function

      Friend Overloads Shared Function [From](component As RenderContent, Optional document As RhinoDoc = Nothing) As Attributes
        If component Is Nothing Then Return Nothing
        ' Reference contents give Nothing, as do types other than material or environment.
        If component.IsReference() Then Return Nothing
        If TypeOf component Is RenderMaterial Then
          Return ModelRenderMaterial.Attributes.From(DirectCast(component, RenderMaterial), document)
        End If
        If TypeOf component Is RenderEnvironment Then
          Return ModelRenderEnvironment.Attributes.From(DirectCast(component, RenderEnvironment), document)
        End If

        Return Nothing
      End Function

      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean

        If (RenderContent IsNot Nothing) Then
          ' Without content nothing is written, so ReadData later reads whatever ModelData.Read
          ' leaves in xml.
          ModelData.Write(writer, "ContentXML", RenderContent.Xml)
        End If

        Return True
      End Function
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        Dim xml As String = Nothing
        ModelData.Read(reader, "ContentXML", xml)
        ' Rebuilds the content from the stored XML; the setter also clears the cached hash.
        RenderContent = RenderContent.FromXml(xml, Nothing)
        Return True
      End Function

      Protected Overrides Function SubClone() As ModelData.Attributes
        Dim clone = DirectCast(MyBase.SubClone(), Attributes)
        ' The copy is made from the content, whose name, notes and tags are blank while held here.
        clone.RenderContent = RenderContent?.MakeCopy()

        If clone.RenderContent IsNot Nothing Then
          ' Puts the model path, notes and tags back on the copy, with empty strings for missing
          ' notes or default or empty tags.
          clone.RenderContent.Name = CType(Path, String)
          clone.RenderContent.Notes = If(Notes, String.Empty)
          clone.RenderContent.Tags = If(Tags.IsDefaultOrEmpty, String.Empty, CType(Tags, String))
        End If

        Return clone
      End Function

    End Class

    ''' <summary>
    ''' Tracking for render contents, where the key is a field in the content's field collection.
    ''' </summary>
    Friend MustInherit Class ModelContentEnabler(Of TModelContent As ModelRenderContent,
                                                    TContent As RenderContent)
      Inherits ModelContent.ModelContentEnabler(Of TModelContent, TContent)

#Region " constructor "
      Protected Sub New()
        MyBase.New()
      End Sub
#End Region

      Protected Overridable Overloads Function IsContentTracked(content As TContent) As Boolean
        ' Tracked means the tracking field is present, whatever its value.
        Return content.Fields.ContainsField(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField)
      End Function
      Friend Overridable Overloads Function IsContentTracked(content As TContent, key As String) As Boolean
        Dim fieldValue As String = Nothing
        If Not content.Fields.TryGetValue(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, fieldValue) Then
          Return False
        Else
          ' Compares the stored key with the given one ignoring case under the invariant culture;
          ' a content without the field is never tracked by any key.
          Return String.Equals(fieldValue, key, StringComparison.InvariantCultureIgnoreCase)
        End If
      End Function

      Protected Overrides Function SubTryGetTrackInfo(content As TContent, ByRef key As String) As Boolean
        Return content.Fields.TryGetValue(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, key)
      End Function
      Protected Overrides Sub SubTrackContent(content As TContent, key As String)
        ' A non-null key overwrites the existing field or adds a new one.
        If key IsNot Nothing Then
          If content.Fields.ContainsField(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField) Then
            content.Fields.Set(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, key)
          Else
            content.Fields.Add(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, key)
          End If
        Else
          ' A Nothing key removes the field, so the content is no longer tracked.
          content.Fields.RemoveField(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField)
        End If
      End Sub
    End Class

  End Class

#End Region

End Namespace
