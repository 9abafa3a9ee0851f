' Wraps a Rhino Brep as Grasshopper data. The wrapper either holds the geometry itself or refers
' to a Rhino document object by Guid, which LoadGeometry resolves into the Brep. A preview mesh
' and edge curves are built lazily from the Brep when it is drawn and cached. They are discarded
' whenever the Brep is replaced, transformed, morphed, cast into or reloaded, and Transform and
' Morph also drop the reference id. Write and Read always store the reference id, but store the
' Brep bytes only for unreferenced geometry. A nested proxy exposes reference editing and topology
' and mass readouts for a property grid.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Xml.Serialization

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Collections
Imports Rhino.Runtime
Imports Rhino.Render

Imports Grasshopper.Getters
Imports GH_IO.Serialization
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Represents a Grasshopper BrepGoo wrapper class.
  ''' </summary>
  Public Class GH_Brep
    Inherits GH_GeometricGoo(Of Brep)
    Implements IGH_BakeAwareData, IGH_PreviewData, IGH_PreviewMeshData, IGH_RenderAwareData

#Region " construction "

    ''' <summary>
    ''' Empty wrapper with no geometry and an empty reference id.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal brep As Brep)
      MyBase.New(brep)
    End Sub

    ''' <summary>
    ''' Referenced geometry only: the Brep stays Nothing until LoadGeometry resolves the id against
    ''' a document.
    ''' </summary>
    Public Sub New(ByVal id As Guid)
      m_ref_id = id
    End Sub

    ''' <summary>
    ''' Deep copy that duplicates both the Brep and the cached preview mesh, so the copy can be
    ''' transformed or disposed without touching the original. Edge curves are not copied; the copy
    ''' rebuilds them on its first wire draw.
    ''' </summary>
    Public Sub New(ByVal other As GH_Brep)
      If (other Is Nothing) Then
        Throw New ArgumentNullException("other")
      End If

      ReferenceID = other.ReferenceID
      If (other.m_value IsNot Nothing) Then
        m_value = other.m_value.DuplicateBrep()
      End If
      If (other.m_mesh IsNot Nothing) Then
        m_mesh = other.m_mesh.DuplicateMesh()
      End If
    End Sub

    ''' <summary>
    ''' Both duplicate paths go through the copy constructor, so the result is always an independent
    ''' GH_Brep.
    ''' </summary>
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
    ''' The mesh and edge curves are derived from m_value and are disposed here. Any code that
    ''' changes the Brep must call this, or previews show the old shape; the next draw rebuilds both
    ''' caches.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()

      If (m_mesh IsNot Nothing) Then
        m_mesh.Dispose() : m_mesh = Nothing
      End If
      If (m_wires IsNot Nothing) Then
        For Each c As Rhino.Geometry.Curve In m_wires : c.Dispose() : Next
        m_wires = Nothing
      End If
    End Sub
#End Region

#Region " properties "

    Public Overloads Overrides Property Value() As Brep
      Get
        Return MyBase.Value
      End Get
      Set(ByVal value As Brep)
        MyBase.Value = value
        ' Drops the cached mesh and edge curves, so the next draw rebuilds them from the new Brep.
        m_mesh = Nothing
        m_wires = Nothing
      End Set
    End Property
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If (m_value Is Nothing) Then Return False
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatBrepValidity(m_value, "Brep")
      End Get
    End Property
    ''' <summary>
    ''' Uses the accurate (True) bounding box, which is tighter but slower than the fast box used by
    ''' ClippingBox.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        If (m_value Is Nothing) Then Return BoundingBox.Empty
        Return m_value.GetBoundingBox(True)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(ByVal xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      If (m_value Is Nothing) Then Return BoundingBox.Empty
      Return m_value.GetBoundingBox(xform)
    End Function
    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return (m_value IsNot Nothing)
      End Get
    End Property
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

    ''' <summary>
    ''' Guid.Empty means the Brep does not come from a Rhino document object; Write, Transform and
    ''' Morph depend on this convention.
    ''' </summary>
    <CLSCompliant(False)>
    Protected m_ref_id As Guid = Guid.Empty
    Public Overrides Property ReferenceID() As Guid
      Get
        Return m_ref_id
      End Get
      Set(ByVal value As Guid)
        m_ref_id = value
      End Set
    End Property

    ''' <summary>
    ''' Caches are cleared first so previews of the previous geometry are not drawn for the loaded
    ''' Brep; the lookup's result is returned unchanged.
    ''' </summary>
    Public Overrides Function LoadGeometry(ByVal doc As RhinoDoc) As Boolean
      ClearCaches()
      Return GH_Convert.GetBrepFromDocument(doc, ReferenceID, m_value)
    End Function

#End Region

#Region " methods "

    ''' <summary>
    ''' Starts from the fast box and probes from points far outside it along the six axis directions
    ''' through its center; the box around the Brep's closest points to those probes is returned.
    ''' Example: a fast box with a diagonal of 2 gives a probe radius of 200000, so each probe lies
    ''' far beyond the Brep in one direction.
    ''' </summary>
    Public Shared Function BrepTightBoundingBox(ByVal [in] As Brep) As BoundingBox
      If ([in] Is Nothing) Then Throw New ArgumentNullException("in")

      Dim bbox As BoundingBox = [in].GetBoundingBox(False)
      If (bbox.IsValid = False) Then Return BoundingBox.Empty

      Dim cen As Point3d = bbox.Center
      Dim radius As Double = 100000 * bbox.Max.DistanceTo(bbox.Min)

      Dim corners As New Point3dList(6)
      corners.Add([in].ClosestPoint(New Point3d(cen.X + radius, cen.Y, cen.Z)))
      corners.Add([in].ClosestPoint(New Point3d(cen.X - radius, cen.Y, cen.Z)))
      corners.Add([in].ClosestPoint(New Point3d(cen.X, cen.Y + radius, cen.Z)))
      corners.Add([in].ClosestPoint(New Point3d(cen.X, cen.Y - radius, cen.Z)))
      corners.Add([in].ClosestPoint(New Point3d(cen.X, cen.Y, cen.Z + radius)))
      corners.Add([in].ClosestPoint(New Point3d(cen.X, cen.Y, cen.Z - radius)))

      ' Runs backwards so RemoveAt does not shift indices that are still to be visited; invalid
      ' closest points are dropped rather than distorting the box.
      For i As Integer = corners.Count - 1 To 0 Step -1
        If (corners(i).IsValid = False) Then corners.RemoveAt(i)
      Next

      If (corners.Count = 0) Then Return BoundingBox.Empty

      Return corners.BoundingBox
    End Function

    ''' <summary>
    ''' Mutates the held Brep and returns Me rather than a copy; invalid data returns Nothing.
    ''' </summary>
    Public Overrides Function Transform(ByVal xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      If IsValid = False Then Return Nothing

      ' Non-similarity transforms such as shear or non-uniform scale need a deformable Brep, so it
      ' is converted before transforming.
      If ((xform.SimilarityType = Rhino.Geometry.TransformSimilarityType.NotSimilarity) AndAlso
          (MyBase.m_value.IsDeformable = False)) Then
        MyBase.m_value.MakeDeformable()
      End If
      MyBase.m_value.Transform(xform)
      ' A mirroring transform inverts the face orientation, so the Brep is flipped afterwards to
      ' counter the inversion.
      If (xform.SimilarityType = Rhino.Geometry.TransformSimilarityType.OrientationReversing) Then MyBase.m_value.Flip()

      ' Once the geometry is moved it no longer matches the document object, so the reference is
      ' dropped and caches are cleared.
      ReferenceID = Guid.Empty
      ClearCaches()
      Return Me
    End Function
    Public Overrides Function Morph(ByVal xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo
      If (IsValid = False) Then Return Nothing

      ' An arbitrary morph can bend any surface, so the Brep is always made deformable first.
      If (MyBase.m_value.IsDeformable = False) Then MyBase.m_value.MakeDeformable()
      xmorph.Morph(MyBase.m_value)

      ReferenceID = Guid.Empty
      ClearCaches()
      Return Me
    End Function

    ''' <summary>
    ''' The conversion writes into Me, so stale caches are cleared beforehand.
    ''' </summary>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ClearCaches()
      Return GH_Convert.ToGHBrep(source, GH_Conversion.Both, Me)
    End Function
    ''' <summary>
    ''' Succeeds only for target types that a Brep can be assigned to. The target gets a shallow
    ''' duplicate, not m_value itself.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If (m_value Is Nothing) Then Return False

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brep) Then
        Dim dup As Object = MyBase.m_value.DuplicateShallow

        target = DirectCast(dup, T)
        Return True
      End If

      Return False
    End Function

    Public Overrides Function ScriptVariable() As Object
      If (m_value Is Nothing) Then Return Nothing
      Return m_value.DuplicateShallow
    End Function

#End Region

#Region " IO methods "

    ''' <summary>
    ''' Referenced Breps store only their id and reload from the document. If byte conversion yields
    ''' Nothing, ON_Data is omitted but True is still returned.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetGuid("RefID", ReferenceID)
      If (ReferenceID = Guid.Empty) AndAlso (m_value IsNot Nothing) Then
        Dim mem() As Byte = GH_Convert.CommonObjectToByteArray(m_value)
        If (mem IsNot Nothing) Then writer.SetByteArray("ON_Data", mem)
      End If
      Return True
    End Function
    ''' <summary>
    ''' State is reset first, so a record without ON_Data reads back as referenced or empty geometry
    ''' with Value Nothing.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ClearCaches()
      ReferenceID = Guid.Empty
      Value = Nothing

      ReferenceID = reader.GetGuid("RefID")
      If (reader.ItemExists("ON_Data")) Then
        Dim mem() As Byte = reader.GetByteArray("ON_Data")
        m_value = GH_Convert.ByteArrayToCommonObject(Of Brep)(mem)
      End If

      Return True
    End Function


#End Region

#Region " IGH_BakeAwareData "

    ''' <summary>
    ''' Adds the Brep to the document with the given attributes, and obj_guid receives the id that
    ''' AddBrep returns.
    ''' </summary>
    Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid Then Return False
      obj_guid = doc.Objects.AddBrep(m_value, att)
      Return True
    End Function

#End Region

#Region " IGH_PreviewData "

    ''' <summary>
    ''' Prefers the Brep's fast bounding box and falls back to the cached mesh when no Brep is
    ''' loaded.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        If (m_value IsNot Nothing) Then Return m_value.GetBoundingBox(False)
        If (m_mesh IsNot Nothing) Then Return m_mesh.GetBoundingBox(False)
        Return Rhino.Geometry.BoundingBox.Empty
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If (args.Pipeline.SupportsShading = False) Then Return

      ' The mesh is built once and reused on every redraw until ClearCaches or
      ' DestroyPreviewMeshes drops it.
      If (m_mesh Is Nothing) Then
        If (MyBase.m_value Is Nothing) Then Return
        Dim par As Rhino.Geometry.MeshingParameters = args.MeshingParameters
        If (par Is Nothing) Then Return

        Dim val() As Rhino.Geometry.Mesh = Rhino.Geometry.Mesh.CreateFromBrep(MyBase.m_value, par)
        ' A failed meshing stores an empty mesh instead of Nothing, so meshing is not retried on
        ' every redraw.
        If (val Is Nothing) Then
          m_mesh = New Rhino.Geometry.Mesh()
        ElseIf (val.Length = 1) Then
          m_mesh = val(0)
        Else
          ' Several meshes returned by CreateFromBrep are appended into one, so the cache is
          ' always a single mesh.
          m_mesh = New Rhino.Geometry.Mesh()
          For Each face As Rhino.Geometry.Mesh In val
            m_mesh.Append(face)
          Next
        End If
      End If

      If (m_mesh Is Nothing) Then Return
      args.Pipeline.DrawMeshShaded(m_mesh, args.Material)
    End Sub
    ''' <summary>
    ''' Edge curves for wire preview, owned by this instance and disposed in ClearCaches.
    ''' </summary>
    Private m_wires() As Rhino.Geometry.Curve = Nothing
    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If (MyBase.m_value Is Nothing) Then Return
      ' Edge curves are duplicated only on the first wire draw after the cache was cleared.
      If (m_wires Is Nothing) Then m_wires = MyBase.m_value.DuplicateEdgeCurves()
      If (m_wires Is Nothing) Then Return

      For Each wire As Rhino.Geometry.Curve In m_wires
        args.Pipeline.DrawCurve(wire, args.Color, 1)
      Next
    End Sub

#End Region

#Region " IGH_PreviewMeshData "

    Protected m_mesh As Rhino.Geometry.Mesh = Nothing
    ''' <summary>
    ''' Returns Nothing until a shaded draw has built the mesh; otherwise a one-element array
    ''' holding the cached instance itself.
    ''' </summary>
    Public Function GetPreviewMeshes() As Rhino.Geometry.Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      If (m_mesh Is Nothing) Then Return Nothing
      Dim rc(0) As Rhino.Geometry.Mesh
      rc(0) = m_mesh
      Return rc
    End Function
    Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      If (m_mesh Is Nothing) Then Return
      m_mesh.Dispose()
      m_mesh = Nothing
    End Sub

#End Region

#Region " IGH_RenderAwareData "

    ''' <summary>
    ''' Adds nothing unless a shaded preview has already built the mesh. The render list receives
    ''' the same mesh instance that the preview cache holds.
    ''' </summary>
    Public Sub AppendRenderGeometry(ByVal args As GH_RenderArgs, ByVal materialHint As RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      If (MyBase.m_value Is Nothing) Then Return
      If (m_mesh Is Nothing) Then Return
      args.Geomety.Add(m_mesh, materialHint)
    End Sub

#End Region

#Region " unmanaged code "


    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_BrepProxy(Me)
    End Function

    Public Class GH_BrepProxy : Inherits GH_GooProxy(Of GH_Brep)

      Sub New(ByVal Value As GH_Brep)
        MyBase.New(Value)
      End Sub

      ''' <summary>
      ''' The editor is faded out while the user picks a Brep in Rhino. Finally restores it even
      ''' when the getter throws or is cancelled.
      ''' </summary>
      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()
          Dim brep As GH_Brep = GH_BrepGetter.GetBrep()

          If (brep IsNot Nothing) Then
            ' Takes both the geometry and the reference id of the picked Brep, then reloads
            ' through the reference.
            Owner.m_value = brep.m_value
            Owner.m_ref_id = brep.m_ref_id
            Owner.LoadGeometry()
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub
      ''' <summary>
      ''' Text parsing is not supported, so this always returns False.
      ''' </summary>
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Return False
      End Function

      <DisplayName("Object ID"), Category("Reference"), Description("Object ID of referenced Brep")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property ObjectID() As String
        Get
          If Owner.IsReferencedGeometry Then Return String.Format("{0}", Owner.ReferenceID)
          Return "none"
        End Get
        Set(ByVal value As String)

          ' Only referenced geometry can be re-pointed; setting this on unreferenced geometry is
          ' ignored.
          If (Owner.IsReferencedGeometry = False) Then
            Exit Property
          Else
            Try
              ' Text that is not a valid Guid makes the constructor throw, and the edit is
              ' silently discarded.
              Dim id As New Guid(value)
              Owner.ReferenceID = id
              Owner.ClearCaches()
              Owner.LoadGeometry()
            Catch ex As Exception
              Exit Property
            End Try
          End If

        End Set
      End Property

      <Category("Topology"), Description("Number of faces")>
      Public ReadOnly Property FaceCount() As Integer
        Get
          If (Owner.Value Is Nothing) Then Return 0
          Return Owner.Value.Faces.Count
        End Get
      End Property
      <Category("Topology"), Description("Number of edges")>
      Public ReadOnly Property EdgeCount() As Integer
        Get
          If (Owner.Value Is Nothing) Then Return 0
          Return Owner.Value.Edges.Count
        End Get
      End Property
      <Category("Topology"), Description("Number of vertices")>
      Public ReadOnly Property VertexCount() As Integer
        Get
          If (Owner.Value Is Nothing) Then Return 0
          ' There is no direct count in use here, so the vertex points are duplicated and counted,
          ' which allocates an array on each read.
          Return Owner.Value.DuplicateVertices().Length
        End Get
      End Property
      <Category("Topology"), Description("Number of loops")>
      Public ReadOnly Property LoopCount() As Integer
        Get
          If (Owner.Value Is Nothing) Then Return 0
          Return Owner.Value.Loops.Count
        End Get
      End Property
      <Category("Topology"), Description("Solid (closed) Brep")>
      Public ReadOnly Property Solid() As Boolean
        Get
          If (Owner.Value Is Nothing) Then Return False
          Return Owner.Value.IsSolid
        End Get
      End Property
      <Category("Topology"), Description("Manifold Brep geometry")>
      Public ReadOnly Property Manifold() As Boolean
        Get
          If (Owner.Value Is Nothing) Then Return False
          Return Owner.Value.IsManifold
        End Get
      End Property
      <Category("Geometry"), Description("Added surface area of all faces")>
      Public ReadOnly Property Area() As String
        Get
          If (Owner.Value Is Nothing) Then Return "none"
          ' Computed on each read. For example, an area of 12.5 with unit symbol mm is shown as
          ' "12.500 mm²".
          Dim aream As AreaMassProperties = AreaMassProperties.Compute(Owner.Value)
          Return String.Format("{0:0.000} {1}²", aream.Area, GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <Category("Geometry"), Description("Volume of closed Brep")>
      Public ReadOnly Property Volume() As String
        Get
          If (Owner.Value Is Nothing) Then Return "none"
          ' Volume is only reported for solid, manifold Breps; other cases return an explanatory
          ' text instead of a number.
          If (Owner.Value.IsSolid = False) Then Return "Non-solid B-Rep"
          If (Owner.Value.IsManifold = False) Then Return "Non-manifold B-Rep"
          Dim volm As VolumeMassProperties = VolumeMassProperties.Compute(Owner.Value)
          Return String.Format("{0:0.000} {1}³", volm.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property

    End Class

#End Region

  End Class

End Namespace
