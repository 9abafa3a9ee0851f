' Wraps a Rhino curve as Grasshopper data that either owns its geometry or refers to an object in
' a Rhino document by ID, optionally to one brep edge by index. LoadGeometry fetches referenced
' geometry, and ClearCaches drops it again. Setting Value, Transform and Morph all reset the
' reference, since the curve then no longer matches the document. Serialization stores only the
' reference ID and edge index, so after Read the instance holds no geometry until LoadGeometry
' succeeds. The nested proxy shows curve facts and an editable object ID in a property grid,
' reading everything through the owning GH_Curve.
Imports Rhino.Runtime
Imports Rhino.Geometry
Imports Rhino.RhinoDoc
Imports Rhino.DocObjects
Imports Rhino.Display
Imports System

Namespace Grasshopper.Kernel.Types
  ''' -----------------------------------------------------------------------------------------
  ''' <summary>
  ''' All curve types are non-destructively convertible to this level.
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------
  Public Class GH_Curve
    Inherits GH_GeometricGoo(Of Rhino.Geometry.Curve)
    Implements IGH_BakeAwareData, IGH_PreviewData

    ''' <summary>
    ''' Property-grid view of the owning curve; most getters fall back to "none" or False when the
    ''' owner holds no curve.
    ''' </summary>
    Public Class GH_CurveProxy
      Inherits GH_GooProxy(Of GH_Curve)

      Public Sub New(ByVal owner As GH_Curve)
        MyBase.New(owner)
      End Sub
      ''' <summary>
      ''' Text entry is refused, so a curve cannot be created by typing into the grid.
      ''' </summary>
      Public Overrides Function FromString(ByVal [in] As System.String) As Boolean
        Return False
      End Function

      <System.ComponentModel.DisplayName("Object ID")> _
      <System.ComponentModel.Description("Object ID of referenced curve")> _
      <System.ComponentModel.Category("Reference")> _
      <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
      Public Property ObjectID() As String
        Get
          ' Only referenced curves have a meaningful ID; owned curves show "none".
          If Not M_owner.IsReferencedGeometry Then Return "none"
          Return String.Format("{0}", Me.m_owner.ReferenceID)
        End Get
        Set(ByVal value As String)
          ' Edits are ignored for owned curves. A string that is not a GUID makes the Guid
          ' constructor throw before anything is assigned, and the catch discards it, so the old
          ' reference stays. A valid ID replaces the reference, drops the cached curve and reloads
          ' it.
          If Not Me.m_owner.IsReferencedGeometry Then Return
          Try
            Dim guid As Guid = New Guid(value)
            Me.m_owner.ReferenceID = guid
            Me.m_owner.ClearCaches()
            Me.m_owner.LoadGeometry()
          Catch ex As Exception
          End Try
        End Set
      End Property

      <System.ComponentModel.Description("Length of the curve")> _
      <System.ComponentModel.Category("Properties")> _
      Public ReadOnly Property Length() As String
        Get
          If Me.m_owner.Value Is Nothing Then Return "none"
          Dim val As Double = Me.m_owner.Value.GetLength()
          ' GetLength can return an invalid double, which is shown as "none"; valid lengths get
          ' three decimals and the Rhino unit symbol.
          If Not Rhino.RhinoMath.IsValidDouble(val) Then Return "none"
          Return String.Format("{0:0.000} {1}", val, GH_Format.RhinoUnitSymbol)
        End Get
      End Property

      <System.ComponentModel.Category("Properties")> _
      <System.ComponentModel.Description("Domain of the curve")> _
      Public ReadOnly Property Domain() As String
        Get
          If Me.m_owner.Value Is Nothing Then Return "none"
          Return GH_Format.FormatInterval(Me.m_owner.Value.Domain)
        End Get
      End Property

      <System.ComponentModel.Description("True if curve is planar")> _
      <System.ComponentModel.Category("Geometry")> _
      Public ReadOnly Property Planar() As Boolean
        Get
          If Me.m_owner.Value Is Nothing Then Return False
          Return Me.m_owner.Value.IsPlanar()
        End Get
      End Property

      <System.ComponentModel.Description("True of curve is linear")> _
      <System.ComponentModel.Category("Properties")> _
      Public ReadOnly Property Linear() As Boolean
        Get
          If Me.m_owner.Value Is Nothing Then Return False
          Return Me.m_owner.Value.IsLinear()
        End Get
      End Property

      <System.ComponentModel.Description("True for closed and periodic curves")> _
      <System.ComponentModel.Category("Properties")> _
      Public ReadOnly Property Closed() As Boolean
        Get
          If Me.m_owner.Value Is Nothing Then Return False
          Return Me.m_owner.Value.IsClosed
        End Get
      End Property

      <System.ComponentModel.Description("True if curve is periodic")> _
      <System.ComponentModel.Category("Properties")> _
      Public ReadOnly Property Periodic() As Boolean
        Get
          If Me.m_owner.Value Is Nothing Then Return False
          Return Me.m_owner.Value.IsPeriodic
        End Get
      End Property

      <System.ComponentModel.Description("True if curve can be accurately deformed with squishy transformations")> _
      <System.ComponentModel.Category("Properties")> _
      Public ReadOnly Property Deformable() As Boolean
        Get
          If Me.m_owner.Value Is Nothing Then Return False
          Return Me.m_owner.Value.IsDeformable
        End Get
      End Property

      <System.ComponentModel.Description("Type of curve")> _
      <System.ComponentModel.Category("Properties")> _
      <System.ComponentModel.DisplayName("Curve type")> _
      Public ReadOnly Property Type() As String
        Get
          ' The checks run in this order, and any curve class not listed returns "Other".
          If Me.m_owner.Value Is Nothing Then
            Return "No curve"
          End If
          If TypeOf (Me.m_owner.Value) Is ArcCurve Then
            Return "Arc"
          End If
          If TypeOf (Me.m_owner.Value) Is LineCurve Then
            Return "Line"
          End If
          If TypeOf (Me.m_owner.Value) Is NurbsCurve Then
            Return "Nurbs"
          End If
          If TypeOf (Me.m_owner.Value) Is PolylineCurve Then
            Return "Polyline"
          End If
          If TypeOf (Me.m_owner.Value) Is PolyCurve Then
            Return "PolyCurve"
          End If
          Return "Other"
        End Get
      End Property

    End Class

