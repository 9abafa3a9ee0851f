' Wraps a Rhino dimension style as Grasshopper model content. A nested Attributes class holds an
' optional scale and six optional settings groups: From fills them from a DimensionStyle, and
' ToDimensionStyle writes them back. The outer class exposes those groups read-only through
' Attribs, converts from names, attributes and document styles through widening operators, and
' bakes through ModelContentExtension.PushContent. SubPushContent in the shared enabler does the
' document work of a push. It finds the target style by id or by name, or picks a free name; it
' adds a style when allowed, and rewrites it only when its attributes differ.
Imports System.Linq
Imports System.Collections.Generic

Imports Rhino
Imports Rhino.Collections
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Annotations

Namespace Grasshopper.Rhinoceros.Annotations

  <TypeName("Model Annotation Style")> _
  <TypeDescription("Rhino model annotations style")> _
  Public NotInheritable Class GH_ModelDimensionStyle
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData

#Region "Attributes"


    ''' <summary>
    ''' Value record behind a model style. Equality and hashing cover the base attributes plus every
    ''' group, and SubPushContent relies on that comparison to decide whether a document style needs
    ''' rewriting.
    ''' </summary>
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      ''' <summary>
      ''' Builds the detail text from the non-Nothing groups only, so DimensionScale never appears.
      ''' The lines of each group are joined into one block, blank blocks are dropped, and two
      ''' spaces are prefixed to each block, which indents only its first line.
      ''' </summary>
      Public Overrides Function ToDetails() As String

        Dim lines As New List(Of String)

        If TextSettings IsNot Nothing Then lines.Add(String.Join(Environment.NewLine, TextSettings.ToDetails()))
        If DimensionSettings IsNot Nothing Then lines.Add(String.Join(Environment.NewLine, DimensionSettings.ToDetails()))
        If ArrowSettings IsNot Nothing Then lines.Add(String.Join(Environment.NewLine, ArrowSettings.ToDetails()))
        If UnitsSettings IsNot Nothing Then lines.Add(String.Join(Environment.NewLine, UnitsSettings.ToDetails()))
        If LeaderSettings IsNot Nothing Then lines.Add(String.Join(Environment.NewLine, LeaderSettings.ToDetails()))
        If ToleranceSettings IsNot Nothing Then lines.Add(String.Join(Environment.NewLine, ToleranceSettings.ToDetails()))

        Return String.Join(Environment.NewLine, lines.Where(Function(x) (Not String.IsNullOrWhiteSpace(x))).Select(Function(x) "  " & x))

      End Function

      ''' <summary>
      ''' Nullable, so an unset scale is distinct from any value; ToDimensionStyle skips it when it
      ''' is Nothing.
      ''' </summary>
      Public Property DimensionScale As Double?
      Public Property TextSettings As GH_AnnotationTextSettings
      Public Property ArrowSettings As GH_AnnotationArrowSettings
      Public Property DimensionSettings As GH_AnnotationDimensionSettings
      Public Property UnitsSettings As GH_AnnotationUnitsSettings
      Public Property LeaderSettings As GH_AnnotationLeaderSettings
      Public Property ToleranceSettings As GH_AnnotationToleranceSettings

      ''' <summary>
      ''' XORs the base hash with the structural hash of every member, matching the members Equals
      ''' compares, so equal attributes hash alike.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer

        Dim hasher = StructuralComparisons.StructuralEqualityComparer

        Return MyBase.GetHashCode() Xor _
          hasher.GetHashCode(DimensionScale) Xor _
          hasher.GetHashCode(TextSettings) Xor _
          hasher.GetHashCode(ArrowSettings) Xor _
          hasher.GetHashCode(DimensionSettings) Xor _
          hasher.GetHashCode(UnitsSettings) Xor _
          hasher.GetHashCode(LeaderSettings) Xor _
          hasher.GetHashCode(ToleranceSettings)

      End Function

      ''' <summary>
      ''' A non-Attributes argument becomes Nothing here before it reaches the typed overload.
      ''' </summary>
      Public Overrides Function Equals(other As Object) As Boolean
        Return Equals(TryCast(other, Attributes))
      End Function
      ''' <summary>
      ''' Compares base data first, then each member in turn with AndAlso, stopping at the first
      ''' difference; each group is compared through the structural comparer.
      ''' </summary>
      Public Overloads Function Equals(other As Attributes) As Boolean

        Dim hasher = StructuralComparisons.StructuralEqualityComparer

        Return _
          MyBase.Equals(other) AndAlso _
          hasher.Equals(DimensionScale, other.DimensionScale) AndAlso _
          hasher.Equals(TextSettings, other.TextSettings) AndAlso _
          hasher.Equals(ArrowSettings, other.ArrowSettings) AndAlso _
          hasher.Equals(DimensionSettings, other.DimensionSettings) AndAlso _
          hasher.Equals(UnitsSettings, other.UnitsSettings) AndAlso _
          hasher.Equals(LeaderSettings, other.LeaderSettings) AndAlso _
          hasher.Equals(ToleranceSettings, other.ToleranceSettings)

      End Function

      Public Overrides Function ToModelData() As GH_ModelData
        Return New GH_ModelDimensionStyle(Me)
      End Function

      ''' <summary>
      ''' Lets a plain name stand for a style with only Path set and every group left Nothing; a
      ''' Nothing name gives Nothing.
      ''' </summary>
      Public Shared Widening Operator CType(name As String) As Attributes
        If (name Is Nothing) Then Return Nothing
        Return New Attributes With {.Path = name}
      End Operator
      ''' <summary>
      ''' Copies each property of a Rhino style into fresh group attributes, so the result has every
      ''' group and the scale set. A Nothing style gives Nothing.
      ''' </summary>
      Friend Shared Function From(dimStyle As DimensionStyle, Optional document As RhinoDoc = Nothing) As Attributes
        If (dimStyle Is Nothing) Then Return Nothing
        Dim sett_text As New GH_AnnotationTextSettings.Attributes With
        {
          .Font = dimStyle.Font,
          .TextHeight = dimStyle.TextHeight,
          .TextGap = dimStyle.TextGap,
          .DrawTextMask = dimStyle.DrawTextMask,
          .MaskFrame = dimStyle.MaskFrameType,
          .MaskColorSource = dimStyle.MaskColorSource,
          .MaskColor = dimStyle.MaskColor,
          .MaskOffset = dimStyle.MaskOffset,
          .FitText = dimStyle.FitText,
          .TextVerticalAlignment = dimStyle.TextVerticalAlignment,
          .TextHorizontalAlignment = dimStyle.TextHorizontalAlignment
        }
        Dim sett_tolerance As New GH_AnnotationToleranceSettings.Attributes With
        {
          .ToleranceFormat = CType(dimStyle.ToleranceFormat, DimensionStyle.ToleranceDisplayFormat?),
          .ToleranceResolution = dimStyle.ToleranceResolution,
          .AlternateToleranceResolution = dimStyle.AlternateToleranceResolution,
          .ToleranceUpperValue = dimStyle.ToleranceUpperValue,
          .ToleranceLowerValue = dimStyle.ToleranceLowerValue,
          .ToleranceHeightScale = dimStyle.ToleranceHeightScale
        }
        ' Rhino arrow types are cast to GH_AnnotationArrow. ArrowLength maps to ArrowSize, and
        ' ForceDimensionLineBetweenExtensionLines maps to DimensionInline.
        Dim sett_arrow As New GH_AnnotationArrowSettings.Attributes With
        {
          .Arrow1 = CType(dimStyle.ArrowType1, GH_AnnotationArrow),
          .Arrow2 = CType(dimStyle.ArrowType2, GH_AnnotationArrow),
          .ArrowSize = dimStyle.ArrowLength,
          .DimensionInline = dimStyle.ForceDimensionLineBetweenExtensionLines,
          .FitArrow = dimStyle.FitArrow,
          .LeaderArrow = CType(dimStyle.LeaderArrowType, GH_AnnotationArrow),
          .LeaderArrowSize = dimStyle.LeaderArrowLength
        }
        Dim sett_dimension As New GH_AnnotationDimensionSettings.Attributes With
        {
          .TextOrientation = dimStyle.DimTextOrientation,
          .TextAngleType = dimStyle.DimTextAngleType,
          .TextLocation = dimStyle.DimTextLocation,
          .RadialTextOrientation = dimStyle.DimRadialTextOrientation,
          .RadialTextAngleType = CType(dimStyle.DimRadialTextAngleType, DimensionStyle.LeaderContentAngleStyle?),
          .RadialTextLocation = dimStyle.DimRadialTextLocation,
          .DimensionLineExtension = dimStyle.DimensionLineExtension,
          .ExtensionLineExtension = dimStyle.ExtensionLineExtension,
          .ExtensionLineOffset = dimStyle.ExtensionLineOffset,
          .EnableFixedExtension = dimStyle.FixedExtensionOn,
          .FixedExtensionLength = dimStyle.FixedExtensionLength,
          .SuppressExtension1 = dimStyle.SuppressExtension1,
          .SuppressExtension2 = dimStyle.SuppressExtension2,
          .BaselineSpacing = dimStyle.BaselineSpacing,
          .CentermarkSize = dimStyle.CentermarkSize,
          .CentermarkStyle = CType(dimStyle.CenterMarkType, DimensionStyle.CenterMarkStyle?),
          .DecimalSeparator = dimStyle.DecimalSeparator
        }
        Dim sett_units As New GH_AnnotationUnitsSettings.Attributes With
        {
          .LengthDisplay = dimStyle.DimensionLengthDisplay,
          .LengthFactor = dimStyle.LengthFactor,
          .LinearResolution = dimStyle.LengthResolution,
          .Roundoff = dimStyle.Roundoff,
          .Prefix = dimStyle.Prefix,
          .Suffix = dimStyle.Suffix,
          .ZeroSuppression = CType(dimStyle.ZeroSuppress, DimensionStyle.ZeroSuppression?),
          .StackFractionFormat = CType(dimStyle.StackFractionFormat, DimensionStyle.StackDisplayFormat?),
          .StackHeightScale = dimStyle.StackHeightScale,
          .AngleFormat = dimStyle.AngleFormat,
          .AngleResolution = dimStyle.AngleResolution,
          .AngleZeroSuppression = dimStyle.AngleZeroSuppress,
          .AngularRoundoff = dimStyle.AngularRoundoff
        }
        Dim sett_leaders As New GH_AnnotationLeaderSettings.Attributes With
        {
          .LeaderCurveType = dimStyle.LeaderCurveType,
          .LeaderHasLanding = dimStyle.LeaderHasLanding,
          .LeaderLandingLength = dimStyle.LeaderLandingLength,
          .LeaderContentAngleType = dimStyle.LeaderContentAngleType,
          .LeaderTextHorizontalAlignment = dimStyle.LeaderTextHorizontalAlignment,
          .LeaderTextVerticalAlignment = dimStyle.LeaderTextVerticalAlignment
        }
        ' The style name becomes Path, which ToDimensionStyle writes back as the name.
        Return New GH_ModelDimensionStyle.Attributes With
        {
          .Path = dimStyle.Name,
          .DimensionScale = dimStyle.DimensionScale,
          .TextSettings = sett_text,
          .ArrowSettings = sett_arrow,
          .DimensionSettings = sett_dimension,
          .UnitsSettings = sett_units,
          .LeaderSettings = sett_leaders,
          .ToleranceSettings = sett_tolerance
        }
      End Function
      ''' <summary>
      ''' Stops with False if the base write fails. Otherwise each member is stored under its NameOf
      ''' key, the same keys ReadData looks up, so renaming a property changes its stored key.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean

        If (Not MyBase.WriteData(writer)) Then Return False

        Write(writer, NameOf(DimensionScale), DimensionScale)
        Write(writer, NameOf(TextSettings), TextSettings)
        Write(writer, NameOf(DimensionSettings), DimensionSettings)
        Write(writer, NameOf(ArrowSettings), ArrowSettings)
        Write(writer, NameOf(UnitsSettings), UnitsSettings)
        Write(writer, NameOf(LeaderSettings), LeaderSettings)
        Write(writer, NameOf(ToleranceSettings), ToleranceSettings)

        Return True

      End Function
      ''' <summary>
      ''' Stops with False if the base read fails; otherwise each member is filled from the key
      ''' written by WriteData.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean

        If Not MyBase.ReadData(reader) Then Return False

        Read(reader, NameOf(DimensionScale), DimensionScale)
        Read(reader, NameOf(TextSettings), TextSettings)
        Read(reader, NameOf(DimensionSettings), DimensionSettings)
        Read(reader, NameOf(ArrowSettings), ArrowSettings)
        Read(reader, NameOf(UnitsSettings), UnitsSettings)
        Read(reader, NameOf(LeaderSettings), LeaderSettings)
        Read(reader, NameOf(ToleranceSettings), ToleranceSettings)

        Return True

      End Function

    End Class

    ''' <summary>
    ''' One empty attributes instance shared by the parameterless and id-based constructors and
    ''' reported as DefaultAttributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary>
    ''' Hands out Attribs through Clone rather than returning the stored instance.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return Attribs.Clone()
    End Function

    ''' <summary>
    ''' Typed view of the base attributes; DirectCast throws if the base holds another attribute
    ''' type.
    ''' </summary>
    Protected Shadows Property Attribs() As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(attributes As Attributes)
        MyBase.Attribs = attributes
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes() As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' This and the accessors below return the matching member of Attribs, which is Nothing when
    ''' unset.
    ''' </summary>
    Public ReadOnly Property DimensionScale() As Double?
      Get
        Return Attribs.DimensionScale
      End Get
    End Property
    Public ReadOnly Property TextSettings As GH_AnnotationTextSettings
      Get
        Return Attribs.TextSettings
      End Get
    End Property
    Public ReadOnly Property ArrowSettings As GH_AnnotationArrowSettings
      Get
        Return Attribs.ArrowSettings
      End Get
    End Property
    Public ReadOnly Property DimensionSettings As GH_AnnotationDimensionSettings
      Get
        Return Attribs.DimensionSettings
      End Get
    End Property
    Public ReadOnly Property UnitsSettings As GH_AnnotationUnitsSettings
      Get
        Return Attribs.UnitsSettings
      End Get
    End Property
    Public ReadOnly Property LeaderSettings As GH_AnnotationLeaderSettings
      Get
        Return Attribs.LeaderSettings
      End Get
    End Property
    Public ReadOnly Property ToleranceSettings As GH_AnnotationToleranceSettings
      Get
        Return Attribs.ToleranceSettings
      End Get
    End Property

