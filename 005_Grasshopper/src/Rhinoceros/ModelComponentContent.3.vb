' Wraps Rhino model components as Grasshopper model content and keeps their settings in a nested
' Attributes class that adds user text to the base attributes. Changing user text does not edit
' the current instance: it clones the attributes, edits the copy and builds new content from it.
' Attributes.From picks the derived attribute factory by component type, and details text,
' equality, hashing and serialization each extend the base behaviour with UserText. The enabler
' lists the document's non-reference components of one type and records a tracking key in each
' component's user dictionary.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices

Imports Rhino
Imports Rhino.DocObjects

Imports Grasshopper.Kernel.Equivalence

Namespace Grasshopper.Rhinoceros

  ''' <summary>
  ''' Represents the base class for ModelComponent-derived <see cref="ModelContent"/>.
  ''' </summary>
  <Kernel.Types.TypeName("Model Content")>
  <Kernel.Types.TypeDescription("Rhino model content")>
  Public MustInherit Class ModelComponentContent
    Inherits ModelContent
    Implements IGH_UserTextHolder

#Region "Attributes"
    Public Overloads Function ToAttributes() As Attributes
      ' Returns a copy, so the caller can change it without touching this instance's attributes;
      ' SetUserText relies on this.
      Return CType(MyBase.Attribs.Clone(), Attributes)
    End Function
    ''' <summary>
    ''' Exposes the base attributes under the nested Attributes type. The getter's cast holds
    ''' because both constructors accept only that type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set
        MyBase.Attribs = Value
      End Set
    End Property

#Disable Warning BC42301
    ''' <inheritdoc cref="_Default(ModelAttributes)"/>
#Enable Warning BC42301
    Protected Friend Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

#Disable Warning BC42301
    ''' <inheritdoc cref="_Default(ModelAttributes, Guid)"/>
#Enable Warning BC42301
    Protected Friend Sub New(attributes As Attributes, id As Guid)
      MyBase.New(attributes, id)
    End Sub
#End Region

    ''' <inheritdoc/>
    Public ReadOnly Property UserText As ModelUserText Implements IGH_UserTextHolder.UserText
      Get
        Return Attribs.UserText
      End Get
    End Property
    Private Function IGH_UserTextHolder_SetUserText(text As ModelUserText) As IGH_UserTextHolder _
    Implements IGH_UserTextHolder.SetUserText
      ' Unchanged text returns this same instance, so no new content object is created.
      If text = UserText Then Return Me
      ' Edits a clone and builds fresh content from it, leaving the current object's attributes as
      ' they were.
      Dim attr = ToAttributes()
      attr.UserText = text
      Return CType(attr.ToModelData(), IGH_UserTextHolder)
    End Function

    ''' <summary>
    ''' Represents the base class for ModelComponent-derived <see cref="ModelContent.Attributes"/>.
    ''' </summary>
    Public MustInherit Class Attributes
      Inherits ModelContent.Attributes
      Implements IEquatable(Of Attributes)
      Implements IEquivatable(Of Attributes)

#Region "Constructor"
      Protected Sub New()
      End Sub
#End Region

#Region "Methods"
      ''' <inheritdoc/>
      ''' <remarks>
      ''' Adds "User Text Entries:" and up to [6] detail lines for <see cref="UserText"/>.
      ''' </remarks>
      Public Overrides Function ToDetails() As String
        Dim lines As New List(Of String)

        ' User text
        If Not UserText.IsDefaultOrEmpty Then
          lines.Add("User Text Entries:")
          ' Shows at most six entries. With 9 entries, six lines are followed by "3 more values…";
          ' with 7 entries the text is "1 more value…".
          Dim count = UserText.Count
          For Each ut In UserText.Take(Math.Min(count, 6))
            lines.Add($"  {ut.Key} = {ut.Value}")
          Next
          If count > 6 Then
            lines.Add($"  {count - 6} more value{If(count = 7, "", "s")}…")
          End If
        End If

        ' Drops blank lines and indents each remaining line by two more spaces; with no user text
        ' the result is an empty string.
        Return String.Join(Environment.NewLine, From x In lines
                                                Where Not String.IsNullOrWhiteSpace(x)
                                                Select $"  {x}")
      End Function

      ''' <inheritdoc/>
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' XORs the base hash with the UserText hash from the same comparer, so content that
        ' differs only in user text usually hashes differently.
        Return MyBase.GetHashCode(comparer) Xor
               comparer.GetHashCode(UserText)
      End Function
      ''' <inheritdoc/>
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        ' Routes the comparer-based Equals through the same Equivalents check that IEquatable and
        ' IEquivatable use.
        Return Equivalents(TryCast(other, Attributes), comparer.AsEquivalenceComparer)
      End Function
      ''' <inheritdoc/>
      Private Function EquatableEquals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        ' Runs the base comparison first; UserText is compared only when the base attributes
        ' already match.
        If Not MyBase.Equivalents(other, comparer) Then Return False

        Return comparer.Equals(UserText, other.UserText)
      End Function
      Private Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean _
      Implements IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function
#End Region

#Region "Properties"
      ''' <inheritdoc/>
      Public Property UserText As ModelUserText

