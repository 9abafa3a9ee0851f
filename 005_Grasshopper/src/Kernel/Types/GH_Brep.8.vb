' Holds a Rhino Brep for Grasshopper data flow, either as geometry stored in the instance or as a
' Rhino document object identified by a Guid and fetched through LoadGeometry. A shaded preview
' mesh and edge curves are built lazily on the first draw and cached in m_mesh and m_wires.
' Setting Value, LoadGeometry, Transform, Morph, CastFrom and Read all clear those caches, so the
' next draw rebuilds them from the current Brep. Transform and Morph edit the Brep in place and
' drop the document reference, because the geometry no longer matches the object it came from. A
' nested proxy shows the reference id, topology counts and area or volume in a property grid.
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Collections

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Imports GH_IO.Serialization

Imports System

Namespace Grasshopper.Kernel.Types
    ''' <summary>
    ''' Defines a Brep type wrapper with various Grasshopper typical behaviours
    ''' </summary>
    Public Class GH_Brep
        Inherits GH_GeometricGoo(Of Brep)
        Implements IGH_BakeAwareData
        Implements IGH_PreviewData


#Region " Constructors "
        ''' <summary>
        ''' Constructs a new empty Brep holder.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Constructs a new Brep holder around a Brep geometry object.
        ''' </summary>
        ''' <param name="brep">Brep object to assign as internal content.</param>
        Public Sub New(ByVal brep As Brep)
            MyBase.New(brep)
        End Sub
        ''' <summary>
        ''' Constructs a new Brep holder which contains a Brep lying on the Rhino document.
        ''' </summary>
        ''' <param name="id">Identifier of Brep on Rhino document.</param>
        Public Sub New(ByVal id As Guid)
            ' Only the reference id is kept here; m_value stays Nothing until LoadGeometry fetches
            ' the Brep from the document.
            MyBase.New()
            Me.m_ref_id = id
        End Sub
        ''' <summary>
        ''' Constructs an exact duplicate of another Brep holder.
        ''' </summary>
        ''' <param name="other">Brep to duplicate</param>
        Public Sub New(ByVal other As GH_Brep)
            MyBase.New()
            ' A null source throws at once, before anything is copied.
            If (other Is Nothing) Then Throw New ArgumentNullException("other")

            Me.ReferenceID = other.ReferenceID
            ' The Brep and the cached mesh are deep duplicated, so disposing one holder's caches
            ' never affects the other. m_wires is not copied and stays Nothing, so the copy
            ' rebuilds its edge curves on its first wire draw.
            If (other.m_value IsNot Nothing) Then m_value = other.m_value.DuplicateBrep()
            If (other.m_mesh IsNot Nothing) Then m_mesh = other.m_mesh.DuplicateMesh()
        End Sub

        ''' <summary>
        ''' Required by IGH_Goo.
        ''' Ensures that this instance of GH_Brep is effectively a 
        ''' true duplicate of whatever it is referring to.
        ''' </summary>
        Public Overrides Function Duplicate() As IGH_Goo
            ' Routes through the copy constructor, so the copy keeps the reference id and owns its
            ' own geometry.
            Return DuplicateBrep()
        End Function
        Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
            Return DuplicateBrep()
        End Function

        ''' <summary>
        ''' Creates a separate copy of this GH_Brep which shares no
        ''' references with the original.
        ''' </summary>
        Public Function DuplicateBrep() As GH_Brep
            Return New GH_Brep(Me)
        End Function
#End Region

