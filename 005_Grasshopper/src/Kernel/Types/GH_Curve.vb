' Wraps a Rhino curve as Grasshopper data that either owns its geometry or points at a curve, or
' at one edge of a Brep, in the Rhino document. A reference is an object id plus an edge index,
' where -1 means the whole object. It may also be backed by an ObjRef that this instance owns and
' disposes. LoadGeometry resolves the reference into a duplicated curve. Assigning Value,
' transforming or morphing drops the reference, because the geometry then no longer matches the
' document. Read and Write persist the id, edge index and curve together, and the nested proxy
' shows curve properties and reference editing in the property grid.
Option Strict On
Imports System
Imports System.ComponentModel
Imports System.Linq
Imports System.Drawing

Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
  Public Class GH_Curve
    Inherits GH_GeometricGoo(Of Rhino.Geometry.Curve)
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData
    Implements IGH_GeometricGooWithObjRef
    ''' <summary>
    ''' Owned by this instance: it is disposed when LoadGeometry replaces it or when ReferenceID
    ''' changes to another object, so GetObjRef hands out copies instead.
    ''' </summary>
    Private m_objref As ObjRef

    ''' <summary>
    ''' Builds a fresh ObjRef on each call, so the caller may dispose it freely. With no stored
    ''' ObjRef but a non-empty id it builds one with no document from the id alone; with neither it
    ''' returns Nothing.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      Dim rc As ObjRef
      If m_objref IsNot Nothing Then
        rc = New ObjRef(m_objref)
      ElseIf Not ReferenceID = Guid.Empty Then
        rc = New ObjRef(Nothing, ReferenceID)
      Else
        rc = Nothing
      End If
      Return rc
    End Function

