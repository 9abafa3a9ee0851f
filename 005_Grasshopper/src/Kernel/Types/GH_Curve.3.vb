' Wraps a Rhino curve for Grasshopper data, either as an owned copy or as a reference to a
' document object identified by a Guid, optionally narrowed to one brep edge by index. Referenced
' wrappers fetch their curve through LoadGeometry and drop it again in ClearCaches. Assigning
' Value, transforming or morphing detaches the wrapper from its reference. Serialization always
' stores the reference fields but stores curve bytes only for unreferenced curves. A nested proxy
' shows reference and shape facts in the property editor, and the baking and preview members add
' or draw the held curve.
Imports System.Drawing
Imports GH_IO
Imports GH_IO.Serialization

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.GUI

Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types
    ''' <summary>
    ''' Defines a Curve Goo wrapper class.
    ''' </summary>
    Public Class GH_Curve
        Inherits GH_GeometricGoo(Of Curve)
        Implements IGH_BakeAwareData, IGH_PreviewData

#Region "constructors"
        ''' <summary>
        ''' Initializes a new instance of a Grasshopper Curve wrapper.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Initializes a new instance of a Grasshopper Curve wrapper.
        ''' </summary>
        ''' <param name="curve">Curve to wrap (reference is duplicated)</param>
        Public Sub New(ByVal curve As Curve)
            ' Stores a duplicate, so later edits to the caller's curve do not reach the wrapper.
            ' Passing Nothing fails here, because DuplicateCurve is called on it.
            MyBase.New(curve.DuplicateCurve())
        End Sub
        ''' <summary>
        ''' Initializes a new Grasshopper Curve wrapper that always references a scene object.
        ''' </summary>
        ''' <param name="ref_guid">Reference document geometry to always fetch data from</param>
        Sub New(ByVal ref_guid As Guid)
            ' Only the reference is set; m_value stays Nothing until LoadGeometry fills it.
            m_ref_guid = ref_guid
        End Sub
        ''' <summary>
        ''' Initializes a new Grasshopper Curve wrapper that always references a scene object.
        ''' </summary>
        ''' <param name="ref_guid">Reference document geometry to always fetch data from</param>
        ''' <param name="ref_edge">Additional index, pointing to Edge index.</param>
        Sub New(ByVal ref_guid As Guid, ByVal ref_edge As Integer)
            m_ref_guid = ref_guid
            ' The edge index is only consulted when the referenced object turns out to be a brep.
            m_ref_edge = ref_edge
        End Sub
        ''' <summary>
        ''' Initializes a new Grasshopper curve wrapper from another curve wrapper.
        ''' </summary>
        ''' <param name="other">GH_Curve to duplicate.</param>
        Public Sub New(ByVal other As GH_Curve)
            ' Makes a deep copy of the curve and copies the reference fields, so the duplicate and
            ' the original can be changed independently.
            m_value = other.m_value
            If (m_value IsNot Nothing) Then
                m_value = m_value.DuplicateCurve
            End If
            m_ref_guid = other.m_ref_guid
            m_ref_edge = other.m_ref_edge
        End Sub
