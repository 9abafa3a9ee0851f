' Holds a set of optional unit settings taken from a Rhino DimensionStyle: linear and angular
' format, scale factor, resolution, round-off, prefix, suffix, zero suppression and stacked
' fractions. The nested Attributes class stores the thirteen values, each left Nothing when unset,
' and the outer class exposes them read-only through the Attribs held by its ModelData base.
' Values come in through From, which takes only the fields a DimensionStyle reports as overridden,
' or through Read. They go out through the narrowing cast and GetDimensionStyle, which apply only
' the fields that have values, and through Write and ToDetails. Equality compares all thirteen
' fields through a comparer that the caller can supply.
Imports Rhino.DocObjects

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Contains settings to support how annotations are colored, styled and presented.
  ''' </summary>
  <TypeName("Units Settings")>
  <TypeDescription("Rhino annotation units settings")>
  Public NotInheritable Class AnnotationUnitsSettings
    Inherits ModelData
    ''' <summary>
    ''' One shared Attributes instance with every property still Nothing. Both the parameterless
    ''' constructor and DefaultAttributes return this same object.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()
#Region "Attributes"
    ''' <summary>
    ''' Hands out the result of Attribs.Clone instead of the stored object. Edits made through the
    ''' returned Attributes therefore go to that returned object.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone, Attributes)
    End Function
    ''' <summary>
    ''' Narrows the base Attribs to this class's Attributes type, so members here can read the typed
    ''' fields without casting each time. The getter's DirectCast throws if the base ever holds a
    ''' different Attributes type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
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
    ''' Carries the thirteen unit fields. A Nothing value means "not set" everywhere in this file:
    ''' From leaves a field Nothing when it is not overridden, and ToDetails, the cast and
    ''' GetDimensionStyle skip such fields.
    ''' </summary>
    Public NotInheritable Class Attributes
      Inherits ModelData.Attributes
      Implements IStructuralEquatable, IEquatable(Of Attributes), IEquivatable(Of Attributes) ' IEquatable is for code, IStructuralEquatable is for user

      ''' <summary>
      ''' Linear unit - Format
      ''' </summary>
      Public Property LengthDisplay As DimensionStyle.LengthDisplay?
      ''' <summary>
      ''' Linear unit - Scale factor
      ''' </summary>
      Public Property LengthFactor As Double?
      ''' <summary>
      ''' Linear unit - Resolution
      ''' </summary>
      Public Property LengthResolution As Integer?
      ''' <summary>
      ''' Linear unit - Round off
      ''' </summary>
      Public Property LengthRoundoff As Double?
      ''' <summary>
      ''' Linear unit - Prefix
      ''' </summary>
      Public Property LengthPrefix As String
      ''' <summary>
      ''' Linear unit - Suffix
      ''' </summary>
      Public Property LengthSuffix As String
      ''' <summary>
      ''' Linear unit - Suppress Zeros
      ''' </summary>
      Public Property LengthZeroSuppression As DimensionStyle.ZeroSuppression?
      ''' <summary>
      ''' Stacked-fraction display format and the height scale of stacked text. They sit between the
      ''' linear and angular groups in every member that walks the fields.
      ''' </summary>
      Public Property StackFractionFormat As DimensionStyle.StackDisplayFormat?
      Public Property StackHeightScale As Double?
      ''' <summary>
      ''' Angular Unit - Format
      ''' </summary>
      Public Property AngleFormat As DimensionStyle.AngleDisplayFormat?
      ''' <summary>
      ''' Angular Unit - Resolution
      ''' </summary>
      Public Property AngleResolution As Integer?
      ''' <summary>
      ''' Angular Unit - Round off
      ''' </summary>
      Public Property AngleRoundoff As Double?
      ''' <summary>
      ''' Angular Unit - Suppress Zeros
      ''' </summary>
      Public Property AngleZeroSuppression As DimensionStyle.ZeroSuppression?

