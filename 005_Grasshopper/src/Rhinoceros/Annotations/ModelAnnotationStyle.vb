' Wraps a Rhino DimensionStyle as Grasshopper model content: the nested Attributes class holds an
' optional dimension scale plus six optional settings groups (text, arrows, dimensions, units,
' leaders, tolerances). Attributes.From reads a DimensionStyle into those groups, and
' ToDimensionStyle writes them back. Attributes also supplies equality, hashing and archive
' reading and writing. The nested ModelContentEnabler pushes an instance into a RhinoDoc: it finds
' the style by id or name, or adds a new one, then modifies it and links user-block arrows to
' pushed block definitions. Widening operators convert between strings, Attributes, DimensionStyle
' and this type, and RenderItem draws a cached preview bitmap.
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Special
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Represents the annotation style of a document.
  ''' </summary>
  <TypeName("Model Annotation Style")>
  <TypeDescription("Rhino model annotations style")>
  Public NotInheritable Class ModelAnnotationStyle
    Inherits ModelComponentContent
    Implements IGH_BakeAwareData
#Region "properties"
    ''' <summary>
    ''' Represents the annotation style of a document.
    ''' </summary>
    Public NotInheritable Class Attributes
      Inherits ModelComponentContent.Attributes
      Implements IEquatable(Of Attributes)
      Implements Equivalence.IEquivatable(Of Attributes)
      'survey attributes that can vary from the default
      Public Overrides Function ToDetails() As String
        ' Builds a multi-line summary from the settings groups that are present. Each group's own
        ' detail lines are first joined into one string; groups that end up blank are dropped.
        Dim _details As New List(Of String)
        If TextSettings IsNot Nothing Then _details.Add(String.Join(Environment.NewLine, TextSettings.ToDetails))
        If DimensionSettings IsNot Nothing Then _details.Add(String.Join(Environment.NewLine, DimensionSettings.ToDetails))
        If ArrowSettings IsNot Nothing Then _details.Add(String.Join(Environment.NewLine, ArrowSettings.ToDetails))
        If UnitsSettings IsNot Nothing Then _details.Add(String.Join(Environment.NewLine, UnitsSettings.ToDetails))
        If LeaderSettings IsNot Nothing Then _details.Add(String.Join(Environment.NewLine, LeaderSettings.ToDetails))
        If ToleranceSettings IsNot Nothing Then _details.Add(String.Join(Environment.NewLine, ToleranceSettings.ToDetails))
        ' The two-space prefix goes on each group's combined string, so it lands before that
        ' group's first line. Groups are then separated by newlines.
        Dim _lines = _details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}")
        Return String.Join(Environment.NewLine, _lines)
      End Function

      ''' <summary>
      '''  gets or sets the scale of the dimension
      ''' </summary>
      Public Property DimensionScale As Double?

      ''' <summary>
      ''' Gets or sets text settings
      ''' </summary>
      Public Property TextSettings As AnnotationTextSettings

      ''' <summary>
      ''' Gets or sets arrow settings
      ''' </summary>
      Public Property ArrowSettings As AnnotationArrowSettings

      ''' <summary>
      ''' Gets or sets dimension Settings
      ''' </summary>
      Public Property DimensionSettings As AnnotationDimensionSettings

      ''' <summary>
      ''' Gets or sets units settings
      ''' </summary>
      Public Property UnitsSettings As AnnotationUnitsSettings

      ''' <summary>
      ''' Gets or sets the leader settings
      ''' </summary>
      Public Property LeaderSettings As AnnotationLeaderSettings

      ''' <summary>
      ''' Gets or sets tolerance settings
      ''' </summary>
      Public Property ToleranceSettings As AnnotationToleranceSettings

      ''' <summary>
      ''' Mixes the base hash with every field through the supplied comparer using XOR. Any field
      ''' that takes part in Equivalents must also appear here, or equal instances could hash
      ''' differently.
      ''' </summary>
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        Return MyBase.GetHashCode(comparer) _
            Xor comparer.GetHashCode(DimensionScale) _
            Xor comparer.GetHashCode(TextSettings) _
            Xor comparer.GetHashCode(ArrowSettings) _
            Xor comparer.GetHashCode(DimensionSettings) _
            Xor comparer.GetHashCode(UnitsSettings) _
            Xor comparer.GetHashCode(LeaderSettings) _
            Xor comparer.GetHashCode(ToleranceSettings)
      End Function

      ''' <summary>
      ''' Routes the structural-equality entry point through Equivalents, turning the plain
      ''' IEqualityComparer into an equivalence comparer. A non-Attributes argument arrives as
      ''' Nothing because of TryCast.
      ''' </summary>
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        Return Equivalents(TryCast(other, Attributes), Equivalence.EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      ''' <summary>
      ''' Typed equality uses the default equivalence, unlike the Equivatable entry point, which
      ''' lets the caller pick the comparer.
      ''' </summary>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, Equivalence.EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <summary>
      ''' Compares the base attributes first, then each field in a fixed order, and returns False at
      ''' the first mismatch. The comparer decides how strict the match is; SubPushContent relies on
      ''' this, choosing default or alike equivalence.
      ''' </summary>
      Friend Overloads Function Equivalents(other As Attributes, comparer As Equivalence.IEquivalenceComparer) As Boolean
        ' Checking the base first means a name or user-text mismatch returns before any settings
        ' group is compared.
        If Not MyBase.Equivalents(other, comparer) Then Return False
        If Not comparer.Equivalents(Me.DimensionScale, other.DimensionScale) Then Return False
        If Not comparer.Equivalents(Me.TextSettings, other.TextSettings) Then Return False
        If Not comparer.Equivalents(Me.ArrowSettings, other.ArrowSettings) Then Return False
        If Not comparer.Equivalents(Me.DimensionSettings, other.DimensionSettings) Then Return False
        If Not comparer.Equivalents(Me.UnitsSettings, other.UnitsSettings) Then Return False
        If Not comparer.Equivalents(Me.LeaderSettings, other.LeaderSettings) Then Return False
        If Not comparer.Equivalents(Me.ToleranceSettings, other.ToleranceSettings) Then Return False

        ' Reached only when the base and all seven fields matched under the given comparer.
        Return True
      End Function

      ''' <summary>
      ''' Explicit interface implementation that forwards to Equivalents, so both interfaces share
      ''' one comparison path.
      ''' </summary>
      Private Function Equivatable_Equivalents(other As Attributes, comparer As Equivalence.IEquivalenceComparer) As Boolean Implements Equivalence.IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function

      ''' <summary>
      '''	  Writes the contents of the Current ModelComponent to the provided Grasshopper Writer class.
      ''' </summary>
      ''' <param name="writer"></param>
      ''' <returns></returns>
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' Base data is written first; if that fails, none of the style fields are written. Each
        ' key string below must match the one used in ReadData, or saved values will not be found
        ' when read back.
        If Not MyBase.WriteData(writer) Then Return False
        ' Keys are written in this order, but ReadData looks each one up by name, so the order of
        ' these calls does not have to match ReadData.
        ModelData.Write(writer, "DimensionScale", Me.DimensionScale)
        ModelData.Write(writer, "TextSettings", Me.TextSettings)
        ModelData.Write(writer, "DimensionSettings", Me.DimensionSettings)
        ModelData.Write(writer, "ArrowSettings", Me.ArrowSettings)
        ModelData.Write(writer, "UnitsSettings", Me.UnitsSettings)
        ModelData.Write(writer, "LeaderSettings", Me.LeaderSettings)
        ModelData.Write(writer, "ToleranceSettings", Me.ToleranceSettings)
        Return True
      End Function

      ''' <summary>
      ''' Reads the contents of the Current ModelComponent from the provided Grasshopper Reader class.
      ''' </summary>
      ''' <param name="reader"></param>
      ''' <returns></returns>
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        ' Mirrors WriteData key for key. Renaming a key here without renaming it there, or the
        ' reverse, loses that value when reading existing archives.
        If Not MyBase.ReadData(reader) Then Return False
        ModelData.Read(reader, "DimensionScale", Me.DimensionScale)
        ModelData.Read(reader, "TextSettings", Me.TextSettings)
        ModelData.Read(reader, "DimensionSettings", Me.DimensionSettings)
        ModelData.Read(reader, "ArrowSettings", Me.ArrowSettings)
        ModelData.Read(reader, "UnitsSettings", Me.UnitsSettings)
        ModelData.Read(reader, "LeaderSettings", Me.LeaderSettings)
        ModelData.Read(reader, "ToleranceSettings", Me.ToleranceSettings)
        Return True
      End Function

      ''' <summary>
      ''' Wraps these attributes in a new ModelAnnotationStyle so callers holding only attributes
      ''' can get the model data object.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ModelAnnotationStyle(Me)
      End Function

      ''' <summary>
      ''' Lets a bare name be used where Attributes is expected. Only Path is set; all settings
      ''' groups stay Nothing. A Nothing string gives Nothing instead of an unnamed instance.
      ''' </summary>
      Public Shared Widening Operator CType(ByVal path As String) As Attributes
        If path Is Nothing Then Return Nothing
        Return New Attributes() With {.Path = path}
      End Operator

      Friend Shared Function From(annotation As AnnotationBase, Optional document As RhinoDoc = Nothing) As Attributes
        ' Captures only what an annotation overrides on top of its dimension style. The Name field
        ' is always excluded, so Path and UserText come back Nothing. For example, an annotation
        ' that overrides only TextHeight yields attributes whose TextSettings holds just
        ' TextHeight, while every other group collapses to Nothing.
        Return From(annotation.DimensionStyle, Function(x) x <> DimensionStyle.Field.Name AndAlso annotation.IsPropertyOverridden(x), document)
      End Function

      ''' <summary>
      ''' Captures every field of the style; the predicate accepts every field, so Path and UserText
      ''' are filled as well.
      ''' </summary>
      Friend Shared Function From(style As DimensionStyle, Optional document As RhinoDoc = Nothing) As Attributes
        Return From(style, Function(x) True, document)
      End Function
      ''' <summary>
      ''' Shared worker for both From overloads. For each DimensionStyle field, the predicate
      ''' chooses between copying the style's value and leaving the attribute unset (Nothing or an
      ''' empty nullable). Unset values let a group report IsEmpty so it can be dropped.
      ''' </summary>
      Private Shared Function From(ByVal dimStyle As DimensionStyle, predicate As Predicate(Of DimensionStyle.Field), document As RhinoDoc) As Attributes
        If dimStyle Is Nothing Then Return Nothing
        ' The style's own document wins. The passed document is only a fallback for detached
        ' styles, and AnnotationArrow.From uses it to resolve arrow block ids.
        document = If(dimStyle.Document, document)
        ' The text group. Each nullable stays empty when its field is filtered out, so IsEmpty can
        ' tell "not captured" apart from a real value such as zero.
        Dim _textSettings As AnnotationTextSettings = New AnnotationTextSettings.Attributes() With {
              .Font = If(predicate(DimensionStyle.Field.Font), dimStyle.Font, Nothing),
              .TextHeight = If(predicate(DimensionStyle.Field.TextHeight), dimStyle.TextHeight, New Double?()),
              .TextGap = If(predicate(DimensionStyle.Field.TextGap), dimStyle.TextGap, New Double?()),
              .DrawTextMask = If(predicate(DimensionStyle.Field.DrawTextMask), dimStyle.DrawTextMask, New Boolean?()),
              .MaskFrame = If(predicate(DimensionStyle.Field.MaskFrameType), dimStyle.MaskFrameType, New DimensionStyle.MaskFrame?()),
              .MaskColorSource = If(predicate(DimensionStyle.Field.MaskColorSource), dimStyle.MaskColorSource, New DimensionStyle.MaskType?()),
              .MaskColor = If(predicate(DimensionStyle.Field.MaskColor), dimStyle.MaskColor, New Color?()),
              .MaskOffset = If(predicate(DimensionStyle.Field.MaskOffset), dimStyle.MaskOffset, New Double?()),
              .FitText = If(predicate(DimensionStyle.Field.FitText), dimStyle.FitText, New DimensionStyle.TextFit?()),
              .TextOrientation = If(predicate(DimensionStyle.Field.TextOrientation), dimStyle.TextOrientation, New TextOrientation?()),
              .TextVerticalAlignment = If(predicate(DimensionStyle.Field.TextVerticalAlignment), dimStyle.TextVerticalAlignment, New TextVerticalAlignment?()),
              .TextHorizontalAlignment = If(predicate(DimensionStyle.Field.TextHorizontalAlignment), dimStyle.TextHorizontalAlignment, New TextHorizontalAlignment?()),
              .DrawForward = If(predicate(DimensionStyle.Field.DrawForward), dimStyle.DrawForward, New Boolean?()),
              .UseKerning = If(predicate(DimensionStyle.Field.UseKerning), dimStyle.UseKerning, New Boolean?()),
              .LineSpaceScale = If(predicate(DimensionStyle.Field.LineSpaceScale), dimStyle.LineSpaceScale, New Double?())
              }
        ' An empty group is stored as Nothing rather than as an object with no values. ToDetails,
        ' ToDimensionStyle and GetReferences all test for Nothing to skip a group.
        If _textSettings.IsEmpty Then _textSettings = Nothing
        ' Arrow types and block ids are combined into AnnotationArrow values through the document,
        ' so a user-block arrow carries its block definition instead of a raw id.
        Dim _arrowSettings As AnnotationArrowSettings = New AnnotationArrowSettings.Attributes() With {
              .Arrow1 = If(predicate(DimensionStyle.Field.ArrowType1), AnnotationArrow.From(dimStyle.ArrowType1, dimStyle.ArrowBlockId1, document), Nothing),
              .Arrow2 = If(predicate(DimensionStyle.Field.ArrowType2), AnnotationArrow.From(dimStyle.ArrowType2, dimStyle.ArrowBlockId2, document), Nothing),
              .ArrowSize = If(predicate(DimensionStyle.Field.ArrowLength), dimStyle.ArrowLength, New Double?()),
              .DimensionInline = If(predicate(DimensionStyle.Field.ForceDimensionLineBetweenExtensionLines), dimStyle.ForceDimensionLineBetweenExtensionLines, New Boolean?()),
              .FitArrow = If(predicate(DimensionStyle.Field.FitArrow), dimStyle.FitArrow, New DimensionStyle.ArrowFit?()),
              .LeaderArrow = If(predicate(DimensionStyle.Field.LeaderArrowType), AnnotationArrow.From(dimStyle.LeaderArrowType, dimStyle.LeaderArrowBlockId, document), Nothing),
              .LeaderArrowSize = If(predicate(DimensionStyle.Field.LeaderArrowLength), dimStyle.LeaderArrowLength, New Double?()),
              .ClippingArrow1 = If(predicate(DimensionStyle.Field.ClippingArrowType1), CType(dimStyle.ClippingArrowType1, ClippingArrow), Nothing),
              .ClippingArrow2 = If(predicate(DimensionStyle.Field.ClippingArrowType2), CType(dimStyle.ClippingArrowType2, ClippingArrow), Nothing),
              .ClippingArrowSize = If(predicate(DimensionStyle.Field.ClippingArrowLength), dimStyle.ClippingArrowLength, New Double?())
              }
        ' Same collapse-to-Nothing rule as the text group.
        If _arrowSettings.IsEmpty Then _arrowSettings = Nothing
        ' The dimension group maps the style's Dim* and extension-line fields onto shorter
        ' attribute names; for example, FixedExtensionOn becomes FixedExtension.
        Dim _dimensionSettings As AnnotationDimensionSettings = New AnnotationDimensionSettings.Attributes() With {.TextOrientation = If(predicate(DimensionStyle.Field.DimTextOrientation), dimStyle.DimTextOrientation, New TextOrientation?()), .TextAngleType = If(predicate(DimensionStyle.Field.DimTextAngleType), dimStyle.DimTextAngleType, New DimensionStyle.LeaderContentAngleStyle?()), .TextLocation = If(predicate(DimensionStyle.Field.DimTextLocation), dimStyle.DimTextLocation, New DimensionStyle.TextLocation?()), .RadialTextOrientation = If(predicate(DimensionStyle.Field.DimRadialTextOrientation), dimStyle.DimRadialTextOrientation, New TextOrientation?()), .RadialTextAngleType = If(predicate(DimensionStyle.Field.DimRadialTextAngleType), dimStyle.DimRadialTextAngleType, New DimensionStyle.LeaderContentAngleStyle?()), .RadialTextLocation = If(predicate(DimensionStyle.Field.DimRadialTextLocation), dimStyle.DimRadialTextLocation, New DimensionStyle.TextLocation?()), .DimensionLineExtension = If(predicate(DimensionStyle.Field.DimensionLineExtension), dimStyle.DimensionLineExtension, New Double?()), .ExtensionLineExtension = If(predicate(DimensionStyle.Field.ExtensionLineExtension), dimStyle.ExtensionLineExtension, New Double?()), .ExtensionLineOffset = If(predicate(DimensionStyle.Field.ExtensionLineOffset), dimStyle.ExtensionLineOffset, New Double?()), .FixedExtension = If(predicate(DimensionStyle.Field.FixedExtensionOn), dimStyle.FixedExtensionOn, New Boolean?()), .FixedExtensionLength = If(predicate(DimensionStyle.Field.FixedExtensionLength), dimStyle.FixedExtensionLength, New Double?()), .SuppressExtension1 = If(predicate(DimensionStyle.Field.SuppressExtension1), dimStyle.SuppressExtension1, New Boolean?()), .SuppressExtension2 = If(predicate(DimensionStyle.Field.SuppressExtension2), dimStyle.SuppressExtension2, New Boolean?()), .BaselineSpacing = If(predicate(DimensionStyle.Field.BaselineSpacing), dimStyle.BaselineSpacing, New Double?()), .CentermarkSize = If(predicate(DimensionStyle.Field.CentermarkSize), dimStyle.CentermarkSize, New Double?()), .CentermarkStyle = If(predicate(DimensionStyle.Field.CentermarkSize), dimStyle.CenterMarkType, New DimensionStyle.CenterMarkStyle?()), .DecimalSeparator = If(predicate(DimensionStyle.Field.DecimalSeparator), dimStyle.DecimalSeparator, New Char?())}
        ' Same collapse-to-Nothing rule.
        If _dimensionSettings.IsEmpty Then _dimensionSettings = Nothing
        ' The units group covers length and angle display, resolution, roundoff, prefix, suffix
        ' and zero suppression. Prefix and Suffix are strings, so they fall back to Nothing
        ' instead of an empty nullable.
        Dim _unitsSettings As AnnotationUnitsSettings = New AnnotationUnitsSettings.Attributes() With {
              .LengthDisplay = If(predicate(DimensionStyle.Field.DimensionLengthDisplay), dimStyle.DimensionLengthDisplay, New DimensionStyle.LengthDisplay?()),
              .LengthFactor = If(predicate(DimensionStyle.Field.LengthFactor), dimStyle.LengthFactor, New Double?()),
              .LengthResolution = If(predicate(DimensionStyle.Field.LengthResolution), dimStyle.LengthResolution, New Integer?()),
              .LengthRoundoff = If(predicate(DimensionStyle.Field.Roundoff), dimStyle.Roundoff, New Double?()),
              .LengthPrefix = If(predicate(DimensionStyle.Field.Prefix), dimStyle.Prefix, Nothing),
              .LengthSuffix = If(predicate(DimensionStyle.Field.Suffix), dimStyle.Suffix, Nothing),
              .LengthZeroSuppression = If(predicate(DimensionStyle.Field.ZeroSuppress), dimStyle.ZeroSuppress, New DimensionStyle.ZeroSuppression?()),
              .StackFractionFormat = If(predicate(DimensionStyle.Field.StackFractionFormat), dimStyle.StackFractionFormat, New DimensionStyle.StackDisplayFormat?()),
              .StackHeightScale = If(predicate(DimensionStyle.Field.StackHeightScale), dimStyle.StackHeightScale, New Double?()),
              .AngleFormat = If(predicate(DimensionStyle.Field.AngleFormat), dimStyle.AngleFormat, New DimensionStyle.AngleDisplayFormat?()),
              .AngleResolution = If(predicate(DimensionStyle.Field.AngleResolution), dimStyle.AngleResolution, New Integer?()),
              .AngleRoundoff = If(predicate(DimensionStyle.Field.AngularRoundoff), dimStyle.AngularRoundoff, New Double?()),
              .AngleZeroSuppression = If(predicate(DimensionStyle.Field.AngleZeroSuppress), dimStyle.AngleZeroSuppress, New DimensionStyle.ZeroSuppression?())
        }
        ' Same collapse-to-Nothing rule.
        If _unitsSettings.IsEmpty Then _unitsSettings = Nothing
        ' The leader group reads the Leader* fields of the style.
        Dim _leaderSettings As AnnotationLeaderSettings = New AnnotationLeaderSettings.Attributes() With {
              .CurveType = If(predicate(DimensionStyle.Field.LeaderCurveType), dimStyle.LeaderCurveType, New DimensionStyle.LeaderCurveStyle?()),
              .HasLanding = If(predicate(DimensionStyle.Field.LeaderHasLanding), dimStyle.LeaderHasLanding, New Boolean?()),
              .LandingLength = If(predicate(DimensionStyle.Field.LeaderLandingLength), dimStyle.LeaderLandingLength, New Double?()),
              .TextOrientation = If(predicate(DimensionStyle.Field.LeaderTextOrientation), dimStyle.LeaderTextOrientation, New TextOrientation?()),
              .TextHorizontalAlignment = If(predicate(DimensionStyle.Field.LeaderTextHorizontalAlignment), dimStyle.LeaderTextHorizontalAlignment, New TextHorizontalAlignment?()),
              .TextVerticalAlignment = If(predicate(DimensionStyle.Field.LeaderTextVerticalAlignment), dimStyle.LeaderTextVerticalAlignment, New TextVerticalAlignment?()),
              .ContentAngleType = If(predicate(DimensionStyle.Field.LeaderContentAngleType), dimStyle.LeaderContentAngleType, New DimensionStyle.LeaderContentAngleStyle?())
        }
        ' Same collapse-to-Nothing rule.
        If _leaderSettings.IsEmpty Then _leaderSettings = Nothing
        ' The tolerance group reads the format, resolution, bounds and height scale of the style.
        Dim _toleranceSettings As AnnotationToleranceSettings = New AnnotationToleranceSettings.Attributes() With {
              .ToleranceFormat = If(predicate(DimensionStyle.Field.ToleranceFormat), dimStyle.ToleranceFormat, New DimensionStyle.ToleranceDisplayFormat?()),
              .ToleranceResolution = If(predicate(DimensionStyle.Field.ToleranceResolution), dimStyle.ToleranceResolution, New Integer?()),
              .AlternateToleranceResolution = If(predicate(DimensionStyle.Field.AlternateToleranceResolution), dimStyle.AlternateToleranceResolution, New Integer?()),
              .ToleranceUpperValue = If(predicate(DimensionStyle.Field.ToleranceUpperValue), dimStyle.ToleranceUpperValue, New Double?()),
              .ToleranceLowerValue = If(predicate(DimensionStyle.Field.ToleranceLowerValue), dimStyle.ToleranceLowerValue, New Double?()),
              .ToleranceHeightScale = If(predicate(DimensionStyle.Field.ToleranceHeightScale), dimStyle.ToleranceHeightScale, New Double?())
        }
        ' Same collapse-to-Nothing rule.
        If _toleranceSettings.IsEmpty Then _toleranceSettings = Nothing
        ' The Name field gates both Path and UserText. A style with no user strings gets
        ' ModelUserText.Empty instead of an empty copy.
        Return New Attributes() With {
              ._Path = If(predicate(DimensionStyle.Field.Name), ModelContentName.From(dimStyle), Nothing),
              .UserText = If(predicate(DimensionStyle.Field.Name), If(dimStyle.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(dimStyle.GetUserStrings)), Nothing),
              .DimensionScale = If(predicate(DimensionStyle.Field.DimensionScale), dimStyle.DimensionScale, New Double?()),
              .TextSettings = _textSettings,
              .ArrowSettings = _arrowSettings,
              .DimensionSettings = _dimensionSettings,
              .UnitsSettings = _unitsSettings,
              .LeaderSettings = _leaderSettings,
              .ToleranceSettings = _toleranceSettings
        }
      End Function
    End Class

    ''' <summary>
    ''' Returns a clone so callers can edit the result without changing this instance's attributes.
    ''' </summary>
    Public Overloads Function ToAttributes() As Attributes
      Return CType(Me.Attribs.Clone, Attributes)
    End Function

    ''' <summary>
    ''' Shadows the base property with the concrete Attributes type. Every typed accessor below goes
    ''' through this cast.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' The shared empty Attributes instance serves as the default for all styles of this type.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' This and the following read-only properties forward to the current attributes. Each can
    ''' return Nothing when that part was not captured.
    ''' </summary>
    Public ReadOnly Property DimensionScale As Double?
      Get
        Return Attribs.DimensionScale
      End Get
    End Property

    ''' <summary>
    ''' Nothing when no text field was captured.
    ''' </summary>
    Public ReadOnly Property TextSettings As AnnotationTextSettings
      Get
        Return Attribs.TextSettings
      End Get
    End Property

    ''' <summary>
    ''' Nothing when no arrow field was captured.
    ''' </summary>
    Public ReadOnly Property ArrowSettings As AnnotationArrowSettings
      Get
        Return Attribs.ArrowSettings
      End Get
    End Property

    ''' <summary>
    ''' Nothing when no dimension field was captured.
    ''' </summary>
    Public ReadOnly Property DimensionSettings As AnnotationDimensionSettings
      Get
        Return Attribs.DimensionSettings
      End Get
    End Property

    ''' <summary>
    ''' Nothing when no units field was captured.
    ''' </summary>
    Public ReadOnly Property UnitsSettings As AnnotationUnitsSettings
      Get
        Return Attribs.UnitsSettings
      End Get
    End Property

    ''' <summary>
    ''' Nothing when no leader field was captured.
    ''' </summary>
    Public ReadOnly Property LeaderSettings As AnnotationLeaderSettings
      Get
        Return Attribs.LeaderSettings
      End Get
    End Property

    ''' <summary>
    ''' Nothing when no tolerance field was captured.
    ''' </summary>
    Public ReadOnly Property ToleranceSettings As AnnotationToleranceSettings
      Get
        Return Attribs.ToleranceSettings
      End Get
    End Property

    ''' <summary>
    ''' Creates an empty instance of <see cref="Attributes"/>.
    ''' </summary>
    Public Sub New()
      ' Starts from the shared default attributes.
      MyBase.New(_DefaultAttribs)
    End Sub

    ''' <summary>
    ''' Represents the annotation style of a Model.
    ''' </summary>
    Public Sub New(attributes As Attributes)
      ' Uses the given attributes as the content.
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Copy constructor
    ''' </summary>
    Public Sub New(dimStyle As DimensionStyle)
      ' Captures every field of the style, including its name and user strings, through the
      ' all-fields From overload.
      MyBase.New(Attributes.From(dimStyle))
    End Sub

    ''' <summary>
    ''' Creates a Model Annotation Style by copying default values directly from the associated RhinoDoc.
    ''' </summary>
    ''' 
    ''' <param name="id">The Reference ID of the new Model Annotation Style.</param>
    Public Sub New(id As Guid)
      ' Pairs the default attributes with the given reference id.
      MyBase.New(_DefaultAttribs, id)
    End Sub

#End Region

    ''' <summary>
    ''' Returns Nothing for a negative index, a missing document or an index at or past the table's
    ''' count.
    ''' </summary>
    Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As ModelAnnotationStyle
      If index < 0 Then Return Nothing
      If document IsNot Nothing AndAlso index < document.DimStyles.Count Then
        ' The table returns a DimensionStyle, which the widening operator further down converts.
        ' That operator resolves document styles through the model manifest and throws
        ' InvalidCastException when the id is not found there.
        Return document.DimStyles(index)
      End If
      Return Nothing
    End Function

#Region "default values"
    ''' <summary>
    ''' Must be declared before Default and Unset, because shared fields are initialized in textual
    ''' order and the constructors read it.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()
    ''' <summary>
    ''' A named "Default" instance with a fixed runtime id. Unset refers to this same object.
    ''' </summary>
    Friend Shared ReadOnly Property [Default] As ModelAnnotationStyle = New ModelAnnotationStyle(New Attributes() With {.RuntimeId = New Guid("{25b90869-0022-4e04-b498-98b4175f65fd}"), .Path = "Default"})
    ''' <summary>
    ''' Relies on Default already being initialized, which the declaration order above guarantees.
    ''' </summary>
    Public Shared ReadOnly Property [Unset] As ModelAnnotationStyle = [Default]
