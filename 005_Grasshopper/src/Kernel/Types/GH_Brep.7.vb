Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Rhino.Geometry
Imports Rhino.Collections
Imports Rhino.Display
Imports Rhino.DocObjects
Imports GH_IO.Serialization
Imports System.Runtime.InteropServices
Namespace Grasshopper.Kernel.Types
    ''' <summary>
    ''' Represents a Grasshopper Brep wrapper.
    ''' </summary>
    Public Class GH_Brep
        Inherits GH_GeometricGoo(Of Brep)
        Implements IGH_BakeAwareData, IGH_PreviewData

        ''' <summary>
        ''' Internally stored mesh.
        ''' </summary>
        Protected m_mesh As Mesh

        Protected m_wires As Curve()

        ''' <summary>
        ''' Internally stored reference ID
        ''' </summary>
        Private m_ref_id As Guid = Guid.Empty

#Region "Constructors"
        ''' <summary>
        ''' Initializes a new instance of GH_Brep with no referenced or internally stored geometry.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Initializes a new instance of GH_Brep with internally stored geometry.
        ''' </summary>
        ''' <param name="brep">Geometry used to initialize the Grasshopper Brep.</param>
        Public Sub New(brep As Rhino.Geometry.Brep)
            ' Internal geometry leaves ReferenceID at Guid.Empty.
            MyBase.New(brep)
        End Sub
        ''' <summary>
        ''' Initializes a new instance of GH_Brep with referenced geometry.
        ''' </summary>
        ''' <param name="id">Reference ID</param>
        Public Sub New(id As Guid)
            ' A referenced instance starts with no geometry. Value stays Nothing until
            ' LoadGeometry succeeds.
            m_ref_id = id
        End Sub
        'Brep copy constructor
        ''' <summary>
        ''' Initializes a new instance of GH_Brep by copying all parameters from another GH_Brep.
        ''' </summary>
        ''' <param name="other">GH_Brep instance to copy from.</param>
        Public Sub New(other As GH_Brep)
            If other Is Nothing Then Throw New ArgumentNullException("other")

            Me.ReferenceID = other.ReferenceID
            ' This is a deep copy of the brep and the preview mesh. The wire cache is not copied
            ' and is rebuilt on the next wire draw.
            If (Not (other.m_value Is Nothing)) Then Me.m_value = other.m_value.DuplicateBrep()
            If (Not (other.m_mesh Is Nothing)) Then Me.m_mesh = other.m_mesh.DuplicateMesh()
        End Sub
#End Region
#Region "Casting & Conversion"
        'Brep proxy class
        ''' <summary>
        ''' Represents a Rhino.Geometry.Brep Grasshopper Goo proxy.
        ''' </summary>
        Public Class GH_BrepProxy
            Inherits GH_GooProxy(Of GH_Brep)

#Region "Constructor"
            ''' <summary>
            ''' Constructs a new Proxy for a Grasshopper Brep wrapper.
            ''' </summary>
            ''' <param name="Value"></param>
            Public Sub New(Value As GH_Brep)
                MyBase.New(Value)
            End Sub