#Region "Construction"
    Public Sub New()
    End Sub
    Public Sub New(ByVal curve As Rhino.Geometry.Curve)
      MyBase.New(curve)
    End Sub
    Public Sub New(ByVal ref_guid As Guid)
      m_ref_guid = ref_guid
    End Sub
    ''' <summary>
    ''' A non-negative ref_edge selects a Brep edge of the referenced object; LoadGeometry(doc)
    ''' turns it into a BrepEdge component index.
    ''' </summary>
    Public Sub New(ByVal ref_guid As Guid, ByVal ref_edge As Int32)
      m_ref_guid = ref_guid
      m_ref_edge = ref_edge
    End Sub
    ''' <summary>
    ''' The curve is duplicated and a new ObjRef is built from the other one, so the two instances
    ''' do not share geometry.
    ''' </summary>
    Public Sub New(ByVal other As GH_Curve)
      m_value = other.m_value
      If Not (m_value Is Nothing) Then
        m_value = m_value.DuplicateCurve
      End If
      m_ref_guid = other.m_ref_guid
      m_ref_edge = other.m_ref_edge

      If (other.m_objref IsNot Nothing) Then
        m_objref = New ObjRef(other.m_objref)
      End If
    End Sub

    ''' <summary>
    ''' Keeps only the document and object id of the given reference, so any component index it
    ''' carried is not stored; m_value stays empty until LoadGeometry runs.
    ''' </summary>
    Friend Sub New(ByVal objectReference As ObjRef)
      m_ref_guid = objectReference.ObjectId
      m_objref = New ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateCurve()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateCurve()
    End Function
    Public Function DuplicateCurve() As GH_Curve
      Return New GH_Curve(Me)
    End Function

    ''' <summary>
    ''' Takes ownership of objRef, disposing any previous one, then fills m_value from the object it
    ''' points at. With no component selected it takes a duplicate of the whole curve; with a Brep
    ''' edge it takes that edge of a duplicated Brep. Returns False when the object cannot be found
    ''' or yields no curve. Other component types leave m_value as ClearCaches left it.
    ''' </summary>
    Private Overloads Function LoadGeometry(ByVal objRef As Rhino.DocObjects.ObjRef) As Boolean

      ' We're about to repopulate the value and the cache
      ' so clear the cache (releases reference to cached mesh)
      ClearCaches()

      ' If this is not the same objref, dispose of it and
      ' set the new objref.
      If Not ReferenceEquals(objRef, m_objref) Then
        If m_objref IsNot Nothing Then
          m_objref.Dispose()
        End If
        m_objref = objRef
      End If

      Dim rhObject As Rhino.DocObjects.RhinoObject = objRef.Object

      If rhObject Is Nothing Then
        Return False
      End If

      Select Case objRef.GeometryComponentIndex.ComponentIndexType
        Case ComponentIndexType.InvalidType
          ' TryCast yields Nothing for geometry that is not a curve, so a referenced surface or
          ' mesh loads as no curve instead of throwing.
          m_value = TryCast(rhObject.Geometry, Rhino.Geometry.Curve)?.DuplicateCurve()
          Exit Select
        Case ComponentIndexType.BrepEdge
          ' The Brep is duplicated first so the edge curve belongs to a copy and not to the
          ' document object; e.g. edge index 3 takes brp.Edges(3).
          Dim brp As Rhino.Geometry.Brep = objRef.Brep()?.DuplicateBrep()
          m_value = brp?.Edges(objRef.GeometryComponentIndex.Index)
          Exit Select
      End Select
      Return (m_value IsNot Nothing)
    End Function

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If (m_value Is Nothing) Then Return False
        Return m_value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatCurveValidity(m_value, "Curve")
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox() As Rhino.Geometry.BoundingBox
      Get
        If (m_value Is Nothing) Then Return Global.Rhino.Geometry.BoundingBox.Empty
        Return m_value.GetBoundingBox(True)
      End Get
    End Property

    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If (m_value Is Nothing) Then Return Global.Rhino.Geometry.BoundingBox.Empty
      Return m_value.GetBoundingBox(xform)
    End Function

    Public Overrides Property Value() As Rhino.Geometry.Curve
      Get
        Return m_value
      End Get
      Set(ByVal data As Rhino.Geometry.Curve)
        ' Setting a value detaches it from the document. The id becomes empty, which also drops a
        ' stored ObjRef for another id, and the edge index goes back to -1.
        m_value = data
        ReferenceID = Guid.Empty
        m_ref_edge = -1
      End Set
    End Property

    Protected m_ref_guid As Guid = Guid.Empty
    ''' <summary>
    ''' -1 means the reference is to the whole object and not to a Brep edge.
    ''' </summary>
    Private m_ref_edge As Int32 = -1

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

    Public Overrides Property ReferenceID() As Guid
      Get
        Return m_ref_guid
      End Get
      Set(ByVal value As Guid)
        ' Only an ObjRef pointing at a different object is discarded; setting the same id keeps
        ' it.
        m_ref_guid = value
        If (m_objref IsNot Nothing) Then
          If (m_objref.ObjectId <> m_ref_guid) Then
            m_objref.Dispose()
            m_objref = Nothing
          End If
        End If
      End Set
    End Property
    Public Property ReferenceEdge() As Int32
      Get
        Return m_ref_edge
      End Get
      Set(ByVal value As Int32)
        ' Values below -1 collapse to -1, e.g. -5 becomes -1, so any negative input means the
        ' whole object.
        m_ref_edge = Math.Max(value, -1)
      End Set
    End Property

    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      ' Referenced curves can be reloaded from the document, so their value is dropped; a curve
      ' owned locally is kept.
      If IsReferencedGeometry Then
        m_value = Nothing
      End If
    End Sub

    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return (Value IsNot Nothing)
      End Get
    End Property
    ''' <summary>
    ''' Prefers the stored ObjRef when it is tied to a document; otherwise the base class handles
    ''' loading.
    ''' </summary>
    Public Overrides Function LoadGeometry() As Boolean
      If Not m_objref?.Document Is Nothing Then
        Return LoadGeometry(m_objref)
      Else
        Return MyBase.LoadGeometry
      End If
    End Function
    ''' <summary>
    ''' Builds a new ObjRef against doc from the id and edge index, e.g. ReferenceEdge 2 requests
    ''' BrepEdge 2 of the referenced Brep. For unreferenced data nothing is loaded, and the result
    ''' only reports whether a value is present.
    ''' </summary>
    Public Overrides Function LoadGeometry(ByVal doc As RhinoDoc) As Boolean
      If IsReferencedGeometry Then

        If (m_ref_edge < 0) Then
          LoadGeometry(New ObjRef(doc, Me.ReferenceID))
        Else
          LoadGeometry(New ObjRef(doc, Me.ReferenceID, New ComponentIndex(ComponentIndexType.BrepEdge, m_ref_edge)))
        End If
      End If
      Return IsGeometryLoaded
    End Function
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns False only when there is no curve; otherwise a curve that is not deformable is
    ''' replaced by its NURBS form. Because this goes through the Value setter, it also clears the
    ''' reference id and edge index.
    ''' </summary>
    Public Function MakeDeformable() As Boolean
      Dim rc As Boolean = False

      If Value Is Nothing Then Return rc
      If Value.IsDeformable Then Return True

      Value = Value.ToNurbsCurve()
      rc = True

      Return rc
    End Function

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo

      If Not IsValid Then Return Nothing

      ' Transforms that are not similarities, such as a non-uniform scale, are applied to a NURBS
      ' version so curves like arcs can be distorted; similarities keep the original curve type.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        MakeDeformable()
      End If

      ' The curve is changed in place and Me is returned, so the caller's instance is the
      ' transformed one. The reference is cleared because the curve no longer matches the document
      ' object.
      m_value.Transform(xform)
      ReferenceID = Guid.Empty
      m_ref_edge = -1

      Return Me

    End Function

    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo

      If Not IsValid Then Return Nothing

      ' Morphs always go through a deformable curve.
      MakeDeformable()
      xmorph.Morph(m_value)
      ReferenceID = Guid.Empty
      m_ref_edge = -1

      Return Me

    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHCurve(source, GH_Conversion.Both, Me)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Succeeds when T can hold a Rhino curve, e.g. Curve or Object; the target gets a shallow
      ' duplicate, not the stored instance.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_curve) Then
        If (m_value Is Nothing) Then Return False
        Dim _target = m_value.DuplicateShallow()
        target = CType(CObj(_target), T)
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Scripts receive a shallow duplicate, not m_value itself.
    ''' </summary>
    Public Overrides Function ScriptVariable() As Object
      If m_value Is Nothing Then Return Nothing
      Return m_value.DuplicateShallow()
    End Function
