' Wraps a Rhino Extrusion for Grasshopper, either holding the geometry itself or referring to a
' document object by Guid, with an optional ObjRef that lets it reload from that object's own
' document. The preview mesh and wireframe curves are built lazily and cached in m_mesh and
' m_wires. Setting Value, ClearCaches, Read and LoadGeometry reset those caches so the next draw
' or render rebuilds them from the current extrusion. Similarity transforms change the extrusion
' in place and drop the reference id, while non-similarity transforms and morphs return a new
' GH_Brep instead. A nested proxy exposes the reference id and topology and mass figures for
' property editing, and lets the user pick an extrusion from the document.
Imports Rhino
Imports Rhino.Runtime
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Render

Imports System.ComponentModel
Imports System.Linq

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Represents a Goo wrapper class for Rhino extrusions.
  ''' </summary>
  Public Class GH_Extrusion
    Inherits GH_GeometricGoo(Of Extrusion)
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData
    Implements IGH_PreviewMeshData
    Implements IGH_RenderAwareData
    Implements IGH_GeometricGooWithObjRef

    ''' <summary>
    ''' Guid of the referenced document object; Guid.Empty means not referenced, since the base
    ''' IsReferencedGeometry compares against Empty.
    ''' </summary>
    Private m_ref_id As Guid = Guid.Empty
    ''' <summary>
    ''' Optional ObjRef owned by this instance; it is disposed when ReferenceID moves to a different
    ''' id or when the private LoadGeometry replaces it.
    ''' </summary>
    Private m_objref As ObjRef = Nothing

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Extrusion"/> class.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Extrusion"/> class.
    ''' </summary>
    ''' <param name="extrusion">The extrusion.</param>
    Public Sub New(extrusion As Extrusion)
      MyBase.New(extrusion)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Extrusion"/> class.
    ''' </summary>
    ''' <param name="id">The id.</param>
    Public Sub New(id As Guid)
      ' Only the id is stored; m_value stays Nothing, so IsGeometryLoaded is False until
      ' LoadGeometry runs.
      m_ref_id = id
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Extrusion"/> class.
    ''' </summary>
    ''' <param name="objectReference">The object reference.</param>
    Friend Sub New(objectReference As ObjRef)
      'Initialize the object with the same ID as the reference object.
      m_ref_id = objectReference.ObjectId
      ' A new ObjRef is built from the document and id rather than keeping the caller's object, so
      ' this instance can dispose its own copy without affecting the caller.
      m_objref = New ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub
    ''' <summary>
    ''' Hands out a new ObjRef rather than m_objref itself; without a stored ref it falls back to a
    ''' document-less ref built from the id, and returns Nothing when not referenced.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If m_objref IsNot Nothing Then Return New ObjRef(m_objref)
      If ReferenceID <> Guid.Empty Then Return New ObjRef(Nothing, ReferenceID)
      Return Nothing
    End Function

    'Duplication Constructor
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Extrusion"/> class.
    ''' </summary>
    ''' <param name="other">The other.</param>
    Public Sub New(other As GH_Extrusion)
      If (other Is Nothing) Then Throw New ArgumentNullException("other")

      m_ref_id = other.ReferenceID
      If (other.m_objref IsNot Nothing) Then m_objref = New ObjRef(other.m_objref)

      ' Value, mesh and wires are all duplicated so the copy shares no geometry with the source;
      ' TryCast gives Nothing if Duplicate returns another type.
      If (other.m_value IsNot Nothing) Then m_value = TryCast(other.m_value.Duplicate(), Extrusion)
      If (other.m_mesh IsNot Nothing) Then m_mesh = other.m_mesh.DuplicateMesh()
      If (other.m_wires IsNot Nothing) Then m_wires = (From x In other.m_wires Select x.DuplicateCurve()).ToArray()
    End Sub

    ''' <summary>
    ''' Duplicates this instance.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function Duplicate() As IGH_Goo
      ' Both Duplicate and DuplicateGeometry go through the copy constructor.
      Return DuplicateExtrusion()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateExtrusion()
    End Function

    ''' <summary>
    ''' Duplicates the specified extrusion.
    ''' </summary>
    ''' <returns></returns>
    Public Function DuplicateExtrusion() As GH_Extrusion
      Return New GH_Extrusion(Me)
    End Function

    ''' <summary>
    ''' The base call drops m_value only for referenced goo, so referenced geometry must be reloaded
    ''' afterwards; the mesh and wires are disposed in every case.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()

      If (m_mesh IsNot Nothing) Then
        m_mesh.Dispose()
        m_mesh = Nothing
      End If

      If (m_wires IsNot Nothing) Then
        For Each w As Curve In m_wires
          If (w IsNot Nothing) Then w.Dispose()
        Next
        m_wires = Nothing
      End If
    End Sub

    Public Overrides Property Value() As Extrusion
      Get
        Return MyBase.Value
      End Get
      Set(data As Extrusion)
        ' Caches are reset so the previews are rebuilt from the new extrusion on the next draw.
        MyBase.Value = data

        m_mesh = Nothing
        m_wires = Nothing
      End Set
    End Property

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If (m_value Is Nothing) Then Return False

        Return m_value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatExtrusionValidity(m_value, "Extrusion")
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If (m_value Is Nothing) Then Return BoundingBox.Empty

        ' Passing True asks for the accurate box; ClippingBox passes False for a faster estimate.
        Return m_value.GetBoundingBox(True)
      End Get
    End Property

    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If (m_value Is Nothing) Then Return BoundingBox.Empty

      Return m_value.GetBoundingBox(xform)
    End Function

    Public Overrides Function ToString() As String
      Return GH_Format.FormatExtrusion(Me)
    End Function

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Extrusion"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "3D Extrusion"
      End Get
    End Property

    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_id
      End Get
      Set(id As Guid)
        ' The ObjRef is kept only while it still points at the same object; otherwise it is
        ' disposed so LoadGeometry falls back to the active document. For example, setting
        ' Guid.Empty after a transform drops it.
        m_ref_id = id
        If (m_objref IsNot Nothing) Then
          If (m_objref.ObjectId <> m_ref_id) Then
            m_objref.Dispose()
            m_objref = Nothing
          End If
        End If
      End Set
    End Property

    ''' <summary>
    ''' Gets a value indicating whether the geometry is loaded.
    ''' </summary>
    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return (m_value IsNot Nothing)
      End Get
    End Property

    Public Overrides Function LoadGeometry() As Boolean
      ' A stored ObjRef with a document takes priority; otherwise the base overload passes
      ' Instances.ActiveRhinoDoc to LoadGeometry(doc).
      Dim curDoc As RhinoDoc = m_objref?.Document
      If curDoc IsNot Nothing Then
        Return LoadGeometry(m_objref)
      Else
        Return MyBase.LoadGeometry()
      End If
    End Function
    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' Only referenced goo loads anything; the result reports whether m_value is now set, not
      ' what the private overload returned.
      If IsReferencedGeometry Then LoadGeometry(New ObjRef(doc, ReferenceID))
      Return IsGeometryLoaded
    End Function
    ''' <summary>
    ''' Clears the caches first, which drops m_value for referenced goo, then takes ownership of
    ''' objRef and fills m_value through the ByRef argument.
    ''' </summary>
    Private Overloads Function LoadGeometry(objRef As ObjRef) As Boolean
      ClearCaches()
      ' LoadGeometry() passes m_objref itself, so this check keeps it from disposing the ref it is
      ' about to use.
      If Not ReferenceEquals(objRef, m_objref) Then
        m_objref?.Dispose()
        m_objref = objRef
      End If
      Return GH_Convert.GetExtrusionFromDocument(objRef.Document, objRef.ObjectId, m_value)
    End Function

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If (IsValid = False) Then Return Nothing

      ' For a non-similarity such as non-uniform scaling, a Brep copy is transformed and returned
      ' instead; this instance stays unchanged and the caller gets a GH_Brep.
      If (xform.SimilarityType = TransformSimilarityType.NotSimilarity) Then
        Return (New GH_Brep(CType(m_value, Surface).ToBrep())).Transform(xform)
      End If

      ' Similarity transforms are applied in place to the value and to any cached previews, so the
      ' previews need not be rebuilt.
      If (m_value IsNot Nothing) Then m_value.Transform(xform)
      If (m_mesh IsNot Nothing) Then m_mesh.Transform(xform)
      If (m_wires IsNot Nothing) Then
        For Each c As Curve In m_wires
          c.Transform(xform)
        Next
      End If

      ' Mirroring reverses orientation, so the mesh normals are flipped to keep shading consistent
      ' while the face winding is left alone.
      If (xform.SimilarityType = TransformSimilarityType.OrientationReversing AndAlso m_mesh IsNot Nothing) Then
        m_mesh.Flip(vertexNormals:=True, faceNormals:=True, faceOrientation:=False) ' force face orientation allowed to false
      End If

      ' Transformed geometry no longer matches the document object, so the reference is dropped,
      ' which also disposes m_objref. With the id now empty, the base ClearCaches leaves m_value
      ' in place.
      ReferenceID = Guid.Empty
      MyBase.ClearCaches()
      Return Me
    End Function

    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If (IsValid = False) Then Return Nothing

      ' Morphs always go through a Brep copy, so the result is a GH_Brep and this instance is
      ' untouched.
      Return (New GH_Brep(CType(m_value, Surface).ToBrep())).Morph(xmorph)
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Clears the caches before conversion so no previews from the old value remain;
      ' ToGHExtrusion writes the result into Me.
      ClearCaches()

      Return GH_Convert.ToGHExtrusion(source, GH_Conversion.Both, Me)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      If (m_value Is Nothing) Then Return False

      ' IsAssignableFrom accepts T equal to the extrusion type or any of its base types, such as
      ' Object; the target receives a shallow duplicate.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_extrusion) Then
        Dim ext As Object = m_value.DuplicateShallow()
        target = DirectCast(ext, T)
        Return True
      End If

      Return False
    End Function

    Public Overrides Function ScriptVariable() As Object
      If (m_value Is Nothing) Then Return Nothing

      Return m_value.DuplicateShallow()
    End Function

