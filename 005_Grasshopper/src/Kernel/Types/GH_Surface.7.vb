' Wraps a single-face Rhino Brep as Grasshopper surface data, either held locally or tied to a
' Rhino document object by its id. Assignment, loading and casting keep the Brep to at most one
' face, and most members read that face as Faces(0). Previews build a shaded mesh and edge wires
' lazily and keep them, along with a table of point-on-face results, until ClearCaches or a new
' Value discards them. Transforming, morphing or untrimming changes the Brep in place and drops
' the document reference. Serialization stores only the reference id, so geometry returns through
' LoadGeometry.
Imports System
Imports System.ComponentModel
Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry
Imports System.Drawing
Imports Rhino.DocObjects
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Types

    ''' <summary>
    ''' Represents a 3D surface.
    ''' </summary>
    Public Class GH_Surface
        Inherits GH_GeometricGoo(Of Brep)
        Implements IGH_BakeAwareData, IGH_PreviewData

#Region " Constructors "

        ''' <summary>
        ''' Default constructor of a null surface.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(srf As Rhino.Geometry.Surface)
            MyBase.new(srf.ToBrep())
        End Sub

        ''' <summary>
        ''' A null Brep, or one whose face count is anything but exactly one, leaves the instance
        ''' empty instead of throwing. A zero-face Brep is also left out, even though the Value
        ''' setter would accept one.
        ''' </summary>
        Public Sub New(brep As Rhino.Geometry.Brep)
            If (brep Is Nothing) Then Exit Sub
            If (brep.Faces.Count <> 1) Then Exit Sub
            m_value = brep
        End Sub

        ''' <summary>
        ''' Construct a new surface connected to a document object.
        ''' </summary>
        ''' <param name="id">Existing ID.</param>
        Public Sub New(ByVal id As Guid)
            ' Only the id is stored here. The Brep stays Nothing until LoadGeometry fetches the
            ' object from a document.
            m_ref_guid = id
        End Sub

        ''' <summary>
        ''' Duplicate another instance.
        ''' </summary>
        ''' <param name="other">Other instance.</param>
        Public Sub New(ByVal other As GH_Surface)
            ' The Brep and the cached mesh are deep-copied, so later in-place edits to either
            ' instance do not reach the other. Wires and the UV table are not copied and get
            ' rebuilt on demand.
            If (other Is Nothing) Then Throw New ArgumentNullException("other")
            Me.ReferenceID = other.ReferenceID
            If (other.m_value IsNot Nothing) Then Me.m_value = other.m_value.DuplicateBrep()
            If (other.m_mesh IsNot Nothing) Then Me.m_mesh = other.m_mesh.DuplicateMesh()
        End Sub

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

