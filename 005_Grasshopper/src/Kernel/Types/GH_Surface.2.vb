' Wraps a single-face Brep as a Grasshopper data item, and also wraps a DateTime value. A surface
' value can be held locally, tied to a Rhino document object through a reference Guid and ObjRef,
' or both. Geometry comes in through the constructors, the Value setter, Read, CastFrom or the
' loaders, which resolve the ObjRef and accept only one-face breps or extrusions. A preview mesh,
' edge wires and a uv inclusion table are built lazily by the drawing, render and query methods,
' and they are cleared or disposed whenever the geometry changes. Transform, Morph and Untrim edit
' the value in place and drop the reference ID. Nested proxies expose editable properties: surface
' topology and flags, and DateTime components clamped to legal ranges.
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis

Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Collections
Imports Grasshopper.Kernel.Geometry

Imports GH_IO.Serialization

Imports Rhino.Runtime
Imports Rhino

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Defines a single surface object, without holes because holes do not
  ''' exist on single surface objects.
  ''' </summary>
  Public Class GH_Surface : Inherits GH_GeometricGoo(Of Brep)
    Implements IGH_BakeAwareData, IGH_PreviewData, IGH_PreviewMeshData, IGH_RenderAwareData, IGH_GeometricGooWithObjRef
    '-------------------------------------------------------------------------------------
    '  STRUCTURES
    '-------------------------------------------------------------------------------------

#Region "uv structure"
    ''' <summary>
    ''' Key type for the uv inclusion table. It orders pairs by u first and then by v, so (1,5)
    ''' sorts before (2,0), and (1,2) sorts before (1,3). SortedDictionary needs this ordering to
    ''' find repeated parameter pairs.
    ''' </summary>
    Private Structure uv
      Implements IComparable(Of uv)
      Friend Sub New(ByVal nu As Double, ByVal nv As Double)
        u = nu : v = nv
      End Sub

      Friend u As Double
      Friend v As Double

      ''' <summary>
      ''' Double.CompareTo treats NaN as equal to itself and smaller than every number, so NaN
      ''' parameters still give consistent keys.
      ''' </summary>
      Public Function CompareTo(ByVal other As uv) As Integer Implements IComparable(Of uv).CompareTo
        Dim c As Integer = u.CompareTo(other.u)
        If c = 0 Then
          Return v.CompareTo(other.v)
        Else
          Return c
        End If
      End Function
    End Structure
#End Region

    '-------------------------------------------------------------------------------------
    '  FIELDS
    '-------------------------------------------------------------------------------------

    Private m_UV_LUT As New SortedDictionary(Of uv, Boolean)()

    '-------------------------------------------------------------------------------------
    '  CONSTRUCTORS
    '-------------------------------------------------------------------------------------

#Region "Constructors"
    ''' <summary>
    ''' <para>Initializes a new instance of the GH_Surface class.</para>
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_Surface class
    ''' </summary>
    ''' <param name="srf">Surface to duplicate</param>
    Public Sub New(ByVal srf As Surface)
      ' Converts the surface to a one-face Brep before the base constructor runs. A Nothing
      ' argument throws here, because ToBrep is called on it.
      MyBase.New(srf.ToBrep())
    End Sub

    ''' <summary>
    ''' <para>Initializes a new instance of the GH_Surface class that is based on a Brep.</para>
    ''' </summary>
    ''' <param name="brep">Brep to duplicate, it must have exactly 1 face.</param>
    Public Sub New(ByVal brep As Brep)
      ' A Nothing brep, or one with zero or several faces, is ignored silently and the instance
      ' stays empty. An accepted Brep is assigned as is, so this instance and the caller share it.
      If brep IsNot Nothing Then
        If brep.Faces.Count = 1 Then
          m_value = brep
        End If
      End If
    End Sub

    ''' <summary>
    ''' Creates a reference-only instance. It has no geometry until one of the LoadGeometry
    ''' overloads resolves the ID.
    ''' </summary>
    Public Sub New(id As Guid)
      m_ref_guid = id
    End Sub

    ''' <summary>
    ''' <para>Initializes a new instance of the GH_Surface class by duplicating an existing instance.</para>
    ''' </summary>
    ''' <param name="other">Source to copy.</param>
    ''' <exception cref="System.ArgumentNullException">Thrown if the <paramref name="other"/> argument is null.</exception>
    Public Sub New(other As GH_Surface)
      ' The reference ID is copied before the ObjRef. Each reference object is then copied through
      ' its own constructor, so the two instances can dispose their references independently.
      If (other Is Nothing) Then Throw New ArgumentNullException("other")
      ReferenceID = other.ReferenceID
      If (other.m_objref IsNot Nothing) Then
        m_objref = New ObjRef(other.m_objref)
      End If
      If other.m_value IsNot Nothing Then
        ' Brep and mesh are deep copied, so transforming the duplicate never moves the source.
        ' Wires and the uv table are not copied; the duplicate rebuilds them on demand.
        m_value = DirectCast(other.m_value.DuplicateBrep(), Brep)
      End If
      If other.m_mesh IsNot Nothing Then
        m_mesh = DirectCast(other.m_mesh.Duplicate(), Mesh)
      End If
    End Sub

    ''' <summary>
    ''' Builds a fresh ObjRef from only the document and object ID of the given reference. The
    ''' geometry is not loaded here.
    ''' </summary>
    Friend Sub New(objectReference As ObjRef)
      m_ref_guid = objectReference.ObjectId
      m_objref = New ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub
