' Wraps a Rhino annotation (text, leader or dimension) as Grasshopper geometric goo that can be
' referenced, previewed, serialized and baked. The stored annotation is a private copy whose
' document style id is cleared by the constructors, the Value setter and LoadGeometry, while the
' base style and the per-object overrides live separately in m_style and m_overrides.
' CreateDisplay and DuplicateValue produce styled working copies by applying a base style and then
' the overrides. Preview and measuring cache a display copy, corner points, a clipping box and a
' style CRC, and ClearCaches, Value, Transform and LoadGeometry reset them. The derived class
' supplies DuplicateAnnotation and ValueType, and ValueType limits which document geometry
' LoadGeometry accepts.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Annotations
Imports Grasshopper.Rhinoceros.Model

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Runtime

Namespace Grasshopper.Kernel.Types

  Partial Public MustInherit Class GH_AnnotationBase
    Inherits GH_GeometricGoo(Of AnnotationBase)
    Implements IGH_GeometricGooWithObjRef, IGH_PreviewData, IGH_BakeAwareData, IGH_PushAwareContentGeometry

    ''' <summary>
    ''' NaN corners make this box never IsValid. It is returned when there are no corners, which
    ''' happens only while m_value is Nothing.
    ''' </summary>
    Private Shared ReadOnly EmptyBoundingBox As BoundingBox = New BoundingBox(New Point3d(Double.NaN, Double.NaN, Double.NaN), New Point3d(Double.NaN, Double.NaN, Double.NaN))

