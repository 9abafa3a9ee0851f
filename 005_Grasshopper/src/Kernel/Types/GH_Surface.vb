' Wraps a single-face Rhino Brep as Grasshopper surface data, which can be tied to an object in a
' Rhino document through a reference GUID and an ObjRef. Geometry arrives through the
' constructors, the Value setter, casting, reading, or loading from the referenced document
' object. Edge-curve wires, preview and render meshes, and a table of point-on-face results are
' built on demand and cached next to the Brep. ClearCaches and the Value setter discard these
' caches, while Transform carries the wires and meshes along with the geometry. A nested proxy
' shows reference, topology and measurement properties in a property editor and lets the user pick
' a surface interactively.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports Grasshopper.Getters
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render
Imports RhinoB = Rhino.Geometry
Imports RhinoC = Rhino.Geometry
Imports RhinoO = Rhino.DocObjects

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Define a wrapper class for Rhino Surface Geometry.
  ''' </summary>
  Public Class GH_Surface
    Inherits GH_GeometricGoo(Of RhinoB.Brep)
    Implements IGH_PreviewMeshData

    Implements IGH_BakeAwareData
    Implements IGH_PreviewData


    Implements IGH_RenderAwareData
    Implements IGH_GeometricGooWithObjRef

    ''' <summary>
    ''' GUID of the referenced document object, or Guid.Empty when this value is not a reference;
    ''' the ReferenceID property reads and writes it.
    ''' </summary>
    Protected m_ref_guid As Guid
    ''' <summary>
    ''' Edge curves used for wire previews, built on first draw; an empty array means there is
    ''' nothing to draw, while Nothing means the curves have not been built yet.
    ''' </summary>
    Private m_wires As Curve()
    ''' <summary>
    ''' Cached shading or render meshes, merged into at most one mesh; an empty array means a build
    ''' was attempted, and Nothing means it has not been.
    ''' </summary>
    Private m_meshes As RhinoC.Mesh()
    ''' <summary>
    ''' ObjRef used to load geometry from a document; this instance owns it and disposes it when it
    ''' is replaced or when ReferenceID moves to another object.
    ''' </summary>
    Private m_objref As ObjRef

#Region " UV lookup "

    ''' <summary>
    ''' Key for the IsPointOnFace lookup table, holding the exact (u, v) parameter pair that was
    ''' queried.
    ''' </summary>
    Private Structure uv
      Implements IComparable(Of uv)

      Sub New(nu As Double, nv As Double)
        u = nu
        v = nv
      End Sub

      Public u As Double
      Public v As Double

      ''' <summary>
      ''' Orders keys by u first and by v only when u ties, giving the total order that
      ''' SortedDictionary needs. For example, (0.2, 0.9) sorts before (0.3, 0.1), and (0.3, 0.1)
      ''' sorts before (0.3, 0.5).
      ''' </summary>
      Public Function CompareTo(other As uv) As Integer Implements IComparable(Of uv).CompareTo

        Dim comparison As Integer = u.CompareTo(other.u)
        If comparison = 0 Then
          comparison = v.CompareTo(other.v)
        End If

        Return comparison

      End Function

    End Structure

    ''' <summary>
    ''' Holds results of IsPointOnFace. Entries are removed by the Value setter and by ClearCaches,
    ''' which Load, Morph, Untrim, Read and CastFrom call.
    ''' </summary>
    Private m_UV_LUT As SortedDictionary(Of uv, Boolean) = New SortedDictionary(Of uv, Boolean)

#End Region