#Region "Properties"

        ''' <summary>
        ''' Determines the bounding box of this surface in World coordinates.
        ''' </summary>
        Public Overloads Overrides ReadOnly Property Boundingbox() As Rhino.Geometry.BoundingBox
            Get
                If (m_value Is Nothing) Then
                    Return BoundingBox.Empty
                End If
                ' The tight box comes from a helper that works from the Brep's shape. When it
                ' reports an invalid box, the code falls back to the Brep's own accurate bounding
                ' box.
                Dim bbox As BoundingBox = GH_Brep.BrepTightBoundingBox(Me.m_value)
                If (bbox.IsValid) Then Return bbox
                Return Me.m_value.GetBoundingBox(True)
            End Get
        End Property

        Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
            If (m_value Is Nothing) Then
                Return BoundingBox.Empty
            End If
            ' Computes the box of the geometry as if transformed by xform, without changing the
            ' stored Brep.
            Return m_value.GetBoundingBox(xform)
        End Function

        ''' <summary>True if the surface is valid, False if it is invalid.</summary>
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                If m_value Is Nothing Then Return False
                Return m_value.IsValid
            End Get
        End Property

        ''' <summary>
        ''' True if the surface geometry is loaded.
        ''' </summary>
        Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
            Get
                Return Not (Me.m_value Is Nothing)
            End Get
        End Property

        Public ReadOnly Property Face() As BrepFace
            Get
                If (Me.m_value Is Nothing) Then Return Nothing
                ' Reads the single face. An instance that holds a Brep therefore assumes at least
                ' one face exists.
                Return Me.m_value.Faces(0)
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the internal polysurface. 
        ''' This polysurface cannot have more than 1 face.
        ''' </summary>
        ''' <exception cref="System.InvalidOperationException">The Brep had more than 1 face.</exception>
        Public Overrides Property Value() As Rhino.Geometry.Brep
            Get
                Return m_value
            End Get
            Set(value As Rhino.Geometry.Brep)
                ' Only more than one face is rejected. Nothing is accepted and clears the surface.
                If ((value IsNot Nothing) AndAlso (value.Faces.Count > 1)) Then
                    Throw New InvalidOperationException("GH_Surface cannot handle Breps with more than 1 face")
                End If
                ' Mesh, wires and cached point tests are dropped after the face count is checked.
                ' Previews are rebuilt from whatever was assigned.
                m_value = value
                m_mesh = Nothing
                m_wires = Nothing
                m_UV_LUT.Clear()
            End Set
        End Property

        ''' <summary>
        ''' Provides a simple human readable description of the surface.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return GH_Format.FormatSurface(Me)
        End Function

        Public Overrides ReadOnly Property TypeDescription() As String
            Get
                Return "3D Surface with trims"
            End Get
        End Property

        ''' <summary>
        ''' Get the type name of this particular instance of the data type.
        ''' This is the same text that will be parsed on the Parameter interface, so avoid spaces, plurals or descriptors.
        ''' It is okay for different data types (with different IDs) to share the same type name. Grasshopper will pick
        ''' the first registered data type that matches the type name of any instance. Type names may be changed at run time.
        ''' </summary>
        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "Surface"
            End Get
        End Property

        ''' <summary>
        ''' Identifies the reference geometry instance.
        ''' </summary>
        Public Overrides Property ReferenceID() As Guid
            Get
                Return Me.m_ref_guid
            End Get
            Set(value As Guid)
                Me.m_ref_guid = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Load the reference geometry from a RhinoDoc.
        ''' </summary>
        ''' <param name="doc">RhinoDoc containing the geometry.</param>
        ''' <returns>True on success, False on failure.</returns>
        Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
            ' Caches go first, so previews and point tests from an earlier geometry cannot outlive
            ' the reload.
            Me.ClearCaches()

            If (Not Me.IsReferencedGeometry) Then Return False

            ' When the id does not resolve to an object in this document, the load fails and the
            ' id is kept.
            Dim rhobj As RhinoObject = doc.Objects.Find(Me.m_ref_guid)
            If (rhobj Is Nothing) Then Return False

            ' Only document objects stored as Breps are accepted. Other object types return False
            ' without touching the current value.
            If (rhobj.Geometry.ObjectType = Rhino.DocObjects.ObjectType.Brep) Then
                ' The document geometry is duplicated so that in-place transforms on this instance
                ' do not alter the Rhino object.
                Me.m_value = DirectCast(rhobj.Geometry.Duplicate(), Brep)
                ' A polysurface with several faces cannot be represented, so the value is cleared
                ' and the load reports failure.
                If (Me.m_value.Faces.Count > 1) Then
                    Me.m_value = Nothing
                    Return False
                End If
                Return True
            End If

            Return False
        End Function

