' Wraps a Rhino dimension style as Grasshopper model content, and also defines a thin wrapper for
' Rhino ordinate dimensions. The nested Attributes class holds a style name, an optional dimension
' scale and six optional setting groups, and the outer class exposes them read-only.
' Attributes.From snapshots a document style into every group, and ToDimensionStyle writes the
' non-Nothing groups back onto a DimensionStyle. Pushing into a document goes through the shared
' ModelContentEnabler, which finds, adds or renames a style according to the context permissions
' and modifies it only when its snapshot differs from these attributes. BakeGeometry and
' PushReference both enter that push path. GH_OrdinateDimension leaves storage and referencing to
' GH_Dimension and only fixes the value type, names, formatting and casting.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.FileIO
Imports Rhino.Geometry
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Linq

Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Model content wrapper for Rhino dimension style
  ''' </summary>
  <TypeName("Model Annotation Style")>
  <TypeDescription("Rhino model annotations style")>
  Public NotInheritable Class GH_ModelDimensionStyle
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData

#Region "Static Content Instance, needed for ModelContent to Function"

    ''' <summary>
    ''' Returns the base attributes' Clone result cast to this file's Attributes type, so callers
    ''' get an Attributes object separate from the Attribs reference held here.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
      Return CType(CType(Attribs, GH_ModelComponentContent.Attributes).Clone, Attributes)
    End Function

    ''' <summary>
    ''' Shadows the base Attribs with the narrower Attributes type; the getter casts, so every
    ''' member here assumes the stored attributes are this file's Attributes class.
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
    ''' A single shared default instance is passed to every object built by the parameterless and
    ''' Guid constructors, so changing its properties would show in all of them.
    ''' </summary>
    Protected Shared _DefaultAttribs As New Attributes
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Nothing means no scale was given, and ToDimensionStyle then leaves the target style's scale
    ''' as it was.
    ''' </summary>
    Public ReadOnly Property DimensionScale As Double?
      Get
        Return Attribs.DimensionScale
      End Get
    End Property

    ''' <summary>
    ''' Each settings group may be Nothing; ToDimensionStyle skips such groups and ToDetails leaves
    ''' them out.
    ''' </summary>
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

#Region "Constructors"
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    Public Sub New(guid As Guid)
      MyBase.New(_DefaultAttribs, guid)
    End Sub

    ''' <summary>
    ''' Attributes.From throws InvalidCastException when the style has no Document.
    ''' </summary>
    Public Sub New(dimStyle As DimensionStyle)
      MyBase.New(Attributes.From(dimStyle))
    End Sub


    ''' <summary>
    ''' Nothing maps to Nothing rather than to content with empty attributes.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelDimensionStyle
      Return If(attributes Is Nothing, Nothing, New GH_ModelDimensionStyle(attributes))
    End Operator

    ''' <summary>
    ''' Goes through the String-to-Attributes operator, so a Nothing name gives Nothing and a name
    ''' Rhino rejects throws InvalidCastException.
    ''' </summary>
    Public Shared Widening Operator CType(name As String) As GH_ModelDimensionStyle
      Return CType(CType(name, Attributes), GH_ModelDimensionStyle)
    End Operator

    ''' <summary>
    ''' Unlike the DimensionStyle constructor, a Nothing style yields Nothing here, because From
    ''' returns Nothing and the Attributes operator passes it through.
    ''' </summary>
    Public Shared Widening Operator CType(dimStyle As DimensionStyle) As GH_ModelDimensionStyle
      Return CType(Attributes.From(dimStyle), GH_ModelDimensionStyle)
    End Operator

    ''' <summary>
    ''' Copies these attributes onto target, or onto a new detached style when target is Nothing.
    ''' Returns Nothing when there are no attributes, or with no target when the name is blank. Setting groups that are
    ''' Nothing are skipped, so target keeps its own values for them.
    ''' </summary>
    Friend Function ToDimensionStyle(Optional target As DimensionStyle = Nothing) As DimensionStyle
      Dim at = Attribs
      If at Is Nothing Then Return Nothing
      ' A new style is created only when there is a name to give it; with a supplied target the
      ' name is written even when it is blank.
      If target Is Nothing AndAlso String.IsNullOrWhiteSpace(at.FullName) Then Return Nothing
      If target Is Nothing Then
        target = New DimensionStyle
        ' Every detached style built here gets this same fixed Id; SubPushContent always passes
        ' the document style as target, so that path keeps the document's own Id.
        target.Id = New Guid("{25b90869-0022-4e04-b498-98b4175f65fd}")
      End If

      target.Name = at.FullName

      ' A name-only attribute set, such as one from a string cast, only renames target and changes
      ' none of its other values.
      If at.DimensionScale.HasValue Then target.DimensionScale = at.DimensionScale.Value
      If at.TextSettings IsNot Nothing Then at.TextSettings.GetDimensionStyle(target)
      If at.DimensionSettings IsNot Nothing Then at.DimensionSettings.GetDimensionStyle(target)
      If at.ArrowSettings IsNot Nothing Then at.ArrowSettings.GetDimensionStyle(target)
      If at.UnitsSettings IsNot Nothing Then at.UnitsSettings.GetDimensionStyle(target)
      If at.ToleranceSettings IsNot Nothing Then at.ToleranceSettings.GetDimensionStyle(target)
      If at.LeaderSettings IsNot Nothing Then at.LeaderSettings.GetDimensionStyle(target)

      Return target
    End Function
