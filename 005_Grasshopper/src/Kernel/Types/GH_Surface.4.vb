' Wraps a trimmed surface, held as a Brep with one face, either as geometry owned directly or as a
' Rhino document object id that LoadGeometry resolves into a private duplicate. From that Brep the
' class lazily derives a shaded preview mesh, edge curves for wire preview and a table of
' point-in-face answers. ClearCaches discards all three, and every path that replaces or edits the
' Brep calls it (Value setter, Transform, Morph, Untrim, Read, LoadGeometry, CastFrom). Write
' stores the reference id always and the Brep bytes only for unreferenced geometry. The nested
' proxy exposes the reference id and read-only topology and measurement properties to a property
' editor.
Imports System
Imports Rh_Common = Rhino.Geometry
Imports Rhino.Geometry.Collections
Imports GH_IO.Serialization
Imports System.Collections.Generic
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Types
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types

    ''' <summary>
    ''' The held Brep has at most one face; Face, Untrim, IsPointOnFace, IsPointOnDomain, CastTo and
    ''' the proxy all read Faces(0) directly.
    ''' </summary>
    Public Class GH_Surface
        Inherits GH_GeometricGoo(Of Rh_Common.Brep)
        Implements IGH_BakeAwareData,
                   IGH_PreviewData,
                   IGH_PreviewMeshData,
                   IGH_RenderAwareData


#Region "constructors"
        Public Sub New()
            MyBase.New()
            ' Every constructor creates the lookup table before anything else, so ClearCaches and
            ' the Value setter can clear it without a null check.
            m_UV_LUT = New SortedDictionary(Of uv, Boolean)()
        End Sub
        Public Sub New(srf As Rh_Common.Surface)
            ' Unlike the Brep constructor, this one makes no face count check and throws if srf is
            ' Nothing, because ToBrep is called on it.
            MyBase.New(srf.ToBrep())
            m_UV_LUT = New SortedDictionary(Of uv, Boolean)()
        End Sub

        Public Sub New(brep As Rh_Common.Brep)
            MyBase.New()
            m_UV_LUT = New SortedDictionary(Of uv, Boolean)()
            ' A null Brep, or one with zero or several faces, leaves the instance empty instead of
            ' throwing. For example, a two-face Brep gives Value = Nothing. The Value setter
            ' differs: it throws for more than one face.
            If brep Is Nothing Then Return
            If brep.Faces.Count <> 1 Then Return
            ' The Brep is stored by reference, not duplicated, so later edits by the caller show
            ' up in this value.
            m_value = brep
        End Sub

        Public Sub New(id As Guid)
            MyBase.New()
            m_UV_LUT = New SortedDictionary(Of uv, Boolean)()
            ' The Brep stays Nothing until LoadGeometry finds this id in a document.
            m_ref_guid = id
            ' m_value = nothing!
        End Sub

        Public Sub New(other As GH_Surface)
            MyBase.New()
            m_UV_LUT = New SortedDictionary(Of uv, Boolean)()
            If (other Is Nothing) Then Throw New ArgumentNullException("other")
            ReferenceID = other.ReferenceID
            If (other.m_value IsNot Nothing) Then
                ' Brep and mesh are deep-copied so Transform or Morph on the copy leaves the
                ' original alone. Wires and UV answers are not copied and are rebuilt on demand.
                m_value = other.m_value.DuplicateBrep()
            End If
            If (other.m_mesh IsNot Nothing) Then
                m_mesh = other.m_mesh.DuplicateMesh()
            End If
        End Sub

        Public Overrides Function Duplicate() As IGH_Goo
            ' Both duplicate overrides go through the copy constructor, so they return an
            ' independent GH_Surface.
            Return DuplicateSurface()
        End Function

        Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
            Return DuplicateSurface()
        End Function

        Public Function DuplicateSurface() As GH_Surface
            Return New GH_Surface(Me)
        End Function
#End Region