#End Region

    ''' <summary>
    ''' Marks every DimensionStyle field as overridden on the target, skipping fields with enum
    ''' values up to 2 and value 122. The same target is returned so calls can be chained.
    ''' </summary>
    Friend Shared Function FieldsOverrideAll(target As DimensionStyle) As DimensionStyle
      ' Iterates every value of the Field enum, so fields added to the enum later are included
      ' without changes here.
      For Each field As DimensionStyle.Field In GetType(DimensionStyle.Field).GetEnumValues
        'exclude uninteresting field
        If field <= 2 OrElse field = 122 Then Continue For
        ' Only the override flag is set here; field values are left as they are.
        target.SetFieldOverride(field)
      Next
      Return target
    End Function

    ''' <summary>
    ''' Copies each field the predicate accepts from source to target and marks it as overridden on
    ''' the target. The same exclusions as FieldsOverrideAll apply. The target is returned for
    ''' chaining.
    ''' </summary>
    Friend Shared Function FieldsCopy(source As DimensionStyle, target As DimensionStyle, predicate As Predicate(Of DimensionStyle.Field)) As DimensionStyle
      For Each field As DimensionStyle.Field In GetType(DimensionStyle.Field).GetEnumValues
        'exclude uninteresting field
        If field <= 2 OrElse field = 122 Then Continue For

        ' A field rejected by the predicate is neither copied nor marked as overridden.
        If Not predicate(field) Then Continue For
        ' Maps each Field value to its property. A field without a Case here copies no value but
        ' is still marked overridden below.
        Select Case field
          Case DimensionStyle.Field.ExtensionLineExtension
            target.ExtensionLineExtension = source.ExtensionLineExtension
          Case DimensionStyle.Field.ExtensionLineOffset
            target.ExtensionLineOffset = source.ExtensionLineOffset
          Case DimensionStyle.Field.ArrowLength
            target.ArrowLength = source.ArrowLength
          Case DimensionStyle.Field.LeaderArrowLength
            target.LeaderArrowLength = source.LeaderArrowLength
          Case DimensionStyle.Field.ClippingArrowLength
            target.ClippingArrowLength = source.ClippingArrowLength
          Case DimensionStyle.Field.CentermarkSize
            target.CentermarkSize = source.CentermarkSize
          Case DimensionStyle.Field.TextGap
            target.TextGap = source.TextGap
          Case DimensionStyle.Field.TextHeight
            target.TextHeight = source.TextHeight
          Case DimensionStyle.Field.DimTextLocation
            target.DimTextLocation = source.DimTextLocation
          Case DimensionStyle.Field.MaskFrameType
            target.MaskFrameType = source.MaskFrameType
          Case DimensionStyle.Field.LengthResolution
            target.LengthResolution = source.LengthResolution
          Case DimensionStyle.Field.AngleFormat
            target.AngleFormat = source.AngleFormat
          Case DimensionStyle.Field.AngleResolution
            target.AngleResolution = source.AngleResolution
          Case DimensionStyle.Field.AlternateLengthFactor
            target.AlternateLengthFactor = source.AlternateLengthFactor
          Case DimensionStyle.Field.Font
            target.Font = source.Font
          Case DimensionStyle.Field.LengthFactor
            target.LengthFactor = source.LengthFactor
          Case DimensionStyle.Field.AlternateUnitsDisplay
            target.AlternateUnitsDisplay = source.AlternateUnitsDisplay
          Case DimensionStyle.Field.AlternateLengthResolution
            target.AlternateLengthResolution = source.AlternateLengthResolution
          Case DimensionStyle.Field.Prefix
            target.Prefix = source.Prefix
          Case DimensionStyle.Field.Suffix
            target.Suffix = source.Suffix
          Case DimensionStyle.Field.AlternatePrefix
            target.AlternatePrefix = source.AlternatePrefix
          Case DimensionStyle.Field.AlternateSuffix
            target.AlternateSuffix = source.AlternateSuffix
          Case DimensionStyle.Field.DimensionLineExtension
            target.DimensionLineExtension = source.DimensionLineExtension
          Case DimensionStyle.Field.SuppressExtension1
            target.SuppressExtension1 = source.SuppressExtension1
          Case DimensionStyle.Field.SuppressExtension2
            target.SuppressExtension2 = source.SuppressExtension2
          Case DimensionStyle.Field.ToleranceFormat
            target.ToleranceFormat = source.ToleranceFormat
          Case DimensionStyle.Field.ToleranceResolution
            target.ToleranceResolution = source.ToleranceResolution
          Case DimensionStyle.Field.ToleranceUpperValue
            target.ToleranceUpperValue = source.ToleranceUpperValue
          Case DimensionStyle.Field.ToleranceLowerValue
            target.ToleranceLowerValue = source.ToleranceLowerValue
          Case DimensionStyle.Field.AlternateToleranceResolution
            target.AlternateToleranceResolution = source.AlternateToleranceResolution
          Case DimensionStyle.Field.ToleranceHeightScale
            target.ToleranceHeightScale = source.ToleranceHeightScale
          Case DimensionStyle.Field.BaselineSpacing
            target.BaselineSpacing = source.BaselineSpacing
          Case DimensionStyle.Field.DrawTextMask
            target.DrawTextMask = source.DrawTextMask
          Case DimensionStyle.Field.MaskColorSource
            target.MaskColorSource = source.MaskColorSource
          Case DimensionStyle.Field.MaskColor
            target.MaskColor = source.MaskColor
          Case DimensionStyle.Field.MaskOffset
            target.MaskOffset = source.MaskOffset
          Case DimensionStyle.Field.DimensionScale
            target.DimensionScale = source.DimensionScale
          Case DimensionStyle.Field.FixedExtensionLength
            target.FixedExtensionLength = source.FixedExtensionLength
          Case DimensionStyle.Field.FixedExtensionOn
            target.FixedExtensionOn = source.FixedExtensionOn
          Case DimensionStyle.Field.TextRotation
            target.TextRotation = source.TextRotation
          Case DimensionStyle.Field.SuppressArrow1
            target.SuppressArrow1 = source.SuppressArrow1
          Case DimensionStyle.Field.SuppressArrow2
            target.SuppressArrow2 = source.SuppressArrow2
          Case DimensionStyle.Field.TextMoveLeader
            target.TextMoveLeader = source.TextMoveLeader
          Case DimensionStyle.Field.ArcLengthSymbol
            target.ArcLengthSymbol = source.ArcLengthSymbol
          Case DimensionStyle.Field.StackHeightScale
            target.StackHeightScale = source.StackHeightScale
          Case DimensionStyle.Field.StackFractionFormat
            target.StackFractionFormat = source.StackFractionFormat
          Case DimensionStyle.Field.AlternateRoundoff
            target.AlternateRoundoff = source.AlternateRoundoff
          Case DimensionStyle.Field.Roundoff
            target.Roundoff = source.Roundoff
          Case DimensionStyle.Field.AngularRoundoff
            target.AngularRoundoff = source.AngularRoundoff
          Case DimensionStyle.Field.AlternateZeroSuppress
            target.AlternateZeroSuppress = source.AlternateZeroSuppress
          Case DimensionStyle.Field.AngleZeroSuppress
            target.AngleZeroSuppress = source.AngleZeroSuppress
          Case DimensionStyle.Field.ZeroSuppress
            target.ZeroSuppress = source.ZeroSuppress
          Case DimensionStyle.Field.AlternateBelowLine
            target.AlternateBelowLine = source.AlternateBelowLine
          Case DimensionStyle.Field.ArrowType1
            target.ArrowType1 = source.ArrowType1
          Case DimensionStyle.Field.ArrowType2
            target.ArrowType2 = source.ArrowType2
          Case DimensionStyle.Field.LeaderArrowType
            target.LeaderArrowType = source.LeaderArrowType
          Case DimensionStyle.Field.ClippingArrowType1
            target.ClippingArrowType1 = source.ClippingArrowType1
          Case DimensionStyle.Field.ClippingArrowType2
            target.ClippingArrowType2 = source.ClippingArrowType2
          Case DimensionStyle.Field.ArrowBlockId1
            target.ArrowBlockId1 = source.ArrowBlockId1
          Case DimensionStyle.Field.ArrowBlockId2
            target.ArrowBlockId2 = source.ArrowBlockId2
          Case DimensionStyle.Field.LeaderArrowBlockId
            target.LeaderArrowBlockId = source.LeaderArrowBlockId
          Case DimensionStyle.Field.DimRadialTextLocation
            target.DimRadialTextLocation = source.DimRadialTextLocation
          Case DimensionStyle.Field.TextVerticalAlignment
            target.TextVerticalAlignment = source.TextVerticalAlignment
          Case DimensionStyle.Field.LeaderTextVerticalAlignment
            target.LeaderTextVerticalAlignment = source.LeaderTextVerticalAlignment
          Case DimensionStyle.Field.LeaderContentAngleStyle
            target.LeaderContentAngleType = source.LeaderContentAngleType
          Case DimensionStyle.Field.LeaderCurveType
            target.LeaderCurveType = source.LeaderCurveType
          Case DimensionStyle.Field.LeaderContentAngleType
            target.LeaderContentAngleType = source.LeaderContentAngleType
          Case DimensionStyle.Field.LeaderHasLanding
            target.LeaderHasLanding = source.LeaderHasLanding
          Case DimensionStyle.Field.LeaderLandingLength
            target.LeaderLandingLength = source.LeaderLandingLength
          Case DimensionStyle.Field.CenterMarkType
            target.CenterMarkType = source.CenterMarkType
          Case DimensionStyle.Field.TextHorizontalAlignment
            target.TextHorizontalAlignment = source.TextHorizontalAlignment
          Case DimensionStyle.Field.LeaderTextHorizontalAlignment
            target.LeaderTextHorizontalAlignment = source.LeaderTextHorizontalAlignment
          Case DimensionStyle.Field.DrawForward
            target.DrawForward = source.DrawForward
          Case DimensionStyle.Field.TextOrientation
            target.TextOrientation = source.TextOrientation
          Case DimensionStyle.Field.LeaderTextOrientation
            target.LeaderTextOrientation = source.LeaderTextOrientation
          Case DimensionStyle.Field.DimTextOrientation
            target.DimTextOrientation = source.DimTextOrientation
          Case DimensionStyle.Field.DimRadialTextOrientation
            target.DimRadialTextOrientation = source.DimRadialTextOrientation
          Case DimensionStyle.Field.DimTextAngleType
            target.DimTextAngleType = source.DimTextAngleType
          Case DimensionStyle.Field.DimRadialTextAngleType
            target.DimRadialTextAngleType = source.DimRadialTextAngleType
          Case DimensionStyle.Field.TextUnderlined
            target.TextUnderlined = source.TextUnderlined
          Case DimensionStyle.Field.DimensionLengthDisplay
            target.DimensionLengthDisplay = source.DimensionLengthDisplay
          Case DimensionStyle.Field.AlternateDimensionLengthDisplay
            target.AlternateDimensionLengthDisplay = source.AlternateDimensionLengthDisplay
          Case DimensionStyle.Field.ForceDimensionLineBetweenExtensionLines
            target.ForceDimensionLineBetweenExtensionLines = source.ForceDimensionLineBetweenExtensionLines
          Case DimensionStyle.Field.FitArrow
            target.FitArrow = source.FitArrow
          Case DimensionStyle.Field.FitText
            target.FitText = source.FitText
          Case DimensionStyle.Field.DecimalSeparator
            target.DecimalSeparator = source.DecimalSeparator
          Case DimensionStyle.Field.UseKerning
            target.UseKerning = source.UseKerning
          Case DimensionStyle.Field.LineSpaceScale
            target.LineSpaceScale = source.LineSpaceScale
        End Select
        ' The override flag is set after the copy, for every field that passed the predicate.
        target.SetFieldOverride(field)
      Next
      Return target

    End Function

    ''' <summary>
    ''' Nothing maps to Nothing; other attributes are wrapped in a new instance.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal attributes As Attributes) As ModelAnnotationStyle
      If attributes Is Nothing Then Return Nothing
      Return New ModelAnnotationStyle(attributes)
    End Operator
    ''' <summary>
    ''' Chains the string-to-Attributes conversion, so a Nothing string yields Nothing and any other
    ''' string yields a style carrying only that name.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal path As String) As ModelAnnotationStyle
      Return CType(CType(path, Attributes), ModelAnnotationStyle)
    End Operator

    ''' <summary>
    ''' Converts a document style into model content. Deleted styles and styles from a reference
    ''' model (a nonzero serial number) give Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal style As DimensionStyle) As ModelAnnotationStyle
      If style Is Nothing Then Return Nothing
      If style.IsDeleted Then Return Nothing
      If style.ReferenceModelSerialNumber <> 0 Then Return Nothing
      Dim document = style.Document
      ' A detached style is read whole through From. System components keep their own id as
      ' runtime id, so they stay identifiable without a document.
      If document Is Nothing Then
        Dim styleAttributes = Attributes.From(style)
        If style.IsSystemComponent Then styleAttributes.RuntimeId = style.Id
        Return styleAttributes
      End If
      Dim ref As ModelAnnotationStyle = Nothing
      ' A style that lives in a document must already be registered in the model manifest; that
      ' registered reference is returned instead of a new copy.
      If ModelManifest.TryGetReference(document, style.Id, ref) Then Return ref
      Throw New InvalidCastException($"{style.Id} not found")
    End Operator

    ''' <summary>
    ''' Writes the attributes into a DimensionStyle. With no target, a new style is created, and
    ''' that requires a name: an unnamed style without a target returns Nothing. With a target, only
    ''' values that are set overwrite the target's fields.
    ''' </summary>
    Friend Function ToDimensionStyle(Optional target As DimensionStyle = Nothing) As DimensionStyle
      Dim attributes = Me.Attribs
      If attributes Is Nothing Then Return Nothing
      If target Is Nothing AndAlso attributes.Path.IsDefaultOrEmpty Then Return Nothing
      If target Is Nothing Then
        ' A freshly created style takes its id from the Unset instance.
        target = New DimensionStyle() With {.Id = Unset.Id.Value}
      End If
      ' The name is written only when Path is not the default value; an existing target keeps its
      ' own name otherwise.
      If Not attributes.Path.IsDefault Then target.Name = CStr(attributes.Path)
      If Not Me.UserText.IsDefault Then target.SetUserStrings(Me.UserText)
      If attributes.DimensionScale.HasValue Then
        target.DimensionScale = attributes.DimensionScale.Value
      End If
      ' Each present group writes its own fields into the same target, in the order shown. Groups
      ' that are Nothing leave the target's matching fields untouched.
      If attributes.TextSettings IsNot Nothing Then attributes.TextSettings.GetDimensionStyle(target)
      If attributes.ArrowSettings IsNot Nothing Then attributes.ArrowSettings.GetDimensionStyle(target)
      If attributes.DimensionSettings IsNot Nothing Then attributes.DimensionSettings.GetDimensionStyle(target)
      If attributes.UnitsSettings IsNot Nothing Then attributes.UnitsSettings.GetDimensionStyle(target)
      If attributes.ToleranceSettings IsNot Nothing Then attributes.ToleranceSettings.GetDimensionStyle(target)
      If attributes.LeaderSettings IsNot Nothing Then attributes.LeaderSettings.GetDimensionStyle(target)
      Return target
    End Function

    ''' <summary>
    ''' Delegates to the generic content cast, with Attributes as the attributes type for this
    ''' content.
    ''' </summary>
    Public Shared Shadows Function Cast(source As Object) As ModelAnnotationStyle
      Return ModelContent.Cast(Of Attributes, ModelAnnotationStyle)(source)
    End Function

    ''' <summary>
    ''' Bakes by pushing this style into the document through a bake context. Invalid content is
    ''' baked only if the user setting allows invalid objects of this type name.
    ''' </summary>
    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not Me.IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant) Then Return False
      Dim context = PushContentContext.Bake.Content(doc, Nothing)
      Dim id As String = Nothing
      ' PushContent reports the resulting external id as a string; a failed push ends the bake
      ' with False.
      If Not Me.PushContent(context, id) Then Return False
      ' A parseable id is tracked so later pushes can recognize this document style as one this
      ' content created.
      If Guid.TryParse(id, obj_guid) Then
        Me.ContentEnabler.TrackContent(doc.Manifest.FindId(obj_guid), Nothing)
      End If
      ' Success means a non-empty guid came back from the push.
      Return obj_guid <> Guid.Empty
    End Function
    ''' <summary>
    ''' Collects the ids this style depends on: its own runtime id and, for each arrow set to
    ''' UserBlock, the references of that arrow's block definition.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      If Me.Attribs.RuntimeId.HasValue Then references.Add(Me.Attribs.RuntimeId.Value)
      ' Only user-block arrows refer to a block definition. Arrows of other types add nothing, and
      ' the null-conditional chain skips groups or arrows that are Nothing.
      If Me.ArrowSettings?.Arrow1?.ArrowType = Rhino.DocObjects.DimensionStyle.ArrowType.UserBlock Then
        Me.ArrowSettings.Arrow1.ArrowBlock?.GetReferences(references)
      End If
      If ArrowSettings?.Arrow2?.ArrowType = Rhino.DocObjects.DimensionStyle.ArrowType.UserBlock Then
        ArrowSettings.Arrow2.ArrowBlock?.GetReferences(references)
      End If
      If ArrowSettings?.LeaderArrow?.ArrowType = Rhino.DocObjects.DimensionStyle.ArrowType.UserBlock Then
        ArrowSettings.LeaderArrow.ArrowBlock?.GetReferences(references)
      End If
    End Sub
    ''' <summary>
    ''' Resolves the style to use in the target document. Nothing means the document's current
    ''' dimension style.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As ModelAnnotationStyle) As DimensionStyle
      Dim reference As String = Nothing
      If value Is Nothing Then Return context.Target.DimStyles.Current
      Dim id As Guid
      ' The context pushes or looks up the style and returns its id as a string. A missing or
      ' unparseable id reports an error and returns Nothing.
      If context.Reference(value, reference) AndAlso Guid.TryParse(reference, id) Then
        Return context.Target.DimStyles.FindId(id)
      End If
      context.Error($"Failed to reference {value}")
      Return Nothing
    End Function

