' Wraps a Rhino DimensionStyle as immutable Grasshopper model content. A ModelAnnotationStyle
' holds a nested Attributes object with an optional dimension scale and six optional settings
' groups: text, arrows, dimensions, units, leaders and tolerances. Attributes.From copies a
' DimensionStyle into these groups, and ToDimensionStyle writes the non-null groups back onto a
' new or supplied DimensionStyle. Widening CType operators convert from Attributes, String and
' DimensionStyle; a style that lives in a document comes back as a manifest reference. Writing
' into a document goes through the nested ModelContentEnabler, whose SubPushContent finds, adds or
' modifies a table entry according to the push permissions.
Imports System.Runtime.InteropServices

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Display

Imports GH_IO
Imports GH_IO.Serialization

Imports GH_Util.Prompt
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Model
Imports System.Drawing

Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Represent an immutable Rhino model annotations style
  ''' </summary>
  <TypeName("Model Annotation Style")>
  <TypeDescription("Rhino model annotations style")>
  Public NotInheritable Class ModelAnnotationStyle
    Inherits ModelComponentContent
    Implements IGH_BakeAwareData

    ''' <summary>
    ''' Default singleton instance
    ''' </summary>
    ''' <remarks>Only reference <see cref="ModelAnnotationStyle.Default"/> in deserialization code. End user should add new dimension styles to be referenced in documents.</remarks>
    Private Shared ReadOnly _Default As ModelAnnotationStyle
    ''' <summary>
    ''' Default attributes shared instance
    ''' </summary>
    ''' <remarks>This may be different from the default instance's attributes</remarks>
    Private Shared ReadOnly _DefaultAttribs As New Attributes
    ''' <summary>
    ''' Unset singleton instance
    ''' </summary>
    ''' <remarks>Only reference <see cref="ModelAnnotationStyle.Unset"/> in deserialization code</remarks>
    Private Shared ReadOnly _Unset As ModelAnnotationStyle

    ''' <summary>
    ''' Enabler registered for DimensionStyle in the shared constructor; every instance returns it
    ''' through ContentEnabler.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As Rhinoceros.ModelContentEnabler

    ''' <summary>
    ''' In Visual Basic, shared field initializers such as _DefaultAttribs run before this body, so
    ''' they are ready when _Default is built here.
    ''' </summary>
    Shared Sub New()
      ' The Attributes literal reaches the field through the widening CType(Attributes) operator
      ' below, which wraps it in a new ModelAnnotationStyle. The GUID is a fixed runtime id, so
      ' the default style has the same identity in every session.
      _Default = New Attributes() With {.RuntimeId = CType(New Guid("{25b90869-0022-4e04-b498-98b4175f65fd}"), ModelContentId),
                                        .Path = CType("Default", ModelContentName)}
      ' Unset is assigned the same object as Default, so both shared properties return one
      ' instance.
      _Unset = [Default]
      ' Registers the nested enabler under the DimensionStyle type and keeps the object that Add
      ' returns, so push operations for this content route to SubPushContent.
      SharedContentEnabler = Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(DimensionStyle), New ModelContentEnabler())
    End Sub

    ''' <summary>
    ''' Gets a new uninitialized instance of the <see cref="ModelAnnotationStyle.Attributes"/> class
    ''' </summary>
    Public Function ToAttributes() As Attributes
      ' Returns a clone of the held attributes, cast to the nested type, rather than the instance
      ' this style keeps. The DirectCast throws if the clone is of another type.
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function

    ''' <summary>
    ''' Shadows the base property with a typed view. The DirectCast throws InvalidCastException if
    ''' the base ever holds attributes of another type.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property


    ''' <summary>
    ''' Every instance reports the same shared _DefaultAttribs object, so it must not be modified.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' Gets the dimension scale, if overridden
    ''' </summary>
    Public ReadOnly Property DimensionScale As Double?
      Get
        ' Nothing means no scale override. ToDimensionStyle then leaves the target's
        ' DimensionScale untouched.
        Return Me.Attribs.DimensionScale
      End Get
    End Property

    ''' <summary>
    ''' Gets the text settings
    ''' </summary>
    Public ReadOnly Property TextSettings As AnnotationTextSettings
      Get
        ' Each settings group may be Nothing. ToDimensionStyle treats a Nothing group as "keep
        ' whatever the target already has".
        Return Me.Attribs.TextSettings
      End Get
    End Property
    ''' <summary>
    ''' Gets the arrow settings
    ''' </summary>
    Public ReadOnly Property ArrowSettings As AnnotationArrowSettings
      Get
        Return Me.Attribs.ArrowSettings
      End Get
    End Property
    ''' <summary>
    ''' Gets the dimension settings
    ''' </summary>
    Public ReadOnly Property DimensionSettings As AnnotationDimensionSettings
      Get
        Return Me.Attribs.DimensionSettings
      End Get
    End Property

    ''' <summary>
    ''' Gets the unit settings
    ''' </summary>
    Public ReadOnly Property UnitsSettings As AnnotationUnitsSettings
      Get
        Return Me.Attribs.UnitsSettings
      End Get
    End Property

    ''' <summary>
    ''' Gets the leader settings
    ''' </summary>
    Public ReadOnly Property LeaderSettings As AnnotationLeaderSettings
      Get
        Return Me.Attribs.LeaderSettings
      End Get
    End Property

    ''' <summary>
    ''' Gets the tolerance settings
    ''' </summary>
    Public ReadOnly Property ToleranceSettings As AnnotationToleranceSettings
      Get
        Return Me.Attribs.ToleranceSettings
      End Get
    End Property


    ''' <summary>
    ''' Initializes a new default instance of the <see cref="ModelAnnotationStyle"/> class
    ''' </summary>
    Public Sub New()
      ' Starts from the shared default attributes and gets no explicit id.
      MyBase.New(_DefaultAttribs)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ModelAnnotationStyle"/> class
    ''' </summary>
    ''' <param name="attributes">Content attributes</param>
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ModelAnnotationStyle"/> class
    ''' </summary>
    ''' <param name="dimStyle">Content source</param>
    ''' <remarks>Runtime document <paramref name="dimStyle"/> components can be cast to <see cref="Attributes"/>, which then be cast to <see cref="ModelAnnotationStyle"/></remarks>
    Public Sub New(dimStyle As DimensionStyle)
      ' Snapshots the style's current values through Attributes.From. Later edits to dimStyle are
      ' not reflected here.
      MyBase.New(Attributes.From(dimStyle))
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ModelAnnotationStyle"/> class
    ''' </summary>
    ''' <param name="id">Unique identifier for the content</param>
    Public Sub New(id As Guid)
      ' Uses the default attributes but binds the content to the given id, which the base
      ' constructor receives alongside them.
      MyBase.New(_DefaultAttribs, id)
    End Sub

    ''' <summary>
    ''' Gets the <see cref="ModelAnnotationStyle"/> at the specified index
    ''' </summary>
    ''' <param name="document">Rhino document; if <c>Nothing</c> <paramref name="index"/> will be considered invalid</param>
    ''' <param name="index">Index value</param>
    ''' <returns>Model dimension style</returns>
    Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As ModelAnnotationStyle
      ' Negative indexes are rejected before the document is touched.
      If index < 0 Then Return Nothing

      If document IsNot Nothing AndAlso index < document.DimStyles.Count Then
        ' Goes through the CType(DimensionStyle) operator. That operator can still return Nothing
        ' for deleted or reference-model styles, or throw if the manifest has no reference.
        Return CType(document.DimStyles(index), ModelAnnotationStyle)
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Gets a fully default instance of the <see cref="ModelAnnotationStyle"/> class
    ''' </summary>
    Friend Shared ReadOnly Property [Default] As ModelAnnotationStyle
      Get
        Return _Default
      End Get
    End Property

    ''' <summary>
    ''' Gets a fully unset instance of the <see cref="ModelAnnotationStyle"/> class
    ''' </summary>
    Public Shared ReadOnly Property Unset As ModelAnnotationStyle
      Get
        Return _Unset
      End Get
    End Property

    ''' <summary>
    ''' Casts a <see cref="ModelAnnotationStyle.Attributes"/> as a <see cref="ModelAnnotationStyle"/>
    ''' </summary>
    ''' <param name="attributes">Annotation style attributes</param>
    ''' <returns>Model annotation style</returns>
    Public Shared Widening Operator CType(attributes As Attributes) As ModelAnnotationStyle
      ' A Nothing input maps to Nothing, so nullable chains such as the String operator below pass
      ' through without creating an empty style.
      If attributes Is Nothing Then Return Nothing
      Return New ModelAnnotationStyle(attributes)
    End Operator

    ''' <summary>
    ''' Casts a <see cref="String"/> as a <see cref="ModelAnnotationStyle"/>
    ''' </summary>
    ''' <param name="path">Path value</param>
    ''' <returns>Model annotation style with a defined name</returns>
    Public Shared Widening Operator CType(path As String) As ModelAnnotationStyle
      ' Chains two conversions. A Nothing string yields Nothing Attributes and then Nothing here;
      ' "Dims" yields a style whose only set value is Path "Dims".
      Return CType(CType(path, Attributes), ModelAnnotationStyle)
    End Operator

    ''' <summary>
    ''' Casts a <see cref="DimensionStyle"/> as a <see cref="ModelAnnotationStyle"/>
    ''' </summary>
    ''' <param name="style">Annotation style</param>
    ''' <returns>Model annotation style</returns>
    ''' <remarks>If <paramref name="style"/> belongs to an active document, then a document model reference is returned; otherwise, a <see cref="Attributes"/> representation is made</remarks>
    Public Shared Widening Operator CType(style As DimensionStyle) As ModelAnnotationStyle
      If style Is Nothing Then Return Nothing
      ' Deleted styles are not converted.
      If style.IsDeleted Then Return Nothing
      ' A non-zero serial number marks a style loaded from a reference model; such styles are not
      ' converted.
      If style.ReferenceModelSerialNumber <> 0UI Then Return Nothing

      Dim doc As RhinoDoc = style.Document()

      ' A style with no document has no manifest entry to reference, so its values are captured as
      ' free-standing attributes.
      If doc Is Nothing Then
        Dim styleAttributes As Attributes = Nothing

        styleAttributes = Attributes.From(style)
        ' Only system components keep their Rhino Id as RuntimeId, so they can later be matched by
        ' id. Other detached styles are identified by name alone.
        If style.IsSystemComponent Then styleAttributes.RuntimeId = CType(style.Id, ModelContentId)
        Return styleAttributes
      Else
        Dim result As ModelAnnotationStyle = Nothing

        ' A document style must already be known to the manifest. A miss is reported as
        ' InvalidCastException rather than by returning Nothing.
        If Not ModelManifest.TryGetReference(Of ModelAnnotationStyle)(doc, style.Id, result) Then
          Throw New InvalidCastException($"{style.Id} not found")
        End If
        Return result

      End If
    End Operator

    ''' <summary>
    ''' Overlays this style onto target, or onto a fresh DimensionStyle when target is Nothing. Only
    ''' values that are set are written, so the target's other properties survive. SubPushContent
    ''' passes either the existing table entry or a fresh style.
    ''' </summary>
    Friend Function ToDimensionStyle(Optional target As DimensionStyle = Nothing) As DimensionStyle
      Dim styleAttributes As Attributes

      styleAttributes = Me.Attribs
      If styleAttributes Is Nothing Then Return Nothing
      ' Without a target, a style with no usable name cannot be built, so Nothing is returned.
      If target Is Nothing AndAlso String.IsNullOrWhiteSpace(CStr(styleAttributes.Path)) Then Return Nothing

      If target Is Nothing Then
        ' A fresh style takes Unset's id, which is the fixed GUID assigned to the default instance
        ' in the shared constructor.
        target = New DimensionStyle() With {.Id = Unset.Id.Value}
      End If

      ' A default path leaves the target's name alone, which is allowed here only because a target
      ' was supplied.
      If Not styleAttributes.Path.IsDefault Then target.Name = CStr(styleAttributes.Path)
      If Not Me.UserText.IsDefault Then target.SetUserStrings(Me.UserText)
      If styleAttributes.DimensionScale IsNot Nothing Then target.DimensionScale = styleAttributes.DimensionScale.Value

      ' Each group copies its values into the target. The order is text, arrows, dimensions,
      ' units, tolerances, leaders; where two groups touch the same property, the later group
      ' wins.
      If styleAttributes.TextSettings IsNot Nothing Then styleAttributes.TextSettings.GetDimensionStyle(target)
      If styleAttributes.ArrowSettings IsNot Nothing Then styleAttributes.ArrowSettings.GetDimensionStyle(target)
      If styleAttributes.DimensionSettings IsNot Nothing Then styleAttributes.DimensionSettings.GetDimensionStyle(target)
      If styleAttributes.UnitsSettings IsNot Nothing Then styleAttributes.UnitsSettings.GetDimensionStyle(target)
      If styleAttributes.ToleranceSettings IsNot Nothing Then styleAttributes.ToleranceSettings.GetDimensionStyle(target)
      If styleAttributes.LeaderSettings IsNot Nothing Then styleAttributes.LeaderSettings.GetDimensionStyle(target)

      Return target
    End Function

    ''' <summary>
    ''' Casts any <see cref="Object"/> into a <see cref="ModelAnnotationStyle"/>
    ''' </summary>
    ''' <param name="source">Input object</param>
    Public Shared Function Cast(source As Object) As ModelAnnotationStyle
      ' Delegates to the generic ModelContent.Cast, parameterized with the nested Attributes type
      ' so attribute inputs can be converted as well.
      Return ModelContent.Cast(Of Attributes, ModelAnnotationStyle)(source)
    End Function

    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, <Out> ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' An invalid style is baked only if the central settings prompt allows it; otherwise nothing
      ' is added and the result is False.
      If (Not Me.IsValid) AndAlso (Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant())) Then Return False

      ' The bake context carries the document and object attributes into PushContent, which ends
      ' in the enabler's SubPushContent.
      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, att)
      Dim id As String = Nothing
      If Not Me.PushContent(context, id) Then Return False

      ' The external id comes back as a string. Only a parsable GUID is looked up in the manifest
      ' and tracked, with a Nothing tracking id.
      If Guid.TryParse(id, obj_guid) Then
        ContentEnabler.TrackContent(doc.Manifest.FindId(obj_guid), Nothing)
      End If
      ' Success means a non-empty GUID was parsed, so an unparsable id returns False even after a
      ' push that succeeded.
      Return obj_guid <> Guid.Empty
    End Function
    ''' <summary>
    ''' Reports only the runtime id. A style identified by name alone contributes no references.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      If Attribs.RuntimeId IsNot Nothing Then
        references.Add(Attribs.RuntimeId.Value)
      End If
    End Sub
    ''' <summary>
    ''' Resolves a style for use by other content being pushed into context.Target and returns the
    ''' matching table entry.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As ModelAnnotationStyle) As DimensionStyle
      Dim id_s As String = Nothing
      Dim id As Guid

      ' A Nothing style falls back to the target document's current dimension style rather than
      ' failing.
      If value Is Nothing Then Return context.Target.DimStyles.Current

      ' context.Reference pushes or locates the style and yields its id as text. Both that call
      ' and the GUID parse must succeed before the id lookup is attempted.
      If context.Reference(value, id_s) AndAlso Guid.TryParse(id_s, id) Then Return context.Target.DimStyles.FindId(id)

      ' A failed reference is recorded on the context and Nothing is returned, so callers must
      ' handle a missing style.
      context.Error($"Failed to reference {value}")
      Return Nothing
    End Function

    ''' <summary>
    ''' All instances share the one enabler created in the shared constructor.
    ''' </summary>
    Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    ''' <summary>
    ''' Implements the annotation style custom attributes
    ''' </summary>
    Public NotInheritable Class Attributes
      Inherits ModelComponentContent.Attributes
      Implements IEquatable(Of Attributes)
      Implements IEquivatable(Of Attributes)

      ''' <summary>
      ''' Initializes a new default instance of the <see cref="Attributes"/> class
      ''' </summary>
      Public Sub New()
      End Sub

      ''' <summary>
      ''' Builds an indented summary. Each non-null group contributes its ToDetails text, blank
      ''' entries are dropped, and every remaining entry is prefixed with two spaces. For example,
      ''' with only text and units set, the result is two entries joined by a newline, each starting
      ''' with "  ".
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim lines As New List(Of String)

        ' Joining a one-element array returns that element, so each group's text is added as it
        ' is.
        If TextSettings IsNot Nothing Then lines.Add(String.Join(System.Environment.NewLine, {TextSettings.ToDetails()}))
        If DimensionSettings IsNot Nothing Then lines.Add(String.Join(System.Environment.NewLine, {DimensionSettings.ToDetails()}))
        If ArrowSettings IsNot Nothing Then lines.Add(String.Join(System.Environment.NewLine, {ArrowSettings.ToDetails()}))
        If UnitsSettings IsNot Nothing Then lines.Add(String.Join(System.Environment.NewLine, {UnitsSettings.ToDetails()}))
        If LeaderSettings IsNot Nothing Then lines.Add(String.Join(System.Environment.NewLine, {LeaderSettings.ToDetails()}))
        If ToleranceSettings IsNot Nothing Then lines.Add(String.Join(System.Environment.NewLine, {ToleranceSettings.ToDetails()}))

        Return String.Join(System.Environment.NewLine,
                           lines.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
                                 Select(Function(x) "  " & x))
      End Function

      ''' <summary>
      ''' Gets a scale value to resize all dimension style properties
      ''' </summary>
      Public Property DimensionScale As Double?
        Get
          Return Me._DimensionScale
        End Get
        Set
          Me._DimensionScale = Value
        End Set
      End Property
      ''' <summary>
      ''' Nothing means no scale override.
      ''' </summary>
      Private _DimensionScale As Double?
      ''' <summary>
      ''' Gets or sets the dimension text settings
      ''' </summary>
      Public Property TextSettings As AnnotationTextSettings
        Get
          Return Me._TextSettings
        End Get
        Set
          Me._TextSettings = Value
        End Set
      End Property
      Private _TextSettings As AnnotationTextSettings
      ''' <summary>
      ''' Gets or sets the arrow settings
      ''' </summary>
      Public Property ArrowSettings As AnnotationArrowSettings
        Get
          Return Me._ArrowSettings
        End Get
        Set
          Me._ArrowSettings = Value
        End Set
      End Property
      Private _ArrowSettings As AnnotationArrowSettings
      ''' <summary>
      ''' Gets or sets the dimension settings
      ''' </summary>
      Public Property DimensionSettings As AnnotationDimensionSettings
        Get
          Return Me._DimensionSettings
        End Get
        Set
          Me._DimensionSettings = Value
        End Set
      End Property
      Private _DimensionSettings As AnnotationDimensionSettings

      ''' <summary>
      ''' Gets or sets the unit settings
      ''' </summary>
      Public Property UnitsSettings As AnnotationUnitsSettings
        Get
          Return Me._UnitsSettings
        End Get
        Set
          Me._UnitsSettings = Value
        End Set
      End Property
      Private _UnitsSettings As AnnotationUnitsSettings
      ''' <summary>
      ''' Gets or sets the leader settings
      ''' </summary>
      Public Property LeaderSettings As AnnotationLeaderSettings
        Get
          Return Me._LeaderSettings
        End Get
        Set
          Me._LeaderSettings = Value
        End Set
      End Property
      Private _LeaderSettings As AnnotationLeaderSettings
      ''' <summary>
      ''' Gets or sets the tolerance settings
      ''' </summary>
      Public Property ToleranceSettings As AnnotationToleranceSettings
        Get
          Return Me._ToleranceSettings
        End Get
        Set
          Me._ToleranceSettings = Value
        End Set
      End Property
      Private _ToleranceSettings As AnnotationToleranceSettings

      ''' <summary>
      ''' Combines the base hash with each value's hash from the same comparer using XOR, keeping
      ''' hashing consistent with Equivalents, which compares the same seven values.
      ''' </summary>
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        Return MyBase.GetHashCode(comparer) Xor
                comparer.GetHashCode(Me.DimensionScale) Xor
                comparer.GetHashCode(Me.TextSettings) Xor
                comparer.GetHashCode(Me.ArrowSettings) Xor
                comparer.GetHashCode(Me.DimensionSettings) Xor
                comparer.GetHashCode(Me.UnitsSettings) Xor
                comparer.GetHashCode(Me.LeaderSettings) Xor
                comparer.GetHashCode(Me.ToleranceSettings)
      End Function
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        ' Converts the standard comparer into an equivalence comparer, so structural equality and
        ' Equivalents share one code path.
        Return Me.Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function
      ''' <summary>
      ''' Plain equality uses DefaultEquivalence, the strict comparison that SubPushContent also
      ''' applies to tracked content.
      ''' </summary>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Me.Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      ''' <summary>
      ''' Base attributes are compared first, then the scale and each settings group through the
      ''' comparer. The first mismatch ends the comparison.
      ''' </summary>
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        If Not MyBase.Equivalents(other, comparer) Then Return False
        If Not comparer.Equivalents(Me.DimensionScale, other.DimensionScale) Then Return False
        If Not comparer.Equivalents(Me.TextSettings, other.TextSettings) Then Return False
        If Not comparer.Equivalents(Me.ArrowSettings, other.ArrowSettings) Then Return False
        If Not comparer.Equivalents(Me.DimensionSettings, other.DimensionSettings) Then Return False
        If Not comparer.Equivalents(Me.UnitsSettings, other.UnitsSettings) Then Return False
        If Not comparer.Equivalents(Me.LeaderSettings, other.LeaderSettings) Then Return False
        If Not comparer.Equivalents(Me.ToleranceSettings, other.ToleranceSettings) Then Return False
        Return True
      End Function
      ''' <summary>
      ''' Explicit interface implementation that forwards to Equivalents.
      ''' </summary>
      Private Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function

      ''' <summary>
      ''' Wraps these attributes in a new ModelAnnotationStyle through the attributes constructor.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ModelAnnotationStyle(Me)
      End Function

      ''' <summary>
      ''' Builds attributes whose only value is Path. A Nothing path gives Nothing, not unnamed
      ''' attributes.
      ''' </summary>
      Public Shared Widening Operator CType(path As String) As Attributes
        If path Is Nothing Then Return Nothing
        Return New Attributes() With {.Path = CType(path, ModelContentName)}
      End Operator
      ''' <summary>
      ''' Takes a snapshot of every mapped DimensionStyle property. Unlike a user-built style, where
      ''' groups may stay Nothing, the result has all six groups populated. A style with no user
      ''' strings gets ModelUserText.Empty, so no empty user-text object is built.
      ''' </summary>
      Friend Shared Function From(dimStyle As DimensionStyle, Optional document As RhinoDoc = Nothing) As Attributes
        If dimStyle Is Nothing Then Return Nothing
        Return New Attributes() With {.Path = ModelContentName.From(dimStyle),
                                      .UserText = If(dimStyle.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(dimStyle.GetUserStrings())),
                                      .DimensionScale = dimStyle.DimensionScale,
                                      .TextSettings = New AnnotationTextSettings.Attributes() With
                                        {.Font = dimStyle.Font,
                                         .TextHeight = dimStyle.TextHeight,
                                         .TextGap = dimStyle.TextGap,
                                         .DrawTextMask = dimStyle.DrawTextMask,
                                         .MaskFrame = dimStyle.MaskFrameType,
                                         .MaskColorSource = dimStyle.MaskColorSource,
                                         .MaskColor = dimStyle.MaskColor,
                                         .MaskOffset = dimStyle.MaskOffset,
                                         .FitText = dimStyle.FitText,
                                         .TextVerticalAlignment = dimStyle.TextVerticalAlignment,
                                         .TextHorizontalAlignment = dimStyle.TextHorizontalAlignment,
                                         .DrawForward = dimStyle.DrawForward
                                        },
                                      .ToleranceSettings = New AnnotationToleranceSettings.Attributes With
                                        {.ToleranceFormat = dimStyle.ToleranceFormat,
                                         .ToleranceResolution = dimStyle.ToleranceResolution,
                                         .AlternateToleranceResolution = dimStyle.AlternateToleranceResolution,
                                         .ToleranceUpperValue = dimStyle.ToleranceUpperValue,
                                         .ToleranceLowerValue = dimStyle.ToleranceLowerValue,
                                         .ToleranceHeightScale = dimStyle.ToleranceHeightScale
                                        },
                                      .ArrowSettings = New AnnotationArrowSettings.Attributes With
                                        {.Arrow1 = CType(dimStyle.ArrowType1, AnnotationArrow),
                                         .Arrow2 = CType(dimStyle.ArrowType2, AnnotationArrow),
                                         .ArrowSize = dimStyle.ArrowLength,
                                         .DimensionInline = dimStyle.ForceDimensionLineBetweenExtensionLines,
                                         .FitArrow = dimStyle.FitArrow,
                                         .LeaderArrow = CType(dimStyle.LeaderArrowType, AnnotationArrow),
                                         .LeaderArrowSize = dimStyle.LeaderArrowLength
                                        },
                                      .DimensionSettings = New AnnotationDimensionSettings.Attributes With
                                        {.TextOrientation = dimStyle.DimTextOrientation,
                                         .TextAngleType = dimStyle.DimTextAngleType,
                                         .TextLocation = dimStyle.DimTextLocation,
                                         .RadialTextOrientation = dimStyle.DimRadialTextOrientation,
                                         .RadialTextAngleType = dimStyle.DimRadialTextAngleType,
                                         .RadialTextLocation = dimStyle.DimRadialTextLocation,
                                         .DimensionLineExtension = dimStyle.DimensionLineExtension,
                                         .ExtensionLineExtension = dimStyle.ExtensionLineExtension,
                                         .ExtensionLineOffset = dimStyle.ExtensionLineOffset,
                                         .FixedExtension = dimStyle.FixedExtensionOn,
                                         .FixedExtensionLength = dimStyle.FixedExtensionLength,
                                         .SuppressExtension1 = dimStyle.SuppressExtension1,
                                         .SuppressExtension2 = dimStyle.SuppressExtension2,
                                         .BaselineSpacing = dimStyle.BaselineSpacing,
                                         .CentermarkSize = dimStyle.CentermarkSize,
                                         .CentermarkStyle = dimStyle.CenterMarkType,
                                         .DecimalSeparator = dimStyle.DecimalSeparator
                                        },
                                      .UnitsSettings = New AnnotationUnitsSettings.Attributes With
                                        {.LengthDisplay = dimStyle.DimensionLengthDisplay,
                                         .LengthFactor = dimStyle.LengthFactor,
                                         .LinearResolution = dimStyle.LengthResolution,
                                         .Roundoff = dimStyle.Roundoff,
                                         .Prefix = dimStyle.Prefix,
                                         .Suffix = dimStyle.Suffix,
                                         .ZeroSuppression = dimStyle.ZeroSuppress,
                                         .StackFractionFormat = dimStyle.StackFractionFormat,
                                         .StackHeightScale = dimStyle.StackHeightScale,
                                         .AngleFormat = dimStyle.AngleFormat,
                                         .AngleResolution = dimStyle.AngleResolution,
                                         .AngleZeroSuppression = dimStyle.AngleZeroSuppress,
                                         .AngularRoundoff = dimStyle.AngularRoundoff
                                    },
                                  .LeaderSettings = New AnnotationLeaderSettings.Attributes With
                                        {.CurveType = dimStyle.LeaderCurveType,
                                         .HasLanding = dimStyle.LeaderHasLanding,
                                         .LandingLength = dimStyle.LeaderLandingLength,
                                         .ContentAngleType = dimStyle.LeaderContentAngleType,
                                         .TextHorizontalAlignment = dimStyle.LeaderTextHorizontalAlignment,
                                         .TextVerticalAlignment = dimStyle.LeaderTextVerticalAlignment
                                        }
                                     }
      End Function
      ''' <summary>
      ''' The base data is written first, and a base failure stops before any key is written. The
      ''' seven keys must match the names ReadData uses, or the saved values will not be restored.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False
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
      ''' Mirrors WriteData: base data first, then the same seven keys. The base result gates the
      ''' rest, so a failed base read leaves the settings groups unread.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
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
    End Class

    ''' <summary>
    ''' Connects ModelAnnotationStyle content to the document's DimensionStyle table for push
    ''' operations such as baking and referencing.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelContentEnabler(Of ModelAnnotationStyle, DimensionStyle)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Rhinoceros.ContentType.AnnotationStyles
        End Get
      End Property
      ''' <summary>
      ''' Locates, adds or updates a DimensionStyle in context.Target according to the context's
      ''' permission flags. On success it returns True, with externalId set to the style's Id as
      ''' text. Without Find, a new uniquely suffixed name is always produced; with Find, the style
      ''' is matched by runtime id and then by name.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As ModelAnnotationStyle, context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        ' Modify can also be switched on later, when a new style is added, so the new entry always
        ' receives this content's values.
        Dim modify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim batch As ModelContentName
        Dim runtime_id As Guid?
        Dim existing As DimensionStyle = Nothing
        Dim located As Boolean = False

        If context.Permisions.HasFlag(PushContentPermissions.Locate) Then
          ' Runtime ids are honored only when Locate is granted and no batch name is set for
          ' annotation styles. Any batch name forces lookup by name instead.
          located = context.Batch(Me.ContentType).IsDefault
        End If

        batch = context.Batch(modelContent)
        runtime_id = If(located, modelContent.RuntimeId(context.Target), Nothing)
        existing = Nothing

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          If modify AndAlso runtime_id IsNot Nothing Then
            ' An empty runtime id cannot match anything, so the push fails rather than falling
            ' back to a name search.
            If runtime_id.Value = Guid.Empty Then Return False
            existing = TryCast(context.Target.Manifest.FindId(runtime_id.Value, ModelComponentType.DimStyle), DimensionStyle)
          End If

          If existing Is Nothing Then
            ' Name lookup is the fallback, so unnamed content is an error here.
            If batch.IsDefaultOrEmpty Then Return context.Error($"{modelContent.TypeName} is unnamed")
            existing = context.Target.DimStyles.FindName(CStr(batch))
          ElseIf existing.IsDeleted Then
            If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return False
            Return context.Error($"Failed to recover {modelContent.TypeName} : {existing.Id:B}")
          End If
        Else
          ' Without Find, every push creates a new name: "Style" when unnamed. The counter starts
          ' at 1 even when the base name is free, so "Dims" becomes "Dims (1)", or "Dims (2)" if
          ' "Dims (1)" is taken.
          batch = If(batch.IsDefaultOrEmpty, CType("Style", ModelContentName), batch)
          Dim i As Integer = 0
          Dim name As String

          Do
            i += 1
            name = $"{batch} ({i})"
          Loop While context.Target.DimStyles.FindName(name) IsNot Nothing
          batch = CType(name, ModelContentName)
        End If
        If existing Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          ' A located runtime id is reused as the new style's Id; otherwise a new GUID is
          ' generated.
          existing = New DimensionStyle With {.Id = If(runtime_id, Guid.NewGuid()), .Name = CStr(batch)}
          Dim added As Integer = context.Target.DimStyles.Add(existing, False)
          ' A negative index means the table rejected the new style.
          If added < 0 Then Return False
          modify = True

          ' Re-reads the entry from the table at its index so later steps work on the table's
          ' object rather than the local one. The new entry is then tracked under the context's
          ' tracking id.
          existing = context.Target.DimStyles(added)
          TrackContent(existing, context.TrackingId)
        End If

        If existing IsNot Nothing AndAlso modify Then
          ' Reference-model styles are never modified. Only the primary push reports this as an
          ' error; secondary pushes return the existing id unchanged.
          If existing.IsReference Then
            If context.Primary Then
              Return context.Error("Reference content is read-only")
            End If
          Else
            Dim tracked As Boolean = Me.IsContentTracked(existing, context.TrackingId)

            ' Tracked styles must match strictly (DefaultEquivalence), while untracked ones only
            ' need AlikeEquivalence. Matching content skips the rewrite. The existing style
            ' reaches the comparison through the CType(DimensionStyle) operator, which needs a
            ' manifest reference.
            If (If(tracked, EquivalenceComparisons.DefaultEquivalence, EquivalenceComparisons.AlikeEquivalence)).
              Equivalents(modelContent.Attribs, CType(existing, ModelAnnotationStyle).Attribs) = False Then

              Dim index As Integer = existing.Index

              ' A tracked style is rebuilt from a fresh DimensionStyle, so properties this content
              ' leaves unset go back to defaults. An untracked style is overlaid in place, keeping
              ' the user's other settings. Either way the name is forced to batch, so the unique
              ' name generated without Find sticks.
              existing = modelContent.ToDimensionStyle(If(tracked, New DimensionStyle() With {.Id = ModelAnnotationStyle.Unset.Id.Value}, existing))
              existing.Name = CStr(batch)
              ' The table is modified at the original index, and the entry is re-read so the
              ' returned id comes from the stored style.
              If Not context.Target.DimStyles.Modify(existing, index, True) Then Return False
              existing = context.Target.DimStyles(index)
            End If
          End If
        End If

        ' externalId is Nothing whenever no style was found or added, matching a False result.
        externalId = If(existing Is Nothing, Nothing, existing.Id.ToString)
        Return existing IsNot Nothing
      End Function

    End Class

  End Class

End Namespace