#Region "Constructors"

    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' The incoming curve is duplicated, so later changes to the caller's object do not reach this
    ''' instance; curve must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal curve As Rhino.Geometry.Curve)
      MyBase.New(curve.DuplicateCurve)
    End Sub
    ''' <summary>
    ''' Only the reference is set; the geometry has to be fetched with LoadGeometry.
    ''' </summary>
    Public Sub New(ByVal ref_guid As Guid)
      m_ref_guid = ref_guid
    End Sub
    ''' <summary>
    ''' The edge index is stored as given, without the clamp that ReferenceEdge applies.
    ''' </summary>
    Public Sub New(ByVal ref_guid As Guid, ByVal ref_edge As Integer)
      m_ref_guid = ref_guid
      m_ref_edge = ref_edge
    End Sub

    ''' <summary>
    ''' Deep copy: the curve is duplicated and the reference fields are copied, so the copy still
    ''' points at the same document object.
    ''' </summary>
    Public Sub New(ByVal other As GH_Curve)
      m_value = other.m_value
      If (m_value IsNot Nothing) Then
        m_value = m_value.DuplicateCurve
      End If
      m_ref_guid = other.m_ref_guid
      m_ref_edge = other.m_ref_edge
    End Sub
    ''' <summary>
    ''' Both duplicate routes go through the copy constructor, so each returns an independent curve.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateCurve
    End Function
    Public Overrides Function DuplicateGeometry() As Global.Grasshopper.Kernel.Types.IGH_GeometricGoo
      Return Me.DuplicateCurve
    End Function
    Public Function DuplicateCurve() As GH_Curve
      Dim dup As New GH_Curve(Me)
      Return dup
    End Function

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If (m_value Is Nothing) Then Return (False)
        Return Me.m_value.IsValid
      End Get
    End Property
    ''' <summary>
    ''' GetBoundingBox(True) requests an accurate box rather than a fast estimate; with no curve the
    ''' empty box is returned.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox() As Rhino.Geometry.BoundingBox
      Get
        If Me.m_value Is Nothing Then Return BoundingBox.Empty
        Return Me.m_value.GetBoundingBox(True)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(ByVal xform As Transform) As Rhino.Geometry.BoundingBox
      If Me.m_value Is Nothing Then Return BoundingBox.Empty
      Return Me.m_value.GetBoundingBox(xform)
    End Function
    ''' <summary>
    ''' The curve is stored as given, not duplicated. Assigning it makes this an owned curve, so the
    ''' reference fields are reset to Guid.Empty and -1.
    ''' </summary>
    Public Overrides Property Value() As Rhino.Geometry.Curve
      Get
        Return Me.m_value
      End Get
      Set(ByVal value As Rhino.Geometry.Curve)
        Me.m_value = value
        m_ref_guid = Guid.Empty
        m_ref_edge = -1
      End Set
    End Property
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Common denominator of all 3D curve types"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Curve"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return GH_Format.FormatCurve(Me)
    End Function
    Public Overrides Property ReferenceID() As System.Guid
      Get
        Return Me.m_ref_guid
      End Get
      Set(ByVal value As System.Guid)
        m_ref_guid = value
      End Set
    End Property
    ''' <summary>
    ''' Values below -1 are raised to -1, the value used for no edge; e.g. setting -5 stores -1.
    ''' </summary>
    Public Property ReferenceEdge() As Integer
      Get
        Return Me.m_ref_edge
      End Get
      Set(ByVal value As Integer)
        Me.m_ref_edge = System.Math.Max(value, -1)
      End Set
    End Property
    ''' <summary>
    ''' Only referenced geometry is discarded, because it can be reloaded from the document; an
    ''' owned curve keeps its value.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      If (Me.IsReferencedGeometry) Then
        Me.m_value = Nothing
      End If
    End Sub
    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        If Me.m_value Is Nothing Then Return False
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Looks the ID up in doc and returns False when no object is found. A curve object is
    ''' duplicated whole. A brep needs an edge index in 0..Edges.Count-1, and only that edge is
    ''' duplicated. Any other object type, or geometry whose class does not match its ObjectType,
    ''' returns False.
    ''' </summary>
    Public Overrides Function LoadGeometry(ByVal doc As Rhino.RhinoDoc) As Boolean
      Dim RO As RhinoObject = doc.Objects.Find(Me.ReferenceID)
      If RO Is Nothing Then Return False
      Select Case RO.Geometry.ObjectType
        Case Rhino.DocObjects.ObjectType.Curve
          If TypeOf RO.Geometry Is Curve Then
            m_value = DirectCast(RO.Geometry, Curve).DuplicateCurve()
            Return True
          End If
        Case Rhino.DocObjects.ObjectType.Brep
          If (m_ref_edge < 0) Then Return False
          If TypeOf RO.Geometry Is Brep Then
            Dim edgeBrep As Brep = DirectCast(RO.Geometry, Brep)
            If (m_ref_edge >= edgeBrep.Edges.Count) Then Return False
            m_value = edgeBrep.Edges(m_ref_edge).DuplicateCurve
            Return (Not m_value Is Nothing)
          End If
      End Select
      Return False
    End Function
    ''' <summary>
    ''' A curve that is already deformable is kept; any other curve is replaced by its NURBS form.
    ''' Returns False only when there is no curve.
    ''' </summary>
    Public Function MakeDeformable() As Boolean
      If (Me.m_value Is Nothing) Then Return False
      If Me.m_value.IsDeformable Then Return True
      Me.m_value = Me.m_value.ToNurbsCurve
      Return True
    End Function