#End Region

    '-------------------------------------------------------------------------------------
    '  INTERFACE IMPLEMENTATION
    '-------------------------------------------------------------------------------------

#Region "Interface implementations"
    ''' <summary>
    ''' Returns a new ObjRef every time, so callers may dispose it. The held reference is preferred.
    ''' Without one, a document-less reference is built from the ID. For purely local geometry with
    ''' an empty ID, the result is Nothing.
    ''' </summary>
    Private Function IGH_GeometricGooWithObjRef_GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If Me.m_objref IsNot Nothing Then Return New ObjRef(Me.m_objref)
      If Me.ReferenceID <> Guid.Empty Then Return New ObjRef(Nothing, Me.ReferenceID)
      Return Nothing
    End Function

#End Region

    '-------------------------------------------------------------------------------------
    '  BASE CLASS OVERLOADS
    '-------------------------------------------------------------------------------------

#Region "Duplication"

    ''' <summary>
    ''' <para>Creates a complete duplicate of the current value.</para>
    ''' <para>Provides some output filtering.</para>
    ''' </summary>
    ''' <returns>A duplicate value.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      ' Goes through the copy constructor by way of DuplicateSurface, so geometry, mesh and
      ' reference are all duplicated.
      Return DuplicateSurface()
    End Function

    ''' <summary>
    ''' Creates a complete duplicate of the current value.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      ' Shares the same copy path as Duplicate.
      Return DuplicateSurface()
    End Function

    ''' <summary>
    ''' Creates a complete duplicate of the current value.
    ''' </summary>
    ''' <returns></returns>
    Public Function DuplicateSurface() As GH_Surface
      Return New GH_Surface(Me)
    End Function

#End Region

#Region "Properties and transformation"
    ''' <summary>
    ''' Uses the tight Brep bounds from the GH_Brep helper. With no geometry it returns an empty
    ''' box.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If m_value Is Nothing Then
          Return BoundingBox.Empty
        Else
          Return GH_Brep.BrepTightBoundingBox(Me.m_value)
        End If
      End Get
    End Property

    ''' <summary>
    ''' Same as Boundingbox, but measures the geometry as if the transform were applied.
    ''' </summary>
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If m_value Is Nothing Then
        Return BoundingBox.Empty
      Else
        Return GH_Brep.BrepTightBoundingBox(Me.m_value, xform)
      End If
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If m_value Is Nothing Then Return False
        Return DirectCast(m_value, Brep).IsValid
      End Get
    End Property

    ''' <summary>
    ''' The "Surface" label names the type in the validity message built by GH_Format.
    ''' </summary>
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatBrepValidity(m_value, "Surface")
      End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for a zero-face brep as well as for no value. The Value setter lets
    ''' zero-face breps through, so callers must check this property.
    ''' </summary>
    Public ReadOnly Property Face As BrepFace
      Get
        If m_value Is Nothing OrElse m_value.Faces.Count <> 1 Then Return Nothing
        Return m_value.Faces(0)
      End Get
    End Property

    ''' <summary>
    ''' <para>Gets or Sets the surface target.</para>
    ''' </summary>
    Public Overrides Property Value() As Brep
      Get
        Return m_value
      End Get
      Set(ByVal value As Brep)
        ' Only breps with more than one face are rejected. Nothing and zero-face breps are stored.
        If value IsNot Nothing Then
          If value.Faces.Count > 1 Then
            Throw New InvalidOperationException("GH_Surface cannot handle Breps with more than 1 face")
          End If
        End If
        m_value = value
        ' Every cache is derived from the old geometry and must be dropped. Mesh and wires are
        ' released here without Dispose, unlike in ClearCaches.
        m_mesh = Nothing
        m_wires = Nothing
        m_UV_LUT.Clear()
      End Set
    End Property
#End Region

#Region "Display"
    Public Overrides Function ToString() As String
      Return GH_Format.FormatSurface(Me)
    End Function

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "3D Surface with trims"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Surface"
      End Get
    End Property
#End Region

