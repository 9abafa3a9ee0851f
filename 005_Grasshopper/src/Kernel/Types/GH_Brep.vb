Imports System.ComponentModel
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
  Public Class GH_Brep
    Inherits GH_GeometricGoo(Of Brep)
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData
    Implements IGH_PreviewMeshData ' Support for per-mesh materials
    Implements IGH_RenderAwareData
    Implements IGH_GeometricGooWithObjRef
#Region "Members"
    ''' <summary>
    ''' Holds a reference to the document object from which the brep has been loaded.
    ''' </summary>
    Private m_ref_id As Guid = Guid.Empty
    Private m_objref As Rhino.DocObjects.ObjRef = Nothing

    Private m_wires As Curve()
    Private m_meshes As Mesh()
    Private m_meshes_owned As Boolean = False

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of an empty brep.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of a Brep.
    ''' </summary>
    ''' <param name="brep">Brep to duplicate, this can be Nothing.</param>
    Public Sub New(brep As Brep)
      MyBase.New(brep)
    End Sub

    Public Sub New(id As Guid)
      m_ref_id = id
    End Sub

    Friend Sub New(objectReference As Rhino.DocObjects.ObjRef)
      m_ref_id = objectReference.ObjectId
      ' A fresh reference built from the document and id is stored, so the caller keeps ownership
      ' of the one it passed in.
      m_objref = New Rhino.DocObjects.ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub

    Private Function GetObjRef() As Rhino.DocObjects.ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If m_objref IsNot Nothing Then
        ' Return a copy so a caller that disposes it, as the Using block in CreatePreviewMeshes
        ' does, leaves the stored reference usable.
        Return New Rhino.DocObjects.ObjRef(m_objref)
      ElseIf ReferenceID <> Guid.Empty Then
        ' No document is known here, so the reference carries only the object id.
        Return New Rhino.DocObjects.ObjRef(DirectCast(Nothing, Rhino.RhinoDoc), ReferenceID)
      Else
        Return Nothing
      End If
    End Function
#End Region

#Region "Methods"
    ''' <summary>
    ''' Performs a deep duplication of this Brep instance.
    ''' </summary>
    ''' <param name="other"></param>
    Public Sub New(other As GH_Brep)
      ' Copies the reference, brep and previews, so the two instances can be changed and disposed
      ' independently.
      If (other Is Nothing) Then Throw New ArgumentNullException("other")
      Me.ReferenceID = other.ReferenceID

      If (other.m_objref IsNot Nothing) Then m_objref = New Rhino.DocObjects.ObjRef(other.m_objref)
      If (other.m_value IsNot Nothing) Then m_value = other.m_value.DuplicateBrep()

      If (other.m_wires IsNot Nothing) Then
        m_wires = DirectCast(other.m_wires.Clone(), Curve())
        For I As Integer = 0 To m_wires.Length - 1
          ' Array.Clone copies only references, so each element is replaced with its own
          ' duplicate; otherwise disposing one instance's previews would dispose the other's.
          m_wires(I) = DirectCast(m_wires(I).DuplicateShallow(), Curve)
        Next
      End If

      If (other.m_meshes IsNot Nothing) Then
        m_meshes = DirectCast(other.m_meshes.Clone(), Mesh())
        For I As Integer = 0 To m_meshes.Length - 1
          m_meshes(I) = DirectCast(m_meshes(I).DuplicateShallow(), Mesh)
        Next
      End If
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateBrep()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateBrep()
    End Function

    Public Function DuplicateBrep() As GH_Brep
      Return New GH_Brep(Me)
    End Function

    ''' <summary>
    ''' Clears all render geometry, bounding box evaluations and other cached values.
    ''' Call this method each time you change the state of your goo internally.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()

      Me.DestroyPreviewWires()
      Me.DestroyPreviewMeshes()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets or sets the Brep contained by this instance.
    ''' </summary>
    Public Overrides Property Value As Brep
      Get
        Return MyBase.Value
      End Get
      Set
        MyBase.Value = value
        ' The previews were made from the old brep; clearing them forces a rebuild on the next
        ' draw.
        m_meshes = Nothing
        m_wires = Nothing
      End Set
    End Property

    ''' <summary>
    ''' Determines whether this instance is valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If (m_value Is Nothing) Then Return False
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatBrepValidity(m_value, "Brep")
      End Get
    End Property

    ''' <summary>
    ''' Gets the bounding box of the Brep contained by this instance.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If (m_value Is Nothing) Then Return BoundingBox.Empty
        Return BrepTightBoundingBox(m_value)
      End Get
    End Property

    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If (m_value Is Nothing) Then Return BoundingBox.Empty
      Return BrepTightBoundingBox(m_value, xform)
    End Function

    ''' <summary>
    ''' Returns the type name of this instance.
    ''' </summary>
    ''' <returns>A text string containing the type name.</returns>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatBrep(Me)
    End Function

    ''' <summary>
    ''' Gets a short description of this type of goo.
    ''' </summary>
    ''' <value>A text string containing the type description.</value>
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "3D Boundary-Representation"
      End Get
    End Property

    ''' <summary>
    ''' Gets a concise name for this type of goo.
    ''' </summary>
    ''' <value>A text string containing the type name.</value>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Brep"
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the unique document ID associated with this goo.
    ''' </summary>
    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_id
      End Get
      Set
        m_ref_id = value
        ' Changing the id leaves any stored object reference pointing at a different object, so it
        ' is disposed rather than kept for later loads.
        If (m_objref IsNot Nothing AndAlso m_objref.ObjectId <> m_ref_id) Then
          m_objref.Dispose()
          m_objref = Nothing
        End If
      End Set
    End Property

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return (m_value IsNot Nothing)
      End Get
    End Property

    Public Overrides Function LoadGeometry() As Boolean
      ' A stored reference without a document cannot resolve the object, so loading then falls
      ' back to the base behaviour.
      If Me.m_objref IsNot Nothing AndAlso Me.m_objref.Document IsNot Nothing Then
        Return LoadGeometry(Me.m_objref)
      End If

      Return MyBase.LoadGeometry()
    End Function

    Public Overrides Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean

      If IsReferencedGeometry Then
        ' Whether this succeeds is reported through IsGeometryLoaded rather than the call's
        ' result.
        LoadGeometry(New Rhino.DocObjects.ObjRef(doc, Me.ReferenceID))
      End If

      Return Me.IsGeometryLoaded
    End Function

    Private Overloads Function LoadGeometry(objRef As Rhino.DocObjects.ObjRef) As Boolean
      ClearCaches()

      ' The parameterless LoadGeometry passes m_objref itself, so without this check the reference
      ' about to be read would be disposed first.
      If Not Object.ReferenceEquals(objRef, m_objref) Then
        If m_objref IsNot Nothing Then m_objref.Dispose()
        m_objref = objRef
      End If

      Return GH_Convert.GetBrepFromDocument(objRef.Document, objRef.ObjectId, m_value)
    End Function

    Public Shared Function BrepTightBoundingBox(ByVal [in] As Brep) As BoundingBox
      Return BrepTightBoundingBox([in], Nothing)
    End Function
    Friend Shared Function BrepTightBoundingBox([in] As Brep, xform As Transform?) As BoundingBox
      ' A null brep is rejected here; the callers in this class check for Nothing first and return
      ' an empty box.
      If [in] Is Nothing Then Throw New ArgumentNullException("in")

      If xform Is Nothing Then
        ' The accurate box is used here; ClippingBox uses the faster, possibly looser one, which
        ' is enough for clipping.
        Return [in].GetBoundingBox(True)
      End If

      Return [in].GetBoundingBox(xform.Value)
    End Function