#Region "constructors"
    ''' <summary>
    ''' Leaves the value, style, overrides and reference id unset.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Stores a duplicate so caller edits do not leak in. The overrides are read from the original
    ''' annotation in the document that owns its parent style, or in the active document when it has
    ''' none.
    ''' </summary>
    Protected Sub New(annotation As AnnotationBase)
      MyBase.New(CType(annotation.Duplicate(), AnnotationBase))
      m_overrides = CType(ModelAnnotationStyle.Attributes.From(annotation, If(annotation?.ParentDimensionStyle?.Document(), Instances.ActiveRhinoDoc)), ModelAnnotationStyle)
      m_style = CType(annotation?.ParentDimensionStyle, ModelAnnotationStyle)
      ' The stored copy holds no document style id; m_style carries the style, and the styled
      ' copies attach it again.
      m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id.Value
    End Sub

    Protected Sub New(annotation As AnnotationBase, style As ModelAnnotationStyle)
      MyBase.New(CType(annotation.Duplicate(), AnnotationBase))
      m_overrides = CType(ModelAnnotationStyle.Attributes.From(annotation, If(annotation?.ParentDimensionStyle?.Document(), Instances.ActiveRhinoDoc)), ModelAnnotationStyle)
      ' An explicit style wins; otherwise the annotation's parent style is used.
      m_style = If(style, CType(annotation?.ParentDimensionStyle, ModelAnnotationStyle))
      m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id.Value
    End Sub

    Protected Sub New(ref_guid As Guid)
      ' Reference-only goo: no value, style or overrides exist until LoadGeometry resolves the id.
      m_ref_guid = ref_guid
    End Sub

    Protected Sub New(other As GH_AnnotationBase)
      ' Copy constructor: the annotation is duplicated, while the override and style objects are
      ' shared with other by assignment. The ObjRef and caches are not copied.
      MyBase.New(CType(other.m_value?.Duplicate(), AnnotationBase))
      m_overrides = other.m_overrides
      m_style = other.m_style
      If m_value IsNot Nothing Then m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id.Value
      m_ref_guid = other.m_ref_guid
    End Sub

    Protected Sub New(objectReference As ObjRef)
      ' Keeps a fresh ObjRef holding only the document and id, owned by this instance. The
      ' geometry is read later by LoadGeometry.
      m_ref_guid = objectReference.ObjectId
      m_objref = New ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub
#End Region

    ''' <summary>
    ''' Gets an object reference to this object.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      ' Returns a copy so callers can dispose it freely. A bare id gives a reference with no
      ' document, and goo with neither gives Nothing.
      If m_objref IsNot Nothing Then
        Return New ObjRef(m_objref)
      End If
      Return If(ReferenceID <> Guid.Empty, New ObjRef(CType(Nothing, RhinoDoc), ReferenceID), Nothing)
    End Function

#Region "properties"
    ''' <summary>
    ''' A copy of this annotation goo, of the same derived type.
    ''' </summary>
    Public MustOverride Function DuplicateAnnotation() As GH_AnnotationBase

    ''' <summary>
    ''' The annotation geometry type this goo holds; casts accept only geometry of this type.
    ''' </summary>
    Protected MustOverride ReadOnly Property ValueType As Type

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateAnnotation()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateAnnotation()
    End Function

    ''' <summary>
    ''' Builds a separate annotation bound to the given style, with the overrides layered on top.
    ''' ScriptVariable and PushGeometry use it.
    ''' </summary>
    Private Function DuplicateValue(parentDimensionStyle As DimensionStyle) As AnnotationBase
      If m_value Is Nothing Then
        Return Nothing
      End If

      ' The shallow copy is taken from a fresh deep duplicate, so editing the result does not
      ' touch m_value.
      Dim annotation As AnnotationBase = CType(m_value.Duplicate().DuplicateShallow(), AnnotationBase)

      annotation.ParentDimensionStyle = parentDimensionStyle
      If annotation.ParentDimensionStyle Is Nothing Then
        annotation.DimensionStyleId = ModelAnnotationStyle.Unset.Id.Value
      End If

      ' Overrides
      If [Overrides] IsNot Nothing Then
        ' The overrides are converted using the copy's current effective style as the base, so the
        ' parent style must be set first.
        annotation.SetOverrideDimStyle([Overrides].ToDimensionStyle(annotation.DimensionStyle))
      End If

      ' Fix font, so sub annotations get the correct font too.
      annotation.Font = annotation.Font

      Return annotation
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return m_value IsNot Nothing AndAlso m_value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatAnnotationValidity(m_value, TypeName)
      End Get
    End Property

    ''' <summary>
    ''' Lazily computes world-space corner points of the rendered annotation and caches them until a
    ''' cache reset. A non-null value always yields at least one point.
    ''' </summary>
    Private ReadOnly Property Corners As Point3d()
      Get
        If m_value Is Nothing Then Return Array.Empty(Of Point3d)()
        If m_corners Is Nothing Then
          ' Measures a styled copy built against the active document, which the Using block
          ' disposes, so the transform below never touches m_value.
          Using annotation As AnnotationBase = CreateDisplay(m_value, Instances.ActiveRhinoDoc)
            ' Changes basis between world XY and the annotation plane; the swapped ChangeBasis
            ' below maps the corners back, so the box is aligned with the annotation plane.
            Dim to_plane As Transform = Rhino.Geometry.Transform.ChangeBasis(Plane.WorldXY, m_value.Plane)
            annotation.Transform(to_plane)

            ' Exploded parts widen the box beyond what the annotation's own bounding box reports.
            ' Annotations that are not exploded contribute only their own box.
            Dim explodeResult As IEnumerable(Of GeometryBase) = Array.Empty(Of GeometryBase)()
            Select Case annotation.AnnotationType
              Case AnnotationType.Text
                Dim text As TextEntity = DirectCast(annotation, TextEntity)
                ' Camera-facing text is not exploded, so its box stays Empty and the corners fall
                ' back to the plane origin.
                If text.TextOrientation = TextOrientation.InPlane Then
                  explodeResult = text.Explode()
                End If
              Case AnnotationType.Leader
                explodeResult = DirectCast(annotation, Leader).Explode()
              Case Else
                If TypeOf annotation Is Dimension Then
                  Dim dim_item As Dimension = DirectCast(annotation, Dimension)
                  ' Dimension text is brought up to date before exploding, in the active
                  ' document's model units, or millimetres when there is no document.
                  Dim unitSystem As LengthUnit = If(Instances.ActiveRhinoDoc?.ModelUnits, LengthUnit.Millimeters)
                  dim_item.UpdateDimensionText(dim_item.DimensionStyle, unitSystem)
                  explodeResult = dim_item.Explode()
                End If
            End Select

            ' Text entities start from an Empty box, so only their exploded non-text parts
            ' contribute; other annotations start from their own box.
            Dim bbox As BoundingBox = If(TypeOf annotation Is TextEntity, Rhino.Geometry.BoundingBox.Empty, annotation.GetBoundingBox(True))

            For Each g As GeometryBase In explodeResult
              ' Exploded text pieces are skipped and add nothing to the box.
              If TypeOf g Is TextEntity Then
                Continue For
              End If

              bbox.Union(g.GetBoundingBox(True))
              g.Dispose()
            Next

            Dim from_plane As Transform = Rhino.Geometry.Transform.ChangeBasis(m_value.Plane, Plane.WorldXY)
            ' Only the override dimension scale is used, defaulting to 1. Corners are scaled
            ' first, then mapped back. Example: a scale of 2 turns a frame corner at (3, 1, 0)
            ' into (6, 2, 0) before the basis change.
            Dim scale_transform As Transform = Rhino.Geometry.Transform.Scale(Point3d.Origin, If([Overrides]?.DimensionScale, 1.0))
            m_corners = If(bbox.IsValid, bbox.GetCorners().Select(Function(x) from_plane * scale_transform * x).ToArray(), Array.Empty(Of Point3d)())
          End Using

          ' A lone plane-origin point keeps Boundingbox from returning the NaN box while a value
          ' exists.
          If m_corners.Length = 0 Then
            m_corners = New Point3d() {m_value.Plane.Origin}
          End If
        End If
        Return m_corners
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        Dim corners As Point3d() = Me.Corners
        If corners.Length = 0 Then Return EmptyBoundingBox
        Return New BoundingBox(corners)
      End Get
    End Property

    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      Dim corners As Point3d() = Me.Corners
      If corners.Length = 0 Then Return EmptyBoundingBox
      ' The corners are transformed before boxing, so a rotating xform gives the box of the eight
      ' moved corners.
      Return New BoundingBox(corners, xform)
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
      [Overrides] = CType(ModelAnnotationStyle.Attributes.From(style, Nothing), ModelAnnotationStyle)
      Return True
    End Function
#End Region

#Region "object transforms"
    Public Overrides Property Value As AnnotationBase
      Get
        Return MyBase.Value
      End Get
      Set(value As AnnotationBase)
        ' Setting the same instance again does nothing and keeps the caches.
        If Not ReferenceEquals(m_value, value) Then
          ' The overrides are captured from the incoming annotation, in its parent style's
          ' document or the active one, before it is duplicated. m_style is left unchanged.
          m_overrides = CType(ModelAnnotationStyle.Attributes.From(value, If(value?.ParentDimensionStyle?.Document(), Instances.ActiveRhinoDoc)), ModelAnnotationStyle)
          MyBase.Value = CType(value?.Duplicate(), AnnotationBase)

          ' Set m_Value parent dimension style id to unset
          m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id.Value
          ' Every cache derived from the old value is dropped.
          m_clipping_box = Nothing
          m_corners = Nothing
          m_display = Nothing
        End If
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
    ''' Plain text with fields of the stored annotation; Nothing when there is no value.
    ''' </summary>
    Friend Overridable Property PlainText As String
      Get
        Return m_value?.PlainTextWithFields
      End Get
      Set(value As String)
        If m_value Is Nothing Then
          Return
        End If

        ' An ordinal comparison means a change of case alone still rewrites the text.
        If String.Equals(m_value.PlainTextWithFields, value, StringComparison.Ordinal) Then
          Return
        End If

        ' The stored rich text is replaced by an RTF form of the new plain text.
        m_value.RichText = AnnotationBase.PlainTextToRtf(value)
      End Set
    End Property

    Public Overrides Function ToString() As String
      If m_value Is Nothing Then
        Return "Null Annotation"
      End If

      Dim type_name As String = String.Empty
      ' Gives "Referenced Annotation" for referenced goo and "Annotation" otherwise.
      If IsReferencedGeometry Then type_name = "Referenced "

      Return String.Format("{0}Annotation", type_name)
    End Function

    ''' <summary>
    ''' Provides access to the resource guid for this annotation.
    ''' </summary>
    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_guid
      End Get
      Set(value As Guid)
        m_ref_guid = value
        If m_objref IsNot Nothing Then
          ' Check it's the same as the one we have stored.
          ' Don't wait until the next LoadGeometry event to discover something is wrong.
          If m_objref.ObjectId <> m_ref_guid Then
            m_objref.Dispose()
            m_objref = Nothing
          End If
        End If
      End Set
    End Property

    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()

      ' The preview copy survives only if it is the same object as m_value; otherwise the next
      ' draw rebuilds it.
      If Not ReferenceEquals(m_value, m_display) Then
        m_display = Nothing
      End If
      m_clipping_box = Nothing
      m_corners = Nothing
      ' Resets the remembered document-style CRC that DrawViewportWires compares against.
      m_parent_crc = 0UI
    End Sub

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        ' Annotation is loaded if everything we need is in memory
        If m_value Is Nothing Then Return False

        ' A value with no style counts as not loaded.
        If m_style Is Nothing Then Return False

        ' A style that is itself referenced data must also be loaded.
        If DirectCast(m_style, IGH_ReferencedData).IsReferencedData Then
          If Not DirectCast(m_style, IGH_ReferencedData).IsReferencedDataLoaded Then
            Return False
          End If
        End If
        Return True
      End Get
    End Property

    Public Overrides Function LoadGeometry() As Boolean
      ' Only an ObjRef that carries a document is resolved here; otherwise the base class handles
      ' loading.
      If m_objref?.Document IsNot Nothing Then
        Return LoadGeometry(m_objref)
      End If

      Return MyBase.LoadGeometry()
    End Function

    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' Goo that is not referenced loads nothing. The result still reports whether a value and
      ' style are present.
      If IsReferencedGeometry Then
        Dim objRef As New ObjRef(doc, ReferenceID)
        LoadGeometry(objRef)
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

      Dim rhinoObj As RhinoObject = objRef.Object()
      Dim annotation As AnnotationBase = TryCast(rhinoObj?.Geometry, AnnotationBase)
      ' Only geometry whose runtime type fits the derived class's ValueType is accepted. A missing
      ' object or another annotation type clears the value, style and overrides.
      If annotation IsNot Nothing AndAlso ValueType.IsAssignableFrom(annotation.GetType()) Then
        ' The style is looked up from the document object's own style id, before the copy's id is
        ' cleared.
        m_style = CType(objRef.Document.DimStyles.FindId(annotation.DimensionStyleId), ModelAnnotationStyle)
        m_overrides = CType(ModelAnnotationStyle.Attributes.From(annotation, objRef.Document), ModelAnnotationStyle)
        m_value = TryCast(annotation.Duplicate(), AnnotationBase)
        m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id.Value
      Else
        m_style = Nothing
        m_overrides = Nothing
        m_value = Nothing
      End If

      Return m_value IsNot Nothing
    End Function