#Region "Identity"
    ''' <summary>
    ''' <para>Gets or sets the identifier of the referenced object.</para>
    ''' <para>Note that Guid.Empty and referenced objects are not equal, 
    ''' and that two instances that reference the same object will have 
    ''' the same Guid.</para>
    ''' </summary>
    Public Overrides Property ReferenceID() As Guid
      Get
        Return m_ref_guid
      End Get
      Set(ByVal value As Guid)
        ' The held ObjRef is disposed and dropped only when it points to a different object.
        ' Assigning the same ID keeps it, while assigning Guid.Empty removes it unless its own ID
        ' is empty too.
        m_ref_guid = value
        If (m_objref IsNot Nothing) Then
          If m_objref.ObjectId <> m_ref_guid Then
            m_objref.Dispose()
            m_objref = Nothing
          End If
        End If
      End Set
    End Property

    ''' <summary>
    ''' <para>Gets a value indicating whether or not this instance 
    ''' has an available local geometry copy.</para>
    ''' </summary>
    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return (Not Me.m_value Is Nothing)
      End Get
    End Property

    ''' <summary>
    ''' This is NOT an IGH_DocumentObject derivative. It cannot have a one to one relationship
    ''' with a Rhino.Geometry.BrepFace, or Rhino.Geometry.Surface object. It can however
    ''' make sense to try and load a the restricted Face from the Parent Brep.
    '''
    ''' If that's possible, you'll get the trimmed surface after loading.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function LoadGeometry() As Boolean
      ' Resolves through the held ObjRef only when it carries a document. Otherwise the base class
      ' loader handles the reference ID.
      Dim rc As Boolean
      If Me.m_objref IsNot Nothing AndAlso Me.m_objref.Document IsNot Nothing Then
        rc = Me.LoadGeometry(Me.m_objref)
      Else
        rc = MyBase.LoadGeometry()
      End If
      Return rc
    End Function

    ''' <summary>
    ''' <para>After loading from a document - that is, after a Grasshopper
    ''' document has been loaded, containing a reference to a Rhino geometry.</para>
    ''' <para>It is then necessary to actually load the referenced geometry.
    ''' This is the process referred to as loading, which should be done with this
    ''' function.</para>
    ''' </summary>
    ''' <param name="doc">Document to load this goo from, should be the parent Grasshopper
    ''' document.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' Wraps the reference ID in a new ObjRef for the given document, and the private loader
      ' adopts it. The result is whether a local copy exists afterwards, not the private loader's
      ' return value.
      If IsReferencedGeometry Then
        LoadGeometry(New ObjRef(doc, Me.ReferenceID))
      End If
      Return IsGeometryLoaded
    End Function

    ''' <summary>
    ''' Resolves a document object into a local one-face Brep and keeps the ObjRef for later
    ''' reloads. Caches are cleared first, because they describe the geometry being replaced.
    ''' </summary>
    Private Function LoadGeometry(objRef As ObjRef) As Boolean
      ClearCaches()

      ' Skipping the dispose when the same ObjRef is passed in matters, because LoadGeometry()
      ' hands over m_objref itself.
      If Not Object.ReferenceEquals(objRef, m_objref) Then
        If m_objref IsNot Nothing Then m_objref.Dispose()
        m_objref = objRef
      End If

      ' Object() returns Nothing when the referenced object is no longer in the document, and then
      ' loading fails.
      Dim obj As RhinoObject = objRef.Object()
      If obj Is Nothing Then Return False

      ' A Brep object is accepted only with exactly one face. It is duplicated, so later in-place
      ' transforms never alter the document object. On rejection m_value keeps its earlier
      ' content.
      If obj.ObjectType = ObjectType.Brep Then
        'Get object geometry as a Brep
        Dim brep As Brep = DirectCast(obj.Geometry, Brep)
        If brep.Faces.Count <> 1 Then
          Return False
        End If
        m_value = brep.DuplicateBrep()
        Return True
      ElseIf obj.ObjectType = ObjectType.Extrusion Then
        ' ToBrep(False) converts the extrusion. A capped extrusion yields several faces, so it is
        ' rejected and the converted brep is disposed. Object types other than Brep and Extrusion
        ' return False.
        m_value = DirectCast(obj.Geometry, Extrusion).ToBrep(False)
        If m_value.Faces.Count <> 1 Then
          m_value.Dispose()
          m_value = Nothing
          Return False
        End If
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Disposes the mesh and every wire curve, and empties the uv table, so memory is released and
    ''' the next draw or query rebuilds from the current geometry.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      m_UV_LUT.Clear()
      If m_mesh IsNot Nothing Then
        m_mesh.Dispose()
        m_mesh = Nothing
      End If
      If m_wires IsNot Nothing Then
        For Each C As Curve In m_wires
          C.Dispose()
        Next
        m_wires = Nothing
      End If
    End Sub
#End Region