#Region "properties"
        Public Overrides ReadOnly Property Boundingbox() As Rh_Common.BoundingBox
            Get
                If (m_value Is Nothing) Then Return Rh_Common.BoundingBox.Empty
                ' The tight box is tried first. When it comes back invalid, the Brep's own
                ' accurate box is used instead.
                Dim bb As Rh_Common.BoundingBox = GH_Brep.BrepTightBoundingBox(m_value)
                If (bb.IsValid) Then Return bb
                Return m_value.GetBoundingBox(True)
            End Get
        End Property

        Public Overrides Function GetBoundingBox(xform As Rh_Common.Transform) As Rh_Common.BoundingBox
            If (m_value Is Nothing) Then Return Rh_Common.BoundingBox.Empty
            ' Computes the box the transformed Brep would have, without changing the stored
            ' geometry.
            Return m_value.GetBoundingBox(xform)
        End Function

        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                If (m_value Is Nothing) Then Return False
                Return m_value.IsValid
            End Get
        End Property

        Public Overrides ReadOnly Property IsValidWhyNot() As String
            Get
                ' m_value may be Nothing here; the formatter receives it as is.
                Return GH_Format.FormatBrepValidity(m_value, "Surface")
            End Get
        End Property

        Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
            Get
                Return Not (m_value Is Nothing)
            End Get
        End Property

        Public ReadOnly Property Face() As Rh_Common.BrepFace
            Get
                If (m_value Is Nothing) Then Return Nothing
                Return m_value.Faces(0)
            End Get
        End Property

        Public Overrides Property Value() As Rh_Common.Brep
            Get
                Return m_value
            End Get
            Set(value As Rh_Common.Brep)
                ' Cached mesh and wires are cleared after the face check. One face or an empty
                ' value is accepted, and more than one face throws.
                If (value IsNot Nothing) Then
                    If (value.Faces.Count > 1) Then
                        Throw New InvalidOperationException("GH_Surface cannot handle Breps with more than 1 face")
                    End If
                End If
                m_value = value
                m_mesh = Nothing
                m_wires = Nothing
                ' Old UV answers belong to the previous face, so they are dropped together with
                ' the mesh and wires.
                m_UV_LUT.Clear()
            End Set
        End Property

        Protected m_value As Rh_Common.Brep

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

        Public Overrides Property ReferenceID() As Guid
            Get
                Return m_ref_guid
            End Get
            Set(value As Guid)
                m_ref_guid = value
            End Set
        End Property
        ''' <summary>
        ''' Guid.Empty marks geometry that is not tied to a document object. Transform, Morph and
        ''' Untrim reset it to Empty, and Write embeds Brep bytes only in that case.
        ''' </summary>
        Protected m_ref_guid As Guid

        Public Overrides Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean
            ' Caches are cleared before the lookup, so no stale mesh or wires outlive a reload,
            ' even one that fails.
            ClearCaches()
            If Not IsReferencedGeometry Then Return False
            Dim obj As Rhino.DocObjects.RhinoObject = doc.Objects.Find(m_ref_guid)
            If obj Is Nothing Then Return False
            If obj.Geometry.ObjectType = Rhino.DocObjects.ObjectType.Brep Then
                ' The document geometry is duplicated so edits to this value never modify the
                ' Rhino object.
                m_value = DirectCast(obj.Geometry.Duplicate(), Rh_Common.Brep)

                ' A multi-face Brep cannot be held here, so the loaded copy is discarded and the
                ' load reports failure.
                If m_value.Faces.Count > 1 Then
                    m_value = Nothing
                    Return False
                End If

                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Sub ClearCaches()
            MyBase.ClearCaches()
            ' The mesh and wire curves are disposed here, not just dropped; they are rebuilt only
            ' by the next preview draw.
            m_UV_LUT.Clear()
            If (m_mesh IsNot Nothing) Then
                m_mesh.Dispose()
                m_mesh = Nothing
            End If
            If (m_wires IsNot Nothing) Then
                For Each crv As Rh_Common.Curve In m_wires
                    crv.Dispose()
                Next
                m_wires = Nothing
            End If
        End Sub

        Public Overrides Function Transform(xform As Rh_Common.Transform) As IGH_GeometricGoo
            If Not IsValid Then Return Nothing
            ' A transform that is not a similarity, such as non-uniform scaling or shear, needs a
            ' deformable (NURBS) form, so primitive-backed faces are converted first.
            If (xform.SimilarityType = Rhino.Geometry.TransformSimilarityType.NotSimilarity) Then
                If (Not m_value.IsDeformable) Then m_value.MakeDeformable()
            End If

            m_value.Transform(xform)

            ' A mirroring transform reverses handedness, so the Brep is flipped to reverse its
            ' face orientation back.
            If (xform.SimilarityType = Rhino.Geometry.TransformSimilarityType.OrientationReversing) Then
                m_value.Flip()
            End If

            ' The geometry was changed in place, so it no longer matches any document object. Me
            ' is returned, not a copy.
            ReferenceID = Guid.Empty
            ClearCaches()
            Return Me
        End Function

        Public Overrides Function Morph(xmorph As Rh_Common.SpaceMorph) As IGH_GeometricGoo
            If Not IsValid Then Return Nothing
            ' Space morphs always need deformable geometry, whatever the morph is.
            If (Not m_value.IsDeformable) Then m_value.MakeDeformable()
            xmorph.Morph(m_value)
            ReferenceID = Guid.Empty
            ClearCaches()
            Return Me
        End Function

