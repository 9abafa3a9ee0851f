' Wraps a Rhino annotation (text, leader or dimension) as Grasshopper geometric data and keeps its
' dimension style in a separate style field. The value can be local, or it can reference a
' document object by id, with an ObjRef kept for headless documents. LoadGeometry later swaps the
' value and style for the document's own. Cached corners and a display copy are built lazily and
' reset by ClearCaches. Preview, bake, push and script output each work on a copy that carries a
' parent style plus the annotation's field overrides.
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.FileIO
Imports Rhino.Runtime
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports Rhino.Runtime.InProcess
Imports Grasshopper.Rhinoceros.Annotations
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Model

Namespace Grasshopper.Kernel.Types
  Partial Public MustInherit Class GH_AnnotationBase
    Inherits GH_GeometricGoo(Of AnnotationBase)
    Implements IGH_GeometricGooWithObjRef, IGH_PreviewData, IGH_BakeAwareData, IGH_PushAwareContentGeometry

    Protected Sub New()
    End Sub

    Protected Sub New(ByVal annotation As AnnotationBase)
      MyBase.New(annotation)

      ' The null-conditional means a Nothing annotation yields no parent style to convert rather
      ' than throwing.
      m_style = CType(annotation?.ParentDimensionStyle, ModelAnnotationStyle)
    End Sub

    Protected Sub New(ByVal annotation As AnnotationBase, style As ModelAnnotationStyle)
      MyBase.New(annotation)

      ' An explicitly supplied style wins, and the annotation's own parent style is only the
      ' fallback.
      m_style = If(style, CType(annotation?.ParentDimensionStyle, ModelAnnotationStyle))
    End Sub

    Protected Sub New(ByVal ref_guid As Guid)
      m_ref_guid = ref_guid
    End Sub

    Protected Sub New(ByVal other As GH_AnnotationBase)
      If other.m_value IsNot Nothing Then
        ' A valid source is duplicated, while an invalid one is replaced by a fresh default
        ' instance of the same runtime type rather than copying its contents.
        m_value = If(other.m_value.IsValid, DirectCast(other.m_value.Duplicate(), AnnotationBase), TryCast(Activator.CreateInstance(other.m_value.GetType()), AnnotationBase))
        Dim parentStyle = other.m_value.ParentDimensionStyle
        ' The parent style and the per-field overrides are reapplied separately so the copy
        ' renders the same as the source.
        If parentStyle IsNot Nothing Then m_value.ParentDimensionStyle = parentStyle
        SetOverrides(other.GetOverrides())
      End If
      m_style = other.m_style
      m_ref_guid = other.m_ref_guid
    End Sub

    ''' <summary>
    ''' Only the id is kept for ordinary documents. For a headless document an ObjRef is also kept,
    ''' because LoadGeometry resolves it before falling back to an id lookup in the document it is
    ''' given.
    ''' </summary>
    Protected Sub New(objectReference As ObjRef)
      m_ref_guid = objectReference.ObjectId

      Dim rh_obj = objectReference.Object()
      If rh_obj IsNot Nothing AndAlso rh_obj.Document.IsHeadless Then
        m_objref = New ObjRef(rh_obj)
      End If
    End Sub

    ''' <summary>
    ''' A new ObjRef is returned each time so the caller may dispose it without touching the cached
    ''' one. Without a cached ObjRef, a reference id yields an id-only ObjRef, and a local value
    ''' yields Nothing.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If m_objref IsNot Nothing Then
        Return New ObjRef(m_objref)
      ElseIf ReferenceID <> Guid.Empty Then
        Return New ObjRef(Nothing, ReferenceID)
      End If

      Return Nothing
    End Function

#Region "properties"

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateAnnotation()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateAnnotation()
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If m_value Is Nothing Then Return False
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatAnnotationValidity(m_value, TypeName)
      End Get
    End Property

    ''' <summary>
    ''' Gives the eight corners of a box aligned to the annotation's plane, not to the world axes. A
    ''' copy is moved into a world-aligned frame, measured there, and its corners are mapped back
    ''' with the reverse change of basis. The result is cached until ClearCaches and is an empty
    ''' array when the box is invalid. Callers check m_value for Nothing first.
    ''' </summary>
    Private ReadOnly Property Corners As Point3d()
      Get
        If m_corners Is Nothing Then
          Using geo = m_value.Duplicate()
            Dim xf_orig = Rhino.Geometry.Transform.ChangeBasis(Plane.WorldXY, m_value.Plane)
            geo.Transform(xf_orig)
            Dim bbox = geo.GetBoundingBox(True)
            Dim xf_rev = Rhino.Geometry.Transform.ChangeBasis(m_value.Plane, Plane.WorldXY)
            m_corners = If(bbox.IsValid,
              bbox.GetCorners().Select(Function(x) xf_rev * x).ToArray(),
              Array.Empty(Of Point3d)())
          End Using

        End If
        Return m_corners
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If m_value Is Nothing Then
          Return BoundingBox.Empty
        Else

          ' The world-aligned box around the plane-aligned corners, so a rotated annotation gets a
          ' looser box than its own extent.
          Return New BoundingBox(Corners)
        End If
      End Get
    End Property

    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If m_value Is Nothing Then
        Return BoundingBox.Empty
      Else
        ' The transform is applied to the cached corners rather than to the annotation, so no
        ' geometry is copied.
        Return New BoundingBox(Corners, xform)
      End If
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Rhino Annotation"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Annotation"
      End Get
    End Property

    ''' <summary>
    ''' Builds a new style that holds only the overridden fields, each flagged as overridden. It
    ''' returns Nothing when there is no value or no override, and SetOverrides treats that as a
    ''' failure.
    ''' </summary>
    Public Function GetOverrides() As DimensionStyle
      Return If(m_value IsNot Nothing AndAlso m_value.HasPropertyOverrides, CopyDimensionStyleFields(m_value.DimensionStyle, New DimensionStyle(), Function(ByVal field) m_value.IsPropertyOverridden(field)), Nothing)
    End Function

    Public Function SetOverrides(style As DimensionStyle) As Boolean
      If m_value Is Nothing Then
        Return False
      ElseIf style Is Nothing Then
        Return False
      End If
      ' An annotation without a style id first gets the Unset style's id, so the override is
      ' applied over a non-empty parent id.
      If m_value.DimensionStyleId = Guid.Empty Then
        m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id.Value
      End If
      Return m_value.SetOverrideDimStyle(style)
    End Function

    Public Property Style As ModelAnnotationStyle
      Get
        Return m_style
      End Get
      Set
        m_style = Value
      End Set
    End Property

    Friend Overridable Property PlainText As String
      Get
        Return m_value?.PlainText
      End Get
      Set(newText As String)
        ' Assigns only on a real change, so setting the same text leaves the annotation untouched.
        If Me.Value IsNot Nothing AndAlso Me.Value.PlainText <> newText Then
          Me.Value.PlainText = newText
        End If
      End Set
    End Property

    Public Overrides Function ToString() As String
      If Value Is Nothing Then
        Return "Null Annotation"
      End If

      Dim prefix As String = String.Empty
      If IsReferencedGeometry Then
        prefix = "Referenced "
      End If

      Return String.Format("{0}Annotation", prefix)
    End Function