#Region "Transformations"
    ''' <summary>
    ''' Transforms in place and returns the same instance, or Nothing when the value is invalid. A
    ''' non-similarity such as a non-uniform scale needs a deformable brep, so MakeDeformable runs
    ''' first.
    ''' </summary>
    Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
      If IsValid() = False Then Return Nothing
      If (xform.SimilarityType = TransformSimilarityType.NotSimilarity) AndAlso (Not m_value.IsDeformable) Then
        m_value.MakeDeformable()
      End If
      If (m_value IsNot Nothing) Then m_value.Transform(xform)
      ' Mesh and wires are transformed with the brep, so the preview caches stay correct. This is
      ' why only MyBase.ClearCaches runs at the end, rather than the override that would throw
      ' them away.
      If (m_mesh IsNot Nothing) Then m_mesh.Transform(xform)
      If (m_wires IsNot Nothing) Then
        For Each curve As Curve In m_wires
          curve.Transform(xform)
        Next
      End If

      ' A mirror reverses orientation, so brep and mesh are flipped to keep their normals facing
      ' the same way relative to the geometry.
      If xform.SimilarityType = TransformSimilarityType.OrientationReversing Then
        m_value.Flip()
        If m_mesh IsNot Nothing Then m_mesh.Flip(True, True, False)
      End If

      ' The transformed geometry no longer matches the document object, so the reference is cut.
      Me.ReferenceID = Guid.Empty
      MyBase.ClearCaches()

      Return Me
    End Function
    ''' <summary>
    ''' A space morph can bend any shape, so the brep is always made deformable first. Mesh and
    ''' wires are not morphed, so the full ClearCaches runs afterwards.
    ''' </summary>
    Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
      If (IsValid() = False) Then Return Nothing
      If (Not m_value.IsDeformable) Then
        m_value.MakeDeformable()
      End If
      xmorph.Morph(m_value)
      Me.ReferenceID = Guid.Empty
      ClearCaches()

      Return Me
    End Function
#End Region

#Region "Editing"

    ''' <summary>
    ''' Destructively "Untrims" any trimmed parameters by extending the surface and trimming to the original domain.
    ''' </summary>
    Public Function Untrim() As Boolean
      ' Replaces a trimmed face with its underlying surface as a new untrimmed brep. If the face
      ' was reversed, the new brep is flipped so its normal direction is kept. An already
      ' untrimmed face is left alone, but the reference and caches are cleared in every case.
      ' Returns whether a single face exists afterwards.
      Dim face As BrepFace = Me.Face

      If face Is Nothing = False Then
        If face.IsSurface = False Then
          m_value = face.DuplicateSurface().ToBrep()
          If face.OrientationIsReversed Then
            m_value.Flip()
          End If
        End If
      End If
      Me.ReferenceID = Guid.Empty
      ClearCaches()

      Return (Me.Face IsNot Nothing)
    End Function

    ''' <summary>
    ''' Tests a series of parameters for inclusion in the face.
    ''' If uv lies on the face, returns True.
    ''' </summary>
    ''' <param name="u">Surface U parameter.</param>
    ''' <param name="v">Surface V parameter.</param>
    ''' <returns>True if face includes the parameter, false if not.</returns>
    Public Function IsPointOnFace(ByVal u As Double, ByVal v As Double) As Boolean
      ' Results are memoised per exact (u,v) pair. Only bit-identical parameters hit the table, so
      ' it grows with every distinct query until the Value setter or ClearCaches empties it.
      Dim result As Boolean
      Dim container As New uv(u, v)

      If m_value Is Nothing Then Return False
      If m_UV_LUT.TryGetValue(container, result) Then
      Else
        ' Any relation other than zero, which means exterior, counts as on the face, so boundary
        ' points also give True.
        result = (m_value.Faces(0).IsPointOnFace(u, v) <> 0)
        m_UV_LUT.Add(container, result)
      End If
      Return result
    End Function

    ''' <summary>
    ''' Tests the surface domain to see if the u and v parameters
    ''' are within or on the boundaries of the domain.
    ''' </summary>
    ''' <param name="u">U parameter, testing domain.</param>
    ''' <param name="v">V parameter, testing domain</param>
    ''' <returns>True if the u,v pair is within or on the domain, false otherwise.</returns>
    Public Function IsPointOnDomain(ByVal u As Double, ByVal v As Double) As Boolean
      ' Checks only the untrimmed parameter rectangle and ignores trims. IsPointOnFace is the
      ' trim-aware test.
      If m_value Is Nothing Then Return False

      Dim ui As Interval = m_value.Faces(0).Domain(0)
      Dim vi As Interval = m_value.Faces(0).Domain(1)

      ' Tolerance on every edge of the domain. For a u domain of [0,1], u = 1.00000000005 passes
      ' and u = 1.001 fails.
      Const eps As Double = 0.0000000001

      If (ui.Min - eps) > u Then Return False
      If (ui.Max + eps) < u Then Return False
      If (vi.Min - eps) > v Then Return False
      If (vi.Max + eps) < v Then Return False

      Return True
    End Function

#End Region

#Region "I/O methods"
    ''' <summary>
    ''' Stores the reference ID and the brep. Mesh, wires and the uv table are not saved; they are
    ''' rebuilt after reading.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetGuid("RefID", ReferenceID)
      GH_Convert.WriteCommonObject(writer, m_value)
      Return True
    End Function

    ''' <summary>
    ''' Caches are cleared before anything is read. Setting ReferenceID through the property may
    ''' dispose an ObjRef that pointed elsewhere, before the brep itself is read into m_value.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ClearCaches()
      ReferenceID = reader.GetGuid("RefID")
      GH_Convert.ReadCommonObject(reader, m_value)
      Return True
    End Function
