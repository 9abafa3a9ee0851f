' Wraps a Rhino annotation (text, leader or dimension) as Grasshopper geometric goo. It keeps a
' private copy of the annotation and holds the style and per-object overrides separately in
' m_style and m_overrides; the constructors, the Value setter and LoadGeometry clear the copy's
' own dimension-style id. Display, bounding boxes, baking and script output each build a working
' copy by setting a base style and then layering the overrides on top. The preview caches that
' copy in m_display, along with world-space corners and a CRC of the document's current style;
' ClearCaches, the Value setter and LoadGeometry reset those caches. Referenced objects keep a
' document id and an owned ObjRef, which is disposed when it is replaced or no longer matches the
' id.
Imports System.ComponentModel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Annotations
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Runtime
Imports GH_IO.Serialization
Imports System.IO
Imports System.Linq

Namespace Grasshopper.Kernel.Types

  Partial Public MustInherit Class GH_AnnotationBase
    Inherits GH_GeometricGoo(Of AnnotationBase)
    Implements IGH_GeometricGooWithObjRef
    Implements IGH_PreviewData
    Implements IGH_BakeAwareData
    Implements Rhinoceros.IGH_PushAwareContentGeometry

#Region "GetObjRef and IGH_Goo Members"

    ''' <summary>
    ''' Built from NaN corners, so it is never IsValid. The bounding-box members return it only when
    ''' Corners is empty, which happens only while m_value is Nothing.
    ''' </summary>
    Private Shared ReadOnly EmptyBoundingBox As New BoundingBox(New Point3d(Double.NaN, Double.NaN, Double.NaN), New Point3d(Double.NaN, Double.NaN, Double.NaN))

    ''' <summary>
    ''' Leaves the value, style, overrides and reference id all unset.
    ''' </summary>
    Protected Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' This constructor can be used by derived classes to perform necessary initialization, such as Assigning the private member variables
    ''' </summary>
    Protected Sub New(annotation As AnnotationBase)
      ' Stores a duplicate, so later edits to the caller's annotation do not reach this goo. The
      ' overrides are read from the original annotation, resolved in the document that owns its
      ' parent style, or in the active document when it has no parent style.
      MyBase.New(DirectCast(annotation.Duplicate(), AnnotationBase))
      m_overrides = ModelAnnotationStyle.Attributes.From(annotation, If(annotation?.ParentDimensionStyle?.Document, Instances.ActiveRhinoDoc))
      m_style = annotation?.ParentDimensionStyle
      ' The stored copy keeps no document style id. m_style carries the style instead, and
      ' CreateDisplay, DuplicateValue and PushGeometry attach it again when a styled copy is
      ' needed.
      m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id
    End Sub
    Protected Sub New(annotation As AnnotationBase, style As ModelAnnotationStyle)
      MyBase.New(DirectCast(annotation.Duplicate(), AnnotationBase))
      m_overrides = ModelAnnotationStyle.Attributes.From(annotation, If(annotation?.ParentDimensionStyle?.Document, Instances.ActiveRhinoDoc))
      ' An explicit style wins. When style is Nothing, the annotation's parent dimension style is
      ' used.
      m_style = If(style, CType(annotation?.ParentDimensionStyle, ModelAnnotationStyle))
      m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id
    End Sub
    ''' <summary>
    ''' This constructor is used to make sure that references are parsed correctly by derived classes
    ''' </summary>
    ''' <param name="ref_guid">Reference ID of the geometry</param>
    Protected Sub New(ref_guid As Guid)
      ' Reference-only construction: no geometry, style or overrides exist until LoadGeometry
      ' resolves the id.
      m_ref_guid = ref_guid
    End Sub

    ''' <summary>
    ''' Discarding the built-in assignment operators of MemberwiseClone, this member
    ''' allows derived classes the opportunity to build their own implementation
    ''' of this.
    ''' </summary>
    ''' <param name="other">Other instance.</param>
    Protected Sub New(other As GH_AnnotationBase)
      ' Copy constructor. The annotation is duplicated, but the overrides and style objects are
      ' shared with other by assignment. No ObjRef or caches are copied, so the new instance can
      ' only reload through ReferenceID and the base LoadGeometry.
      MyBase.New(DirectCast(other.m_value?.Duplicate(), AnnotationBase))
      m_overrides = other.m_overrides
      m_style = other.m_style
      If m_value IsNot Nothing Then
        m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id
      End If
      m_ref_guid = other.m_ref_guid
    End Sub

    Protected Sub New(objectReference As ObjRef)
      ' Keeps only the document and id in a fresh ObjRef owned by this instance. The geometry is
      ' read later by LoadGeometry, which disposes this ObjRef if a different one replaces it.
      m_ref_guid = objectReference.ObjectId
      m_objref = New ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub

    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      ' Hands out a copy, so callers can dispose it without affecting m_objref. A bare id gives a
      ' reference with no document, and goo with neither an ObjRef nor an id gives Nothing.
      If m_objref IsNot Nothing Then
        Return New ObjRef(m_objref)
      ElseIf ReferenceID <> Guid.Empty Then
        Return New ObjRef(Nothing, ReferenceID)
      Else
        Return Nothing
      End If
    End Function
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateAnnotation()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateAnnotation()
    End Function
    ''' <summary>
    ''' Builds a separate annotation bound to the given style. It takes a deep copy, sets the style
    ''' as parent (clearing the id when there is none), and then layers the overrides on the
    ''' resulting effective style.
    ''' </summary>
    Private Function DuplicateValue(parentDimensionStyle As Rhino.DocObjects.DimensionStyle) As AnnotationBase
      If m_value Is Nothing Then Return Nothing
      ' The shallow copy is taken from a fresh deep duplicate, so editing dup does not touch
      ' m_value.
      Dim dup As AnnotationBase = CType(m_value.Duplicate().DuplicateShallow(), AnnotationBase)
      dup.ParentDimensionStyle = parentDimensionStyle
      If dup.ParentDimensionStyle Is Nothing Then
        dup.DimensionStyleId = ModelAnnotationStyle.Unset.Id
      End If
      If [Overrides] IsNot Nothing Then
        ' The overrides are turned into a style using dup's current effective style as the base.
        ' The parent style must therefore be set before this step.
        dup.SetOverrideDimStyle([Overrides].ToDimensionStyle(dup.DimensionStyle))
      End If
      ' Reassigning the font to itself applies it again after the style changes above, so the
      ' copy's text uses the effective font.
      dup.Font = dup.Font
      Return dup
    End Function
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return (m_value IsNot Nothing) AndAlso m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatAnnotationValidity(m_value, TypeName)
      End Get
    End Property

    ''' <summary>
    ''' Lazily computes and caches world-space corner points of the rendered annotation. The cache
    ''' lasts until ClearCaches, the Value setter or a preview rebuild sets m_corners to Nothing. A
    ''' non-null value always yields at least one point.
    ''' </summary>
    Private ReadOnly Property Corners As Point3d()
      Get
        If m_value Is Nothing Then Return Array.Empty(Of Point3d)
        If (m_corners Is Nothing) Then
          ' Measures a styled display copy built against the active document, not m_value itself,
          ' so the transform below leaves the stored annotation untouched. The Using block
          ' disposes the copy after measuring.
          Using display = CreateDisplay(m_value, Instances.ActiveRhinoDoc)

            ' The box is taken after a change of basis between world XY and the annotation plane.
            ' The swapped ChangeBasis call below maps the corners back, so the box is aligned with
            ' the annotation's plane rather than with the world axes.
            Dim xf As Transform = Rhino.Geometry.Transform.ChangeBasis(Plane.WorldXY, m_value.Plane)
            display.Transform(xf)

            Dim bbox As BoundingBox = display.GetBoundingBox(Rhino.Geometry.Transform.Identity)

            Dim scale_xf As Transform = Rhino.Geometry.Transform.ChangeBasis(m_value.Plane, Plane.WorldXY)
            ' Text lying in its plane is scaled by the dimension scale, text facing the camera gets no bounding box.
            Dim s As Double = 1.0
            If display.AnnotationType = AnnotationType.Text Then
              Dim text As TextEntity = DirectCast(display, TextEntity)
              If (text.TextOrientation = TextOrientation.InPlane) Then
                ' The scale comes from the overrides, else from the style, else it is 1. Example:
                ' with no overrides and a style scale of 10, s is 10, so a frame corner at (2, 1,
                ' 0) becomes (20, 10, 0) before it is mapped back through scale_xf.
                s = If([Overrides]?.DimensionScale, (Style?.DimensionScale).GetValueOrDefault(1.0))
              Else
                ' Camera-facing text gets the NaN box. That box is invalid, so the corner list
                ' comes out empty and falls back to the plane origin below.
                bbox = EmptyBoundingBox
              End If
            End If
            Dim scale_dim As Transform = Rhino.Geometry.Transform.Scale(Point3d.Origin, s)
            ' apply s - scale to the bounding box. and get the corners
            m_corners = If(bbox.IsValid, bbox.GetCorners().Select(Function(x) scale_xf * scale_dim * x).ToArray(), Array.Empty(Of Point3d)())
          End Using
          'if corners is empty then get plane origin point to display 
          If (m_corners.Length = 0) Then
            ' A single plane-origin point keeps Boundingbox from ever returning the NaN box while
            ' a value exists.
            m_corners = { m_value.Plane.Origin }
          End If
        End If
        Return m_corners
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        Dim pts As Point3d() = Me.Corners
        Return If(pts.Length = 0, EmptyBoundingBox, New BoundingBox(pts))
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      Dim pts As Point3d() = Me.Corners
      ' The corners are transformed before they are boxed, so a rotating xform gives the box of
      ' the eight moved corners rather than a transformed world box.
      Return If(pts.Length = 0, EmptyBoundingBox, New BoundingBox(pts, xform))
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

    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetOverrides() As DimensionStyle
      Return [Overrides].ToDimensionStyle(Nothing)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function SetOverrides(style As DimensionStyle) As Boolean
      ' Replaces the overrides wholesale from the given style, with no document, and reports True
      ' in every case.
      [Overrides] = ModelAnnotationStyle.Attributes.From(style, Nothing)
      Return True
    End Function

    Public Overloads Overrides Property Value As AnnotationBase
      Get
        Return MyBase.Value
      End Get
      Set(value As AnnotationBase)
        ' Assigning the instance that is already held does nothing, so the caches survive
        ' re-setting the same object.
        If ReferenceEquals(m_value, value) Then Return
        ' The overrides are captured from the incoming annotation before it is duplicated,
        ' resolved in its parent style's document or in the active one. m_style is left as it was.
        m_overrides = ModelAnnotationStyle.Attributes.From(value, If(value?.ParentDimensionStyle?.Document, Instances.ActiveRhinoDoc))
        MyBase.Value = CType(value?.Duplicate(), AnnotationBase)
        m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id
        ' The corner and preview caches describe the old value and must be dropped.
        m_corners = Nothing
        m_display = Nothing
      End Set
    End Property

    Public Property [Overrides] As ModelAnnotationStyle
      Get
        Return m_overrides
      End Get
      Set(value As ModelAnnotationStyle)
        m_overrides = value
      End Set
    End Property

    Public Property Style As ModelAnnotationStyle
      Get
        Return m_style
      End Get
      Set(value As ModelAnnotationStyle)
        m_style = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the text as displayed formatted as plain text with fields (no RTF).
    ''' </summary>
    Friend Overridable Property PlainText As String
      Get
        Return m_value?.PlainTextWithFields
      End Get
      Set(value As String)
        ' Only an ordinal difference in the plain text rewrites RichText, so a change of letter
        ' case alone counts. The new plain text is converted to RTF.
        If m_value IsNot Nothing AndAlso Not String.Equals(m_value.PlainTextWithFields, value, StringComparison.Ordinal) Then
          m_value.RichText = AnnotationBase.PlainTextToRtf(value)
        End If
      End Set
    End Property
    Public Overrides Function ToString() As String
      If m_value Is Nothing Then Return "Null Annotation"
      Dim prefix As String = String.Empty
      ' Gives "Referenced Annotation" for referenced goo and "Annotation" otherwise.
      If IsReferencedGeometry Then prefix = "Referenced "
      Return String.Format("{0}Annotation", prefix)
    End Function
    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_guid
      End Get
      Set
        m_ref_guid = Value
        ' A stored ObjRef that points at a different object is disposed and dropped, so a later
        ' LoadGeometry cannot resolve the old object. Setting the same id keeps the ObjRef.
        If (m_objref IsNot Nothing) AndAlso (m_objref.ObjectId <> m_ref_guid) Then
          m_objref.Dispose()
          m_objref = Nothing
        End If
      End Set
    End Property

    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      ' The preview copy is kept only when it is the very object held in m_value; a separate copy
      ' is rebuilt on the next draw.
      If Not ReferenceEquals(m_value, m_display) Then m_display = Nothing
      m_corners = Nothing
      ' Resets the remembered document-style CRC that DrawViewportWires compares against.
      m_parent_crc = 0UI
    End Sub

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        If m_value Is Nothing Then Return False

        ' Loaded means a value plus a style. A style that is itself referenced data must also be
        ' loaded, and a value with no style counts as not loaded.
        Return (m_style IsNot Nothing) AndAlso
               (Not (DirectCast(m_style, IGH_ReferencedData).IsReferencedData) OrElse
                 DirectCast(m_style, IGH_ReferencedData).IsReferencedDataLoaded)
      End Get
    End Property
    Public Overrides Function LoadGeometry() As Boolean
      ' Only an ObjRef that carries a document is resolved here; otherwise the base class handles
      ' loading.
      If m_objref?.Document IsNot Nothing Then
        Return LoadGeometry(m_objref)
      Else
        Return MyBase.LoadGeometry()
      End If
    End Function
    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' Goo that is not referenced loads nothing. The result still reports whether a value and
      ' style are present.
      If IsReferencedGeometry Then
        LoadGeometry(New ObjRef(doc, ReferenceID))
      End If
      Return IsGeometryLoaded
    End Function
    Private Overloads Function LoadGeometry(objRef As ObjRef) As Boolean
      ' The caches are cleared first because the value may change, or become Nothing, below.
      ClearCaches()
      ' Takes ownership of objRef. The previous ObjRef is disposed unless it is the same instance.
      If Not ReferenceEquals(objRef, m_objref) Then
        m_objref?.Dispose()
        m_objref = objRef
      End If
      Dim annotation = TryCast(objRef.Object()?.Geometry, AnnotationBase)
      ' Only geometry whose runtime type fits the derived class's ValueType is accepted. Anything
      ' else, including a deleted or missing object, clears the value, style and overrides.
      If annotation IsNot Nothing AndAlso ValueType.IsAssignableFrom(annotation.[GetType]()) Then
        ' The style is looked up from the document object's style id before the copy's own id is
        ' cleared.
        m_style = objRef.Document.DimStyles.FindId(annotation.DimensionStyleId)
        m_overrides = ModelAnnotationStyle.Attributes.From(annotation, objRef.Document)
        m_value = TryCast(annotation.Duplicate(), AnnotationBase)
        m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id
      Else
        m_style = Nothing
        m_overrides = Nothing
        m_value = Nothing
      End If
      Return m_value IsNot Nothing
    End Function

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then
        Return Nothing
      End If
      ' Transforms that do not preserve shape, such as shear or non-uniform scale, first get the
      ' annotation prepared with MakeDeformable.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        m_value.MakeDeformable()
      End If
      m_value.Transform(xform)
      ' The transformed geometry no longer matches the document object, so the id is cleared.
      ' Through the ReferenceID setter, this also disposes a stored ObjRef.
      ReferenceID = Guid.Empty
      Return Me
    End Function
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then
        Return Nothing
      End If
      ' Approximates the morph by moving one frame. A world-XY plane at the centre of the
      ' annotation's box is morphed, and the annotation follows it with a plane-to-plane
      ' transform. If the morph fails, the two planes are equal and the transform is the identity.
      Dim box As BoundingBox = m_value.GetBoundingBox(True)
      Dim basePlane As Plane = Plane.WorldXY
      basePlane.Origin = box.Center
      Dim morph_plane As Plane = basePlane
      If Not xmorph.Morph(morph_plane) Then
        morph_plane = basePlane
      End If
      Dim xform As Transform = Rhino.Geometry.Transform.PlaneToPlane(basePlane, morph_plane)
      Return Transform(xform)
    End Function

    ''' <summary>
    ''' Compares two non-null annotations field by field, returning False at the first difference. A
    ''' matching AnnotationType is relied on for the casts of right to succeed. Dimensions compare
    ''' user text plus the points of their concrete type, and dimension types not listed compare
    ''' text only. Other annotations compare plain text with fields and, for leaders, every 2D point
    ''' in order.
    ''' </summary>
    Friend Shared Function GeometryEquals(left As AnnotationBase, right As AnnotationBase) As Boolean
      If left.AnnotationType <> right.AnnotationType Then
        Return False
      End If
      If left.Plane <> right.Plane Then
        Return False
      End If
      If left.RichText <> right.RichText Then
        Return False
      End If
      If TypeOf left Is Dimension Then
        Dim dim_left As Dimension = DirectCast(left, Dimension)
        Dim dim_right As Dimension = DirectCast(right, Dimension)
        If dim_left.PlainUserText <> dim_right.PlainUserText Then
          Return False
        End If
        ' Validate specific types of dimensions
        If TypeOf left Is LinearDimension Then
          Dim ldim_left As LinearDimension = DirectCast(left, LinearDimension)
          Dim ldim_right As LinearDimension = DirectCast(right, LinearDimension)
          If ldim_left.ExtensionLine1End <> ldim_right.ExtensionLine1End Then
            Return False
          End If
          If ldim_left.ExtensionLine2End <> ldim_right.ExtensionLine2End Then
            Return False
          End If
          If ldim_left.Arrowhead1End <> ldim_right.Arrowhead1End Then
            Return False
          End If
          If ldim_left.Arrowhead2End <> ldim_right.Arrowhead2End Then
            Return False
          End If
          If ldim_left.DimensionLinePoint <> ldim_right.DimensionLinePoint Then
            Return False
          End If
        ElseIf TypeOf left Is AngularDimension Then
          Dim adim_left As AngularDimension = DirectCast(left, AngularDimension)
          Dim adim_right As AngularDimension = DirectCast(right, AngularDimension)
          If adim_left.CenterPoint <> adim_right.CenterPoint Then
            Return False
          End If
          If adim_left.DefPoint1 <> adim_right.DefPoint1 Then
            Return False
          End If
          If adim_left.DefPoint2 <> adim_right.DefPoint2 Then
            Return False
          End If
          If adim_left.DimlinePoint <> adim_right.DimlinePoint Then
            Return False
          End If
          If adim_left.ArrowPoint1 <> adim_right.ArrowPoint1 Then
            Return False
          End If
          If adim_left.ArrowPoint2 <> adim_right.ArrowPoint2 Then
            Return False
          End If
        ElseIf TypeOf left Is RadialDimension Then
          Dim rdim_left As RadialDimension = DirectCast(left, RadialDimension)
          Dim rdim_right As RadialDimension = DirectCast(right, RadialDimension)
          If rdim_left.CenterPoint <> rdim_right.CenterPoint Then
            Return False
          End If
          If rdim_left.RadiusPoint <> rdim_right.RadiusPoint Then
            Return False
          End If
          If rdim_left.DimlinePoint <> rdim_right.DimlinePoint Then
            Return False
          End If
          If rdim_left.KneePoint <> rdim_right.KneePoint Then
            Return False
          End If
        ElseIf TypeOf left Is OrdinateDimension Then
          Dim odim_left As OrdinateDimension = DirectCast(left, OrdinateDimension)
          Dim odim_right As OrdinateDimension = DirectCast(right, OrdinateDimension)
          If odim_left.Direction <> odim_right.Direction Then
            Return False
          End If
          If odim_left.DefPoint <> odim_right.DefPoint Then
            Return False
          End If
          If odim_left.LeaderPoint <> odim_right.LeaderPoint Then
            Return False
          End If
          If odim_left.KinkPoint1 <> odim_right.KinkPoint1 Then
            Return False
          End If
          If odim_left.KinkPoint2 <> odim_right.KinkPoint2 Then
            Return False
          End If
          If odim_left.KinkOffset1 <> odim_right.KinkOffset1 Then
            Return False
          End If
          If odim_left.KinkOffset2 <> odim_right.KinkOffset2 Then
            Return False
          End If
        ElseIf TypeOf left Is Centermark Then
          Dim cmark_left As Centermark = DirectCast(left, Centermark)
          Dim cmark_right As Centermark = DirectCast(right, Centermark)
          If cmark_left.Radius <> cmark_right.Radius Then
            Return False
          End If
        End If
      Else
        ' left is not a dimension / generic annotation (probably TextEntity)
        If left.PlainTextWithFields <> right.PlainTextWithFields Then
          Return False
        End If
        If TypeOf left Is Leader Then
          Dim ldrPts_left = CType(left, Leader).Points2D
          Dim ldrPts_right = CType(right, Leader).Points2D
          If ldrPts_left.Length <> ldrPts_right.Length Then Return False
          For i As Integer = 0 To ldrPts_left.Length - 1
            If ldrPts_left(i) <> ldrPts_right(i) Then Return False
          Next
        End If

      End If

      ' Parent styles match by name without regard to case, so "Default" and "default" are equal,
      ' as are two annotations with no parent style. After that, the overrides read from each side
      ' must be equal.
      If Not String.Equals(left.ParentDimensionStyle?.Name, right.ParentDimensionStyle?.Name, StringComparison.OrdinalIgnoreCase) Then
        Return False
      End If

      Dim left_overrides = ModelAnnotationStyle.Attributes.From(left, Nothing)
      Dim right_overrides = ModelAnnotationStyle.Attributes.From(right, Nothing)
      Return Object.Equals(left_overrides, right_overrides)
    End Function

    ''' <summary>
    ''' Returns a unit vector perpendicular to value, or zero when value is shorter than tolerance.
    ''' A value that is nearly parallel to Z uses (z, 0, -x); otherwise the code uses (-y, x, 0).
    ''' Example: (3, 4, 0) has length 5 and gives (-4, 3, 0), unitized to (-0.8, 0.6, 0). (0, 0, 2)
    ''' gives (2, 0, 0), unitized to (1, 0, 0).
    ''' </summary>
    Friend Shared Function PerpVector(value As Vector3d, Optional tolerance As Double = 0.000000001) As Vector3d
      Dim length As Double = value.Length
      If length < tolerance Then
        Return Vector3d.Zero
      End If
      Dim unitized As Vector3d = value / length
      Dim perpendicular As Vector3d
      If Vector3d.Zero.EpsilonEquals(New Vector3d(unitized.X, unitized.Y, 0), tolerance) Then
        perpendicular = New Vector3d(value.Z, 0, -value.X)
      Else
        perpendicular = New Vector3d(-value.Y, value.X, 0)
      End If
      perpendicular.Unitize()
      Return perpendicular
    End Function

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Writes RefID, Style, Overrides and then the annotation. Read takes the same keys.
      writer.SetGuid("RefID", m_ref_guid)
      ' An annotation with property overrides but no captured overrides gets them captured now, so
      ' they are saved under Overrides. Its style id is then cleared, which changes this goo's
      ' state as a side effect of writing.
      If m_value IsNot Nothing AndAlso m_value.HasPropertyOverrides Then
        If m_overrides Is Nothing Then
          m_overrides = ModelAnnotationStyle.Attributes.From(m_value, Nothing)
        End If
        m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id
      End If
      ModelData.Write(writer, "Style", m_style)
      ModelData.Write(writer, "Overrides", m_overrides)
      GH_Convert.WriteCommonObject(writer, m_value)
      Return True
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ClearCaches()
      ' ReferenceID is passed by reference, so the property setter runs and disposes a stored
      ' ObjRef that no longer matches. A missing key leaves the id empty.
      If Not reader.TryGetGuid("RefID", ReferenceID) Then
        ReferenceID = Guid.Empty
      End If
      ModelData.Read(reader, "Style", m_style)
      ModelData.Read(reader, "Overrides", m_overrides)
      GH_Convert.ReadCommonObject(reader, m_value)
      ' Mirrors Write: an annotation read with property overrides but no saved overrides has them
      ' captured here and loses its document style id.
      If m_value IsNot Nothing AndAlso m_value.HasPropertyOverrides Then
        If m_overrides Is Nothing Then
          m_overrides = ModelAnnotationStyle.Attributes.From(m_value, Nothing)
        End If
        m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id
      End If
      ' Reports success in every case.
      Return True
    End Function

    Public ReadOnly Property ClippingBox As BoundingBox
      Get
        ' Uses the same corner-based box as Boundingbox, so preview clipping includes the
        ' dimension-scale adjustment.
        Return Me.Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' Annotations draw nothing as meshes; all drawing happens in DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' Rhino can only draw valid annotations
      If m_value Is Nothing OrElse Not m_value.IsValid Then Return

      ' Set when m_display is rebuilt or restyled during this call; it decides whether the text
      ' fields are formatted again below.
      Dim nullified = False

      ' Check if the instance in the preview cache can still be used
      If m_display Is Nothing Then
        ' The copy is built with no document; when no Style is set, the current document style is
        ' applied to it just below.
        m_display = CreateDisplay(m_value, Nothing)
        nullified = True
        ' Invalidate cached corner points
        m_corners = Nothing
      End If

      ' Check the active dimension style and cache its CRC
      Dim parentDocument As RhinoDoc = args.Document?.RhinoDocument
      ' The Rhino document of the canvas is preferred over the active one.
      Dim activeDocument As RhinoDoc = If(parentDocument, Instances.ActiveRhinoDoc)

      ' Only goo without its own Style follows the document's current dimension style. Goo with a
      ' Style keeps what CreateDisplay gave it.
      If Style Is Nothing AndAlso activeDocument IsNot Nothing Then
        Using activeDimStyle As DimensionStyle = activeDocument.DimStyles.Current
          ' The id check catches a switch to another current style, and the CRC catches edits to
          ' the same style; either one restyles the cached copy. Example: changing a property of
          ' the current style alters its CRC, so the next draw gives m_display a new parent and
          ' applies the overrides again.
          Dim depCRC As UInteger = activeDimStyle.DataCRC(0)

          If m_display.DimensionStyleId <> activeDimStyle.Id OrElse
             m_parent_crc <> depCRC Then
            m_parent_crc = depCRC
            m_display.ParentDimensionStyle = activeDimStyle
            If [Overrides] IsNot Nothing Then
              ' The overrides are layered on the newly parented style, and the override style is
              ' then set again from FieldsOverrideAll of that result.
              m_display.SetOverrideDimStyle([Overrides].ToDimensionStyle(m_display.DimensionStyle))
              m_display.SetOverrideDimStyle(ModelAnnotationStyle.FieldsOverrideAll(m_display.DimensionStyle))
            End If
            nullified = True
            m_corners = Nothing
          End If
        End Using
      End If

      ' The text is formatted again only after a rebuild or restyle, and only when a document
      ' exists to format the fields against.
      If nullified AndAlso activeDocument IsNot Nothing Then
        Dim dimAnnotation As Dimension = TryCast(m_display, Dimension)
        If dimAnnotation IsNot Nothing Then
          ' For dimensions, the "<>" placeholder in the text formula is replaced with the RTF form
          ' of the stored plain text before the fields are formatted. The result is applied only
          ' if formatting succeeds.
          Dim newTextFormula As String = dimAnnotation.TextFormula.Replace("<>", AnnotationBase.PlainTextToRtf(PlainText))
          If Not String.IsNullOrWhiteSpace(newTextFormula) Then
            Dim text As String = newTextFormula
            If TextFields.TryFormat(newTextFormula, activeDocument, text) Then
              m_display.SetRichText(text, m_display.ParentDimensionStyle)
            End If
          End If
        Else
          ' Other annotations format the fields in their current rich text against the document.
          Dim newTextFormula As String = m_display.RichText
          If Not String.IsNullOrWhiteSpace(newTextFormula) Then
            Dim text As String = newTextFormula
            If TextFields.TryFormat(newTextFormula, activeDocument, text) Then
              m_display.SetRichText(text, m_display.DimensionStyle)
            End If
          End If
        End If
      End If
      ' Draw the annotation
      args.Pipeline.DrawAnnotation(m_display, args.Color)
    End Sub

    ''' <summary>
    ''' Builds a styled copy for preview and measuring. It takes a shallow duplicate with the style
    ''' id cleared, sets a base style (copied fields of the document's current style when no Style
    ''' is set, otherwise Style), layers the overrides, refreshes dimension text and formats fields.
    ''' Corners disposes the result, and DrawViewportWires keeps it in m_display.
    ''' </summary>
    Friend Function CreateDisplay(annotation As AnnotationBase, document As RhinoDoc) As AnnotationBase
      Dim doc = document
      Dim new_annotation = DirectCast(annotation.DuplicateShallow(), AnnotationBase)
      new_annotation.DimensionStyleId = ModelAnnotationStyle.Unset.Id
      If Style Is Nothing Then
        ' The predicate given to FieldsCopy returns the same answer for every field: True when a
        ' document was given, False otherwise.
        new_annotation.SetOverrideDimStyle(ModelAnnotationStyle.FieldsCopy(doc?.DimStyles.Current, annotation.DimensionStyle, Function(f) doc IsNot Nothing))
      Else
        new_annotation.SetOverrideDimStyle(Style.ToDimensionStyle(new_annotation.DimensionStyle))
      End If
      If [Overrides] IsNot Nothing Then
        new_annotation.SetOverrideDimStyle([Overrides].ToDimensionStyle(new_annotation.DimensionStyle))
      End If
      ' Dimension text is recomputed from the effective style, in the document's model units, or
      ' in millimetres when there is no document.
      If TypeOf new_annotation Is Dimension Then
        ' Rhino usually updates dimension text based on changes in style but its not happening. Probably due to some flag in drawDimension is not set.
        ' Until Rhino figures out the issue with their flags, we can do this to update the dimension text. RH-69933
        DirectCast(new_annotation, Dimension).UpdateDimensionText(new_annotation.DimensionStyle, If(doc?.ModelUnits, Rhino.LengthUnit.Millimeters))
      End If
      Dim valueText As String = Nothing
      ' The fields in the original annotation's rich text are formatted against the given document
      ' or the active one. If formatting fails, the copy keeps its own rich text.
      If TextFields.TryFormat(annotation.RichText, If(doc, Instances.ActiveRhinoDoc), valueText) Then
        new_annotation.RichText = valueText
      End If
      new_annotation.Font = new_annotation.Font
      Return new_annotation
    End Function
    Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid annotations are baked only if the user setting allows it. Baking goes through
      ' PushGeometry with a bake context, so the style and arrow blocks exist in doc, and success
      ' means Rhino returned a non-empty object id.
      If m_value Is Nothing Then Return False

      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then Return False

      Dim context = Rhinoceros.PushContentContext.Bake.Content(doc, att)
      Dim geometry As GeometryBase = Nothing

      If Not Me.PushGeometry(context, geometry) Then Return False
      obj_guid = doc.Objects.Add(geometry, att)
      Return obj_guid <> Guid.Empty
    End Function

    ''' <summary>
    ''' Resolves m_style into the target of context; if that gives no style, the push fails and
    ''' geometry stays Nothing. Otherwise the value is duplicated, bound to the pushed style, with
    ''' the overrides applied.
    ''' </summary>
    Private Function PushGeometry(context As PushContentContext, <System.Runtime.InteropServices.Out> ByRef geometry As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.PushGeometry
      If m_value Is Nothing Then Return False
      Dim dimStyle As DimensionStyle = ModelAnnotationStyle.PushReference(context, m_style)
      If dimStyle Is Nothing Then Return False
      geometry = DuplicateValue(dimStyle)
      Dim arrows As AnnotationArrowSettings = [Overrides]?.ArrowSettings
      If arrows IsNot Nothing Then
        Dim userBlock As Boolean?
        ' userBlock is Nothing, False or True. Together, the two nested tests push a block only
        ' when the arrow type is UserBlock and a block is set. A block that cannot be pushed fails
        ' the whole call.
        userBlock = If(arrows.Arrow1?.ArrowType.HasValue, arrows.Arrow1?.ArrowType.Value = DimensionStyle.ArrowType.UserBlock, False)
        If userBlock Is Nothing OrElse userBlock Then
          If arrows.Arrow1?.ArrowBlock IsNot Nothing AndAlso
            userBlock IsNot Nothing Then
            Dim block As InstanceDefinition = Model.ModelInstanceDefinition.PushReference(context, arrows.Arrow1?.ArrowBlock)
            If block Is Nothing Then
              Return False
            End If
            ' The copy's effective style is pointed at the pushed block definition in the target.
            DirectCast(geometry, AnnotationBase).DimensionStyle.ArrowBlockId1 = block.Id
          End If
        End If
        ' The second arrow is handled the same way, writing ArrowBlockId2.
        userBlock = If(arrows.Arrow2?.ArrowType.HasValue, arrows.Arrow2?.ArrowType.Value = DimensionStyle.ArrowType.UserBlock, False)
        If userBlock Is Nothing OrElse userBlock Then
          If arrows.Arrow2?.ArrowBlock IsNot Nothing AndAlso
            userBlock IsNot Nothing Then
            Dim block As InstanceDefinition = Model.ModelInstanceDefinition.PushReference(context, arrows.Arrow2?.ArrowBlock)
            If block Is Nothing Then
              Return False
            End If
            DirectCast(geometry, AnnotationBase).DimensionStyle.ArrowBlockId2 = block.Id
          End If
        End If
        ' The leader arrow is handled the same way, writing LeaderArrowBlockId.
        userBlock = If(arrows.LeaderArrow?.ArrowType.HasValue, arrows.LeaderArrow?.ArrowType.Value = DimensionStyle.ArrowType.UserBlock, False)
        If userBlock Is Nothing OrElse userBlock Then
          If arrows.LeaderArrow?.ArrowBlock IsNot Nothing AndAlso
             userBlock IsNot Nothing Then
            Dim block As InstanceDefinition = Model.ModelInstanceDefinition.PushReference(context, arrows.LeaderArrow?.ArrowBlock)
            If block Is Nothing Then
              Return False
            End If
            DirectCast(geometry, AnnotationBase).DimensionStyle.LeaderArrowBlockId = block.Id
          End If
        End If
      End If
      Return geometry IsNot Nothing
    End Function

#End Region

#Region "Variable definition"
    ''' <summary>
    ''' Id of the document object this goo refers to; Guid.Empty when it is not tied to one.
    ''' </summary>
    Private m_ref_guid As Guid = Guid.Empty
    ''' <summary>
    ''' Owned by this instance; disposed when replaced or when ReferenceID stops matching it.
    ''' </summary>
    Private m_objref As ObjRef
    ''' <summary>
    ''' Cached styled preview copy from CreateDisplay; Nothing makes the next draw rebuild it.
    ''' </summary>
    Private m_display As AnnotationBase
    ''' <summary>
    ''' Cached world-space corners from Corners; Nothing means they are computed again.
    ''' </summary>
    Private m_corners As Point3d()
    ''' <summary>
    ''' DataCRC of the document style last applied to m_display.
    ''' </summary>
    Private m_parent_crc As UInteger
    ''' <summary>
    ''' Per-object override style, layered on top of m_style.
    ''' </summary>
    Private m_overrides As ModelAnnotationStyle
    ''' <summary>
    ''' Base annotation style; the stored annotation keeps no style id of its own.
    ''' </summary>
    Private m_style As ModelAnnotationStyle