#Region "constructors"

    ''' <summary>
    ''' Default constructor without any initial values.
    ''' This will not set a value, ReferenceID will be Guid.Empty.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Create a new GH_Surface from a Rhino Surface Geometry.
    ''' This constructor will NOT set ReferenceID.
    ''' </summary>
    ''' <param name="srf">Rhino Surface.</param>
    Public Sub New(srf As RhinoC.Surface)
      ' Converts the surface to a Brep, so an untrimmed surface becomes a one-face Brep; a Nothing
      ' argument fails on this call.
      MyBase.New(srf.ToBrep())
      'Do not set m_objref, we have no idea whence this surface came.
    End Sub

    ''' <summary>
    ''' Create a new GH_Surface from a Rhino Single Face Brep.
    ''' This constructor will NOT set ReferenceID.
    ''' </summary>
    ''' <param name="brep">Rhino Single Face Brep.</param>
    Public Sub New(brep As RhinoB.Brep)
      ' Writes the field directly, so the Value setter's checks are skipped. A Brep with zero
      ' faces or with more than one face is silently ignored and leaves Value as Nothing, whereas
      ' the setter would accept a zero-face Brep.
      If brep IsNot Nothing Then
        If brep.Faces.Count = 1 Then
          m_value = brep
        End If
      End If
    End Sub

    ''' <summary>
    ''' Create a new GH_Surface with a reference to a Surface Geometry object in a Rhino.DB.
    ''' This constructor WILL NOT set Value.
    ''' </summary>
    ''' <param name="id">GUID of the object in a Rhino.DB.</param>
    Public Sub New(id As Guid)
      m_ref_guid = id
    End Sub

    ''' <summary>
    ''' Create a new GH_Surface that is a duplicate of another.
    ''' </summary>
    ''' <param name="other">Surface to duplicate.</param>
    Public Sub New(other As GH_Surface)
      If other Is Nothing Then Throw New ArgumentNullException("other")
      Me.ReferenceID = other.ReferenceID
      ' Copies every cache so the duplicate can be transformed or disposed without touching this
      ' instance's ObjRef, Brep, curves or meshes.
      If other.m_objref IsNot Nothing Then m_objref = New ObjRef(other.m_objref)
      If other.m_value IsNot Nothing Then m_value = other.m_value.DuplicateBrep()
      If other.m_wires IsNot Nothing Then
        ' Clone only copies the array, so each element is then replaced with its own
        ' DuplicateShallow result; without this, both instances would share the same curve
        ' objects.
        m_wires = CType(other.m_wires.Clone(), RhinoC.Curve())
        For i As Integer = 0 To m_wires.Length - 1
          m_wires(i) = DirectCast(m_wires(i).DuplicateShallow(), RhinoC.Curve)
        Next
      End If
      If other.m_meshes IsNot Nothing Then
        m_meshes = CType(other.m_meshes.Clone(), RhinoC.Mesh())
        For i As Integer = 0 To m_meshes.Length - 1
          m_meshes(i) = DirectCast(m_meshes(i).DuplicateShallow(), RhinoC.Mesh)
        Next
      End If
    End Sub

    ''' <summary>
    ''' Create a reference instance, pointing to a Rhino surface in a document.
    ''' This constructor will NOT set Value.
    ''' </summary>
    ''' <param name="objectReference">ObjRef instance.</param>
    Friend Sub New(objectReference As RhinoO.ObjRef)
      ' Keeps only the document and object ID of the given reference, so the new ObjRef belongs to
      ' this instance and not to the caller.
      Me.m_ref_guid = objectReference.ObjectId
      Me.m_objref = New RhinoO.ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub

    ''' <summary>
    ''' Returns a new ObjRef on every call, so the caller must dispose it, as CreatePreviewMeshes
    ''' does with Using. When only an ID is known, the ObjRef has no document.
    ''' </summary>
    Private Function GetObjRef() As RhinoO.ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If m_objref IsNot Nothing Then
        Return New RhinoO.ObjRef(m_objref)
      End If

      If ReferenceID <> Guid.Empty Then
        Return New RhinoO.ObjRef(Nothing, ReferenceID)
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Both duplicate overrides go through the copy constructor, so every cache and the reference
    ''' are copied as well.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateSurface()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateSurface()
    End Function
    Public Function DuplicateSurface() As GH_Surface
      Return New GH_Surface(Me)
    End Function

#End Region

