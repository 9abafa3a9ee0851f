' Wraps a Rhino SubD so it can move through Grasshopper as data, holding the geometry itself, a
' document object id, or both. Document geometry is reached through an ObjRef: LoadGeometry
' replaces the stored reference and fills m_value from the document, and setting ReferenceID drops
' a reference that points at a different object. Preview and render calls share one lazily built
' mesh array in m_meshes, made by CreatePreviewMeshes and discarded by the Value setter,
' ClearCaches and DestroyPreviewMeshes. Transform and Morph edit the SubD in place and clear the
' reference id, because the result no longer matches the document object. The nested proxy lets a
' property editor pick a document SubD and shows its topology counts, area and volume.
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types
  Public Class GH_SubD
    Inherits GH_GeometricGoo(Of SubD)
    Implements IGH_BakeAwareData, IGH_PreviewData, IGH_PreviewMeshData, IGH_RenderAwareData, IGH_GeometricGooWithObjRef

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The SubD is stored as given, not copied; a Nothing argument leaves an empty goo, and
    ''' otherwise the surface mesh cache is rebuilt so previews and evaluation can use it at once.
    ''' </summary>
    Public Sub New(geometry As SubD)
      MyBase.New(geometry)
      If Me.m_value Is Nothing Then
        Return
      End If
      Me.m_value.UpdateSurfaceMeshCache(True)
    End Sub

    ''' <summary>
    ''' Only the id is kept; m_value stays Nothing until one of the LoadGeometry overloads fetches
    ''' the object from a document.
    ''' </summary>
    Public Sub New(id As Guid)
      Me.m_ref_id = id
    End Sub

    ''' <summary>
    ''' Deep copy. The mesh array is copied after the Value assignment because the Value setter sets
    ''' m_meshes to Nothing, which would wipe it if the order were swapped.
    ''' </summary>
    Public Sub New(other As GH_SubD)
      If other Is Nothing Then
        Throw New ArgumentNullException("other")
      End If
      Me.ReferenceID = other.ReferenceID
      If other.m_objref IsNot Nothing Then
        Me.m_objref = New ObjRef(other.m_objref)
      End If
      If other.m_value IsNot Nothing Then
        Me.Value = TryCast(other.m_value.Duplicate(), SubD)
        Me.m_value.CopyEvaluationCache(other.m_value)
      End If
      If other.m_meshes IsNot Nothing Then
        ' Clone copies only the array, so each slot is then replaced with a shallow duplicate to
        ' keep the copy from holding the same Mesh instances as the source.
        Me.m_meshes = CType(other.m_meshes.Clone(), Mesh())
        For i As Integer = 0 To Me.m_meshes.Length - 1
          Me.m_meshes(i) = DirectCast(Me.m_meshes(i).DuplicateShallow(), Mesh)
        Next
      End If
    End Sub

    ''' <summary>
    ''' A fresh ObjRef is built from the document and id instead of keeping the caller's instance,
    ''' so this goo owns and may dispose its own reference.
    ''' </summary>
    Friend Sub New(objectReference As ObjRef)
      Me.m_ref_id = objectReference.ObjectId
      Me.m_objref = New ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub

    ''' <summary>
    ''' Each call returns a new ObjRef that the caller owns and may dispose, as CreatePreviewMeshes
    ''' does with Using; when only an id is known the reference carries no document.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If Me.m_objref IsNot Nothing Then
        Return New ObjRef(Me.m_objref)
      End If
      If Me.ReferenceID <> Guid.Empty Then
        Return New ObjRef(CType(Nothing, RhinoDoc), Me.ReferenceID)
      End If
      Return Nothing
    End Function

    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateSubD()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateSubD()
    End Function

    Public Function DuplicateSubD() As GH_SubD
      Return New GH_SubD(Me)
    End Function

    ''' <summary>
    ''' Besides the base caches, this drops the SubD's evaluation cache and disposes or releases the
    ''' preview meshes, so the next draw rebuilds them.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      If Me.m_value IsNot Nothing Then
        Me.m_value.ClearEvaluationCache()
      End If
      Me.DestroyPreviewMeshes()
    End Sub

    Public Overrides Property Value As SubD
      Get
        Return MyBase.Value
      End Get
      Set(value As SubD)
        ' Assigning the same instance does nothing; a new instance gets a surface mesh cache if it
        ' lacks one, and the old preview meshes are released without being disposed.
        If Not Object.ReferenceEquals(MyBase.Value, value) Then
          MyBase.Value = value
          If Me.m_value IsNot Nothing AndAlso Not Me.m_value.SurfaceMeshCacheExists(False, False, False) Then
            Me.m_value.UpdateSurfaceMeshCache(True)
          End If
          Me.m_meshes = Nothing
        End If
      End Set
    End Property

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return Me.m_value IsNot Nothing AndAlso Me.m_value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatSubDValidity(Me.m_value, "SubD")
      End Get
    End Property

    ''' <summary>
    ''' The accurate bounding box is used here, whereas ClippingBox asks for the faster estimate.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If Me.m_value Is Nothing Then
          Return BoundingBox.Empty
        End If
        Return Me.m_value.GetBoundingBox(True)
      End Get
    End Property

    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If Me.m_value Is Nothing Then
        Return BoundingBox.Empty
      End If
      Return Me.m_value.GetBoundingBox(xform)
    End Function

    Public Overrides Function ToString() As String
      Return GH_Format.FormatSubD(Me)
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "3D SubD"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "SubD"
      End Get
    End Property

    ''' <summary>
    ''' Setting a different id disposes a stored ObjRef that targets another object, so LoadGeometry
    ''' cannot reload stale geometry; the same id keeps it.
    ''' </summary>
    Public Overrides Property ReferenceID As Guid
      Get
        Return Me.m_ref_id
      End Get
      Set(value As Guid)
        Me.m_ref_id = value
        If Me.m_objref IsNot Nothing AndAlso Me.m_objref.ObjectId <> Me.m_ref_id Then
          Me.m_objref.Dispose()
          Me.m_objref = Nothing
        End If
      End Set
    End Property

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return Me.m_value IsNot Nothing
      End Get
    End Property

    ''' <summary>
    ''' A stored reference with a document wins; without one the base class loading is used.
    ''' </summary>
    Public Overrides Function LoadGeometry() As Boolean
      If Me.m_objref IsNot Nothing AndAlso Me.m_objref.Document IsNot Nothing Then
        Return Me.LoadGeometry(Me.m_objref)
      End If
      Return MyBase.LoadGeometry()
    End Function

    ''' <summary>
    ''' Only referenced geometry is loaded, and the result reports whether m_value is present
    ''' afterwards rather than whether this load succeeded.
    ''' </summary>
    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      If Me.IsReferencedGeometry Then
        Me.LoadGeometry(New ObjRef(doc, Me.ReferenceID))
      End If
      Return Me.IsGeometryLoaded
    End Function

    ''' <summary>
    ''' Caches are cleared before loading, and the passed reference becomes owned by this goo,
    ''' disposing the previous one unless it is the same object; m_value is filled by reference from
    ''' the document.
    ''' </summary>
    Private Overloads Function LoadGeometry(reference As ObjRef) As Boolean
      Me.ClearCaches()
      If Not Object.ReferenceEquals(reference, Me.m_objref) Then
        If Me.m_objref IsNot Nothing Then
          Me.m_objref.Dispose()
        End If
        Me.m_objref = reference
      End If
      Return GH_Convert.GetSubDFromDocument(reference.Document, reference.ObjectId, Me.m_value)
    End Function

    ''' <summary>
    ''' The rigid type is read before the SubD changes. A reversing transform flips the SubD and
    ''' rebuilds its surface mesh cache, and the cached preview meshes are flipped to match. Only
    ''' the base caches are cleared at the end, so the transformed preview meshes stay usable; the
    ''' goo itself is changed and returned.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not Me.IsValid Then
        Return Nothing
      End If
      Dim rigidType As TransformRigidType = xform.RigidType
      Me.m_value.Transform(xform)
      If rigidType = TransformRigidType.RigidReversing Then
        Me.m_value.Flip()
        Me.m_value.UpdateSurfaceMeshCache(True)
      End If
      If Me.m_meshes IsNot Nothing Then
        For Each previewMesh As Mesh In Me.m_meshes
          previewMesh.Transform(xform)
          If rigidType = TransformRigidType.RigidReversing Then
            previewMesh.Flip(True, True, False)
          End If
        Next
      End If
      Me.ReferenceID = Guid.Empty
      MyBase.ClearCaches()
      Return Me
    End Function

    ''' <summary>
    ''' The reference id is cleared even when the goo is invalid. The evaluation cache is dropped
    ''' before morphing and all caches after, so preview meshes are rebuilt from the morphed SubD.
    ''' </summary>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      Me.ReferenceID = Guid.Empty
      If Not Me.IsValid Then
        Me.ClearCaches()
        Return Nothing
      End If
      Me.m_value.ClearEvaluationCache()
      xmorph.Morph(Me.m_value)
      Me.ClearCaches()
      Return Me
    End Function

    ''' <summary>
    ''' Old caches are cleared first because GH_Convert.ToGHSubD writes the converted SubD straight
    ''' into this instance.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Me.ClearCaches()
      Return GH_Convert.ToGHSubD(source, GH_Conversion.Both, Me)
    End Function

    ''' <summary>
    ''' Checks run in order SubD, Brep, Mesh. Asking for Object matches the first branch and returns
    ''' the stored instance itself; the Brep branch converts the limit surface, and the Mesh branch
    ''' meshes the control net.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      target = Nothing
      If Me.m_value Is Nothing Then
        Return False
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_subd) Then
        Dim obj As Object = Me.m_value
        target = CType(obj, T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brep) Then
        Dim obj As Object = Me.m_value.ToBrep(SubDToBrepOptions.DefaultUnpacked)
        target = CType(obj, T)
        Return True
      End If
      If Not GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_mesh) Then
        Return False
      End If
      Dim obj2 As Object = Mesh.CreateFromSubDControlNet(Me.m_value)
      target = CType(obj2, T)
      Return True
    End Function

    ''' <summary>
    ''' Scripts get a shallow duplicate rather than the stored instance.
    ''' </summary>
    Public Overrides Function ScriptVariable() As Object
      If Me.m_value Is Nothing Then
        Return Nothing
      End If
      Return Me.m_value.DuplicateShallow()
    End Function

    ''' <summary>
    ''' The reference id is written even when it is Guid.Empty, so Read can always look for the
    ''' RefID key.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetGuid("RefID", Me.ReferenceID)
      GH_Convert.WriteCommonObject(Of SubD)(writer, Me.m_value)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Me.ClearCaches()
      ' When the file has no RefID entry, the id falls back to Guid.Empty, which marks the goo as
      ' not referenced.
      If Not reader.TryGetGuid("RefID", Me.ReferenceID) Then
        Me.ReferenceID = Guid.Empty
      End If
      GH_Convert.ReadCommonObject(Of SubD)(reader, Me.m_value)
      Return True
    End Function

    ''' <summary>
    ''' Nothing to bake returns False; an invalid SubD is baked only if the user setting allows it,
    ''' and obj_guid receives the id of the new document object.
    ''' </summary>
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Me.m_value Is Nothing Then
        Return False
      End If
      If Not Me.IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject("SubD") Then
        Return False
      End If
      obj_guid = doc.Objects.AddSubD(Me.m_value, att)
      Return True
    End Function

    ''' <summary>
    ''' Builds the shared mesh cache once; m_meshes is set to an empty array first, so a failed or
    ''' parameterless attempt is not retried until the cache is cleared. Referenced geometry first
    ''' reuses or creates the document object's meshes, with Mesh.CreateFromSubD as the fallback,
    ''' and several meshes are appended into one, so three document meshes become one array entry.
    ''' The result is True only if some mesh has faces.
    ''' </summary>
    Private Function CreatePreviewMeshes(meshType As MeshType, parameters As MeshingParameters) As Boolean
      If Not Me.IsGeometryLoaded Then
        Return False
      End If
      If Me.m_meshes Is Nothing Then
        Me.m_meshes = Array.Empty(Of Mesh)()
        If parameters IsNot Nothing Then
          If Me.IsReferencedGeometry Then
            Using reference As ObjRef = Me.GetObjRef()
              Dim rhinoObject As RhinoObject = reference.[Object]()
              If rhinoObject IsNot Nothing Then
                ' The document object has no meshes of this type and none could be created, so the
                ' attempt ends here with an empty cache.
                If rhinoObject.MeshCount(meshType, parameters) = 0 AndAlso rhinoObject.CreateMeshes(meshType, parameters, False) = 0 Then
                  Return False
                End If
                Me.m_meshes = rhinoObject.GetMeshes(meshType)
              End If
            End Using
          End If
          If Me.m_meshes.Length = 0 Then
            Dim newMesh As Mesh = Mesh.CreateFromSubD(Me.m_value)
            If newMesh IsNot Nothing Then
              Me.m_meshes = New Mesh() {newMesh}
            End If
          End If
          If Me.m_meshes.Length > 1 Then
            Dim mesh2 As New Mesh()
            mesh2.Append(Me.m_meshes)
            Me.m_meshes = New Mesh() {mesh2}
          End If
        End If
      End If
      Return Me.m_meshes.Any(Function(x As Mesh) x.Faces.Count > 0)
    End Function

    ''' <summary>
    ''' A faster, looser bounding box is enough for viewport clipping.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox
      Get
        If Not Me.IsGeometryLoaded Then
          Return BoundingBox.Empty
        End If
        Return Me.m_value.GetBoundingBox(False)
      End Get
    End Property

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' When the four pen thicknesses sum to zero, for example all 0, there is nothing visible to
      ' draw, so the call returns early.
      If Not Me.IsGeometryLoaded OrElse args.SubDBoundaryPen.Thickness + args.SubDSmoothPen.Thickness + args.SubDCreasePen.Thickness + args.SubDNonManifoldPen.Thickness = 0.0F Then
        Return
      End If
      args.Pipeline.DrawSubDWires(Me.m_value, args.SubDBoundaryPen, args.SubDSmoothPen, args.SubDCreasePen, args.SubDNonManifoldPen)
    End Sub

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      ' Because of short-circuiting, meshes are only built for loaded geometry in a pipeline that
      ' supports shading.
      If Not Me.IsGeometryLoaded OrElse Not args.Pipeline.SupportsShading OrElse Not Me.CreatePreviewMeshes(MeshType.Preview, args.MeshingParameters) Then
        Return
      End If
      For Each previewMesh As Mesh In Me.m_meshes
        args.Pipeline.DrawMeshShaded(previewMesh, args.Material)
      Next
    End Sub

    ''' <summary>
    ''' Default meshing parameters are used, and failure yields an empty array rather than Nothing.
    ''' </summary>
    Public Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      If Not Me.CreatePreviewMeshes(MeshType.Preview, MeshingParameters.[Default]) Then
        Return Array.Empty(Of Mesh)()
      End If
      Return Me.m_meshes
    End Function

    ''' <summary>
    ''' For referenced geometry the array is released without disposing its meshes, since it may
    ''' hold meshes taken from the document object.
    ''' </summary>
    Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      If Me.m_meshes IsNot Nothing AndAlso Not Me.IsReferencedGeometry Then
        For Each previewMesh As Mesh In Me.m_meshes
          previewMesh.Dispose()
        Next
      End If
      Me.m_meshes = Nothing
    End Sub

    ''' <summary>
    ''' The render and preview paths share m_meshes, so whichever mesh type is built first is reused
    ''' by the other until the cache is cleared.
    ''' </summary>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      If Not Me.CreatePreviewMeshes(MeshType.Render, args.MeshingParameters) Then
        Return
      End If
      args.AddGeometry(materialHint, Me.m_meshes)
    End Sub

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_SubD.GH_SubDProxy(Me)
    End Function

    Private m_ref_id As Guid = Guid.Empty

    ''' <summary>
    ''' Nothing means no meshes have been built yet; an empty array means a build was attempted.
    ''' </summary>
    Protected m_meshes As Mesh()

    Public Class GH_SubDProxy
      Inherits GH_GooProxy(Of GH_SubD)

      Public Sub New(Value As GH_SubD)
        MyBase.New(Value)
      End Sub

      ''' <summary>
      ''' The editor is faded out while the user picks a SubD, and the Finally block always fades it
      ''' back in, even if picking throws.
      ''' </summary>
      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()
          Dim picked As GH_SubD = Grasshopper.Getters.GH_SubDGetter.GetSubD()
          If picked IsNot Nothing Then
            Me.Owner.m_value = picked.m_value
            Me.Owner.ReferenceID = picked.ReferenceID
            Me.Owner.LoadGeometry()
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      ''' <summary>
      ''' The id can only be edited when the owner is already referenced; text that is not a valid
      ''' Guid is ignored by the empty Catch, so the old reference stays.
      ''' </summary>
      <Description("Object ID of referenced SubD")>
      <Category("Reference")>
      <DisplayName("Object ID")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          If Me.Owner.IsReferencedGeometry Then
            Return String.Format("{0}", Me.Owner.ReferenceID)
          End If
          Return "none"
        End Get
        Set(value As String)
          If Me.Owner.IsReferencedGeometry Then
            Try
              Dim id As Guid = New Guid(value)
              Me.Owner.ReferenceID = id
              Me.Owner.ClearCaches()
              Me.Owner.LoadGeometry()
            Catch ex As Exception
            End Try
          End If
        End Set
      End Property

      <Description("Number of faces")>
      <Category("Topology")>
      Public ReadOnly Property FaceCount As Integer
        Get
          If Me.Owner.Value Is Nothing Then
            Return 0
          End If
          Return Me.Owner.Value.Faces.Count
        End Get
      End Property

      <Description("Number of edges")>
      <Category("Topology")>
      Public ReadOnly Property EdgeCount As Integer
        Get
          If Me.Owner.Value Is Nothing Then
            Return 0
          End If
          Return Me.Owner.Value.Edges.Count
        End Get
      End Property

      <Description("Number of vertices")>
      <Category("Topology")>
      Public ReadOnly Property VertexCount As Integer
        Get
          If Me.Owner.Value Is Nothing Then
            Return 0
          End If
          Return Me.Owner.Value.Vertices.Count
        End Get
      End Property

      <Description("Solid (closed) SubD")>
      <Category("Topology")>
      Public ReadOnly Property Solid As Boolean
        Get
          If Me.Owner.Value Is Nothing Then
            Return False
          End If
          Return Me.Owner.Value.IsSolid
        End Get
      End Property

      <Description("Added surface area of all faces")>
      <Category("Geometry")>
      Public ReadOnly Property Area As String
        Get
          If Me.Owner.Value Is Nothing Then
            Return String.Format("{0}", Double.NaN)
          End If
          ' Area mass properties are computed from a Brep made from the SubD, and the absolute
          ' value is shown.
          Dim areaMassProperties As AreaMassProperties = AreaMassProperties.Compute(Me.Owner.Value.ToBrep())
          Return String.Format("{0:0.000} {1}²", Math.Abs(areaMassProperties.Area), GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <Description("Volume of closed SubD")>
      <Category("Geometry")>
      Public ReadOnly Property Volume As String
        Get
          If Me.Owner.Value Is Nothing Then
            Return String.Format("{0}", Double.NaN)
          End If
          ' Volume is only computed for a closed SubD; any other returns a message instead of a
          ' number.
          If Not Me.Solid Then
            Return "Non-solid SubD"
          End If
          Dim volumeMassProperties As VolumeMassProperties = VolumeMassProperties.Compute(Me.Owner.Value.ToBrep())
          Return String.Format("{0:0.000} {1}³", volumeMassProperties.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property
    End Class
  End Class
End Namespace
