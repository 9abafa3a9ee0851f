' Wraps a set of optional Rhino dimension-style values as Grasshopper model data, and converts
' them to and from RhinoCommon DimensionStyle objects. The nested Attributes class holds each
' value as a nullable, where Nothing means the value is not set. Attributes.From fills it only
' with fields that a DimensionStyle reports as overridden. The narrowing conversion writes back
' only the fields that have values, and GetDimensionStyle merges that result into a caller's
' style. The outer class exposes the values read-only through passthrough properties over the
' attributes stored by the ModelData base. Attributes also supplies structural equality, a text
' summary, and serialization through GH_IWriter and GH_IReader under fixed key names.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model
Imports GH_IO.Serialization
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Every public property here only reads the stored attributes; new values enter only through the
  ''' constructors and the widening conversion, and leave through the narrowing conversion and
  ''' GetDimensionStyle.
  ''' </summary>
  <TypeName("Dimension Settings"), TypeDescription("Rhino annotation dimension settings")>
  Public NotInheritable Class AnnotationDimensionSettings
    Inherits ModelData

    ''' <summary>
    ''' An attribute set with every property left as Nothing. Every instance built by the
    ''' parameterless constructor shares it, and it is also reported as DefaultAttributes. Because
    ''' it is shared, changing one of its properties would change all of those instances at once.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary>
    ''' Gets a copy of the <see cref="AnnotationDimensionSettings"/> attributes.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      ' Clone is declared on the base attributes type, so its result is cast back to this class's
      ' nested Attributes before it is returned.
      Return CType(Attribs.Clone(), Attributes)
    End Function

    ''' <summary>
    ''' The custom attributes of the Dimension Settings object.
    ''' Replaces the base ModelData's Attribs property.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        ' Casts the base's stored attributes to the nested type. CType throws if any other type is
        ' stored; the constructors here pass only nested Attributes instances.
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' Hands the base the same shared all-Nothing set that the parameterless constructor uses.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

#Region "attribute passthroughs"

    ''' <summary>
    ''' Each passthrough returns Nothing when the value was never set, so callers must check
    ''' HasValue before reading Value.
    ''' </summary>
    Public ReadOnly Property DimensionLineExtension As Double?
      Get
        Return Attribs.DimensionLineExtension
      End Get
    End Property

    Public ReadOnly Property ExtensionLineExtension As Double?
      Get
        Return Attribs.ExtensionLineExtension
      End Get
    End Property

    Public ReadOnly Property ExtensionLineOffset As Double?
      Get
        Return Attribs.ExtensionLineOffset
      End Get
    End Property

    ''' <summary>
    ''' The two suppress flags act independently; the narrowing conversion copies each one only when
    ''' it has a value.
    ''' </summary>
    Public ReadOnly Property SuppressExtension1 As Boolean?
      Get
        Return Attribs.SuppressExtension1
      End Get
    End Property

    Public ReadOnly Property SuppressExtension2 As Boolean?
      Get
        Return Attribs.SuppressExtension2
      End Get
    End Property

    Public ReadOnly Property FixedExtension As Boolean?
      Get
        Return Attribs.FixedExtension
      End Get
    End Property

    Public ReadOnly Property FixedExtensionLength As Double?
      Get
        Return Attribs.FixedExtensionLength
      End Get
    End Property

    Public ReadOnly Property BaselineSpacing As Double?
      Get
        Return Attribs.BaselineSpacing
      End Get
    End Property

    Public ReadOnly Property CentermarkSize As Double?
      Get
        Return Attribs.CentermarkSize
      End Get
    End Property

    ''' <summary>
    ''' Exposed under the name CentermarkStyle, but the narrowing conversion writes it to the
    ''' style's CenterMarkType.
    ''' </summary>
    Public ReadOnly Property CentermarkStyle As DimensionStyle.CenterMarkStyle?
      Get
        Return Attribs.CentermarkStyle
      End Get
    End Property

    Public ReadOnly Property TextAngleType As DimensionStyle.LeaderContentAngleStyle?
      Get
        Return Attribs.TextAngleType
      End Get
    End Property

    Public ReadOnly Property TextOrientation As TextOrientation?
      Get
        Return Attribs.TextOrientation
      End Get
    End Property

    Public ReadOnly Property TextLocation As DimensionStyle.TextLocation?
      Get
        Return Attribs.TextLocation
      End Get
    End Property

    Public ReadOnly Property RadialTextAngleType As DimensionStyle.LeaderContentAngleStyle?
      Get
        Return Attribs.RadialTextAngleType
      End Get
    End Property

    Public ReadOnly Property RadialTextOrientation As TextOrientation?
      Get
        Return Attribs.RadialTextOrientation
      End Get
    End Property

    Public ReadOnly Property RadialTextLocation As DimensionStyle.TextLocation?
      Get
        Return Attribs.RadialTextLocation
      End Get
    End Property

    ''' <summary>
    ''' Typed as Char? rather than String, so a separator is either exactly one character or absent.
    ''' </summary>
    Public ReadOnly Property DecimalSeparator As Char?
      Get
        Return Attribs.DecimalSeparator
      End Get
    End Property