#Region "content enabler"
    ''' <summary>
    ''' Every instance uses the single shared enabler below.
    ''' </summary>
    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
    ''' <summary>
    ''' Registers one enabler for the DimensionStyle type when the class is first initialized; the
    ''' registration call returns that enabler, which is kept here.
    ''' </summary>
    Friend Shared ReadOnly SharedContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler =
      Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelAnnotationStyle.ModelContentEnabler)(GetType(DimensionStyle), New ModelAnnotationStyle.ModelContentEnabler)
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelComponentContent.ModelContentEnabler(Of ModelAnnotationStyle, DimensionStyle)
      ''' <summary>
      ''' Identifies this enabler's content as annotation styles; the push also uses it to look up
      ''' its batch.
      ''' </summary>
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.AnnotationStyles
        End Get
      End Property
      ''' <summary>
      ''' Pushes one style into the target document. Steps: find an existing style by id or name
      ''' when Find is granted, or build a unique name otherwise; add a new style if none was found
      ''' and Add is granted; then rewrite it when Modify applies and its attributes differ. The
      ''' document style's id comes back in braces through externalId.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As ModelAnnotationStyle, context As PushContentContext, ByRef externalId As String) As Boolean
        Dim permissions = context.Permisions
        Dim modify = permissions.HasFlag(PushContentPermissions.Modify)
        ' Locating by runtime id happens only when Locate is granted and this content type's batch
        ' is in its default state.
        Dim locate = permissions.HasFlag(PushContentPermissions.Locate) AndAlso context.Batch(Me.ContentType).IsDefault
        Dim path As ModelContentName = context.Path(modelContent)

        'dynamic content
        Dim id = If(locate, modelContent.RuntimeId(context.Target), New Guid?())

        Dim content As DimensionStyle = Nothing
        ' Find branch: try the id first (only when modifying), then the name. The unique-name step
        ' after this branch is skipped by jumping to AfterFind.
        If permissions.HasFlag(PushContentPermissions.Find) Then
          If modify AndAlso id.HasValue Then
            ' An explicit empty guid cannot name a document style, so the push fails instead of
            ' searching.
            If id.Value = Guid.Empty Then Return False
            content = TryCast(context.Target.Manifest.FindId(id.Value, ModelComponentType.DimStyle), DimensionStyle)
          End If
          If content Is Nothing Then
            ' Name lookup needs a name; an unnamed style is reported as an error here.
            If path.IsDefaultOrEmpty Then Return context.Error($"{modelContent.TypeName} is unnamed")
            content = context.Target.DimStyles.FindName(CStr(path))
          ElseIf content.IsDeleted Then
            If Not permissions.HasFlag(PushContentPermissions.Add) Then Return False
            Return context.Error($"Failed to recover {modelContent.TypeName} : {content.Id:B}")
          End If
          GoTo AfterFind
        End If

        ' Without Find permission, the name is made unique: "Style" stands in for a missing name,
        ' and the first free "name (n)" is used. For example, with "Style (1)" taken and "Style
        ' (2)" free, the path becomes "Style (2)".
        path = If(path.IsDefaultOrEmpty, CType("Style", ModelContentName), path)
        For i = 0 To Integer.MaxValue
          Dim candidateName = $"{path} ({i + 1})"
          If context.Target.DimStyles.FindName(candidateName) Is Nothing Then
            path = CType(candidateName, ModelContentName)
            Exit For
          End If
        Next