#Region "Parameter I/O"

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' RefID is written alongside the geometry; Read restores both in the same order.
      writer.SetGuid("RefID", ReferenceID)
      GH_Convert.WriteCommonObject(Of Extrusion)(writer, m_value)
      Return True
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Me.ClearCaches()
      ' Assigning Nothing through the property also resets m_mesh and m_wires before reading.
      Me.Value = Nothing

      ' Going through the property setter disposes any ObjRef that points at a different id.
      Me.ReferenceID = reader.GetGuid("RefID")
      ' ReadCommonObject fills m_value by reference; Read returns True whatever it finds.
      GH_Convert.ReadCommonObject(Of Extrusion)(reader, m_value)

      Return True
    End Function

#End Region

#Region "IGH_BakeAwareData members"

    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If (m_value Is Nothing) Then Return False

      ' Bakes the in-memory extrusion even when it is referenced; obj_guid receives the id of the
      ' newly added object.
      obj_guid = doc.Objects.AddExtrusion(m_value, att)
      Return True
    End Function

#End Region

#Region "IGH_PreviewData Members"

    ''' <summary>
    ''' Builds the mesh only when none is cached and a value exists. Missing parameters or an
    ''' invalid extrusion yield an empty Mesh, which is cached so later draws do not retry.
    ''' </summary>
    Private Sub CreatePreviewMeshes(parameters As MeshingParameters)
      If m_mesh Is Nothing AndAlso m_value IsNot Nothing Then
        If parameters Is Nothing Then
          m_mesh = New Mesh
          Return
        End If

        m_mesh = If(m_value.IsValid, Mesh.CreateFromExtrusion(m_value, parameters), New Mesh)
      End If
    End Sub

    ''' <summary>
    ''' Holds meshes.
    ''' </summary>
    Private m_mesh As Mesh

    ''' <summary>
    ''' Gets the bounding box of this object for "zoom to selected."
    ''' </summary>
    ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' Uses the estimated box of the value, falling back to the mesh; Empty when neither
        ' exists.
        If (m_value IsNot Nothing) Then Return m_value.GetBoundingBox(False)
        If (m_mesh IsNot Nothing) Then Return m_mesh.GetBoundingBox(False)
        Return BoundingBox.Empty
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      'This class should implement DrawShaded.
      'It should do this by tossing Meshes at the Pipeline.

      If args.Pipeline.SupportsShading = False Then Return

      If (m_mesh Is Nothing) Then CreatePreviewMeshes(args.MeshingParameters)
      ' The mesh stays Nothing only when m_value is Nothing, in which case nothing is drawn.
      If (m_mesh Is Nothing) Then Return

      args.Pipeline.DrawMeshShaded(m_mesh, args.Material)
    End Sub

    ''' <summary>
    ''' Holds curves.
    ''' </summary>
    Private m_wires As Curve()

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      'This class should implement DrawWires.
      'It should do this by tossing Curves at the Pipeline.

      If (args.Thickness = 0) Then Return

      ' The wireframe is computed once and cached until ClearCaches, the Value setter or Read
      ' resets it; with no value nothing is drawn.
      If (m_wires Is Nothing) Then m_wires = m_value?.GetWireframe()
      If (m_wires Is Nothing) Then Return

      For Each w As Curve In m_wires
        args.Pipeline.DrawCurve(w, args.Color, args.Thickness)
      Next
    End Sub

#End Region

#Region "IGH_PreviewMesh Members"

    ''' <summary>
    ''' Only the mesh is released; cached wires stay.
    ''' </summary>
    Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      If (m_mesh IsNot Nothing) Then
        m_mesh.Dispose()
        m_mesh = Nothing
      End If
    End Sub

    Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      If (m_mesh Is Nothing) Then Return Nothing
      ' The array holds the cached mesh itself, so callers share it with this instance.
      Return New Mesh() {m_mesh}
    End Function