#End Region
#Region "Geometry Properties"
        Public Overrides Function Duplicate() As IGH_Goo
            ' Both duplication entry points go through the copy constructor, so every copy is
            ' deep.
            Return DuplicateCurve()
        End Function
        Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
            Return DuplicateCurve()
        End Function
        Public Function DuplicateCurve() As GH_Curve
            Return New GH_Curve(Me)
        End Function

        ''' <summary>
        ''' Gets a value indicating whether the data is valid. The data is valid when it is not null and when the underlying geometry is valid.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                If (m_value Is Nothing) Then Return False
                If (m_value.IsValid = False) Then Return False
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property IsValidWhyNot() As String
            Get
                Return GH_Format.FormatCurveValidity(m_value, "Curve")
            End Get
        End Property
        Public Overrides ReadOnly Property Boundingbox() As BoundingBox
            Get
                If (m_value Is Nothing) Then Return Rhino.Geometry.BoundingBox.Empty
                ' Passing True asks for an accurate box rather than a quick estimate; an empty
                ' wrapper yields BoundingBox.Empty.
                Return m_value.GetBoundingBox(True)
            End Get
        End Property
        Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
            If (m_value Is Nothing) Then Return Rhino.Geometry.BoundingBox.Empty
            ' Measures the curve as if transformed, without changing the stored curve.
            Return m_value.GetBoundingBox(xform)
        End Function
        ''' <summary>
        ''' Gets or sets the actual underlying Geometry base.
        ''' </summary>
        Public Overrides Property Value() As Curve
            Get
                Return m_value
            End Get
            Set(ByVal value As Curve)
                m_value = value
                ' Assigning a curve cuts the link to the document. Without this, ClearCaches or
                ' LoadGeometry could later discard or replace the assigned curve.
                m_ref_guid = Guid.Empty
                m_ref_edge = -1
            End Set
        End Property
        ''' <summary>
        ''' Gets the type description of this type. This is a human readable 
        ''' description of the type.
        '''  Particularly relevant for structured types.
        ''' </summary>
        Public Overrides ReadOnly Property TypeDescription() As String
            Get
                Return "Common denominator of all 3D curve types"
            End Get
        End Property
        ''' <summary>
        ''' Gets the type name of this Goo instance. This is a human readable short name.
        ''' Examples: Brep, Point, Integer, Surface.
        '''  Particularly relevant for structured types.
        ''' </summary>
        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "Curve"
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return GH_Format.FormatCurve(Me)
        End Function

#End Region
#Region "Reference"
        ''' <summary>
        ''' Gets or sets a reference to a Document Non-Brep Geometry object. 
        ''' </summary>
        Public Overrides Property ReferenceID() As Guid
            Get
                Return m_ref_guid
            End Get
            Set(ByVal value As Guid)
                ' Changing the ID leaves the edge index and any cached curve untouched. The
                ' proxy's ObjectID setter follows it with ClearCaches and LoadGeometry.
                m_ref_guid = value
            End Set
        End Property
        ''' <summary>
        ''' Index of reference brep edge.
        ''' </summary>
        Public Property ReferenceEdge() As Integer
            Get
                Return m_ref_edge
            End Get
            Set(ByVal value As Integer)
                ' Any negative index collapses to -1, which means no edge; for example -5 becomes
                ' -1, and 3 stays 3.
                m_ref_edge = Math.Max(value, -1)
            End Set
        End Property

#End Region
#Region "Reference Management"
        Public Overrides Sub ClearCaches()
            ' Only referenced curves are dropped, because they can be fetched again from the
            ' document; an owned curve would be lost.
            If (IsReferencedGeometry) Then
                m_value = Nothing
            End If
        End Sub
        Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
            Get
                Return (m_value IsNot Nothing)
            End Get
        End Property
        ''' <summary>
        ''' Attempts to load referenced geometry.
        ''' </summary>
        ''' <param name="doc">Document to load from.</param>
        ''' <returns>True on success, False on failure.</returns>
        Public Overrides Function LoadGeometry(ByVal doc As RhinoDoc) As Boolean
            ' Looks up the referenced object by ID and returns False if it is gone. Curve objects
            ' are copied whole. Brep objects need an edge index from 0 to Edges.Count - 1; with 4
            ' edges, index 4 or -1 leaves through Exit Select to the final False. Any other object
            ' type also returns False.
            Dim obj As RhinoObject = doc.Objects.Find(ReferenceID)
            If (obj Is Nothing) Then Return False
            Select Case obj.Geometry.ObjectType
                Case ObjectType.Curve
                    If (TypeOf obj.Geometry Is Curve) Then
                        m_value = CType(obj.Geometry, Curve).DuplicateCurve()
                        Return True
                    End If
                Case ObjectType.Brep
                    If (m_ref_edge < 0) Then Exit Select

                    If (TypeOf obj.Geometry Is Brep) Then
                        Dim cb As Brep = CType(obj.Geometry, Brep)
                        If (m_ref_edge >= cb.Edges.Count) Then Exit Select
                        m_value = cb.Edges(m_ref_edge).DuplicateCurve()
                        ' Success depends on the edge duplicate being non-null, not merely on
                        ' reaching this line.
                        Return (Value IsNot Nothing)
                    End If
            End Select
            Return False
        End Function