#End Region '/Properties

#Region "Casting"

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If (Not IsValid) Then Return Nothing

      Dim type As TransformSimilarityType = xform.SimilarityType

      ' Transforms that are not similarities, such as non-uniform scaling or shear, need a
      ' deformable brep, so it is converted first.
      If type = TransformSimilarityType.NotSimilarity AndAlso (Not m_value.IsDeformable) Then
        m_value.MakeDeformable()
      End If
      m_value.Transform(xform)
      ' A mirroring transform turns faces inside out, so the brep is flipped to keep its normals
      ' on the same side as before.
      If type = TransformSimilarityType.OrientationReversing Then
        m_value.Flip()
      End If

      'Now modify all previews
      If (m_wires IsNot Nothing) Then
        Dim wires As Curve() = m_wires
        For Each wire As Curve In wires
          wire.Transform(xform)
        Next
      End If
      If (m_meshes IsNot Nothing) Then
        Dim meshes As Mesh() = m_meshes
        For Each mesh As Mesh In meshes
          Call mesh.Transform(xform)
          If (type = TransformSimilarityType.OrientationReversing) Then
            ' Cached preview meshes get the same flip as the brep so shading stays consistent.
            mesh.Flip(True, True, False)
          End If
        Next
      End If

      ' Transformed geometry no longer matches the document object, so the reference is dropped;
      ' the ReferenceID setter also disposes m_objref.
      Me.ReferenceID = Guid.Empty
      ' Only the base caches are cleared here, because the wires and meshes were just transformed
      ' in place and are still valid; calling Me.ClearCaches would discard them.
      MyBase.ClearCaches()

      Return Me
    End Function
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If (Not Me.IsValid) Then Return Nothing

      If (Not m_value.IsDeformable) Then m_value.MakeDeformable()
      xmorph.Morph(m_value)

      Me.ReferenceID = Guid.Empty
      ' A morph cannot be replayed on the cached previews, so unlike Transform all caches are
      ' cleared and rebuilt on the next draw.
      Me.ClearCaches()

      Return Me
    End Function

    ''' <summary>
    ''' Attempts to convert the incoming data to the native type.
    ''' </summary>
    ''' <param name="source">Source to convert from.</param>
    ''' <returns>True on success or false on failure.</returns>
    Public Overrides Overloads Function CastFrom(source As Object) As Boolean
      Me.ClearCaches()
      Return GH_Convert.ToGHBrep(source, GH_Conversion.Both, Me)
    End Function

    ''' <summary>
    ''' Attempts to convert this instance to the provided type.
    ''' </summary>
    ''' <param name="target">Target to convert to.</param>
    ''' <returns>True on success or false on failure.</returns>
    Public Overrides Overloads Function CastTo(Of T)(ByRef target As T) As Boolean
      If (m_value Is Nothing) Then Return False

      Dim type As Type = GetType(T)
      ' Succeeds for Brep or any type a Brep can be assigned to, such as GeometryBase or Object. A
      ' shallow duplicate is returned, not m_value itself.
      If (type.IsAssignableFrom(GH_TypeLib.t_rc_brep)) Then
        Dim geometry As Object = m_value.DuplicateShallow()
        target = DirectCast(geometry, T)
        Return True
      End If

      Return False
    End Function

    ''' <summary>
    ''' Returns an object that can be used as this instance in a ScriptVariable.
    ''' </summary>
    ''' <returns>A value to be assigned to the ScriptVariable.</returns>
    Public Overrides Function ScriptVariable() As Object
      If (m_value Is Nothing) Then Return Nothing
      Return m_value.DuplicateShallow()
    End Function