#End Region

#Region "Grasshopper properties"
    Public Overrides Function ScriptVariable() As Object
      ' Script code gets a separate annotation bound to the style's DimensionStyle. With no style,
      ' the copy's style id is cleared.
      Return DuplicateValue(m_style?.ToDimensionStyle(Nothing))
    End Function
    Public Overrides Function EmitProxy() As IGH_GooProxy
      ' The proxy is created for the base type, whatever the derived class is.
      Return New GH_AnnotationBaseProxy(Of GH_AnnotationBase)(Me)
    End Function
#End Region

#Region "Member Proxy"

    ''' <summary>
    ''' Property-grid view of a GH_AnnotationBase. The style, type and text getters return empty or
    ''' Unset values for an invalid owner.
    ''' </summary>
    Public Class GH_AnnotationBaseProxy(Of T As GH_AnnotationBase)
      Inherits GH_GooProxy(Of T)

      Public Sub New(Value As T)
        MyBase.New(Value)
      End Sub

      <Description("Object ID of referenced annotation")>
      <Category("Reference")>
      <DisplayName("Object ID")>
      <RefreshPropertiesAttribute(RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          If Owner.IsReferencedGeometry Then
            Return $"{Owner.ReferenceID}"
          Else
            Return "none"
          End If
        End Get
        Set(value As String)
          ' Only referenced goo can be given a new target. A string that is not a Guid throws
          ' before ReferenceID is assigned, and the catch leaves the owner unchanged. A parsed id
          ' replaces the reference and triggers a reload, whose result is not checked.
          If Owner.IsReferencedGeometry Then
            Try
              Dim id As New Guid(value)
              Owner.ReferenceID = id
              Owner.ClearCaches()
              Owner.LoadGeometry()
            Catch ex As Exception
            End Try
          End If
        End Set
      End Property

      <DisplayName("Annotation Style")>
      <Description("Annotation Style")>
      <Category("Style")>
      Public ReadOnly Property AnnotationStyle As String
        Get
          ' The style path as a string, or empty when the owner is invalid.
          Return If(Owner.IsValid, CStr(Owner.Style?.Path), String.Empty)
        End Get
      End Property

      <DisplayName("Annotation Type")>
      <Description("Annotation Type")>
      <Category("Style")>
      Public ReadOnly Property AnnotationType As Rhino.Geometry.AnnotationType
        Get
          Return If(Owner.IsValid, Owner.Value.AnnotationType, Rhino.Geometry.AnnotationType.Unset)
        End Get
      End Property

      <Description("Annotation Text")>
      <Category("Geometry")>
      Public ReadOnly Property PlainText As String
        Get
          Return If(Owner.IsValid, Owner.PlainText, String.Empty)
        End Get
      End Property

    End Class

#End Region

  End Class

End Namespace