#Region "properties"

    ''' <summary>
    ''' Gets the bounding box of the data. This should be in world coordinates.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox As RhinoC.BoundingBox
      Get
        If m_value Is Nothing Then Return RhinoC.BoundingBox.Empty
        ' Uses the tight Brep box from GH_Brep; ClippingBox uses the faster, looser box instead.
        Return GH_Brep.BrepTightBoundingBox(m_value)
      End Get
    End Property

    ''' <summary>
    ''' Loaded Geometry bounding box.
    ''' </summary>
    Public Overrides Function GetBoundingBox(xform As RhinoC.Transform) As RhinoC.BoundingBox
      If m_value Is Nothing Then Return RhinoC.BoundingBox.Empty
      Return GH_Brep.BrepTightBoundingBox(m_value, xform)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If m_value Is Nothing Then Return False
        Return m_value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        ' Hands the possibly-Nothing Brep to the shared formatter with the label "Surface".
        Return GH_Format.FormatBrepValidity(m_value, "Surface")
      End Get
    End Property

    Public ReadOnly Property Face As RhinoB.BrepFace
      Get
        ' Gives Nothing for a missing value or a zero-face Brep, so callers such as Untrim and the
        ' proxy must handle Nothing.
        If (m_value Is Nothing) OrElse (m_value.Faces.Count <> 1) Then Return Nothing
        Return m_value.Faces(0)
      End Get
    End Property

    Public Overloads Overrides Property value As RhinoB.Brep
      Get
        Return m_value
      End Get
      Set(input As RhinoB.Brep)
        If input IsNot Nothing Then
          ' Zero-face and single-face Breps are accepted; only more than one face throws, and the
          ' old value is kept.
          If input.Faces.Count > 1 Then Throw New InvalidOperationException("GH_Surface cannot handle Breps with more than 1 face")
        End If
        m_value = input
        ' Clears every cache derived from the old geometry so that stale wires, meshes or
        ' point-on-face answers are never reused.
        m_meshes = Nothing
        m_wires = Nothing
        m_UV_LUT.Clear()
      End Set
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatSurface(Me)
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "3D Surface with trims"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Surface"
      End Get
    End Property

    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_guid
      End Get
      Set(ref_id As Guid)
        ' The ObjRef is kept only while it still points at the same object. On any other ID it is
        ' disposed, so LoadGeometry() falls back to loading by ID through the base class.
        m_ref_guid = ref_id
        If m_objref IsNot Nothing Then
          If m_objref.ObjectId <> m_ref_guid Then
            m_objref.Dispose()
            m_objref = Nothing
          End If
        End If
      End Set
    End Property

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return m_value IsNot Nothing
      End Get
    End Property

#End Region

#Region "methods"

#Region "Loading"

    Public Overrides Function LoadGeometry() As Boolean
      ' Prefers the stored ObjRef when it carries a document; otherwise the base class resolves
      ' ReferenceID.
      Dim doc = If(m_objref IsNot Nothing, m_objref.Document, Nothing)
      Return If(doc IsNot Nothing, LoadGeometry(m_objref), MyBase.LoadGeometry())
    End Function

    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' Non-referenced values are left unchanged; the result still reports whether any geometry is
      ' loaded, including a value that was loaded earlier.
      If IsReferencedGeometry Then LoadGeometry(New ObjRef(doc, ReferenceID))
      Return IsGeometryLoaded
    End Function

    Private Overloads Function LoadGeometry(objectRef As ObjRef) As Boolean
      ' Clears stale caches before the new geometry is read.
      ClearCaches()
      ' LoadGeometry() passes m_objref itself, and disposing it here would destroy the reference
      ' about to be used. A different ObjRef takes over ownership, and the old one is disposed.
      If Not Object.ReferenceEquals(objectRef, m_objref) Then
        If m_objref IsNot Nothing Then
          m_objref.Dispose()
        End If
        m_objref = objectRef
      End If

      Dim rhObject = objectRef.Object()
      If rhObject Is Nothing Then Return False
      If rhObject.ObjectType = RhinoO.ObjectType.Brep Then
        Dim brep = CType(rhObject.Geometry, RhinoB.Brep)
        ' Multi-face Breps are rejected and leave m_value as it was. Accepted Breps are duplicated
        ' so that later transforms do not change the document object.
        If brep.Faces.Count <> 1 Then Return False
        m_value = brep.DuplicateBrep()
        Return True
      ElseIf rhObject.ObjectType = RhinoO.ObjectType.Extrusion Then
        ' Extrusions are converted to Breps, which may yield several faces, for example when caps
        ' are present; such results are disposed and the load fails with the value cleared.
        m_value = CType(rhObject.Geometry, RhinoB.Extrusion).ToBrep(False)
        If m_value.Faces.Count <> 1 Then
          m_value.Dispose()
          m_value = Nothing
          Return False
        End If
        Return True
      End If
      Return False
    End Function

#End Region

#Region "casting"

    ''' <summary>
    ''' Base caches go first, then the UV table, the wires and the meshes; the wires and meshes are
    ''' disposed as well as dropped.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      m_UV_LUT.Clear()
      DestroyPreviewWires()
      DestroyPreviewMeshes()
    End Sub

