' Wraps a Rhino block instance as Grasshopper geometric data. The instance either lives in memory
' or is referenced by a document object id. The instance geometry (m_value), its definition
' (m_idef), the referenced id and an optional cached ObjRef are the shared state. LoadGeometry
' fills value and definition from the document, and ClearCaches empties them again for referenced
' data. ModelTransform combines the instance transform with the definition's model transform and
' is used by drawing and by the InstanceDefinition setter. Drawing pushes that transform on the
' pipeline and delegates to the definition, while baking pushes the definition to the target first
' and then adds an instance pointing at it.
Imports GH_IO.Serialization
Imports Grasshopper.Rhinoceros
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Runtime.TextFields
Imports System
Imports System.Drawing

Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_InstanceReference
    Inherits GH_GeometricGoo(Of InstanceReferenceGeometry)
    Implements IGH_GeometricGooWithObjRef, IGH_BakeAwareData, Rhinoceros.IGH_PushAwareContentGeometry, IGH_PreviewData, IGH_PreviewMeshData, IGH_RenderAwareData

    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' The parent definition id is Guid.Empty and no definition is attached, so Boundingbox and
    ''' drawing of the definition stay empty until one is set.
    ''' </summary>
    Public Sub New(xform As Transform)
      MyBase.New(New InstanceReferenceGeometry(Guid.Empty, xform))
    End Sub
    ''' <summary>
    ''' Assigns through the InstanceDefinition property, not the field, so xform is treated as the
    ''' wanted model placement and the instance transform is rebased onto the definition's model
    ''' transform.
    ''' </summary>
    Public Sub New(xform As Transform, idef As Rhinoceros.Model.ModelInstanceDefinition)
      MyBase.New(New InstanceReferenceGeometry(Guid.Empty, xform))
      InstanceDefinition = idef
    End Sub
    ''' <summary>
    ''' Holds only the reference id; value and definition stay Nothing until LoadGeometry runs.
    ''' </summary>
    Public Sub New(ref_guid As Guid)
      m_ref_guid = ref_guid
    End Sub
    Public Sub New(iref As InstanceReferenceGeometry)
      MyBase.New(iref)
      ' The definition is looked up only for document-controlled geometry with a parent id; with
      ' no active Rhino document the ?. leaves m_idef Nothing.
      If iref IsNot Nothing AndAlso iref.IsDocumentControlled AndAlso Not iref.ParentIdefId = Guid.Empty Then
        m_idef = CType(Instances.ActiveRhinoDoc?.InstanceDefinitions.FindId(iref.ParentIdefId), Rhinoceros.Model.ModelInstanceDefinition)
      End If
    End Sub
    Public Sub New(iref As InstanceReferenceGeometry, idef As Rhinoceros.Model.ModelInstanceDefinition)
      MyBase.New(iref)
      m_idef = idef
    End Sub
    ''' <summary>
    ''' Duplicates the geometry but shares the same definition object; the cached ObjRef and
    ''' clipping box are not copied, so the copy rebuilds them on demand.
    ''' </summary>
    Public Sub New(other As GH_InstanceReference)
      If (other IsNot Nothing) Then
        m_value = TryCast(other.m_value?.Duplicate(), InstanceReferenceGeometry)
        m_ref_guid = other.m_ref_guid
        m_idef = other.m_idef
      End If
    End Sub

    Friend Sub New(objectReference As Rhino.DocObjects.ObjRef)
      m_ref_guid = objectReference.ObjectId
      ' Keeps a new ObjRef built from document and id rather than the caller's instance, so this
      ' object owns and may dispose it.
      m_objref = New Rhino.DocObjects.ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub


    ''' <summary>
    ''' Returns a new ObjRef on each call, so the stored one is never handed out; with no stored
    ''' ObjRef but a reference id, the ObjRef carries no document; with neither, Nothing.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If (m_objref IsNot Nothing) Then
        Return New ObjRef(m_objref)
      End If
      If (ReferenceID <> Guid.Empty) Then
        Return New ObjRef(CType(Nothing, RhinoDoc), ReferenceID)
      End If
      Return Nothing
    End Function

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateInstanceReference()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateInstanceReference()
    End Function
    Public Function DuplicateInstanceReference() As GH_InstanceReference
      Return New GH_InstanceReference(Me)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' A missing definition does not make the instance invalid; only a present but invalid one
        ' does.
        If (m_idef IsNot Nothing AndAlso Not m_idef.IsValid) Then Return False
        If (m_value Is Nothing) Then Return False
        Return m_value.Xform <> Rhino.Geometry.Transform.ZeroTransformation AndAlso m_value.Xform.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If (m_value Is Nothing) Then Return TypeName & " is a null reference."
        ' Unlike IsValid, the transform is checked before the definition, so a bad transform is
        ' reported first; an empty string means no problem found.
        Dim xform_issue As String = GH_Format.FormatTransformValidity(m_value.Xform, "Transform")
        If (Not String.IsNullOrEmpty(xform_issue)) Then Return xform_issue
        If (m_idef IsNot Nothing AndAlso Not m_idef.IsValid) Then Return "Instance Definition is not valid"
        Return String.Empty
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If (m_value Is Nothing) Then Return BoundingBox.Empty
        ' Without a definition there is no content to measure, so the box is empty even for a
        ' valid transform.
        If (m_idef Is Nothing) Then Return BoundingBox.Empty

        Dim xform = m_value.Xform
        If (Not xform.IsValid) Then Return BoundingBox.Empty

        Return m_idef.GetBoundingBox(xform)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If Not IsValid Then Return BoundingBox.Empty
      If (m_idef Is Nothing) Then Return BoundingBox.Empty

      Dim inst_xform = Me.m_value.Xform
      If (Not inst_xform.IsValid) Then Return BoundingBox.Empty

      ' The caller's xform is applied after the instance transform, so the definition content is
      ' first placed and then moved by xform.
      Return m_idef.GetBoundingBox(xform * inst_xform)
    End Function

    Public Property ModelTransform As Transform
      Get
        ' The zero transform, not identity, marks "no instance"; IsValid treats the zero transform
        ' as invalid.
        If (Value Is Nothing) Then Return Rhino.Geometry.Transform.ZeroTransformation

        Dim xform = Value.Xform
        Dim idef_xform As Transform

        ' The definition's model transform is requested with the True flag here, while the setter
        ' asks for it with False.
        If (m_idef Is Nothing OrElse Not m_idef.HasModelTransform(idef_xform, True, Instances.ActiveRhinoDoc, ActiveSpace.ModelSpace)) Then
          Return xform
        End If

        Return xform * idef_xform
      End Get
      Set(new_xform As Transform)
        ' Non-short-circuit Or: both operands are evaluated, but neither has side effects, so it
        ' behaves like OrElse here.
        If (Me.Value Is Nothing) Or Not new_xform.IsValid Then Return

        Dim inverse As Transform
        ' Multiplying by the inverse of the current Xform cancels it, so after Value.Transform the
        ' instance Xform becomes new_xform, or new_xform * idef_xform when the definition has a
        ' model transform.
        Me.Value.Xform.TryGetInverse(inverse)

        Dim idef_xform As Transform
        If (m_idef Is Nothing OrElse Not m_idef.HasModelTransform(idef_xform, False, Instances.ActiveRhinoDoc, ActiveSpace.ModelSpace)) Then
          Me.Value.Transform(new_xform * inverse)
        Else
          Me.Value.Transform(new_xform * idef_xform * inverse)
        End If

        ' The cached clipping box depends on the instance transform, so it is cleared and rebuilt
        ' on next access.
        m_clipping_box = Nothing
      End Set
    End Property

    Public Property InstanceDefinition As Rhinoceros.Model.ModelInstanceDefinition
      Get
        Return m_idef
      End Get
      Set(new_idef As Rhinoceros.Model.ModelInstanceDefinition)
        ' The placement is read before the definition changes. It is first re-applied with no
        ' definition, so Xform becomes the plain placement, and then re-applied against the new
        ' definition, so the instance keeps its model placement across the swap.
        Dim xform = ModelTransform
        If m_idef IsNot Nothing Then
          m_idef = Nothing
          ModelTransform = xform
        End If
        m_idef = new_idef
        ModelTransform = xform
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Block Instance"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Block Instance"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatInstanceReference(Me)
    End Function

    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_guid
      End Get
      Set(new_id As Guid)
        m_ref_guid = new_id
        ' Setting a different id disposes the cached ObjRef so LoadGeometry cannot reload from the
        ' old object; setting the same id keeps it.
        If (m_objref IsNot Nothing AndAlso m_objref.ObjectId <> m_ref_guid) Then
          m_objref.Dispose()
          m_objref = Nothing
        End If
      End Set
    End Property

    Public Overrides ReadOnly Property IsReferencedGeometry As Boolean
      Get
        Return (ReferenceID.Equals(Guid.Empty) = False)
      End Get
    End Property

    Public Overrides Sub ClearCaches()
      ' Only referenced data is dropped, because it can be reloaded from the document; an
      ' unreferenced instance keeps its value and definition. The ObjRef is kept either way.
      If (IsReferencedGeometry) Then
        m_value = Nothing
        m_idef = Nothing
        m_clipping_box = Nothing
      End If
    End Sub

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        If (m_value Is Nothing) Then Return False
        ' Loaded means value plus definition, and when the definition is itself referenced data,
        ' its content must be loaded too.
        Return (m_idef IsNot Nothing _
                AndAlso (Not DirectCast(m_idef, IGH_ReferencedData).IsReferencedData _
                         OrElse DirectCast(m_idef, IGH_ReferencedData).IsReferencedDataLoaded))
      End Get
    End Property

#Region "Variable definition"
    ''' <summary>
    ''' Guid.Empty means the instance is not referenced geometry.
    ''' </summary>
    Private m_ref_guid As Guid = Guid.Empty
    ''' <summary>
    ''' Cached document reference; owned and disposed by this object when replaced.
    ''' </summary>
    Private m_objref As ObjRef
    Private m_idef As Rhinoceros.Model.ModelInstanceDefinition
    ''' <summary>
    ''' Nothing means not yet computed; ClippingBox fills it lazily.
    ''' </summary>
    Private m_clipping_box As BoundingBox?
