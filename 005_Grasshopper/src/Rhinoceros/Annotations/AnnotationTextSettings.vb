' Wraps the text part of a Rhino dimension style (font, height, gap, mask, alignment, orientation,
' fit, kerning and line spacing) as model data in which every setting is optional. The nested
' Attributes class holds the values as nullable fields, where Nothing means "not set". From fills
' them only from the fields a DimensionStyle marks as overridden. The narrowing conversion writes
' only the set values onto a new DimensionStyle, and GetDimensionStyle merges that result into a
' base style through ModelAnnotationStyle.FieldsCopy. The outer class is a read-only view over the
' Attributes stored by ModelData; Attributes also supplies equality, hashing, a text summary and
' GH_IO persistence under fixed keys.
#Region "References"
Imports Grasshopper.GUI.Canvas

Imports RhinoMath = Rhino.RhinoMath
Imports Font = Rhino.DocObjects.Font
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Equivalence
#End Region

Namespace Grasshopper.Rhinoceros.Annotations

  ''' <summary>
  ''' Represents the text settings part of an annotation style.
  ''' </summary>
  <TypeName("Text Settings")>
  <TypeDescription("Rhino annotation text settings")>
  Public NotInheritable Class AnnotationTextSettings
    Inherits ModelData

    ''' <summary>
    ''' One shared instance with every field Nothing; it is returned by DefaultAttributes and handed
    ''' to the base by the parameterless constructor, so every default-constructed settings object
    ''' starts from this same object.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()
    ''' <summary>
    ''' Returns the result of Clone rather than the stored Attribs object, so callers work on a
    ''' separate Attributes value instead of the one this instance reads from.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function
    ''' <summary>
    ''' Narrows the base property to the nested Attributes type; DirectCast throws
    ''' InvalidCastException if the base ever holds a different Attributes subtype, which the
    ''' constructors here never pass.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set
        MyBase.Attribs = Value
      End Set
    End Property

    ''' <summary>
    ''' Tells ModelData which attribute set counts as the default for this type: the shared
    ''' all-Nothing instance.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property


#Region "Properties"
    ''' <summary>
    ''' Each property below is a pass-through to Attribs and returns Nothing when that setting was
    ''' not specified, for example when From found the field not overridden on the source style.
    ''' </summary>
    Public ReadOnly Property Font As Font
      Get
        Return Attribs.Font
      End Get
    End Property

    Public ReadOnly Property TextHeight As Double?
      Get
        Return Attribs.TextHeight
      End Get
    End Property

    Public ReadOnly Property TextGap As Double?
      Get
        Return Attribs.TextGap
      End Get
    End Property

    Public ReadOnly Property DrawTextMask As Boolean?
      Get
        Return Attribs.DrawTextMask
      End Get
    End Property

    Public ReadOnly Property MaskColor As Color?
      Get
        Return Attribs.MaskColor
      End Get
    End Property

    Public ReadOnly Property MaskColorSource As Rhino.DocObjects.DimensionStyle.MaskType?
      Get
        Return Attribs.MaskColorSource
      End Get
    End Property

    Public ReadOnly Property MaskOffset As Double?
      Get
        Return Attribs.MaskOffset
      End Get
    End Property

    Public ReadOnly Property MaskFrame As Rhino.DocObjects.DimensionStyle.MaskFrame?
      Get
        Return Attribs.MaskFrame
      End Get
    End Property

    Public ReadOnly Property TextOrientation As Rhino.DocObjects.TextOrientation?
      Get
        Return Attribs.TextOrientation
      End Get
    End Property

    Public ReadOnly Property TextHorizontalAlignment As Rhino.DocObjects.TextHorizontalAlignment?
      Get
        Return Attribs.TextHorizontalAlignment
      End Get
    End Property

    Public ReadOnly Property TextVerticalAlignment As Rhino.DocObjects.TextVerticalAlignment?
      Get
        Return Attribs.TextVerticalAlignment
      End Get
    End Property

    Public ReadOnly Property FitText As Rhino.DocObjects.DimensionStyle.TextFit?
      Get
        Return Attribs.FitText
      End Get
    End Property

    Public ReadOnly Property DrawForward As Boolean?
      Get
        Return Attribs.DrawForward
      End Get
    End Property

    Public ReadOnly Property UseKerning As Boolean?
      Get
        Return Attribs.UseKerning
      End Get
    End Property

    Public ReadOnly Property LineSpaceScale As Double?
      Get
        Return Attribs.LineSpaceScale
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Uses the shared default attributes, so every setting reads as Nothing until other attributes
    ''' are supplied.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    ''' <summary>
    ''' Keeps only the fields the style marks as overridden; a Nothing style gives Nothing
    ''' attributes from From, which is then passed to the base.
    ''' </summary>
    Public Sub New(ByVal dimStyle As Rhino.DocObjects.DimensionStyle)
      MyBase.New(Attributes.From(dimStyle))
    End Sub

    ''' <summary>
    ''' A Nothing input maps to a Nothing result instead of a settings object wrapping null
    ''' attributes.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal attributes As Attributes) As AnnotationTextSettings
      If attributes Is Nothing Then Return Nothing
      Return New AnnotationTextSettings(attributes)
    End Operator

    ''' <summary>
    ''' Builds a fresh DimensionStyle and copies across only the settings that have a value; unset
    ''' settings keep whatever a new DimensionStyle holds. For example, settings with only
    ''' TextHeight = 2.5 yield a style whose TextHeight is 2.5 and whose other fields are the
    ''' constructor values.
    ''' </summary>
    Public Shared Narrowing Operator CType(ByVal settings As AnnotationTextSettings) As Rhino.DocObjects.DimensionStyle
      If settings Is Nothing Then Return Nothing
      Dim ds = New Rhino.DocObjects.DimensionStyle()

      If settings.Font IsNot Nothing Then
        ds.Font = settings.Font
      End If
      If settings.TextGap.HasValue Then
        ds.TextGap = settings.TextGap.Value
      End If
      If settings.TextHeight.HasValue Then
        ds.TextHeight = settings.TextHeight.Value
      End If
      If settings.DrawTextMask.HasValue Then
        ds.DrawTextMask = settings.DrawTextMask.Value
      End If
      If settings.MaskColorSource.HasValue Then
        ds.MaskColorSource = settings.MaskColorSource.Value
      End If
      If settings.MaskColor.HasValue Then
        ds.MaskColor = settings.MaskColor.Value
      End If
      If settings.MaskOffset.HasValue Then
        ds.MaskOffset = settings.MaskOffset.Value
      End If
      ' The Attributes property is MaskFrame, but on DimensionStyle the matching member is
      ' MaskFrameType.
      If settings.MaskFrame.HasValue Then
        ds.MaskFrameType = settings.MaskFrame.Value
      End If
      If settings.TextVerticalAlignment.HasValue Then
        ds.TextVerticalAlignment = settings.TextVerticalAlignment.Value
      End If
      If settings.TextHorizontalAlignment.HasValue Then
        ds.TextHorizontalAlignment = settings.TextHorizontalAlignment.Value
      End If
      If settings.TextOrientation.HasValue Then
        ds.TextOrientation = settings.TextOrientation.Value
      End If
      If settings.FitText.HasValue Then
        ds.FitText = settings.FitText.Value
      End If
      If settings.DrawForward.HasValue Then
        ds.DrawForward = settings.DrawForward.Value
      End If
      If settings.UseKerning.HasValue Then
        ds.UseKerning = settings.UseKerning.Value
      End If
      If settings.LineSpaceScale.HasValue Then
        ds.LineSpaceScale = settings.LineSpaceScale.Value
      End If
      Return ds
    End Operator

    ''' <summary>
    ''' The merged style is written back through the ByRef argument; when the caller passes Nothing,
    ''' a new empty DimensionStyle serves as the base.
    ''' </summary>
    Public Sub GetDimensionStyle(Optional ByRef baseDimensionStyle As Rhino.DocObjects.DimensionStyle = Nothing)
      If baseDimensionStyle Is Nothing Then
        baseDimensionStyle = New Rhino.DocObjects.DimensionStyle()
      End If
      ' FieldsCopy receives the converted settings as the source and a predicate that, for each
      ' field, converts Me again and asks that style whether the field is overridden; that answer
      ' decides whether the field comes from these settings or stays as in the base.
      baseDimensionStyle = ModelAnnotationStyle.FieldsCopy(CType(Me, Rhino.DocObjects.DimensionStyle), baseDimensionStyle, Function(ByVal field As Rhino.DocObjects.DimensionStyle.Field) CType(Me, Rhino.DocObjects.DimensionStyle).IsFieldOverriden(field))
    End Sub

    ''' <summary>
    ''' Mutable bag of optional text settings; every property is nullable, or a reference in the
    ''' case of Font, and Nothing means the setting is left unspecified.
    ''' </summary>
    Public NotInheritable Class Attributes
      Inherits ModelData.Attributes
      Implements IStructuralEquatable, IEquatable(Of Attributes), IEquivatable(Of Attributes)

#Region "Properties"
      Public Property Font As Font
      Public Property TextHeight As Double?
      Public Property TextGap As Double?
      Public Property TextOrientation As Rhino.DocObjects.TextOrientation?
      Public Property TextHorizontalAlignment As Rhino.DocObjects.TextHorizontalAlignment?
      Public Property TextVerticalAlignment As Rhino.DocObjects.TextVerticalAlignment?
      Public Property FitText As Rhino.DocObjects.DimensionStyle.TextFit?
      Public Property DrawTextMask As Boolean?
      Public Property MaskColor As Color?
      Public Property MaskColorSource As Rhino.DocObjects.DimensionStyle.MaskType?
      Public Property MaskOffset As Double?
      Public Property MaskFrame As Rhino.DocObjects.DimensionStyle.MaskFrame?
      Public Property DrawForward As Boolean?
      Public Property UseKerning As Boolean?
      Public Property LineSpaceScale As Double?
#End Region

#Region "Comparison"
      ''' <summary>
      ''' Object equality goes through the IStructuralEquatable overload with the default equality
      ''' comparer, so objects that are not Attributes compare unequal via TryCast returning
      ''' Nothing.
      ''' </summary>
      Public Overrides Function Equals(ByVal other As Object) As Boolean
        Return Equals(other, EquivalenceComparisons.DefaultEquality)
      End Function
      Public Overrides Function GetHashCode() As Integer
        Return GetHashCode(EquivalenceComparisons.DefaultEquality)
      End Function
      ''' <summary>
      ''' Combines the per-field hashes with XOR using the same comparer as equality; Font is
      ''' wrapped in a ModelFont so it is hashed as the same type that Equivalents compares.
      ''' </summary>
      Protected Overloads Function GetHashCode(ByVal comparer As IEqualityComparer) As Integer Implements IStructuralEquatable.GetHashCode
        Dim f = New ModelFont(Font)
        Return comparer.GetHashCode(f) Xor comparer.GetHashCode(TextHeight) _
         Xor comparer.GetHashCode(TextGap) Xor comparer.GetHashCode(TextOrientation) _
         Xor comparer.GetHashCode(TextHorizontalAlignment) Xor comparer.GetHashCode(TextVerticalAlignment) _
         Xor comparer.GetHashCode(FitText) Xor comparer.GetHashCode(DrawTextMask) _
         Xor comparer.GetHashCode(MaskColor) Xor comparer.GetHashCode(MaskColorSource) _
         Xor comparer.GetHashCode(MaskOffset) Xor comparer.GetHashCode(DrawForward) _
         Xor comparer.GetHashCode(MaskFrame) Xor comparer.GetHashCode(UseKerning) _
         Xor comparer.GetHashCode(LineSpaceScale)
      End Function

      ''' <summary>
      ''' Typed equality uses DefaultEquivalence, whereas Equals(Object) uses DefaultEquality, so
      ''' the two overloads can disagree on close values.
      ''' </summary>
      Private Overloads Function Equals(ByVal other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      ''' <summary>
      ''' Adapts a plain IEqualityComparer to an equivalence comparer so that all comparison paths
      ''' end in Equivalents.
      ''' </summary>
      Protected Overloads Function Equals(ByVal other As Object, ByVal comparer As IEqualityComparer) As Boolean Implements IStructuralEquatable.Equals
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function
      ''' <summary>
      ''' All fields must match in turn, and AndAlso stops at the first mismatch; a Nothing other is
      ''' never equivalent.
      ''' </summary>
      Friend Overloads Function Equivalents(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        If other Is Nothing Then Return False
        ' Declaring the locals as ModelFont converts both Rhino fonts, so fonts are compared
        ' through ModelFont rather than by Font reference.
        Dim f1 As ModelFont = Font, f2 As ModelFont = other.Font
        ' LineSpaceScale is narrowed to Single? before comparing, so two scales that differ only
        ' beyond single precision count as equal, for example 1.0 and 1.0 + 1e-12.
        If comparer.Equivalents(f1, f2) AndAlso comparer.Equivalents(TextHeight, other.TextHeight) _
         AndAlso comparer.Equivalents(TextGap, other.TextGap) _
         AndAlso comparer.Equivalents(TextOrientation, other.TextOrientation) _
         AndAlso comparer.Equivalents(TextHorizontalAlignment, other.TextHorizontalAlignment) _
         AndAlso comparer.Equivalents(TextVerticalAlignment, other.TextVerticalAlignment) _
         AndAlso comparer.Equivalents(FitText, other.FitText) _
         AndAlso comparer.Equivalents(DrawTextMask, other.DrawTextMask) _
         AndAlso comparer.Equivalents(MaskColor, other.MaskColor) _
         AndAlso comparer.Equivalents(MaskColorSource, other.MaskColorSource) _
         AndAlso comparer.Equivalents(MaskOffset, other.MaskOffset) _
         AndAlso comparer.Equivalents(DrawForward, other.DrawForward) _
         AndAlso comparer.Equivalents(MaskFrame, other.MaskFrame) _
         AndAlso comparer.Equivalents(UseKerning, other.UseKerning) _
         AndAlso comparer.Equivalents(CType(LineSpaceScale, Single?), CType(other.LineSpaceScale, Single?)) Then
          Return True
        End If
        Return False
      End Function
#End Region

#Region "Member Methods"
      ''' <summary>
      ''' Emits one "Name = value" line per setting that has a value, each indented by two spaces
      ''' and joined with Environment.NewLine; when nothing is set the result is an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim lines As New List(Of String)()
        If Font IsNot Nothing Then lines.Add(String.Format("Font = {0}", Font.Description))
        If TextHeight.HasValue Then lines.Add(String.Format("Height = {0}", GH_Format.FormatDouble(TextHeight.Value)))
        If TextGap.HasValue Then lines.Add(String.Format("Text Gap = {0}", GH_Format.FormatDouble(TextGap.Value)))
        If DrawForward.HasValue Then lines.Add(String.Format("Draw Forward = {0}", GH_Format.FormatBoolean(DrawForward.Value)))
        If DrawTextMask.HasValue Then lines.Add(String.Format("Use Mask = {0}", GH_Format.FormatBoolean(DrawTextMask.Value)))
        If MaskColor.HasValue Then lines.Add(String.Format("Mask Colour = {0}", GH_Format.FormatColour(MaskColor.Value)))
        ' Enum-valued settings are formatted by String.Format with the nullable value, giving the
        ' enum member name rather than going through GH_Format.
        If MaskColorSource.HasValue Then lines.Add(String.Format("Mask Colour Source = {0}", MaskColorSource))
        If MaskOffset.HasValue Then lines.Add(String.Format("Mask Margin = {0}", GH_Format.FormatDouble(MaskOffset.Value)))
        If MaskFrame.HasValue Then lines.Add(String.Format("Mask Frame = {0}", MaskFrame))
        If TextOrientation.HasValue Then lines.Add(String.Format("Text Orientation = {0}", TextOrientation))
        If TextHorizontalAlignment.HasValue Then lines.Add(String.Format("Horiztonal Alignment = {0}", TextHorizontalAlignment))
        If TextVerticalAlignment.HasValue Then lines.Add(String.Format("Vertical Alignment = {0}", TextVerticalAlignment))
        If FitText.HasValue Then lines.Add(String.Format("Fit Text = {0}", FitText))
        If UseKerning.HasValue Then lines.Add(String.Format("Use Kerning = {0}", GH_Format.FormatBoolean(UseKerning.Value)))
        If LineSpaceScale.HasValue Then lines.Add(String.Format("Line Space Scale = {0}", GH_Format.FormatDouble(LineSpaceScale.Value)))
        ' The whitespace filter drops blank entries before the two-space indent is added, so no
        ' indented empty lines appear.
        Return String.Join(Environment.NewLine, lines.Where(Function(ByVal x) Not String.IsNullOrWhiteSpace(x)).Select(Function(ByVal x) "  " & x))
      End Function
      ''' <summary>
      ''' Wraps these attributes directly in a new AnnotationTextSettings.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New AnnotationTextSettings(Me)
      End Function

      ''' <summary>
      ''' Copies a field only when the style reports it as overridden, otherwise leaves it Nothing.
      ''' A style with only TextHeight overridden at 2.5 yields TextHeight = 2.5 and every other
      ''' field Nothing.
      ''' </summary>
      Public Shared Function [From](ByVal dimStyle As Rhino.DocObjects.DimensionStyle) As Attributes
        If dimStyle Is Nothing Then Return Nothing
        ' The CType(Nothing, T?) casts are needed because VB's If operator with a value type and a
        ' bare Nothing would infer the non-nullable type and turn Nothing into zero or False; Font
        ' is a reference type, so a bare Nothing already means unset there.
        Return New Attributes With _
          {
          .Font = If(dimStyle.IsFieldOverriden(Rhino.DocObjects.DimensionStyle.Field.Font), dimStyle.Font, Nothing),
          .TextHeight = If(dimStyle.IsFieldOverriden(Rhino.DocObjects.DimensionStyle.Field.TextHeight), dimStyle.TextHeight, CType(Nothing, Double?)),
          .TextGap = If(dimStyle.IsFieldOverriden(Rhino.DocObjects.DimensionStyle.Field.TextGap), dimStyle.TextGap, CType(Nothing, Double?)),
          .DrawTextMask = If(dimStyle.IsFieldOverriden(Rhino.DocObjects.DimensionStyle.Field.DrawTextMask), dimStyle.DrawTextMask, CType(Nothing, Boolean?)),
          .MaskColor = If(dimStyle.IsFieldOverriden(Rhino.DocObjects.DimensionStyle.Field.MaskColor), dimStyle.MaskColor, CType(Nothing, Color?)),
          .MaskColorSource = If(dimStyle.IsFieldOverriden(Rhino.DocObjects.DimensionStyle.Field.MaskColorSource), dimStyle.MaskColorSource, CType(Nothing, Rhino.DocObjects.DimensionStyle.MaskType?)),
          .MaskOffset = If(dimStyle.IsFieldOverriden(Rhino.DocObjects.DimensionStyle.Field.MaskOffset), dimStyle.MaskOffset, CType(Nothing, Double?)),
          .TextOrientation = If(dimStyle.IsFieldOverriden(Rhino.DocObjects.DimensionStyle.Field.TextOrientation), dimStyle.TextOrientation, CType(Nothing, Rhino.DocObjects.TextOrientation?)),
          .TextHorizontalAlignment = If(dimStyle.IsFieldOverriden(Rhino.DocObjects.DimensionStyle.Field.TextHorizontalAlignment), dimStyle.TextHorizontalAlignment, CType(Nothing, Rhino.DocObjects.TextHorizontalAlignment?)),
          .TextVerticalAlignment = If(dimStyle.IsFieldOverriden(Rhino.DocObjects.DimensionStyle.Field.TextVerticalAlignment), dimStyle.TextVerticalAlignment, CType(Nothing, Rhino.DocObjects.TextVerticalAlignment?)),
          .FitText = If(dimStyle.IsFieldOverriden(Rhino.DocObjects.DimensionStyle.Field.FitText), dimStyle.FitText, CType(Nothing, Rhino.DocObjects.DimensionStyle.TextFit?)),
          .MaskFrame = If(dimStyle.IsFieldOverriden(Rhino.DocObjects.DimensionStyle.Field.MaskFrameType), dimStyle.MaskFrameType, CType(Nothing, Rhino.DocObjects.DimensionStyle.MaskFrame?)),
          .DrawForward = If(dimStyle.IsFieldOverriden(Rhino.DocObjects.DimensionStyle.Field.DrawForward), dimStyle.DrawForward, CType(Nothing, Boolean?)),
          .UseKerning = If(dimStyle.IsFieldOverriden(Rhino.DocObjects.DimensionStyle.Field.UseKerning), dimStyle.UseKerning, CType(Nothing, Boolean?)),
          .LineSpaceScale = If(dimStyle.IsFieldOverriden(Rhino.DocObjects.DimensionStyle.Field.LineSpaceScale), dimStyle.LineSpaceScale, CType(Nothing, Double?))
          }
      End Function

      ''' <summary>
      ''' Writes the base data first and stops with False if that fails; each setting is then stored
      ''' under a fixed key that Read looks up by the same name, so renaming a key here without
      ''' changing Read breaks loading.
      ''' </summary>
      Protected Friend Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.Write(writer) Then Return False
        ModelData.WriteFont(writer, "Font", Font)

        ModelData.Write(writer, "TextHeight", TextHeight)
        ModelData.Write(writer, "TextGap", TextGap)

        ModelData.Write(writer, "DrawTextMask", DrawTextMask)
        ModelData.Write(writer, "MaskColor", MaskColor)
        ' The explicit type argument fixes the enum type used to write the nullable value.
        ModelData.Write(Of Rhino.DocObjects.DimensionStyle.MaskType)(writer, "MaskColorSource", MaskColorSource)
        ModelData.Write(writer, "MaskOffset", MaskOffset)
        ModelData.Write(Of Rhino.DocObjects.DimensionStyle.MaskFrame)(writer, "MaskFrame", MaskFrame)

        ModelData.Write(Of Rhino.DocObjects.TextOrientation)(writer, "TextOrientation", TextOrientation)
        ModelData.Write(Of Rhino.DocObjects.TextHorizontalAlignment)(writer, "TextHorizontalAlignment", TextHorizontalAlignment)
        ModelData.Write(Of Rhino.DocObjects.TextVerticalAlignment)(writer, "TextVerticalAlignment", TextVerticalAlignment)

        ModelData.Write(Of Rhino.DocObjects.DimensionStyle.TextFit)(writer, "FitText", FitText)
        ModelData.Write(writer, "DrawForward", DrawForward)
        ModelData.Write(writer, "UseKerning", UseKerning)
        ModelData.Write(writer, "LineSpaceScale", LineSpaceScale)
        Return True
      End Function
      ''' <summary>
      ''' Reads the base data first and returns False if that fails, then loads each setting from
      ''' the same key names that Write uses.
      ''' </summary>
      Protected Friend Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then Return False
        ModelData.ReadFont(reader, "Font", Font)

        ModelData.Read(reader, "TextHeight", TextHeight)
        ModelData.Read(reader, "TextGap", TextGap)

        ModelData.Read(reader, "DrawTextMask", DrawTextMask)
        ModelData.Read(reader, "MaskColor", MaskColor)
        ModelData.Read(reader, "MaskOffset", MaskOffset)
        ' Uses the same explicit enum type argument as the matching Write call, so the stored
        ' value is read back as that enum type.
        ModelData.Read(Of Rhino.DocObjects.TextOrientation)(reader, "TextOrientation", TextOrientation)
        ModelData.Read(Of Rhino.DocObjects.TextHorizontalAlignment)(reader, "TextHorizontalAlignment", TextHorizontalAlignment)
        ModelData.Read(Of Rhino.DocObjects.TextVerticalAlignment)(reader, "TextVerticalAlignment", TextVerticalAlignment)
        ModelData.Read(Of Rhino.DocObjects.DimensionStyle.MaskFrame)(reader, "MaskFrame", MaskFrame)
        ModelData.Read(Of Rhino.DocObjects.DimensionStyle.MaskType)(reader, "MaskColorSource", MaskColorSource)
        ModelData.Read(Of Rhino.DocObjects.DimensionStyle.TextFit)(reader, "FitText", FitText)
        ModelData.Read(reader, "DrawForward", DrawForward)
        ModelData.Read(reader, "UseKerning", UseKerning)
        ModelData.Read(reader, "LineSpaceScale", LineSpaceScale)

        Return True
      End Function
#End Region

    End Class

  End Class

End Namespace
