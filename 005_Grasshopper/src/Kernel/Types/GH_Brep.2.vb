' Wraps a Rhino Brep as geometric goo that either holds the brep or refers to a document object by
' ID and loads it on demand. Validity needs a brep that passes its own check. Bounding boxes also
' need valid topology, and they go through the shared BrepTightBoundingBox. Transforms and morphs
' work on duplicates, so the held brep is not changed. Previews draw wires and shaded faces.
' GetPreviewMeshes meshes the brep with default settings on each call, and rendering uses a
' material built from the hint. The nested proxy shows topology counts, solidity, area and volume.
Imports System.ComponentModel
Imports System.Drawing
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types.Transforms
Imports Grasshopper.Kernel.Utility
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Types
''' <summary>
''' Represents Brep data.
''' </summary>
Partial Public Class GH_Brep
  Inherits GH_GeometricGoo(Of Brep)
  Implements IGH_PreviewMeshData
  Implements IGH_BakeAwareData
  Implements IGH_PreviewData
  Implements IGH_RenderAwareData
  Implements IGH_GeometricGooWithObjRef

#Region "Utility functions"

  ''' <summary>
  ''' Explicit interface member that forwards to the inherited GetObjRef.
  ''' </summary>
  Private Function IGH_GeometricGooWithObjRef_GetObjRef() As Rhino.DocObjects.ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
    Return GetObjRef()
  End Function

  Public Overrides Function Duplicate() As IGH_Goo
    Return DuplicateGeometry()
  End Function

  Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
    ' DuplicateGeometry and DuplicateBrep both use the copy constructor, so the two give the same
    ' kind of copy.
    Return New GH_Brep(Me)
  End Function

  Public Function DuplicateBrep() As GH_Brep
    Return New GH_Brep(Me)
  End Function

  Public Overrides Sub ClearCaches()
    MyBase.ClearCaches()
  End Sub

#End Region

#Region "Properties"

  Public Overrides Property Value() As Brep
    Get
      Return m_value
    End Get
    Set(ByVal value As Brep)
      ' Unlike GH_TextDot, the setter stores the given brep itself without calling Duplicate, so
      ' later edits by the caller are seen by this goo.
      m_value = value
    End Set
  End Property

  ''' <summary>
  ''' True if the Brep is valid.
  ''' </summary>
  Public Overrides ReadOnly Property IsValid() As Boolean
    Get
      If (m_value Is Nothing) Then
        Return False
      End If
      Return m_value.IsValid
    End Get
  End Property

  ''' <summary>
  ''' Access to the reason why an Brep is invalid.
  ''' </summary>
  Public Overrides ReadOnly Property IsValidWhyNot As String
    Get
      If (IsValid) Then
        Return String.Empty
      End If

      ' The log is filled only when a brep exists. With no brep it stays Nothing, and Nothing is
      ' what gets returned.
      Dim log As String = Nothing
      If (m_value IsNot Nothing) Then
        m_value.IsValidWithLog(log)
      End If

      Select Case log
        ' This one log message is replaced by a shorter wording, and every other message passes
        ' through unchanged.
        Case "Brep trims have wrong orientations."
          Return "Brep trimming loop orientation is incorrect"
        Case Else
          Return log
      End Select
    End Get
  End Property

  ''' <summary>
  ''' Gets the bounding box of the Brep.
  ''' </summary>
  Public Overrides ReadOnly Property Boundingbox() As BoundingBox
    Get
      Return GetBoundingBox(New Transform(1))
    End Get
  End Property

  Public Shared Function BrepTightBoundingBox(ByVal [in] As Brep) As BoundingBox
    ' The public overload passes Nothing as the transform, which the Friend overload turns into
    ' the identity.
    Return BrepTightBoundingBox([in], Nothing)
  End Function

  Friend Shared Function BrepTightBoundingBox(ByVal [in] As Brep, ByVal xform As Transform?) As BoundingBox
    If ([in] IsNot Nothing AndAlso [in].IsValidTopology(Nothing)) Then
      ' A Nothing brep or invalid topology gives BoundingBox.Empty. GetValueOrDefault substitutes
      ' New Transform(1), the identity, when no transform is given.
      Return [in].GetBoundingBox(xform.GetValueOrDefault(New Transform(1)))
    Else
      Return BoundingBox.Empty
    End If
  End Function

  ''' <summary>
  ''' Gets the bounding box of the Brep after the provided transformation.
  ''' </summary>
  ''' <param name="xform">Transformation to apply to the Brep before evaluating bounding box.</param>
  ''' <returns>A BoundingBox object.</returns>
  Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
    ' Validity and topology are both checked before the shared helper runs, and the helper repeats
    ' the topology check.
    If Not IsValid OrElse Not Value.IsValidTopology(Nothing) Then
      Return BoundingBox.Empty
    End If
    Return BrepTightBoundingBox(m_value, xform)
  End Function

  Public Overrides ReadOnly Property TypeDescription() As String
    Get
      Return "Represents a Rhino Brep defined by a collection of faces into a B-rep object."
    End Get
  End Property
  Public Overrides ReadOnly Property TypeName() As String
    Get
      Return "Brep"
    End Get
  End Property