#End Region
#Region "Casting & Conversion"
            ''' <summary>
            ''' Breps cannot be created from text in the property grid, so parsing always fails.
            ''' </summary>
            Public Overrides Function FromString([in] As String) As Boolean
                Return False
            End Function
#End Region
#Region "Properties"
            ''' <summary>
            ''' Object ID of referenced Brep.
            ''' </summary>
            <Category("Reference"), DisplayName("Object ID"), Description("Object ID of referenced Brep"), RefreshProperties(RefreshProperties.All)>
            Public Property ObjectID As String
                Get
                    ' Internal geometry has no meaningful ID and reports "none".
                    If (m_owner.IsReferencedGeometry) Then
                        Return String.Format("{0}", m_owner.ReferenceID)
                    End If
                    Return "none"
                End Get
                Set(value As String)
                    ' Only referenced geometry can be retargeted. For internal geometry the new ID
                    ' is ignored.
                    If (Not (m_owner.IsReferencedGeometry)) Then
                        Return
                    End If
                    ' A string that is not a GUID makes New Guid throw before ReferenceID is
                    ' touched. The old reference stays and the failure is silent.
                    Try
                        Dim id As New Guid(value)
                        m_owner.ReferenceID = id
                        ' Caches are cleared before reloading so the preview does not show the
                        ' previous object.
                        m_owner.ClearCaches()
                        m_owner.LoadGeometry()
                    Catch ex As Exception
                    End Try
                End Set
            End Property

            <Category("Topology"), Description("Number of faces")>
            Public ReadOnly Property FaceCount As Integer
                Get
                    If (m_owner.Value Is Nothing) Then
                        Return 0
                    End If
                    Return m_owner.Value.Faces.Count
                End Get
            End Property
            <Category("Topology"), Description("Number of edges")>
            Public ReadOnly Property EdgeCount As Integer
                Get
                    If (m_owner.Value Is Nothing) Then
                        Return 0
                    End If
                    Return m_owner.Value.Edges.Count
                End Get
            End Property
            <Category("Topology"), Description("Number of vertices")>
            Public ReadOnly Property VertexCount As Integer
                Get
                    If (m_owner.Value Is Nothing) Then
                        Return 0
                    End If
                    Return m_owner.Value.Vertices.Count
                End Get
            End Property
            <Category("Topology"), Description("Number of loops")>
            Public ReadOnly Property LoopCount As Integer
                Get
                    If (m_owner.Value Is Nothing) Then
                        Return 0
                    End If
                    Return m_owner.Value.Loops.Count
                End Get
            End Property
            <Category("Topology"), Description("Solid (closed) Brep")>
            Public ReadOnly Property Solid As Boolean
                Get
                    If (m_owner.Value Is Nothing) Then
                        Return False
                    End If
                    Return m_owner.Value.IsSolid
                End Get
            End Property
            <Category("Topology"), Description("Manifold Brep geometry")>
            Public ReadOnly Property Manifold As Boolean
                Get
                    If (m_owner.Value Is Nothing) Then
                        Return False
                    End If
                    Return m_owner.Value.IsManifold
                End Get
            End Property
            <Category("Geometry"), Description("Added surface area of all faces")>
            Public ReadOnly Property Area As String
                Get
                    If (m_owner.Value Is Nothing) Then
                        Return "none"
                    End If

                    ' Mass properties are recomputed on every read of this property.
                    Dim amp As AreaMassProperties = AreaMassProperties.Compute(m_owner.Value)
                    ' For example, an area of 12.34567 is shown as 12.346, followed by the unit
                    ' symbol and ².
                    Return String.Format("{0:0.000} {1}²", amp.Area, GH_Format.RhinoUnitSymbol())
                End Get
            End Property
            <Category("Geometry"), Description("Volume of closed Brep")>
            Public ReadOnly Property Volume As String
                Get
                    If (m_owner.Value Is Nothing) Then
                        Return "none"
                    End If
                    ' Volume is only reported for closed, manifold breps. Other breps get a text
                    ' reason instead of a number.
                    If (Not (m_owner.Value.IsSolid)) Then
                        Return ("Non-solid B-Rep")
                    End If
                    If (Not (m_owner.Value.IsManifold)) Then
                        Return "Non-manifold B-Rep"
                    End If
                    ' This is reached only for solid, manifold breps.
                    Dim vmp As VolumeMassProperties = VolumeMassProperties.Compute(m_owner.Value)
                    Return String.Format("{0:0.000} {1}³", vmp.Volume, GH_Format.RhinoUnitSymbol())
                End Get
            End Property
#End Region
        End Class