#End Region

#Region "constructors"

    Public Sub New()
      ' Starts with no values set, so converting this instance to a DimensionStyle gives an
      ' unmodified new DimensionStyle.
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(ByVal attributes As Attributes)
      ' Used by Attributes.ToModelData and by the widening conversion from Attributes.
      MyBase.New(attributes)
    End Sub

    Public Sub New(ByVal dimStyle As DimensionStyle)
      ' Attributes.From returns Nothing for a Nothing style, so in that case Nothing is what
      ' reaches the base constructor.
      MyBase.New(Attributes.From(dimStyle))
    End Sub

    Public Shared Widening Operator CType(ByVal attributes As Attributes) As AnnotationDimensionSettings
      ' Nothing converts to Nothing instead of to an empty settings object, so null checks still
      ' work after the conversion.
      Return If(attributes Is Nothing, Nothing, New AnnotationDimensionSettings(attributes))
    End Operator

    ''' <summary>
    ''' Narrowing, because only set values are carried over. Each property that has a value is
    ''' copied onto a new DimensionStyle, and every other field keeps the value a new DimensionStyle
    ''' starts with. For example, settings with only TextLocation set produce a style whose
    ''' DimTextLocation matches it and whose other fields are untouched.
    ''' </summary>
    Public Shared Narrowing Operator CType(ByVal settings As AnnotationDimensionSettings) As DimensionStyle
      If settings Is Nothing Then Return Nothing
      Dim dimStyle As New DimensionStyle()
      If settings.TextOrientation.HasValue Then
        dimStyle.DimTextOrientation = settings.TextOrientation.Value
      End If
      If settings.TextAngleType.HasValue Then
        dimStyle.DimTextAngleType = settings.TextAngleType.Value
      End If
      If settings.TextLocation.HasValue Then
        dimStyle.DimTextLocation = settings.TextLocation.Value
      End If
      If settings.RadialTextOrientation.HasValue Then
        dimStyle.DimRadialTextOrientation = settings.RadialTextOrientation.Value
      End If
      If settings.RadialTextAngleType.HasValue Then
        dimStyle.DimRadialTextAngleType = settings.RadialTextAngleType.Value
      End If
      If settings.RadialTextLocation.HasValue Then
        dimStyle.DimRadialTextLocation = settings.RadialTextLocation.Value
      End If
      If settings.DimensionLineExtension.HasValue Then
        dimStyle.DimensionLineExtension = settings.DimensionLineExtension.Value
      End If
      If settings.ExtensionLineExtension.HasValue Then
        dimStyle.ExtensionLineExtension = settings.ExtensionLineExtension.Value
      End If
      If settings.ExtensionLineOffset.HasValue Then
        dimStyle.ExtensionLineOffset = settings.ExtensionLineOffset.Value
      End If
      If settings.FixedExtension.HasValue Then
        ' FixedExtension maps onto FixedExtensionOn, and further down CentermarkStyle maps onto
        ' CenterMarkType; the property names differ between the two types.
        dimStyle.FixedExtensionOn = settings.FixedExtension.Value
      End If
      If settings.FixedExtensionLength.HasValue Then
        dimStyle.FixedExtensionLength = settings.FixedExtensionLength.Value
      End If
      If settings.SuppressExtension1.HasValue Then
        dimStyle.SuppressExtension1 = settings.SuppressExtension1.Value
      End If
      If settings.SuppressExtension2.HasValue Then
        dimStyle.SuppressExtension2 = settings.SuppressExtension2.Value
      End If
      If settings.BaselineSpacing.HasValue Then
        dimStyle.BaselineSpacing = settings.BaselineSpacing.Value
      End If
      If settings.CentermarkSize.HasValue Then
        dimStyle.CentermarkSize = settings.CentermarkSize.Value
      End If
      If settings.CentermarkStyle.HasValue Then
        dimStyle.CenterMarkType = settings.CentermarkStyle.Value
      End If
      If settings.DecimalSeparator.HasValue Then
        dimStyle.DecimalSeparator = settings.DecimalSeparator.Value
      End If
      Return dimStyle
    End Operator

    ''' <summary>
    ''' Merges these settings into baseDimensionStyle and returns the merged style only through the
    ''' same ByRef argument, so the caller must pass a variable to receive it. When the argument is
    ''' Nothing, a new DimensionStyle serves as the base.
    ''' </summary>
    Public Sub GetDimensionStyle(Optional ByRef baseDimensionStyle As DimensionStyle = Nothing)
      If baseDimensionStyle Is Nothing Then
        baseDimensionStyle = New DimensionStyle
      End If
      ' Converts through the narrowing operator first, so the predicate below can ask this
      ' converted style which fields it reports as overridden.
      Dim dimStyle As DimensionStyle = CType(Me, DimensionStyle)
      ' FieldsCopy receives a predicate built on the converted style's IsFieldOverriden, so that
      ' style decides which fields are taken from dimStyle. The style FieldsCopy returns then
      ' replaces the caller's reference.
      baseDimensionStyle = ModelAnnotationStyle.FieldsCopy(dimStyle, baseDimensionStyle,
                                                           Function(field) dimStyle.IsFieldOverriden(field))
    End Sub

#End Region

#Region "attributes class"

    ''' <summary>
    ''' Represents custom data describing a Grasshopper AnnotationDimensionSettings, a model
    ''' object which refers to a dimension settings/style.
    ''' </summary>
    Public NotInheritable Class Attributes
      Inherits ModelData.Attributes
      Implements System.Collections.IStructuralEquatable, IEquatable(Of Attributes), Grasshopper.Kernel.Equivalence.IEquivatable(Of Attributes)

      ''' <summary>
      ''' Every property is nullable, and Nothing means not set. Equivalents, GetHashCode,
      ''' ToDetails, From, the outer narrowing conversion, Write and Read each list these fields one
      ''' by one, so a new property must be added to all of them.
      ''' </summary>
      Public Property DimensionLineExtension As Double?
      Public Property ExtensionLineExtension As Double?
      Public Property ExtensionLineOffset As Double?
      Public Property SuppressExtension1 As Boolean?
      Public Property SuppressExtension2 As Boolean?
      Public Property FixedExtension As Boolean?
      Public Property FixedExtensionLength As Double?
      Public Property BaselineSpacing As Double?
      Public Property CentermarkSize As Double?
      Public Property CentermarkStyle As DimensionStyle.CenterMarkStyle?
      Public Property TextAngleType As DimensionStyle.LeaderContentAngleStyle?
      Public Property TextOrientation As TextOrientation?
      Public Property TextLocation As DimensionStyle.TextLocation?
      Public Property RadialTextAngleType As DimensionStyle.LeaderContentAngleStyle?
      Public Property RadialTextOrientation As TextOrientation?
      Public Property RadialTextLocation As DimensionStyle.TextLocation?
      Public Property DecimalSeparator As Char?