#End Region
#Region "Cast methods and properties"
        ''' <summary>
        ''' Turns a curve that cannot be reshaped into a NURBS curve, so that non-similarity
        ''' transforms and morphs can bend it. Returns False only when there is no curve.
        ''' </summary>
        Public Function MakeDeformable() As Boolean
            If (m_value Is Nothing) Then Return False
            If (m_value.IsDeformable) Then Return True
            m_value = m_value.ToNurbsCurve
            Return True
        End Function

        Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
            If Not Me.IsValid Then Return Nothing
            ' Similarity transforms such as moves, rotations and uniform scales keep the curve
            ' type. Any other transform converts the curve to NURBS first.
            If (xform.SimilarityType = TransformSimilarityType.NotSimilarity) Then MakeDeformable()
            m_value.Transform(xform)
            ' The curve is changed in place and Me is returned, not a copy. The reference is
            ' cleared because the geometry no longer matches the document object.
            Me.ReferenceID = Guid.Empty
            m_ref_edge = -1
            Return Me
        End Function
        Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
            If Not Me.IsValid Then Return Nothing
            ' A morph converts the curve to a deformable form unconditionally, and then detaches
            ' the reference the same way Transform does.
            MakeDeformable()
            xmorph.Morph(m_value)
            Me.ReferenceID = Guid.Empty
            m_ref_edge = -1
            Return Me
        End Function

        Public Overrides Function CastFrom(ByVal source As Object) As Boolean
            ' Conversion is delegated to GH_Convert with both conversion levels allowed, and the
            ' result is written into this instance.
            Return GH_Convert.ToGHCurve(source, GH_Conversion.Both, Me)
        End Function
        Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
            ' Succeeds only when T can hold a GH_TypeLib.t_rc_curve. The target then receives a
            ' shallow duplicate, not the stored curve itself.
            If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_curve)) Then
                If m_value Is Nothing Then Return False
                Dim cc As Object = m_value.DuplicateShallow
                target = DirectCast(cc, T)
                Return True
            End If
            Return False
        End Function
        Public Overrides Function ScriptVariable() As Object
            If (m_value Is Nothing) Then Return Nothing
            ' Scripts get a shallow duplicate rather than the held instance; an empty wrapper
            ' gives Nothing.
            Return m_value.DuplicateShallow
        End Function
#End Region
#Region "Serialization"
        Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
            ' The reference ID and edge index are written every time. Curve bytes are written only
            ' for unreferenced, loaded curves, because referenced curves are fetched from the
            ' document again. If the conversion returns Nothing, no "ON_Data" item appears.
            writer.SetGuid("RefID", m_ref_guid)
            writer.SetInt32("EdgeIndex", m_ref_edge)
            If (ReferenceID = Guid.Empty AndAlso m_value IsNot Nothing) Then
                Dim ba As Byte() = GH_Convert.CommonObjectToByteArray(m_value)
                If (ba IsNot Nothing) Then
                    writer.SetByteArray("ON_Data", ba)
                End If
            End If
            Return True
        End Function
        Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
            ' Resetting first ensures that a record without "ON_Data" leaves the wrapper empty
            ' instead of keeping an earlier curve.
            m_ref_guid = Guid.Empty
            m_ref_edge = -1
            m_value = Nothing

            m_ref_guid = reader.GetGuid("RefID")
            m_ref_edge = reader.GetInt32("EdgeIndex")
            If (reader.ItemExists("ON_Data")) Then
                Dim ba As Byte() = reader.GetByteArray("ON_Data")
                m_value = GH_Convert.ByteArrayToCommonObject(Of Curve)(ba)
            End If
            Return True
        End Function

#End Region
#Region "Baking"
        Public Function BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
            ' Once validity passes, the method reports True and obj_guid receives whatever
            ' AddCurve returns.
            If Not IsValid Then Return False
            obj_guid = doc.Objects.AddCurve(Me.m_value, att)
            Return True
        End Function
