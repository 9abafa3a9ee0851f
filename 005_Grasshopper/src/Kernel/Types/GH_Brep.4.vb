' Wraps a Rhino Brep as Grasshopper geometric data. The Brep is either held directly or referenced
' by a document object id, optionally with an ObjRef, and is loaded from the document on demand. A
' shaded preview mesh and edge-curve wires are built lazily by the drawing and render methods, and
' are dropped by ClearCaches, by assigning a new Value, or by Morph. Transform edits the Brep and
' its caches in place. Bounding boxes come first from a tight estimate probed with closest points
' along six axis directions, falling back to Rhino's own box. A nested proxy lets a property
' editor re-point the reference and shows topology and mass readouts.
Imports Rhino
Imports Rhino.Collections
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Render

Imports GH_IO.Serialization

Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel


Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Defines a Grasshopper Brep object.
  ''' </summary>
  Public Class GH_Brep
    Inherits GH_GeometricGoo(Of Brep)
    Implements IGH_BakeAwareData, IGH_PreviewData, IGH_PreviewMeshData, IGH_RenderAwareData, IGH_GeometricGooWithObjRef

#Region " Boilerplate "

    ''' <summary>
    ''' Id of the referenced document object; GetObjRef treats Guid.Empty as having no reference.
    ''' </summary>
    Private m_ref_id As Guid = Guid.Empty
    ''' <summary>
    ''' ObjRef owned by this instance and kept consistent with m_ref_id: the ReferenceID setter
    ''' disposes it when the ids differ, and LoadGeometry(ObjRef) disposes the old one when it
    ''' installs a new one.
    ''' </summary>
    Private m_objref As ObjRef = Nothing
    ''' <summary>
    ''' Cached shaded preview mesh built by CreatePreviewMeshes. It may be an empty Mesh when
    ''' meshing was not possible, which stops repeated attempts.
    ''' </summary>
    Private m_mesh As Mesh
    ''' <summary>
    ''' Cached edge curves used for wire drawing, duplicated from the Brep on first draw.
    ''' </summary>
    Private m_wires As Curve()

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Brep"/> class.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(brep As Brep)
      MyBase.New(brep)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Brep"/> class with a given Guid.
    ''' Use this to reference an existing Rhino object.
    ''' </summary>
    Public Sub New(id As Guid)
      ' Only the id is stored; the geometry stays unloaded until LoadGeometry is called with a
      ' document.
      m_ref_id = id
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Brep"/> class with an ObjRef.
    ''' Use this to reference an existing Rhino object.
    ''' </summary>
    Friend Sub New(objectReference As ObjRef)
      m_ref_id = objectReference.ObjectId
      ' Builds a new ObjRef from document and id instead of keeping the caller's, so this instance
      ' can dispose its own copy later.
      m_objref = New ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub
    ''' <summary>
    ''' Each call returns a new ObjRef, so callers own what they get. With only an id, the ObjRef
    ''' has no document.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If m_objref IsNot Nothing Then
        Return New ObjRef(m_objref)
      ElseIf ReferenceID <> Guid.Empty Then
        Return New ObjRef(CType(Nothing, RhinoDoc), ReferenceID)
      Else
        Return Nothing
      End If
    End Function
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Brep"/> class.
    ''' </summary>
    ''' <param name="other">Brep to duplicate and encapsulate.</param>
    Public Sub New(other As GH_Brep)
      If (other Is Nothing) Then
        Throw New ArgumentNullException("other")
      End If

      ' Set through the property while m_objref is still Nothing, so the setter has nothing to
      ' dispose here.
      Me.ReferenceID = other.ReferenceID
      If other.m_objref IsNot Nothing Then
        Me.m_objref = New ObjRef(other.m_objref)
      End If
      If other.m_value IsNot Nothing Then
        ' Deep copies the Brep and mesh so transforming the duplicate leaves this instance
        ' untouched. Wires are not copied and get rebuilt on the duplicate's first wire draw.
        Me.m_value = other.m_value.DuplicateBrep()
      End If
      If other.m_mesh IsNot Nothing Then
        Me.m_mesh = CType(other.m_mesh.Duplicate(), Mesh)
      End If
    End Sub
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateBrep()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateBrep()
    End Function

    ''' <summary>
    ''' Creates a duplicate of this Goo instance.
    ''' </summary>
    Public Function DuplicateBrep() As GH_Brep
      ' Duplicate and DuplicateGeometry both route through the copy constructor, so every
      ' duplicate copies the reference id, ObjRef, Brep and mesh alike.
      Return New GH_Brep(Me)
    End Function
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      ' Disposes both owned caches; the preview methods rebuild them from m_value when next
      ' needed.
      If (m_mesh IsNot Nothing) Then
        m_mesh.Dispose()
        m_mesh = Nothing
      End If
      If (m_wires IsNot Nothing) Then
        For Each c As Curve In m_wires
          c.Dispose()
        Next
        m_wires = Nothing
      End If
    End Sub
    Public Overrides Property Value As Brep
      Get
        Return MyBase.Value
      End Get
      Set
        MyBase.Value = Value
        ' A new Brep makes both caches stale, so they are dropped and rebuilt on the next draw.
        m_mesh = Nothing
        m_wires = Nothing
      End Set
    End Property

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If m_value Is Nothing Then Return False
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatBrepValidity(m_value, "Brep")
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If (m_value Is Nothing) Then
          Return BoundingBox.Empty
        End If
        ' The tight box is preferred. It comes back empty when the Brep's own box is invalid or
        ' every probe fails, and then Rhino's accurate box is used instead.
        Dim rc As BoundingBox = BrepTightBoundingBox(m_value)
        If (rc.IsValid) Then
          Return rc
        End If
        Return m_value.GetBoundingBox(True)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If m_value Is Nothing Then Return BoundingBox.Empty
      ' Same fallback as Boundingbox. The tight box is also empty when xform cannot be inverted.
      Dim rc As BoundingBox = BrepTightBoundingBox(m_value, xform)
      If rc.IsValid Then
        Return rc
      End If
      Return m_value.GetBoundingBox(xform)
    End Function

    Public Overrides Function ToString() As String
      Return GH_Format.FormatBrep(Me)
    End Function
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "3D Boundary-Representation"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Brep"
      End Get
    End Property
    Public Overrides Property ReferenceID() As Guid
      Get
        Return m_ref_id
      End Get
      Set
        m_ref_id = Value
        ' The ObjRef is discarded only when it names a different object, so setting the same id
        ' again keeps it.
        If m_objref IsNot Nothing AndAlso m_objref.ObjectId <> m_ref_id Then
          m_objref.Dispose()
          m_objref = Nothing
        End If
      End Set
    End Property
    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return m_value IsNot Nothing
      End Get
    End Property

    Public Overloads Overrides Function LoadGeometry() As Boolean
      ' A document-bound ObjRef is the direct route for loading; without one, loading goes through
      ' the base class.
      If (m_objref IsNot Nothing AndAlso m_objref.Document IsNot Nothing) Then
        Return LoadGeometry(m_objref)
      End If
      Return MyBase.LoadGeometry()
    End Function
    Public Overloads Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      If (IsReferencedGeometry) Then
        ' The inner result is ignored; success is reported by whether m_value ended up set.
        LoadGeometry(New ObjRef(doc, ReferenceID))
      End If
      Return IsGeometryLoaded
    End Function
    Private Overloads Function LoadGeometry(objRef As ObjRef) As Boolean
      ' Drops mesh and wires first so caches built from older geometry cannot outlive the reload.
      ClearCaches()

      ' The parameterless overload passes m_objref itself, and disposing it in that case would
      ' destroy the reference being loaded from.
      If Not Object.ReferenceEquals(objRef, m_objref) Then
        If m_objref IsNot Nothing Then
          m_objref.Dispose()
        End If
        m_objref = objRef
      End If

      ' The converter's return value is the load result, with m_value passed as its target.
      Return GH_Convert.GetBrepFromDocument(objRef.Document, objRef.ObjectId, m_value)
    End Function

    ''' <summary>
    ''' Public entry for the untransformed case; the overload below does the work.
    ''' </summary>
    Public Shared Function BrepTightBoundingBox(ByVal [in] As Brep) As BoundingBox
      Return BrepTightBoundingBox([in], Nothing)
    End Function

    ''' <summary>
    ''' Computes a bounding box from the closest points on the Brep in the six axis directions.
    ''' </summary>
    Friend Shared Function BrepTightBoundingBox(ByVal [in] As Brep, ByVal xform As Transform?) As BoundingBox
      If [in] Is Nothing Then
        Throw New System.ArgumentNullException("in")
      End If
      ' The loose box is used only to find a center and a scale for the probe points.
      Dim brepbb As BoundingBox = [in].GetBoundingBox(False)
      If Not brepbb.IsValid Then Return BoundingBox.Empty
      Dim cen As Point3d = brepbb.Center
      ' Probe distance is 100000 times the box diagonal; for a diagonal of 10 the probes sit
      ' 1,000,000 units from the center. The closest point to such a far probe approximates the
      ' Brep's extreme in that direction.
      Dim dist As Double = 100000 * brepbb.Max.DistanceTo(brepbb.Min)
      Dim pts As New Point3dList(6)
      If xform.HasValue Then
        Dim inv_xform As Transform
        ' A transform without an inverse, such as a projection, yields an empty box, so the
        ' callers fall back to Rhino's box.
        If Not xform.Value.TryGetInverse(inv_xform) Then
          Return BoundingBox.Empty
        End If
        ' Probe directions are mapped through the inverse transform while the points stay on the
        ' untransformed Brep. The BoundingBox constructor below applies xform to them.
        Dim x_val As Vector3d = inv_xform * Vector3d.XAxis * dist
        pts.Add([in].ClosestPoint(cen + x_val))
        pts.Add([in].ClosestPoint(cen - x_val))
        Dim y_val As Vector3d = inv_xform * Vector3d.YAxis * dist
        pts.Add([in].ClosestPoint(cen + y_val))
        pts.Add([in].ClosestPoint(cen - y_val))
        Dim z_val As Vector3d = inv_xform * Vector3d.ZAxis * dist
        pts.Add([in].ClosestPoint(cen + z_val))
        pts.Add([in].ClosestPoint(cen - z_val))
      Else
        pts.Add([in].ClosestPoint(New Point3d(cen.X + dist, cen.Y, cen.Z)))
        pts.Add([in].ClosestPoint(New Point3d(cen.X - dist, cen.Y, cen.Z)))
        pts.Add([in].ClosestPoint(New Point3d(cen.X, cen.Y + dist, cen.Z)))
        pts.Add([in].ClosestPoint(New Point3d(cen.X, cen.Y - dist, cen.Z)))
        pts.Add([in].ClosestPoint(New Point3d(cen.X, cen.Y, cen.Z + dist)))
        pts.Add([in].ClosestPoint(New Point3d(cen.X, cen.Y, cen.Z - dist)))
      End If
      ' Walks backwards so RemoveAt does not shift entries not yet checked; failed closest-point
      ' queries leave invalid points.
      For i As Int32 = pts.Count - 1 To 0 Step -1
        If Not pts(i).IsValid Then pts.RemoveAt(i)
      Next
      If pts.Count = 0 Then Return BoundingBox.Empty
      If xform.HasValue Then
        ' This constructor transforms the surviving points before boxing them, giving the box in
        ' transformed space.
        Return New BoundingBox(pts, xform.Value)
      End If
      Return pts.BoundingBox
    End Function

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then
        Return Nothing
      End If
      ' Non-similarity transforms such as shear or non-uniform scale need a deformable Brep, so it
      ' is converted before transforming.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity AndAlso Not m_value.IsDeformable Then m_value.MakeDeformable()
      If (m_value IsNot Nothing) Then m_value.Transform(xform)
      If (m_mesh IsNot Nothing) Then m_mesh.Transform(xform)
      If (m_wires IsNot Nothing) Then
        For Each crv As Curve In m_wires
          crv.Transform(xform)
        Next
      End If
      ' Mirroring reverses orientation. The Brep and mesh are flipped so their normals keep their
      ' outward sense.
      If xform.SimilarityType = TransformSimilarityType.OrientationReversing Then
        m_value.Flip()
        If (m_mesh IsNot Nothing) Then
          m_mesh.Flip(True, True, False)
        End If
      End If
      ' Transformed geometry no longer matches the document object, so the reference is dropped.
      ' Only base caches are cleared, because the mesh and wires were transformed alongside the
      ' Brep and stay usable.
      Me.ReferenceID = Guid.Empty
      MyBase.ClearCaches()
      Return Me
    End Function
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then
        Return Nothing
      End If
      ' Unlike Transform, the mesh and wires are not morphed, so ClearCaches discards them.
      If Not m_value.IsDeformable Then m_value.MakeDeformable()
      xmorph.Morph(m_value)
      Me.ReferenceID = Guid.Empty
      ClearCaches()
      Return Me
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Clears caches before the conversion overwrites this instance's contents.
      ClearCaches()
      Return GH_Convert.ToGHBrep(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If m_value Is Nothing Then Return False

      ' Accepts T as Brep or any type a Brep can be assigned to, such as Object. The shallow
      ' duplicate gives the caller its own object.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brep) Then
        Dim ptr As Object = m_value.DuplicateShallow()
        target = DirectCast(ptr, T)
        Return True
      End If

      Return False
    End Function
    Public Overrides Function ScriptVariable() As Object
      If m_value Is Nothing Then Return Nothing
      Return m_value.DuplicateShallow()
    End Function

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Only the id and the Brep are written. The ObjRef and caches are rebuilt at runtime, and
      ' Read sets the id through the property so any mismatched ObjRef is dropped.
      writer.SetGuid("RefID", ReferenceID)
      GH_Convert.WriteCommonObject(writer, m_value)
      Return True
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ClearCaches()
      ReferenceID = reader.GetGuid("RefID")
      GH_Convert.ReadCommonObject(reader, m_value)
      Return True
    End Function

    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If (m_value Is Nothing) Then
        Return False
      End If
      ' obj_guid receives the id of the newly added document object.
      obj_guid = doc.Objects.AddBrep(m_value, att)
      Return True
    End Function


#End Region
#Region " Preview "

    Private Sub CreatePreviewMeshes(parameters As MeshingParameters)
      ' An existing mesh is kept as is, and without a Brep there is nothing to mesh.
      If m_mesh IsNot Nothing OrElse m_value Is Nothing Then
        Return
      End If
      ' Without parameters an empty mesh is stored, so later draws do not retry meshing.
      If parameters Is Nothing Then
        m_mesh = New Mesh()
        Return
      End If
      ' CreateFromBrep can return several meshes; a six-face box might give six pieces, which are
      ' appended into one so GetPreviewMeshes always hands out a single mesh.
      Dim ms() As Mesh = Mesh.CreateFromBrep(m_value, parameters)
      If ms Is Nothing Then
        m_mesh = New Mesh()
      ElseIf ms.Length = 1 Then
        m_mesh = ms(0)
      Else
        m_mesh = New Mesh()
        m_mesh.Append(ms)
      End If
    End Sub

    ''' <summary>
    ''' Uses the Brep's loose box, falling back to the mesh box and then to an empty box.
    ''' </summary>
    Public ReadOnly Property [ClippingBox]() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        If (m_value IsNot Nothing) Then
          Return m_value.GetBoundingBox(False)
        End If
        If (m_mesh IsNot Nothing) Then
          Return m_mesh.GetBoundingBox(False)
        End If
        Return BoundingBox.Empty
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewMeshData.DrawViewportMeshes
      ' Pipelines that cannot shade skip this, and no mesh is built for them.
      If Not args.Pipeline.SupportsShading Then Return
      If m_mesh Is Nothing Then
        CreatePreviewMeshes(args.MeshingParameters)
      End If
      If m_mesh Is Nothing Then
        Return
      End If
      args.Pipeline.DrawMeshShaded(m_mesh, args.Material)
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' A zero thickness means wires are hidden, so the edge curves are neither built nor drawn.
      If (args.Thickness = 0) Then
        Return
      End If
      If (m_wires Is Nothing) Then
        ' With no Brep, the null-conditional leaves m_wires Nothing, so the next draw tries again.
        m_wires = m_value?.DuplicateEdgeCurves()
      End If
      If (m_wires IsNot Nothing) Then
        For Each crv As Curve In m_wires
          args.Pipeline.DrawCurve(crv, args.Color, args.Thickness)
        Next
      End If
    End Sub
    Public Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      If m_mesh Is Nothing Then
        Return Nothing
      End If
      ' Returns Nothing until a shaded draw or render has created the mesh.
      Return New Mesh() {m_mesh}
    End Function
    Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      If (m_mesh IsNot Nothing) Then
        m_mesh.Dispose()
        m_mesh = Nothing
      End If
    End Sub

    Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      If m_value Is Nothing Then Return
      If m_mesh Is Nothing Then
        ' Rendering meshes with default parameters, but reuses a mesh already built by a viewport
        ' draw.
        CreatePreviewMeshes(MeshingParameters.Default)
      End If
      args.AddGeometry(m_mesh, materialHint)
    End Sub
#End Region
#Region " Grasshopper Component Methods "

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_BrepProxy(Me)
    End Function

    ''' <summary>
    ''' Property-grid proxy that edits the owning GH_Brep and reports its topology and mass
    ''' properties.
    ''' </summary>
    Public Class GH_BrepProxy
      Inherits GH_GooProxy(Of GH_Brep)

      Public Sub New(Value As GH_Brep)
        MyBase.New(value)
      End Sub

      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()
          ' Copies the picked Brep and id into the owner, then reloads. Changing the id drops any
          ' ObjRef naming another object, so reloading goes through the base path.
          Dim b As GH_Brep = Getters.GH_BrepGetter.GetBrep()
          If b IsNot Nothing Then
            MyBase.Owner.Value = b.m_value
            MyBase.Owner.ReferenceID = b.m_ref_id
            MyBase.Owner.LoadGeometry()
          End If
        Finally
          ' Runs in Finally so the editor fades back in even when picking throws.
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub
      Public Overrides Function FromString(s as String) as Boolean
        ' Breps cannot be parsed from text, so every string is rejected.
        Return False
      End Function

      <Category("Reference"), Description("Object ID of referenced Brep"), DisplayName("Object ID"), RefreshProperties(RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          If MyBase.Owner.IsReferencedGeometry Then
            Return String.Format("{0}", MyBase.Owner.ReferenceID)
          End If
          Return "none"
        End Get
        Set
          ' Only referenced geometry can be re-pointed. A malformed GUID string throws in the Guid
          ' constructor and is swallowed before the owner is touched.
          If Not MyBase.Owner.IsReferencedGeometry Then Return
          Try
            Dim id As New Guid(Value)
            MyBase.Owner.ReferenceID = id
            MyBase.Owner.ClearCaches()
            MyBase.Owner.LoadGeometry()
          Catch ex as Exception
          End Try
        End Set
      End Property
      <Category("Topology"), Description("Number of faces")>
      Public ReadOnly Property FaceCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Faces.Count()
        End Get
      End Property

      <Category("Topology"), Description("Number of edges")>
      Public ReadOnly Property EdgeCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Edges.Count()
        End Get
      End Property

      <Category("Topology"), Description("Number of vertices")>
      Public ReadOnly Property VertexCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          ' Vertex count is the length of the array of duplicated vertex points.
          Return Owner.Value.DuplicateVertices().Length
        End Get
      End Property

      <Category("Topology"), Description("Number of loops")>
      Public ReadOnly Property LoopCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Loops.Count()
        End Get
      End Property

      <Category("Topology"), Description("Solid (closed) Brep")>
      Public ReadOnly Property Solid As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsSolid
        End Get
      End Property

      <Category("Topology"), Description("Manifold Brep geometry")>
      Public ReadOnly Property Manifold As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsManifold
        End Get
      End Property

      <Category("Geometry"), Description("Added surface area of all faces")>
      Public ReadOnly Property Area As String
        Get
          If Owner.Value Is Nothing Then Return "none"
          Dim amp As AreaMassProperties = AreaMassProperties.Compute(Owner.Value)
          ' The area is shown as an absolute value with three decimals: 12.5 becomes 12.500
          ' followed by the unit symbol and ².
          Return String.Format("{0:0.000} {1}²", Math.Abs(amp.Area), GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <Category("Geometry"), Description("Volume of closed Brep")>
      Public ReadOnly Property Volume As String
        Get
          If Owner.Value Is Nothing Then Return "none"
          ' Volume is reported only for closed, manifold Breps. The solid check runs first, so a
          ' non-solid, non-manifold Brep reports as non-solid.
          If Not Owner.Value.IsSolid Then Return "Non-solid B-Rep"
          If Not Owner.Value.IsManifold Then Return "Non-manifold B-Rep"
          Dim volm As VolumeMassProperties = VolumeMassProperties.Compute(Owner.Value)
          Return String.Format("{0:0.000} {1}³", volm.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property
    End Class

#End Region

  End Class
End Namespace