#End Region

#Region "Simple methods"

  ''' <summary>
  ''' Strict print function.
  ''' </summary>
  Public Overrides Function ToString() As String
    If (Not IsValid) Then
      Return "Null Brep"
    End If

    ' A valid brep that is not solid prints as "Open Brep". Only solid breps use the brep's own
    ' ToString.
    If (Not m_value.IsSolid) Then
      Return "Open Brep"
    End If

    Return m_value.ToString()
  End Function

  Public Overrides Property ReferenceID() As Guid
    Get
      Return MyBase.ReferenceID
    End Get
    Set(ByVal id As Guid)
      ' The ID is accepted only when it resolves to a Brep object whose geometry casts to Brep
      ' with valid topology. Geometry and ID are then stored together; otherwise both stay as they
      ' were.
      Dim obj As RhinoObject = RhinoDocument.LookupObject(id)

      If (obj IsNot Nothing AndAlso obj.ObjectType = ObjectType.Brep) Then
        Dim brp As Brep = TryCast(obj.Geometry, Brep)
        If (brp IsNot Nothing AndAlso brp.IsValidTopology(Nothing)) Then
          m_value = brp
          MyBase.ReferenceID = id
        End If
      End If
    End Set
  End Property

  Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
    Get
      Return IsValid
    End Get
  End Property

  Public Overrides Function LoadGeometry() As Boolean
    Return LoadGeometry(RhinoDocument)
  End Function

  Public Overrides Function LoadGeometry(ByVal doc As Rhino.RhinoDoc) As Boolean
    ' A brep that is already held and valid skips the lookup, so ReferenceID is not resolved
    ' again.
    If (IsValid) Then
      Return True
    End If

    ' Each failed step (no object, wrong object type, geometry that is not a Brep, invalid
    ' topology) returns False and leaves m_value unchanged. The final result is IsValid, so a
    ' loaded brep can still report False.
    Dim obj As RhinoObject = doc.Objects.FindId(ReferenceID)
    If (obj Is Nothing) Then
      Return False
    End If

    If (obj.ObjectType <> ObjectType.Brep) Then
      Return False
    End If

    Dim brp As Brep = TryCast(obj.Geometry, Brep)
    If (brp Is Nothing) Then
      Return False
    End If
    If (Not brp.IsValidTopology(Nothing)) Then
      Return False
    End If

    m_value = brp
    Return IsValid
  End Function

#End Region

#Region "Transformation methods"

  ''' <summary>
  ''' Transforms the geometry any way you like.
  ''' </summary>
  Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
    If (Not IsValid) Then
      Return Nothing
    End If

    ' The duplicate is made first, so the transform never touches the held brep. The result of
    ' Transform is not checked.
    Dim newBrep As Brep = m_value.Duplicate()
    Dim bRc As Boolean = newBrep.Transform(xform)

    Return New GH_Brep(newBrep)
  End Function
  Public Overrides Function Morph(xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo
    If (Not IsValid) Then
      Return Nothing
    End If
    ' The morph is applied to the brep of a duplicated goo, and the result is wrapped in a new
    ' GH_Brep.
    Dim xBrep As Rhino.Geometry.Brep = DuplicateBrep().Value
    xmorph.Morph(xBrep)
    Return New GH_Brep(xBrep)
  End Function

#End Region

#Region "Casting methods"

  ''' <summary>
  ''' Attempts to convert a given object to this class.
  ''' </summary>
  Public Overrides Function CastFrom(ByVal source As Object) As Boolean
    If (source Is Nothing) Then
      Return False
    End If

    ' The conversion target is m_value itself. A Warning_HandlerFailed result still counts as
    ' success.
    Select Case GH_Convert.CommonCastFrom(source, m_value)
      Case GH_CastResult.Success, GH_CastResult.Warning_HandlerFailed
        Return True
      Case Else
        Return False
    End Select
  End Function

  ''' <summary>
  ''' Attempts to convert this object to a given type.
  ''' </summary>
  Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
    ' Casting starts from the wrapped brep, so targets are whatever GH_Convert can make from a
    ' Brep.
    If (GH_Convert.CommonCastTo(Value, target)) Then
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Gets the Brep that represents this value in scripts.
  ''' </summary>
  Public Overrides Function ScriptVariable() As Object
    Return Me.Value
  End Function

#End Region

#Region "IO functions"

  ''' <summary>
  ''' Writes the Brep to a GH_IO.Serialization.GH_IWriter object.
  ''' </summary>
  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    If (Not MyBase.Write(writer)) Then
      Return False
    End If

    ' Base data comes first, then the goo as a byte array under "Data". Read expects the same
    ' order and key.
    Dim bRc As Boolean = writer.SetByteArray("Data", GH_Convert.ToByteArray(Me))

    Return bRc
  End Function

  ''' <summary>
  ''' Reads the Brep from a GH_IO.Serialization.GH_IReader object.
  ''' </summary>
  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    If (Not MyBase.Read(reader)) Then
      Return False
    End If
    Dim RH_bytes As Byte() = Nothing
    Dim bRc As Boolean = reader.GetByteArray("Data", RH_bytes)
    ' A missing "Data" entry returns False and leaves the brep in place.
    If (bRc) Then
      GH_Convert.FromByteArray(RH_bytes, Me)
    End If

    Return bRc
  End Function

#End Region

#Region "Drawing methods"

  Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
    ' With no brep there is nothing to bake. Success also requires a non-empty id from AddBrep.
    If (m_value Is Nothing) Then
      Return False
    End If
    obj_guid = doc.Objects.AddBrep(m_value, att)
    Return obj_guid <> Guid.Empty
  End Function

  Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
    Get
      Return Boundingbox
    End Get
  End Property
  ''' <summary>
  ''' Custom preview/render implementation.
  ''' </summary>
  Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
    If (Not IsValid) Then
      Return
    End If
    ' Wires use the preview colour from args, while shading below uses the material carried by the
    ' mesh args.
    args.Pipeline.DrawBrepWires(Me.m_value, args.Color)
  End Sub

  Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    If (Not IsValid) Then
      Return
    End If
    Dim mc As Rhino.Display.DisplayMaterial = args.Material
    args.Pipeline.DrawBrepShaded(Me.m_value, mc)
  End Sub

  Public Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
    If (Not IsValid) Then
      ' New Mesh(-1) {} is a zero-length array, so invalid goo yields no meshes rather than
      ' Nothing.
      Return New Mesh(-1) {}
    End If

    ' Meshes are built with default MeshingParameters on every call and are not cached, which is
    ' why DestroyPreviewMeshes has nothing to release.
    Dim settings As MeshingParameters = New MeshingParameters()
    Dim rc_mesh As Mesh() = Mesh.CreateFromBrep(m_value, settings)
    Return rc_mesh
  End Function

  Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
  End Sub

  Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As Rhino.Render.RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
    If IsValid Then
      ' A supplied render material is simulated into a display material, and a default
      ' DisplayMaterial is used otherwise.
      Dim mat As Rhino.Display.DisplayMaterial = If(materialHint IsNot Nothing, New Rhino.Display.DisplayMaterial(materialHint.SimulateMaterial(True)), New Rhino.Display.DisplayMaterial())
      args.Pipeline.DrawBrepShaded(Me.m_value, mat)
    End If
  End Sub
#End Region

#Region "IGH_Goo proxy methods"

  Public Overrides Function EmitProxy() As IGH_GooProxy
    Return New GH_BrepProxy(Me)
  End Function

  Partial Public Class GH_BrepProxy
    Inherits GH_GooProxy(Of GH_Brep)

    Public Overrides Sub Construct()

    End Sub

    Public Overrides Function FromString([in] As String) As Boolean
      ' Defers entirely to the base, so no brep text format is parsed here.
      Return MyBase.FromString([in])
    End Function

    <Description("Object ID of referenced Brep")>
    <Category("Reference")>
    <DisplayName("Object ID")>
    <RefreshProperties(RefreshProperties.All)>
    Public Property ObjectID As String
      Get
        Return Owner.ReferenceID.ToString()
      End Get
      Set(value As String)
        Dim id As Guid
        If Guid.TryParse(value, id) Then
          Owner.ReferenceID = id
        End If
      End Set
    End Property

    <Description("Number of faces")>
    <Category("Topology")>
    Public ReadOnly Property FaceCount As Integer
      Get
        ' The topology counts are read straight from the brep's face, edge, vertex and loop
        ' collections.
        Return Owner.Value.Faces.Count
      End Get
    End Property

    <Description("Number of edges")>
    <Category("Topology")>
    Public ReadOnly Property EdgeCount As Integer
      Get
        Return Owner.Value.Edges.Count
      End Get
    End Property

    <Description("Number of vertices")>
    <Category("Topology")>
    Public ReadOnly Property VertexCount As Integer
      Get
        Return Owner.Value.Vertices.Count
      End Get
    End Property

    <Description("Number of loops")>
    <Category("Topology")>
    Public ReadOnly Property LoopCount As Integer
      Get
        Return Owner.Value.Loops.Count
      End Get
    End Property

    <Description("Solid (closed) Brep")>
    <Category("Topology")>
    Public ReadOnly Property Solid As Boolean
      Get
        Return Owner.Value.IsSolid
      End Get
    End Property

    <Description("Manifold Brep geometry")>
    <Category("Topology")>
    Public ReadOnly Property Manifold As Boolean
      Get
        Return Owner.Value.IsManifold
      End Get
    End Property

    <Description("Added surface area of all faces")>
    <Category("Geometry")>
    Public ReadOnly Property Area As String
      Get
        ' Area is the summed area of all faces, formatted with the default ToString.
        Return Owner.Value.GetArea().ToString()
      End Get
    End Property

    <Description("Volume of closed Brep")>
    <Category("Geometry")>
    Public ReadOnly Property Volume As String
      Get
        ' Volume mass properties are computed on every read. When they cannot be computed, an
        ' empty string is shown.
        Dim mp As VolumeMassProperties = VolumeMassProperties.Compute(Owner.Value)

        If (mp Is Nothing) Then
          Return ""
        End If

        Return mp.Volume.ToString()
      End Get
    End Property
  End Class

#End Region

End Class
End Namespace