#End Region

#Region " Transform "

    Public Overrides Function Transform(xform As RhinoC.Transform) As IGH_GeometricGoo
      ' Returns Nothing without transforming when the value is missing or invalid; otherwise the
      ' instance is changed in place and returned.
      If Not IsValid Then Return Nothing

      ' The similarity type decides two things: whether the Brep must first be made deformable,
      ' and whether orientation must be restored after a mirror.
      Dim x = xform.SimilarityType

      If x = RhinoC.TransformSimilarityType.NotSimilarity Then
        ' A non-similarity transform, such as a non-uniform scale or a shear, needs deformable
        ' (NURBS) geometry, so the Brep is converted before it is transformed.
        If Not m_value.IsDeformable Then m_value.MakeDeformable()
      End If

      m_value.Transform(xform)
      If x = RhinoC.TransformSimilarityType.OrientationReversing Then
        ' A mirror reverses orientation, and flipping the Brep restores the normals to their
        ' previous sense.
        m_value.Flip()
      End If

      ' The cached wires and meshes are transformed along with the Brep, so they are not rebuilt;
      ' this is why only the base caches are cleared below.
      If m_wires IsNot Nothing Then
        For Each xC As RhinoC.Curve In m_wires
          xC.Transform(xform)
        Next
      End If

      If m_meshes IsNot Nothing Then
        For Each xmesh As RhinoC.Mesh In m_meshes
          xmesh.Transform(xform)
          If x = RhinoC.TransformSimilarityType.OrientationReversing Then
            ' Flips the vertex and face normals of each mesh without reversing face orientation,
            ' which matches the Brep flip after a mirror.
            xmesh.Flip(True, True, False)
          End If
        Next
      End If

      ' The changed geometry no longer matches the document object, so the reference is dropped.
      ReferenceID = Guid.Empty
      MyBase.ClearCaches()
      Return Me
    End Function

#End Region

