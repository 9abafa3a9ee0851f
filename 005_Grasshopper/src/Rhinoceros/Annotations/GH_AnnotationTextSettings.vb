' Wraps a set of optional annotation-text settings (font, height, gap, alignment, fit, mask
' options and wrapping) as Grasshopper model data. Each setting is a nullable property on the
' nested Attributes class, where null means "not specified", and the outer class exposes those
' values read-only. Attributes.From pulls from a Rhino DimensionStyle only the fields that style
' reports as overridden. The narrowing conversion pushes the non-null values back into a new
' DimensionStyle, and GetDimensionStyle layers that result over a base style. Write and Read
' persist every attribute under a string key, after the base class data.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino.DocObjects
Imports Rhino.DocObjects.DimensionStyle
Imports Font = Rhino.DocObjects.Font

Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Represents a collection of Rhino dimension style settings that apply to annotation text.
  ''' </summary>
  <TypeName("Annotation Text Settings")>
  <TypeDescription("Rhino model annotation text settings")>
  Public NotInheritable Class GH_AnnotationTextSettings
    Inherits GH_ModelData

#Region "constructors and assignment"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_AnnotationTextSettings"/> class.
    ''' </summary>
    Public Sub New()
      ' Uses the shared empty attribute set, so every setting of a default-constructed instance is
      ' null.
      MyBase.New(_DefaultAttribs)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_AnnotationTextSettings"/> class.
    ''' </summary>
    Public Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_AnnotationTextSettings"/> class.
    ''' </summary>
    Public Sub New(ByVal dimStyle As DimensionStyle)
      ' Only the fields the style marks as overridden are carried over. For a null style,
      ' Attributes.From returns Nothing, and that is what reaches the base constructor.
      MyBase.New(Attributes.From(dimStyle))
    End Sub

    ''' <summary>
    ''' A null attribute set converts to Nothing rather than to an instance wrapping nothing.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal attributes As Attributes) As GH_AnnotationTextSettings
      If attributes Is Nothing Then Return Nothing
      Return New GH_AnnotationTextSettings(attributes)
    End Operator

    ''' <summary>
    ''' Builds a fresh DimensionStyle and assigns only the settings that have a value, so unset ones
    ''' keep DimensionStyle's own defaults. TextIsWrapped and WrappingWidth have no assignment here.
    ''' For example, a value with only TextHeight = 2.0 gives a default style whose TextHeight is
    ''' 2.0.
    ''' </summary>
    Public Shared Narrowing Operator CType(ByVal settings As GH_AnnotationTextSettings) As DimensionStyle
      If settings Is Nothing Then Return Nothing

      Dim text As New DimensionStyle()

      If settings.Font IsNot Nothing Then text.Font = settings.Font
      If settings.TextGap.HasValue Then text.TextGap = CDbl(settings.TextGap)
      If settings.TextHeight.HasValue Then text.TextHeight = CDbl(settings.TextHeight)
      If settings.DrawTextMask.HasValue Then text.DrawTextMask = CBool(settings.DrawTextMask)
      If settings.MaskColor.HasValue Then text.MaskColor = CType(settings.MaskColor, Color)
      If settings.MaskColorSource.HasValue Then text.MaskColorSource = CType(settings.MaskColorSource, MaskType)
      If settings.MaskFrame.HasValue Then text.MaskFrameType = CType(settings.MaskFrame, MaskFrame)
      If settings.MaskOffset.HasValue Then text.MaskOffset = CDbl(settings.MaskOffset)
      If settings.TextHorizontalAlignment.HasValue Then text.TextHorizontalAlignment = CType(settings.TextHorizontalAlignment, TextHorizontalAlignment)
      If settings.TextVerticalAlignment.HasValue Then text.TextVerticalAlignment = CType(settings.TextVerticalAlignment, TextVerticalAlignment)
      If settings.FitText.HasValue Then text.FitText = CType(settings.FitText, TextFit)
      Return text
    End Operator

    ''' <summary>
    ''' Converts this value to a DimensionStyle, then copies onto baseDimensionStyle only the fields
    ''' that the converted style reports as overridden. The style returned by
    ''' CopyDimensionStyleFields replaces the argument. When Nothing is passed, a new default style
    ''' is used as the base. The caller sees the result only through a variable passed for
    ''' baseDimensionStyle.
    ''' </summary>
    Public Sub GetDimensionStyle(Optional ByRef baseDimensionStyle As DimensionStyle = Nothing)
      If baseDimensionStyle Is Nothing Then baseDimensionStyle = New DimensionStyle()
      Dim style As DimensionStyle = CType(Me, DimensionStyle)
      baseDimensionStyle = GH_AnnotationBase.CopyDimensionStyleFields(style, baseDimensionStyle, Function([field]) style.IsFieldOverriden([field]))
    End Sub

#End Region

#Region "nested classes"
    ''' <summary>
    ''' Re-types the base Attribs as the nested Attributes so the read-only properties below can
    ''' reach its fields. DirectCast throws InvalidCastException if the base holds any other
    ''' attribute type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set
        MyBase.Attribs = Value
      End Set
    End Property

    ''' <summary>
    ''' Represents the attributes of the <see cref="GH_AnnotationTextSettings"/>.
    ''' </summary>
    Public Class Attributes
      Inherits GH_ModelData.Attributes