#End Region

#Region "manipulation"
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing

      ' Transforms that do not preserve shape first get the annotation prepared with
      ' MakeDeformable.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        m_value.MakeDeformable()
      End If
      m_value.Transform(xform)
      ' Moved geometry no longer matches the document object. Clearing the id also disposes any
      ' stored ObjRef through the setter.
      ReferenceID = Guid.Empty
      ' The cached corners, clipping box and preview copy describe the old position and are
      ' dropped.
      ClearCaches()

      Return Me
    End Function

    ''' <summary>
    ''' Approximates the morph by morphing one frame: a world-XY plane centred on the annotation's
    ''' box. The annotation then follows with a plane-to-plane transform, which is the identity when
    ''' the morph fails.
    ''' </summary>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing

      Dim bbox As BoundingBox = m_value.GetBoundingBox(True)

      Dim source_plane As Plane = Plane.WorldXY
      source_plane.Origin = bbox.Center

      Dim target_plane As Plane = source_plane
      If Not xmorph.Morph(target_plane) Then
        target_plane = source_plane
      End If

      Return Transform(Rhino.Geometry.Transform.PlaneToPlane(source_plane, target_plane))
    End Function
#End Region

#Region "internal utility functions"
    ''' <summary>
    ''' Compares two non-null annotations field by field and returns False at the first difference;
    ''' a matching AnnotationType is relied on for the casts of right. Dimensions compare user text
    ''' and the points of their concrete type, and dimension types not listed compare text only.
    ''' Other annotations compare plain text with fields and, for leaders, each 2D point in order.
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
        Dim l_dim As Dimension = DirectCast(left, Dimension)
        Dim r_dim As Dimension = DirectCast(right, Dimension)
        If l_dim.PlainUserText <> r_dim.PlainUserText Then
          Return False
        End If

        If TypeOf left Is LinearDimension Then
          Dim l_lin_dim As LinearDimension = DirectCast(left, LinearDimension)
          Dim r_lin_dim As LinearDimension = DirectCast(right, LinearDimension)

          If l_lin_dim.ExtensionLine1End <> r_lin_dim.ExtensionLine1End Then
            Return False
          End If

          If l_lin_dim.ExtensionLine2End <> r_lin_dim.ExtensionLine2End Then
            Return False
          End If

          If l_lin_dim.Arrowhead1End <> r_lin_dim.Arrowhead1End Then
            Return False
          End If

          If l_lin_dim.Arrowhead2End <> r_lin_dim.Arrowhead2End Then
            Return False
          End If

          If l_lin_dim.DimensionLinePoint <> r_lin_dim.DimensionLinePoint Then
            Return False
          End If
        ElseIf TypeOf left Is AngularDimension Then
          Dim l_ang_dim As AngularDimension = DirectCast(left, AngularDimension)
          Dim r_ang_dim As AngularDimension = DirectCast(right, AngularDimension)

          If l_ang_dim.CenterPoint <> r_ang_dim.CenterPoint Then
            Return False
          End If

          If l_ang_dim.DefPoint1 <> r_ang_dim.DefPoint1 Then
            Return False
          End If

          If l_ang_dim.DefPoint2 <> r_ang_dim.DefPoint2 Then
            Return False
          End If

          If l_ang_dim.DimlinePoint <> r_ang_dim.DimlinePoint Then
            Return False
          End If

          If l_ang_dim.ArrowPoint1 <> r_ang_dim.ArrowPoint1 Then
            Return False
          End If

          If l_ang_dim.ArrowPoint2 <> r_ang_dim.ArrowPoint2 Then
            Return False
          End If
        ElseIf TypeOf left Is RadialDimension Then
          Dim l_rad_dim As RadialDimension = DirectCast(left, RadialDimension)
          Dim r_rad_dim As RadialDimension = DirectCast(right, RadialDimension)

          If l_rad_dim.CenterPoint <> r_rad_dim.CenterPoint Then
            Return False
          End If

          If l_rad_dim.RadiusPoint <> r_rad_dim.RadiusPoint Then
            Return False
          End If

          If l_rad_dim.DimlinePoint <> r_rad_dim.DimlinePoint Then
            Return False
          End If

          If l_rad_dim.KneePoint <> r_rad_dim.KneePoint Then
            Return False
          End If
        ElseIf TypeOf left Is OrdinateDimension Then
          Dim l_ord_dim As OrdinateDimension = DirectCast(left, OrdinateDimension)
          Dim r_ord_dim As OrdinateDimension = DirectCast(right, OrdinateDimension)

          If l_ord_dim.Direction <> r_ord_dim.Direction Then
            Return False
          End If

          If l_ord_dim.DefPoint <> r_ord_dim.DefPoint Then
            Return False
          End If

          If l_ord_dim.LeaderPoint <> r_ord_dim.LeaderPoint Then
            Return False
          End If

          If l_ord_dim.KinkPoint1 <> r_ord_dim.KinkPoint1 Then
            Return False
          End If

          If l_ord_dim.KinkPoint2 <> r_ord_dim.KinkPoint2 Then
            Return False
          End If

          If l_ord_dim.KinkOffset1 <> r_ord_dim.KinkOffset1 Then
            Return False
          End If

          If l_ord_dim.KinkOffset2 <> r_ord_dim.KinkOffset2 Then
            Return False
          End If
        ElseIf TypeOf left Is Centermark Then
          Dim l_cen_mark As Centermark = DirectCast(left, Centermark)
          Dim r_cen_mark As Centermark = DirectCast(right, Centermark)

          If l_cen_mark.Radius <> r_cen_mark.Radius Then
            Return False
          End If
        End If
      Else
        If left.PlainTextWithFields <> right.PlainTextWithFields Then
          Return False
        End If

        If TypeOf left Is Leader Then
          Dim pts1 As Point2d() = DirectCast(left, Leader).Points2D
          Dim pts2 As Point2d() = DirectCast(right, Leader).Points2D

          If pts1.Length <> pts2.Length Then
            Return False
          End If

          For n As Integer = 0 To pts1.Length - 1
            If pts1(n) <> pts2(n) Then
              Return False
            End If
          Next
        End If
      End If

      ' Parent style names match without regard to case, and two missing parent styles also match.
      ' Equal names then require equal overrides read from both sides.
      If Not String.Equals(left.ParentDimensionStyle?.Name, right.ParentDimensionStyle?.Name, StringComparison.OrdinalIgnoreCase) Then
        Return False
      Else
        Dim a0 As ModelAnnotationStyle.Attributes = ModelAnnotationStyle.Attributes.From(left, Nothing)
        Dim a1 As ModelAnnotationStyle.Attributes = ModelAnnotationStyle.Attributes.From(right, Nothing)
        Return Equals(a0, a1)
      End If
    End Function

    ''' <summary>
    ''' Returns a unit vector perpendicular to value, or zero below tolerance. A value nearly
    ''' parallel to Z uses (z, 0, -x); any other uses (-y, x, 0). Example: (0, 0, 5) gives (5, 0,
    ''' 0), unitized to (1, 0, 0). (1, 1, 0) gives (-1, 1, 0), unitized to about (-0.707, 0.707, 0).
    ''' </summary>
    Friend Shared Function PerpVector(value As Vector3d, Optional tolerance As Double = 1.0E-9) As Vector3d
      Dim d As Double = value.Length
      If d < tolerance Then
        Return Vector3d.Zero
      End If

      Dim unit_value As Vector3d = value / d
      Dim perp As Vector3d = If(Vector3d.Zero.EpsilonEquals(New Vector3d(unit_value.X, unit_value.Y, 0.0), tolerance),
        New Vector3d(value.Z, 0, -value.X),
        New Vector3d(-value.Y, value.X, 0))
      perp.Unitize()
      Return perp
    End Function
#End Region

#Region "serialization functions"
    ''' <summary>
    ''' Writes RefID, Style, Overrides and then the annotation, under the keys that Read expects.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetGuid("RefID", m_ref_guid)

      ' An annotation with property overrides but no captured overrides gets them captured before
      ' saving, and its style id is cleared. Writing can therefore change this goo's state.
      If m_value IsNot Nothing AndAlso m_value.HasPropertyOverrides Then
        If m_overrides Is Nothing Then
          m_overrides = CType(ModelAnnotationStyle.Attributes.From(m_value, Nothing), ModelAnnotationStyle)
        End If
        m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id.Value
      End If

      ModelData.Write(writer, "Style", m_style)
      ModelData.Write(writer, "Overrides", m_overrides)
      GH_Convert.WriteCommonObject(writer, m_value)

      Return True
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ClearCaches()

      ' ReferenceID is passed by reference, so the setter runs and disposes a stored ObjRef that
      ' no longer matches. A missing key leaves the id empty.
      If Not reader.TryGetGuid("RefID", ReferenceID) Then
        ReferenceID = Guid.Empty
      End If

      ModelData.Read(reader, "Style", m_style)
      ModelData.Read(reader, "Overrides", m_overrides)
      GH_Convert.ReadCommonObject(reader, m_value)

      ' Mirrors Write, so an annotation read with property overrides but no saved overrides still
      ' ends up with overrides captured and its style id cleared.
      If m_value IsNot Nothing AndAlso m_value.HasPropertyOverrides Then
        If m_overrides Is Nothing Then
          m_overrides = CType(ModelAnnotationStyle.Attributes.From(m_value, Nothing), ModelAnnotationStyle)
        End If
        m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id.Value
      End If

      ' Reports success in every case.
      Return True
    End Function
#End Region

#Region "Variable definition"
    ''' <summary>
    ''' Id of the referenced document object; Guid.Empty when the goo is not tied to one.
    ''' </summary>
    Private m_ref_guid As Guid = Guid.Empty
    ''' <summary>
    ''' Owned reference, disposed when replaced or when ReferenceID stops matching it.
    ''' </summary>
    Private m_objref As ObjRef
    ''' <summary>
    ''' Cached styled preview copy; Nothing makes the next draw rebuild it.
    ''' </summary>
    Private m_display As AnnotationBase
    ''' <summary>
    ''' Cached world-space corners; Nothing means they are computed again.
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