#End Region

#Region "methods"
        Public Function Untrim() As Boolean
            If (m_value Is Nothing) Then Return False
            ' Replaces the Brep with a new Brep built from a copy of the face's underlying
            ' surface. All trims are lost and the reference is dropped.
            m_value = m_value.Faces(0).DuplicateSurface.ToBrep
            m_ref_guid = Guid.Empty
            ClearCaches()
            Return True
        End Function

        ''' <summary>
        ''' Gives the answer for a point already in the table, keyed by the exact (u, v) doubles.
        ''' Otherwise it asks the face, counts Interior and Boundary as on the face and Exterior as
        ''' off, then stores the result. For example, (0.5, 0.5) and (0.5000001, 0.5) are separate
        ''' entries. The table only grows until a ClearCaches or Value assignment empties it.
        ''' </summary>
        Public Function IsPointOnFace(u As Double, v As Double) As Boolean
            If (m_value Is Nothing) Then Return False

            Dim key As New uv(u, v)
            Dim answer As Boolean

            If (m_UV_LUT.TryGetValue(key, answer)) Then Return answer

            answer = (m_value.Faces(0).IsPointOnFace(u, v) <> Rh_Common.PointFaceRelation.Exterior)
            m_UV_LUT.Add(key, answer)
            Return answer
        End Function

        ''' <summary>
        ''' Checks only the face's parameter domain, ignoring trims, with a 1e-10 margin on each
        ''' side. For a u domain of [0, 1], u = 1.00000000005 passes and u = 1.001 fails.
        ''' </summary>
        Public Function IsPointOnDomain(u As Double, v As Double) As Boolean
            If (m_value Is Nothing) Then Return False

            Dim i0 As Rh_Common.Interval = m_value.Faces(0).Domain(0)
            Dim i1 As Rh_Common.Interval = m_value.Faces(0).Domain(1)

            Dim eps As Double = 0.0000000001

            If (i0.Min - eps > u) Then Return False
            If (i0.Max + eps < u) Then Return False
            If (i1.Min - eps > v) Then Return False
            If (i1.Max + eps < v) Then Return False

            Return True
        End Function

#End Region

#Region "serialization"

        Public Overrides Function Write(writer As GH_IWriter) As Boolean
            ' The reference id is written even when it is Guid.Empty, so Read can always fetch
            ' "RefID".
            writer.SetGuid("RefID", ReferenceID)

            ' Referenced geometry is written as its id alone. After Read it has no Brep until
            ' LoadGeometry is called. If byte conversion fails, nothing but the id is stored.
            If (ReferenceID = Guid.Empty AndAlso m_value IsNot Nothing) Then
                Dim bytes() As Byte = GH_Convert.CommonObjectToByteArray(m_value)
                If (bytes IsNot Nothing) Then writer.SetByteArray("ON_Data", bytes)
            End If

            Return True
        End Function

        Public Overrides Function Read(reader As GH_IReader) As Boolean
            ' The old state is fully reset before reading, so an archive without "ON_Data" yields
            ' an empty value, not the previous Brep.
            ClearCaches()
            ReferenceID = Guid.Empty
            m_value = Nothing
            ClearCaches()

            ReferenceID = reader.GetGuid("RefID")
            If (reader.ItemExists("ON_Data")) Then
                Dim bytes() As Byte = reader.GetByteArray("ON_Data")
                m_value = GH_Convert.ByteArrayToCommonObject(Of Rh_Common.Brep)(bytes)
            End If
            Return True
        End Function

#End Region

#Region "baking"

        Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean _
                Implements IGH_BakeAwareData.BakeGeometry

            ' Baking is refused for missing or invalid geometry, and obj_guid is then left
            ' untouched.
            If (m_value Is Nothing) Then Return False
            If (Not m_value.IsValid) Then Return False

            ' The id of the new document object comes back through the ByRef obj_guid.
            obj_guid = doc.Objects.AddBrep(m_value, att)
            Return True
        End Function

