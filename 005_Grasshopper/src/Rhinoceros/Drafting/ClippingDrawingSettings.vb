' Wraps an optional set of clipping-drawing options (section hatch and surface, background,
' tangents, hidden and silhouette lines, label style, attribute source and which annotation kinds
' to draw) as Grasshopper model data. The outer class holds a nested Attributes object through the
' base ModelData and exposes each option as a read-only nullable property, where Nothing means the
' option is not set. Attributes stores the values and supplies hashing, equality and equivalence,
' a readable details string, and GH_IO writing and reading under keys taken from the property
' names.
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence

Namespace Grasshopper.Rhinoceros.Drafting


  <TypeName("Clipping Drawing Settings")>
  <TypeDescription("Rhino model clipping drawing settings")>
  Public NotInheritable Class ClippingDrawingSettings : Inherits ModelData

#Region "attributes"

#Region "enums"

    ''' <summary>
    ''' Aliases share their values, so ByOutputLayers, OutputLayers and Output are all 0, the
    ''' source-layer names are all 1 and the input-object names are all 2; because names share a
    ''' value, ToString on such a value is not guaranteed to return any particular one of them.
    ''' </summary>
    Public Enum AttributeSource
      ByOutputLayers
      BySourceLayers
      ByInputObjects
      ' The same values under the names the drafting components use.
      OutputLayers = ByOutputLayers
      SourceLayers = BySourceLayers
      InputObjects = ByInputObjects
      Output = ByOutputLayers
      Source = BySourceLayers
      [Object] = ByInputObjects
    End Enum

#End Region

    ''' <summary>
    ''' One shared instance serves as both the DefaultAttributes result and the attributes of every
    ''' parameterless construction.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary>
    ''' Hands out the result of Clone rather than the held Attributes instance itself.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return CType(Attribs.Clone, Attributes)
    End Function

    ''' <summary>
    ''' Re-types the base property; the CType cast throws if the base holds a ModelData.Attributes
    ''' of another subtype, and a Nothing value stays Nothing.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' Each read-only option below forwards to the matching Attributes property, so Nothing means
    ''' the option was never set.
    ''' </summary>
    Public ReadOnly Property SectionHatch As Boolean?
      Get
        Return Attribs.SectionHatch
      End Get
    End Property

    Public ReadOnly Property SectionSurface As Boolean?
      Get
        Return Attribs.SectionSurface
      End Get
    End Property

    Public ReadOnly Property Background As Boolean?
      Get
        Return Attribs.Background
      End Get
    End Property

    Public ReadOnly Property Tangents As Boolean?
      Get
        Return Attribs.Tangents
      End Get
    End Property

    Public ReadOnly Property Hidden As Boolean?
      Get
        Return Attribs.Hidden
      End Get
    End Property

    Public ReadOnly Property Silhouette As Boolean?
      Get
        Return Attribs.Silhouette
      End Get
    End Property

    Public ReadOnly Property LabelStyle As SectionLabelStyle?
      Get
        Return Attribs.LabelStyle
      End Get
    End Property

    Public ReadOnly Property AttributesSource As AttributeSource?
      Get
        Return Attribs.AttributesSource
      End Get
    End Property

    Public ReadOnly Property Annotations As Boolean?
      Get
        Return Attribs.Annotations
      End Get
    End Property

    Public ReadOnly Property Dimensions As Boolean?
      Get
        Return Attribs.Dimensions
      End Get
    End Property

    Public ReadOnly Property Leaders As Boolean?
      Get
        Return Attribs.Leaders
      End Get
    End Property

    Public ReadOnly Property Text As Boolean?
      Get
        Return Attribs.Text
      End Get
    End Property

    Public ReadOnly Property Dots As Boolean?
      Get
        Return Attribs.Dots
      End Get
    End Property

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Lets an Attributes value be used wherever this type is expected; a Nothing input gives
    ''' Nothing instead of an instance wrapping Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As ClippingDrawingSettings
      If (attributes Is Nothing) Then Return Nothing
      Return New ClippingDrawingSettings(attributes)
    End Operator

#End Region

    ''' <summary>
    ''' Holds the option values; all thirteen are nullable, so a fresh instance has every option
    ''' unset.
    ''' </summary>
    Public NotInheritable Class Attributes : Inherits ModelData.Attributes
      Implements IStructuralEquatable
      Implements IEquatable(Of Attributes)
      Implements IEquivatable(Of Attributes)

      Public Sub New()
      End Sub

      Public Property [SectionHatch] As Boolean?
      Public Property [SectionSurface] As Boolean?
      Public Property [Background] As Boolean?
      Public Property [Tangents] As Boolean?
      Public Property [Hidden] As Boolean?
      Public Property [Silhouette] As Boolean?
      Public Property [LabelStyle] As SectionLabelStyle?
      Public Property [AttributesSource] As AttributeSource?
      Public Property [Annotations] As Boolean?
      Public Property [Dimensions] As Boolean?
      Public Property [Leaders] As Boolean?
      Public Property [Text] As Boolean?
      Public Property [Dots] As Boolean?

#Region "hash and equality"
      ''' <summary>
      ''' Uses DefaultEquality, while the typed IEquatable overload uses DefaultEquivalence, so
      ''' which overload the compiler binds decides which comparer applies.
      ''' </summary>
      Public Overrides Function Equals(other As Object) As Boolean
        Return Equals(other, EquivalenceComparisons.DefaultEquality)
      End Function

      Public Overrides Function GetHashCode() As Integer
        Return GetHashCode(EquivalenceComparisons.DefaultEquality)
      End Function

      ''' <summary>
      ''' XOR is order-independent, so Tangents = True with Hidden unset hashes the same as Tangents
      ''' unset with Hidden = True; such collisions are resolved by Equivalents comparing field by
      ''' field.
      ''' </summary>
      Protected Overloads Function GetHashCode(comparer As System.Collections.IEqualityComparer) As Integer
        Return comparer.GetHashCode(Me.SectionHatch) Xor
            comparer.GetHashCode(Me.SectionSurface) Xor
            comparer.GetHashCode(Me.Background) Xor
            comparer.GetHashCode(Me.Tangents) Xor
            comparer.GetHashCode(Me.Hidden) Xor
            comparer.GetHashCode(Me.Silhouette) Xor
            comparer.GetHashCode(Me.LabelStyle) Xor
            comparer.GetHashCode(Me.AttributesSource) Xor
            comparer.GetHashCode(Me.Annotations) Xor
            comparer.GetHashCode(Me.Dimensions) Xor
            comparer.GetHashCode(Me.Leaders) Xor
            comparer.GetHashCode(Me.Text) Xor
            comparer.GetHashCode(Me.Dots)
      End Function

      ''' <summary>
      ''' Routes the IStructuralEquatable hash to the comparer-based overload.
      ''' </summary>
      Private Function GetHashCode1(comparer As System.Collections.IEqualityComparer) As Integer Implements System.Collections.IStructuralEquatable.GetHashCode
        Return GetHashCode(comparer)
      End Function

      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <summary>
      ''' A non-Attributes argument becomes Nothing through TryCast, which Equivalents answers with
      ''' False; the plain comparer is adapted into an equivalence comparer before use.
      ''' </summary>
      Protected Overloads Function Equals(other As Object, comparer As System.Collections.IEqualityComparer) As Boolean
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      ''' <summary>
      ''' Routes the IStructuralEquatable equality to the overload above.
      ''' </summary>
      Private Function Equals1(other As Object, comparer As System.Collections.IEqualityComparer) As Boolean Implements System.Collections.IStructuralEquatable.Equals
        Return Equals(other, comparer)
      End Function
#End Region

      ''' <summary>
      ''' Compares the thirteen fields in a fixed order and stops at the first mismatch; a Nothing
      ''' argument is never equivalent.
      ''' </summary>
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        If other Is Nothing Then Return False
        Return comparer.Equivalents(Me.SectionHatch, other.SectionHatch) AndAlso
            comparer.Equivalents(Me.SectionSurface, other.SectionSurface) AndAlso
            comparer.Equivalents(Me.Background, other.Background) AndAlso
            comparer.Equivalents(Me.Tangents, other.Tangents) AndAlso
            comparer.Equivalents(Me.Hidden, other.Hidden) AndAlso
            comparer.Equivalents(Me.Silhouette, other.Silhouette) AndAlso
            comparer.Equivalents(Me.LabelStyle, other.LabelStyle) AndAlso
            comparer.Equivalents(Me.AttributesSource, other.AttributesSource) AndAlso
            comparer.Equivalents(Me.Annotations, other.Annotations) AndAlso
            comparer.Equivalents(Me.Dimensions, other.Dimensions) AndAlso
            comparer.Equivalents(Me.Leaders, other.Leaders) AndAlso
            comparer.Equivalents(Me.Text, other.Text) AndAlso
            comparer.Equivalents(Me.Dots, other.Dots)
      End Function

      ''' <summary>
      ''' Routes the IEquivatable interface call to the Friend overload.
      ''' </summary>
      Private Function Equivalents1(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function

      ''' <summary>
      ''' Lists only options that are set, with label style and attribute source first, one per line
      ''' with a two-space indent; with nothing set the result is an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim details As New List(Of String)
        If LabelStyle.HasValue Then details.Add($"Label Style = {LabelStyle.ToString}")
        If AttributesSource.HasValue Then details.Add($"Attributes Source = {AttributesSource.ToString}")
        If SectionHatch.HasValue Then details.Add($"Section Hatch = {GH_Format.FormatBoolean(SectionHatch.Value)}")
        If SectionSurface.HasValue Then details.Add($"Section Surface = {GH_Format.FormatBoolean(SectionSurface.Value)}")
        If Background.HasValue Then details.Add($"Show Background = {GH_Format.FormatBoolean(Background.Value)}")
        If Tangents.HasValue Then details.Add($"Tangents = {GH_Format.FormatBoolean(Tangents.Value)}")
        If Hidden.HasValue Then details.Add($"Hidden = {GH_Format.FormatBoolean(Hidden.Value)}")
        If Silhouette.HasValue Then details.Add($"Silhouette = {GH_Format.FormatBoolean(Silhouette.Value)}")
        If Annotations.HasValue Then details.Add($"Annotations = {GH_Format.FormatBoolean(Annotations.Value)}")
        If Dimensions.HasValue Then details.Add($"Dimensions = {GH_Format.FormatBoolean(Dimensions.Value)}")
        If Leaders.HasValue Then details.Add($"Leaders = {GH_Format.FormatBoolean(Leaders.Value)}")
        If Text.HasValue Then details.Add($"Text = {GH_Format.FormatBoolean(Text.Value)}")
        If Dots.HasValue Then details.Add($"Dots = {GH_Format.FormatBoolean(Dots.Value)}")

        ' Every entry carries a label, so the whitespace filter never removes one.
        Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}"))
      End Function

      ''' <summary>
      ''' Passes this instance itself to the constructor.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ClippingDrawingSettings(Me)
      End Function

      ''' <summary>
      ''' Writes the base data first and stops if that fails; each key comes from NameOf, so
      ''' renaming a property changes its stored key and values saved under the old name will no
      ''' longer be found by Read.
      ''' </summary>
      Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.Write(writer) Then Return False
        ModelData.Write(writer, NameOf(SectionHatch), [SectionHatch])
        ModelData.Write(writer, NameOf(SectionSurface), [SectionSurface])
        ModelData.Write(writer, NameOf(Background), [Background])
        ModelData.Write(writer, NameOf(Tangents), [Tangents])
        ModelData.Write(writer, NameOf(Hidden), [Hidden])
        ModelData.Write(writer, NameOf(Silhouette), [Silhouette])
        ModelData.Write(writer, NameOf(LabelStyle), [LabelStyle])
        ModelData.Write(writer, NameOf(AttributesSource), [AttributesSource])
        ModelData.Write(writer, NameOf(Annotations), [Annotations])
        ModelData.Write(writer, NameOf(Dimensions), [Dimensions])
        ModelData.Write(writer, NameOf(Leaders), [Leaders])
        ModelData.Write(writer, NameOf(Text), [Text])
        ModelData.Write(writer, NameOf(Dots), [Dots])
        Return True
      End Function
      ''' <summary>
      ''' Must use the same keys as Write; the base data is read first and a failure there returns
      ''' False before any option is read.
      ''' </summary>
      Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then Return False
        ModelData.Read(reader, NameOf(SectionHatch), [SectionHatch])
        ModelData.Read(reader, NameOf(SectionSurface), [SectionSurface])
        ModelData.Read(reader, NameOf(Background), [Background])
        ModelData.Read(reader, NameOf(Tangents), [Tangents])
        ModelData.Read(reader, NameOf(Hidden), [Hidden])
        ModelData.Read(reader, NameOf(Silhouette), [Silhouette])
        ModelData.Read(reader, NameOf(LabelStyle), [LabelStyle])
        ModelData.Read(reader, NameOf(AttributesSource), [AttributesSource])
        ModelData.Read(reader, NameOf(Annotations), [Annotations])
        ModelData.Read(reader, NameOf(Dimensions), [Dimensions])
        ModelData.Read(reader, NameOf(Leaders), [Leaders])
        ModelData.Read(reader, NameOf(Text), [Text])
        ModelData.Read(reader, NameOf(Dots), [Dots])
        Return True
      End Function
    End Class
  End Class

End Namespace