#End Region '/Casting

#Region "Convenience properties"

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetGuid("RefID", Me.ReferenceID)
      GH_Convert.WriteCommonObject(Of Brep)(writer, Me.m_value)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Me.ClearCaches()
      ' A file without a RefID entry loads as unreferenced geometry.
      If (Not reader.TryGetGuid("RefID", Me.ReferenceID)) Then Me.ReferenceID = Guid.Empty
      GH_Convert.ReadCommonObject(Of Brep)(reader, Me.m_value)
      Return True
    End Function

#End Region

#Region "IGH_BakeAwareData Members"

    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If (m_value Is Nothing) Then Return False
      obj_guid = doc.Objects.AddBrep(m_value, att)
      Return True
    End Function

#End Region
#Region "IGH_PreviewData Members"

    Private Function CreatePreviewWires() As Boolean
      If m_value Is Nothing Then Return False

      ' A null result is stored as an empty array, so a brep without edges is not asked again on
      ' every redraw.
      If m_wires Is Nothing Then m_wires = If(m_value.DuplicateEdgeCurves(), Array.Empty(Of Curve))

      Return (m_wires.Length > 0)
    End Function

    Private Function CreatePreviewMeshes(meshType As MeshType, parameters As MeshingParameters) As Boolean
      If Not Me.IsGeometryLoaded Then Return False

      If (m_meshes Is Nothing) Then
        ' Starting from an empty array caches a failed attempt as well, so later draws return
        ' False without retrying until the caches are cleared. Null parameters leave it empty.
        m_meshes = Array.Empty(Of Mesh)
        m_meshes_owned = False
        If (parameters IsNot Nothing) Then
          ' Referenced geometry reuses the document object's own meshes, creating them only when
          ' the object has none for these parameters.
          If Me.IsReferencedGeometry Then
            Using objRef As Rhino.DocObjects.ObjRef = Me.GetObjRef()
              ' Reading directly off an object - the whole object.
              Dim rhObject As Rhino.DocObjects.RhinoObject = objRef.Object()
              If rhObject IsNot Nothing Then
                If rhObject.MeshCount(meshType, parameters) > 0 OrElse rhObject.CreateMeshes(meshType, parameters, False) > 0 Then
                  m_meshes = rhObject.GetMeshes(meshType)
                End If
              End If
            End Using
          End If

          ' Falls back to meshing the brep here when the object gives no meshes or cannot be
          ' found.
          If m_meshes.Length = 0 Then
            m_meshes = If(Mesh.CreateFromBrep(m_value, parameters), Array.Empty(Of Mesh))
            m_meshes_owned = True
          End If

          'Collapse m_meshes to 1 mesh
          If m_meshes.Length > 1 Then
            Dim mesh As New Mesh()
            mesh.Append(m_meshes)
            m_meshes = {mesh}
            m_meshes_owned = True
          End If
        End If
      End If

      ' True only if at least one mesh has a face, so empty meshes count as no preview.
      Return m_meshes.Any(Function(x) x.Faces.Count > 0)
    End Function

    ''' <summary>
    ''' Gets the clipping box of this object.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        If (Not IsGeometryLoaded) Then Return BoundingBox.Empty
        Return m_value.GetBoundingBox(False)
      End Get
    End Property

    ''' <summary>
    ''' Draws the object's wires (curves) for the 'Normal' display mode.
    ''' </summary>
    ''' <param name="args">Preview Drawing Arguments.</param>
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If (Not Me.IsGeometryLoaded) Then Return

      Dim pen As Rhino.Display.DisplayPen = args.SurfacePen
      ' Returning before CreatePreviewWires means edge curves are never built while edges are
      ' hidden.
      If (pen.Thickness = 0) Then Return ' Surface edges are off

      If (Not CreatePreviewWires()) Then Return

      Dim wires As Curve() = m_wires
      For Each wire As Curve In wires
        args.Pipeline.DrawCurve(wire, pen)
      Next
    End Sub

    ''' <summary>
    ''' Draws the object's meshes for the 'Shaded' or 'RenderPreview' display modes.
    ''' </summary>
    ''' <param name="args">Preview Drawing Arguments.</param>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If args.Pipeline.SupportsShading AndAlso CreatePreviewMeshes(MeshType.Preview, args.MeshingParameters) Then
        For Each m As Mesh In m_meshes
          args.Pipeline.DrawMeshShaded(m, args.Material)
        Next
      End If
    End Sub

    Public Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      If Me.CreatePreviewMeshes(MeshType.Preview, MeshingParameters.Default) Then
        Return m_meshes
      End If
      Return Array.Empty(Of Mesh)
    End Function

    Private Sub DestroyPreviewWires()
      If (m_wires IsNot Nothing) Then
        For Each wire As Curve In m_wires
          wire.Dispose()
        Next
        m_wires = Nothing
      End If
    End Sub

    Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      ' Meshes of referenced geometry may come straight from the document object, so those are
      ' released here but not disposed; meshes built here are disposed.
      If (m_meshes IsNot Nothing AndAlso (Not Me.IsReferencedGeometry OrElse m_meshes_owned)) Then
        For Each mesh As Mesh In m_meshes
          mesh.Dispose()
        Next

      End If
      m_meshes = Nothing
      m_meshes_owned = False
    End Sub
