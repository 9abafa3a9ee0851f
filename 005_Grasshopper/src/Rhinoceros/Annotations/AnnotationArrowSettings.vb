' Wraps a set of optional arrow-related dimension style values, held in a nested Attributes
' object, where Nothing means the value is not overridden. These cover arrow types and blocks,
' leader and clipping arrows, sizes, the fit setting and the inline flag. Attributes.From reads a
' Rhino DimensionStyle and keeps only the fields the style reports as overridden. The narrowing
' CType goes the other way, building a new DimensionStyle from whichever values are present. The
' outer class exposes each attribute through a read-only property that forwards to Attribs, and
' Write and Read serialize the same fields by name after the base class's own data.
Option Compare Binary

Imports System.Collections
Imports GH_IO.Serialization
Imports Rhino.DocObjects
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Represents a collection of annotation style elements related to arrow.
  ''' </summary>
  <TypeName("Annotation Arrow Settings")>
  <TypeDescription("Rhino model annotation arrow settings")>
  Public NotInheritable Class AnnotationArrowSettings
    Inherits ModelData
#Region "constructors"
    ''' <summary>
    ''' Initializes a new, default instance of the <see cref="AnnotationArrowSettings"/> class.
    ''' </summary>
    Public Sub New()
      ' Every default instance shares the one _DefaultAttribs object, whose fields are all
      ' Nothing, so it overrides nothing.
      MyBase.New(_DefaultAttribs)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="AnnotationArrowSettings"/> class.
    ''' </summary>
    ''' <param name="attributes">The initial settings.</param>
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="AnnotationArrowSettings"/> class.
    ''' </summary>
    ''' <param name="dimStyle">The initial dimension style.</param>
    Public Sub New(dimStyle As DimensionStyle)
      ' The style is filtered through Attributes.From, so only fields the style marks as
      ' overridden are carried; a Nothing style gives Nothing attributes.
      MyBase.New(Attributes.From(dimStyle))
    End Sub
#End Region

#Region "operators"
    ''' <summary>
    ''' Performs an implicit conversion from <see cref="Attributes"/> to <see cref="AnnotationArrowSettings"/>.
    ''' </summary>
    ''' <param name="attributes">The attributes.</param>
    Public Shared Widening Operator CType(attributes As Attributes) As AnnotationArrowSettings
      ' A Nothing attributes object maps to Nothing rather than to a default settings instance.
      Return If(attributes Is Nothing, Nothing, New AnnotationArrowSettings(attributes))
    End Operator

    ''' <summary>
    ''' Performs an explicit conversion from <see cref="AnnotationArrowSettings"/> to <see cref="DimensionStyle"/>.
    ''' </summary>
    ''' <param name="settings">The settings</param>
    Public Shared Narrowing Operator CType(settings As AnnotationArrowSettings) As DimensionStyle
      If settings Is Nothing Then Return Nothing

      ' Starts from a fresh style; any value left Nothing in the settings is not written, so that
      ' field keeps the new style's own default.
      Dim result = New DimensionStyle()

      If settings.Arrow1 IsNot Nothing Then
        If settings.Arrow1.ArrowType.HasValue Then
          result.ArrowType1 = settings.Arrow1.ArrowType.Value
        End If

        ' The type is read back from result rather than from Arrow1, so when Arrow1 has no type of
        ' its own the fresh style's default type decides whether a block id is set. A user block
        ' whose ArrowBlock is Nothing gets Guid.Empty.
        If result.ArrowType1 = DimensionStyle.ArrowType.UserBlock Then
          result.ArrowBlockId1 = If(settings.Arrow1.ArrowBlock?.Id, Guid.Empty)
        End If
      End If

      If settings.Arrow2 IsNot Nothing Then
        If settings.Arrow2.ArrowType.HasValue Then
          result.ArrowType2 = settings.Arrow2.ArrowType.Value
        End If

        ' Same type-then-block rule as for the first arrow.
        If result.ArrowType2 = DimensionStyle.ArrowType.UserBlock Then
          result.ArrowBlockId2 = If(settings.Arrow2.ArrowBlock?.Id, Guid.Empty)
        End If
      End If

      ' Sizes, flags and the fit setting are written only when they hold a value.
      If settings.ArrowSize.HasValue Then
        result.ArrowLength = settings.ArrowSize.Value
      End If

      If settings.DimensionInline.HasValue Then
        result.ForceDimensionLineBetweenExtensionLines = settings.DimensionInline.Value
      End If

      If settings.FitArrow.HasValue Then
        result.FitArrow = settings.FitArrow.Value
      End If

      If settings.LeaderArrow IsNot Nothing Then
        If settings.LeaderArrow.ArrowType.HasValue Then
          result.LeaderArrowType = settings.LeaderArrow.ArrowType.Value
        End If

        ' The leader arrow follows the same type-then-block rule as the two dimension arrows.
        If result.LeaderArrowType = DimensionStyle.ArrowType.UserBlock Then
          result.LeaderArrowBlockId = If(settings.LeaderArrow.ArrowBlock?.Id, Guid.Empty)
        End If
      End If

      If settings.LeaderArrowSize.HasValue Then result.LeaderArrowLength = settings.LeaderArrowSize.Value

      ' Clipping arrows set only a type, with no block id.
      If settings.ClippingArrow1 IsNot Nothing Then result.ClippingArrowType1 = settings.ClippingArrow1.ArrowType.Value
      If settings.ClippingArrow2 IsNot Nothing Then result.ClippingArrowType2 = settings.ClippingArrow2.ArrowType.Value
      If settings.ClippingArrowSize.HasValue Then result.ClippingArrowLength = settings.ClippingArrowSize.Value

      Return result
    End Operator