#Region " Morph "

    Public Overrides Function Morph(xmorph As RhinoC.SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      ' A space morph needs deformable geometry. The caches cannot be morphed, so they are fully
      ' cleared below.
      If Not m_value.IsDeformable Then m_value.MakeDeformable()
      xmorph.Morph(m_value)
      ReferenceID = Guid.Empty
      ClearCaches()
      Return Me
    End Function

#End Region

#Region " Untrim "

    ''' <summary>
    ''' Strip all trims off this face.
    ''' </summary>
    Public Function Untrim() As Boolean
      Dim brepFace = Me.Face
      ' Only trimmed faces are rebuilt. The underlying surface is duplicated and turned into a new
      ' one-face Brep without trims.
      If (brepFace IsNot Nothing) AndAlso (Not brepFace.IsSurface) Then
        m_value = brepFace.DuplicateSurface.ToBrep

        ' The untrimmed surface has the surface's own orientation, so a face that was reversed is
        ' flipped again to keep its normals.
        If brepFace.OrientationIsReversed Then m_value.Flip()
      End If

      ' The reference and caches are cleared even when nothing was trimmed. The result is False
      ' when the value is missing or has no faces.
      ReferenceID = Guid.Empty
      ClearCaches()
      Return Me.Face IsNot Nothing
    End Function

#End Region

#Region " UV Support "

    ''' <summary>
    ''' Looks up the table first; on a miss, it asks the face and stores the answer. Keys compare
    ''' exactly, so (0.5, 0.5) and (0.5000001, 0.5) are separate entries.
    ''' </summary>
    Public Function IsPointOnFace(u As Double, v As Double) As Boolean
      If (m_value Is Nothing) Then Return False

      'Speedup: look for uv value in LUT first
      Dim key As New uv(u, v)
      Dim result As Boolean
      If (m_UV_LUT.TryGetValue(key, result)) Then Return result

      'nope: determine result and put it in LUT for next time
      result = (m_value.Faces(0).IsPointOnFace(u, v) <> 0)
      m_UV_LUT.Add(key, result)
      Return result
    End Function

    ''' <summary>
    ''' Checks only the untrimmed parameter rectangle of the face, so points inside trimmed-away
    ''' regions still return True.
    ''' </summary>
    Public Function IsPointOnDomain(u As Double, v As Double) As Boolean
      If (m_value Is Nothing) Then Return False

      ' A simple bounding box implementation

      Dim domU As Interval = m_value.Faces(0).Domain(0)
      Dim domV As Interval = m_value.Faces(0).Domain(1)

      ' Widens each bound by 1e-10. With a u domain of [0, 1], u = 1.00000000005 passes, while u =
      ' 1.000001 fails.
      Const tol As Double = 1.0E-10

      If (domU.Min - tol > u) Then Return False
      If (domU.Max + tol < u) Then Return False
      If (domV.Min - tol > v) Then Return False
      If (domV.Max + tol < v) Then Return False

      Return True

    End Function

#End Region

#Region " I/O "

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Stores the reference ID and the Brep side by side, so Read can restore both.
      writer.SetGuid("RefID", Me.ReferenceID)
      GH_Convert.WriteCommonObject(writer, m_value)

      Return True
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ClearCaches()
      ' An archive without "RefID" reads as Guid.Empty, which makes the value non-referenced.
      If Not reader.TryGetGuid("RefID", Me.ReferenceID) Then Me.ReferenceID = Guid.Empty
      GH_Convert.ReadCommonObject(reader, m_value)
      Return True
    End Function

    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If (m_value Is Nothing) Then Return False
      ' Adds the Brep itself, not a copy, and returns the new object's ID through obj_guid.
      obj_guid = doc.Objects.AddBrep(m_value, att)
      Return True
    End Function

#End Region

#Region " IGH_PreviewData "

    ''' <summary>
    ''' Ensures that preview wires are created.
    ''' </summary>
    Private Function CreatePreviewWires() As Boolean
      If m_value Is Nothing Then Return False

      ' The wires are built only once; an empty array is stored when no edges come back, so later
      ' draws do not try again.
      If m_wires Is Nothing Then
        'Curves are duplicated from faces. This is necessary because faces 
        'can have brep edges set that are outside the face trim region.
        m_wires = m_value.DuplicateEdgeCurves()
        If m_wires Is Nothing Then m_wires = Array.Empty(Of RhinoC.Curve)
      End If
      Return m_wires.Length > 0
    End Function

    Private Function CreatePreviewMeshes(meshType As RhinoC.MeshType, parameters As RhinoC.MeshingParameters) As Boolean
      If Not IsGeometryLoaded Then Return False

      If m_meshes Is Nothing Then
        ' An empty array is stored first, so a failed or skipped build is not retried until
        ' DestroyPreviewMeshes or ClearCaches resets the field to Nothing.
        m_meshes = Array.Empty(Of RhinoC.Mesh)
        ' Early out - parameters is null to say "render meshes, no meshing parameters given, so
        ' don't need to do anything"
        If parameters Is Nothing Then Return False

        ' For referenced geometry, the document object's meshes of the requested type are used,
        ' and they are created only when it has none.
        If IsReferencedGeometry Then
          Using obj_ref As ObjRef = GetObjRef()
            Dim rh_object As RhinoO.RhinoObject = obj_ref.Object()
            If rh_object IsNot Nothing Then
              If rh_object.MeshCount(meshType, parameters) = 0 Then
                If rh_object.CreateMeshes(meshType, parameters, False) = 0 Then
                  Return False
                End If
              End If
              m_meshes = rh_object.GetMeshes(meshType)
            End If
          End Using
        End If

        ' Falls back to meshing the Brep directly when the document gave no meshes or there is no
        ' reference.
        If m_meshes.Length = 0 Then
          m_meshes = RhinoC.Mesh.CreateFromBrep(m_value, parameters)
          If m_meshes Is Nothing Then m_meshes = Array.Empty(Of RhinoC.Mesh)
        End If

        ' Several meshes are merged into one, so the cache always holds zero or one mesh.
        If m_meshes.Length > 1 Then
          ' this shouldn't happen for obj ref meshes... but it can happen
          ' for immediate mode meshes
          Dim singleMesh As New RhinoC.Mesh
          singleMesh.Append(m_meshes)
          m_meshes = New RhinoC.Mesh() {singleMesh}
        End If
      End If

      ' Succeeds only when a cached mesh has at least one face, so an empty or faceless result
      ' draws nothing.
      Return m_meshes.Any(Function(x) x.Faces.Count > 0)
    End Function

    Public ReadOnly Property ClippingBox As RhinoC.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        If Not IsGeometryLoaded Then Return RhinoC.BoundingBox.Empty
        ' Uses the fast, non-tight box, which is enough for view clipping.
        Return m_value.GetBoundingBox(False)
      End Get
    End Property

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Not IsGeometryLoaded Then Return
      Dim wirePen As DisplayPen = args.SurfacePen 'Isocurves and trimmings are drawn with surface wire pen
      ' A zero-thickness pen means wires are hidden, so the edge curves are not even built.
      If wirePen.Thickness = 0 Then Return
      If CreatePreviewWires() Then
        For Each c As RhinoC.Curve In m_wires
          args.Pipeline.DrawCurve(c, wirePen)
        Next
      End If
    End Sub

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If Not args.Pipeline.SupportsShading Then Return
      ' Use higher quality document preview meshes for now if we're told to use custom preview meshes
      If IsReferencedGeometry OrElse args.Document?.PreviewMeshType = GH_PreviewMesh.Document Then
        args.Pipeline.DrawBrepShaded(m_value, args.Material)
      Else
        If CreatePreviewMeshes(RhinoC.MeshType.Preview, args.MeshingParameters) Then
          For Each c As RhinoC.Mesh In m_meshes
            args.Pipeline.DrawMeshShaded(c, args.Material)
          Next
        End If
      End If

    End Sub

    Public Function GetPreviewMeshes() As RhinoC.Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      ' Uses default meshing parameters and gives an empty array instead of Nothing when no usable
      ' mesh exists.
      Return If(CreatePreviewMeshes(RhinoC.MeshType.Preview, RhinoC.MeshingParameters.Default), m_meshes, Array.Empty(Of RhinoC.Mesh))
    End Function

    Private Sub DestroyPreviewWires()
      If m_wires IsNot Nothing Then
        For Each crv As RhinoC.Curve In m_wires
          crv.Dispose()
        Next
        m_wires = Nothing
      End If
    End Sub

    Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      'v5 SR11 SPECIAL CASE
      If (m_meshes IsNot Nothing) AndAlso (Not IsReferencedGeometry) Then
        For Each m As RhinoC.Mesh In m_meshes
          m.Dispose()
        Next
      End If
      m_meshes = Nothing
    End Sub

#End Region

#Region " IGH_RenderAwareData "

    Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      ' Adds the cached meshes only when CreatePreviewMeshes succeeds, using the Render mesh type
      ' and the caller's meshing parameters.
      If CreatePreviewMeshes(RhinoC.MeshType.Render, args.MeshingParameters) Then args.AddGeometry(materialHint, m_meshes)
    End Sub

#End Region

#Region " Script Variable Target "

    Public Overrides Function ScriptVariable() As Object
      ' Hands scripts a shallow duplicate, so scripts get their own Brep object rather than the
      ' one stored here.
      Return If(m_value Is Nothing, Nothing, m_value.DuplicateShallow())
    End Function

#End Region

#Region " IGH_Goo casting "

    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Old caches are cleared before the conversion writes new geometry into this instance.
      ClearCaches()
      Return GH_Convert.ToGHSurface(source, GH_Conversion.Both, Me)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If m_value Is Nothing Then
        Return False
      ElseIf GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brep) Then
        Dim brep As Object = Me.Value.DuplicateShallow()
        target = CType(brep, T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brepface) Then
        ' The live face of the stored Brep is returned, so changes made through it affect this
        ' value.
        Dim brepFace As Object = m_value.Faces(0) 'No duplication, please
        target = CType(brepFace, T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_surface) Then
        ' Gives a copy of the untrimmed underlying surface, so the trims are lost.
        Dim srf As Object = m_value.Faces(0).DuplicateSurface()
        target = CType(srf, T)
        Return True
      End If
      Return False
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_SurfaceProxy(Me)
    End Function

