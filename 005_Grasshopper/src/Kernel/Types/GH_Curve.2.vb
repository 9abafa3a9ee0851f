' Holds a Rhino curve either as standalone geometry or as a reference to a document object, given
' by an object GUID plus, for brep edges, an edge index. Referenced curves can drop their cached
' geometry and reload it from the document through LoadGeometry. Assigning Value, transforming or
' morphing detaches the reference by clearing both the GUID and the edge index. Serialization
' always writes the GUID and edge index, but curve bytes only for unreferenced curves, so a
' referenced curve must be reloaded after Read. Baking, wire preview, casting and a property-grid
' proxy for picking and inspecting curves complete the type.
Imports System
Imports System.Linq
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel

Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Parameters

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Defines extended properties for a curve object with reference tracking.
  ''' </summary>
  Public Class GH_Curve
    Inherits GH_GeometricGoo(Of Curve)
    Implements IGH_BakeAwareData, IGH_PreviewData

#Region " Construction & Destruction "
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The curve is duplicated so the wrapper owns its geometry; passing Nothing throws when
    ''' DuplicateCurve is called on it.
    ''' </summary>
    Public Sub New(ByVal curve As Rhino.Geometry.Curve)
      MyBase.New(curve.DuplicateCurve)
    End Sub
    Public Sub New(ByVal ref_guid As Guid)
      m_ref_guid = ref_guid
    End Sub
    ''' <summary>
    ''' The edge index is only consulted by LoadGeometry when the referenced object is a brep.
    ''' </summary>
    Public Sub New(ByVal ref_guid As Guid, ByVal ref_edge As Integer)
      m_ref_guid = ref_guid
      m_ref_edge = ref_edge
    End Sub
    ''' <summary>
    ''' Copies the curve deeply but copies the reference GUID and edge index as they are, so the
    ''' duplicate still points at the same document object.
    ''' </summary>
    Public Sub New(ByVal other As GH_Curve)
      m_value = other.m_value
      If (Not m_value Is Nothing) Then m_value = m_value.DuplicateCurve
      m_ref_guid = other.m_ref_guid
      m_ref_edge = other.m_ref_edge
    End Sub
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateCurve()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateCurve()
    End Function
    Public Function DuplicateCurve() As GH_Curve
      Return New GH_Curve(Me)
    End Function
#End Region

