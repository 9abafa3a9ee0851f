' Wraps the dimension-line, extension-line, center-mark, text-placement and decimal-separator
' settings of a Rhino DimensionStyle as Grasshopper model data in which every setting is nullable,
' with Nothing meaning the setting is not overridden. The nested Attributes class holds the
' values, and the outer class exposes them read-only through its Attribs property. Attributes.From
' fills them from a DimensionStyle, keeping only the fields that style reports as overridden. The
' narrowing CType goes back the other way, and GetDimensionStyle builds on it to merge the
' non-null values into a base style. Write and Read persist the same seventeen keys, and ToDetails
' lists the non-null values as indented text.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Represents a Grasshopper data type, embedding <see cref="Rhino.DocObjects.DimensionStyle"/>
  ''' </summary>
  <TypeName("Annotation Dimension Settings")>
  <TypeDescription("Rhino model annotation dimension settings")>
  Public NotInheritable Class GH_AnnotationDimensionSettings
    Inherits GH_ModelData

    ''' <summary>
    ''' Shared by every parameterless instance and returned as the default; its nullable properties
    ''' are never assigned here, so it overrides nothing.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()
    ''' <summary>
    ''' Shadows the base property with the nested Attributes type so the getters below can reach the
    ''' dimension fields without casting each time.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        ' DirectCast throws if the base holds some other Attributes subtype; the constructors here
        ' pass only this nested type or the shared default.
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' Hands the shared all-null instance to the base class.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' Dimension Line Extension
    ''' </summary>
    Public ReadOnly Property DimensionLineExtension As Double?
      Get
        ' Like every getter below, this reads straight through to the attributes, and Nothing
        ' means the source style did not override the value, so the narrowing conversion leaves
        ' that field at its DimensionStyle default.
        Return Attribs.DimensionLineExtension
      End Get
    End Property

    ''' <summary>
    ''' Extension Line Extension
    ''' </summary>
    Public ReadOnly Property ExtensionLineExtension As Double?
      Get
        Return Attribs.ExtensionLineExtension
      End Get
    End Property

    ''' <summary>
    ''' Extension Line Offset
    ''' </summary>
    Public ReadOnly Property ExtensionLineOffset As Double?
      Get
        Return Attribs.ExtensionLineOffset
      End Get
    End Property

    ''' <summary>
    ''' Flags for hiding the first and second extension lines; each is copied to the DimensionStyle
    ''' field of the same name only when it has a value.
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

    ''' <summary>
    ''' EnableFixedExtension maps to DimensionStyle.FixedExtensionOn and is stored independently of
    ''' FixedExtensionLength, so either can be set without the other.
    ''' </summary>
    Public ReadOnly Property EnableFixedExtension As Boolean?
      Get
        Return Attribs.EnableFixedExtension
      End Get
    End Property

    Public ReadOnly Property FixedExtensionLength As Double?
      Get
        Return Attribs.FixedExtensionLength
      End Get
    End Property

    ''' <summary>
    ''' Baseline Spacing
    ''' </summary>
    Public ReadOnly Property BaselineSpacing As Double?
      Get
        Return Attribs.BaselineSpacing
      End Get
    End Property

    ''' <summary>
    ''' Centermark Size
    ''' </summary>
    Public ReadOnly Property CentermarkSize As Double?
      Get
        Return Attribs.CentermarkSize
      End Get
    End Property

    ''' <summary>
    ''' Center mark style. Cross, Cross with line, or None
    ''' </summary>
    Public ReadOnly Property CentermarkStyle() As DimensionStyle.CenterMarkStyle?
      Get
        ' Carried to and from the DimensionStyle.CenterMarkType field; ToDetails labels it
        ' "Centermark Type".
        Return Attribs.CentermarkStyle
      End Get
    End Property

    ''' <summary>
    ''' Maps to DimTextAngleType and is shown as "Text Rotation" in ToDetails.
    ''' </summary>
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

    ''' <summary>
    ''' The Radial trio maps to the separate DimRadialText* fields, so setting the plain text values
    ''' never changes these and the reverse holds too.
    ''' </summary>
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
    ''' Copied to DimensionStyle.DecimalSeparator as a single character when present.
    ''' </summary>
    Public ReadOnly Property DecimalSeparator As Char?
      Get
        Return Attribs.DecimalSeparator
      End Get
    End Property

    ''' <summary>
    ''' Starts from the shared all-null attributes, so the conversion to DimensionStyle yields an
    ''' unmodified new style.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    ''' <summary>
    ''' Wraps the given attributes directly; ToModelData uses this to wrap an existing Attributes
    ''' instance.
    ''' </summary>
    Public Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Only the fields dimStyle reports as overridden survive; From returns Nothing for a null
    ''' style.
    ''' </summary>
    Public Sub New(ByVal dimStyle As DimensionStyle)
      MyBase.New(Attributes.From(dimStyle))
    End Sub

    Public Shared Widening Operator CType(ByVal attributes As Attributes) As GH_AnnotationDimensionSettings
      ' Null in, null out, so converting missing attributes gives Nothing rather than an empty
      ' wrapper.
      Return If(attributes Is Nothing, Nothing, New GH_AnnotationDimensionSettings(attributes))
    End Operator

    ''' <summary>
    ''' Builds a new DimensionStyle and assigns only the values that are non-null, leaving every
    ''' other field at the constructor's default. For example, if only TextLocation and
    ''' DecimalSeparator hold values, the result differs from New DimensionStyle() in just those two
    ''' fields.
    ''' </summary>
    Public Shared Narrowing Operator CType(ByVal setings As GH_AnnotationDimensionSettings) As DimensionStyle
      If setings Is Nothing Then Return Nothing
      ' A fresh style each call, so changes to the result never reach this object's attributes.
      Dim dsettings As New DimensionStyle()
      If setings.TextOrientation.HasValue Then
        dsettings.DimTextOrientation = setings.TextOrientation.Value
      End If
      If setings.TextAngleType.HasValue Then
        dsettings.DimTextAngleType = setings.TextAngleType.Value
      End If
      If setings.TextLocation.HasValue Then
        dsettings.DimTextLocation = setings.TextLocation.Value
      End If
      If setings.RadialTextOrientation.HasValue Then
        dsettings.DimRadialTextOrientation = setings.RadialTextOrientation.Value
      End If
      If setings.RadialTextAngleType.HasValue Then
        dsettings.DimRadialTextAngleType = setings.RadialTextAngleType.Value
      End If
      If setings.RadialTextLocation.HasValue Then
        dsettings.DimRadialTextLocation = setings.RadialTextLocation.Value
      End If
      If setings.DimensionLineExtension.HasValue Then
        dsettings.DimensionLineExtension = setings.DimensionLineExtension.Value
      End If
      If setings.ExtensionLineExtension.HasValue Then
        dsettings.ExtensionLineExtension = setings.ExtensionLineExtension.Value
      End If
      If setings.ExtensionLineOffset.HasValue Then
        dsettings.ExtensionLineOffset = setings.ExtensionLineOffset.Value
      End If
      If setings.EnableFixedExtension.HasValue Then
        dsettings.FixedExtensionOn = setings.EnableFixedExtension.Value
      End If
      If setings.FixedExtensionLength.HasValue Then
        dsettings.FixedExtensionLength = setings.FixedExtensionLength.Value
      End If
      If setings.SuppressExtension1.HasValue Then
        dsettings.SuppressExtension1 = setings.SuppressExtension1.Value
      End If
      If setings.SuppressExtension2.HasValue Then
        dsettings.SuppressExtension2 = setings.SuppressExtension2.Value
      End If
      If setings.BaselineSpacing.HasValue Then
        dsettings.BaselineSpacing = setings.BaselineSpacing.Value
      End If
      If setings.CentermarkSize.HasValue Then
        dsettings.CentermarkSize = setings.CentermarkSize.Value
      End If
      If setings.CentermarkStyle.HasValue Then
        dsettings.CenterMarkType = setings.CentermarkStyle.Value
      End If
      If setings.DecimalSeparator.HasValue Then
        dsettings.DecimalSeparator = setings.DecimalSeparator.Value
      End If
      Return dsettings
    End Operator

    ''' <summary>
    ''' Copies from this class to the provided dimension style overriden fields.
    ''' </summary>
    ''' <param name="baseDimensionStyle">Base dim style to be updated</param>
    Public Overloads Sub GetDimensionStyle(Optional ByRef baseDimensionStyle As DimensionStyle = Nothing)
      ' Omitting the argument or passing Nothing makes the method start from a blank style;
      ' because the parameter is ByRef, a variable passed by the caller receives that new object.
      If baseDimensionStyle Is Nothing Then
        baseDimensionStyle = New DimensionStyle()
      End If

      ' Routes through the narrowing operator so only the non-null settings land on settingsStyle.
      Dim settingsStyle As DimensionStyle = CType(Me, DimensionStyle)
      ' The predicate asks settingsStyle which fields count as overridden, and only those are
      ' copied onto the base style by the shared GH_AnnotationBase helper. The helper's return
      ' value replaces the caller's reference.
      baseDimensionStyle = GH_AnnotationBase.CopyDimensionStyleFields(settingsStyle, baseDimensionStyle, Function([field] As DimensionStyle.Field) settingsStyle.IsFieldOverriden([field]))
    End Sub

    ''' <summary>
    ''' Plain holder for the nullable values; it carries the serialization, the details text and the
    ''' conversion from a DimensionStyle.
    ''' </summary>
    Public Class Attributes
      Inherits GH_ModelData.Attributes
      ''' <summary>
      ''' Extension and offset lengths and the two suppress flags; From fills each from its own
      ''' DimensionStyle.Field, such as DimExtension for DimensionLineExtension and ExtExtension for
      ''' ExtensionLineExtension.
      ''' </summary>
      Public Property DimensionLineExtension As Double?
      Public Property ExtensionLineExtension As Double?
      Public Property ExtensionLineOffset As Double?
      Public Property SuppressExtension1 As Boolean?
      Public Property SuppressExtension2 As Boolean?
      Public Property FixedExtensionLength As Double?
      Public Property EnableFixedExtension As Boolean?
      ''' <summary>
      ''' Baseline Spacing
      ''' </summary>
      Public Property BaselineSpacing As Double?
      ''' <summary>
      ''' Centermark Size
      ''' </summary>
      Public Property CentermarkSize As Double?
      ''' <summary>
      ''' Center mark style. Cross, Cross with line, or None
      ''' </summary>
      Public Property CentermarkStyle() As DimensionStyle.CenterMarkStyle?

      ''' <summary>
      ''' Text placement for ordinary dimensions; the Radial properties below are kept separately
      ''' for the radial fields.
      ''' </summary>
      Public Property TextAngleType As DimensionStyle.LeaderContentAngleStyle?
      Public Property TextOrientation As TextOrientation?
      Public Property TextLocation As DimensionStyle.TextLocation?

      Public Property RadialTextAngleType As DimensionStyle.LeaderContentAngleStyle?
      Public Property RadialTextOrientation As TextOrientation?
      Public Property RadialTextLocation As DimensionStyle.TextLocation?
      Public Property DecimalSeparator As Char?


      ''' <summary>
      ''' Emits one line per non-null value in a fixed order: text settings first, then radial text,
      ''' then lengths and flags, then center mark and separator. Doubles go through
      ''' GH_Format.FormatDouble, booleans through FormatBoolean, and enums and the separator use
      ''' their default string form. With every value Nothing, the result is an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim details = New List(Of String)
        If TextOrientation.HasValue Then
          details.Add($"Text Orientation = {TextOrientation}")
        End If
        If TextLocation.HasValue Then
          details.Add($"Text Location = {TextLocation}")
        End If
        If TextAngleType.HasValue Then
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
        If EnableFixedExtension.HasValue Then
          details.Add($"Enable Fixed Length Extension = {GH_Format.FormatBoolean(EnableFixedExtension.Value)}")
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
        ' Blank entries are dropped, each remaining line gets a two-space indent, and lines are
        ' joined with Environment.NewLine, with no trailing newline.
        Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
      End Function


      ''' <summary>
      ''' Wraps this very instance rather than a copy of its values.
      ''' </summary>
      Public Overrides Function ToModelData() As GH_ModelData
        Return New GH_AnnotationDimensionSettings(Me)
      End Function

      ''' <summary>
      ''' Maps each DimensionStyle field to its nullable property only when IsFieldOverriden reports
      ''' true for that field, and otherwise stores Nothing. A style with no overrides therefore
      ''' yields attributes equal in content to the shared default.
      ''' </summary>
      Public Shared Function From(ByVal dimStyle As DimensionStyle) As Attributes
        If dimStyle Is Nothing Then Return Nothing
        ' Each CType to a nullable type only lifts the value into the Nullable wrapper, so both
        ' branches of If share the property's type.
        Return New Attributes() With {
        .DimensionLineExtension = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.DimExtension), CType(dimStyle.DimensionLineExtension, Double?), Nothing),
        .ExtensionLineExtension = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ExtExtension), CType(dimStyle.ExtensionLineExtension, Double?), Nothing),
        .ExtensionLineOffset = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ExtOffset), CType(dimStyle.ExtensionLineOffset, Double?), Nothing),
        .BaselineSpacing = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.DimensionLineSpacing), CType(dimStyle.BaselineSpacing, Double?), Nothing),
        .CentermarkSize = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.CenterMarkSize), CType(dimStyle.CentermarkSize, Double?), Nothing),
        .CentermarkStyle = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.CenterMarkType), CType(dimStyle.CenterMarkType, Nullable(Of DimensionStyle.CenterMarkStyle)), Nothing),
        .SuppressExtension1 = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.SuppressExtension1), CType(dimStyle.SuppressExtension1, Boolean?), Nothing),
        .SuppressExtension2 = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.SuppressExtension2), CType(dimStyle.SuppressExtension2, Boolean?), Nothing),
        .EnableFixedExtension = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.FixedExtensionOn), CType(dimStyle.FixedExtensionOn, Boolean?), Nothing),
        .FixedExtensionLength = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.FixedExtensionLength), CType(dimStyle.FixedExtensionLength, Double?), Nothing),
        .TextAngleType = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.DimTextAngleType), CType(dimStyle.DimTextAngleType, Nullable(Of DimensionStyle.LeaderContentAngleStyle)), Nothing),
        .TextOrientation = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.DimTextOrientation), CType(dimStyle.DimTextOrientation, Nullable(Of TextOrientation)), Nothing),
        .TextLocation = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.DimTextLocation), CType(dimStyle.DimTextLocation, Nullable(Of DimensionStyle.TextLocation)), Nothing),
        .RadialTextAngleType = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.DimRadialTextAngleType), CType(dimStyle.DimRadialTextAngleType, Nullable(Of DimensionStyle.LeaderContentAngleStyle)), Nothing),
        .RadialTextOrientation = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.DimRadialTextOrientation), CType(dimStyle.DimRadialTextOrientation, Nullable(Of TextOrientation)), Nothing),
        .RadialTextLocation = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.DimRadialTextLocation), CType(dimStyle.DimRadialTextLocation, Nullable(Of DimensionStyle.TextLocation)), Nothing),
        .DecimalSeparator = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.DecimalSeparator), CType(dimStyle.DecimalSeparator, Char?), Nothing)
        }
      End Function

      ''' <summary>
      ''' The base attributes are written first, and a failure there stops the write with False
      ''' before any dimension key is touched.
      ''' </summary>
      Protected Friend Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
        If Not MyBase.Write(writer) Then Return False
        ' Key strings must match those in Read exactly; renaming one stops previously saved data
        ' for that setting from loading.
        GH_ModelData.Write(writer, "DimensionLineExtension", DimensionLineExtension)
        GH_ModelData.Write(writer, "ExtensionLineExtension", ExtensionLineExtension)
        GH_ModelData.Write(writer, "ExtensionLineOffset", ExtensionLineOffset)
        GH_ModelData.Write(writer, "BaselineSpacing", BaselineSpacing)
        GH_ModelData.Write(writer, "CentermarkSize", CentermarkSize)
        GH_ModelData.Write(writer, "CentermarkStyle", CentermarkStyle)
        GH_ModelData.Write(writer, "SuppressExtension1", SuppressExtension1)
        GH_ModelData.Write(writer, "SuppressExtension2", SuppressExtension2)
        GH_ModelData.Write(writer, "EnableFixedExtension", EnableFixedExtension)
        GH_ModelData.Write(writer, "FixedExtensionLength", FixedExtensionLength)
        GH_ModelData.Write(writer, "TextAngleType", TextAngleType)
        GH_ModelData.Write(writer, "TextOrientation", TextOrientation)
        GH_ModelData.Write(writer, "TextLocation", TextLocation)
        GH_ModelData.Write(writer, "RadialTextAngleType", RadialTextAngleType)
        GH_ModelData.Write(writer, "RadialTextOrientation", RadialTextOrientation)
        GH_ModelData.Write(writer, "RadialTextLocation", RadialTextLocation)
        GH_ModelData.Write(writer, "DecimalSeparator", DecimalSeparator)
        Return True
      End Function

      ''' <summary>
      ''' Mirrors Write: base data first, aborting with False if it fails, then the same seventeen
      ''' keys into the matching properties.
      ''' </summary>
      Protected Friend Overrides Function Read(ByVal reader As GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then Return False
        GH_ModelData.Read(reader, "DimensionLineExtension", DimensionLineExtension)
        GH_ModelData.Read(reader, "ExtensionLineExtension", ExtensionLineExtension)
        GH_ModelData.Read(reader, "ExtensionLineOffset", ExtensionLineOffset)
        GH_ModelData.Read(reader, "BaselineSpacing", BaselineSpacing)
        GH_ModelData.Read(reader, "CentermarkSize", CentermarkSize)
        GH_ModelData.Read(reader, "CentermarkStyle", CentermarkStyle)
        GH_ModelData.Read(reader, "SuppressExtension1", SuppressExtension1)
        GH_ModelData.Read(reader, "SuppressExtension2", SuppressExtension2)
        GH_ModelData.Read(reader, "EnableFixedExtension", EnableFixedExtension)
        GH_ModelData.Read(reader, "FixedExtensionLength", FixedExtensionLength)
        GH_ModelData.Read(reader, "TextAngleType", TextAngleType)
        GH_ModelData.Read(reader, "TextOrientation", TextOrientation)
        GH_ModelData.Read(reader, "TextLocation", TextLocation)
        GH_ModelData.Read(reader, "RadialTextAngleType", RadialTextAngleType)
        GH_ModelData.Read(reader, "RadialTextOrientation", RadialTextOrientation)
        GH_ModelData.Read(reader, "RadialTextLocation", RadialTextLocation)
        GH_ModelData.Read(reader, "DecimalSeparator", DecimalSeparator)
        ' Reaching here always reports success; the individual key reads above do not affect the
        ' result.
        Return True
      End Function
    End Class

  End Class

End Namespace
