Imports System.ComponentModel
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Goo wrapper for Rhino.Geometry.Mesh, either embedded or referenced from the document.
  ''' </summary>
  Public Class GH_Mesh
    Inherits GH_GeometricGoo(Of Mesh)
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData
    Implements IGH_PreviewMeshData

    ''' <summary>
    ''' Id of a document object this mesh refers to. It stays Guid.Empty for goo built from a Mesh
    ''' object. CastFrom clears it when a plain mesh is converted in, and Transform and Morph return
    ''' copies without it.
    ''' </summary>
    Private m_ref_id As Guid = Guid.Empty

#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(mesh As Mesh)
      MyBase.New(mesh)
    End Sub
    ''' <summary>
    ''' Only the reference id is stored. m_value stays Nothing until LoadGeometry fetches a copy
    ''' from a document.
    ''' </summary>
    Public Sub New(id As Guid)
      m_ref_id = id
    End Sub
    ''' <summary>
    ''' The mesh is deep-copied with DuplicateMesh, so editing the copy never changes the source. A
    ''' source without a mesh gives a copy without one but with the same reference id.
    ''' </summary>
    Public Sub New(other As GH_Mesh)
      If other Is Nothing Then Throw New ArgumentNullException(NameOf(other))
      m_ref_id = other.m_ref_id
      If other.m_value IsNot Nothing Then m_value = other.m_value.DuplicateMesh()
    End Sub
#End Region

#Region "Methods"
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateMesh()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateMesh()
    End Function
    Public Function DuplicateMesh() As GH_Mesh
      Return New GH_Mesh(Me)
    End Function
    ''' <summary>
    ''' Nothing is cached in this class, so there is nothing to clear.
    ''' </summary>
    Public Overrides Sub ClearCaches()
    End Sub
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return m_value IsNot Nothing AndAlso m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If m_value Is Nothing Then Return "No mesh"
        Return GH_Format.FormatMeshValidity(m_value, "Mesh")
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If m_value Is Nothing Then Return BoundingBox.Empty
        ' Passing True asks Rhino for an accurate box rather than a quick estimate.
        Return m_value.GetBoundingBox(True)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If m_value Is Nothing Then Return BoundingBox.Empty
      Return m_value.GetBoundingBox(xform)
    End Function
    Public Overrides Function ToString() As String
      Return GH_Format.FormatMesh(Me)
    End Function
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A polygon mesh"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Mesh"
      End Get
    End Property

    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_id
      End Get
      Set(value As Guid)
        m_ref_id = value
      End Set
    End Property
    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return m_value IsNot Nothing
      End Get
    End Property
    Public Overrides Function LoadGeometry() As Boolean
      Return LoadGeometry(Rhino.RhinoDoc.ActiveDoc)
    End Function
    ''' <summary>
    ''' When IsReferencedGeometry is False or doc is Nothing, it only reports whether a mesh is
    ''' already held. Otherwise it looks up the object by id and copies its geometry. A missing
    ''' object or non-mesh geometry returns False and leaves any existing mesh in place.
    ''' </summary>
    Public Overrides Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean
      If Not IsReferencedGeometry OrElse doc Is Nothing Then Return IsGeometryLoaded
      Dim obj As Rhino.DocObjects.RhinoObject = doc.Objects.FindId(m_ref_id)
      If obj Is Nothing Then Return False
      Dim mesh As Mesh = TryCast(obj.Geometry, Mesh)
      If mesh Is Nothing Then Return False
      m_value = mesh.DuplicateMesh()
      Return True
    End Function

    ''' <summary>
    ''' The held mesh is copied before transforming, so this goo stays unchanged. The result is a
    ''' new embedded goo with no reference id, or Nothing when there is no mesh.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If m_value Is Nothing Then Return Nothing
      Dim mesh As Mesh = m_value.DuplicateMesh()
      mesh.Transform(xform)
      Return New GH_Mesh(mesh)
    End Function
    ''' <summary>
    ''' Works like Transform, with the space morph applied to a copy.
    ''' </summary>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If m_value Is Nothing Then Return Nothing
      Dim mesh As Mesh = m_value.DuplicateMesh()
      xmorph.Morph(mesh)
      Return New GH_Mesh(mesh)
    End Function
#End Region

#Region "Casting"
    ''' <summary>
    ''' target starts as this instance and goes to the primary conversion first. Only if that fails
    ''' is a general mesh conversion tried, and its result is embedded with the reference id
    ''' cleared.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Dim target As GH_Mesh = Me
      If GH_Convert.ToGHMesh_Primary(source, target) Then Return True
      Dim mesh As Mesh = Nothing
      If GH_Convert.ToMesh(source, mesh, GH_Conversion.Both) Then
        m_value = mesh
        m_ref_id = Guid.Empty
        Return True
      End If
      Return False
    End Function
    ''' <summary>
    ''' Hands out a duplicate so the caller can edit the Mesh without altering this goo. When no
    ''' mesh is held, every cast fails.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If m_value Is Nothing Then Return False
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_mesh) Then
        Dim rc As Object = m_value.DuplicateMesh()
        target = DirectCast(rc, T)
        Return True
      End If
      Return False
    End Function
    Public Overrides Function ScriptVariable() As Object
      If m_value Is Nothing Then Return Nothing
      Return m_value.DuplicateMesh()
    End Function
#End Region

#Region "I/O"
    ''' <summary>
    ''' RefID is written even when it is Guid.Empty, and the mesh goes through the shared
    ''' common-object writer. Read expects both under the same keys.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetGuid("RefID", m_ref_id)
      GH_Convert.WriteCommonObject(Of Mesh)(writer, m_value)
      Return True
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Data without a RefID entry loads as unreferenced.
      If Not reader.TryGetGuid("RefID", m_ref_id) Then m_ref_id = Guid.Empty
      GH_Convert.ReadCommonObject(Of Mesh)(reader, m_value)
      Return True
    End Function
#End Region

#Region "Interfaces"
    ''' <summary>
    ''' Returns True whenever a mesh is held, and passes back whatever id AddMesh gives.
    ''' </summary>
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If m_value Is Nothing Then Return False
      obj_guid = doc.Objects.AddMesh(m_value, att)
      Return True
    End Function
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If m_value Is Nothing Then Return
      ' A fully transparent colour (alpha 0) skips drawing the wires.
      If args.Color.A > 0 Then args.Pipeline.DrawMeshWires(m_value, args.Color)
    End Sub
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If m_value Is Nothing Then Return
      args.Pipeline.DrawMeshShaded(m_value, args.Material)
    End Sub
    ''' <summary>
    ''' The held mesh itself is returned, not a copy, so edits made by the caller reach this goo.
    ''' </summary>
    Public Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      If m_value Is Nothing Then Return Array.Empty(Of Mesh)
      Return {m_value}
    End Function
    ''' <summary>
    ''' Empty because GetPreviewMeshes creates nothing that needs releasing.
    ''' </summary>
    Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
    End Sub
#End Region

#Region "Proxy"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function
    Private Class GH_Proxy
      Inherits GH_GooProxy(Of GH_Mesh)
      Public Sub New(owner As GH_Mesh)
        MyBase.New(owner)
      End Sub
      <Category("Topology"), Description("Number of vertices in the mesh")>
      Public ReadOnly Property VertexCount As Integer
        Get
          ' Both counts read 0 when no mesh is held, rather than throwing.
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Vertices.Count
        End Get
      End Property
      <Category("Topology"), Description("Number of faces in the mesh")>
      Public ReadOnly Property FaceCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Faces.Count
        End Get
      End Property
    End Class
#End Region
  End Class

End Namespace