#Region " Caching "
        ''' <summary>
        ''' Invoked when the cache must be cleared.  Ensure that any pointers to
        ''' the underlying Brep geometry are destroyed when this call is invoked.
        ''' Failure to do so may abort garbage collection.
        ''' </summary>
        Public Overrides Sub ClearCaches()
            MyBase.ClearCaches()
            ' Each cached object is disposed and then set to Nothing. The draw methods treat
            ' Nothing as "not built yet", so they rebuild instead of using disposed objects.
            If (m_mesh IsNot Nothing) Then m_mesh.Dispose()
            m_mesh = Nothing

            If (m_wires IsNot Nothing) Then
                For Each crv As Rhino.Geometry.Curve In m_wires
                    crv.Dispose()
                Next
            End If
            m_wires = Nothing
        End Sub

        ''' <summary>
        ''' Shaded preview mesh built by DrawViewportMeshes; Nothing means it has not been built for
        ''' the current Brep.
        ''' </summary>
        Private m_mesh As Rhino.Geometry.Mesh
        ''' <summary>
        ''' Edge curves built by DrawViewportWires from DuplicateEdgeCurves; Nothing means not yet
        ''' built.
        ''' </summary>
        Private m_wires As Rhino.Geometry.Curve()
#End Region

#Region " Properties "
        ''' <summary>
        ''' Access inner GeometryBase content with proper type safety.
        ''' </summary>
        Public Overrides Property Value() As Brep
            Get
                Return MyBase.Value
            End Get
            Set(ByVal value As Brep)
                ' The cached mesh and wires belong to the previous Brep. They are disposed and reset
                ' so the next draw rebuilds them from the new value.
                ClearCaches()
                MyBase.Value = value
            End Set
        End Property

        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                ' An empty holder is invalid; Transform, Morph and BakeGeometry rely on this check
                ' before touching m_value.
                If (Me.m_value Is Nothing) Then Return False
                Return Me.m_value.IsValid
            End Get
        End Property

        Public Overrides ReadOnly Property Boundingbox() As BoundingBox
            Get
                If (Me.m_value Is Nothing) Then Return BoundingBox.Empty
                ' The accurate box (True) is used here, so the same box serves ClippingBox for
                ' previews.
                Return Me.m_value.GetBoundingBox(True)
            End Get
        End Property
        Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
            If (Me.m_value Is Nothing) Then Return BoundingBox.Empty
            Return Me.m_value.GetBoundingBox(xform)
        End Function

        Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
            Get
                ' Counts as loaded whenever a Brep is held, whether or not a reference id is also
                ' set.
                Return (Me.m_value IsNot Nothing)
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
#End Region

