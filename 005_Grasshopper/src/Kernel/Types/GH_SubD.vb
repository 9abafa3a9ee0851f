Imports System.ComponentModel
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Runtime
Imports Rhino.Render

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Represents Rhino.Geometry.SubD.
  ''' </summary>
  Public Class GH_SubD
    Inherits GH_GeometricGoo(Of SubD)
    Implements IGH_BakeAwareData, IGH_PreviewData, IGH_PreviewMeshData,
               IGH_RenderAwareData, IGH_GeometricGooWithObjRef

    ''' <summary>
    ''' Guid.Empty means no document reference. m_objref is a cached reference this instance owns
    ''' and disposes. m_mesh and m_wires are preview caches built on demand.
    ''' </summary>
    Private m_ref_id As Guid = Guid.Empty
    Private m_objref As ObjRef
    Private m_mesh As Mesh
    Private m_wires As Curve()

#Region " Constructors "
    ''' <summary>
    ''' Initializes a new instance of the <see cref="T:GH_SubD" /> class.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="T:GH_SubD" /> class with a target SubD.
    ''' </summary>
    Public Sub New(subd As SubD)
      MyBase.New(subd)
      If m_value IsNot Nothing Then
        m_value.UpdateSurfaceMeshCache(True)
      End If
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="T:GH_SubD" /> class
    ''' with a reference to document geometry.
    ''' </summary>
    Public Sub New(id As Guid)
      MyBase.New()
      Me.m_ref_id = id
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="T:GH_SubD" /> class by
    ''' duplicating <paramref name="other" />.
    ''' </summary>
    Public Sub New(other As GH_SubD)
      MyBase.New()

      If other Is Nothing Then
        Throw New ArgumentNullException("other")
      End If

      ' ReferenceID is set while m_objref is still Nothing, so the setter has nothing to dispose.
      ' The copied ObjRef is attached afterwards.
      Me.ReferenceID = other.ReferenceID

      If other.m_objref IsNot Nothing Then
        Me.m_objref = New ObjRef(other.m_objref)
      End If

      If other.m_value IsNot Nothing Then
        ' Going through the Value setter builds a surface mesh cache if the duplicate lacks one.
        ' CopyEvaluationCache then brings over the source's cache.
        Me.Value = TryCast(other.m_value.Duplicate(), SubD)
        If Me.m_value IsNot Nothing Then
          Me.m_value.CopyEvaluationCache(other.m_value)
        End If
      End If

      If other.m_mesh IsNot Nothing Then
        ' The mesh is duplicated so each instance disposes only its own. Wires are not copied and
        ' are rebuilt on the next wire draw.
        Me.m_mesh = other.m_mesh.Duplicate()
      End If
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="T:GH_SubD" /> class.
    ''' </summary>
    Friend Sub New(objectReference As ObjRef)
      MyBase.New()
      Me.m_ref_id = objectReference.ObjectId
      ' A new ObjRef is made from the document and id, and the passed objectReference is not
      ' stored, so the caller keeps ownership of it.
      Me.m_objref = New ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub
#End Region

#Region "Properties"
    Private Function IGH_GeometricGooWithObjRef_GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If m_objref IsNot Nothing Then
        ' Each call returns a new ObjRef that the caller owns. Without a cached one, the ObjRef
        ' has no document, only the id.
        Return New ObjRef(m_objref)
      End If
      If Me.ReferenceID <> Guid.Empty Then
        Return New ObjRef(Nothing, Me.ReferenceID)
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Creates a deep duplicate of this SubD goo. 
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateSubD()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateSubD()
    End Function

    ''' <summary>
    ''' Creates a deep duplicate of this geometry object. 
    ''' </summary>
    ''' <returns>The cloned <see cref="GH_SubD" />.</returns>
    Public Function DuplicateSubD() As GH_SubD
      Return New GH_SubD(Me)
    End Function
    ''' <summary>
    ''' Clears all previously baked caches.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      If m_value IsNot Nothing Then
        m_value.ClearEvaluationCache()
      End If
      If m_mesh IsNot Nothing Then
        m_mesh.Dispose()
        m_mesh = Nothing
      End If
      If m_wires IsNot Nothing Then
        For Each wire In m_wires
          wire.Dispose()
        Next
        m_wires = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Type of geometry.
    ''' </summary>
    Public Overrides Property Value As SubD
      Get
        Return MyBase.Value
      End Get
      Set(value As SubD)
        ' Assigning the same instance keeps the existing preview caches.
        If (Not Object.ReferenceEquals(MyBase.Value, value)) Then
          MyBase.Value = value

          If m_value IsNot Nothing Then
            ' The surface mesh cache is built only when none exists, so a value arriving with a
            ' cache keeps it.
            If Not m_value.SurfaceMeshCacheExists(False, False, False) Then
              m_value.UpdateSurfaceMeshCache(True)
            End If
          End If
          ' Clear mesh and wire cache
          m_mesh = Nothing
          m_wires = Nothing
        End If
      End Set
    End Property
    ''' <summary>
    ''' Gets a value indicating whether the attached geometry is valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If m_value Is Nothing Then
          Return False
        End If
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatSubDValidity(m_value, "SubD")
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If m_value Is Nothing Then
          Return BoundingBox.Empty
        End If

        Return m_value.GetBoundingBox(True)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If m_value Is Nothing Then
        Return BoundingBox.Empty
      End If

      Return m_value.GetBoundingBox(xform)
    End Function
    ''' <summary>
    ''' Gets a succinct description of this object.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatSubD(Me)
    End Function

    ''' <summary>
    ''' Gets a short, human readable description of this type of object.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "3D SubD"
      End Get
    End Property
    ''' <summary>
    ''' Gets a short, unique name of this type of object.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "SubD"
      End Get
    End Property
    ''' <summary>
    ''' Gets or sets the reference id of this instance. Note that setting the ID will
    ''' always clear the <see cref="ObjectReference"/> cache.
    ''' </summary>
    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_id
      End Get
      Set(value As Guid)
        m_ref_id = value
        ' The cached ObjRef is dropped only when it points at a different object; setting the same
        ' id keeps it.
        If m_objref IsNot Nothing AndAlso m_objref.ObjectId <> m_ref_id Then
          ' Constant target geometry changed. Clear any RhinoObject & Geometry references.
          m_objref.Dispose()
          m_objref = Nothing
        End If
      End Set
    End Property
    ''' <summary>
    ''' Gets a value indicating whether this instance carries document geometry.
    ''' </summary>
    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return m_value IsNot Nothing
      End Get
    End Property

    ''' <summary>
    ''' Tries to load document geometry.
    ''' </summary>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function LoadGeometry() As Boolean
      ' A cached ObjRef with a document takes priority; otherwise loading is left to the base
      ' class.
      If m_objref IsNot Nothing AndAlso m_objref.Document IsNot Nothing Then
        Return LoadGeometry(m_objref)
      Else
        Return MyBase.LoadGeometry()
      End If
    End Function
    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      If Me.IsReferencedGeometry Then
        ' The load result is ignored. The return value only reports whether a value is present
        ' afterwards.
        LoadGeometry(New ObjRef(doc, Me.ReferenceID))
      End If
      Return IsGeometryLoaded
    End Function
    Private Overloads Function LoadGeometry(objRef As ObjRef) As Boolean
      ClearCaches()

      ' This instance takes ownership of objRef. The previous ObjRef is disposed unless it is the
      ' same object being passed back in.
      If Not Object.ReferenceEquals(objRef, m_objref) Then
        If m_objref IsNot Nothing Then
          m_objref.Dispose()
        End If

        m_objref = objRef
      End If

      ' The document lookup's return value is the result; ClearCaches has already run, so stale
      ' previews are gone.
      Return GH_Convert.GetSubDFromDocument(objRef.Document, objRef.ObjectId, m_value)
    End Function

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then
        Return Nothing
      End If

      m_value.Transform(xform)
      If m_mesh IsNot Nothing Then
        m_mesh.Transform(xform)
      End If

      If m_wires IsNot Nothing Then
        For Each wire As Curve In m_wires
          wire.Transform(xform)
        Next
      End If

      ' A mirror reverses orientation, so the SubD is flipped and its surface mesh cache rebuilt.
      ' The cached mesh gets its vertex and face normals flipped, but not its face orientation.
      If xform.RigidType = TransformRigidType.MirrorTransform Then
        'Flip normals of m_value (not useful for meshes and wires)
        m_value.Flip()
        'Need to update the surface mesh cache
        m_value.UpdateSurfaceMeshCache(True)
        If m_mesh IsNot Nothing Then
          m_mesh.Flip(True, True, False)
        End If
      End If

      ' Transformed geometry no longer matches the document object, so the reference is dropped.
      ' Only the base caches are cleared, keeping the mesh and wires that were just transformed in
      ' place.
      Me.ReferenceID = Guid.Empty
      MyBase.ClearCaches()

      Return Me
    End Function

    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then
        Return Nothing
      End If

      xmorph.Morph(m_value)
      Me.ReferenceID = Guid.Empty
      ' Morphed geometry cannot reuse the cached mesh and wires, so all caches are cleared and
      ' rebuilt on the next draw.
      Me.ClearCaches()
      Return Me

    End Function