#End Region

#Region "I/O"
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The reference id and edge index are stored next to the curve, so Read can restore the
      ' reference as well as the geometry.
      writer.SetGuid("RefID", m_ref_guid)
      writer.SetInt32("EdgeIndex", m_ref_edge)
      GH_Convert.WriteCommonObject(Of Rhino.Geometry.Curve)(writer, m_value)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ClearCaches()

      ' Missing keys fall back to an unreferenced state: an empty id and edge -1.
      If Not reader.TryGetGuid("RefID", ReferenceID) Then
        ReferenceID = Guid.Empty
      End If
      If Not reader.TryGetInt32("EdgeIndex", m_ref_edge) Then
        m_ref_edge = -1
      End If

      GH_Convert.ReadCommonObject(Of Rhino.Geometry.Curve)(reader, m_value)
      Return True
    End Function
#End Region

#Region "BakeAware"
    Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If m_value Is Nothing Then Return False
      ' An invalid curve is baked only if the central setting allows baking invalid objects;
      ' obj_guid is set only when the curve is added.
      If Not IsValid Then
        If Not CentralSettings.UserOkayWithBakingInvalidObject("curve") Then
          Return False
        End If
      End If

      obj_guid = doc.Objects.AddCurve(m_value, att)
      Return True
    End Function
#End Region

#Region "Previews"
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Not IsGeometryLoaded Then Return
      ' Skips drawing when the pen has zero thickness.
      If args.CurvePen.Thickness = 0 Then Return
      args.Pipeline.DrawCurve(m_value, args.CurvePen)
    End Sub