#End Region

#End Region

#Region "inner classes"

    Public Class GH_SurfaceProxy
      Inherits GH_GooProxy(Of GH_Surface)

      Sub New(Value As GH_Surface)
        MyBase.New(Value)
      End Sub

      Public Overrides Sub Construct()
        Try
          ' Fades the editor out while the user picks in Rhino; Finally brings it back even if
          ' picking throws.
          Instances.DocumentEditorFadeOut()
          Dim srf = GH_SurfaceGetter.GetSurface()
          If srf IsNot Nothing Then
            ' The picked value and ID are copied directly. The ReferenceID setter drops a
            ' mismatched ObjRef, so LoadGeometry then resolves the new ID.
            Owner.m_value = srf.m_value
            Owner.ReferenceID = srf.m_ref_guid
            Owner.LoadGeometry()
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      Public Overrides Function FromString(input As String) As Boolean
        Return False
      End Function

#Region "Reference Properties"

      <Category("Reference"),
       DisplayName("Object ID"),
       Description("Object ID of referenced surface"),
       RefreshProperties(ComponentModel.RefreshProperties.All)>
      Property ObjectID As String
        Get
          ' Shows "none" for non-referenced values and otherwise shows the GUID as text.
          If Not Owner.IsReferencedGeometry Then Return "none"
          Return String.Format("{0}", Owner.ReferenceID)
        End Get
        Set(value As String)
          ' Edits apply only to referenced values. A string that is not a GUID makes the Guid
          ' constructor throw, and the edit is discarded.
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
#End Region