#End Region

#Region "GeometryLoading"
    Public Overrides Function LoadGeometry() As Boolean
      ' The stored ObjRef is used only when it carries a document; otherwise loading falls back to
      ' the base class.
      If m_objref IsNot Nothing AndAlso m_objref.Document IsNot Nothing Then
        Return LoadGeometry(m_objref)
      End If

      Return MyBase.LoadGeometry()
    End Function
    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      If IsReferencedGeometry Then
        ' The private overload takes ownership of this new ObjRef, disposing any earlier one; the
        ' result comes from IsGeometryLoaded, so a missing definition also yields False.
        LoadGeometry(New ObjRef(doc, ReferenceID))
      End If

      Return IsGeometryLoaded
    End Function

    Private Overloads Function LoadGeometry(objRef As Rhino.DocObjects.ObjRef) As Boolean
      ' Clears value and definition first, so a failed load leaves the instance unloaded rather
      ' than stale.
      ClearCaches()

      If Not ReferenceEquals(objRef, m_objref) Then
        If m_objref IsNot Nothing Then m_objref.Dispose()
        m_objref = objRef
      End If

      Dim ro = objRef.Object()
      ' The document's instance geometry is duplicated, so later transforms here do not change the
      ' object in the document.
      m_value = TryCast(TryCast(ro?.Geometry, InstanceReferenceGeometry)?.Duplicate(), InstanceReferenceGeometry)
      If m_value IsNot Nothing Then
        ' The definition is looked up in the ObjRef's own document, which may differ from the
        ' active one.
        m_idef = CType(objRef.Document.InstanceDefinitions.FindId(m_value.ParentIdefId), Rhinoceros.Model.ModelInstanceDefinition)
      End If
      ' Success depends only on finding an instance reference, even if its definition lookup
      ' returned Nothing.
      Return m_value IsNot Nothing
    End Function