#End Region

#Region "Tranforms and Morphs"
    ''' <summary>
    ''' The curve is transformed in place and Me is returned, not a copy. Non-similarity transforms
    ''' such as shear or non-uniform scale need a deformable curve, so the curve is converted first.
    ''' The result no longer matches the document object, so the reference is cleared.
    ''' </summary>
    Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
      If Not Me.IsValid Then Return Nothing
      If (xform.SimilarityType = TransformSimilarityType.NotSimilarity) Then
        Me.MakeDeformable()
      End If
      Me.m_value.Transform(xform)
      Me.ReferenceID = Guid.Empty
      m_ref_edge = -1
      Return Me
    End Function
    ''' <summary>
    ''' Every morph converts the curve to a deformable form first, then changes it in place and
    ''' clears the reference, as Transform does.
    ''' </summary>
    Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not Me.IsValid Then Return Nothing
      Me.MakeDeformable()
      xmorph.Morph(Me.m_value)
      Me.ReferenceID = Guid.Empty
      m_ref_edge = -1
      Return Me
    End Function
#End Region

#Region "Casting"

    ''' <summary>
    ''' Conversion is delegated to GH_Convert at primary level, which fills this instance.
    ''' </summary>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToGHCurve(source, GH_Conversion.Primary, Me)
    End Function

    ''' <summary>
    ''' Succeeds only when T can hold the type named by GH_TypeLib.t_rc_curve, e.g. when T is
    ''' Object; the target gets a shallow duplicate rather than the stored curve itself.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_curve) Then
        If Me.m_value Is Nothing Then Return False
        Dim obj As Object
        obj = Me.m_value.DuplicateShallow
        target = CType(obj, T)
        Return (True)
      End If
      Return False
    End Function

#End Region

#Region "DataAccess"

    ''' <summary>
    ''' Scripts receive a shallow duplicate rather than the stored curve instance.
    ''' </summary>
    Public Overrides Function ScriptVariable() As Object
      If (Me.m_value Is Nothing) Then Return Nothing
      Return Me.m_value.DuplicateShallow
    End Function