#End Region

#Region "Baking"
    ''' <summary>
    ''' Adds the brep to the document with the given attributes and hands the new object's ID back
    ''' through obj_guid. With no geometry it returns False and leaves obj_guid untouched.
    ''' </summary>
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Me.m_value Is Nothing Then Return False
      obj_guid = doc.Objects.AddBrep(Me.m_value, att)
      Return True
    End Function
#End Region

#Region "Previewing"
    ''' <summary>
    ''' Does nothing while a mesh exists, so one meshing serves all later draws. Nothing parameters,
    ''' or a failed meshing, leave an empty mesh cached, which blocks remeshing until
    ''' DestroyPreviewMeshes or ClearCaches runs. Several result meshes are merged into one, so
    ''' GetPreviewMeshes can return a single mesh.
    ''' </summary>
    Private Sub CreatePreviewMeshes(ByVal parameters As MeshingParameters)
      If m_mesh IsNot Nothing Then Exit Sub
      If m_value Is Nothing Then Exit Sub

      If parameters Is Nothing Then
        m_mesh = New Mesh()
        Exit Sub
      End If

      Dim pm() As Mesh = Mesh.CreateFromBrep(m_value, parameters)

      If pm Is Nothing Then
        m_mesh = New Mesh()
      ElseIf pm.Length = 1 Then
        m_mesh = pm(0)
      Else
        m_mesh = New Mesh()
        m_mesh.Append(pm)
      End If
    End Sub

    ''' <summary>
    ''' Uses the loose, faster bounding box of the brep. The mesh box is used only when no brep is
    ''' present.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        If m_value IsNot Nothing Then
          Return m_value.GetBoundingBox(False)
        ElseIf m_mesh IsNot Nothing Then
          Return m_mesh.GetBoundingBox(False)
        End If
        Return BoundingBox.Empty
      End Get
    End Property

    ''' <summary>
    ''' Meshing is deferred until the first draw in a shading pipeline and only runs when that draw
    ''' supplies parameters. Wireframe pipelines skip meshing altogether.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If (args.Pipeline.SupportsShading) Then

        If (m_mesh Is Nothing AndAlso args.MeshingParameters IsNot Nothing) Then
          CreatePreviewMeshes(args.MeshingParameters)
        End If

        If (m_mesh IsNot Nothing) Then
          args.Pipeline.DrawMeshShaded(m_mesh, args.Material)
        End If
      End If
    End Sub

    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If (args.Thickness = 0) Then Exit Sub
      ' Edge curves are duplicated once and then reused. With no value, m_wires stays Nothing and
      ' the next draw tries again.
      If (m_wires Is Nothing) Then m_wires = m_value?.DuplicateEdgeCurves()
      If (m_wires IsNot Nothing) Then
        ' A thickness of zero means wires are not wanted, so the method returns above before any
        ' curves are duplicated.
        For Each crv As Curve In m_wires
          args.Pipeline.DrawCurve(crv, args.Color, args.Thickness)
        Next
      End If
    End Sub

    ''' <summary>
    ''' Returns the cached mesh itself in a one-element array, not a copy. It is Nothing until a
    ''' shaded draw or a render has meshed the brep.
    ''' </summary>
    Public Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      If (m_mesh Is Nothing) Then Return Nothing
      Return New Mesh() {m_mesh}
    End Function

    Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      If m_mesh IsNot Nothing Then
        m_mesh.Dispose()
        m_mesh = Nothing
      End If
    End Sub

    ''' <summary>
    ''' An existing preview mesh is reused for rendering. Only when none exists is a mesh built from
    ''' the render's parameters.
    ''' </summary>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As Rhino.Render.RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      If m_value Is Nothing Then Exit Sub

      If (m_mesh Is Nothing) Then CreatePreviewMeshes(args.MeshingParameters)
      If (m_mesh IsNot Nothing) Then args.AddGeometry(m_mesh, materialHint)
    End Sub

#End Region