#Region "equality"

      ''' <summary>
      ''' Object equality uses DefaultEquality and routes through the comparer overload below, so an
      ''' argument that is not an Attributes instance becomes Nothing and compares unequal.
      ''' </summary>
      Public Overrides Function Equals(ByVal other As Object) As Boolean
        Return Equals(other, Grasshopper.Kernel.Equivalence.EquivalenceComparisons.DefaultEquality)
      End Function

      ''' <summary>
      ''' Uses the same DefaultEquality comparer as Equals(Object), which keeps the two overrides
      ''' consistent with each other.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return GetHashCode(Grasshopper.Kernel.Equivalence.EquivalenceComparisons.DefaultEquality)
      End Function

      ''' <summary>
      ''' Combines each field's hash with Xor, so the order of the terms does not matter. It must
      ''' cover the same fields that Equivalents compares, so that equal objects get equal hashes.
      ''' </summary>
      Protected Overloads Function GetHashCode(ByVal comparer As System.Collections.IEqualityComparer) As Integer
        Return comparer.GetHashCode(DimensionLineExtension) Xor
               comparer.GetHashCode(ExtensionLineExtension) Xor
               comparer.GetHashCode(ExtensionLineOffset) Xor
               comparer.GetHashCode(BaselineSpacing) Xor
               comparer.GetHashCode(CentermarkSize) Xor
               comparer.GetHashCode(CentermarkStyle) Xor
               comparer.GetHashCode(SuppressExtension1) Xor
               comparer.GetHashCode(SuppressExtension2) Xor
               comparer.GetHashCode(FixedExtension) Xor
               comparer.GetHashCode(FixedExtensionLength) Xor
               comparer.GetHashCode(TextAngleType) Xor
               comparer.GetHashCode(TextOrientation) Xor
               comparer.GetHashCode(TextLocation) Xor
               comparer.GetHashCode(RadialTextOrientation) Xor
               comparer.GetHashCode(RadialTextLocation) Xor
               comparer.GetHashCode(RadialTextAngleType) Xor
               comparer.GetHashCode(DecimalSeparator)
      End Function

      ''' <summary>
      ''' Explicit IStructuralEquatable member; it forwards to the protected comparer overload.
      ''' </summary>
      Private Function IEquatable_GetHashCode(ByVal comparer As System.Collections.IEqualityComparer) As Integer Implements System.Collections.IStructuralEquatable.GetHashCode
        Return GetHashCode(comparer)
      End Function

      ''' <summary>
      ''' IEquatable uses DefaultEquivalence, while Equals(Object) uses DefaultEquality, so the two
      ''' entry points can apply different comparers to the same pair of objects.
      ''' </summary>
      Private Function IEquatable_Equals(ByVal other As Attributes) As Boolean Implements System.IEquatable(Of Attributes).Equals
        Return Equivalents(other, Grasshopper.Kernel.Equivalence.EquivalenceComparisons.DefaultEquivalence)
      End Function

      Protected Overloads Function Equals(ByVal other As Object, ByVal comparer As System.Collections.IEqualityComparer) As Boolean
        ' TryCast turns any other type into Nothing, which Equivalents treats as unequal. The
        ' plain IEqualityComparer is first adapted into an equivalence comparer.
        Return Equivalents(TryCast(other, Attributes), Grasshopper.Kernel.Equivalence.EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      Private Function IEquatable_Equals(ByVal other As Object, ByVal comparer As System.Collections.IEqualityComparer) As Boolean Implements System.Collections.IStructuralEquatable.Equals
        Return Equals(other, comparer)
      End Function

      ''' <summary>
      ''' Compares the seventeen properties of this class pair by pair with the given comparer and
      ''' stops at the first difference. Only these properties take part in the comparison.
      ''' </summary>
      Friend Function Equivalents(ByVal other As Attributes, ByVal comparer As Grasshopper.Kernel.Equivalence.IEquivalenceComparer) As Boolean
        ' Nothing never matches an instance, even one with every field unset.
        If other Is Nothing Then Return False
        Return comparer.Equivalents(DimensionLineExtension, other.DimensionLineExtension) AndAlso
               comparer.Equivalents(ExtensionLineExtension, other.ExtensionLineExtension) AndAlso
               comparer.Equivalents(ExtensionLineOffset, other.ExtensionLineOffset) AndAlso
               comparer.Equivalents(BaselineSpacing, other.BaselineSpacing) AndAlso
               comparer.Equivalents(CentermarkSize, other.CentermarkSize) AndAlso
               comparer.Equivalents(CentermarkStyle, other.CentermarkStyle) AndAlso
               comparer.Equivalents(SuppressExtension1, other.SuppressExtension1) AndAlso
               comparer.Equivalents(SuppressExtension2, other.SuppressExtension2) AndAlso
               comparer.Equivalents(FixedExtension, other.FixedExtension) AndAlso
               comparer.Equivalents(FixedExtensionLength, other.FixedExtensionLength) AndAlso
               comparer.Equivalents(TextAngleType, other.TextAngleType) AndAlso
               comparer.Equivalents(TextOrientation, other.TextOrientation) AndAlso
               comparer.Equivalents(TextLocation, other.TextLocation) AndAlso
               comparer.Equivalents(RadialTextOrientation, other.RadialTextOrientation) AndAlso
               comparer.Equivalents(RadialTextLocation, other.RadialTextLocation) AndAlso
               comparer.Equivalents(RadialTextAngleType, other.RadialTextAngleType) AndAlso
               comparer.Equivalents(DecimalSeparator, other.DecimalSeparator)
      End Function

      ''' <summary>
      ''' Explicit IEquivatable member; it forwards to Equivalents unchanged.
      ''' </summary>
      Private Function IEquivatable_Equivalents(ByVal other As Attributes, ByVal comparer As Grasshopper.Kernel.Equivalence.IEquivalenceComparer) As Boolean Implements Grasshopper.Kernel.Equivalence.IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function

#End Region

      ''' <summary>
      ''' Builds one line for each set field, in a fixed display order that differs from the
      ''' declaration order. Doubles and booleans go through GH_Format, while enums and the
      ''' separator use their default text.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim details As New List(Of String)
        If TextOrientation.HasValue Then
          details.Add($"Text Orientation = {TextOrientation}")
        End If
        If TextLocation.HasValue Then
          details.Add($"Text Location = {TextLocation}")
        End If
        If TextAngleType.HasValue Then
          ' TextAngleType appears under the label Text Rotation, and RadialTextAngleType under
          ' Radial Text Rotation.
          details.Add($"Text Rotation = {TextAngleType}")
        End If
        If RadialTextOrientation.HasValue Then
          details.Add($"Radial Text Orientation = {RadialTextOrientation}")
        End If
        If RadialTextLocation.HasValue Then
          details.Add($"Radial Text Location = {RadialTextLocation}")
        End If
        If RadialTextAngleType.HasValue Then
          details.Add($"Radial Text Rotation = {RadialTextAngleType}")
        End If
        If DimensionLineExtension.HasValue Then
          details.Add($"Dimension Line Extension = {GH_Format.FormatDouble(DimensionLineExtension.Value)}")
        End If
        If ExtensionLineExtension.HasValue Then
          details.Add($"Extension Line Extension = {GH_Format.FormatDouble(ExtensionLineExtension.Value)}")
        End If
        If ExtensionLineOffset.HasValue Then
          details.Add($"Extension Line Offset = {GH_Format.FormatDouble(ExtensionLineOffset.Value)}")
        End If
        If FixedExtension.HasValue Then
          details.Add($"Fixed Extension = {GH_Format.FormatBoolean(FixedExtension.Value)}")
        End If
        If FixedExtensionLength.HasValue Then
          details.Add($"Fixed Extension Length = {GH_Format.FormatDouble(FixedExtensionLength.Value)}")
        End If
        If SuppressExtension1.HasValue Then
          details.Add($"Suppress Extension 1 = {GH_Format.FormatBoolean(SuppressExtension1.Value)}")
        End If
        If SuppressExtension2.HasValue Then
          details.Add($"Suppress Extension 2 = {GH_Format.FormatBoolean(SuppressExtension2.Value)}")
        End If
        If BaselineSpacing.HasValue Then
          details.Add($"Baseline Spacing = {GH_Format.FormatDouble(BaselineSpacing.Value)}")
        End If
        If CentermarkSize.HasValue Then
          details.Add($"Centermark Size = {GH_Format.FormatDouble(CentermarkSize.Value)}")
        End If
        If CentermarkStyle.HasValue Then
          details.Add($"Centermark Type = {CentermarkStyle}")
        End If
        If DecimalSeparator.HasValue Then
          details.Add($"Decimal Separator = {DecimalSeparator}")
        End If
        ' Indents every line by two spaces and joins the lines with newlines; with no fields set,
        ' the result is an empty string. For example, with only TextLocation and BaselineSpacing
        ' set, the result is two lines, and the text location line comes first.
        Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
      End Function

      ''' <summary>
      ''' Lets code that holds only the base attributes type produce the matching outer model data
      ''' type.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New AnnotationDimensionSettings(Me)
      End Function

      ''' <summary>
      ''' Returns Nothing for a Nothing style. Otherwise each property takes the style's value only
      ''' when IsFieldOverriden reports the matching field, and stays Nothing when it does not. Some
      ''' fields are named through the enum, and others are given as integers cast to
      ''' DimensionStyle.Field.
      ''' </summary>
      Public Shared Function [From](ByVal dimStyle As DimensionStyle) As Attributes
        If dimStyle Is Nothing Then Return Nothing
        ' Each If needs the CType(Nothing, X?) branch. With a bare Nothing, VB types the If as the
        ' non-nullable property type and returns its default value, so If(False, 2.5, Nothing)
        ' would give 0.0 instead of an unset value.
        Return New Attributes With {
        .DimensionLineExtension = If(dimStyle.IsFieldOverriden(CType(25, DimensionStyle.Field)), dimStyle.DimensionLineExtension, CType(Nothing, Double?)),
        .ExtensionLineExtension = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ExtensionLineExtension), dimStyle.ExtensionLineExtension, CType(Nothing, Double?)),
        .ExtensionLineOffset = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ExtensionLineOffset), dimStyle.ExtensionLineOffset, CType(Nothing, Double?)),
        .BaselineSpacing = If(dimStyle.IsFieldOverriden(CType(54, DimensionStyle.Field)), dimStyle.BaselineSpacing, CType(Nothing, Double?)),
        .CentermarkSize = If(dimStyle.IsFieldOverriden(CType(7, DimensionStyle.Field)), dimStyle.CentermarkSize, CType(Nothing, Double?)),
        .CentermarkStyle = If(dimStyle.IsFieldOverriden(CType(93, DimensionStyle.Field)), dimStyle.CenterMarkType, CType(Nothing, DimensionStyle.CenterMarkStyle?)),
        .SuppressExtension1 = If(dimStyle.IsFieldOverriden(CType(26, DimensionStyle.Field)), dimStyle.SuppressExtension1, CType(Nothing, Boolean?)),
        .SuppressExtension2 = If(dimStyle.IsFieldOverriden(CType(27, DimensionStyle.Field)), dimStyle.SuppressExtension2, CType(Nothing, Boolean?)),
        .FixedExtension = If(dimStyle.IsFieldOverriden(CType(62, DimensionStyle.Field)), dimStyle.FixedExtensionOn, CType(Nothing, Boolean?)),
        .FixedExtensionLength = If(dimStyle.IsFieldOverriden(CType(61, DimensionStyle.Field)), dimStyle.FixedExtensionLength, CType(Nothing, Double?)),
        .TextAngleType = If(dimStyle.IsFieldOverriden(CType(104, DimensionStyle.Field)), dimStyle.DimTextAngleType, CType(Nothing, DimensionStyle.LeaderContentAngleStyle?)),
        .TextOrientation = If(dimStyle.IsFieldOverriden(CType(102, DimensionStyle.Field)), dimStyle.DimTextOrientation, CType(Nothing, TextOrientation?)),
        .TextLocation = If(dimStyle.IsFieldOverriden(CType(10, DimensionStyle.Field)), dimStyle.DimTextLocation, CType(Nothing, DimensionStyle.TextLocation?)),
        .RadialTextAngleType = If(dimStyle.IsFieldOverriden(CType(105, DimensionStyle.Field)), dimStyle.DimRadialTextAngleType, CType(Nothing, DimensionStyle.LeaderContentAngleStyle?)),
        .RadialTextOrientation = If(dimStyle.IsFieldOverriden(CType(103, DimensionStyle.Field)), dimStyle.DimRadialTextOrientation, CType(Nothing, TextOrientation?)),
        .RadialTextLocation = If(dimStyle.IsFieldOverriden(CType(84, DimensionStyle.Field)), dimStyle.DimRadialTextLocation, CType(Nothing, DimensionStyle.TextLocation?)),
        .DecimalSeparator = If(dimStyle.IsFieldOverriden(CType(114, DimensionStyle.Field)), dimStyle.DecimalSeparator, CType(Nothing, Char?))
        }
      End Function