#End Region

#Region "Factory"
      ''' <summary>
      ''' Shadows the base factory. It returns Nothing for a missing component, a deleted one, one
      ''' whose reference model serial number is non-zero, or any type not listed below.
      ''' </summary>
      Friend Shared Shadows Function From(component As ModelComponent) As ModelContent.Attributes
        If component Is Nothing Then Return Nothing
        If component.IsDeleted Then Return Nothing
        If component.ReferenceModelSerialNumber <> 0 Then Return Nothing

        Select Case component.ComponentType
          Case ModelComponentType.ModelGeometry
            ' Both geometry and render lights are cast to RhinoObject, so both go to the
            ' ModelObject factory.
            Return Model.ModelObject.Attributes.From(DirectCast(component, RhinoObject), Nothing)
          Case ModelComponentType.RenderLight
            Return Model.ModelObject.Attributes.From(DirectCast(component, RhinoObject), Nothing)
          Case ModelComponentType.Material
            Return Render.ModelRenderMaterial.Attributes.From(DirectCast(component, Material), Nothing)
          Case ModelComponentType.LinePattern
            Return Drafting.ModelLinetype.Attributes.From(DirectCast(component, Linetype), Nothing)
          Case ModelComponentType.Layer
            Return Model.ModelLayer.Attributes.From(DirectCast(component, Layer), Nothing)
          Case ModelComponentType.HatchPattern
            Return Drafting.ModelHatchPattern.Attributes.From(DirectCast(component, HatchPattern), Nothing)
          Case ModelComponentType.DimStyle
            Return Annotations.ModelAnnotationStyle.Attributes.From(DirectCast(component, DimensionStyle), Nothing)
          Case ModelComponentType.InstanceDefinition
            Return Model.ModelInstanceDefinition.Attributes.From(DirectCast(component, InstanceDefinition), Nothing)
          Case Else
            Return Nothing
        End Select
      End Function
#End Region

#Region "IO"
      ''' <inheritdoc/>
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' Writes the base chunks first and then the "UserText" chunk; ReadData must read them back
        ' in the same order.
        If Not MyBase.WriteData(writer) Then Return False

        ModelData.WriteChunk(writer, "UserText", UserText)

        Return True
      End Function
      ''' <inheritdoc/>
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        ' Returns False as soon as the base data fails to load, before it tries to read the user
        ' text chunk.
        If Not MyBase.ReadData(reader) Then Return False

        ModelData.ReadChunk(reader, "UserText", UserText)

        Return True
      End Function
#End Region

    End Class

    ''' <summary>
    ''' Enables <see cref="ModelComponentContent"/>-derived content on a Rhino model.
    ''' </summary>
    Friend MustInherit Class ModelContentEnabler(Of TModelContent As ModelComponentContent, TContent As ModelComponent)
      Inherits ModelContent.ModelContentEnabler(Of TModelContent, TContent)

#Region "Constructor"
      Protected Sub New()
      End Sub
#End Region

#Region "Methods"
      ''' <inheritdoc/>
      Protected Overrides Iterator Function SubCollectContent(doc As RhinoDoc) As IEnumerable
        ' Walks the document manifest for components of the generic type and skips any component
        ' marked IsReference.
        For Each content In doc.Manifest.OfType(Of TContent)()
          If content.IsReference Then Continue For
          Yield content
        Next
      End Function

      ''' <inheritdoc/>
      Protected Overridable Overloads Function IsContentTracked(content As TContent) As Boolean
        ' A component counts as tracked when its user dictionary has the tracking key field,
        ' whatever value that field holds.
        Return content.UserDictionary.ContainsKey(ModelContentEnabler.TrackingKeyField)
      End Function
      ''' <inheritdoc/>
      Protected Overridable Overloads Function IsContentTracked(content As TContent, key As String) As Boolean
        Dim actual As String = Nothing
        If Not content.UserDictionary.TryGetString(ModelContentEnabler.TrackingKeyField, actual) Then Return False
        ' The comparison ignores case, so a stored "Abc" matches the key "ABC".
        Return String.Equals(actual, key, StringComparison.InvariantCultureIgnoreCase)
      End Function
      ''' <inheritdoc/>
      Protected Overrides Function SubTryGetTrackInfo(content As TContent, ByRef key As String) As Boolean
        Return content.UserDictionary.TryGetString(ModelContentEnabler.TrackingKeyField, key)
      End Function
      ''' <inheritdoc/>
      Protected Overrides Sub SubTrackContent(content As TContent, key As String)
        ' A Nothing key removes the tracking entry, which untracks the component; any other key
        ' overwrites the stored value.
        If key IsNot Nothing Then
          content.UserDictionary.Set(ModelContentEnabler.TrackingKeyField, key)
        Else
          content.UserDictionary.Remove(ModelContentEnabler.TrackingKeyField)
        End If
      End Sub
#End Region

    End Class

  End Class

End Namespace