#Region "IEquivalent Interface"

      ''' <summary>
      ''' Object equality goes through DefaultEquality. The typed IEquatable overload below uses
      ''' DefaultEquivalence instead, so the two Equals paths may use different comparers.
      ''' </summary>
      Public Overrides Function Equals(other As Object) As Boolean
        Return Equals(other, EquivalenceComparisons.DefaultEquality)
      End Function
      ''' <summary>
      ''' Uses the same DefaultEquality comparer as Equals(Object), so objects that are equal by
      ''' that path also produce matching hashes.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return GetHashCode(EquivalenceComparisons.DefaultEquality)
      End Function
      ''' <summary>
      ''' Combines each field's hash from the given comparer with Xor. The order of the fields
      ''' therefore does not change the result.
      ''' </summary>
      Protected Overloads Function GetHashCode(comparer As IEqualityComparer) As Integer
        Return comparer.GetHashCode(LengthDisplay) _
             Xor comparer.GetHashCode(LengthFactor) _
             Xor comparer.GetHashCode(LengthResolution) _
             Xor comparer.GetHashCode(LengthRoundoff) _
             Xor comparer.GetHashCode(LengthPrefix) _
             Xor comparer.GetHashCode(LengthSuffix) _
             Xor comparer.GetHashCode(LengthZeroSuppression) _
             Xor comparer.GetHashCode(StackFractionFormat) _
             Xor comparer.GetHashCode(StackHeightScale) _
             Xor comparer.GetHashCode(AngleFormat) _
             Xor comparer.GetHashCode(AngleResolution) _
             Xor comparer.GetHashCode(AngleRoundoff) _
             Xor comparer.GetHashCode(AngleZeroSuppression)
      End Function
      ''' <summary>
      ''' Explicit IStructuralEquatable entry point; it forwards the caller's comparer to the
      ''' protected overload.
      ''' </summary>
      Private Function GetStructuredHashCode(comparer As IEqualityComparer) As Integer Implements IStructuralEquatable.GetHashCode
        Return GetHashCode(comparer)
      End Function
      ''' <summary>
      ''' Equality for code that holds a typed Attributes reference. It compares with the
      ''' equivalence comparer rather than the default equality one.
      ''' </summary>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      ''' <summary>
      ''' TryCast turns any object that is not an Attributes into Nothing, which Equivalents then
      ''' reports as not equal. The plain IEqualityComparer is adapted to an IEquivalenceComparer
      ''' first.
      ''' </summary>
      Protected Overloads Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function
      ''' <summary>
      ''' Explicit IStructuralEquatable entry point; it forwards to the protected Equals(Object,
      ''' IEqualityComparer).
      ''' </summary>
      Private Function StructuredEquals(other As Object, comparer As IEqualityComparer) As Boolean Implements IStructuralEquatable.Equals
        Return Equals(other, comparer)
      End Function
      ''' <summary>
      ''' Field-by-field comparison that every equality path ends in.
      ''' </summary>
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        ' A Nothing argument is never equivalent, even when every field here is also Nothing.
        If other Is Nothing Then Return False
        ' AndAlso stops at the first pair the comparer rejects. Any field added to the class must
        ' be added here, to GetHashCode, ToDetails, From, Write, Read and the cast to stay
        ' consistent.
        Return comparer.Equivalents(LengthDisplay, other.LengthDisplay) AndAlso _
               comparer.Equivalents(LengthFactor, other.LengthFactor) AndAlso _
               comparer.Equivalents(LengthResolution, other.LengthResolution) AndAlso _
               comparer.Equivalents(LengthRoundoff, other.LengthRoundoff) AndAlso _
               comparer.Equivalents(LengthPrefix, other.LengthPrefix) AndAlso _
               comparer.Equivalents(LengthSuffix, other.LengthSuffix) AndAlso _
               comparer.Equivalents(LengthZeroSuppression, other.LengthZeroSuppression) AndAlso _
               comparer.Equivalents(StackFractionFormat, other.StackFractionFormat) AndAlso _
               comparer.Equivalents(StackHeightScale, other.StackHeightScale) AndAlso _
               comparer.Equivalents(AngleFormat, other.AngleFormat) AndAlso _
               comparer.Equivalents(AngleResolution, other.AngleResolution) AndAlso _
               comparer.Equivalents(AngleRoundoff, other.AngleRoundoff) AndAlso _
               comparer.Equivalents(AngleZeroSuppression, other.AngleZeroSuppression)
      End Function

#End Region

#Region "Formatting"

      ''' <summary>
      ''' Builds one labelled row per field that has a value, in declaration order. When nothing is
      ''' set the result is an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        ' Example: with only LengthFactor and AngleResolution set, the list ends up with two
        ' entries, "Length Factor = …" and "Angle Resolution = …". Each entry is later indented by
        ' two spaces.
        Dim strList = New List(Of String)()
        ' Enum-valued fields are printed through interpolation. They appear as the enum's ToString
        ' text rather than through GH_Format.
        If (LengthDisplay.HasValue) Then
          strList.Add($"Length Units Format = {LengthDisplay}")
        End If
        If (LengthFactor.HasValue) Then
          strList.Add($"Length Factor = {GH_Format.FormatDouble(LengthFactor.Value)}")
        End If
        If (LengthResolution.HasValue) Then
          strList.Add($"Linear Resolution = {GH_Format.FormatInteger(LengthResolution.Value)}")
        End If
        If (LengthRoundoff.HasValue) Then
          strList.Add($"Roundoff = {GH_Format.FormatDouble(LengthRoundoff.Value)}")
        End If
        ' Prefix and suffix are hidden here when empty or whitespace. The narrowing cast still
        ' applies an empty string, because it only tests for Nothing.
        If (Not String.IsNullOrWhiteSpace(LengthPrefix)) Then
          strList.Add($"Prefix = {LengthPrefix}")
        End If
        If (Not String.IsNullOrWhiteSpace(LengthSuffix)) Then
          strList.Add($"Suffix = {LengthSuffix}")
        End If
        If (LengthZeroSuppression.HasValue) Then
          strList.Add($"Zero Suppression = {LengthZeroSuppression}")
        End If
        If (StackFractionFormat.HasValue) Then
          strList.Add($"Fraction Format = {StackFractionFormat}")
        End If
        If (StackHeightScale.HasValue) Then
          strList.Add($"Fraction Height Scale = {GH_Format.FormatDouble(StackHeightScale.Value)}")
        End If
        If (AngleFormat.HasValue) Then
          strList.Add($"Angular Units Format = {AngleFormat}")
        End If
        If (AngleResolution.HasValue) Then
          strList.Add($"Angle Resolution = {GH_Format.FormatInteger(AngleResolution.Value)}")
        End If
        If (AngleRoundoff.HasValue) Then
          strList.Add($"Angle Roundoff = {GH_Format.FormatDouble(AngleRoundoff.Value)}")
        End If
        If (AngleZeroSuppression.HasValue) Then
          strList.Add($"Angle Zero Suppression = {AngleZeroSuppression}")
        End If

        ' Indent every row, then convert to string.
        Dim rows = strList.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
                           Select(Function(x) "  " & x)

        ' Rows are joined with the platform newline, so the last row has no trailing line break.
        Return String.Join(Environment.NewLine, rows)
      End Function

      ''' <summary>
      ''' Wraps this Attributes object in a new AnnotationUnitsSettings through the constructor that
      ''' takes attributes.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New AnnotationUnitsSettings(Me)
      End Function

#End Region

#Region "Functions"

      ''' <summary>
      ''' Builds Attributes from a DimensionStyle, keeping only the fields that the style reports as
      ''' overridden. A Nothing style gives Nothing.
      ''' </summary>
      Public Shared Function From(dimStyle As DimensionStyle) As Attributes
        If dimStyle Is Nothing Then Return Nothing
        ' The DirectCast(Nothing, …?) in each If makes the branches share a nullable type, so a
        ' non-overridden field stays Nothing instead of becoming the enum's or number's zero
        ' value.
        Dim attribs As New Attributes() With {.LengthDisplay = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.DimensionLengthDisplay), DirectCast(Nothing, DimensionStyle.LengthDisplay?), dimStyle.DimensionLengthDisplay)}
        attribs.LengthFactor = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.LengthFactor), DirectCast(Nothing, Double?), dimStyle.LengthFactor)
        attribs.LengthResolution = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.LengthResolution), DirectCast(Nothing, Integer?), dimStyle.LengthResolution)
        ' The Field names differ from the property names in some lines. Round maps to Roundoff,
        ' AngularRound maps to AngularRoundoff, and StackTextheightScale maps to StackHeightScale.
        attribs.LengthRoundoff = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.Round), DirectCast(Nothing, Double?), dimStyle.Roundoff)
        ' String fields need no cast, because Nothing already fits String. A non-overridden prefix
        ' or suffix is stored as Nothing.
        attribs.LengthPrefix = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.Prefix), Nothing, dimStyle.Prefix)
        attribs.LengthSuffix = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.Suffix), Nothing, dimStyle.Suffix)
        attribs.LengthZeroSuppression = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.ZeroSuppress), DirectCast(Nothing, DimensionStyle.ZeroSuppression?), dimStyle.ZeroSuppress)
        attribs.StackFractionFormat = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.StackFormat), DirectCast(Nothing, DimensionStyle.StackDisplayFormat?), dimStyle.StackFractionFormat)
        attribs.StackHeightScale = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.StackTextheightScale), DirectCast(Nothing, Double?), dimStyle.StackHeightScale)
        attribs.AngleFormat = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.AngleFormat), DirectCast(Nothing, DimensionStyle.AngleDisplayFormat?), dimStyle.AngleFormat)
        attribs.AngleResolution = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.AngleResolution), DirectCast(Nothing, Integer?), dimStyle.AngleResolution)
        attribs.AngleRoundoff = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.AngularRound), DirectCast(Nothing, Double?), dimStyle.AngularRoundoff)
        attribs.AngleZeroSuppression = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.AngleZeroSuppress), DirectCast(Nothing, DimensionStyle.ZeroSuppression?), dimStyle.AngleZeroSuppress)
        Return attribs
      End Function

      ' Serialization
      Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' The base data is written first, and a failure there stops the method before any field is
        ' written.
        If Not (MyBase.Write(writer)) Then Return False

        ' Each value is stored under its property name via NameOf. Renaming a property therefore
        ' changes its key, and Read must use the same names to find the value again.
        ModelData.Write(writer, NameOf(LengthDisplay), LengthDisplay)
        ModelData.Write(writer, NameOf(LengthFactor), LengthFactor)
        ModelData.Write(writer, NameOf(LengthResolution), LengthResolution)
        ModelData.Write(writer, NameOf(LengthRoundoff), LengthRoundoff)
        ModelData.Write(writer, NameOf(LengthPrefix), LengthPrefix)
        ModelData.Write(writer, NameOf(LengthSuffix), LengthSuffix)
        ModelData.Write(writer, NameOf(LengthZeroSuppression), LengthZeroSuppression)
        ModelData.Write(writer, NameOf(StackFractionFormat), StackFractionFormat)
        ModelData.Write(writer, NameOf(StackHeightScale), StackHeightScale)
        ModelData.Write(writer, NameOf(AngleFormat), AngleFormat)
        ModelData.Write(writer, NameOf(AngleResolution), AngleResolution)
        ModelData.Write(writer, NameOf(AngleRoundoff), AngleRoundoff)
        ModelData.Write(writer, NameOf(AngleZeroSuppression), AngleZeroSuppression)

        Return True
      End Function
      ''' <summary>
      ''' Mirrors Write: base data first, then the same thirteen keys in the same order. Once the
      ''' base read succeeds, this always returns True.
      ''' </summary>
      Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not (MyBase.Read(reader)) Then Return False

        ModelData.Read(reader, NameOf(LengthDisplay), LengthDisplay)
        ModelData.Read(reader, NameOf(LengthFactor), LengthFactor)
        ModelData.Read(reader, NameOf(LengthResolution), LengthResolution)
        ModelData.Read(reader, NameOf(LengthRoundoff), LengthRoundoff)
        ModelData.Read(reader, NameOf(LengthPrefix), LengthPrefix)
        ModelData.Read(reader, NameOf(LengthSuffix), LengthSuffix)
        ModelData.Read(reader, NameOf(LengthZeroSuppression), LengthZeroSuppression)
        ModelData.Read(reader, NameOf(StackFractionFormat), StackFractionFormat)
        ModelData.Read(reader, NameOf(StackHeightScale), StackHeightScale)
        ModelData.Read(reader, NameOf(AngleFormat), AngleFormat)
        ModelData.Read(reader, NameOf(AngleResolution), AngleResolution)
        ModelData.Read(reader, NameOf(AngleRoundoff), AngleRoundoff)
        ModelData.Read(reader, NameOf(AngleZeroSuppression), AngleZeroSuppression)

        Return True
      End Function

#End Region

    End Class

#End Region

    ''' <summary>
    ''' Read-only views of the wrapped Attributes. Each one returns the stored value as is,
    ''' including Nothing for an unset field.
    ''' </summary>
    Public ReadOnly Property LengthDisplay As DimensionStyle.LengthDisplay?
      Get
        Return Attribs.LengthDisplay
      End Get
    End Property
    Public ReadOnly Property LengthFactor As Double?
      Get
        Return Attribs.LengthFactor
      End Get
    End Property
    Public ReadOnly Property LengthResolution As Integer?
      Get
        Return Attribs.LengthResolution
      End Get
    End Property
    Public ReadOnly Property LengthRoundoff As Double?
      Get
        Return Attribs.LengthRoundoff
      End Get
    End Property
    Public ReadOnly Property LengthPrefix As String
      Get
        Return Attribs.LengthPrefix
      End Get
    End Property
    Public ReadOnly Property LengthSuffix As String
      Get
        Return Attribs.LengthSuffix
      End Get
    End Property
    Public ReadOnly Property LengthZeroSuppression As DimensionStyle.ZeroSuppression?
      Get
        Return Attribs.LengthZeroSuppression
      End Get
    End Property
    Public ReadOnly Property StackFractionFormat As DimensionStyle.StackDisplayFormat?
      Get
        Return Attribs.StackFractionFormat
      End Get
    End Property
    Public ReadOnly Property StackHeightScale As Double?
      Get
        Return Attribs.StackHeightScale
      End Get
    End Property
    Public ReadOnly Property AngleFormat As DimensionStyle.AngleDisplayFormat?
      Get
        Return Attribs.AngleFormat
      End Get
    End Property
    Public ReadOnly Property AngleResolution As Integer?
      Get
        Return Attribs.AngleResolution
      End Get
    End Property
    Public ReadOnly Property AngleRoundoff As Double?
      Get
        Return Attribs.AngleRoundoff
      End Get
    End Property
    Public ReadOnly Property AngleZeroSuppression As DimensionStyle.ZeroSuppression?
      Get
        Return Attribs.AngleZeroSuppression
      End Get
    End Property

#Region "Settings Constructions"

    ''' <summary>
    ''' Creates a new instance of Annotation Units Settings with the default values.
    ''' </summary>
    Public Sub New()
      ' Passes the shared all-Nothing attributes to the base.
      MyBase.New(_DefaultAttribs)
    End Sub
    ''' <summary>
    ''' Creates a new instance of Annotation Units Settings with the values specified by the attributes.
    ''' </summary>
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    Public Sub New(dimStyle As DimensionStyle)
      ' Converts the style through Attributes.From first, so only overridden fields of dimStyle
      ' end up set.
      MyBase.New(Attributes.From(dimStyle))
    End Sub

#End Region

#Region "Conversions"

    ''' <summary>
    ''' Implements the implicit cast from Attributes to AnnotationUnitsSettings
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As AnnotationUnitsSettings
      ' Nothing maps to Nothing. Any other Attributes is wrapped through the constructor, so the
      ' cast can be used on possibly-empty inputs.
      Return If(attributes Is Nothing, Nothing, New AnnotationUnitsSettings(attributes))
    End Operator

    ''' <summary>
    ''' Implements the explicit cast from AnnotationUnitsSettings to DimensionStyle
    ''' </summary>
    Public Shared Narrowing Operator CType(settings As AnnotationUnitsSettings) As DimensionStyle
      ' Nothing maps to Nothing rather than to a default style.
      If settings Is Nothing Then Return Nothing

      ' Starts from a fresh DimensionStyle. Every field this settings object leaves unset keeps
      ' whatever value that new style has.
      Dim dstyle = New DimensionStyle()

      ' Each field is assigned only when it has a value. Example: settings with only
      ' AngleResolution set produce a new style where only AngleResolution has been assigned.
      If (settings.LengthDisplay.HasValue) Then
        dstyle.DimensionLengthDisplay = settings.LengthDisplay.Value
      End If
      If (settings.LengthFactor.HasValue) Then
        dstyle.LengthFactor = settings.LengthFactor.Value
      End If
      If (settings.LengthResolution.HasValue) Then
        dstyle.LengthResolution = settings.LengthResolution.Value
      End If
      If (settings.LengthRoundoff.HasValue) Then
        dstyle.Roundoff = settings.LengthRoundoff.Value
      End If
      ' Strings are tested only for Nothing, so an empty prefix or suffix is still written into
      ' the style.
      If (settings.LengthPrefix IsNot Nothing) Then
        dstyle.Prefix = settings.LengthPrefix
      End If
      If (settings.LengthSuffix IsNot Nothing) Then
        dstyle.Suffix = settings.LengthSuffix
      End If
      If (settings.LengthZeroSuppression.HasValue) Then
        dstyle.ZeroSuppress = settings.LengthZeroSuppression.Value
      End If
      If (settings.StackFractionFormat.HasValue) Then
        dstyle.StackFractionFormat = settings.StackFractionFormat.Value
      End If
      If (settings.StackHeightScale.HasValue) Then
        dstyle.StackHeightScale = settings.StackHeightScale.Value
      End If
      If (settings.AngleFormat.HasValue) Then
        dstyle.AngleFormat = settings.AngleFormat.Value
      End If
      If (settings.AngleResolution.HasValue) Then
        dstyle.AngleResolution = settings.AngleResolution.Value
      End If
      If (settings.AngleRoundoff.HasValue) Then
        dstyle.AngularRoundoff = settings.AngleRoundoff.Value
      End If
      If (settings.AngleZeroSuppression.HasValue) Then
        dstyle.AngleZeroSuppress = settings.AngleZeroSuppression.Value
      End If
      Return dstyle
    End Operator

#End Region

#Region "Functions"

    ''' <summary>
    ''' Applies these settings onto a caller's style. A Nothing argument is replaced by a new
    ''' DimensionStyle, and because the parameter is ByRef, the caller's variable receives the style
    ''' that FieldsCopy returns.
    ''' </summary>
    Public Sub GetDimensionStyle(Optional ByRef baseDimensionStyle As DimensionStyle = Nothing)
      If baseDimensionStyle Is Nothing Then baseDimensionStyle = New DimensionStyle()
      ' Goes through the narrowing cast, so the temporary style has been assigned only the fields
      ' that are set here.
      Dim dstyle = CType(Me, DimensionStyle)
      ' FieldsCopy is given a predicate that accepts a field only when the temporary style reports
      ' it as overridden. The returned style replaces the caller's reference.
      baseDimensionStyle = ModelAnnotationStyle.FieldsCopy(dstyle, baseDimensionStyle, Function(field As DimensionStyle.Field) dstyle.IsFieldOverriden(field))
    End Sub

#End Region

  End Class
End Namespace