#End Region

#Region "preview"

        Public ReadOnly Property ClippingBox() As Rh_Common.BoundingBox Implements IGH_PreviewData.ClippingBox
            Get
                ' Uses the quick, possibly loose Brep box. The cached mesh box is the fallback
                ' when no Brep is held.
                If (m_value IsNot Nothing) Then Return m_value.GetBoundingBox(False)
                If (m_mesh IsNot Nothing) Then Return m_mesh.GetBoundingBox(False)
                Return Rh_Common.BoundingBox.Empty
            End Get
        End Property

        Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes

            ' The mesh is built only for pipelines that can shade, using the pipeline's meshing
            ' parameters. It is then reused for every later draw until a cache clear or
            ' DestroyPreviewMeshes.
            If (args.Pipeline.SupportsShading) Then
                If (m_mesh Is Nothing) Then
                    If (m_value Is Nothing) Then Return
                    Dim mp As Rhino.Geometry.MeshingParameters = args.MeshingParameters
                    If (mp Is Nothing) Then Return

                    Dim parts() As Rh_Common.Mesh = Nothing
                    parts = Rhino.Geometry.Mesh.CreateFromBrep(m_value, mp)
                    ' A failed meshing is cached as an empty mesh so it is not retried on each
                    ' redraw. Several parts are merged into one mesh so the render and
                    ' preview-mesh interfaces can hand out a single object.
                    If (parts Is Nothing) Then
                        m_mesh = New Rh_Common.Mesh()
                    ElseIf (parts.Length = 1) Then
                        m_mesh = parts(0)
                    Else
                        m_mesh = New Rh_Common.Mesh()
                        For Each p As Rh_Common.Mesh In parts
                            m_mesh.Append(p)
                        Next
                    End If
                End If

                If (m_mesh Is Nothing) Then Return
                args.Pipeline.DrawMeshShaded(m_mesh, args.Material)
            End If
        End Sub

        Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
            If (m_value Is Nothing) Then Return

            If (m_wires Is Nothing) Then
                ' Edge curves are duplicated once and cached, then drawn with thickness 1 in the
                ' preview color.
                m_wires = m_value.DuplicateEdgeCurves()
            End If

            If (m_wires Is Nothing) Then Return

            For Each crv As Rh_Common.Curve In m_wires
                args.Pipeline.DrawCurve(crv, args.Color, 1)
            Next
        End Sub
#End Region

#Region "render"
        ''' <summary>
        ''' Hands out the cached mesh itself in a one-element array, or Nothing when the copy
        ''' constructor or a shaded draw has not yet built one.
        ''' </summary>
        Public Function GetPreviewMeshes() As Rh_Common.Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
            Dim meshes() As Rh_Common.Mesh

            If (m_mesh Is Nothing) Then
                meshes = Nothing
            Else
                meshes = New Rh_Common.Mesh(0) {}
                meshes(0) = m_mesh
            End If

            Return meshes
        End Function

        ''' <summary>
        ''' Frees the mesh. The next shaded DrawViewportMeshes call rebuilds it from the Brep.
        ''' </summary>
        Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
            If (m_mesh Is Nothing) Then
                Return
            End If
            m_mesh.Dispose()
            m_mesh = Nothing
        End Sub

        ''' <summary>
        ''' Contributes only a mesh that preview has already built. Without one, nothing is added to
        ''' the render.
        ''' </summary>
        Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As Rhino.Render.RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
            If m_value Is Nothing Then Return
            If m_mesh Is Nothing Then Return
            args.Geomety.Add(m_mesh, materialHint)
        End Sub
#End Region

#Region "casting"
        Public Overrides Function ScriptVariable() As Object
            If (m_value Is Nothing) Then Return Nothing
            ' Scripts receive a shallow duplicate of the Brep, not the held instance.
            Return m_value.DuplicateShallow
        End Function


        ''' <summary>
        ''' Caches are cleared first, because the conversion writes new geometry into Me.
        ''' </summary>
        Public Overrides Function CastFrom(source As Object) As Boolean
            ClearCaches()
            Return GH_Convert.ToGHSurface(source, GH_Conversion.Both, Me)
        End Function

        Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
            If (m_value Is Nothing) Then Return False

            ' The checks run in order and the first type that T can accept wins, so a T that
            ' accepts several of these types gets the first match.
            If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_surface)) Then
                ' The face's underlying surface is copied, so the result carries no trims.
                Dim srf As Object = m_value.Faces(0).DuplicateSurface()
                target = DirectCast(srf, T)
                Return True
            End If

            If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brep)) Then
                Dim brp As Object = Value.DuplicateShallow()
                target = DirectCast(brp, T)
                Return True
            End If

            If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brepface)) Then
                ' The face itself is returned, not a copy, so changing it changes this value's
                ' Brep.
                Dim fce As Object = m_value.Faces(0)
                target = DirectCast(fce, T)
                Return True
            End If

            Return False
        End Function