#End Region

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing

      ' Shears and non-uniform scales are not similarities, so the instance is made deformable
      ' before taking them.
      If (xform.SimilarityType = Rhino.Geometry.TransformSimilarityType.NotSimilarity) Then
        m_value.MakeDeformable()
      End If

      m_value.Transform(xform)

      ' Nothing is Guid.Empty for a Guid, so a transformed instance stops being referenced
      ' geometry and its ObjRef is disposed. The object is changed in place and returned.
      ReferenceID = Nothing
      m_clipping_box = Nothing

      Return Me
    End Function

    ''' <summary>
    ''' A morph cannot bend a block, so it is approximated by a rigid move. A world XY plane at the
    ''' bounding-box center is morphed and the plane-to-plane transform is applied. For example, a
    ''' morph that lifts the center by 5 in Z gives a 5-unit Z translation.
    ''' </summary>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing

      Dim box = m_value.GetBoundingBox(True)
      Dim base_plane = Plane.WorldXY : base_plane.Origin = box.Center

      Dim deformed = base_plane
      If (Not xmorph.Morph(deformed)) Then
        ' If the morph fails, deformed equals base_plane, so the plane-to-plane transform is
        ' identity.
        deformed = base_plane
      End If

      Dim xform = Rhino.Geometry.Transform.PlaneToPlane(base_plane, deformed)
      Return Transform(xform)
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHInstanceReference(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      If (Not IsValid) Then Return False

      ' Checks run in order and the first match wins, so a request for Object gets the raw
      ' Transform.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_transform)) Then
        Dim i = DirectCast(Me.m_value.Xform, Object)
        target = DirectCast(i, T)
        Return True
      End If

      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_transform)) Then
        Dim o = New GH_Transform(Me.m_value.Xform)
        target = DirectCast(DirectCast(o, Object), T)
        Return True
      End If

      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_plane)) Then
        ' The cast plane is world XY carried by the instance transform: the block's local frame in
        ' model space.
        Dim o = Plane.WorldXY
        o.Transform(Me.m_value.Xform)

        Dim i = DirectCast(o, Object)
        target = DirectCast(i, T)
        Return True
      End If
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_plane)) Then
        Dim o = Plane.WorldXY
        o.Transform(Me.m_value.Xform)

        Dim i = New GH_Plane(o)
        target = DirectCast(DirectCast(i, Object), T)
        Return True
      End If

      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_point3d)) Then
        ' The origin's image is the translation part of the instance transform (M03, M13, M23 for
        ' an affine transform).
        Dim p = m_value.Xform * Point3d.Origin

        Dim i = DirectCast(p, Object)
        target = DirectCast(i, T)
        Return True
      End If
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_point)) Then
        Dim p = m_value.Xform * Point3d.Origin

        Dim i = New GH_Point(p)
        target = DirectCast(DirectCast(i, Object), T)
        Return True
      End If

      Return False
    End Function

    Public Overrides Function ScriptVariable() As Object
      If (m_value Is Nothing) Then Return Nothing
      ' Scripts get a shallow duplicate of the geometry, not the wrapper.
      Return m_value.DuplicateShallow()
    End Function

#Region "IO"
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Writes the id, definition and geometry under fixed keys; Read expects the same keys and
      ' always reports success.
      writer.SetGuid("RefID", m_ref_guid)
      Rhinoceros.ModelData.Write(writer, "Definition", m_idef)

      GH_Convert.WriteCommonObject(writer, m_value)

      Return True
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ' ClearCaches runs while the previous ReferenceID is still set, so it acts on the old state.
      ClearCaches()

      ' ReferenceID is passed ByRef as a property, so VB copies the read value back through the
      ' setter afterwards, which also disposes a mismatched ObjRef.
      If Not reader.TryGetGuid("RefID", ReferenceID) Then
        ReferenceID = Guid.Empty
      End If
      Rhinoceros.ModelData.Read(reader, "Definition", m_idef)

      GH_Convert.ReadCommonObject(reader, m_value)

      Return True
    End Function
#End Region

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' The box starts as a single point at the instance origin. It grows by the definition box,
        ' taken through the definition's model transform and then the instance transform. An
        ' invalid transform leaves it Empty.
        If (Not m_clipping_box.HasValue) Then
          m_clipping_box = BoundingBox.Empty

          Dim xform = If(Me.m_value?.Xform, Rhino.Geometry.Transform.Unset)
          If (xform.IsValid) Then
            m_clipping_box = New BoundingBox(New Point3d(xform.M03, xform.M13, xform.M23), New Point3d(xform.M03, xform.M13, xform.M23))
            If (m_idef IsNot Nothing) Then
              Dim idef_bbox = DirectCast(m_idef, IGH_PreviewData).ClippingBox
              Dim idef_xform As Transform
              If (idef_bbox.IsValid) Then
                If (m_idef.HasModelTransform(idef_xform, True, Instances.ActiveRhinoDoc, ActiveSpace.ModelSpace)) Then
                  idef_bbox.Transform(idef_xform)
                End If
                idef_bbox.Transform(xform)
                ' The union keeps the instance origin inside the box even when the definition
                ' content lies away from it.
                idef_bbox.Union(m_clipping_box.Value)
                m_clipping_box = idef_bbox
              End If
            End If
          End If
        End If
        Return m_clipping_box.Value
      End Get
    End Property
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      Dim xform = If(Me.m_value?.Xform, Rhino.Geometry.Transform.Unset)
      If (Not xform.IsValid) Then Return

      ' This is the full model placement, including the definition's model transform; drawing
      ' below composes it with the pipeline's current transform.
      Dim idef_xform = ModelTransform
      Dim pipeline = args.Pipeline
      Dim color = args.Color

      Dim draw_xform = pipeline.ModelTransform * idef_xform
      Dim is_world_plane = (m_idef Is Rhinoceros.Model.ModelInstanceDefinition.Plane)

      ' Selection decoration is drawn only for the outermost instance (Nesting 0) and never for
      ' the world-plane placeholder.
      If (Nesting = 0 AndAlso Not is_world_plane AndAlso args.Selected) Then
        If (m_idef IsNot Nothing) Then
          Dim dpiscale = pipeline.DpiScale
          Dim scale As Double = 1.0
          ' The world-to-screen scale at the instance origin converts pixel sizes into world
          ' units. For example, a scale of 2 with dpiscale 1 gives a 2.5-unit inflation and 5-unit
          ' corner ticks.
          Call args.Viewport.GetWorldToScreenScale(New Point3d(idef_xform.M03, idef_xform.M13, idef_xform.M23), scale)

          Dim bbox = New Box(DirectCast(m_idef, IGH_PreviewData).ClippingBox)
          bbox.Transform(idef_xform)
          bbox.Inflate(5.0 / scale * dpiscale) ' Inflate bbox to display it 5 pixels in size further than it's actual bounding box.
          DrawBoxCorners(pipeline, bbox, color, (10.0 / scale * dpiscale), args.Thickness)
        End If

        ' Draw instance model axes.
        Dim origin = draw_xform * Point3d.Origin

        Dim x_axis = draw_xform * Vector3d.XAxis
        x_axis.Unitize()
        pipeline.DrawDirectionArrow(origin, x_axis, GH_Plane.UAxisColor)

        Dim y_axis = draw_xform * Vector3d.YAxis
        y_axis.Unitize()
        pipeline.DrawDirectionArrow(origin, y_axis, GH_Plane.VAxisColor)

        If pipeline.DisplayPipelineAttributes.ViewSpecificAttributes.DrawZAxis Then
          Dim z_axis = draw_xform * Vector3d.ZAxis
          z_axis.Unitize()
          pipeline.DrawDirectionArrow(origin, z_axis, GH_Plane.WAxisColor)
        End If
      End If

      ' Nesting is shared by all instances, so definitions drawn inside this one see a count above
      ' zero and skip selection decoration.
      If is_world_plane OrElse m_idef IsNot Nothing Then
        Try
          ' The Try/Finally keeps the Nesting count and the pipeline transform stack balanced even
          ' if a nested draw throws.
          Nesting += 1
          pipeline.PushModelTransform(draw_xform)

          If is_world_plane Then
            GH_Plane.DrawPlane(pipeline, WorldXY, CentralSettings.PreviewPlaneRadius, 4, color, GH_Plane.UAxisColor, GH_Plane.VAxisColor)
          Else
            DirectCast(m_idef, IGH_PreviewData)?.DrawViewportWires(args)
          End If

        Finally
          pipeline.PopModelTransform()

          Nesting -= 1
        End Try
      End If
    End Sub

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      ' An invalid clipping box, for example from an invalid instance transform, skips mesh
      ' drawing entirely.
      If (Not Me.ClippingBox.IsValid) Then Return
      Dim idef_xform = Me.ModelTransform

      If (m_idef IsNot Nothing) Then
        Try
          ' Unlike wire drawing, Nesting is not changed here, because meshes draw no selection
          ' decoration.
          args.Pipeline.PushModelTransform(args.Pipeline.ModelTransform * idef_xform)
          DirectCast(m_idef, IGH_PreviewData).DrawViewportMeshes(args)
        Finally
          args.Pipeline.PopModelTransform()
        End Try
      End If
    End Sub

#Region "Draw Functions"
    ''' <summary>
    ''' A box that is a point or a line (two or more extents under 1e-6) gets no corners. Along each
    ''' axis, when two ticks of length size would meet or overlap (2 * size &gt;= extent), the full
    ''' edges are drawn. Otherwise ticks run inward from both ends: width 30 with size 10 leaves a
    ''' 10-unit gap, while width 15 draws whole edges.
    ''' </summary>
    Private Shared Sub DrawBoxCorners(pipeline As DisplayPipeline, ByRef box As Box, color As Color, size As Double, thickness As Integer)
      If (Not box.IsValid) Then Return

      Dim width = box.X.Max - box.X.Min
      Dim depth = box.Y.Max - box.Y.Min
      Dim height = box.Z.Max - box.Z.Min
      Dim zero_width = width < 0.000001
      Dim zero_depth = depth < 0.000001
      Dim zero_height = height < 0.000001

      ' Draw corners only when the bounding-box is valid (not single-point size)
      If zero_width AndAlso zero_depth AndAlso zero_height Then Return
      If zero_width AndAlso zero_depth Then Return
      If zero_width AndAlso zero_height Then Return
      If zero_depth AndAlso zero_height Then Return

      ' Draw corners when box is not empty
      Dim corners = box.GetCorners()
      ' Guards against a corner array without the eight entries indexed below.
      If corners Is Nothing OrElse corners.Length < 8 Then Return

      ' Draw corner-lines on X-axis-plane
      If width > 0.000001 Then
        If 2 * size >= width Then
          ' Draw X-corners lines with thickness
          pipeline.DrawLineNoClip(corners(0), corners(1), color, thickness)
          pipeline.DrawLineNoClip(corners(3), corners(2), color, thickness)
          pipeline.DrawLineNoClip(corners(4), corners(5), color, thickness)
          pipeline.DrawLineNoClip(corners(7), corners(6), color, thickness)
        Else
          ' Draw X-corners lines with thickness
          Dim ray = size * box.Plane.XAxis
          pipeline.DrawLineNoClip(corners(0), corners(0) + ray, color, thickness)
          pipeline.DrawLineNoClip(corners(3), corners(3) + ray, color, thickness)
          pipeline.DrawLineNoClip(corners(4), corners(4) + ray, color, thickness)
          pipeline.DrawLineNoClip(corners(7), corners(7) + ray, color, thickness)
          pipeline.DrawLineNoClip(corners(1), corners(1) - ray, color, thickness)
          pipeline.DrawLineNoClip(corners(2), corners(2) - ray, color, thickness)
          pipeline.DrawLineNoClip(corners(5), corners(5) - ray, color, thickness)
          pipeline.DrawLineNoClip(corners(6), corners(6) - ray, color, thickness)
        End If
      End If

      ' Draw corner-lines on Y-axis-plane
      If depth > 0.000001 Then
        If 2 * size >= depth Then
          ' Draw Y-corners lines with thickness
          pipeline.DrawLineNoClip(corners(0), corners(3), color, thickness)
          pipeline.DrawLineNoClip(corners(1), corners(2), color, thickness)
          pipeline.DrawLineNoClip(corners(4), corners(7), color, thickness)
          pipeline.DrawLineNoClip(corners(5), corners(6), color, thickness)
        Else
          ' Draw Y-corners lines with thickness
          Dim ray = size * box.Plane.YAxis
          pipeline.DrawLineNoClip(corners(0), corners(0) + ray, color, thickness)
          pipeline.DrawLineNoClip(corners(1), corners(1) + ray, color, thickness)
          pipeline.DrawLineNoClip(corners(4), corners(4) + ray, color, thickness)
          pipeline.DrawLineNoClip(corners(5), corners(5) + ray, color, thickness)
          pipeline.DrawLineNoClip(corners(2), corners(2) - ray, color, thickness)
          pipeline.DrawLineNoClip(corners(3), corners(3) - ray, color, thickness)
          pipeline.DrawLineNoClip(corners(6), corners(6) - ray, color, thickness)
          pipeline.DrawLineNoClip(corners(7), corners(7) - ray, color, thickness)
        End If
      End If

      ' Draw corner-lines on Z-axis-plane
      If height > 0.000001 Then
        If 2 * size >= height Then
          ' Draw Z-corners lines with thickness
          pipeline.DrawLineNoClip(corners(0), corners(4), color, thickness)
          pipeline.DrawLineNoClip(corners(1), corners(5), color, thickness)
          pipeline.DrawLineNoClip(corners(2), corners(6), color, thickness)
          pipeline.DrawLineNoClip(corners(3), corners(7), color, thickness)
        Else
          ' Draw Z-corners lines with thickness
          Dim ray = size * box.Plane.ZAxis
          pipeline.DrawLineNoClip(corners(0), corners(0) + ray, color, thickness)
          pipeline.DrawLineNoClip(corners(1), corners(1) + ray, color, thickness)
          pipeline.DrawLineNoClip(corners(2), corners(2) + ray, color, thickness)
          pipeline.DrawLineNoClip(corners(3), corners(3) + ray, color, thickness)
          pipeline.DrawLineNoClip(corners(4), corners(4) - ray, color, thickness)
          pipeline.DrawLineNoClip(corners(5), corners(5) - ray, color, thickness)
          pipeline.DrawLineNoClip(corners(6), corners(6) - ray, color, thickness)
          pipeline.DrawLineNoClip(corners(7), corners(7) - ray, color, thickness)
        End If
      End If
    End Sub
#End Region

    ''' <summary>
    ''' Helps keep track of block nesting to avoid overdraw.
    ''' </summary>
    Private Shared Property Nesting As Integer = 0


    Private Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      ' No meshes of its own; meshes are drawn through the definition in DrawViewportMeshes.
      Return Array.Empty(Of Mesh)()
    End Function
    Private Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      ' Forwards to the definition's preview meshes, which may be shared with other instances of
      ' the same definition.
      TryCast(m_idef, IGH_PreviewMeshData)?.DestroyPreviewMeshes()
    End Sub
    ''' <summary>
    ''' Shared plane used to draw the world-plane placeholder definition.
    ''' </summary>
    Private Shared ReadOnly WorldXY As Plane = Plane.WorldXY

#Region "implementation of IGH_RenderAwareData"


    Private Sub AppendRenderGeometry(args As GH_RenderArgs, material As Rhino.Render.RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      If (Value Is Nothing) Then
        Return
      End If

      Dim def_objects = Me.InstanceDefinition?.Objects
      If def_objects Is Nothing OrElse def_objects.Count = 0 Then Return

      Try
        ' Only the instance transform is pushed here, not ModelTransform as in preview drawing.
        args.PushModelTransform(args.ModelTransform * Me.Value.Xform)

        For Each geometry As Object In def_objects
          ' Nothing entries in the definition are skipped; every other entry is cast to
          ' IGH_RenderAwareData.
          If geometry Is Nothing Then Continue For
          CType(geometry, IGH_RenderAwareData).AppendRenderGeometry(args, material)
        Next
      Finally
        args.PopModelTransform()
      End Try
    End Sub

#End Region

    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid instances are baked only if the user agrees for this type name.
      If Not Me.IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant) Then
        Return False
      End If

      Dim context = PushContentContext.Bake.Content(doc, att)

      Dim geometry As GeometryBase = Nothing
      If Not DirectCast(Me, Rhinoceros.IGH_PushAwareContentGeometry).PushGeometry(context, geometry) Then Return False

      obj_guid = doc.Objects.Add(geometry, att)
      ' An empty id from the document means the add failed.
      Return (obj_guid <> Guid.Empty)
    End Function

    Private Function PushGeometry(context As PushContentContext, ByRef geometry As GeometryBase) As Boolean Implements Rhinoceros.IGH_PushAwareContentGeometry.PushGeometry
      If Me.m_value Is Nothing Then Return False

      ' The definition is first resolved or created in the target context, and the new instance
      ' points at that definition's id.
      Dim idef = Rhinoceros.Model.ModelInstanceDefinition.PushReference(context, Me.m_idef)
      If (idef Is Nothing) Then Return False

      Dim obj_attributes = context.Attributes

      ' Initialize str_tree fields
      For Each idef_str_tree_field In GetInstanceAttributeFields(idef)
        ' Each definition attribute field gets its default value only when the object attributes
        ' lack that key, so existing values are kept.
        If obj_attributes.GetUserString(idef_str_tree_field.Key) Is Nothing Then
          obj_attributes.SetUserString(idef_str_tree_field.Key, idef_str_tree_field.DefaultValue.ToInternalValue())
        End If
      Next

      geometry = New InstanceReferenceGeometry(idef.Id, Me.m_value.Xform)
      Return True
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_InstanceReferenceProxy(Me)
    End Function

    ''' <summary>
    ''' Property-grid editor for an instance; Construct lets the user pick a block in Rhino.
    ''' </summary>
    Public Class GH_InstanceReferenceProxy
      Inherits GH_GooProxy(Of GH_InstanceReference)

      Public Sub New(Value As GH_InstanceReference)
        MyBase.New(Value)
      End Sub

      Public Overrides Sub Construct()
        Try
          ' The editor is faded out while picking, and the Finally fades it back in even on cancel
          ' or error.
          Instances.DocumentEditorFadeOut()
          Dim instanceref = Grasshopper.Getters.GH_InstanceReferenceGetter.GetInstanceReference()
          If (instanceref IsNot Nothing) Then
            Owner.m_value = instanceref.m_value
            ' Setting ReferenceID through the property disposes a stale ObjRef before LoadGeometry
            ' reloads value and definition from the document.
            Owner.ReferenceID = instanceref.m_ref_guid

            Owner.LoadGeometry()
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      <System.ComponentModel.Description("Object ID of referenced block")>
      <System.ComponentModel.Category("Reference")>
      <System.ComponentModel.DisplayName("Object ID")>
      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          If (Owner.IsReferencedGeometry) Then Return String.Format("{0}", Owner.ReferenceID)
          Return "none"
        End Get
        Set(value As String)
          ' Only an existing referenced instance can be re-pointed; a string that is not a Guid
          ' throws and leaves the id unchanged.
          If (Owner.IsReferencedGeometry) Then
            Try
              Dim newid = New System.Guid(value)
              Owner.ReferenceID = newid

              Owner.ClearCaches()
              Owner.LoadGeometry()
            Catch ex As Exception
              'ye old fail setter
            End Try
          End If
        End Set
      End Property

      <System.ComponentModel.DisplayName("Block")>
      <System.ComponentModel.Description("Instance Definition")>
      <System.ComponentModel.Category("Style")>
      Public ReadOnly Property Definition As String
        Get
          ' Empty when invalid or when the definition has no path; Path is nullable.
          If Not Owner.IsValid Then Return String.Empty

          Dim path = Owner.InstanceDefinition?.Path
          If Not path.HasValue Then Return String.Empty
          Return CStr(path.Value)
        End Get
      End Property
    End Class
  End Class
End Namespace