#End Region

    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid content is baked only after CentralSettings reports that the user accepts baking
      ' it.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False

      ' Baking runs through the same PushContent path as other pushes, using a Bake context built
      ' from the document and object attributes.
      Dim ctx = PushContentContext.Bake.Content(doc, att)
      Dim id As String = Nothing
      If Me.PushContent(ctx, id) Then
        ' Guid.Parse throws FormatException if the pushed id is not a Guid string.
        obj_guid = Guid.Parse(id)
      End If
      ' The result depends on obj_guid alone, so it is True whenever obj_guid is non-empty after
      ' the call.
      Return obj_guid <> Guid.Empty
    End Function

    ''' <summary>
    ''' Resolves content to a document style for use by other pushed objects: Nothing selects the
    ''' document's current style, and a failed reference or an unparseable id gives Nothing.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelDimensionStyle) As DimensionStyle
      Dim id As String = Nothing
      If value Is Nothing Then Return context.Target.DimStyles.Current
      If context.Reference(value, id) Then
        Dim refId As Guid
        If Guid.TryParse(id, refId) Then
          Return context.Target.DimStyles.FindId(refId)
        End If

      End If
      Return Nothing
    End Function

#Region "Attributes"
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes
      ''' <summary>
      ''' Each non-Nothing group contributes its detail lines joined by newlines, and blank blocks
      ''' are dropped. The two-space indent is prefixed to each joined block, so it reaches only the
      ''' block's first line; for example, lines "A" and "B" give "  A" then "B".
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim lst As New List(Of String)

        If TextSettings IsNot Nothing Then
          lst.Add(String.Join(Environment.NewLine, TextSettings.ToDetails()))
        End If

        If DimensionSettings IsNot Nothing Then
          lst.Add(String.Join(Environment.NewLine, DimensionSettings.ToDetails()))
        End If

        If ArrowSettings IsNot Nothing Then
          lst.Add(String.Join(Environment.NewLine, ArrowSettings.ToDetails()))
        End If

        If UnitsSettings IsNot Nothing Then
          lst.Add(String.Join(Environment.NewLine, UnitsSettings.ToDetails()))
        End If

        If LeaderSettings IsNot Nothing Then
          lst.Add(String.Join(Environment.NewLine, LeaderSettings.ToDetails()))
        End If

        If ToleranceSettings IsNot Nothing Then
          lst.Add(String.Join(Environment.NewLine, ToleranceSettings.ToDetails()))
        End If

        Dim selection = lst.Where(Function(x As String) Not String.IsNullOrWhiteSpace(x)).Select(Function(x As String) "  " & x)

        Return String.Join(Environment.NewLine, selection)
      End Function

      ''' <summary>
      ''' Nothing in any of these properties means the value was not specified, not that it is zero
      ''' or empty.
      ''' </summary>
      Public Property DimensionScale As Double?
      Public Property TextSettings As GH_AnnotationTextSettings
      Public Property ArrowSettings As GH_AnnotationArrowSettings
      Public Property DimensionSettings As GH_AnnotationDimensionSettings
      Public Property UnitsSettings As GH_AnnotationUnitsSettings
      Public Property LeaderSettings As GH_AnnotationLeaderSettings
      Public Property ToleranceSettings As GH_AnnotationToleranceSettings

      ''' <summary>
      ''' Combines the base hash with structural hashes of the scale and each group; the comparer
      ''' returns 0 for Nothing members, and this uses the same members that Equals compares.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Dim c = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.GetHashCode() Xor
            c.GetHashCode(DimensionScale) Xor
            c.GetHashCode(TextSettings) Xor
            c.GetHashCode(ArrowSettings) Xor
            c.GetHashCode(DimensionSettings) Xor
            c.GetHashCode(UnitsSettings) Xor
            c.GetHashCode(LeaderSettings) Xor
            c.GetHashCode(ToleranceSettings)
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        ' TryCast gives Nothing for any other type, and the overload below then returns False.
        Return Equals(TryCast(other, Attributes))
      End Function
      ''' <summary>
      ''' SubPushContent relies on this comparison to decide whether a document style must be
      ''' modified.
      ''' </summary>
      Public Overloads Function Equals(other As Attributes) As Boolean
        If ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False
        With StructuralComparisons.StructuralEqualityComparer
          Return MyBase.Equals(CType(other, GH_ModelComponentContent.Attributes)) AndAlso
              .Equals(DimensionScale, other.DimensionScale) AndAlso
              .Equals(TextSettings, other.TextSettings) AndAlso
              .Equals(ArrowSettings, other.ArrowSettings) AndAlso
              .Equals(DimensionSettings, other.DimensionSettings) AndAlso
              .Equals(UnitsSettings, other.UnitsSettings) AndAlso
              .Equals(LeaderSettings, other.LeaderSettings) AndAlso
              .Equals(ToleranceSettings, other.ToleranceSettings)
        End With
      End Function

      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelDimensionStyle(Me)
      End Function

      ''' <summary>
      ''' Nothing passes through as Nothing; otherwise the result carries only FullName, with scale
      ''' and every group left Nothing.
      ''' </summary>
      Public Shared Widening Operator CType(name As String) As Attributes
        If name Is Nothing Then Return Nothing
        If Not Rhino.DocObjects.ModelComponent.IsValidComponentName(name) Then
          Throw New InvalidCastException($"'{name}' is not a valid dimension style name.")
        End If

        Return New Attributes() With {
          .FullName = name
          }
      End Operator

      ''' <summary>
      ''' Builds a complete snapshot in which every group is filled, so comparing it with partial
      ''' attributes compares the missing groups against real values.
      ''' </summary>
      Public Shared Function From(dimStyle As DimensionStyle) As Attributes
        If dimStyle Is Nothing Then Return Nothing
        If dimStyle.Document Is Nothing Then Throw New InvalidCastException("Input dimension style has no Document")

        ' The font is wrapped as GH_ModelFont content; the other text values are copied straight
        ' across.
        Dim t As New GH_AnnotationTextSettings.Attributes With {
              .Font = New GH_ModelFont(dimStyle.Font),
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
        Dim tol As New GH_AnnotationToleranceSettings.Attributes With {
            .ToleranceFormat = dimStyle.ToleranceFormat,
            .ToleranceResolution = dimStyle.ToleranceResolution,
            .AlternateToleranceResolution = dimStyle.AlternateToleranceResolution,
            .ToleranceUpperValue = dimStyle.ToleranceUpperValue,
            .ToleranceLowerValue = dimStyle.ToleranceLowerValue,
            .ToleranceHeightScale = dimStyle.ToleranceHeightScale
        }

        ' Some names differ from Rhino's: ArrowSize comes from ArrowLength and DimensionInline
        ' from ForceDimensionLineBetweenExtensionLines.
        Dim arr As New GH_AnnotationArrowSettings.Attributes With {
          .Arrow1 = dimStyle.ArrowType1,
          .Arrow2 = dimStyle.ArrowType2,
          .ArrowSize = dimStyle.ArrowLength,
          .DimensionInline = dimStyle.ForceDimensionLineBetweenExtensionLines,
          .FitArrow = dimStyle.FitArrow,
          .LeaderArrow = dimStyle.LeaderArrowType,
          .LeaderArrowSize = dimStyle.LeaderArrowLength
        }
        ' Rhino's FixedExtensionOn and CenterMarkType map to EnableFixedExtension and
        ' CentermarkStyle.
        Dim [dim] As New GH_AnnotationDimensionSettings.Attributes With {
          .TextOrientation = dimStyle.DimTextOrientation,
          .TextAngleType = dimStyle.DimTextAngleType,
          .TextLocation = dimStyle.DimTextLocation,
          .RadialTextOrientation = dimStyle.DimRadialTextOrientation,
          .RadialTextAngleType = dimStyle.DimRadialTextAngleType,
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
          .CentermarkStyle = dimStyle.CenterMarkType,
          .DecimalSeparator = dimStyle.DecimalSeparator
        }
        ' LinearResolution comes from LengthResolution, and ZeroSuppression comes from
        ' ZeroSuppress.
        Dim unt As New GH_AnnotationUnitsSettings.Attributes With {
          .LengthDisplay = dimStyle.DimensionLengthDisplay,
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
        }
        Dim ldr As New GH_AnnotationLeaderSettings.Attributes With {
          .LeaderCurveType = dimStyle.LeaderCurveType,
          .LeaderHasLanding = dimStyle.LeaderHasLanding,
          .LeaderLandingLength = dimStyle.LeaderLandingLength,
          .LeaderContentAngleType = dimStyle.LeaderContentAngleType,
          .LeaderTextHorizontalAlignment = dimStyle.LeaderTextHorizontalAlignment,
          .LeaderTextVerticalAlignment = dimStyle.LeaderTextVerticalAlignment
        }

        Return New Attributes With {
          .FullName = dimStyle.Name,
          .DimensionScale = dimStyle.DimensionScale,
          .TextSettings = t,
          .ArrowSettings = arr,
          .DimensionSettings = [dim],
          .UnitsSettings = unt,
          .LeaderSettings = ldr,
          .ToleranceSettings = tol
          }
      End Function

      ''' <summary>
      ''' Base fields are written first, and each value is stored under its own key; ReadData uses
      ''' the same key names, so renaming a key here needs the same change there.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False

        GH_ModelData.Write(writer, "DimensionScale", DimensionScale)
        GH_ModelData.Write(writer, "TextSettings", TextSettings)
        GH_ModelData.Write(writer, "DimensionSettings", DimensionSettings)
        GH_ModelData.Write(writer, "ArrowSettings", ArrowSettings)
        GH_ModelData.Write(writer, "UnitsSettings", UnitsSettings)
        GH_ModelData.Write(writer, "LeaderSettings", LeaderSettings)
        GH_ModelData.Write(writer, "ToleranceSettings", ToleranceSettings)

        Return True
      End Function
      ''' <summary>
      ''' Returns False only when the base read fails; the outcome of each group read does not
      ''' change the result.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False

        GH_ModelData.Read(reader, "DimensionScale", DimensionScale)
        GH_ModelData.Read(reader, "TextSettings", TextSettings)
        GH_ModelData.Read(reader, "DimensionSettings", DimensionSettings)
        GH_ModelData.Read(reader, "ArrowSettings", ArrowSettings)
        GH_ModelData.Read(reader, "UnitsSettings", UnitsSettings)
        GH_ModelData.Read(reader, "LeaderSettings", LeaderSettings)
        GH_ModelData.Read(reader, "ToleranceSettings", ToleranceSettings)

        Return True
      End Function

    End Class
#End Region

#Region "Enabler"
    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
    ''' <summary>
    ''' One enabler instance serves all dimension style content.
    ''' </summary>
    Friend Shared SharedContentEnabler As New ModelContentEnabler()
    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelDimensionStyle)

      ''' <summary>
      ''' Permissions choose the lookup. With Find plus Modify and a known Id, the style is found by
      ''' Id, and an empty Id or a deleted style fails. With Find alone, it is found by name, and a
      ''' blank name fails. Without Find, a fresh unused name is generated and index stays -1, so
      ''' only Add can produce a style.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As GH_ModelDimensionStyle, context As PushContentContext, ByRef externalId As String) As Boolean
        Dim permissionModify = context.Permisions.HasFlag(PushContentPermissions.Modify)

        Dim dimStyleName = modelContent.FullName
        Dim dimstyle As Rhino.DocObjects.DimensionStyle = Nothing
        Dim index As Integer = -1

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          If permissionModify AndAlso modelContent.Id.HasValue Then
            If modelContent.Id.Value = Guid.Empty Then Return False
            dimstyle = TryCast(context.Target.Manifest.FindId(modelContent.Id.Value, ModelComponentType.DimStyle), DimensionStyle)
            index = If(dimstyle Is Nothing, -1, dimstyle.Index)
            If index >= 0 AndAlso dimstyle.IsDeleted Then Return False
          Else
            If String.IsNullOrWhiteSpace(dimStyleName) Then Return False
            dimstyle = context.Target.DimStyles.FindName(dimStyleName)
            index = If(dimstyle Is Nothing, -1, dimstyle.Index)
          End If
        Else
          ' The loop always appends a number, even when the plain name is free. For example,
          ' "Arch" with "Arch (1)" already present becomes "Arch (2)", and a blank name becomes
          ' "Style (1)".
          dimStyleName = If(String.IsNullOrWhiteSpace(dimStyleName), "Style", dimStyleName)
          Dim idx = 0
          Dim newName As String
          Do
            idx += 1
            newName = $"{dimStyleName} ({idx})"
          Loop While context.Target.DimStyles.FindName(newName) IsNot Nothing
          dimStyleName = newName
        End If

        ' Uses the content's Id when it has one, or a new Guid otherwise.
        If index < 0 AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          Dim rc As New DimensionStyle With {
            .Id = If(modelContent.Id, Guid.NewGuid()),
            .Name = dimStyleName
          }
          index = context.Target.DimStyles.Add(rc, False)
          If index < 0 Then Return False
          ' Granting Modify here ensures the freshly added, otherwise default style receives the
          ' attributes below.
          permissionModify = True
          dimstyle = context.Target.DimStyles(index)
          ' Records the new style under the context's tracking id.
          TrackContent(dimstyle, context.TrackingId)
        End If

        If index >= 0 AndAlso permissionModify Then
          ' The document style is rewritten only when its fresh snapshot differs from these
          ' attributes, so an unchanged style is left as it is.
          If Not (modelContent.Attribs.Equals(Attributes.From(dimstyle))) Then
            dimstyle = modelContent.ToDimensionStyle(dimstyle)
            ' ToDimensionStyle writes the content's own FullName, so the found or generated name,
            ' such as "Arch (2)", is restored before Modify.
            dimstyle.Name = dimStyleName
            If Not context.Target.DimStyles.Modify(dimstyle, index, True) Then Return False
          End If
        End If

        ' Succeeds whenever a style was found or created, even without Modify permission; the
        ' external id is that style's Id.
        externalId = If(dimstyle IsNot Nothing, dimstyle.Id.ToString(), Nothing)
        Return dimstyle IsNot Nothing
      End Function

    End Class