#End Region

#Region "referencing"
    ''' <summary>
    ''' Changing the id drops a cached ObjRef that points at another object. LoadGeometry then
    ''' resolves through the document by id instead.
    ''' </summary>
    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_guid
      End Get
      Set
        m_ref_guid = Value
        If m_objref IsNot Nothing AndAlso m_objref.ObjectId <> m_ref_guid Then
          m_objref.Dispose()
          m_objref = Nothing
        End If
      End Set
    End Property

    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      ' The display copy is dropped so the next draw rebuilds it. It is kept only if it is the
      ' very same instance as the value. Corners are reset so the next bounding box query
      ' recomputes them.
      If Not ReferenceEquals(m_value, m_display) Then m_display = Nothing
      m_corners = Nothing
    End Sub

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        If m_value Is Nothing Then Return False
        ' Loaded means both a value and a style whose referenced data is loaded, so a value with
        ' no style counts as not loaded.
        Return m_style IsNot Nothing AndAlso m_style.IsReferencedDataLoaded
      End Get
    End Property

    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' Local data with no ObjRef needs no document, so the current state is reported unchanged.
      If Not (IsReferencedGeometry OrElse m_objref IsNot Nothing) Then Return IsGeometryLoaded
      ClearCaches()
      ' The cached ObjRef takes priority over a lookup by id in the given document.
      Dim rh_obj = If(m_objref?.Object(), doc.Objects.FindId(ReferenceID))
      If TypeOf rh_obj IsNot AnnotationObjectBase Then Return False
      Dim v = DirectCast(rh_obj.Geometry, AnnotationBase)
      If v Is Nothing Then Return False

      m_value = v
      ' The style is re-resolved from the document's style table using the annotation's style id,
      ' replacing whatever style was stored.
      m_style = doc.DimStyles.FindId(m_value.DimensionStyleId)
      Return True
    End Function