#End Region

#Region "construction"


    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    ''' <summary>
    ''' From returns Nothing for a Nothing style, and that Nothing is passed to the base constructor
    ''' as the attributes.
    ''' </summary>
    Public Sub New(dimStyle As DimensionStyle)
      MyBase.New(Attributes.From(dimStyle))
    End Sub
    ''' <summary>
    ''' Refers to an existing document style by id, with attributes starting as the shared defaults.
    ''' </summary>
    Public Sub New(doc As RhinoDoc, id As Guid)
      MyBase.New(_DefaultAttribs, New ModelContentId(doc, id))
    End Sub

    ''' <summary>
    ''' A negative or out-of-range index, or no document, gives Nothing. A valid index goes through
    ''' the DimensionStyle widening operator below, so it returns the manifest reference or throws
    ''' if that style is not registered.
    ''' </summary>
    Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As GH_ModelDimensionStyle
      If (index < 0) Then Return Nothing
      If (document IsNot Nothing) AndAlso (index < document.DimStyles.Count) Then
        Return CType(document.DimStyles(index), GH_ModelDimensionStyle)
      End If
      Return Nothing
    End Function

    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelDimensionStyle
      If attributes Is Nothing Then Return Nothing
      Return New GH_ModelDimensionStyle(attributes)
    End Operator
    ''' <summary>
    ''' Chains through the name-to-Attributes operator: a Nothing name yields Nothing, and any other
    ''' name yields a style with only Path set.
    ''' </summary>
    Public Shared Widening Operator CType(name As String) As GH_ModelDimensionStyle
      Return CType(CType(name, Attributes), GH_ModelDimensionStyle)
    End Operator
    ''' <summary>
    ''' Deleted or reference styles give Nothing. A style outside any document is copied by value
    ''' into new attributes. A document style must be found in ModelManifest by its id; an unknown
    ''' id raises InvalidCastException instead of returning Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(style As DimensionStyle) As GH_ModelDimensionStyle
      If (style Is Nothing OrElse style.IsDeleted OrElse style.IsReference) Then Return Nothing

      Dim document As RhinoDoc = style.Document
      If document Is Nothing Then Return CType(Attributes.From(style), GH_ModelDimensionStyle)

      Dim content As GH_ModelDimensionStyle = Nothing
      If ModelManifest.TryGetReference(Of GH_ModelDimensionStyle)(document, style.Id, content) Then
        Return content
      End If

      Throw New InvalidCastException($"{style.Id} not found")
    End Operator
    ''' <summary>
    ''' Writes these attributes onto target, or onto a new style when none is given. Returns Nothing
    ''' when no target is given and the path is blank, because a new style needs a name. Unset groups and an unset scale
    ''' leave the target's existing values unchanged.
    ''' </summary>
    Friend Function ToDimensionStyle(Optional [target] As DimensionStyle = Nothing) As DimensionStyle
      Dim attributes As Attributes = Me.Attribs
      If attributes Is Nothing Then Return Nothing
      If [target] Is Nothing AndAlso String.IsNullOrWhiteSpace(attributes.Path) Then Return Nothing

      If [target] Is Nothing Then
        ' A new style gets the fixed Id written here rather than a fresh Guid.
        [target] = New DimensionStyle With {.Id = New Guid("{25b90869-0022-4e04-b498-98b4175f65fd}")}
      End If
      ' Name is overwritten even when a target is given and Path is blank; SubPushContent sets
      ' Name again afterwards.
      [target].Name = attributes.Path
      If attributes.DimensionScale IsNot Nothing Then [target].DimensionScale = attributes.DimensionScale.Value
      ' Each set group writes its own fields onto target in place through GetDimensionStyle.
      If attributes.TextSettings IsNot Nothing Then attributes.TextSettings.GetDimensionStyle([target])
      If attributes.DimensionSettings IsNot Nothing Then attributes.DimensionSettings.GetDimensionStyle([target])
      If attributes.ArrowSettings IsNot Nothing Then attributes.ArrowSettings.GetDimensionStyle([target])
      If attributes.UnitsSettings IsNot Nothing Then attributes.UnitsSettings.GetDimensionStyle([target])
      If attributes.ToleranceSettings IsNot Nothing Then attributes.ToleranceSettings.GetDimensionStyle([target])
      If attributes.LeaderSettings IsNot Nothing Then attributes.LeaderSettings.GetDimensionStyle([target])

      Return [target]
    End Function

#End Region

#Region "utility methods"


    ''' <summary>
    ''' Delegates to the shared generic cast helper, typed with this class's Attributes.
    ''' </summary>
    Public Shared Shadows Function PreferredCast(source As Object) As GH_ModelDimensionStyle
      Return GH_ModelContent.PreferredCast(Of Attributes, GH_ModelDimensionStyle)(source)
    End Function

    ''' <summary>
    ''' Invalid content is baked only if the user agrees. Success is judged by obj_guid being
    ''' non-empty after the id returned by the push is parsed into it.
    ''' </summary>
    Private Function IGH_BakeAwareData_BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If (Not IsValid) AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then Return False
      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, att)
      Dim externalId As String = Nothing
      If ModelContentExtension.PushContent(Me, context, externalId) Then
        obj_guid = Guid.Parse(externalId)
      End If
      Return obj_guid <> Guid.Empty
    End Function
    ''' <summary>
    ''' Resolves a model style to a document style for other content that needs one. Nothing maps to
    ''' the document's current style. Otherwise the id returned by the context reference is parsed
    ''' and looked up, giving Nothing if either step fails.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelDimensionStyle) As DimensionStyle
      Dim externalId As String = Nothing
      If value Is Nothing Then Return context.Target.DimStyles.Current
      If context.Reference(value, externalId) Then
        Dim id As Guid
        If Guid.TryParse(externalId, id) Then
          Return context.Target.DimStyles.FindId(id)
        End If
      End If
      Return Nothing
    End Function