#End Region
#Region "Preview"
        Public Shadows ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
            Get
                ' The preview clipping box is the same accurate bounding box used elsewhere.
                Return Boundingbox
            End Get
        End Property
        ''' <summary>
        ''' Curves contribute nothing to the shaded mesh pass; they are drawn in DrawViewportWires.
        ''' </summary>
        Public Sub DrawViewportMeshes(ByVal vp As Display.RhinoViewport, ByVal pl As Display.DisplayPipeline, ByVal material As Display.DisplayMaterial) Implements IGH_PreviewData.DrawViewportMeshes

        End Sub
        Public Sub DrawViewportWires(ByVal vp As Display.RhinoViewport, ByVal pl As Display.DisplayPipeline, ByVal color As Color, ByVal thickness As Integer) Implements IGH_PreviewData.DrawViewportWires
            ' An empty wrapper draws nothing instead of passing Nothing to the pipeline.
            If m_value Is Nothing Then Return
            pl.DrawCurve(m_value, color, thickness)
        End Sub
#End Region
#Region "Proxy support"
        Public Overrides Function EmitProxy() As IGH_GooProxy
            Return New GH_CurveProxy(Me)
        End Function
        Public Class GH_CurveProxy
            Inherits GH_GooProxy(Of GH_Curve)

            Sub New(ByVal owner As GH_Curve)
                MyBase.New(owner)
            End Sub

            Public Overrides Sub Construct()
                Try
                    ' Fades the editor out while the user picks a curve. The Finally block fades
                    ' it back in even if the pick throws.
                    GH_InstanceServer.DocumentEditorFadeOut()
                    Dim tmp As GH_Curve = Getters.GH_CurveGetter.GetCurve()
                    If (tmp IsNot Nothing) Then
                        ' Copies the fields directly instead of using the Value setter, which
                        ' would wipe the reference that was just picked.
                        Me.Owner.m_value = tmp.m_value
                        Me.Owner.m_ref_edge = tmp.m_ref_edge
                        Me.Owner.m_ref_guid = tmp.m_ref_guid
                        Me.Owner.LoadGeometry()
                    End If
                Finally
                    GH_InstanceServer.DocumentEditorFadeIn()
                End Try
            End Sub
            Public Overrides Function FromString(ByVal [in] As String) As Boolean
                ' Text cannot describe a curve, so string input is always refused.
                Return False
            End Function

            <RefreshProperties(RefreshProperties.All), Category("Reference"), Description("Object ID of referenced curve"), DisplayName("Object ID")> _
            Public Property ObjectID() As String
                Get
                    ' Shows the Guid only for referenced data; owned curves read "none".
                    If Owner.IsReferencedGeometry Then Return String.Format("{0}", Owner.ReferenceID)
                    Return "none"
                End Get
                Set(ByVal value As String)
                    ' Only a referenced wrapper can be retargeted. A string that is not a valid
                    ' Guid makes the Guid constructor throw before ReferenceID changes, and the
                    ' Catch swallows it, so nothing changes.
                    If Not Owner.IsReferencedGeometry Then Exit Property
                    Try
                        Dim newid As Guid = New Guid(value)
                        Owner.ReferenceID = newid
                        Owner.ClearCaches()
                        Owner.LoadGeometry()
                    Catch ex As Exception

                    End Try
                End Set
            End Property
            <Category("Properties"), Description("Length of the curve")> _
            Public ReadOnly Property Length() As String
                Get
                    ' Formats the length to three decimals followed by the document unit symbol; a
                    ' length of 12.3456 shows as "12.346" plus the symbol. A missing curve or an
                    ' invalid length shows "none".
                    If (Owner.Value Is Nothing) Then Return "none"
                    Dim len As Double = Owner.Value.GetLength()
                    If Not RhinoMath.IsValidDouble(len) Then Return "none"
                    Return String.Format("{0:0.000} {1}", len, GH_Format.RhinoUnitSymbol())
                End Get
            End Property
            <Category("Properties"), Description("Domain of the curve")> _
            Public ReadOnly Property Domain() As String
                Get
                    If (Owner.Value Is Nothing) Then Return "none"
                    Return GH_Format.FormatInterval(Owner.Value.Domain)
                End Get
            End Property
            <Category("Geometry"), Description("True if curve is planar")> _
            Public ReadOnly Property Planar() As Boolean
                Get
                    If (Owner.Value Is Nothing) Then Return False
                    Return Owner.Value.IsPlanar()
                End Get
            End Property
            <Category("Properties"), Description("True of curve is linear")> _
            Public ReadOnly Property Linear() As Boolean
                Get
                    If (Owner.Value Is Nothing) Then Return False
                    Return Owner.Value.IsLinear()
                End Get
            End Property
            <Category("Properties"), Description("True for closed and periodic curves")> _
            Public ReadOnly Property Closed() As Boolean
                Get
                    If (Owner.Value Is Nothing) Then Return False
                    Return Owner.Value.IsClosed
                End Get
            End Property
            <Category("Properties"), Description("True if curve is periodic")> _
            Public ReadOnly Property Periodic() As Boolean
                Get
                    If (Owner.Value Is Nothing) Then Return False
                    Return Owner.Value.IsPeriodic
                End Get
            End Property
            <Category("Properties"), Description("True if curve can be accurately deformed with squishy transformations")> _
            Public ReadOnly Property Deformable() As Boolean
                Get
                    If (Owner.Value Is Nothing) Then Return False
                    Return Owner.Value.IsDeformable
                End Get
            End Property
            <Category("Properties"), Description("Type of curve"), DisplayName("Curve type")> _
            Public ReadOnly Property Type() As String
                Get
                    ' The checks run in order and the first match wins; any curve class not listed
                    ' reads "Other".
                    If (Owner.Value Is Nothing) Then Return "No curve"
                    If (TypeOf Owner.Value Is ArcCurve) Then Return "Arc"
                    If (TypeOf Owner.Value Is LineCurve) Then Return "Line"
                    If (TypeOf Owner.Value Is NurbsCurve) Then Return "Nurbs"
                    If (TypeOf Owner.Value Is PolylineCurve) Then Return "Polyline"
                    If (TypeOf Owner.Value Is PolyCurve) Then Return "PolyCurve"
                    Return "Other"
                End Get
            End Property
        End Class
#End Region
#Region "fields"
        ''' <summary>
        ''' -1 means no edge is selected, and Guid.Empty means the curve is not referenced.
        ''' </summary>
        Private m_ref_edge As Integer = -1
        Private m_ref_guid As Guid = Guid.Empty
#End Region

    End Class
End Namespace
