' Wraps a Brep as Grasshopper data that either holds geometry directly or points at a Rhino
' document object by id, optionally with an ObjRef that also remembers the document. LoadGeometry
' fills the value from the document, preferring the stored ObjRef's document, and changing
' ReferenceID drops any ObjRef whose id no longer matches. A shaded mesh and edge-curve wires are
' built lazily on the first draw or render request and kept until ClearCaches, the Value setter or
' DestroyPreviewMeshes discards them, while Transform updates them in place. A nested proxy shows
' the reference id and topology and mass figures in a property grid.
Imports System.ComponentModel
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Encapsulates a Rhino Brep.
  ''' </summary>
  Partial Public Class GH_Brep
    Inherits GH_GeometricGoo(Of Brep)
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData
    Implements IGH_PreviewMeshData
    Implements IGH_RenderAwareData
    Implements IGH_GeometricGooWithObjRef

#Region "Reference Object constructors, Duplicators and casters"

    ''' <summary>
    ''' Initializes an invalid Brep reference.
    ''' </summary>
    Public Sub New()
      ' With no value assigned, IsValid stays False until geometry is set, cast in, read or
      ' loaded.
      m_ref_id = Guid.Empty
      m_objref = Nothing
    End Sub

    ''' <summary>
    ''' Initializes Brep reference from a Brep value. 
    ''' Reference ID will be Guid.Empty.
    ''' </summary>
    ''' <param name="brep"></param>
    Public Sub New(brep As Brep)
      MyBase.New(brep)
      m_ref_id = Guid.Empty
      m_objref = Nothing
    End Sub

    ''' <summary>
    ''' Initializes Brep reference from an existing Object in a Rhino document.
    ''' </summary>
    ''' <param name="id">Rhino document object id</param>
    Public Sub New(id As Guid)
      m_ref_id = Guid.Empty
      m_objref = Nothing
      ' Only the id is stored, and no geometry is fetched here, so IsGeometryLoaded stays False
      ' until LoadGeometry runs against a document.
      m_ref_id = id
    End Sub

    ''' <summary>
    ''' Initializes Brep reference from an existing Object in a Rhino document.
    ''' </summary>
    ''' <param name="objectReference">Rhino object reference.</param>
    Friend Sub New(objectReference As ObjRef)
      m_ref_id = Guid.Empty
      m_objref = Nothing
      m_ref_id = objectReference.ObjectId
      ' The new ObjRef is built from only the document and object id, and it keeps the document so
      ' the parameterless LoadGeometry can later resolve the id without being given one.
      m_objref = New Rhino.DocObjects.ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub


    ''' <summary>
    ''' A new ObjRef is handed out rather than the stored one, so disposing the caller's copy leaves
    ''' m_objref intact. With only an id, the returned reference carries no document, and with
    ''' neither, the result is Nothing.
    ''' </summary>
    Private Function IGH_GeometricGooWithObjRef_GetObjRef() As Rhino.DocObjects.ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If (m_objref IsNot Nothing) Then
        Return New Rhino.DocObjects.ObjRef(m_objref)
      ElseIf (Me.ReferenceID <> Guid.Empty) Then
        Return New Rhino.DocObjects.ObjRef(CType(Nothing, RhinoDoc), Me.ReferenceID)
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Initializes a copy of an existing Brep reference, duplicating all geometry references.
    ''' </summary>
    ''' <param name="other">Source to replicate.</param>
    Public Sub New(other As GH_Brep)
      m_ref_id = Guid.Empty
      m_objref = Nothing
      If other Is Nothing Then Throw New ArgumentNullException("other")
      ' The id goes through the property, but since m_objref is still Nothing at this point, the
      ' setter only stores the id.
      Me.ReferenceID = other.ReferenceID
      If other.m_objref IsNot Nothing Then
        Me.m_objref = New Rhino.DocObjects.ObjRef(other.m_objref)
      End If

      If other.m_value IsNot Nothing Then
        ' Deep copies of the Brep and the cached mesh keep the two instances independent, so
        ' transforming one cannot change the other's geometry or preview.
        Me.m_value = DirectCast(other.m_value.DuplicateBrep(), Brep)
      End If

      If other.m_mesh IsNot Nothing Then
        Me.m_mesh = DirectCast(other.m_mesh.Duplicate(), Mesh)
      End If

      ' For efficiency, we don't copy any preview wires.
    End Sub

    ''' <summary>
    ''' Both duplication routes go through the copy constructor, so they return deep copies rather
    ''' than shared geometry.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateBrep()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateBrep()
    End Function

    ''' <summary>
    ''' Create a Brep copy.
    ''' </summary>
    ''' <returns>Copy.</returns>
    Public Function DuplicateBrep() As GH_Brep
      Return New GH_Brep(Me)
    End Function

    ''' <summary>
    ''' The cached mesh and wire curves are disposed and set to Nothing, so the next draw or render
    ''' rebuilds them from the current Brep.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()

      If m_mesh IsNot Nothing Then m_mesh.Dispose()
      m_mesh = Nothing

      If m_wires IsNot Nothing Then
        For Each curve As Curve In m_wires
          curve.Dispose()
        Next

        m_wires = Nothing
      End If
    End Sub

    Public Overrides Property Value() As Brep
      Get
        Return MyBase.Value
      End Get
      Set(value As Brep)
        MyBase.Value = value

        ' A newly assigned Brep invalidates both preview caches, so they are regenerated from the
        ' new geometry on the next draw.
        m_mesh = Nothing

        m_wires = Nothing
      End Set
    End Property


    ''' <summary>
    ''' Cached shaded preview and render mesh. Nothing means it has not been built yet, while an
    ''' empty Mesh records that meshing was attempted and stops CreatePreviewMeshes from retrying
    ''' until caches are cleared.
    ''' </summary>
    Private m_mesh As Mesh

#End Region

#Region "Reference Object overrides"
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If m_value Is Nothing Then Return False
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatBrepValidity(m_value, "Brep")
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox() As Rhino.Geometry.BoundingBox
      Get
        ' Uses the accurate box through BrepTightBoundingBox, and returns an empty box when there
        ' is no value.
        Return If(m_value Is Nothing, Rhino.Geometry.BoundingBox.Empty, BrepTightBoundingBox(m_value))
      End Get
    End Property
    'fast bounding box evaluation
    Public Overrides Function GetBoundingBox(xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      ' Passing the transform lets Rhino measure the transformed geometry without copying and
      ' transforming the Brep itself.
      Return If(m_value Is Nothing, Rhino.Geometry.BoundingBox.Empty, BrepTightBoundingBox(m_value, New Rhino.Geometry.Transform?(xform)))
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
        Return Me.m_ref_id
      End Get
      Set(value As Guid)
        ' An ObjRef pointing at a different object is disposed so LoadGeometry cannot resolve the
        ' old object, while assigning the same id keeps it.
        Me.m_ref_id = value
        If m_objref IsNot Nothing AndAlso m_objref.ObjectId <> m_ref_id Then
          m_objref.Dispose()
          m_objref = Nothing
        End If
      End Set
    End Property

    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return (m_value IsNot Nothing)
      End Get
    End Property

    Public Overrides Function LoadGeometry() As Boolean
      ' References created from an ObjRef load from their own document, and anything else falls
      ' back to the base behaviour.
      If m_objref IsNot Nothing AndAlso m_objref.Document IsNot Nothing Then
        Return LoadGeometry(m_objref)
      End If
      Return MyBase.LoadGeometry()
    End Function

    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' Only referenced geometry is reloaded, and the result reports whether a value is present,
      ' so a non-referenced goo that already holds a Brep returns True.
      If IsReferencedGeometry Then LoadGeometry(New Rhino.DocObjects.ObjRef(doc, ReferenceID))
      Return IsGeometryLoaded
    End Function

    ''' <summary>
    ''' Caches are cleared first so no preview of the old geometry survives. The given ObjRef
    ''' becomes the stored one, and the previous one is disposed unless it is the same object, as
    ''' when called from the parameterless overload.
    ''' </summary>
    Private Overloads Function LoadGeometry(objRef As Rhino.DocObjects.ObjRef) As Boolean
      ClearCaches()
      If (Not Object.ReferenceEquals(objRef, m_objref)) Then
        If (m_objref IsNot Nothing) Then
          m_objref.Dispose()
        End If
        m_objref = objRef
      End If

      ' GH_Convert.GetBrepFromDocument receives m_value to fill from the document object found by
      ' id.
      Return GH_Convert.GetBrepFromDocument(objRef.Document(), objRef.ObjectId(), m_value)
    End Function