#End Region

#Region "IGH_RenderAware Members"

    Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      If (m_value IsNot Nothing) Then
        ' Uses the same cache as the viewport, so rendering and shaded preview get the same mesh.
        If (m_mesh Is Nothing) Then CreatePreviewMeshes(args.MeshingParameters)
        If (m_mesh IsNot Nothing) Then args.AddGeometry(m_mesh, materialHint)
      End If
    End Sub

#End Region

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_ExtrusionProxy(Me)
    End Function

    Public Class GH_ExtrusionProxy
      Inherits GH_GooProxy(Of GH_Extrusion)

      Public Sub New(Value As GH_Extrusion)
        MyBase.New(Value)
      End Sub

      ''' <summary>
      ''' The document editor is faded out while the user picks, and Finally restores it even if the
      ''' getter throws.
      ''' </summary>
      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()

          Dim xt As GH_Extrusion = Grasshopper.Getters.GH_ExtrusionGetter.GetExtrusion()
          If xt IsNot Nothing Then
            ' The picked value and id are copied across. LoadGeometry then reloads from the active
            ' document if the pick is referenced, and keeps the copied value otherwise.
            Owner.m_value = xt.m_value
            Owner.ReferenceID = xt.m_ref_id
            Owner.LoadGeometry()
          End If

        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      Public Overrides Function FromString([in] As String) As Boolean
        ' Text input is not supported, so this always reports failure.
        Return False
      End Function

      <Description("Object ID of referenced Extrusion")> _
      <Category("Reference")> _
      <DisplayName("Object ID")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public Property ObjectID() As String
        Get
          If (Owner.IsReferencedGeometry) Then Return String.Format("{0}", Owner.ReferenceID)
          Return "none"
        End Get
        Set(value As String)
          ' Only referenced goo can be retargeted; a malformed Guid string throws in the Guid
          ' constructor, which is caught, leaving the old reference in place.
          If (Owner.IsReferencedGeometry) Then
            Try
              Dim gid As New Guid(value)
              Owner.ReferenceID = gid
              Owner.ClearCaches()
              Owner.LoadGeometry()
            Catch e As Exception
            End Try
          End If
        End Set
      End Property

      <Description("Number of profiles")> _
      <Category("Topology")> _
      Public ReadOnly Property ProfileCount() As Integer
        Get
          If (Owner.Value Is Nothing) Then Return 0
          Return Owner.Value.ProfileCount
        End Get
      End Property

      <Description("Number of caps")> _
      <Category("Topology")> _
      Public ReadOnly Property CapCount() As Integer
        Get
          If (Owner.Value Is Nothing) Then Return 0
          Return Owner.Value.CapCount
        End Get
      End Property

      <Description("Solid (closed) Extrusion")> _
      <Category("Topology")> _
      Public ReadOnly Property Solid() As Boolean
        Get
          If (Owner.Value Is Nothing) Then Return False
          Return Owner.Value.IsSolid
        End Get
      End Property

      <Description("Added surface area of all faces")> _
      <Category("Geometry")> _
      Public ReadOnly Property Area() As String
        Get
          If (Owner.Value Is Nothing) Then Return "none"
          ' Area is computed on a Brep conversion, and Math.Abs keeps the reported figure
          ' non-negative.
          Dim amp As AreaMassProperties = Rhino.Geometry.AreaMassProperties.Compute(Owner.Value.ToBrep())
          Return String.Format("{0:0.000} {1}²", Math.Abs(amp.Area), GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <Description("Volume of closed extrusion")> _
      <Category("Geometry")> _
      Public ReadOnly Property Volume() As String
        Get
          If (Owner.Value Is Nothing) Then Return "none"
          ' Volume is reported only for solid extrusions; open ones get a message instead.
          If (Owner.Value.IsSolid = False) Then Return "Non-solid Extrusion"
          Dim vmp As VolumeMassProperties = Rhino.Geometry.VolumeMassProperties.Compute(Owner.Value.ToBrep())
          Return String.Format("{0:0.000} {1}³", vmp.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property
    End Class

  End Class

End Namespace