#End Region
#Region "Overrides"

        'Object overrides
        ''' <summary>
        ''' Clears all cached values.
        ''' </summary>
        Public Overrides Sub ClearCaches()
            ' The caches hold unmanaged geometry, so they are disposed before being dropped.
            MyBase.ClearCaches()
            If (Not (Me.m_mesh Is Nothing)) Then
                Me.m_mesh.Dispose()
                Me.m_mesh = Nothing
            End If
            If (Not (Me.m_wires Is Nothing)) Then
                For Each crv As Curve In Me.m_wires
                    crv.Dispose()
                Next crv
                Me.m_wires = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Gets or sets the value of this Goo. This property is the preferred way to obtain the underlying data.
        ''' </summary>
        Public Overrides Property Value As Brep
            Get
                Return MyBase.Value
            End Get
            Set(value As Brep)
                MyBase.Value = value
                ' Both caches were built from the previous brep. Setting them to Nothing makes the
                ' draw methods rebuild them from the new value.
                Me.m_mesh = Nothing
                Me.m_wires = Nothing
            End Set
        End Property

        ''' <summary>
        ''' Determines whether this Goo is valid. Goo with invalid geometry will not be sent to the Properties.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                ' An instance with no brep is never valid, so Transform, Morph and BakeGeometry
                ' refuse it.
                If (Me.m_value Is Nothing) Then Return False
                Return Me.m_value.IsValid
            End Get
        End Property

        ''' <summary>
        ''' Gets the world axis-aligned bounding box for this geometry. This may not always be implemented.
        ''' </summary>
        Public Overrides ReadOnly Property Boundingbox As BoundingBox
            Get
                If (Me.m_value Is Nothing) Then Return BoundingBox.Empty
                ' True requests the accurate box rather than the fast estimate, and the preview
                ' clipping box uses it.
                Return Me.m_value.GetBoundingBox(True)
            End Get
        End Property

        ''' <summary>
        ''' Finds the bounding box of the Goo after transformation.
        ''' </summary>
        ''' <param name="xform"></param>
        ''' <returns></returns>
        Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
            If (Me.m_value Is Nothing) Then Return BoundingBox.Empty
            ' An empty instance returns an empty box for any transform.
            Return Me.m_value.GetBoundingBox(xform)
        End Function

        ''' <summary>
        ''' Determines whether this Goo has geometry available.
        ''' Referenced Geometry that is not loaded is not available.
        ''' </summary>
        Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
            Get
                Return Not (Me.m_value Is Nothing)
            End Get
        End Property

        ''' <summary>
        ''' Calls FormatBrep on this instance. This is the preferred way to get a string representation of this Goo.
        ''' </summary>
        ''' <returns>Human readable string representation of this Goo instance.</returns>
        Public Overrides Function ToString() As String
            Return GH_Format.FormatBrep(Me)
        End Function

        ''' <summary>
        ''' Type description used by UI.
        ''' </summary>
        Public Overrides ReadOnly Property TypeDescription As String
            Get
                Return "3D Boundary-Representation"
            End Get
        End Property

        ''' <summary>
        ''' Type name used by UI.
        ''' </summary>
        Public Overrides ReadOnly Property TypeName As String
            Get
                Return "Brep"
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the Reference ID where this brep is stored.
        ''' </summary>
        Public Overrides Property ReferenceID As Guid
            Get
                Return Me.m_ref_id
            End Get
            Set(value As Guid)
                Me.m_ref_id = value
            End Set
        End Property
        ''' <summary>
        ''' Attempts to demand the reference from the supplied Rhino Document.
        ''' </summary>
        ''' <param name="doc"></param>
        ''' <returns>True on success.</returns>
        Public Overrides Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean
            ' Caches from the previous geometry are cleared before reloading, so previews match
            ' the newly loaded object.
            Me.ClearCaches()
            Return GH_Convert.GetBrepFromDocument(doc, Me.ReferenceID, Me.m_value)
        End Function

#End Region
        'static function to create a brep tight bounding box
        Public Shared Function BrepTightBoundingBox([in] As Brep) As BoundingBox
            If [in] Is Nothing Then Throw New ArgumentNullException("in")

            ' This fast, possibly loose box only supplies a center and a scale. The final box
            ' comes from the six closest points.
            Dim bbox As BoundingBox = [in].GetBoundingBox(False)
            ' An invalid estimate, such as for an empty brep, yields an empty box before any
            ' probing.
            If Not bbox.IsValid Then Return BoundingBox.Empty
            Dim center As Point3d = bbox.Center

            ' The probe distance is 100000 times the box diagonal, so each probe is effectively at
            ' infinity along one axis. The closest brep point to it is then close to the extreme
            ' point in that direction. For example, a diagonal of 2 puts the probes 200000 units
            ' from the center.
            Dim planeSize As Double = 100000 * bbox.Max.DistanceTo(bbox.Min)

            Dim points As Point3dList = New Point3dList(6)
            points.Add([in].ClosestPoint(New Point3d(center.X + planeSize, center.Y, center.Z)))
            points.Add([in].ClosestPoint(New Point3d(center.X - planeSize, center.Y, center.Z)))
            points.Add([in].ClosestPoint(New Point3d(center.X, center.Y + planeSize, center.Z)))
            points.Add([in].ClosestPoint(New Point3d(center.X, center.Y - planeSize, center.Z)))
            points.Add([in].ClosestPoint(New Point3d(center.X, center.Y, center.Z + planeSize)))
            points.Add([in].ClosestPoint(New Point3d(center.X, center.Y, center.Z - planeSize)))

            ' The loop runs backwards so RemoveAt does not shift the points still to be checked.
            ' Failed ClosestPoint results are invalid and get removed here.
            For i As Integer = points.Count - 1 To 0 Step -1
                If Not points(i).IsValid Then
                    points.RemoveAt(i)
                End If
            Next
            ' If every probe failed, the result is an empty box rather than one built from no
            ' points.
            If points.Count = 0 Then Return BoundingBox.Empty
            Return points.BoundingBox
        End Function