' Both the find branch and the naming loop continue here.
AfterFind:
        ' A style is added only when none was found and Add is granted. It reuses the located
        ' runtime id when there is one, so the content keeps its identity across pushes.
        If content Is Nothing AndAlso permissions.HasFlag(PushContentPermissions.Add) Then
          content = New DimensionStyle() With {
               .Id = If(id.HasValue, id.Value, Guid.NewGuid),
               .Name = CStr(path)
          }
          ' Add returns the new index, and a negative index means the add failed. The style is
          ' re-read from the table so later steps work on the document's own object.
          Dim index = context.Target.DimStyles.Add(content, False)
          If index < 0 Then Return False
          ' A style just added is marked for modify, so its settings are written below even when
          ' Modify was not granted.
          modify = True
          content = context.Target.DimStyles(index)
          Me.TrackContent(content, context.TrackingId)
        End If
        ' Reference styles cannot be modified. Only a primary push reports this as an error; other
        ' pushes leave the style as it is and still return its id.
        If content IsNot Nothing AndAlso modify AndAlso content.IsReference Then
          If context.Primary Then Return context.Error("Reference content is read-only")
        ElseIf content IsNot Nothing AndAlso modify Then
          ' Tracked styles (ones this content created) are compared strictly. Untracked ones use
          ' the looser alike comparison, so small differences do not overwrite a user's style.
          Dim tracked = Me.IsContentTracked(content, context.TrackingId)
          If Not If(tracked, Equivalence.EquivalenceComparisons.DefaultEquivalence, Equivalence.EquivalenceComparisons.AlikeEquivalence).Equivalents(modelContent.Attribs, CType(content, ModelAnnotationStyle).Attribs) Then
            Dim index As Integer = content.Index
            ' A tracked style is rebuilt from scratch; an untracked one is overlaid, keeping
            ' fields the attributes leave unset. Either way the pushed path is then forced as the
            ' name.
            content = modelContent.ToDimensionStyle(If(tracked, Nothing, content))
            content.Name = CStr(path)
            'update any block instances used by the annotation's arrows
            If modelContent.ArrowSettings IsNot Nothing Then
              ' Arrow block ids from the conversion may point into another document, so each
              ' user-block arrow's definition is pushed into the target and its new id written
              ' back. A failed block push aborts the whole style push.
              If modelContent.ArrowSettings.Arrow1 IsNot Nothing AndAlso content.ArrowType1 = Rhino.DocObjects.DimensionStyle.ArrowType.UserBlock Then
                Dim isUserBlock As Boolean? = modelContent.ArrowSettings.Arrow1.ArrowType = DimensionStyle.ArrowType.UserBlock
                If (Not isUserBlock.HasValue OrElse isUserBlock) AndAlso modelContent.ArrowSettings.Arrow1.ArrowBlock IsNot Nothing AndAlso isUserBlock.HasValue Then
                  Dim instanceDefinition As Rhino.DocObjects.InstanceDefinition = ModelInstanceDefinition.PushReference(context, modelContent.ArrowSettings.Arrow1.ArrowBlock)
                  If instanceDefinition Is Nothing Then Return False
                  content.ArrowBlockId1 = instanceDefinition.Id
                End If
              End If
              ' Same block handling for the second arrow.
              If modelContent.ArrowSettings.Arrow2 IsNot Nothing AndAlso content.ArrowType2 = Rhino.DocObjects.DimensionStyle.ArrowType.UserBlock Then
                Dim isUserBlock As Boolean? = modelContent.ArrowSettings.Arrow2.ArrowType = DimensionStyle.ArrowType.UserBlock
                If (Not isUserBlock.HasValue OrElse isUserBlock) AndAlso modelContent.ArrowSettings.Arrow2.ArrowBlock IsNot Nothing AndAlso isUserBlock.HasValue Then
                  Dim instanceDefinition As Rhino.DocObjects.InstanceDefinition = ModelInstanceDefinition.PushReference(context, modelContent.ArrowSettings.Arrow2.ArrowBlock)
                  If instanceDefinition Is Nothing Then Return False
                  content.ArrowBlockId2 = instanceDefinition.Id
                End If
              End If
              ' Same block handling for the leader arrow.
              If modelContent.ArrowSettings.LeaderArrow IsNot Nothing AndAlso content.LeaderArrowType = Rhino.DocObjects.DimensionStyle.ArrowType.UserBlock Then
                Dim isUserBlock As Boolean? = modelContent.ArrowSettings.LeaderArrow.ArrowType = DimensionStyle.ArrowType.UserBlock
                If (Not isUserBlock.HasValue OrElse isUserBlock) AndAlso modelContent.ArrowSettings.LeaderArrow.ArrowBlock IsNot Nothing AndAlso isUserBlock.HasValue Then
                  Dim instanceDefinition As Rhino.DocObjects.InstanceDefinition = ModelInstanceDefinition.PushReference(context, modelContent.ArrowSettings.LeaderArrow.ArrowBlock)
                  If instanceDefinition Is Nothing Then Return False
                  content.LeaderArrowBlockId = instanceDefinition.Id
                End If
              End If
            End If

            ' Commits the edited style at its original index, then re-reads it so the returned id
            ' comes from the document's stored object.
            If Not context.Target.DimStyles.Modify(content, index, True) Then Return False
            content = context.Target.DimStyles(index)
          End If
        End If

        ' Formats the id inside braces. When content is Nothing the text holds no id and the push
        ' returns False.
        externalId = $"{{{CType(content?.Id, Guid?)}}}"
        Return content IsNot Nothing
      End Function
    End Class