#End Region

    ''' <summary>
    ''' Copies the fields from <see cref="AnnotationArrowSettings"/> to the passed dimension style.
    ''' </summary>
    ''' <param name="baseDimensionStyle">The dimension style.</param>
    Public Sub GetDimensionStyle(Optional ByRef baseDimensionStyle As DimensionStyle = Nothing)
      ' With no style passed, the copy goes onto a new default style, which reaches the caller
      ' through the ByRef parameter.
      If baseDimensionStyle Is Nothing Then baseDimensionStyle = New DimensionStyle()
      Dim x As DimensionStyle = CType(Me, DimensionStyle)
      ' The settings are first turned into a standalone style x. FieldsCopy then takes only the
      ' fields that x reports as overridden, and the caller's variable is set to whatever
      ' FieldsCopy returns.
      baseDimensionStyle = ModelAnnotationStyle.FieldsCopy(x, baseDimensionStyle, Function(field) x.IsFieldOverriden(field))
    End Sub

#Region "Attributes"
    ''' <summary>
    ''' Attributes of <see cref="AnnotationArrowSettings"/>.
    ''' </summary>
    Public NotInheritable Class Attributes
      Inherits ModelData.Attributes
      Implements IStructuralEquatable, IEquatable(Of Attributes), Equivalence.IEquivatable(Of Attributes)

      ''' <summary>
      ''' Each property is nullable or a reference; Nothing means the field is not overridden, and
      ''' ToDetails and the DimensionStyle conversion skip it.
      ''' </summary>
      Public Property ArrowSize As Double?

      Public Property LeaderArrowSize As Double?

      Public Property DimensionInline As Boolean?

      Public Property Arrow1 As AnnotationArrow
      Public Property Arrow2 As AnnotationArrow
      Public Property LeaderArrow As AnnotationArrow

      Public Property FitArrow As DimensionStyle.ArrowFit?

      Public Property ClippingArrow1 As ClippingArrow
      Public Property ClippingArrow2 As ClippingArrow
      Public Property ClippingArrowSize As Double?

#Region "equality"
      ''' <summary>
      ''' Object.Equals uses the default equality comparer, whereas IEquatable.Equals uses the
      ''' default equivalence comparer, so the two can disagree for values those comparers treat
      ''' differently.
      ''' </summary>
      Public Overrides Function Equals(other As Object) As Boolean
        Return Equals(other, EquivalenceComparisons.DefaultEquality)
      End Function

      Public Overrides Function GetHashCode() As Integer
        Return GetHashCode(EquivalenceComparisons.DefaultEquality)
      End Function

      Protected Overloads Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' Combines all ten field hashes with Xor, so position does not matter. For example,
        ' swapping the values of Arrow1 and Arrow2 gives the same hash, and only Equivalents tells
        ' the two apart.
        Return comparer.GetHashCode(Me.ArrowSize) Xor
          comparer.GetHashCode(Me.LeaderArrowSize) Xor
          comparer.GetHashCode(Me.DimensionInline) Xor
          comparer.GetHashCode(Me.Arrow1) Xor
          comparer.GetHashCode(Me.Arrow2) Xor
          comparer.GetHashCode(Me.LeaderArrow) Xor
          comparer.GetHashCode(Me.FitArrow) Xor
          comparer.GetHashCode(Me.ClippingArrow1) Xor
          comparer.GetHashCode(Me.ClippingArrow2) Xor
          comparer.GetHashCode(Me.ClippingArrowSize)
      End Function

      Private Function IStructuralEquatable_GetHashCode(comparer As IEqualityComparer) As Integer Implements IStructuralEquatable.GetHashCode
        Return GetHashCode(comparer)
      End Function

      Private Function IEquatable_Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      Protected Overloads Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        ' A non-Attributes argument becomes Nothing through TryCast, so Equivalents returns False;
        ' the plain comparer is adapted to an equivalence comparer first.
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      Private Function IStructuralEquatable_Equals(other As Object, comparer As IEqualityComparer) As Boolean Implements IStructuralEquatable.Equals
        Return Equals(other, comparer)
      End Function

      ''' <summary>
      ''' Every Equals overload funnels into this comparison; only the comparer differs between
      ''' them.
      ''' </summary>
      Friend Function Equivalents(ByVal other As Attributes,
                                   ByVal comparer As Equivalence.IEquivalenceComparer) As Boolean

        ' Nothing never matches, not even when every field of this instance is Nothing.
        If other Is Nothing Then Return False
        ' All ten fields must match, and the first mismatch returns False.
        If Not comparer.Equivalents(Me.ArrowSize, other.ArrowSize) Then Return False
        If Not comparer.Equivalents(Me.LeaderArrowSize, other.LeaderArrowSize) Then Return False
        If Not comparer.Equivalents(Me.DimensionInline, other.DimensionInline) Then Return False
        If Not comparer.Equivalents(Me.Arrow1, other.Arrow1) Then Return False
        If Not comparer.Equivalents(Me.Arrow2, other.Arrow2) Then Return False
        If Not comparer.Equivalents(Me.LeaderArrow, other.LeaderArrow) Then Return False
        If Not comparer.Equivalents(Me.FitArrow, other.FitArrow) Then Return False
        If Not comparer.Equivalents(Me.ClippingArrow1, other.ClippingArrow1) Then Return False
        If Not comparer.Equivalents(Me.ClippingArrow2, other.ClippingArrow2) Then Return False
        If Not comparer.Equivalents(Me.ClippingArrowSize, other.ClippingArrowSize) Then Return False
        Return True
      End Function

      ''' <summary>
      ''' Exposes the Friend Equivalents through the IEquivatable interface.
      ''' </summary>
      Private Function IEquatable_Equivalents(other As Attributes, comparer As Equivalence.IEquivalenceComparer) As Boolean Implements Equivalence.IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function

#End Region

#Region "io"
      ''' <inheritdoc/>
      Public Overrides Function ToDetails() As String
        ' Lists only the fields that are set, one per line, each indented by two spaces, and gives
        ' an empty string when none are set. Arrow entries show only the arrow type, never the
        ' block.
        Dim properties = New List(Of String)()
        If Arrow1 IsNot Nothing Then properties.Add($"Arrow1 = {Arrow1.ArrowType}")
        If Arrow2 IsNot Nothing Then properties.Add($"Arrow2 = {Arrow2.ArrowType}")
        If ArrowSize.HasValue Then properties.Add($"Arrow Size = {GH_Format.FormatDouble(ArrowSize.Value)}")
        If FitArrow.HasValue Then properties.Add($"Fit Arrow = {FitArrow}")
        If DimensionInline.HasValue Then properties.Add($"Dimension Inline = {GH_Format.FormatBoolean(DimensionInline.Value)}")
        If LeaderArrow IsNot Nothing Then properties.Add($"Leader Arrow = {LeaderArrow.ArrowType}")
        If LeaderArrowSize.HasValue Then properties.Add($"Leader Arrow Size = {GH_Format.FormatDouble(LeaderArrowSize.Value)}")
        If ClippingArrow1 IsNot Nothing Then properties.Add($"Clipping Arrow1 = {ClippingArrow1.ArrowType}")
        If ClippingArrow2 IsNot Nothing Then properties.Add($"Clipping Arrow2 = {ClippingArrow2.ArrowType}")
        If ClippingArrowSize.HasValue Then properties.Add($"Clipping Arrow Size = {GH_Format.FormatDouble(ClippingArrowSize.Value)}")
        Return String.Join(Environment.NewLine, properties.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
      End Function

      ''' <inheritdoc/>
      Public Overrides Function ToModelData() As ModelData
        ' Wraps this attributes object itself in a new settings instance.
        Return New AnnotationArrowSettings(Me)
      End Function

      Public Shared Function From(ByVal dimStyle As DimensionStyle) As Attributes
        If dimStyle Is Nothing Then Return Nothing

        ' The owning document is looked up so AnnotationArrow.From can receive it together with
        ' each block id.
        Dim doc = ModelComponentExtension.Document(dimStyle)
        Dim result = New Attributes()
        ' Each field is copied only when the style marks it overridden and otherwise stays
        ' Nothing, so a style with no overrides gives an Attributes whose every field is Nothing.
        result.ArrowSize = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.Arrowlength), CType(dimStyle.ArrowLength, Double?), New Double?())
        result.LeaderArrowSize = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderArrowlength), CType(dimStyle.LeaderArrowLength, Double?), New Double?())
        result.DimensionInline = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ForceDimLine), CType(dimStyle.ForceDimensionLineBetweenExtensionLines, Boolean?), New Boolean?())
        result.Arrow1 = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ArrowType1), AnnotationArrow.From(dimStyle.ArrowType1, dimStyle.ArrowBlockId1, doc), Nothing)
        result.Arrow2 = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ArrowType2), AnnotationArrow.From(dimStyle.ArrowType2, dimStyle.ArrowBlockId2, doc), Nothing)
        result.LeaderArrow = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderArrowType), AnnotationArrow.From(dimStyle.LeaderArrowType, dimStyle.LeaderArrowBlockId, doc), Nothing)
        result.FitArrow = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ArrowFit), CType(dimStyle.FitArrow, DimensionStyle.ArrowFit?), New DimensionStyle.ArrowFit?())
        ' Clipping arrows are built by CType from the arrow type alone.
        result.ClippingArrow1 = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ClippingArrowType1), CType(dimStyle.ClippingArrowType1, ClippingArrow), Nothing)
        result.ClippingArrow2 = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ClippingArrowType2), CType(dimStyle.ClippingArrowType2, ClippingArrow), Nothing)
        result.ClippingArrowSize = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ClippingArrowLength), CType(dimStyle.ClippingArrowLength, Double?), New Double?())

        Return result
      End Function

      Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
        ' Base data is written first, and a base failure stops the write with False; Read follows
        ' the same order.
        If Not MyBase.Write(writer) Then Return False

        ' Each value is passed with its property name as the key, and Read uses the same names.
        ModelData.Write(writer, NameOf(ArrowSize), ArrowSize)
        ModelData.Write(writer, NameOf(LeaderArrowSize), LeaderArrowSize)
        ModelData.Write(writer, NameOf(DimensionInline), DimensionInline)

        ModelData.Write(writer, NameOf(Arrow1), Arrow1)
        ModelData.Write(writer, NameOf(Arrow2), Arrow2)
        ModelData.Write(writer, NameOf(LeaderArrow), LeaderArrow)

        ModelData.Write(writer, NameOf(FitArrow), FitArrow)

        ModelData.Write(writer, NameOf(ClippingArrow1), ClippingArrow1)
        ModelData.Write(writer, NameOf(ClippingArrow2), ClippingArrow2)
        ModelData.Write(writer, NameOf(ClippingArrowSize), ClippingArrowSize)

        Return True
      End Function

      Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
        ' Once the base read succeeds the result is True, whatever the individual field reads
        ' return.
        If Not MyBase.Read(reader) Then Return False

        ModelData.Read(reader, NameOf(ArrowSize), ArrowSize)
        ModelData.Read(reader, NameOf(LeaderArrowSize), LeaderArrowSize)
        ModelData.Read(reader, NameOf(DimensionInline), DimensionInline)

        ModelData.Read(reader, NameOf(Arrow1), Arrow1)
        ModelData.Read(reader, NameOf(Arrow2), Arrow2)
        ModelData.Read(reader, NameOf(LeaderArrow), LeaderArrow)

        ModelData.Read(reader, NameOf(FitArrow), FitArrow)
        ModelData.Read(reader, NameOf(FitArrow), FitArrow)

        ModelData.Read(reader, NameOf(ClippingArrow1), ClippingArrow1)
        ModelData.Read(reader, NameOf(ClippingArrow2), ClippingArrow2)
        ModelData.Read(reader, NameOf(ClippingArrowSize), ClippingArrowSize)

        Return True
      End Function
#End Region
    End Class
#End Region

    ''' <summary>
    ''' This one object is used by every default-constructed instance and is also returned as
    ''' DefaultAttributes, so changing it would change the defaults of all of them.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As Attributes = New Attributes()

    Public Function ToAttributes() As Attributes
      ' Returns the result of Attribs.Clone() cast to Attributes, rather than the held object
      ' itself.
      Return CType(Attribs.Clone(), Attributes)
    End Function

    ''' <summary>
    ''' Typed view over the base Attribs. The cast holds because every constructor here passes an
    ''' Attributes object, and this setter accepts only that type.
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
    ''' Each read-only property forwards to the matching field of Attribs, so it reports Nothing
    ''' when that field is not overridden.
    ''' </summary>
    Public ReadOnly Property ArrowSize As Double?
      Get
        Return Me.Attribs.ArrowSize
      End Get
    End Property

    Public ReadOnly Property LeaderArrowSize As Double?
      Get
        Return Me.Attribs.LeaderArrowSize
      End Get
    End Property

    Public ReadOnly Property DimensionInline As Boolean?
      Get
        Return Me.Attribs.DimensionInline
      End Get
    End Property

    Public ReadOnly Property Arrow1 As AnnotationArrow
      Get
        Return Me.Attribs.Arrow1
      End Get
    End Property
    Public ReadOnly Property Arrow2 As AnnotationArrow
      Get
        Return Me.Attribs.Arrow2
      End Get
    End Property
    Public ReadOnly Property LeaderArrow As AnnotationArrow
      Get
        Return Me.Attribs.LeaderArrow
      End Get
    End Property

    Public ReadOnly Property FitArrow As DimensionStyle.ArrowFit?
      Get
        Return Me.Attribs.FitArrow
      End Get
    End Property

    Public ReadOnly Property ClippingArrow1 As ClippingArrow
      Get
        Return Me.Attribs.ClippingArrow1
      End Get
    End Property
    Public ReadOnly Property ClippingArrow2 As ClippingArrow
      Get
        Return Me.Attribs.ClippingArrow2
      End Get
    End Property
    Public ReadOnly Property ClippingArrowSize As Double?
      Get
        Return Me.Attribs.ClippingArrowSize
      End Get
    End Property
  End Class
End Namespace