#Region "properties"
      ''' <summary>
      ''' Null in any of these properties means the setting is left unspecified. Conversions,
      ''' ToDetails and the details text all skip null values.
      ''' </summary>
      Public Property Font As Font

      Public Property TextHeight As Double?

      Public Property TextGap As Double?

      Public Property TextHorizontalAlignment As TextHorizontalAlignment?

      Public Property TextVerticalAlignment As TextVerticalAlignment?

      Public Property FitText As TextFit?

      Public Property DrawTextMask As Boolean?

      Public Property MaskColor As Color?

      Public Property MaskColorSource As MaskType?

      Public Property MaskOffset As Double?

      Public Property MaskFrame As MaskFrame?

      ''' <summary>
      ''' From sets this property and WrappingWidth to concrete values (False and 0.0) rather than
      ''' null, so they always appear in the details of an instance built from a DimensionStyle.
      ''' </summary>
      Public Property TextIsWrapped As Boolean?

      Public Property WrappingWidth As Double?

#End Region

#Region "methods"
      Public Sub New()
      End Sub

      ''' <summary>
      ''' Emits one "Label = value" line for each non-null setting, indented by two spaces and
      ''' joined with Environment.NewLine. The result is an empty string when nothing is set. For
      ''' example, TextHeight = 2.5 plus FitText gives two indented lines, "Height = …" followed by
      ''' "Fit Text = …".
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim p = New List(Of String)

        If Font IsNot Nothing Then p.Add($"Font = {Font.Description}")
        If TextHeight.HasValue Then p.Add($"Height = {GH_Format.FormatDouble(CDbl(TextHeight))}")
        If TextGap.HasValue Then p.Add($"Text Gap = {GH_Format.FormatDouble(CDbl(TextGap))}")
        If DrawTextMask.HasValue Then p.Add($"Use Mask = {GH_Format.FormatBoolean(CBool(DrawTextMask))}")
        If MaskColor.HasValue Then p.Add($"Mask Colour = {GH_Format.FormatColour(CType(MaskColor, Color))}")
        ' Enum-typed settings are interpolated with their default ToString, which gives the enum
        ' member name.
        If MaskColorSource.HasValue Then p.Add($"Mask Colour Source = {MaskColorSource}")
        If MaskOffset.HasValue Then p.Add($"Mask Margin = {GH_Format.FormatDouble(CDbl(MaskOffset))}")
        If MaskFrame.HasValue Then p.Add($"Mask Frame = {MaskFrame}")
        If TextHorizontalAlignment.HasValue Then p.Add($"Horiztonal Alignment = {TextHorizontalAlignment}")
        If TextVerticalAlignment.HasValue Then p.Add($"Vertical Alignment = {TextVerticalAlignment}")
        If FitText.HasValue Then p.Add($"Fit Text = {FitText}")
        If TextIsWrapped.HasValue Then p.Add($"Wrap Text = {GH_Format.FormatBoolean(CBool(TextIsWrapped))}")
        If WrappingWidth.HasValue Then p.Add($"Text Wrapping Width = {GH_Format.FormatDouble(CDbl(WrappingWidth))}")

        Return String.Join(Environment.NewLine, p.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}"))
      End Function

      ''' <summary>
      ''' Wraps this attribute set itself in a new model-data instance; the values are not copied.
      ''' </summary>
      Public Overrides Function ToModelData() As GH_ModelData
        Return New GH_AnnotationTextSettings(Me)
      End Function

      ''' <summary>
      ''' Each field is taken only when IsFieldOverriden reports it; otherwise it stays null. A few
      ''' fields come from differently named style fields: DrawTextMask from DrawMask, MaskOffset
      ''' from MaskBorder and FitText from TextFit. The CType(Nothing, T?) casts are needed because
      ''' VB's If operator would otherwise type the result as the non-nullable value and turn
      ''' Nothing into 0 or False. For example, a style overriding only TextHeight = 3.0 yields
      ''' TextHeight 3.0, the other nullable fields null, TextIsWrapped False and WrappingWidth 0.0.
      ''' </summary>
      Public Shared Function From(ByVal dimStyle As DimensionStyle) As Attributes
        If dimStyle Is Nothing Then Return Nothing
        Return New Attributes() With {
          .Font = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.Font), dimStyle.Font, Nothing),
          .TextHeight = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.TextHeight), dimStyle.TextHeight, CType(Nothing, Double?)),
          .TextGap = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.TextGap), dimStyle.TextGap, CType(Nothing, Double?)),
          .DrawTextMask = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.DrawMask), dimStyle.DrawTextMask, CType(Nothing, Boolean?)),
          .MaskColor = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.MaskColor), dimStyle.MaskColor, CType(Nothing, Color?)),
          .MaskColorSource = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.MaskColorSource), dimStyle.MaskColorSource, CType(Nothing, MaskType?)),
          .MaskOffset = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.MaskBorder), dimStyle.MaskOffset, CType(Nothing, Double?)),
          .TextHorizontalAlignment = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.TextHorizontalAlignment), dimStyle.TextHorizontalAlignment, CType(Nothing, TextHorizontalAlignment?)),
          .TextVerticalAlignment = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.TextVerticalAlignment), dimStyle.TextVerticalAlignment, CType(Nothing, TextVerticalAlignment?)),
          .FitText = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.TextFit), dimStyle.FitText, CType(Nothing, TextFit?)),
          .MaskFrame = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.MaskFrameType), dimStyle.MaskFrameType, CType(Nothing, MaskFrame?)),
          .TextIsWrapped = False,
          .WrappingWidth = 0.0}
      End Function