#Region "preview / display functions"
    ''' <summary>
    ''' Cached clipping box; Nothing means it is computed again on the next request.
    ''' </summary>
    Private m_clipping_box As BoundingBox?
    ''' <summary>
    ''' Unlike Corners, this uses only the display copy's own bounding box, without exploding it,
    ''' mapped back through the annotation plane and scaled by the override dimension scale.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        If Not m_clipping_box.HasValue Then
          ' Measures a disposable styled copy against the active document, leaving m_value
          ' untouched.
          Using annotation As AnnotationBase = CreateDisplay(m_value, Instances.ActiveRhinoDoc)
            Dim to_plane As Transform = Rhino.Geometry.Transform.ChangeBasis(Plane.WorldXY, m_value.Plane)
            annotation.Transform(to_plane)
            Dim box As BoundingBox = annotation.GetBoundingBox(True)

            Dim from_plane As Transform = Rhino.Geometry.Transform.ChangeBasis(m_value.Plane, Plane.WorldXY)
            ' Only the override dimension scale applies, defaulting to 1. An invalid box gives the
            ' NaN box rather than a single point.
            Dim scale_transform As Transform = Rhino.Geometry.Transform.Scale(Point3d.Origin, If([Overrides]?.DimensionScale, 1.0))
            Dim corners As Point3d() = If(box.IsValid, box.GetCorners().Select(Function(x) from_plane * scale_transform * x).ToArray(), Array.Empty(Of Point3d)())
            m_clipping_box = If(corners.Length = 0, EmptyBoundingBox, New BoundingBox(corners))
          End Using
        End If

        Return m_clipping_box.Value
      End Get
    End Property

    ''' <summary>
    ''' Annotations draw nothing as meshes; all drawing happens in DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    ''' <summary>
    ''' Draws a cached styled copy, rebuilding it when it is missing or when the document's current
    ''' style changes, and formats the text fields again only after such a change.
    ''' </summary>
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If m_value Is Nothing OrElse Not m_value.IsValid Then
        Return
      End If

      Dim dirty As Boolean = False
      ' The copy is built with no document; the current document style is applied below when no
      ' Style is set.
      If m_display Is Nothing Then
        m_display = CreateDisplay(m_value, Nothing)
        dirty = True
        m_clipping_box = Nothing
        m_corners = Nothing
      End If

      ' The Rhino document of the canvas is preferred over the active one.
      Dim document As RhinoDoc = If(args.Document?.RhinoDocument, Instances.ActiveRhinoDoc)

      ' If there is no Style override, use current document as reference.
      If Style Is Nothing AndAlso document IsNot Nothing Then
        Using current_ds As DimensionStyle = document.DimStyles.Current
          Dim current_crc As UInteger = current_ds.DataCRC(0UI)
          ' The id check catches a switch to another current style, and the CRC catches edits to
          ' the same style. Example: editing the current style changes its DataCRC, so the copy
          ' gets a new parent and the overrides are applied again.
          If m_display.DimensionStyleId <> current_ds.Id OrElse m_parent_crc <> current_crc Then
            m_parent_crc = current_crc
            m_display.ParentDimensionStyle = current_ds
            ' The overrides are layered on the new parent style, and the override style is then
            ' set again from FieldsOverrideAll of that result.
            If [Overrides] IsNot Nothing Then
              m_display.SetOverrideDimStyle([Overrides].ToDimensionStyle(m_display.DimensionStyle))
              m_display.SetOverrideDimStyle(ModelAnnotationStyle.FieldsOverrideAll(m_display.DimensionStyle))
            End If
            dirty = True
            m_clipping_box = Nothing
            m_corners = Nothing
          End If
        End Using
      End If

      ' Fields are formatted again only after a rebuild or restyle, and only when a document
      ' exists to format them against.
      If dirty AndAlso document IsNot Nothing Then
        Dim d As Dimension = TryCast(m_display, Dimension)
        If d IsNot Nothing Then
          ' For dimensions, the "<>" placeholder in the formula becomes the RTF form of the stored
          ' plain text. The formatted result is applied only if field formatting succeeds.
          Dim formula As String = d.TextFormula.Replace("<>", AnnotationBase.PlainTextToRtf(PlainText))
          If Not String.IsNullOrWhiteSpace(formula) Then
            Dim text As String = Nothing
            If TextFields.TryFormat(formula, document, text) Then
              m_display.SetRichText(text, m_display.ParentDimensionStyle)
            End If
          End If
        Else
          ' Other annotations format the fields already in their rich text.
          Dim text As String = m_display.RichText
          If Not String.IsNullOrWhiteSpace(text) Then
            Dim a_text As String = Nothing
            If TextFields.TryFormat(text, document, a_text) Then
              m_display.SetRichText(a_text, m_display.DimensionStyle)
            End If
          End If
        End If
      End If

      args.Pipeline.DrawAnnotation(m_display, args.Color)
    End Sub
