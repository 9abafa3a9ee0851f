Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render
  ''' <summary>
  ''' Base for render contents wrapped as model content. The type name shown comes from the wrapped
  ''' content when it has one.
  ''' </summary>
  <TypeName("Render Content")>
  <TypeDescription("Rhino render content")>
  Public MustInherit Class ModelRenderContent
    Inherits ModelContent

    ''' <summary>
    ''' Gets or sets the attributes of this model-content.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        ' DirectCast throws if the base holds attributes of another type. This class relies on
        ' always being built with its own nested Attributes.
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Dim name = Me.Attribs.RenderContent?.TypeName
        ' For example, a content type name "Material" becomes "Model Material". A null or empty
        ' name falls back to the base name.
        If (String.IsNullOrEmpty(name)) Then Return MyBase.TypeName
        Return $"Model {name}"
      End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of a model-content.
    ''' </summary>
    ''' <param name="attributes">A <see cref="Attributes"/> to use for this instance.</param>
    Protected Friend Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of a model-content.
    ''' </summary>
    ''' <param name="attributes">A <see cref="Attributes"/> to use for this instance.</param>
    ''' <param name="id">A unique identifier.</param>
    Protected Friend Sub New(attributes As Attributes, id As Guid)
      MyBase.New(attributes, id)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of a model-content attributes.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
      ' Returns a clone, so changes by the caller do not reach this instance.
      Return DirectCast(Me.Attribs.Clone(), Attributes)
    End Function

    Friend Shared SharedContentEnabler As New ModelContentEnabler(Of ModelRenderContent)()

    Friend Class ModelContentEnabler(Of TModelContent As ModelRenderContent)
      Inherits ModelContent.ModelContentEnabler(Of TModelContent)

      Protected Overridable Function IsContentTracked(content As RenderContent) As Boolean
        Return content.Fields.ContainsField(Rhinoceros.ModelContentEnabler.TrackingKeyField)
      End Function

      Friend Overridable Function IsContentTracked(content As RenderContent, key As String) As Boolean
        Dim value As String = Nothing
        If Not content.Fields.TryGetValue(Rhinoceros.ModelContentEnabler.TrackingKeyField, value) Then Return False
        ' Tracking keys compare case-insensitively with invariant culture.
        Return String.Equals(value, key, StringComparison.InvariantCultureIgnoreCase)
      End Function

      Friend Overridable Sub TrackContent(content As RenderContent, key As String)
        ' A null key removes the tracking field. Otherwise the field is updated if present or
        ' added if not.
        If (key IsNot Nothing) Then
          If content.Fields.ContainsField(Rhinoceros.ModelContentEnabler.TrackingKeyField) Then
            content.Fields.Set(Rhinoceros.ModelContentEnabler.TrackingKeyField, key)
          Else
            content.Fields.Add(Rhinoceros.ModelContentEnabler.TrackingKeyField, key)
          End If
        Else
          content.Fields.RemoveField(Rhinoceros.ModelContentEnabler.TrackingKeyField)
        End If
      End Sub

    End Class

    ''' <summary>
    ''' Base attributes of authoring objects.
    ''' </summary>
    Public MustInherit Class Attributes
      Inherits ModelContent.Attributes
      Implements IEquatable(Of Attributes), Kernel.Equivalence.IEquivatable(Of Attributes)

      ''' <inheritdoc/>
      Public Overrides Function ToDetails() As String
        Dim details As New List(Of String)()
        Dim lines = details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x)
        Return String.Join(Environment.NewLine, lines)
      End Function

      ''' <summary>
      ''' Authors a new instance of an <see cref="Attributes"/> object.
      ''' </summary>
      Protected Friend Sub New()
        MyBase.New()
      End Sub

      ''' <summary>
      ''' Authors a new instance of an <see cref="Attributes"/> object.
      ''' </summary>
      ''' <param name="content">A render content to initialize with.</param>
      Protected Sub New(content As RenderContent)
        MyBase.New()
        ' Name, notes and tags move to the attributes and are blanked on the content. A null name
        ' becomes an empty path.
        Me.Path = If(content.Name, String.Empty)
        Me.Notes = content.Notes
        Me.Tags = content.Tags
        Me._RenderContent = content
        If (Me._RenderContent IsNot Nothing) Then
          Me._RenderContent.Name = String.Empty
          Me._RenderContent.Notes = String.Empty
          Me._RenderContent.Tags = String.Empty
        End If
      End Sub

      Private _RenderContent As Rhino.Render.RenderContent

      ''' <summary>
      ''' Gets or sets the render content.
      ''' </summary>
      Protected Friend Property RenderContent As RenderContent
        Get
          Return Me._RenderContent
        End Get
        Set(value As RenderContent)
          Me._RenderContent = value
          ' A new content invalidates the cached hash. Changes made to the content object itself
          ' do not clear it.
          Me._RenderHash = New Integer?()
        End Set
      End Property

      Private _RenderHash As Integer?

      Private Function GetRenderHashCode() As Integer
        If Not _RenderHash.HasValue Then
          Dim hash = 0
          If (Me._RenderContent IsNot Nothing) Then
            Dim xml = Me._RenderContent.Xml
            If Not String.IsNullOrEmpty(xml) Then
              ' XOR of character hashes ignores character order. It only serves as a quick reject,
              ' and EqualsXml does the exact check.
              Dim start = xml.IndexOf("type-id")
              Dim [end] = xml.Length - 1
              For i = start To [end]
                hash = hash Xor xml(i).GetHashCode()
              Next
            End If
          End If
          _RenderHash = hash
        End If
        Return _RenderHash.Value
      End Function

      ''' <inheritdoc/>
      Protected Overloads Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' Combines the base hash with the content hash, matching the checks in Equivalents.
        Return MyBase.GetHashCode(comparer) Xor Me.GetRenderHashCode()
      End Function

      ''' <inheritdoc/>
      Protected Overloads Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        Return Me.Equivalents(TryCast(other, Attributes),
                               Kernel.Equivalence.EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      ''' <summary>
      ''' Checks equivalence to another value.
      ''' </summary>
      ''' <param name="other">Other value to compare to.</param>
      ''' <returns>True if values are equivalent, False otherwise.</returns>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Me.Equivalents(other, Kernel.Equivalence.EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <summary>
      ''' Checks equivalence to another value.
      ''' </summary>
      ''' <param name="other">Other value to compare to.</param>
      ''' <param name="comparer">An <see cref="Equivalence.IEquivalenceComparer"/> to test equivalence in a specific way.</param>
      ''' <returns>True if values are equivalent, False otherwise.</returns>
      Friend Overloads Function Equivalents(other As Attributes, comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean
        If Not MyBase.Equivalents(other, comparer) Then Return False
        ' The cheap hash comparison runs before the full XML comparison.
        If (Me.GetRenderHashCode <> other.GetRenderHashCode()) Then Return False
        If Not EqualsXml(Me._RenderContent?.Xml, other._RenderContent?.Xml) Then Return False
        Return True
      End Function

      ''' <summary>
      ''' Checks equivalence to another value.
      ''' </summary>
      ''' <param name="other">Other value to compare to.</param>
      ''' <param name="comparer">An <see cref="Equivalence.IEquivalenceComparer"/> to test equivalence in a specific way.</param>
      ''' <returns>True if values are equivalent, False otherwise.</returns>
      Private Function IEquivatable_Equivalents(other As Attributes, comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean Implements Kernel.Equivalence.IEquivatable(Of Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function


      Public Shared Function EqualsXml(left As String, right As String) As Boolean
        ' Two nulls are equal. Exactly one null is not.
        If (left Is Nothing OrElse right Is Nothing) Then Return (left Is right)
        ' Only check data contained in the node named by 'type-id' property and below.
        Dim xStart = left.IndexOf("type-id")
        Dim yStart = right.IndexOf("type-id")
        ' Everything before "type-id" is ignored. For example, "a type-id=x" (start 2) and "bb
        ' type-id=x" (start 3) both leave 9 characters, which compare equal.
        Dim xLength = left.Length - xStart
        Dim yLength = right.Length - yStart
        If (xLength <> yLength) Then Return False
        For i = 0 To xLength - 1
          If (left(xStart + i) <> right(yStart + i)) Then Return False
        Next
        Return True
      End Function

      Friend Shared Function FromId(document As Rhino.RhinoDoc, id As Guid) As Attributes
        ' Only the document's render materials are searched.
        Return Attributes.From(document.RenderMaterials.Find(id))
      End Function

      Friend Shared Function From(component As Rhino.Render.RenderContent, Optional document As Rhino.RhinoDoc = Nothing) As Attributes
        If (component Is Nothing) Then Return Nothing
        ' Null and reference contents give Nothing. Of the rest, only materials are supported, and
        ' any other content type also gives Nothing.
        If (component.IsReference) Then Return Nothing
        If TypeOf component Is Rhino.Render.RenderMaterial Then
          Return ModelRenderMaterial.Attributes.From(DirectCast(component, Rhino.Render.RenderMaterial), document)
        End If
        Return Nothing
      End Function

      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean

        ' Content XML is written only when there is content.
        If (Me.RenderContent IsNot Nothing) Then
          ModelData.Write(writer, "ContentXML", Me.RenderContent.Xml)
        End If

        Return True

      End Function

      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean

        Dim xml As String = Nothing
        ModelData.Read(reader, "ContentXML", xml)
        ' Setting through the property also clears the cached hash.
        Me.RenderContent = Rhino.Render.RenderContent.FromXml(xml, Nothing)

        Return True

      End Function

      Protected Overrides Function SubClone() As ModelData.Attributes
        Dim result = DirectCast(MyBase.SubClone(), Attributes)
        ' The copy keeps the clone from sharing content with this instance.
        result.RenderContent = Me.RenderContent?.MakeCopy
        If (result.RenderContent IsNot Nothing) Then
          ' Name, notes and tags were blanked on the stored content. They are put back on the copy
          ' from the attributes, and missing notes or tags become empty strings.
          result.RenderContent.Name = CStr(Me.Path)
          result.RenderContent.Notes = If(Me.Notes, String.Empty)
          result.RenderContent.Tags = If(Me.Tags.IsDefaultOrEmpty, String.Empty, CStr(Me.Tags))
        End If
        Return result
      End Function

    End Class

  End Class
End Namespace