#End Region

#Region "Custom proxy"
    Public Class GH_CurveProxy
      Inherits GH_GooProxy(Of GH_Curve)

      Public Sub New(ByVal owner As GH_Curve)
        MyBase.New(owner)
      End Sub
      ''' <summary>
      ''' Lets the user pick a curve with the editor faded out; the Finally block fades it back in
      ''' even if picking throws.
      ''' </summary>
      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()
          Dim crv As GH_Curve = Getters.GH_CurveGetter.GetCurve()
          If crv IsNot Nothing Then
            ' m_value and the edge index are written directly, so the Value setter does not reset
            ' the reference. ReferenceID then goes through its setter, so an ObjRef for another
            ' object is disposed before reloading.
            Owner.m_value = crv.m_value
            Owner.m_ref_edge = crv.m_ref_edge
            Owner.ReferenceID = crv.ReferenceID
            Owner.LoadGeometry()
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Return Nothing
      End Function

      <Description("Object ID of referenced curve"), Category("Reference"), DisplayName("Object ID")>
      <RefreshProperties(RefreshProperties.All)> Property ObjectID() As String
        Get
          If Not Owner.IsReferencedGeometry Then Return "none"
          Return String.Format("{0}", Owner.ReferenceID)
        End Get
        Set(value As String)
          If Not Owner.IsReferencedGeometry Then Return
          ' A string that is not a GUID makes the Guid constructor throw, which is caught, leaving
          ' the old reference in place. A valid id clears the cached curve and reloads it from the
          ' new object.
          Try
            Dim new_id As New Guid(value)
            Owner.ReferenceID = new_id
            Owner.ClearCaches()
            Owner.LoadGeometry()
          Catch ex As Exception
          End Try
        End Set
      End Property

      <Description("Length of the curve"), Category("Properties")> Public ReadOnly Property Length() As String
        Get
          If Owner.Value Is Nothing Then Return "none"

          Dim l As Double = Owner.Value.GetLength()
          If Not RhinoMath.IsValidDouble(l) Then Return "none"

          ' Three decimals plus the document unit symbol, e.g. 12.3456 becomes "12.346" followed
          ' by the symbol; an invalid length shows as none.
          Return String.Format("{0:0.000} {1}", l, GH_Format.RhinoUnitSymbol())
        End Get
      End Property
      <Description("Domain of the curve"), Category("Properties")> Public ReadOnly Property Domain() As String
        Get
          If Owner.Value Is Nothing Then Return "none"
          Return GH_Format.FormatInterval(Owner.Value.Domain)
        End Get
      End Property
      <Description("True if curve is planar"), Category("Geometry")> Public ReadOnly Property Planar() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsPlanar()
        End Get
      End Property
      <Description("True of curve is linear"), Category("Properties")> Public ReadOnly Property Linear() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsLinear()
        End Get
      End Property
      <Description("True for closed and periodic curves"), Category("Properties")> Public ReadOnly Property Closed() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsClosed()
        End Get
      End Property
      <Description("True if curve is periodic"), Category("Properties")> Public ReadOnly Property Periodic() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsPeriodic()
        End Get
      End Property
      <Description("True if curve can be accurately deformed with squishy transformations"), Category("Properties")> Public ReadOnly Property Deformable() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsDeformable()
        End Get
      End Property
      <Description("Type of curve"), Category("Properties"), DisplayName("Curve type")> Public ReadOnly Property Type() As String
        Get
          If Owner.Value Is Nothing Then Return "No curve"
          If TypeOf Owner.Value Is ArcCurve Then Return "Arc"
          If TypeOf Owner.Value Is LineCurve Then Return "Line"
          If TypeOf Owner.Value Is NurbsCurve Then Return "Nurbs"
          If TypeOf Owner.Value Is PolylineCurve Then Return "Polyline"
          If TypeOf Owner.Value Is PolyCurve Then Return "PolyCurve"
          Return "Other"
        End Get
      End Property
    End Class

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_CurveProxy(Me)
    End Function

#End Region

  End Class

End Namespace