#End Region

    ''' <summary>
    ''' Builds a styled shallow copy for preview and measuring, with the style id cleared, a base
    ''' style, the overrides, refreshed dimension text and formatted fields. Callers own the result:
    ''' Corners and ClippingBox dispose it, while DrawViewportWires keeps it.
    ''' </summary>
    Friend Function CreateDisplay(annotation As AnnotationBase, document As RhinoDoc) As AnnotationBase
      Dim display As AnnotationBase = CType(annotation.DuplicateShallow(), AnnotationBase)

      display.DimensionStyleId = ModelAnnotationStyle.Unset.Id.Value

      ' The predicate given to FieldsCopy returns the same answer for every field: True when a
      ' document was given, False otherwise.
      If Style Is Nothing Then
        ' Copy annotation overrides
        display.SetOverrideDimStyle(ModelAnnotationStyle.FieldsCopy(document?.DimStyles.Current, annotation.DimensionStyle, Function(field) document IsNot Nothing))
      Else
        display.SetOverrideDimStyle(Style.ToDimensionStyle(display.DimensionStyle))
      End If

      ' Overrides
      If [Overrides] IsNot Nothing Then
        display.SetOverrideDimStyle([Overrides].ToDimensionStyle(display.DimensionStyle))
      End If

      ' Update dimensions
      If TypeOf display Is Dimension Then
        Dim dim_item As Dimension = DirectCast(display, Dimension)
        ' Dimension text is recomputed from the effective style, in the document's model units, or
        ' millimetres with no document.
        dim_item.UpdateDimensionText(dim_item.DimensionStyle, If(document?.ModelUnits, LengthUnit.Millimeters))
      End If

      Dim format_text As String = Nothing
      ' Fields in the original annotation's rich text are formatted against the given document or
      ' the active one; on failure the copy keeps its text.
      If TextFields.TryFormat(annotation.RichText, If(document, Instances.ActiveRhinoDoc), format_text) Then
        display.RichText = format_text
      End If

      ' Fix font, so sub annotations get the correct font too.
      display.Font = display.Font

      Return display
    End Function

    ''' <summary>
    ''' Bakes through PushGeometry with a bake context, so the style and arrow blocks exist in doc
    ''' before the object is added. Success means Rhino returned a non-empty object id.
    ''' </summary>
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Abort if value is null or invalid and user is unwilling to deal with it.
      If m_value Is Nothing OrElse (Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant())) Then
        Return False
      End If

      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, att)

      Dim geometry As GeometryBase = Nothing
      If Not PushGeometry(context, geometry) Then
        Return False
      End If

      obj_guid = doc.Objects.Add(geometry, att)

      Return obj_guid <> Guid.Empty
    End Function

    ''' <summary>
    ''' Resolves m_style into the target of context; no resulting style fails the push and leaves
    ''' geometry as Nothing. The value is then duplicated, bound to that style, with the overrides
    ''' applied.
    ''' </summary>
    Private Function PushGeometry(context As PushContentContext, <Out> ByRef geometry As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.PushGeometry
      If m_value Is Nothing Then
        Return False
      End If

      Dim style As DimensionStyle = ModelAnnotationStyle.PushReference(context, m_style)
      If style Is Nothing Then
        Return False
      End If

      geometry = DuplicateValue(style)

      ' Check for block references.
      Dim settings As AnnotationArrowSettings = [Overrides]?.ArrowSettings
      If settings IsNot Nothing Then
        ' A block is pushed only when the arrow type is set to UserBlock and a block is present. A
        ' block that cannot be pushed fails the whole call.
        If If(settings.Arrow1?.ArrowType.HasValue, False) AndAlso settings.Arrow1?.ArrowType.Value = DimensionStyle.ArrowType.UserBlock Then
          If settings.Arrow1?.ArrowBlock IsNot Nothing Then
            Dim push As InstanceDefinition = ModelInstanceDefinition.PushReference(context, settings.Arrow1?.ArrowBlock)
            If push Is Nothing Then
              Return False
            End If

            ' The copy's effective style is pointed at the pushed block definition's id.
            DirectCast(geometry, AnnotationBase).DimensionStyle.ArrowBlockId1 = push.Id
          End If
        End If

        ' The second arrow is handled the same way, writing ArrowBlockId2.
        If If(settings.Arrow2?.ArrowType.HasValue, False) AndAlso settings.Arrow2?.ArrowType.Value = DimensionStyle.ArrowType.UserBlock Then
          If settings.Arrow2?.ArrowBlock IsNot Nothing Then
            Dim push As InstanceDefinition = ModelInstanceDefinition.PushReference(context, settings.Arrow2?.ArrowBlock)
            If push Is Nothing Then
              Return False
            End If

            DirectCast(geometry, AnnotationBase).DimensionStyle.ArrowBlockId2 = push.Id
          End If
        End If

        ' The leader arrow is handled the same way, writing LeaderArrowBlockId.
        If If(settings.LeaderArrow?.ArrowType.HasValue, False) AndAlso settings.LeaderArrow?.ArrowType.Value = DimensionStyle.ArrowType.UserBlock Then
          If settings.LeaderArrow?.ArrowBlock IsNot Nothing Then
            Dim push As InstanceDefinition = ModelInstanceDefinition.PushReference(context, settings.LeaderArrow?.ArrowBlock)
            If push Is Nothing Then
              Return False
            End If

            DirectCast(geometry, AnnotationBase).DimensionStyle.LeaderArrowBlockId = push.Id
          End If
        End If
      End If

      Return geometry IsNot Nothing
    End Function

    ''' <summary>
    ''' Script code gets a separate annotation bound to the style's DimensionStyle. With no style,
    ''' the copy's style id is cleared.
    ''' </summary>
    Public Overrides Function ScriptVariable() As Object
      Return DuplicateValue(m_style?.ToDimensionStyle(Nothing))
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      ' The proxy is created for the base type, whatever the derived class is.
      Return New GH_AnnotationBaseProxy(Of GH_AnnotationBase)(Me)
    End Function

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
      <RefreshProperties(RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          If Owner.IsReferencedGeometry Then
            Return String.Format("{0}", Owner.ReferenceID)
          Else
            Return "none"
          End If
        End Get
        Set(value As String)
          ' Only referenced goo can be given a new target. A string that is not a Guid throws
          ' before ReferenceID is assigned, and the catch leaves the owner unchanged. A parsed id
          ' replaces the reference and reloads, and the load result is not checked.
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
          If Not Owner.IsValid Then
            Return String.Empty
          End If
          ' An owner with no style gives Nothing here, which differs from the empty string
          ' returned for an invalid owner.
          Dim path As ModelContentName? = Owner.Style?.Path
          If Not path.HasValue Then
            Return Nothing
          End If
          Return CType(path.Value, String)
        End Get
      End Property

      <DisplayName("Annotation Type")>
      <Description("Annotation Type")>
      <Category("Style")>
      Public ReadOnly Property AnnotationType As AnnotationType
        Get
          ' An invalid owner reports Unset instead of reading the value's type.
          If Not Owner.IsValid Then
            Return Rhino.Geometry.AnnotationType.Unset
          End If

          Return Owner.Value.AnnotationType
        End Get
      End Property

      <Description("Annotation Text")>
      <Category("Geometry")>
      Public ReadOnly Property PlainText As String
        Get
          If Not Owner.IsValid Then
            Return String.Empty
          End If

          Return Owner.PlainText
        End Get
      End Property
    End Class
  End Class

End Namespace