#Region "Reference"
        ''' <summary>
        ''' Guid.Empty means the Brep is not tied to any document object.
        ''' </summary>
        Private m_ref_id As Guid = Guid.Empty

        Public Overrides Property ReferenceID() As Guid
            Get
                Return Me.m_ref_id
            End Get
            Set(ByVal value As Guid)
                Me.m_ref_id = value
            End Set
        End Property
        Public Overrides Function LoadGeometry(ByVal doc As RhinoDoc) As Boolean
            ' m_value is passed ByRef straight into the lookup, bypassing the Value setter, so the
            ' caches must be cleared here explicitly. The result is whatever the lookup reports.
            ClearCaches()
            Return GH_Convert.GetBrepFromDocument(doc, Me.ReferenceID, Me.m_value)
        End Function
#End Region

#Region " Shared Casting methods "

        Public Shared Function BrepTightBoundingBox(ByVal [in] As Brep) As BoundingBox
            If ([in] Is Nothing) Then Throw New ArgumentNullException("in")

            ' The loose box is cheap but can be larger than the Brep; it only supplies a centre
            ' and a scale for the probe points below.
            Dim loose_bbox As BoundingBox = [in].GetBoundingBox(False)
            If Not loose_bbox.IsValid Then Return BoundingBox.Empty

            'sample the brep from far away points around the loose box
            Dim center As Point3d = loose_bbox.Center
            ' Probes sit 100000 diagonals away. For example, a loose box with diagonal 2 gives
            ' dist 200000. At that range the closest point to a probe on +X is approximately the
            ' Brep point with the largest X, and likewise for the other five directions.
            Dim dist As Double = 100000.0 * (loose_bbox.Max.DistanceTo(loose_bbox.Min))

            Dim pts As Point3dList = New Point3dList(6)
            pts.Add([in].ClosestPoint(New Point3d(center.X + dist, center.Y, center.Z)))
            pts.Add([in].ClosestPoint(New Point3d(center.X - dist, center.Y, center.Z)))
            pts.Add([in].ClosestPoint(New Point3d(center.X, center.Y + dist, center.Z)))
            pts.Add([in].ClosestPoint(New Point3d(center.X, center.Y - dist, center.Z)))
            pts.Add([in].ClosestPoint(New Point3d(center.X, center.Y, center.Z + dist)))
            pts.Add([in].ClosestPoint(New Point3d(center.X, center.Y, center.Z - dist)))

            ' Walks backwards so RemoveAt never shifts an index that has not been checked yet.
            For i As Integer = pts.Count - 1 To 0 Step -1
                If Not pts(i).IsValid Then pts.RemoveAt(i)
            Next

            If pts.Count = 0 Then Return BoundingBox.Empty
            ' The box spans only the surviving extreme points, so it fits the Brep more tightly
            ' than the loose box.
            Return pts.BoundingBox
        End Function
#End Region

#Region " Math "
        Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
            If (Not Me.IsValid) Then Return Nothing
            ' A non-similarity transform, such as a non-uniform scale, needs a deformable Brep, so
            ' MakeDeformable is called first when needed.
            If (xform.SimilarityType = TransformSimilarityType.NotSimilarity AndAlso Not m_value.IsDeformable) Then
                m_value.MakeDeformable()
            End If

            m_value.Transform(xform)
            ' A mirroring transform reverses the computed face normals, so Flip restores their
            ' original sense relative to the geometry.
            If (xform.SimilarityType = TransformSimilarityType.OrientationReversing) Then m_value.Flip()

            ' The Brep now differs from the document object, so the reference is dropped. This
            ' same instance is returned, not a copy.
            Me.ReferenceID = Guid.Empty
            Me.ClearCaches()
            Return Me
        End Function
        Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
            If (Not Me.IsValid) Then Return Nothing
            ' A space morph always needs a deformable Brep, whatever kind of morph it is.
            If (Not m_value.IsDeformable) Then m_value.MakeDeformable()

            xmorph.Morph(m_value)

            Me.ReferenceID = Guid.Empty
            Me.ClearCaches()
            Return Me
        End Function
#End Region

#Region " Casting "
        Public Overrides Function CastFrom(ByVal source As Object) As Boolean
            ClearCaches()
            ' This instance is passed as the conversion target, so the caches are cleared first in
            ' case its Brep is replaced.
            Return GH_Convert.ToGHBrep(source, GH_Conversion.Both, Me)
        End Function
        Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
            If (Me.m_value Is Nothing) Then Return False

            ' Succeeds only when T is assignable from GH_TypeLib.t_rc_brep. For any other T,
            ' target is left untouched and False is returned.
            If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brep) Then
                ' Hands out a DuplicateShallow copy rather than m_value itself.
                Dim brep As Object = Me.m_value.DuplicateShallow()
                target = CType(brep, T)
                Return True
            End If

            Return False
        End Function
        Public Overrides Function ScriptVariable() As Object
            If (Me.m_value Is Nothing) Then Return Nothing
            ' Scripts receive the same kind of shallow duplicate; an empty holder gives Nothing.
            Return Me.m_value.DuplicateShallow
        End Function
#End Region

#Region " IO "
        Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
            ' The document reference is stored next to the Brep, so one that is not referenced keeps
            ' its geometry.
            writer.SetGuid("RefID", Me.ReferenceID)
            ' Writes the Brep after the "RefID" entry; Read uses the same key and the same
            ' common-object reader.
            GH_Convert.WriteCommonObject(Of Brep)(writer, Me.m_value)
            Return True
        End Function
        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
            ClearCaches()
            ' The previous reference, value and caches are all reset, so nothing from before the
            ' read survives. Stored geometry is read back; a referenced Brep is fetched again
            ' through LoadGeometry.
            Me.ReferenceID = Guid.Empty
            ' Goes through the Value setter, which also calls ClearCaches.
            Me.Value = Nothing
            Me.ReferenceID = reader.GetGuid("RefID")
            ' Reads into m_value ByRef, so the setter is bypassed; the caches were already cleared
            ' above.
            GH_Convert.ReadCommonObject(Of Brep)(reader, Me.m_value)
            Return True
        End Function
#End Region

#Region " Baking and Clipping "
        Public Function BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
            ' Nothing is added to the document for an empty or invalid Brep.
            If (Not Me.IsValid) Then Return False

            ' The id of the new document object is returned through obj_guid; this holder's own
            ' ReferenceID is not changed by baking.
            obj_guid = doc.Objects.AddBrep(Me.m_value, att)

            Return True
        End Function
        Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
            Get
                Return Me.Boundingbox
            End Get
        End Property
        Public Sub DrawViewportMeshes(ByVal vp As Display.RhinoViewport, ByVal pl As Display.DisplayPipeline, ByVal material As Display.DisplayMaterial) Implements IGH_PreviewData.DrawViewportMeshes
            ' Shaded meshes are drawn only in pipelines that support shading, and the mesh is
            ' built only in those pipelines.
            If (pl.SupportsShading) Then
                If (m_mesh Is Nothing) Then
                    If (m_value Is Nothing) Then Return
                    ' Meshing runs once per Brep, using GH_MeshingUtil.MinimalMeshParams, and the
                    ' result is cached in m_mesh until a cache clear.
                    Dim mesh_array As Mesh() = Rhino.Geometry.Mesh.CreateFromBrep(m_value, GH_MeshingUtil.MinimalMeshParams())
                    If (mesh_array Is Nothing) Then
                        ' A failed meshing is cached as an empty mesh, so meshing is not retried
                        ' on every redraw.
                        m_mesh = New Mesh
                    ElseIf (mesh_array.Length = 1) Then
                        m_mesh = mesh_array(0)
                    Else
                        ' CreateFromBrep returns one mesh per face, for example six for a box.
                        ' These pieces are appended into a single mesh so that one draw call
                        ' covers the whole Brep.
                        m_mesh = New Mesh
                        For Each piece As Mesh In mesh_array
                            m_mesh.Append(piece)
                        Next
                    End If
                End If
                If (m_mesh Is Nothing) Then Return
                pl.DrawMeshShaded(m_mesh, material)
            End If
        End Sub
        Public Sub DrawViewportWires(ByVal vp As Display.RhinoViewport, ByVal pl As Display.DisplayPipeline, ByVal color As System.Drawing.Color, ByVal thickness As Integer) Implements IGH_PreviewData.DrawViewportWires
            If (m_value Is Nothing) Then Return
            ' If DuplicateEdgeCurves returns Nothing, m_wires stays Nothing and the next draw
            ' tries again.
            If (m_wires Is Nothing) Then m_wires = m_value.DuplicateEdgeCurves()
            If (m_wires Is Nothing) Then Return

            For Each crv As Rhino.Geometry.Curve In m_wires
                pl.DrawCurve(crv, color, thickness)
            Next
        End Sub
#End Region

#Region " Proxy "
        Public Overrides Function EmitProxy() As IGH_GooProxy
            Return New GH_BrepProxy(Me)
        End Function
        ''' <summary>
        ''' Property-grid wrapper around a GH_Brep, reached through m_owner; every topology and
        ''' geometry property reads the owner's current Value.
        ''' </summary>
        Public Class GH_BrepProxy
            Inherits GH_GooProxy(Of GH_Brep)

            Public Sub New(ByVal Value As GH_Brep)
                MyBase.New(Value)
            End Sub

            Public Overrides Function FromString(ByVal [in] As String) As Boolean
                ' Text input is never accepted, so a Brep cannot be typed into the grid.
                Return False
            End Function

            <System.ComponentModel.Category("Reference"), _
             System.ComponentModel.Description("Object ID of referenced Brep"), _
             System.ComponentModel.DisplayName("Object ID"), _
             System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
            Public Property ObjectID() As String
                Get
                    If m_owner.IsReferencedGeometry Then
                        ' The id is shown only for referenced geometry; stored Breps display
                        ' "none".
                        Return String.Format("{0}", m_owner.ReferenceID)
                    End If
                    Return "none"
                End Get
                Set(ByVal value As String)
                    ' Edits are ignored unless the owner is already referenced, so this setter
                    ' cannot turn a stored Brep into a referenced one.
                    If Not m_owner.IsReferencedGeometry Then Return
                    Try
                        ' A string that is not a valid Guid throws here and is swallowed below,
                        ' leaving the owner unchanged.
                        Dim new_id As New Guid(value)

                        m_owner.ReferenceID = new_id
                        ' The old caches belong to the previous object and are cleared before the
                        ' new one is loaded.
                        m_owner.ClearCaches()

                        m_owner.LoadGeometry()
                    Catch ex As Exception
                    End Try
                End Set
            End Property

            <System.ComponentModel.Category("Topology"), _
             System.ComponentModel.Description("Number of faces")> _
            Public ReadOnly Property FaceCount() As Integer
                Get
                    ' An empty holder reports zero for this and the other counts.
                    If (m_owner.Value Is Nothing) Then Return 0
                    Return m_owner.Value.Faces.Count
                End Get
            End Property
            <System.ComponentModel.Category("Topology"), _
             System.ComponentModel.Description("Number of edges")> _
            Public ReadOnly Property EdgeCount() As Integer
                Get
                    If (m_owner.Value Is Nothing) Then Return 0
                    Return m_owner.Value.Edges.Count
                End Get
            End Property
            <System.ComponentModel.Category("Topology"), _
             System.ComponentModel.Description("Number of vertices")> _
            Public ReadOnly Property VertexCount() As Integer
                Get
                    If (m_owner.Value Is Nothing) Then Return 0
                    Return m_owner.Value.Vertices.Count
                End Get
            End Property
            <System.ComponentModel.Category("Topology"), _
             System.ComponentModel.Description("Number of loops")> _
            Public ReadOnly Property LoopCount() As Integer
                Get
                    If (m_owner.Value Is Nothing) Then Return 0
                    Return m_owner.Value.Loops.Count
                End Get
            End Property
            <System.ComponentModel.Category("Topology"), _
             System.ComponentModel.Description("Solid (closed) Brep")> _
            Public ReadOnly Property Solid() As Boolean
                Get
                    ' Solid is reported as False when no Brep is held.
                    If (m_owner.Value Is Nothing) Then Return False
                    Return m_owner.Value.IsSolid
                End Get
            End Property
            <System.ComponentModel.Category("Topology"), _
             System.ComponentModel.Description("Manifold Brep geometry")> _
            Public ReadOnly Property Manifold() As Boolean
                Get
                    If (m_owner.Value Is Nothing) Then Return False
                    Return m_owner.Value.IsManifold
                End Get
            End Property

            <System.ComponentModel.Category("Geometry"), _
             System.ComponentModel.Description("Added surface area of all faces")> _
            Public ReadOnly Property Area() As String
                Get
                    If (m_owner.Value Is Nothing) Then Return "none"

                    ' The area is the total over all faces, formatted to three decimals with the
                    ' Rhino unit symbol squared.
                    Dim amp As AreaMassProperties = AreaMassProperties.Compute(m_owner.Value)
                    Return String.Format("{0:0.000} {1}²", amp.Area, GH_Format.RhinoUnitSymbol())
                End Get
            End Property
            <System.ComponentModel.Category("Geometry"), _
             System.ComponentModel.Description("Volume of closed Brep")> _
            Public ReadOnly Property Volume() As String
                Get
                    If (m_owner.Value Is Nothing) Then Return "none"
                    ' The checks run in order, so a Brep that is both open and non-manifold
                    ' reports "Non-solid B-Rep". A volume is computed only for a solid, manifold
                    ' Brep.
                    If Not m_owner.Value.IsSolid Then Return "Non-solid B-Rep"
                    If Not m_owner.Value.IsManifold Then Return "Non-manifold B-Rep"

                    Dim vmp As VolumeMassProperties = VolumeMassProperties.Compute(m_owner.Value)
                    Return String.Format("{0:0.000} {1}³", vmp.Volume, GH_Format.RhinoUnitSymbol())
                End Get
            End Property
        End Class
#End Region

    End Class

End Namespace