#Region "Topological Properties"

      <Category("Topology"), Description("Number of edges")>
      ReadOnly Property EdgeCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Edges.Count
        End Get
      End Property

      <Category("Topology"), Description("Number of vertices")>
      ReadOnly Property VertexCount As Integer
        Get
          Dim b As RhinoB.Brep = Owner.Value
          Return 0
        End Get
      End Property

      <Category("Topology"), Description("Number of loops")>
      ReadOnly Property LoopCount As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Loops.Count
        End Get
      End Property

      <Category("Properties"), Description("Solid (closed) Surface")>
      ReadOnly Property Solid As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsSolid
        End Get
      End Property

      <Category("Properties"), Description("True if surface is trimmed")>
      ReadOnly Property Trimmed As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          ' A Brep that is not a plain surface has trims, so it is reported as trimmed.
          Return Not Owner.Value.IsSurface
        End Get
      End Property

      <Category("Properties"), Description("Valid surface geometry")>
      ReadOnly Property Planar As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Face.IsPlanar()
        End Get
      End Property

      <Category("Properties"), Description("True if surface is singular along u or v")>
      ReadOnly Property Singular As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          ' Index 0 is the u direction and 1 is the v direction; singularity in either one counts.
          If Owner.Face.IsSingular(0) Then Return True
          If Owner.Face.IsSingular(1) Then Return True
          Return False
        End Get
      End Property

      <Category("Properties"), Description("True if surface is closed along u or v")>
      ReadOnly Property Closed As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          ' Reports closed when the face is closed in u or in v.
          If Owner.Face.IsClosed(0) Then Return True
          If Owner.Face.IsClosed(1) Then Return True
          Return False
        End Get
      End Property

      <Category("Properties"), Description("True if surface is periodic along u or v")>
      ReadOnly Property Periodic As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          ' Reports periodic when the face is periodic in u or in v.
          If Owner.Face.IsPeriodic(0) Then Return True
          If Owner.Face.IsPeriodic(1) Then Return True
          Return False
        End Get
      End Property

      <Category("Properties"), Description("True if surface is deformable")>
      ReadOnly Property Deformable As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsDeformable
        End Get
      End Property

#End Region

#Region "Geometric Properties"

      <Category("Geometry"), Description("Surface area")>
      ReadOnly Property Area As String
        Get
          If Owner.Value Is Nothing Then Return String.Format("{0}", Double.NaN)
          Dim AMP As AreaMassProperties = AreaMassProperties.Compute(Owner.Value)
          ' Uses the absolute area and adds the unit symbol, so an area of 12.34567 shows as
          ' "12.346" followed by the unit and ².
          Return String.Format("{0:0.000} {1}²", Math.Abs(AMP.Area), GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <Category("Geometry"), Description("Surface volume")>
      ReadOnly Property Volume As String
        Get
          If Owner.Value Is Nothing Then Return String.Format("{0}", Double.NaN)
          ' Volume is computed only for closed, manifold Breps; other cases return a message
          ' instead.
          If Owner.Value.IsSolid = False Then Return "Non-solid surface"
          If Owner.Value.IsManifold = False Then Return "Non-manifold surface"
          Dim VMP As VolumeMassProperties = VolumeMassProperties.Compute(Owner.Value)
          Return String.Format("{0:0.000} {1}³", VMP.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property

#End Region

    End Class

#End Region

  End Class

End Namespace