#End Region

#Region "ReferenceID management"
    ''' <summary>
    ''' Every path that drops a reference stores -1 here and Guid.Empty below; a negative edge index
    ''' makes LoadGeometry reject brep objects.
    ''' </summary>
    Private m_ref_edge As Int32 = -1
    Private m_ref_guid As Guid = Guid.Empty
#End Region

#Region "Serialization"

    ''' <summary>
    ''' Only the reference is written, not the curve; an owned curve writes Guid.Empty and -1.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetGuid("RefID", m_ref_guid)
      writer.SetInt32("EdgeIndex", Me.m_ref_edge)
      Return (True)
    End Function

    ''' <summary>
    ''' All state is reset before reading, so no previously loaded curve survives alongside the new
    ''' ID.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Me.m_ref_guid = System.Guid.Empty
      Me.m_ref_edge = -1
      Me.m_value = Nothing
      Me.m_ref_guid = reader.GetGuid("RefID")
      Me.m_ref_edge = reader.GetInt32("EdgeIndex")
      Return (True)
    End Function

#End Region

#Region "Baking"
    ''' <summary>
    ''' Adds the curve to doc with the given attributes and returns the new object's ID through
    ''' obj_guid; a missing or invalid curve adds nothing and returns False.
    ''' </summary>
    Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not Me.IsValid Then Return (False)
      obj_guid = doc.Objects.AddCurve(Me.m_value, att)
      Return (True)
    End Function
#End Region

#Region "User Interface (Preview)"

    ''' <summary>
    ''' Preview clipping uses the same accurate box, which is empty when no curve is loaded.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal vp As RhinoViewport, ByVal pl As DisplayPipeline, ByVal material As DisplayMaterial) Implements IGH_PreviewData.DrawViewportMeshes
      'Curves have no mesh
    End Sub

    ''' <summary>
    ''' Drawing is skipped when no geometry is loaded, e.g. when a reference has not been resolved.
    ''' </summary>
    Public Sub DrawViewportWires(ByVal vp As RhinoViewport, ByVal pl As DisplayPipeline, ByVal color As System.Drawing.Color, ByVal thickness As System.Int32) Implements IGH_PreviewData.DrawViewportWires
      If (Me.m_value Is Nothing) Then Return
      pl.DrawCurve(Me.m_value, color, thickness)
    End Sub

#End Region

#Region " Conversions "
    ''' <summary>
    ''' Each call wraps this instance in a new proxy for the property grid.
    ''' </summary>
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_CurveProxy(Me)
    End Function
#End Region

  End Class
End Namespace