#End Region


  End Class


  ''' <summary>
  ''' Grasshopper value wrapper for a Rhino OrdinateDimension; GH_Dimension holds the value or
  ''' reference, and this class supplies only the type-specific members.
  ''' </summary>
  Public Class GH_OrdinateDimension
    Inherits GH_Dimension

    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(dimension As OrdinateDimension)
      MyBase.New(dimension)
    End Sub
    Public Sub New(other As GH_OrdinateDimension)
      MyBase.New(other)
    End Sub
    Public Sub New(ref_guid As System.Guid)
      MyBase.New(ref_guid)
    End Sub
    ''' <summary>
    ''' Only code in this assembly can build an instance from an object reference.
    ''' </summary>
    Friend Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

#Region "Public methods"
    ''' <summary>
    ''' Uses the copy constructor, so the duplicate keeps the GH_OrdinateDimension type.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return DuplicateOrdinateDimension()
    End Function

    Public Function DuplicateOrdinateDimension() As GH_OrdinateDimension
      Return New GH_OrdinateDimension(Me)
    End Function
#End Region

#Region "Properties"
    Protected Overrides ReadOnly Property ValueType As System.Type
      Get
        Return GetType(Rhino.Geometry.OrdinateDimension)
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the value of this parameter.
    ''' </summary>
    Public Shadows Property Value() As OrdinateDimension
      Get
        ' CType throws InvalidCastException if m_value holds some other annotation type.
        Return CType(m_value, OrdinateDimension)
      End Get
      Set(ByVal value As OrdinateDimension)
        MyBase.Value = value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Rhino Ordinate Dimension"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Ordinate Dimension"
      End Get
    End Property

#End Region

#Region "Methods"
    Public Overrides Function ToString() As String
      ' Text formatting is left to GH_Format.FormatOrdinateDimension.
      Return GH_Format.FormatOrdinateDimension(Me)
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Conversion is delegated with GH_Conversion.Both and writes its result into this instance.
      Return GH_Convert.ToGHOrdinateDimension(source, GH_Conversion.Both, Me)
    End Function
#End Region

  End Class
End Namespace