#Region " Caching "

        ''' <summary>
        ''' Free up any cached size information.
        ''' </summary>
        Public Overrides Sub ClearCaches()

            MyBase.ClearCaches()

            ' Point-on-face results depend on the current trims, so they are dropped together with
            ' the geometry caches.
            m_UV_LUT.Clear()

            If Me.m_mesh IsNot Nothing Then
                ' The mesh and each wire curve are disposed, not just dereferenced, because they
                ' were created by this instance.
                m_mesh.Dispose()
                Me.m_mesh = Nothing
            End If

            If Me.m_wires IsNot Nothing Then
                For Each crv As Curve In m_wires
                    crv.Dispose()
                Next
                Me.m_wires = Nothing
            End If

        End Sub

        ''' <summary>
        ''' Key for the point-test table. It orders by u first and then by v, so a SortedDictionary
        ''' can hold exact parameter pairs. Because doubles compare exactly, (0.5, 0.5) and
        ''' (0.5000001, 0.5) are separate entries. Comparing (0.2, 0.9) with (0.2, 0.1): u ties, so
        ''' v decides and 0.9 sorts after 0.1.
        ''' </summary>
        Private Structure uv
            Implements IComparable(Of uv)

            Public Sub New(nu As Double, nv As Double)
                u = nu : v = nv
            End Sub

            Public Function CompareTo(other As uv) As Integer Implements System.IComparable(Of uv).CompareTo
                Dim c As Integer = u.CompareTo(other.u)
                If (c = 0) Then Return v.CompareTo(other.v)
                Return c
            End Function

            Public u As Double
            Public v As Double
        End Structure

#End Region

#Region " GH_GeometricGoo "

        ''' <summary>
        ''' During Transformation, GH_Surface will no longer reference reference geometry.
        ''' </summary>
        Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
            If (Not Me.IsValid) Then Return Nothing

            ' Non-similarity transforms such as shear or non-uniform scale need editable control
            ' points, so the Brep is made deformable before it is transformed.
            If xform.SimilarityType = TransformSimilarityType.NotSimilarity AndAlso Me.m_value.IsDeformable = False Then
                Me.m_value.MakeDeformable()
            End If

            ' Perform transformation
            Me.m_value.Transform(xform)

            ' Were we mirroring before? We aren't anymore ...
            If xform.SimilarityType = TransformSimilarityType.OrientationReversing Then
                ' A mirror reverses the Brep's orientation. Flipping afterwards restores a
                ' consistent face direction.
                Me.m_value.Flip()
            End If

            ' We're not referencing any other geometry anymore.
            Me.ReferenceID = Guid.Empty
            Me.ClearCaches()

            ' The same instance is returned after being changed in place. A caller that needs the
            ' original must duplicate it first.
            Return Me
        End Function

        ''' <summary>
        ''' During Morphing, GH_Surface will no longer reference reference geometry.
        ''' </summary>
        Public Overrides Function Morph(xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo
            ' Invalid or empty surfaces produce Nothing, not an unchanged copy.
            If (Not Me.IsValid) Then Return Nothing

            If (Me.m_value.IsDeformable = False) Then
                ' A space morph can bend geometry arbitrarily, so the Brep is always made
                ' deformable when it is not already.
                Me.m_value.MakeDeformable()
            End If

            ' Perform morphing
            xmorph.Morph(Me.m_value)

            ' We're not referencing any other geometry anymore.
            Me.ReferenceID = Guid.Empty
            Me.ClearCaches()

            Return Me
        End Function

#End Region

#Region " Methods "

        ''' <summary>
        ''' Replace this surface with the untrimmed underlying surface.
        ''' </summary>
        ''' <returns>True on success, False on failure.</returns>
        Public Function Untrim() As Boolean
            If (Me.m_value Is Nothing) Then Return False
            ' DuplicateSurface on the face returns the full underlying surface, ignoring trim
            ' loops. ToBrep wraps it back into a single-face Brep that covers the whole parameter
            ' domain.
            Me.m_value = Me.m_value.Faces(0).DuplicateSurface.ToBrep
            ' The untrimmed result no longer matches any document object, so the reference is cut.
            Me.m_ref_guid = Guid.Empty
            ' Cached point tests depended on the old trims, so points that were Exterior may now
            ' lie on the face. Mesh and wires described the trimmed shape as well.
            Me.ClearCaches()
            Return True
        End Function

        ''' <summary>
        ''' Memo of IsPointOnFace results keyed on exact (u, v) pairs. Entries persist until
        ''' ClearCaches runs or a new Value is assigned.
        ''' </summary>
        Private m_UV_LUT As New SortedDictionary(Of uv, Boolean)

        ''' <summary>
        ''' Returns True when the parameter point lies inside or on the trimmed face, and caches
        ''' each answer so repeated queries skip the trim test.
        ''' </summary>
        Public Function IsPointOnFace(u As Double, v As Double) As Boolean
            If (Me.m_value Is Nothing) Then Return False

            Dim key As New uv(u, v)
            Dim val As Boolean
            If (m_UV_LUT.TryGetValue(key, val)) Then Return val
            ' Interior and Boundary both count as on the face; only Exterior gives False. A point
            ' lying exactly on a trim edge therefore returns True.
            val = Not (Me.m_value.Faces(0).IsPointOnFace(u, v) = PointFaceRelation.Exterior)
            m_UV_LUT.Add(key, val)

            Return val
        End Function

        ''' <summary>
        ''' Tests the point against the untrimmed parameter domain only, so points inside the domain
        ''' but cut away by trims still return True.
        ''' </summary>
        Public Function IsPointOnDomain(u As Double, v As Double) As Boolean
            If (Me.m_value Is Nothing) Then Return False

            Dim u_dom As Interval = DirectCast(Me.m_value.Faces(0), Geometry.Surface).Domain(0)
            Dim v_dom As Interval = DirectCast(Me.m_value.Faces(0), Geometry.Surface).Domain(1)

            ' Each bound is widened by 1e-10. With a u domain of [0, 1], u = 1.00000000005 passes
            ' because 1.0000000001 is not less than it, while u = 1.001 fails.
            Dim thr As Double = 0.0000000001
            If (u_dom.Min - thr) > u Then Return False
            If (u_dom.Max + thr) < u Then Return False

            If (v_dom.Min - thr) > v Then Return False
            If (v_dom.Max + thr) < v Then Return False

            Return True
        End Function

#End Region

#Region " GH_ISerializable "

        Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
            ' Only the reference id is written. Locally held geometry is not stored by this
            ' method.
            writer.SetGuid("RefID", ReferenceID)
            Return True
        End Function

        Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            Me.ClearCaches()
            ' Reset happens before reading so that no Brep or caches from a previous state
            ' survive. After Read, the geometry must be fetched again through LoadGeometry.
            Me.ReferenceID = Guid.Empty
            Me.m_value = Nothing
            Me.ClearCaches()

            Me.ReferenceID = reader.GetGuid("RefID")

            Return True
        End Function

#End Region

#Region " IBakeAware "

        Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
            ' Nothing is added to the document for an empty or invalid Brep, and obj_guid is left
            ' untouched in those cases.
            If Me.m_value Is Nothing Then Return False
            If (Me.m_value.IsValid = False) Then Return False
            ' The id Rhino assigns to the new object is handed back through obj_guid.
            obj_guid = doc.Objects.AddBrep(Me.m_value, att)
            Return True
        End Function

#End Region

#Region " IGH_PreviewData "

        ' Bounding box used for preview clipping.
        Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
            Get
                ' Uses the same tight box as Boundingbox, so previews clip to the surface's
                ' extents.
                Return Me.Boundingbox
            End Get
        End Property

        Public Sub DrawViewportMeshes(vp As RhinoViewport, pl As DisplayPipeline, material As DisplayMaterial) Implements IGH_PreviewData.DrawViewportMeshes
            ' Pipelines that cannot shade skip meshing entirely, so no mesh is built for
            ' wireframe-only views.
            If Not pl.SupportsShading Then Exit Sub

            If Me.m_mesh Is Nothing Then
                If (Me.m_mesh Is Nothing) Then
                    If (m_value Is Nothing) Then Exit Sub
                    ' Meshing uses minimal parameters to keep the preview cheap. The mesh is
                    ' cached until ClearCaches or a new Value discards it.
                    Dim bmeshes As Mesh() = Mesh.CreateFromBrep(m_value, GH_MeshingUtil.MinimalMeshParams)
                    If (bmeshes Is Nothing) Then
                        ' A failed mesh is stored as an empty mesh, so meshing is not retried on
                        ' every redraw.
                        Me.m_mesh = New Mesh()
                    ElseIf (bmeshes.Length = 1) Then
                        Me.m_mesh = bmeshes(0)
                    Else
                        ' When the Brep meshes into several pieces, they are appended into one
                        ' mesh so a single draw call shows them all.
                        Me.m_mesh = New Mesh()
                        For Each bmesh As Mesh In bmeshes
                            Me.m_mesh.Append(bmesh)
                        Next
                    End If
                End If
            End If

            If Me.m_mesh Is Nothing Then Exit Sub
            pl.DrawMeshShaded(m_mesh, material)
        End Sub

        Public Sub DrawViewportWires(vp As RhinoViewport, pl As DisplayPipeline, color As System.Drawing.Color, thickness As Integer) Implements IGH_PreviewData.DrawViewportWires
            If Me.m_value Is Nothing Then Exit Sub
            If Me.m_wires Is Nothing Then
                ' Edge curves of the Brep are duplicated once and kept for later redraws. A
                ' trimmed face thus shows its trim boundary, not the underlying surface edges.
                Me.m_wires = m_value.DuplicateEdgeCurves
            End If
            If (Me.m_wires Is Nothing) Then Exit Sub
            For Each crv As Curve In m_wires
                pl.DrawCurve(crv, color, thickness)
            Next
        End Sub

#End Region

#Region " IScriptVariable "

        Public Overrides Function ScriptVariable() As Object
            If (Me.m_value Is Nothing) Then Return Nothing
            ' Scripts receive a shallow duplicate rather than the stored Brep object itself.
            Return Me.m_value.DuplicateShallow()
        End Function

#End Region

#Region " IGH_Goo casting "

        Public Overrides Function CastFrom(source As Object) As Boolean
            Me.ClearCaches()
            ' Caches are cleared before conversion, because the converter writes the result into
            ' this instance.
            Return GH_Convert.ToGHSurface(source, GH_Conversion.Both, Me)
        End Function

        Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
            If (Me.m_value Is Nothing) Then Return False

            ' A target of Object or GeometryBase matches both the Surface and the Brep test, so
            ' it is left to the Brep test and a general request gets the trimmed Brep.
            If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_surface) AndAlso Not GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brep) Then
                ' An exact Surface request gets the untrimmed underlying surface, so the trims are
                ' lost in this cast.
                Dim ptarget As Object = m_value.Faces(0).DuplicateSurface
                target = DirectCast(ptarget, T)
                Return True
            End If

            If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brep) Then
                ' Brep, GeometryBase and Object requests get a shallow duplicate of the trimmed
                ' Brep.
                Dim ptarget As Object = Me.Value.DuplicateShallow()
                target = DirectCast(ptarget, T)
                Return True
            End If

            If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brepface)) Then
                ' No duplicate is made here: the returned face belongs to this instance's Brep.
                Dim ptarget As Object = Me.m_value.Faces(0)
                target = DirectCast(ptarget, T)
                Return True
            End If

            Return False
        End Function

#End Region

        Public Overrides Function EmitProxy() As IGH_GooProxy
            Return New GH_SurfaceProxy(Me)
        End Function

        ''' <summary>
        ''' Property-grid view of a GH_Surface. Every getter reads its owner live, so the values
        ''' follow later changes to the surface.
        ''' </summary>
        Public Class GH_SurfaceProxy
            Inherits GH_GooProxy(Of GH_Surface)

            Public Sub New(Value As GH_Surface)
                MyBase.new(Value)
            End Sub

            Public Overloads Overrides Function FromString(ByVal [in] As String) As Boolean
                ' Text input cannot create a surface, so parsing always fails.
                Return False
            End Function

            <DisplayName("Object ID")> _
            <Category("Reference")> _
            <RefreshProperties(ComponentModel.RefreshProperties.All)> _
            <Description("Object ID of referenced surface")> _
            Public Property ObjectID As String
                Get
                    ' The id is shown only for referenced geometry; local geometry shows "none".
                    If m_owner.IsReferencedGeometry Then Return String.Format("{0}", m_owner.ReferenceID)
                    Return "none"
                End Get
                Set(ByVal value As String)
                    ' Editing the id only applies to surfaces that already reference a document
                    ' object.
                    If m_owner.IsReferencedGeometry = False Then Exit Property
                    Try
                        ' A string that is not a valid Guid throws here and is caught, so the id
                        ' and geometry stay as they were.
                        Dim guid As New System.Guid(value)
                        m_owner.ReferenceID = guid
                        ' Caches are cleared before LoadGeometry, so previews of the old object
                        ' are not shown for the new id.
                        m_owner.ClearCaches()
                        m_owner.LoadGeometry()
                    Catch ex As Exception
                    End Try
                End Set
            End Property

            <Category("Topology")> _
            <Description("Number of edges")> _
            Public ReadOnly Property EdgeCount As Integer
                Get
                    If (m_owner.Value Is Nothing) Then Return 0
                    Return m_owner.Value.Edges.Count
                End Get
            End Property

            <Category("Topology")> _
            <Description("Number of vertices")> _
            Public ReadOnly Property VertexCount() As Integer
                Get
                    If (m_owner.Value Is Nothing) Then Return 0
                    Return 0
                End Get
            End Property

            <Category("Topology")> _
            <Description("Number of loops")> _
            Public ReadOnly Property LoopCount() As Integer
                Get
                    If (m_owner.Value Is Nothing) Then Return 0
                    ' A surface loaded with a Brep always reports one loop.
                    Return 1
                End Get
            End Property

            <Category("Properties")> _
            <Description("Solid (closed) Surface")> _
            Public ReadOnly Property Solid As Boolean
                Get
                    If (m_owner.Value Is Nothing) Then Return False
                    Return m_owner.Value.IsSolid
                End Get
            End Property

            <Category("Properties")> _
            <Description("True if surface is trimmed")> _
            Public ReadOnly Property Trimmed As Boolean
                Get
                    If (m_owner.Value Is Nothing) Then Return False
                    ' IsSurface is True only for a single untrimmed face, so its negation marks a
                    ' trimmed face.
                    Return Not m_owner.Value.IsSurface
                End Get
            End Property

            <Description("Valid surface geometry")> _
            <Category("Properties")> _
            Public ReadOnly Property Planar As Boolean
                Get
                    If (m_owner.Value Is Nothing) Then Return False
                    Return m_owner.Face.IsPlanar
                End Get
            End Property

            <Description("True if surface is singular along u or v")> _
            <Category("Properties")> _
            Public ReadOnly Property Singular As Boolean
                Get
                    If (m_owner.Value Is Nothing) Then Return False
                    ' Direction 0 is u and direction 1 is v. Either direction being singular is
                    ' enough.
                    If (m_owner.Face.IsSingular(0)) Then Return True
                    If (m_owner.Face.IsSingular(1)) Then Return True
                    Return False
                End Get
            End Property

            <Description("True if surface is closed along u or v")> _
            <Category("Properties")> _
            Public ReadOnly Property Closed As Boolean
                Get
                    If (m_owner.Value Is Nothing) Then Return False
                    ' A surface closed in u, such as a cylinder side, counts as closed even when v
                    ' is open.
                    If (m_owner.Face.IsClosed(0)) Then Return True
                    If (m_owner.Face.IsClosed(1)) Then Return True
                    Return False
                End Get
            End Property

            <Description("True if surface is periodic along u or v")> _
            <Category("Properties")> _
            Public ReadOnly Property Periodic As Boolean
                Get
                    If (m_owner.Value Is Nothing) Then Return False
                    If (m_owner.Face.IsPeriodic(0)) Then Return True
                    If (m_owner.Face.IsPeriodic(1)) Then Return True
                    Return False
                End Get
            End Property

            <Description("True if surface is deformable")> _
            <Category("Properties")> _
            Public ReadOnly Property Deformable As Boolean
                Get
                    If (m_owner.Value Is Nothing) Then Return False
                    Return m_owner.Value.IsDeformable
                End Get
            End Property

            <Category("Geometry")> _
            <Description("Surface area")> _
            Public ReadOnly Property Area As String
                Get
                    ' An empty surface shows the text form of NaN rather than a number with units.
                    If (m_owner.Value Is Nothing) Then Return String.Format("{0}", Double.NaN)
                    Dim m As AreaMassProperties = AreaMassProperties.Compute(m_owner.Value)
                    ' The area is formatted to three decimals, followed by the document unit
                    ' symbol squared.
                    Return String.Format("{0:0.000} {1}²", m.Area, GH_Format.RhinoUnitSymbol)
                End Get
            End Property

            <Category("Geometry")> _
            <Description("Surface volume")> _
            Public ReadOnly Property Volume As String
                Get
                    If (m_owner.Value Is Nothing) Then Return String.Format("{0}", Double.NaN)
                    ' A volume is computed only for a closed, manifold Brep. Otherwise the reason
                    ' is returned as text in place of a number.
                    If (Not m_owner.Value.IsSolid) Then Return "Non-solid surface"
                    If (Not m_owner.Value.IsManifold) Then Return "Non-manifold surface"
                    Dim m As VolumeMassProperties = VolumeMassProperties.Compute(m_owner.Value)
                    ' The volume is formatted like the area but with the cubed unit symbol.
                    Return String.Format("{0:0.000} {1}³", m.Volume, GH_Format.RhinoUnitSymbol)
                End Get
            End Property

        End Class

    End Class

End Namespace