#End Region

#Region "io methods"
      ''' <summary>
      ''' Base data is written first, and failure there stops the write. Each setting then goes
      ''' under a fixed key that Read must use unchanged. The font needs its own WriteFont helper
      ''' because it is a reference type rather than a nullable value.
      ''' </summary>
      Protected Friend Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
        If Not MyBase.Write(writer) Then Return False

        GH_ModelData.WriteFont(writer, "Font", Font)
        GH_ModelData.Write(writer, "TextHeight", TextHeight)
        GH_ModelData.Write(writer, "TextGap", TextGap)
        GH_ModelData.Write(writer, "DrawTextMask", DrawTextMask)
        GH_ModelData.Write(writer, "MaskColor", MaskColor)
        GH_ModelData.Write(writer, "MaskColorSource", MaskColorSource)
        GH_ModelData.Write(writer, "MaskOffset", MaskOffset)
        GH_ModelData.Write(writer, "MaskFrame", MaskFrame)
        GH_ModelData.Write(writer, "TextHorizontalAlignment", TextHorizontalAlignment)
        GH_ModelData.Write(writer, "TextVerticalAlignment", TextVerticalAlignment)
        GH_ModelData.Write(writer, "FitText", FitText)
        GH_ModelData.Write(writer, "TextIsWrapped", TextIsWrapped)
        GH_ModelData.Write(writer, "WrappingWidth", WrappingWidth)

        Return True
      End Function

      ''' <summary>
      ''' Mirrors Write: base data first, then each setting by the same key Write used. The order of
      ''' the calls differs from Write's, but every key Write emits is read here.
      ''' </summary>
      Protected Friend Overrides Function Read(ByVal reader As GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then Return False

        GH_ModelData.ReadFont(reader, "Font", Font)
        GH_ModelData.Read(reader, "TextHeight", TextHeight)
        GH_ModelData.Read(reader, "TextGap", TextGap)
        GH_ModelData.Read(reader, "DrawTextMask", DrawTextMask)
        GH_ModelData.Read(reader, "MaskColor", MaskColor)
        GH_ModelData.Read(reader, "MaskOffset", MaskOffset)
        GH_ModelData.Read(reader, "TextIsWrapped", TextIsWrapped)
        GH_ModelData.Read(reader, "WrappingWidth", WrappingWidth)
        GH_ModelData.Read(reader, "TextHorizontalAlignment", TextHorizontalAlignment)
        GH_ModelData.Read(reader, "TextVerticalAlignment", TextVerticalAlignment)
        GH_ModelData.Read(reader, "MaskFrame", MaskFrame)
        GH_ModelData.Read(reader, "MaskColorSource", MaskColorSource)
        GH_ModelData.Read(reader, "FitText", FitText)

        Return True
      End Function
#End Region
    End Class

#End Region

#Region "implementation"
    ''' <summary>
    ''' A single empty attribute set shared by every default-constructed instance and returned by
    ''' DefaultAttributes. Because its properties have public setters, changing it would alter all
    ''' of those instances at once.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()
#End Region

#Region "properties"
    ''' <summary>
    ''' Returns the shared empty set, in which every setting is null.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' This and the following properties only forward to Attribs. Values are changed by building a
    ''' new Attributes, not through this class.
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

    Public ReadOnly Property MaskColorSource As MaskType?
      Get
        Return Attribs.MaskColorSource
      End Get
    End Property

    Public ReadOnly Property MaskOffset As Double?
      Get
        Return Attribs.MaskOffset
      End Get
    End Property

    Public ReadOnly Property MaskFrame As MaskFrame?
      Get
        Return Attribs.MaskFrame
      End Get
    End Property

    Public ReadOnly Property TextHorizontalAlignment As TextHorizontalAlignment?
      Get
        Return Attribs.TextHorizontalAlignment
      End Get
    End Property

    Public ReadOnly Property TextVerticalAlignment As TextVerticalAlignment?
      Get
        Return Attribs.TextVerticalAlignment
      End Get
    End Property

    Public ReadOnly Property FitText As TextFit?
      Get
        Return Attribs.FitText
      End Get
    End Property

    ''' <summary>
    ''' WrappingWidth and TextIsWrapped appear in the details and are persisted, but neither
    ''' conversion to DimensionStyle uses them.
    ''' </summary>
    Public ReadOnly Property WrappingWidth As Double?
      Get
        Return Attribs.WrappingWidth
      End Get
    End Property

    Public ReadOnly Property TextIsWrapped As Boolean?
      Get
        Return Attribs.TextIsWrapped
      End Get
    End Property

#End Region
  End Class
End Namespace