#Region "Additional Methods"

        ''' <summary>
        ''' Applies a transformation matrix to this geometry, if that is supported.
        ''' </summary>
        ''' <param name="xform">Transformation to apply.</param>
        Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
            ' This changes the instance in place and returns Me. Callers that need the original
            ' must duplicate first. Null or invalid geometry returns Nothing and is left
            ' untouched.
            If (Not (Me.IsValid)) Then
                Return Nothing
            End If

            ' Shears, projections and non-uniform scales need a deformable brep, so MakeDeformable
            ' runs first. Similarity transforms such as moves, rotations and uniform scales skip
            ' it and keep the original surface types.
            If (xform.SimilarityType = TransformSimilarityType.NotSimilarity) Then
                If (Not (Me.m_value.IsDeformable)) Then
                    Me.m_value.MakeDeformable()
                End If
            End If

            Me.m_value.Transform(xform)

            ' A mirroring transform turns the faces inside out. Flip reverses every face again so
            ' the normals keep their orientation relative to the volume.
            If (xform.SimilarityType = TransformSimilarityType.OrientationReversing) Then
                Me.m_value.Flip()
            End If
            ' The transformed shape no longer matches the document object. Dropping the reference
            ' stops a later LoadGeometry from restoring the untransformed original.
            Me.ReferenceID = Guid.Empty
            Me.ClearCaches()
            Return Me
        End Function

        ''' <summary>
        ''' Applies a morph to this geometry, if that is supported.
        ''' </summary>
        ''' <param name="xmorph">Morph to apply.</param>
        Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
            If (Not (Me.IsValid)) Then
                Return Nothing
            End If
            ' Morphs bend geometry freely, so the brep is always made deformable first.
            If (Not (Me.m_value.IsDeformable)) Then
                Me.m_value.MakeDeformable()
            End If

            xmorph.Morph(Me.m_value)
            ' The morphed shape no longer matches the document object, so the reference is
            ' dropped.
            Me.ReferenceID = Guid.Empty
            Me.ClearCaches()
            Return Me
        End Function

        ''' <summary>
        ''' Attempt to cast the source to fit this Goo.
        ''' This method will always be invoked with a valid source instance, 
        ''' so the method is guaranteed to get what it asks for.
        ''' </summary>
        ''' <param name="source">Source instance. This is guaranteed to not be null.</param>
        ''' <returns>True on success. False on failure.</returns>
        Public Overrides Function CastFrom(source As Object) As Boolean
            Me.ClearCaches()
            Return GH_Convert.ToGHBrep(source, GH_Conversion.Both, Me)
        End Function

        ''' <summary>
        ''' Attempt to cast this Goo to fit the target.
        ''' This method will always be invoked with a legal target type.
        ''' </summary>
        ''' <typeparam name="T">Type of target.</typeparam>
        ''' <param name="target">Target storage location. This should be assigned a value on success.</param>
        ''' <returns>True on success.
        ''' <para>Note: Only its presence has signature meaning. The value will get discarded.</para></returns>
        Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
            If (Me.m_value Is Nothing) Then Return False

            ' Only targets that can hold a Rhino Brep succeed, such as Brep, GeometryBase or
            ' Object. They receive a shallow duplicate, not m_value itself.
            If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_brep) Then
                Dim data As Object = Me.m_value.DuplicateShallow()
                target = DirectCast(data, T)
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' ScriptVariable should provide an instance that is of similar type as
        ''' to what is derived by a regular Param casting to this Goo.
        ''' </summary>
        ''' <returns>An instance with similar basic type as this Goo instance represents.</returns>
        Public Overrides Function ScriptVariable() As Object
            ' Empty goo gives Nothing to scripts instead of an empty brep.
            If (Me.m_value Is Nothing) Then Return Nothing
            Return Me.m_value.DuplicateShallow()
        End Function

#End Region

#Region "Serialization"

        ''' <summary>
        ''' Write the definition of the instance to a binary writer.
        ''' </summary>
        ''' <param name="writer">Writer to receive the data.</param>
        Public Overrides Function Write(writer As GH_IWriter) As Boolean
            ' The reference ID is written next to the geometry, so internally stored breps survive.
            writer.SetGuid("RefID", Me.ReferenceID)
            GH_Convert.WriteCommonObject(Of Brep)(writer, Me.m_value)
            Return True
        End Function
        ''' <summary>
        ''' Read the definition of the instance from a binary reader.
        ''' </summary>
        ''' <param name="reader">Reader to retrieve the data from.</param>
        Public Overrides Function Read(reader As GH_IReader) As Boolean
            ' Old geometry and caches are discarded before the ID and the stored geometry are read.
            Me.ClearCaches()
            Me.ReferenceID = Guid.Empty
            Me.Value = Nothing
            Me.ReferenceID = reader.GetGuid("RefID")
            GH_Convert.ReadCommonObject(Of Brep)(reader, Me.m_value)
            Return True
        End Function