#Region "Conversion"
    ''' <summary>
    ''' Hands scripts a shallow duplicate, so replacing the script's object does not swap out this
    ''' instance's brep.
    ''' </summary>
    Public Overrides Function ScriptVariable() As Object
      If m_value Is Nothing Then Return Nothing
      Return m_value.DuplicateShallow()
    End Function

    ''' <summary>
    ''' Old caches are cleared before GH_Convert writes the converted geometry into this instance,
    ''' using secondary conversion rules.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      ClearCaches()
      Return GH_Convert.ToGHSurface(source, GH_Conversion.Secondary, Me)
    End Function

    ''' <summary>
    ''' The order of checks decides the result. Any T that can hold a Brep, including Object and
    ''' GeometryBase, gets a shallow brep copy. A BrepFace target gets the face of the owned brep
    ''' itself. A Surface target gets a duplicate of the underlying untrimmed surface. Any other T
    ''' returns False.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If m_value Is Nothing Then Return False
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brep) Then
        Dim ghc As Object = Value.DuplicateShallow()
        target = CType(ghc, T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brepface) Then
        Dim face As Object = m_value.Faces(0)
        target = CType(face, T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_surface) Then
        Dim face As Object = m_value.Faces(0).DuplicateSurface()
        target = CType(face, T)
        Return True
      End If

      Return False
    End Function

    ''' <summary>
    ''' Returns a proxy that exposes this surface's properties for editing.
    ''' </summary>
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_SurfaceProxy(Me)
    End Function
#End Region

    ''' <summary>
    ''' Editor proxy that shows topology, shape flags and mass properties of the owner. It also lets
    ''' the user pick a new referenced surface.
    ''' </summary>
    Public Class GH_SurfaceProxy : Inherits GH_GooProxy(Of GH_Surface)
      Public Sub New(Value As GH_Surface)
        MyBase.New(Value)
      End Sub

      ''' <summary>
      ''' Fades the document editor out while the user picks a surface interactively. The Finally
      ''' block restores it even if the getter throws.
      ''' </summary>
      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()
          Dim tmp As GH_Surface = Grasshopper.Getters.GH_SurfaceGetter.GetSurface()

          If (tmp IsNot Nothing) Then
            ' The value field is assigned directly, bypassing the Value setter, and the value is
            ' not copied.
            Owner.m_value = tmp.m_value
            ' The picked reference ID is applied to the owner, and then LoadGeometry reloads from
            ' the reference where possible.
            Owner.ReferenceID = tmp.m_ref_guid
            Owner.LoadGeometry()
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      ''' <summary>
      ''' Surfaces cannot be typed in as text, so parsing always fails.
      ''' </summary>
      Public Overrides Function FromString([in] As String) As Boolean
        Return False
      End Function

      <Description("Object ID of referenced surface")>
      <Category("Reference")>
      <DisplayName("Object ID")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          ' Shows the Guid text only for referenced geometry; local geometry shows "none".
          If Owner.IsReferencedGeometry Then
            Return Owner.ReferenceID.ToString()
          Else
            Return "none"
          End If
        End Get
        Set
          ' Only an already referenced surface can be retargeted. Text that is not a Guid makes
          ' the Guid constructor throw, the exception is caught, and the current reference stays.
          If Owner.IsReferencedGeometry Then
            Try
              Dim g As New Guid(Value)
              Owner.ReferenceID = g
              Owner.ClearCaches()
              Owner.LoadGeometry()
            Catch ex As Exception
            End Try
          End If
        End Set
      End Property

      <Description("Number of edges")>
      <Category("Topology")>
      Public ReadOnly Property EdgeCount As Integer
        Get
          If Owner.Value Is Nothing Then
            Return 0
          End If
          Return Owner.Value.Edges.Count
        End Get
      End Property

      <Description("Number of vertices")>
      <Category("Topology")>
      Public ReadOnly Property VertexCount As Integer
        Get
          Dim srf As Brep = Owner.Value
          Dim n As Integer = 0
          Return n
        End Get
      End Property

      <Description("Number of loops")>
      <Category("Topology")>
      Public ReadOnly Property LoopCount As Integer
        Get
          ' Reports one loop whenever a value exists, without reading the brep's loop collection.
          Return If(Owner.Value Is Nothing, 0, 1)
        End Get
      End Property

      <Description("Solid (closed) Surface")>
      <Category("Properties")>
      Public ReadOnly Property Solid As Boolean
        Get
          Return Owner.Value IsNot Nothing AndAlso Owner.Value.IsSolid
        End Get
      End Property

      <Description("True if surface is trimmed")>
      <Category("Properties")>
      Public ReadOnly Property Trimmed As Boolean
        Get
          ' Brep.IsSurface is False when the single face carries trims, so here False means
          ' trimmed.
          Return Owner.Value IsNot Nothing AndAlso Owner.Value.IsSurface = False
        End Get
      End Property

      <Description("Valid surface geometry")>
      <Category("Properties")>
      Public ReadOnly Property Planar As Boolean
        Get
          Return Owner.Value IsNot Nothing AndAlso Owner.Face.IsPlanar()
        End Get
      End Property

      <Description("True if surface is singular along u or v")>
      <Category("Properties")>
      Public ReadOnly Property Singular As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          If Owner.Face.IsSingular(0) Then Return True
          If Owner.Face.IsSingular(1) Then Return True
          Return False
        End Get
      End Property

      <Description("True if surface is closed along u or v")>
      <Category("Properties")>
      Public ReadOnly Property Closed As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          ' Direction 0 is u and direction 1 is v, so closure in either direction makes the
          ' surface count as closed.
          If Owner.Face.IsClosed(0) Then Return True
          If Owner.Face.IsClosed(1) Then Return True
          Return False
        End Get
      End Property

      <Description("True if surface is periodic along u or v")>
      <Category("Properties")>
      Public ReadOnly Property Periodic As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          ' Uses the same direction indices as Closed: 0 is u and 1 is v.
          If Owner.Face.IsPeriodic(0) Then Return True
          If Owner.Face.IsPeriodic(1) Then Return True
          Return False
        End Get
      End Property

      <Description("True if surface is deformable")>
      <Category("Properties")>
      Public ReadOnly Property Deformable As Boolean
        Get
          Return Owner.Value IsNot Nothing AndAlso Owner.Value.IsDeformable
        End Get
      End Property

      <Description("Surface area")>
      <Category("Geometry")>
      Public ReadOnly Property Area As String
        Get
          If Owner.Value Is Nothing Then Return String.Format("{0}", Double.NaN)
          ' Math.Abs keeps the shown area non-negative. ChrW(178) is the superscript two after the
          ' unit symbol, giving text such as "12.500 m²".
          Dim amp = AreaMassProperties.Compute(Owner.Value)
          Return String.Format("{0:0.000} {1}" & ChrW(178), Math.Abs(amp.Area), GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <Description("Surface volume")>
      <Category("Geometry")>
      Public ReadOnly Property Volume As String
        Get
          If Owner.Value Is Nothing Then Return String.Format("{0}", Double.NaN)
          ' Volume is computed only for solid, manifold breps. Other cases return an explanatory
          ' text instead of a number. ChrW(179) is the superscript three.
          If Owner.Value.IsSolid = False Then Return "Non-solid surface"
          If Owner.Value.IsManifold = False Then Return "Non-manifold surface"
          Dim vmp = VolumeMassProperties.Compute(Owner.Value)
          Return String.Format("{0:0.000} {1}" & ChrW(179), vmp.Volume, GH_Format.RhinoUnitSymbol())
        End Get
      End Property

    End Class

  End Class


  ''' <summary>
  ''' Wraps a DateTime. DateTime.MaxValue marks an unset value, while the parameterless constructor
  ''' starts at MinValue, which counts as valid.
  ''' </summary>
  Public Class GH_Time : Inherits GH_Goo(Of DateTime)

#Region "Constructors"
    Public Sub New()
      MyBase.New(DateTime.MinValue)
    End Sub

    Public Sub New(time As DateTime)
      MyBase.New(time)
    End Sub

    Public Sub New(other As GH_Time)
      ' DateTime is a value type, so the copy is independent of the source.
      MyBase.New(other.m_value)
    End Sub

#End Region


#Region "Duplication"

    ''' <summary>
    ''' <para>Creates a complete duplicate of the current value.</para>
    ''' </summary>
    ''' <returns>A complete duplicate of the value, or Nothing on failure.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateDateTime()
    End Function

    Public Function DuplicateDateTime() As GH_Time
      Return New GH_Time(Me)
    End Function
#End Region

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Only MaxValue counts as invalid, and every other moment passes.
        Return (m_value <> DateTime.MaxValue)
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If (m_value = DateTime.MaxValue) Then Return "Time is unset."
        Return String.Empty
      End Get
    End Property

#Region "Display"

    Public Overrides Function ToString() As String
      Return GH_Format.FormatDate(m_value)
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A unique moment in time."
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Time"
      End Get
    End Property

#End Region

#Region "Conversion"

    Public Overrides Function CastFrom(source As Object) As Boolean
      ' GH_Convert parses or converts the source straight into m_value, using both primary and
      ' secondary conversion rules.
      Return GH_Convert.ToDate(source, m_value, GH_Conversion.Both)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_time) Then
        ' Boxing to Object first lets the generic cast compile for any T that can hold a DateTime.
        target = CType(CType(m_value, Object), T)
        Return True
      End If

      Return False
    End Function

