' Wraps a set of optional Rhino annotation arrow settings as Grasshopper model data and converts
' them to and from a Rhino DimensionStyle. Every setting is nullable or an object reference, and a
' missing value means the setting is not specified. The nested Attributes class holds the values,
' and the outer class exposes them read-only through the base class's Attribs. Attributes.From
' reads only the fields a style flags as overridden, and the narrowing CType writes back only the
' values that are specified. Write and Read store each value under a fixed key after the base
' class's data.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Annotations

  ''' <summary>
  ''' Represents a set of annotation arrow settings.
  ''' </summary>
  <TypeName("Annotation Arrow Settings")>
  <TypeDescription("Rhino model annotation arrow settings")>
  Public NotInheritable Class GH_AnnotationArrowSettings
    Inherits GH_ModelData
    ''' <summary>
    ''' Shared by the parameterless constructor and DefaultAttributes, so every default instance
    ''' points at this one object, whose arrow settings are all unset.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary>
    ''' Shadows the base Attribs with the nested type. The cast assumes the base holds an instance
    ''' of this Attributes class; any other type would make CType throw.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the size is not specified, rather than a numeric default.
    ''' </summary>
    Public ReadOnly Property ArrowSize As Double?
      Get
        Return Attribs.ArrowSize
      End Get
    End Property
    Public ReadOnly Property LeaderArrowSize As Double?
      Get
        Return Attribs.LeaderArrowSize
      End Get
    End Property
    Public ReadOnly Property DimensionInline As Boolean?
      Get
        Return Attribs.DimensionInline
      End Get
    End Property

    ''' <summary>
    ''' May return Nothing. Callers must check both the arrow object and its ArrowType before using
    ''' it.
    ''' </summary>
    Public ReadOnly Property Arrow1 As GH_AnnotationArrow
      Get
        Return Attribs.Arrow1
      End Get
    End Property
    Public ReadOnly Property Arrow2 As GH_AnnotationArrow
      Get
        Return Attribs.Arrow2
      End Get
    End Property
    Public ReadOnly Property LeaderArrow As GH_AnnotationArrow
      Get
        Return Attribs.LeaderArrow
      End Get
    End Property

    Public ReadOnly Property FitArrow As DimensionStyle.ArrowFit?
      Get
        Return Attribs.FitArrow
      End Get
    End Property

    Public Sub New()
      Call MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(attributes As Attributes)
      Call MyBase.New(attributes)
    End Sub
    ''' <summary>
    ''' Captures only the fields the style flags as overridden. A Nothing style gives Nothing
    ''' attributes to the base constructor.
    ''' </summary>
    Public Sub New(dimStyle As DimensionStyle)
      Call MyBase.New(Attributes.From(dimStyle))
    End Sub

    ''' <summary>
    ''' A Nothing attributes object maps to Nothing rather than to a settings instance that wraps
    ''' nothing.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As GH_AnnotationArrowSettings
      If (attributes Is Nothing) Then Return Nothing
      Return New GH_AnnotationArrowSettings(attributes)
    End Operator
    ''' <summary>
    ''' Builds a fresh style and assigns only the values that are specified, so the remaining fields
    ''' keep DimensionStyle defaults. For example, if ArrowSize is 2.5 and every other setting is
    ''' unset, the result has ArrowLength 2.5 and default values everywhere else.
    ''' </summary>
    Public Shared Narrowing Operator CType(settings As GH_AnnotationArrowSettings) As DimensionStyle
      If (settings Is Nothing) Then Return Nothing
      Dim dimStyle As New DimensionStyle
      ' An arrow counts only when the object exists and its ArrowType has a value.
      If (settings.Arrow1 IsNot Nothing AndAlso settings.Arrow1.ArrowType.HasValue) Then dimStyle.ArrowType1 = settings.Arrow1.ArrowType.Value

      If (settings.Arrow2 IsNot Nothing AndAlso settings.Arrow2.ArrowType.HasValue) Then dimStyle.ArrowType2 = settings.Arrow2.ArrowType.Value

      If (settings.ArrowSize.HasValue) Then dimStyle.ArrowLength = settings.ArrowSize.Value

      If (settings.DimensionInline.HasValue) Then dimStyle.ForceDimensionLineBetweenExtensionLines = settings.DimensionInline.Value

      If (settings.FitArrow.HasValue) Then dimStyle.FitArrow = settings.FitArrow.Value

      If (settings.LeaderArrow IsNot Nothing AndAlso settings.LeaderArrow.ArrowType.HasValue) Then dimStyle.LeaderArrowType = settings.LeaderArrow.ArrowType.Value

      If (settings.LeaderArrowSize.HasValue) Then dimStyle.LeaderArrowLength = settings.LeaderArrowSize.Value
      Return dimStyle
    End Operator

    ''' <summary>
    ''' The parameter is ByRef. When the caller passes Nothing, a new style is created, and the
    ''' result of the copy is returned through the same argument.
    ''' </summary>
    Public Sub GetDimensionStyle(Optional ByRef baseDimensionStyle As DimensionStyle = Nothing)
      If (baseDimensionStyle Is Nothing) Then baseDimensionStyle = New DimensionStyle
      Dim dimStyle As DimensionStyle = CType(Me, DimensionStyle)
      ' The filter lets through only the fields that the converted style reports as overridden.
      ' Fields it does not report are left to CopyDimensionStyleFields as they are on the base
      ' style.
      baseDimensionStyle = GH_AnnotationBase.CopyDimensionStyleFields(dimStyle, baseDimensionStyle,
                                                    Function(field As DimensionStyle.Field) As Boolean
                                                      Return dimStyle.IsFieldOverriden(field)
                                                    End Function)
    End Sub

    Public Class Attributes
      Inherits GH_ModelData.Attributes

      Public Overloads Property ArrowSize As Nullable(Of Double)
      Public Overloads Property LeaderArrowSize As Nullable(Of Double)
      Public Overloads Property DimensionInline As Nullable(Of Boolean)
      Public Property Arrow1 As GH_AnnotationArrow
      Public Property Arrow2 As GH_AnnotationArrow

      Public Property LeaderArrow As GH_AnnotationArrow

      Public Property FitArrow As Nullable(Of DimensionStyle.ArrowFit)
      ''' <summary>
      ''' Produces one line for each specified value, each indented by two spaces. When nothing is
      ''' set, it returns an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim lines As New List(Of String)

        ' An arrow object without a type still produces a line, with nothing after the equals
        ' sign, because a Nullable with no value formats as empty.
        If (Arrow1 IsNot Nothing) Then lines.Add($"Arrow1 = {Arrow1.ArrowType}")

        If (Arrow2 IsNot Nothing) Then lines.Add($"Arrow2 = {Arrow2.ArrowType}")

        If (ArrowSize.HasValue) Then lines.Add($"Arrow Size = {GH_Format.FormatDouble(ArrowSize.Value)}")

        If (FitArrow.HasValue) Then lines.Add($"Fit Arrow = {FitArrow}")

        If (DimensionInline.HasValue) Then lines.Add($"Dimension Inline = {GH_Format.FormatBoolean(DimensionInline.Value)}")

        If (LeaderArrow IsNot Nothing) Then lines.Add($"Leader Arrow = {LeaderArrow.ArrowType}")

        If (LeaderArrowSize.HasValue) Then lines.Add($"Leader Arrow Size = {GH_Format.FormatDouble(LeaderArrowSize.Value)}")
        Return String.Join(Environment.NewLine, lines.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
      End Function
      Public Overrides Function ToModelData() As GH_ModelData
        Return New GH_AnnotationArrowSettings(Me)
      End Function

      ''' <summary>
      ''' Returns Nothing for a Nothing style. A field that is not overridden becomes Nothing, so
      ''' values the style only inherits stay unspecified instead of being copied.
      ''' </summary>
      Public Shared Function From(dimStyle As DimensionStyle) As Attributes
        If (dimStyle Is Nothing) Then Return Nothing
        Dim attributes As New Attributes
        attributes.ArrowSize = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.Arrowsize), dimStyle.ArrowLength, CType(Nothing, Double?))
        attributes.LeaderArrowSize = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderArrowsize), dimStyle.LeaderArrowLength, CType(Nothing, Double?))
        attributes.DimensionInline = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ForceDimLine), dimStyle.ForceDimensionLineBetweenExtensionLines, CType(Nothing, Boolean?))
        ' The arrow type is turned into a GH_AnnotationArrow by that type's conversion operator.
        attributes.Arrow1 = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ArrowType1), CType(dimStyle.ArrowType1, GH_AnnotationArrow), Nothing)
        attributes.Arrow2 = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ArrowType2), CType(dimStyle.ArrowType2, GH_AnnotationArrow), Nothing)
        attributes.LeaderArrow = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderArrowType), CType(dimStyle.LeaderArrowType, GH_AnnotationArrow), Nothing)
        attributes.FitArrow = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ArrowFit), dimStyle.FitArrow, CType(Nothing, DimensionStyle.ArrowFit?))
        Return attributes
      End Function

      ''' <summary>
      ''' The base data is written first, and a failure there stops the write. The keys must match
      ''' the ones Read uses.
      ''' </summary>
      Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If (MyBase.Write(writer) = False) Then Return False
        GH_ModelData.Write(writer, "ArrowSize", ArrowSize)
        GH_ModelData.Write(writer, "LeaderArrowSize", LeaderArrowSize)
        GH_ModelData.Write(writer, "DimensionInline", DimensionInline)
        GH_ModelData.Write(writer, "Arrow1", Arrow1)
        GH_ModelData.Write(writer, "Arrow2", Arrow2)
        GH_ModelData.Write(writer, "LeaderArrow", LeaderArrow)

        GH_ModelData.Write(writer, "FitArrow", FitArrow)
        Return True
      End Function

      ''' <summary>
      ''' Uses the same keys and order as Write. The results of the individual reads are not
      ''' checked, so success depends only on the base read.
      ''' </summary>
      Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If (MyBase.Read(reader) = False) Then Return False
        GH_ModelData.Read(reader, "ArrowSize", ArrowSize)
        GH_ModelData.Read(reader, "LeaderArrowSize", LeaderArrowSize)
        GH_ModelData.Read(reader, "DimensionInline", DimensionInline)
        GH_ModelData.Read(reader, "Arrow1", Arrow1)
        GH_ModelData.Read(reader, "Arrow2", Arrow2)
        GH_ModelData.Read(reader, "LeaderArrow", LeaderArrow)

        GH_ModelData.Read(reader, "FitArrow", FitArrow)
        Return True
      End Function

    End Class

  End Class
End Namespace