#End Region


#Region "rendering"
    ''' <summary>
    ''' Draws a preview of the style: a white background with a bitmap that Rhino renders from a
    ''' temporary DimensionStyle. The bitmap is cached on the attributes and reused while the
    ''' requested size stays the same.
    ''' </summary>
    Protected Overrides Function RenderItem(graphics As Graphics, area As RectangleF, alpha As Integer) As Boolean
      If Not Me.IsValid Then Return False
      ' Scales to the device resolution relative to 96 DPI.
      Dim scaleX As Single = graphics.DpiX / 96.0F
      Dim scaleY As Single = graphics.DpiY / 96.0F

      ' The bitmap is rendered at twice the scaled area size. For example, a 100×50 area at 144
      ' DPI (scale 1.5) asks for a 300×150 bitmap.
      Dim previewSize As New Size(CInt(Math.Floor(2.0F * area.Width * scaleX)), CInt(Math.Floor(2.0F * area.Height * scaleY)))
      If Attribs.PreviewBitmap IsNot Nothing Then
        ' A cached bitmap of any other size is disposed and dropped, so it is rebuilt at the new
        ' size below.
        If Attribs.PreviewBitmap.Width <> previewSize.Width OrElse Attribs.PreviewBitmap.Height <> previewSize.Height Then
          Attribs.PreviewBitmap.Dispose()
          Attribs.PreviewBitmap = Nothing
        End If
      End If

      If Attribs.PreviewBitmap Is Nothing Then
        ' The temporary DimensionStyle is disposed as soon as the bitmap exists; only the bitmap
        ' is kept.
        Using style = Me.ToDimensionStyle
          Attribs.PreviewBitmap = style.CreatePreviewBitmap(previewSize.Width, previewSize.Height, True)
        End Using

      End If

      GH_GraphicsUtil.RenderSolidBackground(graphics, area, alpha, Color.White)

      GH_GraphicsUtil.RenderCenteredImage(graphics, area, alpha, Attribs.PreviewBitmap)

      Return True
    End Function

#End Region

  End Class

End Namespace