#End Region

#Region "model encoding"

#Disable Warning BC42015 ' Friend member was used in a public signature
    ''' <summary>
    ''' Every instance shares one enabler, which carries the push logic below.
    ''' </summary>
    Friend Overrides ReadOnly Property ContentEnabler() As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
#Enable Warning BC42015 ' Friend member was used in a public signature
    Private Shared ReadOnly SharedContentEnabler As New ModelContentEnabler

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelDimensionStyle)

      ''' <summary>
      ''' Finds, adds and updates a DimensionStyle in context.Target according to the permission
      ''' flags, and returns its id as text in externalId. It returns False when a needed id or name
      ''' is empty, the found style is deleted, Add fails, Modify fails, or no style results.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As GH_ModelDimensionStyle, context As PushContentContext, ByRef externalId As String) As Boolean

        Dim allowModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)

        Dim name As ModelContentName = modelContent.Path
        Dim content As DimensionStyle = Nothing
        Dim contentIndex As Integer = -1

        If (context.Permisions.HasFlag(PushContentPermissions.Find)) Then
          ' With Modify permission and a known id, lookup is by id through the manifest, and an
          ' explicit empty id is rejected. Otherwise lookup is by name, and a blank name is
          ' rejected.
          If (allowModify AndAlso modelContent.Id.HasValue) Then
            If modelContent.Id.Value = Guid.Empty Then
              Return False
            End If
            content = TryCast(context.Target.Manifest.FindId(modelContent.Id.Value, ModelComponentType.DimStyle), DimensionStyle)
            contentIndex = If(content Is Nothing, -1, content.Index)
            ' A style that is found but deleted is not revived.
            If (contentIndex >= 0) AndAlso content.IsDeleted Then Return False
          Else
            If (String.IsNullOrWhiteSpace(name)) Then Return False
            content = context.Target.DimStyles.FindName(name)
            contentIndex = If(content Is Nothing, -1, content.Index)
          End If
        Else
          ' Avoid naming conflicts, not required if comparing IDs
          name = If(name.IsDefaultOrEmpty, "Style", name)
          Dim candidate As String = Nothing
          Dim i As Integer = 0
          ' Without Find, a numbered name is always chosen, even if the bare name is free. For
          ' path Dims with Dims (1) already taken, the loop tries Dims (1), then Dims (2), and
          ' stops at the first name FindName does not return. A default or empty path is replaced
          ' by Style first.
          Do
            i += 1
            candidate = $"{name} ({i})"
          Loop While context.Target.DimStyles.FindName(candidate) IsNot Nothing
          name = candidate
        End If

        ' Add
        If (contentIndex < 0 AndAlso context.Permisions.HasFlag(PushContentPermissions.Add)) Then
          ' The new style keeps the content's own id when it has one, so later pushes that find by
          ' id reach it. Modify is then forced on so the new style receives all attributes.
          content = New DimensionStyle With {
                .Id = If(modelContent.Id, Guid.NewGuid()),
                .Name = name
              }
          contentIndex = context.Target.DimStyles.Add(content, False)
          If contentIndex < 0 Then Return False
          allowModify = True
          ' Re-reads the style from the table so that Modify and the returned id use the
          ' document's entry; that entry is then tracked under the context's tracking id.
          content = context.Target.DimStyles(contentIndex)
          TrackContent(content, context.TrackingId)
        End If

        ' Modify 
        If (contentIndex >= 0) Then
          ' Skips the write when the document style's attributes already equal these. The cast
          ' reads the document style back through the DimensionStyle operator, which looks it up
          ' in ModelManifest.
          If allowModify AndAlso Not modelContent.Attribs.Equals(CType(content, GH_ModelDimensionStyle).Attribs) Then
            content = modelContent.ToDimensionStyle(content)
            ' Restores the resolved name after ToDimensionStyle set Name to Path. Without Find,
            ' that name is the numbered variant chosen above.
            content.Name = name
            If (Not context.Target.DimStyles.Modify(content, contentIndex, True)) Then Return False
          End If
        End If

        ' If Find found nothing and Add was not permitted, content is still Nothing, so the push
        ' reports failure with no id.
        externalId = If(content Is Nothing, Nothing, content.Id.ToString)

        Return (content IsNot Nothing)
      End Function

    End Class

#End Region

  End Class

End Namespace