#End Region


#Region "proxy"
        Public Overrides Function EmitProxy() As IGH_GooProxy
            Return New GH_SurfaceProxy(Me)
        End Function

        Public Class GH_SurfaceProxy
            Inherits GH_GooProxy(Of GH_Surface)


            Public Sub New(Value As GH_Surface)
                MyBase.New(Value)
            End Sub

            ''' <summary>
            ''' The editor fades out while the user picks a surface. The Finally block brings it
            ''' back even if picking throws. The picked Brep and id are adopted, then reloaded
            ''' through the base class's parameterless LoadGeometry.
            ''' </summary>
            Public Overrides Sub Construct()
                Try
                    Instances.DocumentEditorFadeOut()

                    Dim srf As GH_Surface = Getters.GH_SurfaceGetter.GetSurface()
                    If (srf IsNot Nothing) Then
                        Owner.m_value = srf.m_value
                        Owner.m_ref_guid = srf.m_ref_guid
                        Owner.LoadGeometry()
                    End If

                Finally
                    Instances.DocumentEditorFadeIn()
                End Try
            End Sub


            Public Overrides Function FromString([in] As String) As Boolean
                ' Surfaces cannot be typed in as text, so parsing always fails.
                Return False
            End Function

            <RefreshProperties(RefreshProperties.All),
             Category("Reference"),
             Description("Object ID of referenced surface"),
             DisplayName("Object ID")>
            Public Property ObjectID() As String
                Get
                    If Owner.IsReferencedGeometry Then
                        Return String.Format("{0}", Owner.ReferenceID)
                    Else
                        Return "none"
                    End If
                End Get
                Set(value As String)
                    ' The id can only be edited on referenced values. A string that is not a valid
                    ' Guid, such as "abc", throws inside the Guid constructor. The exception is
                    ' swallowed and the old id is kept.
                    If (Not Owner.IsReferencedGeometry) Then Return
                    Try
                        Dim id As New Guid(value)
                        Owner.ReferenceID = id
                        Owner.ClearCaches()
                        Owner.LoadGeometry()
                    Catch ex As Exception

                    End Try
                End Set
            End Property

            <Category("Topology"),
             Description("Number of edges")>
            Public ReadOnly Property EdgeCount() As Integer
                Get
                    If (Owner.Value Is Nothing) Then Return 0
                    ' Counts come straight from the Brep's topology tables.
                    Return Owner.Value.Edges.Count
                End Get
            End Property

            <Category("Topology"),
             Description("Number of vertices")>
            Public ReadOnly Property VertexCount() As Integer
                Get
                    If (Owner.Value Is Nothing) Then Return 0
                    Return 0
                End Get
            End Property

            <Category("Topology"),
             Description("Number of loops")>
            Public ReadOnly Property LoopCount() As Integer
                Get
                    If (Owner.Value Is Nothing) Then Return 0
                    Return Owner.Value.Loops.Count
                End Get
            End Property


            <Category("Properties"),
             Description("Solid (closed) Surface")>
            Public ReadOnly Property Solid() As Boolean
                Get
                    If (Owner.Value Is Nothing) Then Return False
                    Return Owner.Value.IsSolid
                End Get
            End Property

            <Category("Properties"),
            Description("True if surface is trimmed")>
            Public ReadOnly Property Trimmed() As Boolean
                Get
                    If (Owner.Value Is Nothing) Then Return False
                    ' Brep.IsSurface is true only for a single untrimmed face, so its negation
                    ' reports trimming.
                    Return Not Owner.Value.IsSurface
                End Get
            End Property

            <Category("Properties"),
             Description("Valid surface geometry")>
            Public ReadOnly Property Planar() As Boolean
                Get
                    If (Owner.Value Is Nothing) Then Return False
                    Return Owner.Face.IsPlanar()
                End Get
            End Property

            <Category("Properties"),
             Description("True if surface is singular along u or v")>
            Public ReadOnly Property Singular() As Boolean
                Get
                    If (Owner.Value Is Nothing) Then Return False
                    ' Reports True if either the u direction (0) or the v direction (1) qualifies.
                    ' The Closed and Periodic properties below use the same pattern.
                    If (Owner.Face.IsSingular(0)) Then Return True
                    If (Owner.Face.IsSingular(1)) Then Return True
                    Return False
                End Get
            End Property
            <Category("Properties"),
             Description("True if surface is closed along u or v")>
            Public ReadOnly Property Closed() As Boolean
                Get
                    If (Owner.Value Is Nothing) Then Return False
                    If (Owner.Face.IsClosed(0)) Then Return True
                    If (Owner.Face.IsClosed(1)) Then Return True
                    Return False
                End Get
            End Property
            <Category("Properties"),
             Description("True if surface is periodic along u or v")>
            Public ReadOnly Property Periodic() As Boolean
                Get
                    If (Owner.Value Is Nothing) Then Return False
                    If (Owner.Face.IsPeriodic(0)) Then Return True
                    If (Owner.Face.IsPeriodic(1)) Then Return True
                    Return False
                End Get
            End Property

            <Category("Properties"),
             Description("True if surface is deformable")>
            Public ReadOnly Property Deformable() As Boolean
                Get
                    If (Owner.Value Is Nothing) Then Return False
                    Return Owner.Value.IsDeformable
                End Get
            End Property

            <Category("Geometry"),
             Description("Surface area")>
            Public ReadOnly Property Area() As String
                Get
                    If (Owner.Value Is Nothing) Then Return String.Format("{0}", Double.NaN)

                    ' The area is shown with three decimals, followed by the unit symbol and ².
                    ' For example, 12.34567 becomes "12.346" plus the unit and ².
                    Dim AMP As Rh_Common.AreaMassProperties = Rh_Common.AreaMassProperties.Compute(Owner.Value)
                    Return String.Format("{0:0.000} {1}²",
                                         AMP.Area,
                                         GH_Format.RhinoUnitSymbol())
                End Get
            End Property

            <Category("Geometry"),
             Description("Surface volume")>
            Public ReadOnly Property Volume() As String
                Get
                    If (Owner.Value Is Nothing) Then Return String.Format("{0}", Double.NaN)
                    ' Volume is computed only for a solid, manifold Brep. Any other case returns
                    ' explanatory text instead of a number.
                    If (Not Owner.Value.IsSolid) Then Return "Non-solid surface"
                    If (Not Owner.Value.IsManifold) Then Return "Non-manifold surface"

                    Dim VMP As Rh_Common.VolumeMassProperties = Rh_Common.VolumeMassProperties.Compute(Owner.Value)
                    Return String.Format("{0:0.000} {1}³",
                                         VMP.Volume,
                                         GH_Format.RhinoUnitSymbol())
                End Get
            End Property

        End Class

#End Region


#Region "members"
        ''' <summary>
        ''' Edge curves used for wire preview, filled by DrawViewportWires and disposed by
        ''' ClearCaches.
        ''' </summary>
        Private m_wires() As Rh_Common.Curve

        ''' <summary>
        ''' Shaded preview mesh, also handed to render and preview-mesh consumers.
        ''' </summary>
        Private m_mesh As Rh_Common.Mesh

        ''' <summary>
        ''' Cache of IsPointOnFace answers, ordered by the uv comparer below.
        ''' </summary>
        Private m_UV_LUT As System.Collections.Generic.SortedDictionary(Of uv, Boolean)

        ''' <summary>
        ''' Key for the point-in-face table, ordered by u first and v only on a tie. So (0.2, 0.9)
        ''' sorts before (0.3, 0.1). Double.CompareTo treats NaN as equal to NaN and below every
        ''' number, so NaN parameters still give a consistent order.
        ''' </summary>
        Private Structure uv
            Implements IComparable(Of uv)

            Public u As Double
            Public v As Double
            Public Sub New(nu As Double, nv As Double)
                u = nu
                v = nv
            End Sub

            Public Function CompareTo(other As uv) As Integer Implements IComparable(Of uv).CompareTo
                Dim rc As Integer = u.CompareTo(other.u)
                If (rc = 0) Then rc = v.CompareTo(other.v)
                Return rc
            End Function
        End Structure
#End Region

    End Class

End Namespace