#End Region

#Region "Casting"
    ''' <summary>
    ''' Cast from Grasshopper type to System.SubD if requested. This
    ''' method should return false on failure or if the interface is not supported.
    ''' </summary>
    ''' <param name="source">Object to evaluate. Can be null.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Caches are cleared before the conversion writes into this instance.
      ClearCaches()

      Return GH_Convert.ToGHSubD(source, GH_Conversion.Both, Me)
    End Function
    ''' <summary>
    ''' Cast from a sibling class of Grasshopper.Kernel.Types.* to Grasshopper.Kernel.Types.*
    '''
    ''' <para>For instance, if you write a class derived from <see cref="GH_GeometricGoo"/></para>
    ''' </summary>
    ''' <param name="target">Variable to cast to. Target type must be accessible from Grasshopper.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' The target is reset first, so every failed cast leaves Nothing in it.
      target = Nothing
      If m_value Is Nothing Then
        Return False
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_subd) Then
        Dim value As Object = m_value
        target = CType(value, T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brep) Then
        Dim value As Object = m_value.ToBrep(SubDToBrepOptions.DefaultUnpacked)
        target = CType(value, T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_mesh) Then
        ' The mesh is built from the control net, not from the limit surface.
        Dim value As Object = Mesh.CreateFromSubDControlNet(m_value)
        target = CType(value, T)
        Return True
      End If
      Return False
    End Function
    Public Overrides Function ScriptVariable() As Object
      If m_value Is Nothing Then
        Return Nothing
      End If
      ' Scripts receive a shallow duplicate, not m_value itself.
      Return m_value.DuplicateShallow()
    End Function
#End Region

#Region "Serialization"
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Both the reference id and the geometry are stored, so Read restores a referenced SubD
      ' together with its last geometry.
      writer.SetGuid("RefID", Me.ReferenceID)
      GH_Convert.WriteCommonObject(writer, m_value)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      ClearCaches()
      Me.ReferenceID = reader.GetGuid("RefID")
      GH_Convert.ReadCommonObject(reader, m_value)
      Return True
    End Function
#End Region

#Region " Methods "
    ''' <summary>
    ''' Bake this Goo to an object guid.
    ''' </summary>
    ''' <param name="doc">Document to add the baked geometry to.</param>
    ''' <param name="att">If null, the default document attributes will be used,
    ''' otherwise the attributes specified will be assigned to the created object.</param>
    ''' <param name="obj_guid">Guid of object instance.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overloads Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If m_value Is Nothing Then
        Return False
      End If
      ' An invalid SubD is baked only when the user setting allows it.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject("SubD") Then
        Return False
      End If
      obj_guid = doc.Objects.AddSubD(m_value, att)
      Return True
    End Function