#End Region
#Region "I/O methods"
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' Stores the value under the "datetime" key, which Read must use as well.
      writer.SetDate("datetime", m_value)
      Return True
    End Function

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      m_value = reader.GetDate("datetime")
      Return True
    End Function
#End Region

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_Proxy(Me)
    End Function

    ''' <summary>
    ''' Editor proxy for times. It parses text and lets each date and time component be edited with
    ''' clamping.
    ''' </summary>
    Private Class GH_Proxy : Inherits GH_GooProxy(Of GH_Time)

      Public Sub New(Value As GH_Time)
        MyBase.New(Value)
      End Sub

      Public Overrides ReadOnly Property IsParsable As Boolean
        Get
          Return True
        End Get
      End Property

      ''' <summary>
      ''' Uses secondary date parsing and writes through Owner.Value. Unparsable text leaves the
      ''' owner unchanged.
      ''' </summary>
      Public Overrides Function FromString([in] As String) As Boolean
        Dim dt As DateTime
        If (Not GH_Convert.ToDate_Secondary([in], dt)) Then Return False
        Owner.Value = dt
        Return True
      End Function

      ''' <summary>
      ''' Parses into a throwaway proxy, so the real owner is untouched. Unparsable input comes back
      ''' unchanged; otherwise the reformatted text of the parsed value is returned.
      ''' </summary>
      Public Overrides Function MutateString([in] As String) As String
        Dim goo As New GH_Proxy(New GH_Time())
        If (Not goo.FromString([in])) Then Return [in]

        Return goo.ToString()
      End Function

      <Description("Hour value of the current time (24 hour format)")>
      <Category("Format")>
      Public Property Type As DateTimeKind
        Get
          ' Gets or sets only the Kind of the value and keeps every component.
          Return Owner.Value.Kind
        End Get
        Set(value As DateTimeKind)
          Dim dt = Owner.Value
          ' Every setter in this proxy rebuilds the value from its components down to
          ' milliseconds, so ticks below a millisecond are dropped.
          Owner.Value = New DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second, dt.Millisecond, value)
        End Set
      End Property

      <Description("Hour value of the current time (24 hour format)")>
      <Category("Time")>
      Public Property Hour As Integer
        Get
          Return Owner.Value.Hour
        End Get
        Set(value As Integer)
          ' Clamped to the range 0 to 23, so 25 becomes 23 and -3 becomes 0.
          value = Math.Min(value, 23)
          value = Math.Max(value, 0)
          Dim dt = Owner.Value
          Owner.Value = New DateTime(dt.Year, dt.Month, dt.Day, value, dt.Minute, dt.Second, dt.Millisecond, dt.Kind)
        End Set
      End Property

      <Description("Minute value of the current time")>
      <Category("Time")>
      Public Property Minute As Integer
        Get
          Return Owner.Value.Minute
        End Get
        Set(value As Integer)
          ' Clamped to the range 0 to 59 before the value is rebuilt.
          value = Math.Min(value, 59)
          value = Math.Max(value, 0)
          Dim dt = Owner.Value
          Owner.Value = New DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, value, dt.Second, dt.Millisecond, dt.Kind)
        End Set
      End Property

      <Description("Second value of the current time")>
      <Category("Time")>
      Public Property [Second] As Integer
        Get
          Return Owner.Value.Second
        End Get
        Set(value As Integer)
          ' Clamped to the range 0 to 59, the same as the minute.
          value = Math.Min(value, 59)
          value = Math.Max(value, 0)
          Dim dt = Owner.Value
          Owner.Value = New DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, value, dt.Millisecond, dt.Kind)
        End Set
      End Property

      <Description("Millisecond value of the current time")>
      <Category("Time")>
      Public Property MilliSecond As Integer
        Get
          Return Owner.Value.Millisecond
        End Get
        Set(value As Integer)
          ' Clamped to the range 0 to 999.
          value = Math.Min(value, 999)
          value = Math.Max(value, 0)
          Dim dt = Owner.Value
          Owner.Value = New DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second, value, dt.Kind)
        End Set
      End Property

      <Description("Year value of the current date")>
      <Category("Date")>
      Public Property Year As Integer
        Get
          Return Owner.Value.Year
        End Get
        Set(value As Integer)
          ' The year is clamped to the range 1 to 9999. The day is then capped to the month length
          ' in the new year, so 29 February moved to a non-leap year becomes 28 February.
          value = Math.Min(value, 9999)
          value = Math.Max(value, 1)
          Dim dt = Owner.Value
          Owner.Value = New DateTime(value, dt.Month, Math.Min(dt.Day, DateTime.DaysInMonth(value, dt.Month)), dt.Hour, dt.Minute, dt.Second, dt.Millisecond, dt.Kind)
        End Set
      End Property

      <Description("Month value of the current date")>
      <Category("Date")>
      Public Property Month As Integer
        Get
          Return Owner.Value.Month
        End Get
        Set(value As Integer)
          value = Math.Min(value, 12)
          value = Math.Max(value, 1)
          Dim dt = Owner.Value
          ' The month is clamped to the range 1 to 12, and the day is capped to the new month's
          ' length. For example, day 31 moved to month 4 becomes 30.
          Owner.Value = New DateTime(dt.Year, value, Math.Min(dt.Day, DateTime.DaysInMonth(dt.Year, value)), dt.Hour, dt.Minute, dt.Second, dt.Millisecond, dt.Kind)
        End Set
      End Property

      <Description("Day value of the current date")>
      <Category("Date")>
      Public Property Day As Integer
        Get
          Return Owner.Value.Day
        End Get
        Set(value As Integer)
          Dim dt = Owner.Value
          ' Capped to the length of the current month, so setting 31 in February of a non-leap
          ' year gives 28. Values below 1 become 1.
          value = Math.Min(value, DateTime.DaysInMonth(dt.Year, dt.Month))
          value = Math.Max(value, 1)
          Owner.Value = New DateTime(dt.Year, dt.Month, value, dt.Hour, dt.Minute, dt.Second, dt.Millisecond, dt.Kind)
        End Set
      End Property

      <Description("Day of the year value of the current date")>
      <Category("Date")>
      <DisplayName("Day of year")>
      Public ReadOnly Property DayOfYear As Integer
        Get
          ' Read-only, because a day of the year is a result of the date and is not set
          ' separately.
          Return Owner.Value.DayOfYear
        End Get
      End Property

    End Class
  End Class

End Namespace
