' Wraps a Rhino AnnotationBase as Grasshopper geometric data. Alongside it the class keeps the
' dimension style to draw and bake with, plus an optional reference to a Rhino document object.
' Duplicate and DuplicateGeometry both go through DuplicateAnnotation, which each annotation type
' overrides. This base holds the shared state: the value, the style, the reference id, and two
' lazy caches (plane-aligned box corners and a display copy) that ClearCaches drops after any
' in-place change. Style overrides are kept apart from the parent style: GetOverrides extracts
' them, SetOverrides and GetGeometryContent put them back, and CreateDisplay merges parent and
' overrides for drawing. Serialization writes the reference id, the geometry bytes and the style,
' and Read calls LoadGeometry when an id is present.
Imports Rhino.Geometry

Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Annotations
  Partial Public MustInherit Class GH_AnnotationBase
    Inherits GH_GeometricGoo(Of AnnotationBase)
    Implements IGH_GeometricGooWithObjRef, IGH_PreviewData, IGH_BakeAwareData, IGH_PushAwareContentGeometry

#Region "Constructors"
    Protected Sub New()
    End Sub
    ''' <summary>
    ''' The style is taken from the annotation's parent dimension style, reached through a
    ''' null-conditional access.
    ''' </summary>
    Protected Sub New(annotation As AnnotationBase)
      MyBase.New(annotation)
      m_style = CType(annotation?.ParentDimensionStyle, GH_ModelDimensionStyle)
    End Sub
    ''' <summary>
    ''' An explicit style wins; only when it is Nothing is the annotation's parent dimension style
    ''' used instead.
    ''' </summary>
    Protected Sub New(annotation As AnnotationBase, style As GH_ModelDimensionStyle)
      MyBase.New(annotation)
      m_style = If(style, CType(annotation?.ParentDimensionStyle, GH_ModelDimensionStyle))
    End Sub
    ''' <summary>
    ''' Reference-only construction: no value is held until LoadGeometry resolves the id against a
    ''' document.
    ''' </summary>
    Protected Sub New(ref_guid As Guid)
      m_ref_guid = ref_guid
    End Sub
    ''' <summary>
    ''' Duplicates another annotation.
    ''' </summary>
    Protected Sub New(other As GH_AnnotationBase)
      ' Valid geometry is deep-copied. Invalid geometry is replaced by a fresh instance of the
      ' same runtime type, made through its parameterless constructor, so the copy keeps the
      ' concrete type but not the broken data. The parent style and the field overrides are then
      ' carried over explicitly, while the display and corner caches start empty and are rebuilt
      ' on demand.
      If (other.m_value IsNot Nothing) Then
        If (other.m_value.IsValid) Then
          Me.m_value = DirectCast(other.m_value.Duplicate(), AnnotationBase)
        Else
          Me.m_value = TryCast(Activator.CreateInstance(other.m_value.[GetType]()), AnnotationBase)
        End If
        Dim parentStyle = other.m_value.ParentDimensionStyle
        If parentStyle IsNot Nothing Then
          m_value.ParentDimensionStyle = parentStyle
        End If
        ' GetOverrides gives Nothing when the source has no overrides, in which case SetOverrides
        ' returns False and changes nothing.
        SetOverrides(other.GetOverrides())
      End If

      Me.m_style = other.m_style
      Me.m_ref_guid = other.m_ref_guid
    End Sub
    ''' <summary>
    ''' When referencing geometry from Rhino.
    ''' </summary>
    ''' <param name="objectReference"></param>
    Protected Sub New(objectReference As Rhino.DocObjects.ObjRef)
      ' The id is always kept. The ObjRef itself is held only when the object lives in a headless
      ' document, and GetObjRef prefers it over the id.
      Me.m_ref_guid = objectReference.ObjectId
      Dim rhObj = objectReference.[Object]()
      If rhObj IsNot Nothing AndAlso rhObj.Document.IsHeadless Then
        Me.m_objref = New ObjRef(rhObj)
      End If
    End Sub
    ''' <summary>
    ''' Returns a new ObjRef wrapping the held one when present, otherwise one built from
    ''' ReferenceID alone, and Nothing for unreferenced data.
    ''' </summary>
    Private Function IGH_GeometricGooWithObjRef_GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If m_objref IsNot Nothing Then Return New ObjRef(m_objref)
      If ReferenceID <> Guid.Empty Then Return New ObjRef(Nothing, ReferenceID)
      Return Nothing
    End Function
#End Region

#Region "IGH_Goo"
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
        Return GH_Format.FormatAnnotationValidity(m_value, Me.TypeName)
      End Get
    End Property

    ''' <summary>
    ''' Try to represent this annotation with a bounding box.
    ''' </summary>
    Private ReadOnly Property Corners As Point3d()
      Get
        ' Computed once and reused until ClearCaches sets m_corners to Nothing. The getter reads
        ' m_value without a null check, so callers test for a null value first, as Boundingbox and
        ' GetBoundingBox do.
        If m_corners Is Nothing Then
          Using geo = m_value.Duplicate()
            ' A duplicate is moved by a change of basis between world XY and the annotation's
            ' plane and boxed there. Its eight corners are then mapped back with the opposite
            ' change of basis, so they describe a box aligned with the annotation's own plane
            ' rather than with the world axes. Only the duplicate is moved, and it is disposed at
            ' the end of the Using block.
            Dim xf = Rhino.Geometry.Transform.ChangeBasis(Plane.WorldXY, m_value.Plane)
            geo.Transform(xf)

            Dim bbox = geo.GetBoundingBox(True)
            Dim xf_inv = Rhino.Geometry.Transform.ChangeBasis(m_value.Plane, Plane.WorldXY)

            If bbox.IsValid Then
              m_corners = bbox.GetCorners.[Select](Function(x) xf_inv * x).ToArray
            Else
              ' An invalid box caches an empty array, so the work is not repeated on later calls.
              m_corners = Array.Empty(Of Point3d)()
            End If
          End Using
        End If
        Return m_corners
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If m_value Is Nothing Then Return BoundingBox.Empty
        Return New BoundingBox(Corners)
      End Get
    End Property
    ''' <summary>
    ''' Builds the box from the same cached corners, each put through xform.
    ''' </summary>
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If m_value Is Nothing Then Return BoundingBox.Empty
      Return New BoundingBox(Corners, xform)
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
    ''' Duplicates the overrides from the parent style.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetOverrides() As DimensionStyle
      ' Only fields flagged as overridden on the annotation are copied from its DimensionStyle
      ' into a new blank style, where each copied field is marked overridden. No value or no
      ' overrides gives Nothing.
      If m_value IsNot Nothing AndAlso m_value.HasPropertyOverrides Then
        Dim ds = CopyDimensionStyleFields(m_value.DimensionStyle, New DimensionStyle(), Function([field]) m_value.IsPropertyOverridden([field]))
        Return ds
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Override the annotation style using the provided style.
    ''' </summary>
    ''' <param name="style"></param>
    ''' <returns></returns>
    Public Function SetOverrides(style As DimensionStyle) As Boolean
      If m_value Is Nothing Then Return False
      If style Is Nothing Then Return False
      ' An annotation without a style id is given a fixed id before the override style is applied.
      If m_value.DimensionStyleId = Guid.Empty Then
        m_value.DimensionStyleId = New Guid("{25b90869-0022-4e04-b498-98b4175f65fd}")
      End If
      ' The result of SetOverrideDimStyle is passed through as the return value.
      Return m_value.SetOverrideDimStyle(style)
    End Function

    Public Property Style As GH_ModelDimensionStyle
      Get
        Return m_style
      End Get
      Set(value As GH_ModelDimensionStyle)
        m_style = value
      End Set
    End Property
    ''' <summary>
    ''' The getter returns the text with its field expressions unevaluated, while the setter assigns
    ''' PlainText. A null value makes the getter return Nothing and the setter ignore its input.
    ''' </summary>
    Friend Overridable Property TextFormula As String
      Get
        Return m_value?.PlainTextWithFields
      End Get
      Set(value As String)
        If Me.m_value Is Nothing Then Return
        m_value.PlainText = value
      End Set
    End Property

    Public Overrides Function ToString() As String
      If Value Is Nothing Then Return "Null Annotation"
      Dim referenced = String.Empty
      If IsReferencedGeometry Then referenced = "Referenced "
      Return String.Format("{0}Annotation", referenced)
    End Function
    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_guid
      End Get
      Set(value As Guid)
        Me.m_ref_guid = value
        ' Setting an id that differs from the held ObjRef's object disposes that ObjRef, so
        ' GetObjRef and LoadGeometry fall back to the id; assigning the same id keeps it.
        If m_objref IsNot Nothing AndAlso m_objref.ObjectId <> Me.m_ref_guid Then
          m_objref.Dispose()
          m_objref = Nothing
        End If
      End Set
    End Property
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      ' The display copy is dropped unless it is the very same object as the value, so clearing
      ' caches never releases the value itself. The next DrawViewportWires rebuilds it.
      If Not Object.ReferenceEquals(Me.m_value, Me.m_display) Then
        Me.m_display = Nothing
      End If
      m_corners = Nothing
    End Sub
#End Region
#Region "Referenced geometry"

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        ' Counts as loaded only when a value is present and the style exists and reports its
        ' referenced data loaded.
        If m_value Is Nothing Then Return False
        Return m_style IsNot Nothing AndAlso m_style.IsReferencedDataLoaded
      End Get
    End Property
    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' Only referenced data or data holding an ObjRef is reloaded; anything else just reports
      ' IsGeometryLoaded.
      If Me.IsReferencedGeometry OrElse Me.m_objref IsNot Nothing Then
        ClearCaches()
        ' The held ObjRef's object takes precedence over looking up ReferenceID in doc. A missing
        ' object, or one that is not an annotation object, makes the load fail.
        Dim robj = If(Me.m_objref?.Object(), doc.Objects.FindId(ReferenceID))
        If TypeOf robj IsNot AnnotationObjectBase Then Return False
        Dim annotation = DirectCast(robj.Geometry, AnnotationBase)

        If annotation Is Nothing Then Return False
        Me.m_value = annotation
        ' The style is looked up after the value is swapped, so the style id comes from the
        ' document's annotation.
        m_style = doc.DimStyles.FindId(m_value.DimensionStyleId)
        Return True
      End If
      Return Me.IsGeometryLoaded
    End Function
#End Region
#Region "Transforms"
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      ' Only a transform that is not a similarity makes the annotation deformable first; moves,
      ' rotations and uniform scales are applied directly.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        m_value.MakeDeformable()
      End If
      m_value.Transform(xform)
      ' The value is changed in place and the same instance is returned. The reference is cleared
      ' because the geometry no longer matches the document object, and before the caches, so that
      ' the cleared caches keep the changed value.
      ReferenceID = Guid.Empty
      ClearCaches()
      Return Me
    End Function
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      ' A morph always makes the annotation deformable first. Like Transform, it changes the value
      ' in place, drops the reference and clears caches before returning the same instance, and
      ' invalid data returns Nothing.
      m_value.MakeDeformable()
      xmorph.Morph(m_value)
      ReferenceID = Guid.Empty
      ClearCaches()
      Return Me
    End Function
#End Region

#Region "Serialization"
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' "RefID" is always written. "ON_Data" is written only when there is a value that converts
      ' to bytes, and "Style" goes through GH_ModelData; Read expects the same keys.
      writer.SetGuid("RefID", m_ref_guid)
      If m_value IsNot Nothing Then
        Dim data = GH_Convert.CommonObjectToByteArray(m_value)
        If data IsNot Nothing Then
          writer.SetByteArray("ON_Data", data)
        End If
      End If
      GH_ModelData.Write(Of GH_ModelDimensionStyle)(writer, "Style", m_style)
      Return True
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' All state is reset first, so no earlier value, style, reference or cache survives a read.
      ' The reference is reset through the property, so a held ObjRef for another id is disposed.
      ClearCaches()
      ReferenceID = Guid.Empty
      Style = Nothing
      Value = Nothing

      m_ref_guid = reader.GetGuid("RefID")
      ' A missing "ON_Data" item leaves the value Nothing, matching what Write stores for a null
      ' annotation.
      If reader.ItemExists("ON_Data") Then
        Dim data = reader.GetByteArray("ON_Data")
        m_value = GH_Convert.ByteArrayToCommonObject(Of AnnotationBase)(data)
      End If
      GH_ModelData.Read(Of GH_ModelDimensionStyle)(reader, "Style", m_style)
      ' When a non-empty id was read, LoadGeometry is called straight away; its result is ignored
      ' and Read still returns True.
      If ReferenceID <> Guid.Empty Then LoadGeometry()
      Return True

    End Function
#End Region


    ''' <summary>
    ''' The clipping box is the plane-aligned box built from Corners.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property
    ''' <summary>
    ''' Annotations draw nothing in the mesh pass; all drawing happens in DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Me.m_value Is Nothing OrElse Not m_value.IsValid Then Return

      Dim doc = Instances.ActiveRhinoDoc
      ' The display copy is built once and reused until ClearCaches. Text fields are evaluated
      ' only at that build, against the active Rhino document, so later document changes appear
      ' only after the next cache clear.
      If m_display Is Nothing Then
        m_display = CreateDisplay(m_value)
        Dim displayDimension = TryCast(m_display, Dimension)

        If displayDimension IsNot Nothing Then
          ' Dimensions take their text from TextFormula, other annotations from
          ' PlainTextWithFields. When TryParse succeeds, its lines are joined with the platform
          ' newline and written to the display copy only, leaving the value's text untouched.
          ' Empty text or no active document keeps the duplicated text.
          Dim txt = displayDimension.TextFormula.Trim()

          If (Not String.IsNullOrWhiteSpace(txt)) AndAlso doc IsNot Nothing Then
            Dim trans As List(Of String) = Nothing

            If Rhino.Runtime.TextFields.TryParse(txt, doc, trans) Then
              m_display.PlainText = String.Join(Environment.NewLine, trans)
            End If
          End If
        Else
          Dim txt = m_display.PlainTextWithFields
          If (Not String.IsNullOrWhiteSpace(txt)) AndAlso doc IsNot Nothing Then
            Dim trans As List(Of String) = Nothing

            If Rhino.Runtime.TextFields.TryParse(txt, doc, trans) Then
              m_display.PlainText = String.Join(Environment.NewLine, trans)
            End If
          End If
        End If
      End If
      If m_value.ParentDimensionStyle Is Nothing Then
      End If
      args.Pipeline.DrawAnnotation(m_display, args.Color)
    End Sub
    ''' <summary>
    ''' Duplicate is called on the argument without a check, so it must not be Nothing. With a
    ''' parent style, the copy gets that parent plus an override style in which every field the
    ''' annotation does not override is filled from the parent. For example, with only TextHeight
    ''' overridden, TextHeight keeps the annotation's value and every other handled field comes from
    ''' the parent.
    ''' </summary>
    Public Shared Function CreateDisplay(annotation As AnnotationBase) As AnnotationBase
      Dim annotation_ = annotation
      Dim display As AnnotationBase = DirectCast(annotation_.Duplicate(), AnnotationBase)
      If annotation_.ParentDimensionStyle IsNot Nothing Then
        Dim actualStyle As DimensionStyle = annotation_.ParentDimensionStyle

        Dim [overrides] = annotation_.DimensionStyle

        display.ParentDimensionStyle = actualStyle
        display.SetOverrideDimStyle(CopyDimensionStyleFields(actualStyle, [overrides], Function([field]) Not annotation_.IsPropertyOverridden([field])))
      End If
      Return display
    End Function
    ''' <summary>
    ''' Walks every DimensionStyle.Field value. For each value above 2 that the predicate accepts,
    ''' it copies the matching property from source to target and marks that field overridden on
    ''' target, then returns target itself. GetOverrides passes "is overridden" to collect overrides
    ''' into a blank style; CreateDisplay passes "is not overridden" to fill the rest from the
    ''' parent.
    ''' </summary>
    Friend Shared Function CopyDimensionStyleFields(source As DimensionStyle, target As DimensionStyle, predicate As Predicate(Of DimensionStyle.Field)) As DimensionStyle
      For Each field As DimensionStyle.Field In [Enum].GetValues(GetType(DimensionStyle.Field))
        If field > 2 AndAlso predicate.Invoke(field) Then
          ' Several field names differ from the property they copy: Arrowsize sets ArrowLength,
          ' MaskBorder sets MaskOffset and Alternate sets AlternateUnitsDisplay.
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
              target.LeaderContentAngleRadians = source.LeaderContentAngleRadians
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
          ' The override flag is set after the Select, for every field that passed the test.
          target.SetFieldOverride([field])
        End If
      Next
      Return target
    End Function

    ''' <summary>
    ''' Bake geometry to a Rhino document.
    ''' </summary>
    ''' <param name="doc">The Rhino document.</param>
    ''' <param name="att">A set of baking options.</param>
    ''' <param name="obj_guid">When the method is successful, contains the <see cref="Guid"/> of the object in the Rhino model.</param>
    ''' <returns>True on success; false on failure.</returns>
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' A null value always fails, and an invalid one is baked only if the user agrees through
      ' CentralSettings.
      If Value Is Nothing Then Return False
      If Not IsValid Then
        If Not CentralSettings.UserOkayWithBakingInvalidObject([TypeName].ToLowerInvariant()) Then
          Return False
        End If
      End If

      ' obj_guid is assigned only when Add runs, so on earlier failures it keeps what the caller
      ' passed.
      Dim context = PushContentContext.Bake.Content(doc, att)
      Dim geometry As GeometryBase = Nothing

      If Not GetGeometryContent(context, geometry) Then Return False

      obj_guid = doc.Objects.Add(geometry, att)
      ' Success means the document returned a non-empty id.
      Return obj_guid <> Guid.Empty
    End Function


    ''' <summary>
    ''' Try to assign the correct dimension style.
    ''' </summary>
    ''' <param name="context"></param>
    ''' <param name="geometry"></param>
    ''' <returns></returns>
    Private Function GetGeometryContent(context As PushContentContext, ByRef geometry As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.GetGeometryContent
      ' PushReference resolves the style for the context's target, and without a style there is no
      ' geometry. A duplicate of the value is then parented to that style, and the value's own
      ' overrides are put back through GetOverrides, so the baked object keeps both without Value
      ' being changed.
      Dim dimStyle As DimensionStyle = GH_ModelDimensionStyle.PushReference(context, m_style)
      If dimStyle Is Nothing Then Return False
      Dim geometry_ = DirectCast(Value.Duplicate(), AnnotationBase)

      geometry_.ParentDimensionStyle = dimStyle
      If Value.HasPropertyOverrides Then
        geometry_.SetOverrideDimStyle(GetOverrides())
      End If
      geometry = geometry_
      Return True
    End Function

#Region "Script variable target"
    Public Overrides Function ScriptVariable() As Object
      ' Scripts get a shallow duplicate of the value, or Nothing when there is no value.
      Return TryCast(Me.m_value, GeometryBase)?.DuplicateShallow()
    End Function
#End Region

    ''' <summary>
    ''' Style used by this annotation.
    ''' </summary>
    Protected m_style As GH_ModelDimensionStyle
    ''' <summary>
    ''' Used to store the text that should be visible in the viewports.
    ''' </summary>
    Protected m_display As AnnotationBase
    ''' <summary>
    ''' Corners cached by the Corners property: Nothing means not yet computed, and an empty array
    ''' means the box was invalid.
    ''' </summary>
    Protected m_corners As Point3d()
    ''' <summary>
    ''' Unique instance identifier.
    ''' </summary>
    Protected m_ref_guid As Guid = Guid.Empty
  End Class
End Namespace