#End Region

#Region " IGH_PreviewData Members "
    Private Sub CreatePreviewMeshes(parameters As MeshingParameters)
      If m_mesh Is Nothing Then
        If m_value IsNot Nothing Then
          ' With no meshing parameters, an empty mesh is cached. That suppresses retries until the
          ' caches are cleared.
          If parameters Is Nothing Then
            m_mesh = New Mesh()
            Return
          End If
          ' The parameters' settings are not used here; a fixed value of 4 is passed regardless.
          m_mesh = Mesh.CreateFromSubD(m_value, Convert.ToInt32(4UI))
        End If
      End If
    End Sub
    ''' <summary>
    ''' Gets a lightweight bounding box used for clipping.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        If m_value IsNot Nothing Then
          ' The SubD's own box takes priority; the mesh box is used only when there is no SubD
          ' value.
          Return m_value.GetBoundingBox(False)
        End If

        If m_mesh IsNot Nothing Then
          Return m_mesh.GetBoundingBox(False)
        End If

        Return BoundingBox.Empty
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      ' Pipelines without shading draw nothing, and no mesh is built for them.
      If Not args.Pipeline.SupportsShading Then
        Return
      End If

      If m_mesh Is Nothing Then
        CreatePreviewMeshes(args.MeshingParameters)
      End If

      If m_mesh IsNot Nothing Then
        args.Pipeline.DrawMeshShaded(m_mesh, args.Material)
      End If
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' Zero thickness skips drawing and leaves the wires unbuilt.
      If args.Thickness = 0 Then
        Return
      End If

      ' Wires are built from the SubD edges on first draw and kept until a cache clear or a new
      ' value.
      If m_wires Is Nothing AndAlso (m_value IsNot Nothing) Then
        m_wires = m_value.DuplicateEdgeCurves()
      End If

      If m_wires IsNot Nothing Then
        For Each w As Curve In m_wires
          args.Pipeline.DrawCurve(w, args.Color, args.Thickness)
        Next
      End If

    End Sub