#Region " Properties "
    ''' <summary>
    ''' -1 means "not a brep edge"; the ReferenceEdge setter clamps lower values, so -5 is stored as
    ''' -1.
    ''' </summary>
    Private m_ref_edge As Integer = -1
    Private m_ref_guid As Guid = Guid.Empty
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If (m_value Is Nothing) Then Return False
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatCurveValidity(m_value, "Curve")
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If (m_value Is Nothing) Then Return BoundingBox.Empty
        Return m_value.GetBoundingBox(True)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
      If (m_value Is Nothing) Then Return BoundingBox.Empty
      Return m_value.GetBoundingBox(xform)
    End Function
    ''' <summary>
    ''' A newly assigned curve is no longer document geometry, so both reference fields are cleared.
    ''' </summary>
    Public Overrides Property Value As Curve
      Get
        Return m_value
      End Get
      Set(ByVal v As Curve)
        m_value = v
        m_ref_guid = Guid.Empty
        m_ref_edge = -1
      End Set
    End Property
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Common denominator of all 3D curve types"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Curve"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return GH_Format.FormatCurve(Me)
    End Function

#End Region

#Region " Implementing IGH_GeometricGoo "
    ''' <summary>
    ''' Unlike Value, setting the ID leaves m_value alone; callers must clear caches and reload
    ''' themselves, as the proxy's ObjectID setter does.
    ''' </summary>
    Public Overrides Property ReferenceID() As System.Guid
      Get
        Return m_ref_guid
      End Get
      Set(ByVal id As Guid)
        m_ref_guid = id
      End Set
    End Property
    Public Property ReferenceEdge As Integer
      Get
        Return m_ref_edge
      End Get
      Set(value As Integer)
        m_ref_edge = Math.Max(value, -1)
      End Set
    End Property

    ''' <summary>
    ''' Only referenced geometry is discarded, because only it can be restored by LoadGeometry;
    ''' standalone curves keep their value.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      If (Not Me.IsReferencedGeometry) Then
      Else
        m_value = Nothing
      End If
    End Sub
    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return (Not m_value Is Nothing)
      End Get
    End Property
    ''' <summary>
    ''' Looks the object up by ReferenceID and stores a duplicate so document geometry is never
    ''' shared. Curve objects load whatever the edge index is, brep objects need an index inside the
    ''' edge list (a brep with 12 edges accepts 0 to 11), and any other object type or a missing
    ''' object returns False. doc must not be Nothing.
    ''' </summary>
    Public Overrides Function LoadGeometry(ByVal doc As Rhino.RhinoDoc) As Boolean
      Dim obj_ As Rhino.DocObjects.RhinoObject = doc.Objects.Find(Me.ReferenceID)
      If (obj_ Is Nothing) Then Return False

      Select Case (obj_.Geometry.ObjectType)
        Case Rhino.DocObjects.ObjectType.Curve
          If (TypeOf obj_.Geometry Is Rhino.Geometry.Curve) Then
            m_value = DirectCast(obj_.Geometry, Rhino.Geometry.Curve).DuplicateCurve()
            Return True
          End If

        Case Rhino.DocObjects.ObjectType.Brep
          If (m_ref_edge < 0) Then Return False
          If (TypeOf obj_.Geometry Is Brep) Then
            Dim brepGeometry As Brep = DirectCast(obj_.Geometry, Brep)
            If (m_ref_edge >= brepGeometry.Edges.Count) Then Return False

            m_value = DirectCast(brepGeometry.Edges(m_ref_edge), Curve).DuplicateCurve
            Return (Not m_value Is Nothing)
          End If
      End Select

      Return False
    End Function
    ''' <summary>
    ''' Curves that cannot be deformed exactly, such as arcs, are replaced by their NURBS form so
    ''' that non-uniform changes keep their true shape.
    ''' </summary>
    Public Function MakeDeformable() As Boolean
      If (m_value Is Nothing) Then Return False
      If (m_value.IsDeformable) Then Return True

      m_value = m_value.ToNurbsCurve
      Return True
    End Function
    ''' <summary>
    ''' Works in place and returns Me, not a copy; callers that need the original must duplicate
    ''' first. Only non-similarity transforms force NURBS conversion, since rotations, moves and
    ''' uniform scales keep an arc an arc.
    ''' </summary>
    Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
      If Not Me.IsValid Then Return Nothing
      If (xform.SimilarityType = TransformSimilarityType.NotSimilarity) Then MakeDeformable()

      m_value.Transform(xform)
      Me.ReferenceID = Guid.Empty
      m_ref_edge = -1

      Return Me
    End Function
    ''' <summary>
    ''' A space morph can bend anything, so conversion to a deformable curve always happens before
    ''' morphing.
    ''' </summary>
    Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not Me.IsValid Then Return Nothing
      MakeDeformable()

      xmorph.Morph(m_value)
      Me.ReferenceID = Guid.Empty
      m_ref_edge = -1

      Return Me
    End Function

#End Region

#Region " Casting "
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToGHCurve(source, GH_Conversion.Secondary, Me)
    End Function
    ''' <summary>
    ''' The only supported target is a Rhino curve, handed out as a shallow duplicate so the caller
    ''' does not hold the stored instance.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_curve)) Then
        If (m_value Is Nothing) Then Return False
        Dim ptr As Object = DirectCast(m_value.DuplicateShallow, Object)
        target = DirectCast(ptr, T)
        Return True
      End If
      Return False
    End Function
    Public Overrides Function ScriptVariable() As Object
      If (m_value Is Nothing) Then Return Nothing
      Return DirectCast(m_value.DuplicateShallow(), Object)
    End Function
#End Region

#Region " I/O "
    ''' <summary>
    ''' Curve bytes are written only when there is no reference, because referenced geometry is
    ''' expected to come back from the document.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetGuid("RefID", m_ref_guid)
      writer.SetInt32("EdgeIndex", m_ref_edge)
      If ((Me.ReferenceID = Guid.Empty) AndAlso (Not m_value Is Nothing)) Then
        Dim curveData As Byte() = GH_Convert.CommonObjectToByteArray(m_value)
        If (Not curveData Is Nothing) Then
          writer.SetByteArray("ON_Data", curveData)
        End If
      End If

      Return True
    End Function
    ''' <summary>
    ''' After this call a referenced curve has a Nothing value until LoadGeometry runs, since its
    ''' bytes were never written.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      m_ref_guid = Guid.Empty
      m_ref_edge = -1
      m_value = Nothing

      m_ref_guid = reader.GetGuid("RefID")
      m_ref_edge = reader.GetInt32("EdgeIndex")
      If (reader.ItemExists("ON_Data")) Then
        Dim curveData As Byte() = reader.GetByteArray("ON_Data")
        m_value = GH_Convert.ByteArrayToCommonObject(Of Curve)(curveData)
      End If

      Return True
    End Function
#End Region

#Region " IGH_BakeAwareData "
    ''' <summary>
    ''' Invalid curves are refused; otherwise obj_guid receives the ID that the document assigns to
    ''' the added curve.
    ''' </summary>
    Public Function BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If (Not Me.IsValid) Then Return False

      obj_guid = doc.Objects.AddCurve(m_value, att)
      Return True
    End Function
#End Region

#Region " IGH_PreviewData "
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property
    ''' <summary>
    ''' Curves have no surfaces, so nothing is drawn in the mesh pass.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If (m_value Is Nothing) Then Return
      args.Pipeline.DrawCurve(m_value, args.Color, args.Thickness)
    End Sub
#End Region