#End Region

#Region "transformation"

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      ' Shears and non-uniform scales are not similarities, so the annotation is made deformable
      ' first. Rotations, moves and uniform scales skip that step.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        m_value.MakeDeformable()
      End If

      m_value.Transform(xform)

      ' The value is changed in place and Me is returned. Clearing the id detaches it from the
      ' document object it no longer matches.
      ReferenceID = Guid.Empty
      Return Me
    End Function

    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      ' A space morph is never treated as a similarity, so deformability is always turned on.
      m_value.MakeDeformable()

      xmorph.Morph(m_value)

      ReferenceID = Guid.Empty
      Return Me
    End Function

#End Region

#Region "Serialisation"


    ''' <summary>
    ''' Stores the keys "RefID", "ON_Data" and "Style". "ON_Data" is written only when the value
    ''' exists and converts to bytes, so Read must treat it as optional.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetGuid("RefID", m_ref_guid)
      If Me.m_value IsNot Nothing Then
        Dim data = GH_Convert.CommonObjectToByteArray(m_value)
        If data IsNot Nothing Then
          writer.SetByteArray("ON_Data", data)
        End If
      End If
      ModelData.Write(writer, "Style", m_style)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Caches, id, style and value are reset first, so a missing key leaves a default rather than
      ' stale state. Resetting the id also disposes any cached ObjRef for another object.
      ClearCaches()
      ReferenceID = Guid.Empty
      Style = Nothing
      Value = Nothing

      ' The field is set directly, bypassing the ReferenceID setter, because the ObjRef was
      ' already handled above.
      m_ref_guid = reader.GetGuid("RefID")
      If reader.ItemExists("ON_Data") Then
        Dim data = reader.GetByteArray("ON_Data")
        Me.m_value = GH_Convert.ByteArrayToCommonObject(Of AnnotationBase)(data)
      End If
      ModelData.Read(reader, "Style", m_style)

      ' A referenced item reloads from the document, which replaces the deserialized value and
      ' style.
      If ReferenceID <> Guid.Empty Then LoadGeometry()
      Return True
    End Function

#End Region

#Region "culling"
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property
#End Region

#Region "Preview"

    ''' <summary>
    ''' Nothing is drawn in the mesh pass, because all annotation drawing happens in
    ''' DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Me.m_value Is Nothing OrElse Not Me.m_value.IsValid Then Return

      Dim doc = Instances.ActiveRhinoDoc

      ' The display copy is built once and reused until ClearCaches. Field text is evaluated only
      ' at this point.
      If m_display Is Nothing Then
        m_display = CreateDisplay(Me.m_value)

        Dim rdim = TryCast(m_display, Dimension)
        If rdim IsNot Nothing Then
          ' Dimensions are parsed from their text formula and other annotations from their text
          ' with fields. The evaluated parts, joined by newlines, become the display copy's plain
          ' text, while m_value keeps the original formula.
          Dim text = rdim.TextFormula.Trim()
          If Not String.IsNullOrWhiteSpace(text) AndAlso doc IsNot Nothing Then
            Dim parts As List(Of String) = Nothing
            If TextFields.TryParse(text, doc, parts) Then
              m_display.PlainText = String.Join(Environment.NewLine, parts)
            End If
          End If
        Else
          Dim text = m_display.PlainTextWithFields
          If Not String.IsNullOrWhiteSpace(text) AndAlso doc IsNot Nothing Then
            Dim parts As List(Of String) = Nothing
            If TextFields.TryParse(text, doc, parts) Then
              m_display.PlainText = String.Join(Environment.NewLine, parts)
            End If
          End If
        End If
      End If

      ' An annotation without a parent style borrows the document's current style for display. The
      ' id comparison re-applies it only when the current style differs, and existing overrides
      ' are laid back on top.
      If m_value.ParentDimensionStyle Is Nothing AndAlso doc IsNot Nothing Then
        Dim currentStyle = doc.DimStyles.Current
        If m_display.DimensionStyleId <> currentStyle.Id Then
          m_display.ParentDimensionStyle = currentStyle
          If m_value.HasPropertyOverrides Then
            m_display.SetOverrideDimStyle(m_value.DimensionStyle)
          End If
        End If

        ' An explicit scale override is respected. Only model viewports adopt the current style's
        ' scale, so other viewport types keep the display copy's own scale.
        If Not m_value.IsPropertyOverridden(DimensionStyle.Field.DimensionScale) Then
          If args.Pipeline.Viewport.ViewportType = ViewportType.StandardModelingViewport Then
            'in a modelling view the preview dimension scale equals the current style dimension scale,
            'so the dimension object itself is being scaled
            m_display.DimensionScale = currentStyle.DimensionScale
          End If
        End If
      End If

      ' Drawn in the preview colour rather than the annotation's own colours.
      args.Pipeline.DrawAnnotation(m_display, args.Color)
    End Sub

    ''' <summary>
    ''' Returns a shallow copy with its parent style flattened into overrides. Non-overridden fields
    ''' are copied from the parent into the annotation's effective style and flagged. The copy gets
    ''' the Unset style id, so it no longer depends on its parent style.
    ''' </summary>
    Public Shared Function CreateDisplay(annotation As AnnotationBase) As AnnotationBase
      Dim a = CType(annotation.DuplicateShallow(), AnnotationBase)
      If annotation.ParentDimensionStyle IsNot Nothing Then
        Dim ds1 = annotation.ParentDimensionStyle
        Dim ds2 = annotation.DimensionStyle
        a.DimensionStyleId = ModelAnnotationStyle.Unset.Id.Value
        a.SetOverrideDimStyle(CopyDimensionStyleFields(ds1, ds2, Function(ByVal field) Not annotation.IsPropertyOverridden(field)))
      End If
      Return a
    End Function
    ''' <summary>
    ''' Copies each field for which the predicate is true from source to target, flags it as
    ''' overridden on target, and returns the same target it was given. For example, a predicate
    ''' true only for TextHeight sets target.TextHeight to the source's value and flags only that
    ''' field.
    ''' </summary>
    Friend Shared Function CopyDimensionStyleFields(source As DimensionStyle, target As DimensionStyle, predicate As Predicate(Of DimensionStyle.Field)) As DimensionStyle
      For Each field As DimensionStyle.Field In [Enum].GetValues(GetType(DimensionStyle.Field))
        ' Fields whose enum value is 2 or less are never copied or flagged.
        If field <= 2 Then Continue For

        If predicate(field) Then
          Select Case field
            Case DimensionStyle.Field.ExtensionLineExtension
              target.ExtensionLineExtension = source.ExtensionLineExtension
            Case DimensionStyle.Field.ExtensionLineOffset
              target.ExtensionLineOffset = source.ExtensionLineOffset
            Case DimensionStyle.Field.Arrowsize
              target.ArrowLength = source.ArrowLength
            Case DimensionStyle.Field.LeaderArrowsize
              target.LeaderArrowLength = source.LeaderArrowLength
            Case DimensionStyle.Field.Centermark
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
            Case DimensionStyle.Field.Alternate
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
            Case DimensionStyle.Field.AltToleranceResolution
              target.AlternateToleranceResolution = source.AlternateToleranceResolution
            Case DimensionStyle.Field.ToleranceHeightScale
              target.ToleranceHeightScale = source.ToleranceHeightScale
            Case DimensionStyle.Field.BaselineSpacing
              target.BaselineSpacing = source.BaselineSpacing
            Case DimensionStyle.Field.DrawMask
              target.DrawTextMask = source.DrawTextMask
            Case DimensionStyle.Field.MaskColorSource
              target.MaskColorSource = source.MaskColorSource
            Case DimensionStyle.Field.MaskColor
              target.MaskColor = source.MaskColor
            Case DimensionStyle.Field.MaskBorder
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
            Case DimensionStyle.Field.TextmoveLeader
              target.TextMoveLeader = source.TextMoveLeader
            Case DimensionStyle.Field.ArclengthSymbol
              target.ArcLengthSymbol = source.ArcLengthSymbol
            Case DimensionStyle.Field.StackTextheightScale
              target.StackHeightScale = source.StackHeightScale
            Case DimensionStyle.Field.StackFormat
              target.StackFractionFormat = source.StackFractionFormat
            Case DimensionStyle.Field.AltRound
              target.AlternateRoundoff = source.AlternateRoundoff
            Case DimensionStyle.Field.Round
              target.Roundoff = source.Roundoff
            Case DimensionStyle.Field.AngularRound
              target.AngularRoundoff = source.AngularRoundoff
            Case DimensionStyle.Field.AltZeroSuppress
              target.AlternateZeroSuppress = source.AlternateZeroSuppress
            Case DimensionStyle.Field.AngleZeroSuppress
              target.AngleZeroSuppress = source.AngleZeroSuppress
            Case DimensionStyle.Field.ZeroSuppress
              target.ZeroSuppress = source.ZeroSuppress
            Case DimensionStyle.Field.AltBelow
              target.AlternateBelowLine = source.AlternateBelowLine
            Case DimensionStyle.Field.ArrowType1
              target.ArrowType1 = source.ArrowType1
            Case DimensionStyle.Field.ArrowType2
              target.ArrowType2 = source.ArrowType2
            Case DimensionStyle.Field.LeaderArrowType
              target.LeaderArrowType = source.LeaderArrowType
            Case DimensionStyle.Field.ArrowBlockId1
              target.ArrowBlockId1 = source.ArrowBlockId1
            Case DimensionStyle.Field.ArrowBlockId2
              target.ArrowBlockId2 = source.ArrowBlockId2
            Case DimensionStyle.Field.LeaderArrowBlock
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
            Case DimensionStyle.Field.LeaderContentAngle
              target.LeaderContentAngle = source.LeaderContentAngle
            Case DimensionStyle.Field.LeaderHasLanding
              target.LeaderHasLanding = source.LeaderHasLanding
            Case DimensionStyle.Field.LeaderLandingLength
              target.LeaderLandingLength = source.LeaderLandingLength
            Case DimensionStyle.Field.CentermarkStyle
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
            Case DimensionStyle.Field.DimTextAngleStyle
              target.DimTextAngleType = source.DimTextAngleType
            Case DimensionStyle.Field.DimRadialTextAngleStyle
              target.DimRadialTextAngleType = source.DimRadialTextAngleType
            Case DimensionStyle.Field.TextUnderlined
              target.TextUnderlined = source.TextUnderlined
            Case DimensionStyle.Field.DimensionLengthDisplay
              target.DimensionLengthDisplay = source.DimensionLengthDisplay
            Case DimensionStyle.Field.AlternateDimensionLengthDisplay
              target.AlternateDimensionLengthDisplay = source.AlternateDimensionLengthDisplay
            Case DimensionStyle.Field.ForceDimLine
              target.ForceDimensionLineBetweenExtensionLines = source.ForceDimensionLineBetweenExtensionLines
            Case DimensionStyle.Field.ArrowFit
              target.FitArrow = source.FitArrow
            Case DimensionStyle.Field.TextFit
              target.FitText = source.FitText
            Case DimensionStyle.Field.DecimalSeparator
              target.DecimalSeparator = source.DecimalSeparator
          End Select
          ' Runs for every field that passes the predicate, including values with no case above,
          ' so such fields are flagged without any value being copied.
          target.SetFieldOverride(field)
        End If
      Next
      Return target
    End Function

#End Region

    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Me.Value Is Nothing Then Return False
      ' An invalid value is baked only if the user accepts it through the central settings prompt,
      ' which receives the lower-cased type name.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant()) Then Return False

      Dim context = PushContentContext.Bake.Content(doc, att)
      Dim geometry As GeometryBase = Nothing
      If Not Me.GetGeometryContent(context, geometry) Then
        Return False
      Else
        obj_guid = doc.Objects.Add(geometry, att)
        ' Baking succeeds only when the document returns a non-empty object id.
        Return obj_guid <> Guid.Empty
      End If
    End Function

    Private Function GetGeometryContent(context As PushContentContext, <Out> ByRef geometry As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.GetGeometryContent
      ' The stored style is pushed into the target context first. If nothing comes back, no
      ' geometry is produced.
      Dim dimensionStyle = ModelAnnotationStyle.PushReference(context, m_style)
      If dimensionStyle Is Nothing Then
        Return False
      Else
        ' A duplicate is used so the pushed style never changes this item's value. Overrides are
        ' reapplied after the parent style is replaced.
        Dim annotation = CType(Me.Value.Duplicate(), AnnotationBase)
        annotation.ParentDimensionStyle = dimensionStyle
        If Me.Value.HasPropertyOverrides Then
          annotation.SetOverrideDimStyle(Me.GetOverrides())
        End If

        geometry = annotation
        Return True
      End If
    End Function

#Region "Script Variable"
    Public Overrides Function ScriptVariable() As Object
      If m_value Is Nothing Then Return Nothing

      ' Scripts get a shallow copy. It is given the value's own parent style or, failing that, the
      ' stored style converted to a document-free style, and it is returned unstyled if neither
      ' exists.
      Dim ret = CType(m_value.DuplicateShallow(), AnnotationBase)
      'If there is no parent style, fall back to the stored style
      Dim style = If(m_value.ParentDimensionStyle,
        m_style?.ToDimensionStyle(Nothing))
      If style Is Nothing Then Return ret

      ret.ParentDimensionStyle = style

      ' Overrides are rebuilt only when the annotation's style id differs from the chosen style's
      ' id, so they sit on the new parent style.
      If m_value.HasPropertyOverrides AndAlso m_value.DimensionStyleId <> style.Id Then
        ret.SetOverrideDimStyle(CopyDimensionStyleFields(m_value.DimensionStyle, New DimensionStyle(), Function(ByVal field) m_value.IsPropertyOverridden(field)))
      End If

      Return ret
    End Function
#End Region

  End Class

End Namespace