#End Region

#Region " IGH_PreviewMeshData Members "
    Public Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      If m_mesh Is Nothing Then
        ' This never builds the mesh; it stays Nothing until a draw or a render request creates
        ' it.
        Return Nothing
      End If

      Return New Mesh() {m_mesh}
    End Function
    Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      If m_mesh IsNot Nothing Then
        m_mesh.Dispose()
        m_mesh = Nothing
      End If
    End Sub
#End Region

#Region " IGH_RenderAwareData Members "
    Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      If m_value Is Nothing Then
        Return
      End If

      If m_mesh Is Nothing Then
        CreatePreviewMeshes(args.MeshingParameters)
      End If

      If m_mesh IsNot Nothing Then
        args.AddGeometry(m_mesh, materialHint)
      End If
    End Sub
#End Region

#Region " Proxy "
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_SubDProxy(Me)
    End Function

    Public Class GH_SubDProxy
      Inherits GH_GooProxy(Of GH_SubD)

      Public Sub New(Value As GH_SubD)
        MyBase.New(Value)
      End Sub

      Public Overrides Sub Construct()
        Try
          ' FadeIn sits in Finally so the editor is restored even if the getter throws.
          Instances.DocumentEditorFadeOut()
          Dim subd As GH_SubD = Grasshopper.Getters.GH_SubDGetter.GetSubD()
          If subd IsNot Nothing Then
            ' The owner takes the getter's SubD instance directly, then reloads it from the
            ' document through its reference id.
            Owner.m_value = subd.m_value
            Owner.ReferenceID = subd.ReferenceID
            Owner.LoadGeometry()
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      <Category("Reference")> _
      <DisplayName("Object ID")> _
      <Description("Object ID of referenced SubD")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public Property ObjectID As String
        Get
          If Owner.IsReferencedGeometry Then
            Return String.Format("{0}", Owner.ReferenceID)
          End If
          Return "none"
        End Get
        Set(value As String)
          ' Only referenced geometry accepts a new id. Text that is not a Guid throws before
          ' assignment and leaves the reference unchanged.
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

      <Description("Number of faces")> _
      <Category("Topology")> _
      Public ReadOnly Property FaceCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Faces.Count
        End Get
      End Property

      <Description("Number of edges")> _
      <Category("Topology")> _
      Public ReadOnly Property EdgeCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Edges.Count
        End Get
      End Property

      <Description("Number of vertices")> _
      <Category("Topology")> _
      Public ReadOnly Property VertexCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Vertices.Count
        End Get
      End Property

      <Description("Solid (closed) SubD")> _
      <Category("Topology")> _
      Public ReadOnly Property Solid As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsSolid
        End Get
      End Property

      <Description("Added surface area of all faces")> _
      <Category("Geometry")> _
      Public ReadOnly Property Area As String
        Get
          If Owner.Value Is Nothing Then Return String.Format("{0}", Double.NaN)

          'SubD has no Compute overload and AreaMassProperties needs a Brep.
          Dim mp = AreaMassProperties.Compute(Owner.Value.ToBrep)
          If mp Is Nothing Then Return String.Format("{0}", Double.NaN)
          ' Abs keeps the reported area positive.
          Return String.Format("{0:0.000} {1}²", System.Math.Abs(mp.Area), GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <Description("Volume of closed SubD")>
      <Category("Geometry")>
      Public ReadOnly Property Volume As String
        Get
          If Owner.Value Is Nothing Then Return String.Format("{0}", Double.NaN)
          ' A non-solid SubD reports a message instead of a volume.
          If Not Me.Solid Then Return "Non-solid SubD"

          'SubD has no Compute overload and VolumeMassProperties needs a Brep.
          Dim mp = VolumeMassProperties.Compute(Owner.Value.ToBrep)
          If mp Is Nothing Then Return String.Format("{0}", Double.NaN)
          Return String.Format("{0:0.000} {1}³", mp.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property
    End Class
#End Region

  End Class
End Namespace