#Region " GH_GeometryGoo interface "
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_CurveProxy(Me)
    End Function

    Public Class GH_CurveProxy
      Inherits GH_GooProxy(Of GH_Curve)

      Public Sub New(ByVal owner As GH_Curve)
        MyBase.New(owner)
      End Sub

      ''' <summary>
      ''' The fields are copied directly rather than through the Value setter, which would wipe the
      ''' reference GUID and edge index that were just picked. The Finally block guarantees the
      ''' editor fades back in even if picking throws.
      ''' </summary>
      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()

          Dim obj As GH_Curve = Grasshopper.Getters.GH_CurveGetter.GetCurve
          If (Not obj Is Nothing) Then
            Owner.m_value = obj.m_value
            Owner.m_ref_edge = obj.m_ref_edge
            Owner.m_ref_guid = obj.m_ref_guid

            Owner.LoadGeometry()
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub
      ''' <summary>
      ''' Curves cannot be parsed from text, so every string is rejected.
      ''' </summary>
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Return False
      End Function
      ''' <summary>
      ''' Editing is allowed only for referenced curves. Text that is not a GUID throws inside the
      ''' Try and is ignored, leaving the ID unchanged. Caches are cleared before reloading, so a
      ''' failed load leaves no curve rather than the old one.
      ''' </summary>
      <System.ComponentModel.RefreshProperties(RefreshProperties.All)> _
      <Category("Reference")> _
      <DisplayName("Object ID")> _
      <Description("Object ID of referenced curve")> _
      Public Property ObjectID() As String
        Get
          If (Not Owner.IsReferencedGeometry) Then Return "none"
          Return String.Format("{0}", Owner.ReferenceID)
        End Get
        Set(ByVal value As String)
          If (Not Owner.IsReferencedGeometry) Then Return
          Try
            Dim new_id As Guid = New Guid(value)
            Owner.ReferenceID = new_id
            Owner.ClearCaches()
            Owner.LoadGeometry()
          Catch ex As Exception
          End Try
        End Set
      End Property

      ''' <summary>
      ''' A non-finite length shows as "none"; otherwise it uses three decimals plus the document
      ''' unit symbol, so 12.3456 becomes "12.346" followed by the symbol.
      ''' </summary>
      <Category("Properties")> _
      <Description("Length of the curve")> _
      Public ReadOnly Property Length() As String
        Get
          If (Owner.Value Is Nothing) Then Return "none"
          Dim len As Double = Owner.Value.GetLength()
          If Not Rhino.RhinoMath.IsValidDouble(len) Then Return "none"

          Return String.Format("{0:0.000} {1}", len, GH_Format.RhinoUnitSymbol)
        End Get
      End Property
      <Category("Properties")> _
      <Description("Domain of the curve")> _
      Public ReadOnly Property Domain() As String
        Get
          If (Owner.Value Is Nothing) Then Return "none"
          Return GH_Format.FormatInterval(Owner.Value.Domain)
        End Get
      End Property

      <Category("Geometry")> _
      <Description("True if curve is planar")> _
      Public ReadOnly Property Planar() As Boolean
        Get
          If (Owner.Value Is Nothing) Then Return False
          Return Owner.Value.IsPlanar()
        End Get
      End Property
      <Category("Properties")> _
      <Description("True of curve is linear")> _
      Public ReadOnly Property Linear() As Boolean
        Get
          If (Owner.Value Is Nothing) Then Return False
          Return Owner.Value.IsLinear()
        End Get
      End Property
      <Category("Properties")> _
      <Description("True for closed and periodic curves")> _
      Public ReadOnly Property Closed() As Boolean
        Get
          If (Owner.Value Is Nothing) Then Return False
          Return Owner.Value.IsClosed
        End Get
      End Property
      <Category("Properties")> _
      <Description("True if curve is periodic")> _
      Public ReadOnly Property Periodic() As Boolean
        Get
          If (Owner.Value Is Nothing) Then Return False
          Return Owner.Value.IsPeriodic
        End Get
      End Property
      <Category("Properties")> _
      <Description("True if curve can be accurately deformed with squishy transformations")> _
      Public ReadOnly Property Deformable As Boolean
        Get
          If (Owner.Value Is Nothing) Then Return False
          Return Owner.Value.IsDeformable
        End Get
      End Property
      ''' <summary>
      ''' Checks run in order and the first matching subtype names the curve; subtypes not listed
      ''' report "Other".
      ''' </summary>
      <Category("Properties")> _
      <DisplayName("Curve type")> _
      <Description("Type of curve")> _
      Public ReadOnly Property [Type]() As String
        Get
          If (Owner.Value Is Nothing) Then
            Return "No curve"
          ElseIf (TypeOf Owner.Value Is ArcCurve) Then
            Return "Arc"
          ElseIf (TypeOf Owner.Value Is LineCurve) Then
            Return "Line"
          ElseIf (TypeOf Owner.Value Is NurbsCurve) Then
            Return "Nurbs"
          ElseIf (TypeOf Owner.Value Is PolylineCurve) Then
            Return "Polyline"
          ElseIf (TypeOf Owner.Value Is PolyCurve) Then
            Return "PolyCurve"
          Else
            Return "Other"
          End If
        End Get
      End Property
    End Class
#End Region

  End Class
End Namespace