#End Region

    ''' <summary>
    ''' Returns a complete BoundingBox calculated from all Brep vertices. 
    ''' This should account for rational control points as well.
    ''' </summary>
    ''' <param name="in">Brep to inspect.</param>
    ''' <returns>
    ''' Collective bounding box by evaluating all vertex locations.
    ''' </returns>
    Public Shared Function BrepTightBoundingBox([in] As Brep) As Rhino.Geometry.BoundingBox
      Return BrepTightBoundingBox([in], Nothing)
    End Function

    Friend Shared Function BrepTightBoundingBox([in] As Brep, xform As Rhino.Geometry.Transform?) As Rhino.Geometry.BoundingBox
      If [in] Is Nothing Then
        Throw New ArgumentNullException("in")
      End If

      ' Without a transform, GetBoundingBox(True) asks for the accurate box rather than the fast
      ' estimate, and with one, it returns the box of the transformed Brep.
      Return If(Not xform.HasValue, [in].GetBoundingBox(True), [in].GetBoundingBox(xform.Value))
    End Function

    Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      If Not IsValid Then
        Return Nothing
      End If

      ' Non-similarity transforms such as shear or non-uniform scale need MakeDeformable first, so
      ' that surfaces which cannot be reshaped exactly are converted before transforming.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        If Not m_value.IsDeformable Then
          m_value.MakeDeformable()
        End If
      End If

      If m_value IsNot Nothing Then
        m_value.Transform(xform)
      End If
      ' The cached mesh and wires are transformed in place, so the preview does not have to be
      ' rebuilt.
      If m_mesh IsNot Nothing Then
        m_mesh.Transform(xform)
      End If

      If m_wires IsNot Nothing Then
        For Each curve As Curve In m_wires
          curve.Transform(xform)
        Next
      End If

      ' Mirroring reverses orientation, so the Brep is flipped. In RhinoCommon, Mesh.Flip takes
      ' vertex normals, face normals and face orientation, so this flips both kinds of normals but
      ' keeps face winding.
      If xform.SimilarityType = TransformSimilarityType.OrientationReversing Then
        m_value.Flip()

        If m_mesh IsNot Nothing Then
          m_mesh.Flip(True, True, False)
        End If
      End If

      ' Transformed geometry no longer matches the document object, so the reference is dropped.
      ' Only the base caches are cleared because the mesh and wires were already updated.
      Me.ReferenceID = Guid.Empty
      MyBase.ClearCaches()

      Return Me
    End Function

    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not Me.IsValid Then
        Return Nothing
      End If

      ' Unlike Transform, every morph first makes the Brep deformable. Afterwards the full
      ' ClearCaches discards the mesh and wires because they were not morphed along with it.
      If Not m_value.IsDeformable Then
        m_value.MakeDeformable()
      End If
      xmorph.Morph(m_value)
      Me.ReferenceID = Guid.Empty
      Me.ClearCaches()
      Return Me
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Caches are cleared first so no stale preview remains, and then GH_Convert.ToGHBrep writes
      ' into this instance with GH_Conversion.Both allowed.
      ClearCaches()
      Dim target As GH_Brep = Me
      Return GH_Convert.ToGHBrep(source, GH_Conversion.Both, target)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If m_value Is Nothing Then
        Return False
      End If

      ' Succeeds when T is Brep or one of its base types, such as GeometryBase or Object. The
      ' target receives a shallow duplicate, so the caller gets a separate object rather than
      ' m_value itself.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brep) Then
        Dim pointer As Object = m_value.DuplicateShallow()
        target = DirectCast(pointer, T)
        Return True
      End If
      Return False
    End Function
    Public Overrides Function ScriptVariable() As Object
      ' Scripts likewise get a shallow duplicate, or Nothing when no value is held.
      Return If(m_value Is Nothing, Nothing, m_value.DuplicateShallow())
    End Function

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Read expects the same "RefID" key followed by the common object data.
      writer.SetGuid("RefID", Me.ReferenceID)
      GH_Convert.WriteCommonObject(Of Brep)(writer, m_value)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ClearCaches()

      ' Assigning through the property also drops any ObjRef whose id differs from the one read.
      ReferenceID = reader.GetGuid("RefID")

      GH_Convert.ReadCommonObject(Of Brep)(reader, m_value)

      Return True
    End Function

    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If m_value Is Nothing Then
        Return False
      End If

      ' Fails only when there is no value, and the id returned by AddBrep is passed back through
      ' obj_guid.
      obj_guid = doc.Objects.AddBrep(m_value, att)
      Return True
    End Function

    Private Sub CreatePreviewMeshes(parameters As MeshingParameters)
      ' Meshing runs at most once per cache lifetime. Missing parameters or a failed
      ' CreateFromBrep store an empty mesh, a single result is used directly, and several results
      ' are appended into one mesh.
      If m_mesh IsNot Nothing OrElse m_value Is Nothing Then
        Return
      End If

      If parameters Is Nothing Then
        m_mesh = New Rhino.Geometry.Mesh()
        Return
      End If

      Dim meshes As Mesh() = Mesh.CreateFromBrep(m_value, parameters)
      If meshes Is Nothing Then
        m_mesh = New Rhino.Geometry.Mesh()
        Return
      End If

      If meshes.Length = 1 Then
        m_mesh = meshes(0)
        Return
      End If

      m_mesh = New Rhino.Geometry.Mesh()
      m_mesh.Append(meshes)
    End Sub

    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' Prefers the Brep's fast estimated box (False) and falls back to the mesh box, then to an
        ' empty box.
        If m_value IsNot Nothing Then
          Return m_value.GetBoundingBox(False)
        End If

        If m_mesh IsNot Nothing Then
          Return m_mesh.GetBoundingBox(False)
        End If

        Return Rhino.Geometry.BoundingBox.Empty
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      ' Meshes are only built for shading-capable pipelines, and once built they persist for later
      ' frames and for rendering.
      If args.Pipeline.SupportsShading Then
        If m_mesh Is Nothing Then
          CreatePreviewMeshes(args.MeshingParameters)
        End If

        'Don't draw empty meshes
        If m_mesh IsNot Nothing Then
          args.Pipeline.DrawMeshShaded(m_mesh, args.Material)
        End If
      End If
    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires

      'Don't draw zero-thickness wires
      If args.Thickness = 0 Then
        Return
      End If

      If m_wires Is Nothing Then
        ' Edge curves are duplicated once and reused on every redraw until caches are cleared.
        m_wires = If(m_value Is Nothing, Nothing, m_value.DuplicateEdgeCurves())
      End If
      'Don't draw empty wire list
      If m_wires IsNot Nothing Then
        For Each N As Curve In m_wires
          args.Pipeline.DrawCurve(N, args.Color, args.Thickness)
        Next
      End If

    End Sub

    ''' <summary>
    ''' Only returns the existing cache and never builds one, so the result is Nothing until the
    ''' Brep has been drawn shaded or rendered.
    ''' </summary>
    Public Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      If m_mesh Is Nothing Then
        Return Nothing
      End If

      Return {m_mesh}
    End Function

    Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      If m_mesh IsNot Nothing Then m_mesh.Dispose()
      m_mesh = Nothing
    End Sub

    Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      If m_value Is Nothing Then
        Return
      End If

      ' Render and viewport share one cached mesh, built with whichever meshing parameters were
      ' supplied first.
      If m_mesh Is Nothing Then
        CreatePreviewMeshes(args.MeshingParameters)
      End If

      If m_mesh IsNot Nothing Then
        args.AddGeometry(m_mesh, materialHint)
      End If
    End Sub

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_BrepProxy(Me)
    End Function

    Public Class GH_BrepProxy
      Inherits GH_GooProxy(Of GH_Brep)
      Public Sub New(Value As GH_Brep)
        MyBase.New(Value)
      End Sub

      Public Overrides Sub Construct()
        Try
          ' The editor is faded while the user picks a Brep, and Finally restores it even if
          ' picking throws.
          Instances.DocumentEditorFadeOut()

          Dim g As GH_Brep = Grasshopper.Getters.GH_BrepGetter.GetBrep()
          If g IsNot Nothing Then
            ' The picked value and id are copied onto the owner, which then reloads geometry for
            ' that id.
            Owner.m_value = g.m_value
            Owner.ReferenceID = g.m_ref_id
            Owner.LoadGeometry()
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      Public Overrides Function FromString([in] As String) As Boolean
        ' Text input is not supported, so parsing always fails.
        Return False
      End Function

      <Description("Object ID of referenced Brep"), Category("Reference"), DisplayName("Object ID"), RefreshPropertiesAttribute(RefreshProperties.All)> _
      Public Property ObjectID() As String
        Get
          If Owner.IsReferencedGeometry Then
            Return String.Format("{0}", Owner.ReferenceID)
          Else
            Return "none"
          End If
        End Get
        Set(value As String)
          ' The id can only be edited for referenced geometry. Text that is not a valid Guid
          ' throws before assignment, and the swallowed exception leaves the owner unchanged.
          ' RefreshProperties.All refreshes the grid so the topology figures follow the new
          ' object.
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
      <Description("Number of faces"), Category("Topology")> _
      Public ReadOnly Property FaceCount() As Integer
        Get
          Return If(Owner.Value Is Nothing, 0, Owner.Value.Faces.Count)
        End Get
      End Property
      <Description("Number of edges"), Category("Topology")> _
      Public ReadOnly Property EdgeCount() As Integer
        Get
          Return If(Owner.Value Is Nothing, 0, Owner.Value.Edges.Count)
        End Get
      End Property
      <Description("Number of vertices"), Category("Topology")> _
      Public ReadOnly Property VertexCount() As Integer
        Get
          ' Vertex count comes from DuplicateVertices, so each read allocates a point array.
          Return If(Owner.Value Is Nothing, 0, Owner.Value.DuplicateVertices().Length)
        End Get
      End Property
      <Description("Number of loops"), Category("Topology")> _
      Public ReadOnly Property LoopCount() As Integer
        Get
          Return If(Owner.Value Is Nothing, 0, Owner.Value.Loops.Count)
        End Get
      End Property
      <Description("Solid (closed) Brep"), Category("Topology")> _
      Public ReadOnly Property Solid() As Boolean
        Get
          Return If(Owner.Value Is Nothing, False, Owner.Value.IsSolid)
        End Get
      End Property
      <Description("Manifold Brep geometry"), Category("Topology")> _
      Public ReadOnly Property Manifold() As Boolean
        Get
          Return If(Owner.Value Is Nothing, False, Owner.Value.IsManifold)
        End Get
      End Property
      <Description("Added surface area of all faces"), Category("Geometry")> _
      Public ReadOnly Property Area() As String
        Get
          If Owner.Value Is Nothing Then
            Return "none"
          End If

          ' The area is shown as an absolute value with three decimals, so 12.5 displays as
          ' "12.500" followed by the unit symbol and ².
          Dim AMP As Rhino.Geometry.AreaMassProperties = AreaMassProperties.Compute(Owner.Value)
          If AMP Is Nothing Then
            Return "none"
          End If
          Return String.Format("{0:0.000} {1}²", Math.Abs(AMP.Area), GH_Format.RhinoUnitSymbol())
        End Get
      End Property
      <Description("Volume of closed Brep"), Category("Geometry")> _
      Public ReadOnly Property Volume() As String
        Get
          If Owner.Value Is Nothing Then
            Return "none"
          End If
          ' Volume is only computed for solid, manifold Breps, and other cases return an
          ' explanatory text instead.
          If Not Owner.Value.IsSolid Then
            Return "Non-solid B-Rep"
          End If
          If Not Owner.Value.IsManifold Then
            Return "Non-manifold B-Rep"
          End If

          Dim VMP As VolumeMassProperties = VolumeMassProperties.Compute(Owner.Value)
          If VMP Is Nothing Then
            Return "none"
          End If
          Return String.Format("{0:0.000} {1}³", VMP.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property
    End Class
  End Class
End Namespace