#End Region

#Region "Interface Implementations"

        ''' <summary>
        ''' Bakes referenced geometry to a Rhino document.
        ''' </summary>
        ''' <param name="doc">Document to bake to. This can be assumed to be a Rhino document.</param>
        ''' <param name="att"></param>
        ''' <param name="obj_guid">String to put generated object guid into.</param>
        Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
            ' Null or invalid geometry is never added to the document.
            If (Not (Me.IsValid)) Then Return False
            obj_guid = doc.Objects.AddBrep(Me.m_value, att)
            Return True
        End Function

        ''' <summary>
        ''' BoundingBox providing clipping information for preview.
        ''' </summary>
        Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
            Get
                Return Me.Boundingbox
            End Get
        End Property
        ''' <summary>
        ''' Draw implementations should assign the preview layer that corresponds to its material.
        ''' This ensures that objects are always drawn with the correct material.
        ''' </summary>
        ''' <param name="vp"></param>
        ''' <param name="pl"></param>
        ''' <param name="material"></param>
        Public Sub DrawViewportMeshes(vp As Rhino.Display.RhinoViewport, pl As Rhino.Display.DisplayPipeline, material As DisplayMaterial) Implements IGH_PreviewData.DrawViewportMeshes
            ' The mesh is only built lazily when the pipeline actually shades. Wire-only views
            ' never pay for meshing.
            If (pl.SupportsShading) Then
                If (Me.m_mesh Is Nothing) Then
                    If (Me.m_value Is Nothing) Then Return

                    Dim ms() As Mesh = Rhino.Geometry.Mesh.CreateFromBrep(Me.m_value, GH_MeshingUtil.MinimalMeshParams())
                    ' Meshing can fail. An empty mesh is cached then, so the failed meshing is not
                    ' retried on every redraw.
                    If (ms Is Nothing) Then
                        Me.m_mesh = New Mesh()
                    ElseIf (ms.Length = 1) Then
                        Me.m_mesh = ms(0)
                    Else
                        Me.m_mesh = New Mesh()
                        For Each m As Mesh In ms
                            Me.m_mesh.Append(m)
                        Next m
                    End If
                End If
                If (Me.m_mesh Is Nothing) Then Return
                pl.DrawMeshShaded(Me.m_mesh, material)
            End If
        End Sub
        ''' <summary>
        ''' Draw implementations should use the argb tuple and thickness to draw their geometry.
        ''' </summary>
        ''' <param name="vp"></param>
        ''' <param name="pl"></param>
        ''' <param name="color"></param>
        ''' <param name="thickness"></param>
        Public Sub DrawViewportWires(vp As Rhino.Display.RhinoViewport, pl As Rhino.Display.DisplayPipeline, color As Color, thickness As Integer) Implements IGH_PreviewData.DrawViewportWires
            If (Me.m_value Is Nothing) Then Return
            ' Edge curves are extracted once and reused until ClearCaches or the Value setter
            ' resets them.
            If (Me.m_wires Is Nothing) Then
                Me.m_wires = Me.m_value.DuplicateEdgeCurves()
            End If
            If (Me.m_wires Is Nothing) Then Return
            For Each crv As Curve In Me.m_wires
                pl.DrawCurve(crv, color, thickness)
            Next crv
        End Sub

#End Region

#Region "IGH_GeometricGoo"
        ''' <summary>
        ''' Creates a new duplicate of this geometry.
        ''' </summary>
        ''' <returns>A Grasshopper Geometry Object that contains a copy of this geometry.</returns>
        Public Overrides Function Duplicate() As IGH_Goo
            Return Me.DuplicateBrep()
        End Function
        ''' <summary>
        ''' Creates a new duplicate of this geometry
        ''' </summary>
        ''' <returns>A Grasshopper Geometry Object that contains a copy of this geometry.</returns>
        Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
            Return Me.DuplicateBrep()
        End Function
        ''' <summary>
        ''' Creates a new duplicate of this geometry.
        ''' </summary>
        ''' <returns></returns>
        Public Function DuplicateBrep() As GH_Brep
            ' Duplicate, DuplicateGeometry and DuplicateBrep all go through the copy constructor,
            ' so they copy identically.
            Return New GH_Brep(Me)
        End Function

        Public Overrides Function EmitProxy() As IGH_GooProxy
            Return New GH_Brep.GH_BrepProxy(Me)
        End Function
#End Region

    End Class

End Namespace