#Region "(de)serialization"

      ''' <summary>
      ''' Writes the base attributes first and returns False if that fails, before any of these keys
      ''' are written. Each key string must match the one Read looks up.
      ''' </summary>
      Protected Friend Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
        If Not MyBase.Write(writer) Then Return False
        ModelData.Write(writer, "DimensionLineExtension", DimensionLineExtension)
        ModelData.Write(writer, "ExtensionLineExtension", ExtensionLineExtension)
        ModelData.Write(writer, "ExtensionLineOffset", ExtensionLineOffset)
        ModelData.Write(writer, "BaselineSpacing", BaselineSpacing)
        ModelData.Write(writer, "CentermarkSize", CentermarkSize)
        ModelData.Write(writer, "CentermarkStyle", CentermarkStyle)
        ModelData.Write(writer, "SuppressExtension1", SuppressExtension1)
        ModelData.Write(writer, "SuppressExtension2", SuppressExtension2)
        ModelData.Write(writer, "FixedExtension", FixedExtension)
        ModelData.Write(writer, "FixedExtensionLength", FixedExtensionLength)
        ModelData.Write(writer, "TextAngleType", TextAngleType)
        ModelData.Write(writer, "TextOrientation", TextOrientation)
        ModelData.Write(writer, "TextLocation", TextLocation)
        ModelData.Write(writer, "RadialTextAngleType", RadialTextAngleType)
        ModelData.Write(writer, "RadialTextOrientation", RadialTextOrientation)
        ModelData.Write(writer, "RadialTextLocation", RadialTextLocation)
        ModelData.Write(writer, "DecimalSeparator", DecimalSeparator)
        ' Ignores the results of the individual writes, so only the base write can make this
        ' method return False.
        Return True
      End Function

      ''' <summary>
      ''' Reads the base first and returns False at once if that fails. Each property is then handed
      ''' to ModelData.Read under the key that Write used for it, so the keys here must stay in step
      ''' with Write.
      ''' </summary>
      Protected Friend Overrides Function Read(ByVal reader As GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then Return False
        ModelData.Read(reader, "DimensionLineExtension", DimensionLineExtension)
        ModelData.Read(reader, "ExtensionLineExtension", ExtensionLineExtension)
        ModelData.Read(reader, "ExtensionLineOffset", ExtensionLineOffset)
        ModelData.Read(reader, "BaselineSpacing", BaselineSpacing)
        ModelData.Read(reader, "CentermarkSize", CentermarkSize)
        ModelData.Read(reader, "CentermarkStyle", CentermarkStyle)
        ModelData.Read(reader, "SuppressExtension1", SuppressExtension1)
        ModelData.Read(reader, "SuppressExtension2", SuppressExtension2)
        ModelData.Read(reader, "FixedExtension", FixedExtension)
        ModelData.Read(reader, "FixedExtensionLength", FixedExtensionLength)
        ModelData.Read(reader, "TextAngleType", TextAngleType)
        ModelData.Read(reader, "TextOrientation", TextOrientation)
        ModelData.Read(reader, "TextLocation", TextLocation)
        ModelData.Read(reader, "RadialTextAngleType", RadialTextAngleType)
        ModelData.Read(reader, "RadialTextOrientation", RadialTextOrientation)
        ModelData.Read(reader, "RadialTextLocation", RadialTextLocation)
        ModelData.Read(reader, "DecimalSeparator", DecimalSeparator)
        Return True
      End Function

#End Region

    End Class

#End Region

  End Class
End Namespace