#End Region
#Region "IGH_RenderAwareData Members"
    Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As Rhino.Render.RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      If Me.CreatePreviewMeshes(MeshType.Render, args.MeshingParameters) Then
        args.AddGeometry(materialHint, m_meshes)
      End If
    End Sub
#End Region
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
          ' The editor is faded out while the user picks a brep and always restored by the Finally
          ' block, even if picking throws.
          Grasshopper.Instances.DocumentEditorFadeOut()
          Dim val As GH_Brep = Grasshopper.Getters.GH_BrepGetter.GetBrep()
          If val IsNot Nothing Then
            Owner.m_value = val.m_value
            Owner.ReferenceID = val.m_ref_id
            ' The id is assigned through the ReferenceID setter, so a stored ObjRef is kept for
            ' LoadGeometry only while it still names the same object.
            Owner.LoadGeometry()
          End If
        Finally
          Grasshopper.Instances.DocumentEditorFadeIn()
        End Try
      End Sub
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Return False
      End Function

      <Category("Reference"), _
       DisplayName("Object ID"), _
       RefreshProperties(RefreshProperties.All), _
       Description("Object ID of referenced Brep")>
      Public Property ObjectID As String
        Get
          If Owner.IsReferencedGeometry Then
            Return String.Format("{0}", Owner.ReferenceID)
          Else
            Return "none"
          End If
        End Get
        Set
          ' Only referenced geometry has an editable id. Text that is not a valid Guid makes the
          ' constructor throw, which leaves the old id and geometry in place.
          If Owner.IsReferencedGeometry Then
            Try
              Dim id As New Guid(Value)
              Owner.ReferenceID = id
              Owner.ClearCaches()
              Owner.LoadGeometry()
            Catch ex As Exception

            End Try
          End If
        End Set
      End Property
      <Category("Topology"), Description("Number of faces")> _
      Public ReadOnly Property FaceCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Faces.Count
        End Get
      End Property
      <Category("Topology"), Description("Number of edges")> _
      Public ReadOnly Property EdgeCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Edges.Count
        End Get
      End Property
      <Category("Topology"), Description("Number of vertices")> _
      Public ReadOnly Property VertexCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          ' The count of the duplicated vertex points is the vertex count.
          Return Owner.Value.DuplicateVertices().Length
        End Get
      End Property
      <Category("Topology"), Description("Number of loops")> _
      Public ReadOnly Property LoopCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Loops.Count
        End Get
      End Property

      <Category("Topology"), Description("Solid (closed) Brep")> _
      Public ReadOnly Property Solid As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsSolid
        End Get
      End Property
      <Category("Topology"), Description("Manifold Brep geometry")> _
      Public ReadOnly Property Manifold As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsManifold
        End Get
      End Property

      <Category("Geometry"), Description("Added surface area of all faces")> _
      Public ReadOnly Property Area As String
        Get
          If Owner.Value Is Nothing Then Return "none"

          Dim amp As AreaMassProperties = AreaMassProperties.Compute(Owner.Value)
          If amp Is Nothing Then Return "none"

          ' The area is shown without its sign and rounded to three decimals, so 12.3456 becomes
          ' "12.346" followed by the unit symbol and ².
          Return String.Format("{0:0.000} {1}", Math.Abs(amp.Area), GH_Format.RhinoUnitSymbol & "²")
        End Get
      End Property
      <Category("Geometry"), Description("Volume of closed Brep")> _
      Public ReadOnly Property Volume As String
        Get
          If Owner.Value Is Nothing Then Return "none"
          ' Volume is computed only for closed breps; open ones report this text instead of a
          ' number.
          If Owner.Value.IsSolid = False Then Return "Non-solid B-Rep"
          'If a closed brep is nonmanifold, potentially the volume is not correct.
          If Owner.Value.IsManifold = False Then Return "Non-manifold B-Rep"

          Dim vmp As VolumeMassProperties = VolumeMassProperties.Compute(Owner.Value)
          If vmp Is Nothing Then Return "none"

          Return String.Format("{0:0.000} {1}", vmp.Volume, GH_Format.RhinoUnitSymbol & "³")
        End Get
      End Property
    End Class
  End Class
End Namespace
