' Wraps a single 3D coordinate, optionally tied to an object in a Rhino document. The tie can be a
' point object, a ratio or distance along a curve or brep edge, or a uv parameter on a surface or
' brep face. When reference data is present, the coordinate is treated as a cache. The Create
' methods, ClearCaches and Read set it back to Point3d.Unset, and LoadGeometry fetches the object
' through GH_Convert and evaluates the stored parameters to fill it again. Transform and Morph
' drop the reference, so the point becomes a plain coordinate. Write and Read persist whichever of
' the coordinate and the reference chunk exist. The nested proxy exposes these fields for editing
' and reloads the geometry after each change.
Option Explicit On
Option Strict On

Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Utility

Imports Rhino.Display
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Implements a wrapper class around the <see cref="Point3d"/> structure.
  ''' </summary>
  Public Class GH_Point
    Implements IGH_GeometricGoo
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData
    Implements IGH_QuickCast
    Implements IGH_GeometricGooWithObjRef

#Region "members"

    ''' <summary>
    ''' The coordinate itself. For a referenced point it is only a cache: it stays Unset until
    ''' LoadGeometry evaluates the reference.
    ''' </summary>
    Private m_value As Point3d
    ''' <summary>
    ''' Nothing means a plain coordinate point. In that case ReferenceType reports coordinate,
    ''' ReferenceIndex reports -1, ReferenceID reports Guid.Empty and ReferenceParam reports 0.
    ''' </summary>
    Private m_refdata As GH_PointRefData

#End Region

#Region "constructors"

    ''' <summary>
    ''' Creates a new instance of a null point.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates a new instance of a GH_Point wrapper.
    ''' </summary>
    ''' <param name="pt">A coordinate to wrap.</param>
    Public Sub New(ByVal pt As Point3d)
      ' No reference data is created, so the new point is a plain coordinate that ClearCaches will
      ' never reset.
      m_value = pt
    End Sub

    ''' <summary>
    ''' Duplicates the GH_Point wrapper.
    ''' </summary>
    Public Sub New(ByVal iOther As GH_Point)
      m_value = iOther.m_value

      ' The reference data is duplicated through its copy constructor rather than shared, so
      ' editing the copy's reference leaves the source point untouched.
      If (Not (iOther.m_refdata Is Nothing)) Then
        m_refdata = New GH_PointRefData(iOther.m_refdata)
      End If
    End Sub

    ''' <summary>
    ''' Creates an exact copy of this point reference. Duplicate the reference point to create a unique iteration.
    ''' </summary>
    Public Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
      ' Both interface duplicators go through DuplicatePoint, so they always yield the same kind
      ' of copy.
      Return DuplicatePoint()
    End Function

    ''' <summary>
    ''' Creates an exact copy of this point reference. Duplicate the reference point to create a unique iteration.
    ''' </summary>
    Public Function DuplicateGeometry() As IGH_GeometricGoo Implements IGH_GeometricGoo.DuplicateGeometry
      Return DuplicatePoint()
    End Function

    ''' <summary>
    ''' Ensures that duplication returns a descendent of GH_Point.
    ''' </summary>
    Public Function DuplicatePoint() As GH_Point
      Return New GH_Point(Me)
    End Function

#End Region

#Region "create"
    ''' <summary>
    ''' Produces a point_object reference whose coordinate stays Unset until LoadGeometry runs.
    ''' </summary>
    Public Sub New(ByVal rh_obj_id As Guid)
      CreateFromPointObject(rh_obj_id)
    End Sub
    Friend Sub New(ByVal objectReference As Rhino.DocObjects.ObjRef)
      ' CreateFromPointObject allocates m_refdata, which the next line needs to be non-null.
      CreateFromPointObject(objectReference.ObjectId)
      ' A fresh ObjRef is built from the caller's document and id rather than storing the caller's
      ' instance. The one this point holds is what LoadGeometry may later dispose when it is
      ' replaced.
      m_refdata.ObjectReference = New Rhino.DocObjects.ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub
    Private Function GetObjRef() As Rhino.DocObjects.ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      ' Prefers a copy of the stored ObjRef. Failing that, it builds a document-less ObjRef from
      ' the id alone. Unreferenced points give Nothing.
      If (Not m_refdata?.ObjectReference Is Nothing) Then
        Return New Rhino.DocObjects.ObjRef(m_refdata.ObjectReference)
      ElseIf (ReferenceID <> Guid.Empty) Then
        Return New Rhino.DocObjects.ObjRef(CType(Nothing, Rhino.RhinoDoc), ReferenceID)
      Else
        Return Nothing
      End If
    End Function
    Public Sub CreateFromCoordinate(ByVal pt As Point3d)

      m_value = pt
      ' Dropping the reference data turns the point into a plain coordinate, so later ClearCaches
      ' calls keep this value.
      m_refdata = Nothing

    End Sub
    Public Sub CreateFromPointObject(ByVal id As Guid)
      ' A point object needs only the id. The index is -1 and both parameter slots are zeroed.
      m_refdata = New GH_PointRefData()
      m_refdata.m_RefType = GH_PointRefType.point_object
      m_refdata.m_RefIndex = -1
      m_refdata.m_RefID = id
      m_refdata.m_RefParam(0) = 0
      m_refdata.m_RefParam(1) = 0

      ' Unset marks the coordinate as not loaded, so IsGeometryLoaded is False until LoadGeometry
      ' succeeds.
      m_value = Point3d.Unset

    End Sub
    Public Sub CreateFromCurveRatio(ByVal crv_id As Guid, ByVal crv As Rhino.Geometry.Curve, ByVal t As Double)
      ' A standalone curve is stored as an edge reference with index -1. A negative index means
      ' the id names a curve object rather than a brep.
      CreateFromEdgeRatio(crv_id, crv, -1, t)
    End Sub
    Public Sub CreateFromCurveDistance(ByVal crv_id As Guid, ByVal crv As Rhino.Geometry.Curve, ByVal t As Double, ByVal bFromStart As Boolean)
      ' Same convention as CreateFromCurveRatio: index -1 marks a curve object instead of a brep
      ' edge.
      CreateFromEdgeDistance(crv_id, crv, -1, t, bFromStart)
    End Sub
    Public Sub CreateFromEdgeRatio(ByVal brp_id As Guid, ByVal edge As Rhino.Geometry.Curve, ByVal e_index As Integer, ByVal t As Double)
      m_refdata = New GH_PointRefData()
      m_refdata.m_RefType = GH_PointRefType.curve_ratio
      m_refdata.m_RefIndex = e_index
      m_refdata.m_RefID = brp_id
      m_refdata.SetCurveParam(edge, t)
      ' Curve references use one parameter. The proxy's Distance and Ratio properties read only
      ' slot 0, so slot 1 is zeroed.
      m_refdata.m_RefParam(1) = 0

      m_value = Point3d.Unset

    End Sub
    Public Sub CreateFromEdgeDistance(ByVal brp_id As Guid, ByVal edge As Rhino.Geometry.Curve, ByVal e_index As Integer, ByVal t As Double, ByVal bFromStart As Boolean)
      m_refdata = New GH_PointRefData()
      ' The type starts as distance-from-end and switches to distance-from-start only when
      ' bFromStart is True.
      m_refdata.m_RefType = GH_PointRefType.curve_dist_end
      If (bFromStart) Then
        m_refdata.m_RefType = GH_PointRefType.curve_dist_start
      End If
      m_refdata.m_RefID = brp_id
      m_refdata.m_RefIndex = e_index
      m_refdata.SetCurveParam(edge, t)
      m_refdata.m_RefParam(1) = 0

      m_value = Point3d.Unset

    End Sub
    ''' <summary>
    ''' A non-negative f_index picks a face of the brep named by brp_id. A negative index makes
    ''' LoadGeometry look up a surface object instead.
    ''' </summary>
    Public Sub CreateFromSurfaceParam(ByVal brp_id As Guid, ByVal f_index As Integer, ByVal srf As Rhino.Geometry.Surface, ByVal u As Double, ByVal v As Double)
      m_refdata = New GH_PointRefData()
      m_refdata.m_RefType = GH_PointRefType.srf_param
      m_refdata.m_RefIndex = f_index
      m_refdata.m_RefID = brp_id
      m_refdata.SetSurfaceParam(srf, u, v)

      m_value = Point3d.Unset

    End Sub

#End Region

#Region "properties"

    ''' <summary>
    ''' Gets or sets the underlying 3d point coordinate for this wrapper.
    ''' </summary>
    Public Property Value() As Point3d
      Get
        ' For a referenced point this returns Point3d.Unset until LoadGeometry has evaluated the
        ' reference.
        Return m_value
      End Get
      Set(ByVal value As Point3d)
        ' Setting the value keeps any reference data. On a referenced point, the next ClearCaches
        ' or LoadGeometry replaces what was set here.
        m_value = value
      End Set
    End Property

#End Region

#Region "methods"

    ''' <summary>
    ''' Returns a string that represents this instance.
    ''' </summary>
    Public Overrides Function ToString() As String Implements IGH_Goo.ToString
      Return GH_Format.FormatPoint(Me)
    End Function

    ''' <summary>
    ''' <para>Gets a short description of this type of object.</para>
    ''' </summary>
    Public ReadOnly Property TypeDescription() As String Implements IGH_Goo.TypeDescription
      Get
        Return "3D Point coordinate"
      End Get
    End Property

    ''' <summary>
    ''' <para>Gets the name of this type of object.</para>
    ''' </summary>
    Public ReadOnly Property TypeName() As String Implements IGH_Goo.TypeName
      Get
        Return "Point"
      End Get
    End Property

    ''' <summary>
    ''' Shows a reference dialog unless the reference type is
    ''' <see cref="GH_PointRefType"></see>.coordinate.
    ''' </summary>
    ''' <returns>A <see cref="System.Windows.Forms.DialogResult.Cancel"/> status if something went wrong.</returns>
    Public Function ShowReferenceDialog() As System.Windows.Forms.DialogResult
      Return ShowReferenceDialog(Nothing)
    End Function

    ''' <summary>
    ''' Shows a reference dialog unless the reference type is
    ''' <see cref="GH_PointRefType"></see>.coordinate.
    ''' </summary>
    ''' <returns>A <see cref="System.Windows.Forms.DialogResult.Cancel"/> status if something went wrong.</returns>
    Public Function ShowReferenceDialog(ByVal owner As System.Windows.Forms.IWin32Window) As System.Windows.Forms.DialogResult

      ' Plain coordinates have no reference to edit, so no dialog is shown. None is returned,
      ' which is distinct from Cancel.
      If (Me.ReferenceType = GH_PointRefType.coordinate) Then
        Return System.Windows.Forms.DialogResult.None
      End If

      ' The Using block disposes the dialog after ShowDialog returns, whichever of the two calls
      ' is taken.
      Using dlg As New Grasshopper.GUI.GH_PointCurveParamEditor()
        dlg.LoadPoint(Me)

        If (owner Is Nothing) Then
          Return dlg.ShowDialog()
        End If

        Return dlg.ShowDialog(owner)
      End Using
    End Function

    ''' <summary>
    ''' Creates empty reference data on demand, so the setters below can write fields without their
    ''' own null checks.
    ''' </summary>
    Public Sub EnsureReferenceData()
      If (m_refdata Is Nothing) Then
        m_refdata = New GH_PointRefData()
      End If
    End Sub
    ''' <summary>
    ''' Hands out the reference object itself, not a copy, so changes made through it act on this
    ''' point directly.
    ''' </summary>
    Public Property ReferenceData() As GH_PointRefData
      Get
        Return m_refdata
      End Get
      Set(ByVal value As GH_PointRefData)
        m_refdata = value
      End Set
    End Property

    Public Function ReferenceIndex() As Integer
      If (m_refdata Is Nothing) Then
        Return -1
      End If
      Return m_refdata.m_RefIndex
    End Function
    ''' <summary>
    ''' On a plain coordinate point this first creates reference data, so it also gives the point
    ''' reference data.
    ''' </summary>
    Public Sub ReferenceIndex(ByVal new_index As Integer)
      EnsureReferenceData()
      m_refdata.m_RefIndex = new_index
    End Sub
    ''' <summary>
    ''' The class itself writes only slots 0 and 1: slot 0 holds the curve parameter or u, and slot
    ''' 1 holds v. Without reference data the result is 0.
    ''' </summary>
    Public Function ReferenceParam(ByVal index As Integer) As Double
      If (m_refdata Is Nothing) Then
        Return 0
      End If
      Return m_refdata.m_RefParam(index)
    End Function
    Public Sub ReferenceParam(ByVal index As Integer, ByVal new_param As Double)
      EnsureReferenceData()
      m_refdata.m_RefParam(index) = new_param
    End Sub
    Public Sub SetReferenceParams(ByVal u As Double, ByVal v As Double)
      EnsureReferenceData()
      m_refdata.m_RefParam(0) = u
      m_refdata.m_RefParam(1) = v
    End Sub
    Public Function ReferencesEdge() As Boolean
      ' An edge reference is a curve-type reference with a non-negative index. For example,
      ' curve_ratio with index 3 is an edge, while curve_ratio with index -1 is a curve (see
      ' ReferencesCurve).
      Select Case ReferenceType()
        Case GH_PointRefType.curve_dist_end, GH_PointRefType.curve_dist_start, GH_PointRefType.curve_ratio
          Return (ReferenceIndex() >= 0)
      End Select
      Return False
    End Function
    Public Function ReferencesCurve() As Boolean
      Select Case ReferenceType()
        Case GH_PointRefType.curve_dist_end, GH_PointRefType.curve_dist_start, GH_PointRefType.curve_ratio
          Return (ReferenceIndex() < 0)
      End Select
      Return False
    End Function
    Public Function ReferenceType() As GH_PointRefType
      ' Missing reference data reports coordinate, so callers cannot tell it apart from data whose
      ' type is explicitly coordinate.
      If (m_refdata Is Nothing) Then
        Return GH_PointRefType.coordinate
      End If
      Return m_refdata.m_RefType
    End Function
    Public Sub ReferenceType(ByVal new_type As GH_PointRefType)
      ' Choosing coordinate discards the whole reference, including the id, index and parameters,
      ' rather than just changing the type.
      If (new_type = GH_PointRefType.coordinate) Then
        m_refdata = Nothing
        Return
      End If

      EnsureReferenceData()
      m_refdata.m_RefType = new_type
    End Sub


    ''' <summary>
    ''' Gets a value indicating whether this point references geometry.
    ''' </summary>
    Public ReadOnly Property IsReferencedGeometry() As Boolean Implements IGH_GeometricGoo.IsReferencedGeometry
      Get
        If (m_refdata Is Nothing) Then Return False
        If (m_refdata.m_RefType = GH_PointRefType.coordinate) Then Return False
        ' All three conditions must hold: reference data exists, its type is not coordinate, and
        ' the id is non-empty.
        Return (Not m_refdata.m_RefID.Equals(Guid.Empty))
      End Get
    End Property

    ''' <summary>
    ''' Gets the object id associated with this point or <see cref="Guid.Empty" /> 
    ''' if no object is referenced.
    ''' </summary>
    Public Property ReferenceID() As Guid Implements IGH_GeometricGoo.ReferenceID
      Get
        If (m_refdata Is Nothing) Then Return Guid.Empty
        Return m_refdata.m_RefID
      End Get
      Set(ByVal Value As Guid)
        ' An empty id discards all reference data, so the point becomes a plain coordinate.
        If (Value = Guid.Empty) Then
          m_refdata = Nothing
          Return
        End If

        EnsureReferenceData()
        m_refdata.m_RefID = Value
      End Set
    End Property

    ''' <summary>
    ''' Gets a value indicating whether or not the geometry is loaded in memory.
    ''' </summary>
    ''' <value>true if this referenced geometry is currently loaded in memory; otherwise false.</value>
    Public ReadOnly Property IsGeometryLoaded() As Boolean Implements IGH_GeometricGoo.IsGeometryLoaded
      Get
        ' A valid coordinate counts as loaded even when referenced. An Unset coordinate counts as
        ' loaded only when there is no reference data, because then there is nothing to load.
        If (m_value.IsValid) Then Return True
        If (m_refdata Is Nothing) Then Return True
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Loads point geometry from its reference if necessary.
    ''' </summary>
    ''' <returns>
    ''' true if loading was successful or not needed; otherwise false.</returns>
    Public Function LoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
      ' Uses the document carried by the stored ObjRef when there is one; otherwise it uses the
      ' active Rhino document.
      If (m_refdata?.ObjectReference?.Document IsNot Nothing) Then
        Return LoadGeometry(m_refdata?.ObjectReference)
      Else
        Return LoadGeometry(Instances.ActiveRhinoDoc)
      End If
    End Function

    ''' <summary>
    ''' Loads point geometry from its reference if necessary.
    ''' </summary>
    ''' <returns>true if loading was successful or not needed; otherwise false.</returns>
    Public Function LoadGeometry(ByVal doc As Rhino.RhinoDoc) As Boolean Implements IGH_GeometricGoo.LoadGeometry
      ' Unreferenced points skip loading. The private overload's Boolean result is ignored, and
      ' IsGeometryLoaded decides what this returns.
      If (IsReferencedGeometry) Then
        LoadGeometry(New Rhino.DocObjects.ObjRef(doc, Me.ReferenceID))
      End If
      Return Me.IsGeometryLoaded
    End Function

    ''' <summary>
    ''' Core loader: clears the cached coordinate, records objRef as the point's reference, then
    ''' evaluates the coordinate according to the reference type.
    ''' </summary>
    Private Function LoadGeometry(objRef As Rhino.DocObjects.ObjRef) As Boolean
      ' Clearing first means any branch that returns early leaves the coordinate Unset rather than
      ' holding a value from an earlier load.
      Me.ClearCaches()
      Me.EnsureReferenceData()
      ' When the same ObjRef instance is passed back in, as the parameterless LoadGeometry does,
      ' it is kept. Otherwise the old one is disposed before being replaced.
      If (Not Object.ReferenceEquals(objRef, Me.m_refdata.ObjectReference)) Then
        m_refdata.ObjectReference?.Dispose()
        m_refdata.ObjectReference = objRef
      End If
      Select Case Me.ReferenceType
        Case GH_PointRefType.point_object
          ' GetPointFromDocument receives m_value directly, and its success flag becomes the
          ' result.
          Return GH_Convert.GetPointFromDocument(objRef.Document, objRef.ObjectId, m_value)
        Case GH_PointRefType.curve_dist_end, GH_PointRefType.curve_dist_start, GH_PointRefType.curve_ratio
          Dim crv As Rhino.Geometry.Curve = Nothing
          ' A negative index means the id names a curve object. Otherwise it names a brep, and the
          ' index selects one of its edge curves.
          If (Me.m_refdata.m_RefIndex < 0) Then
            If Not (GH_Convert.GetCurveFromDocument(objRef.Document, objRef.ObjectId, crv)) Then
              Return False
            End If
          Else
            Dim brp As Brep = Nothing
            If Not (GH_Convert.GetBrepFromDocument(objRef.Document, objRef.ObjectId, brp)) Then
              Return False
            End If

            Dim edges() As Rhino.Geometry.Curve = brp.DuplicateEdgeCurves()
            ' An index past the last edge leaves crv as Nothing when it goes to EvCurve, so the
            ' validity of the evaluated coordinate decides the result.
            If ((Not edges Is Nothing) AndAlso (Me.m_refdata.m_RefIndex < edges.Length)) Then
              crv = edges(Me.m_refdata.m_RefIndex)
            End If
          End If

          ' The reference data turns its stored parameter into a point on the chosen curve.
          m_value = m_refdata.EvCurve(crv)

          Return m_value.IsValid
        Case GH_PointRefType.srf_param
          Dim srf As Rhino.Geometry.Surface = Nothing
          ' Same split as for curves. For example, index 2 on a brep with two faces fails the next
          ' check, because 2 >= 2.
          If (Me.m_refdata.m_RefIndex < 0) Then
            If Not (GH_Convert.GetSurfaceFromDocument(objRef.Document, objRef.ObjectId, srf)) Then
              Return False
            End If
          Else
            Dim brp As Brep = Nothing
            If Not (GH_Convert.GetBrepFromDocument(objRef.Document, objRef.ObjectId, brp)) Then
              Return False
            End If
            ' Faces are zero-based, so an index equal to Faces.Count is already out of range.
            If (Me.m_refdata.m_RefIndex >= brp.Faces.Count) Then
              Return False
            End If
            srf = brp.Faces(Me.m_refdata.m_RefIndex)
          End If

          m_value = Me.m_refdata.EvSurface(srf)
          Return m_value.IsValid
        ' Coordinate and any other types have nothing to load, so they report failure.
        Case Else
          Return False
      End Select
    End Function

    ''' <summary>
    ''' Looks up the id in the active Rhino document only, not in any stored ObjRef's document. A
    ''' curve object is returned as is, whatever the reference type.
    ''' </summary>
    Public Function ReferenceCurve() As Rhino.Geometry.Curve
      If (Me.ReferenceID = Guid.Empty) Then
        Return Nothing
      End If

      Dim obj As Rhino.DocObjects.RhinoObject = Instances.ActiveRhinoDoc.Objects.Find(Me.ReferenceID)

      If (obj Is Nothing) Then
        Return Nothing
      End If

      If (obj.ObjectType = Rhino.DocObjects.ObjectType.Curve) Then
        Return DirectCast(obj.Geometry, Rhino.Geometry.Curve)
      End If

      Return Me.ReferenceCurve(obj)
    End Function
    ''' <summary>
    ''' Only curve-type references give a curve. A negative index requires the object to be a curve.
    ''' A non-negative index requires a brep with an edge at that index.
    ''' </summary>
    Public Function ReferenceCurve(ByVal ref As Rhino.DocObjects.RhinoObject) As Rhino.Geometry.Curve
      Select Case ReferenceType()
        Case GH_PointRefType.curve_dist_start, GH_PointRefType.curve_dist_end, GH_PointRefType.curve_ratio
          If (Me.ReferenceIndex() < 0) Then
            If (ref.ObjectType = Rhino.DocObjects.ObjectType.Curve) Then
              Return DirectCast(ref.Geometry, Rhino.Geometry.Curve)
            End If
            Return Nothing
          End If

          If (ref.ObjectType = Rhino.DocObjects.ObjectType.Brep) Then
            ' DuplicateEdgeCurves returns duplicated curves, so the edge handed back is detached
            ' from the brep's own geometry.
            Dim edges() As Rhino.Geometry.Curve = DirectCast(ref.Geometry, Brep).DuplicateEdgeCurves()

            If ((Not edges Is Nothing) AndAlso (Me.ReferenceIndex() < edges.Length)) Then
              Return edges(Me.ReferenceIndex())
            End If
          End If
      End Select
      Return Nothing
    End Function
    ''' <summary>
    ''' Returns a face only for a non-negative index into a brep in the active document.
    ''' Surface-object references, which have a negative index, give Nothing here.
    ''' </summary>
    Public Function ReferenceSurface() As Rhino.Geometry.BrepFace
      If (Me.ReferenceID = Guid.Empty) Then
        Return Nothing
      End If
      If (Me.ReferenceIndex() < 0) Then
        Return Nothing
      End If

      Dim brp As Brep = Nothing
      If Not (GH_Convert.GetBrepFromDocument(Instances.ActiveRhinoDoc, Me.ReferenceID, brp)) Then
        Return Nothing
      End If

      If ((Me.ReferenceIndex() >= brp.Faces.Count)) Then
        Return Nothing
      End If

      Return brp.Faces(Me.ReferenceIndex())
    End Function
    Public Sub ClearCaches() Implements IGH_GeometricGoo.ClearCaches
      ' Only referenced points lose their coordinate. A plain coordinate is kept, because nothing
      ' could rebuild it.
      If Not m_refdata Is Nothing Then
        If (m_refdata.m_RefType <> GH_PointRefType.coordinate) Then
          m_value = Point3d.Unset
        End If
      End If
    End Sub

    ''' <summary>
    ''' Gets an axis-aligned bounding box that consisting of a single point.
    ''' </summary>
    Public ReadOnly Property Boundingbox() As Rhino.Geometry.BoundingBox Implements IGH_GeometricGoo.Boundingbox
      Get
        ' An Unset or otherwise invalid point yields an empty box rather than a box at an
        ' undefined location.
        If Not m_value.IsValid Then Return Rhino.Geometry.BoundingBox.Empty
        Return New Rhino.Geometry.BoundingBox(m_value, m_value)
      End Get
    End Property

    Public Function GetBoundingBox(ByVal xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox Implements IGH_GeometricGoo.GetBoundingBox
      ' A copy of the coordinate is transformed, so the point itself is unchanged. The box is
      ' degenerate, with its minimum equal to its maximum.
      Dim p As Point3d = m_value
      p.Transform(xform)
      Return New Rhino.Geometry.BoundingBox(p, p)
    End Function
    Public Function Transform(ByVal xform As Rhino.Geometry.Transform) As IGH_GeometricGoo Implements IGH_GeometricGoo.Transform
      ' Transforms in place and returns this same instance. The reference is dropped because a
      ' reload would otherwise replace the transformed coordinate with the referenced one.
      If Not Me.IsValid Then Return Nothing
      m_value.Transform(xform)
      m_refdata = Nothing
      Return Me
    End Function
    Public Function Morph(ByVal xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo Implements IGH_GeometricGoo.Morph
      ' As with Transform, the morph acts in place and removes the reference, so the moved
      ' coordinate is not overwritten by a later load.
      If Not Me.IsValid Then Return Nothing
      m_value = xmorph.MorphPoint(m_value)
      m_refdata = Nothing
      Return Me
    End Function



#End Region

#Region "input/output"
    Public ReadOnly Property IsValid() As Boolean Implements IGH_Goo.IsValid
      Get
        ' Validity depends only on the coordinate, so a referenced point is invalid until
        ' LoadGeometry has filled it.
        Return m_value.IsValid
      End Get
    End Property
    Public ReadOnly Property IsValidWhyNot() As String Implements IGH_Goo.IsValidWhyNot
      Get
        Return GH_Format.FormatPointValidity(m_value, "Point")
      End Get
    End Property
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
      writer.AddComment("GH_Point only stores data which exists, test the existence of data fields prior to reading.")

      ' An Unset coordinate is not written. An unloaded referenced point is then stored only
      ' through its reference chunk.
      If (Me.m_value.IsValid) Then
        writer.SetPoint3D("Coordinate", New GH_IO.Types.GH_Point3D(m_value.X, m_value.Y, m_value.Z))
      End If

      If (Not m_refdata Is Nothing) Then
        Dim chunk As GH_IWriter = writer.CreateChunk("ReferenceData")
        chunk.SetGuid("RefID", m_refdata.m_RefID)
        chunk.SetInt32("RefIndex", m_refdata.m_RefIndex)
        ' Both parameter slots are written for every reference type, even when the type uses only
        ' one or none.
        chunk.SetDouble("RefParam", 0, m_refdata.m_RefParam(0))
        chunk.SetDouble("RefParam", 1, m_refdata.m_RefParam(1))

        ' Each enum value maps to a fixed string that Read maps back. curve_dist_start is stored
        ' as "curve_start", curve_dist_end as "curve_end", and srf_param as "surface_parameter".
        Select Case m_refdata.m_RefType
          Case GH_PointRefType.coordinate
            chunk.SetString("RefType", "coordinate")
          Case GH_PointRefType.point_object
            chunk.SetString("RefType", "point_object")
          Case GH_PointRefType.curve_ratio
            chunk.SetString("RefType", "curve_ratio")
          Case GH_PointRefType.curve_dist_start
            chunk.SetString("RefType", "curve_start")
          Case GH_PointRefType.curve_dist_end
            chunk.SetString("RefType", "curve_end")
          Case GH_PointRefType.srf_param
            chunk.SetString("RefType", "surface_parameter")
          Case Else
            chunk.SetString("RefType", "unset")
            writer.AddMessage("Point reference data type is unknown. This point will not deserialize correctly.",
              GH_Message_Type.error)
        End Select
      End If

      ' A point with neither a coordinate nor a reference is reported as an error, yet Write still
      ' returns True.
      If (Not Me.m_value.IsValid AndAlso (Me.m_refdata Is Nothing)) Then
        writer.AddMessage("GH_PointGeometry has neither a coordinate nor reference data. It is effectively invalid and should not have been part of the document.",
          GH_Message_Type.error)
      End If

      Return True
    End Function
    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
      ' Starts from a blank point, so fields missing from the stream leave it as an Unset
      ' coordinate with no reference.
      m_refdata = Nothing
      m_value = Point3d.Unset

      ClearCaches()

      If (reader.ItemExists("Coordinate")) Then
        Dim pt As GH_IO.Types.GH_Point3D = reader.GetPoint3D("Coordinate")
        m_value = New Point3d(pt.x, pt.y, pt.z)
      End If

      If (reader.ChunkExists("ReferenceData")) Then
        Dim chunk As GH_IReader = reader.FindChunk("ReferenceData")
        Me.EnsureReferenceData()

        m_refdata.m_RefID = chunk.GetGuid("RefID")
        m_refdata.m_RefIndex = chunk.GetInt32("RefIndex")
        m_refdata.m_RefParam(0) = chunk.GetDouble("RefParam", 0)
        m_refdata.m_RefParam(1) = chunk.GetDouble("RefParam", 1)

        ' ToLowerInvariant makes the match case-insensitive. "unset", which Write emits for
        ' unknown types, is read back as coordinate.
        Select Case chunk.GetString("RefType").ToLowerInvariant()
          Case "unset"
            m_refdata.m_RefType = GH_PointRefType.coordinate
          Case "coordinate"
            m_refdata.m_RefType = GH_PointRefType.coordinate
          Case "point_object"
            m_refdata.m_RefType = GH_PointRefType.point_object
          Case "curve_ratio"
            m_refdata.m_RefType = GH_PointRefType.curve_ratio
          Case "curve_start"
            m_refdata.m_RefType = GH_PointRefType.curve_dist_start
          Case "curve_end"
            m_refdata.m_RefType = GH_PointRefType.curve_dist_end
          Case "surface_parameter"
            m_refdata.m_RefType = GH_PointRefType.srf_param
          Case Else
            ' An unrecognised type string falls back to coordinate and logs an error, but Read
            ' still returns True.
            m_refdata.m_RefType = GH_PointRefType.coordinate
            reader.AddMessage("Curve reference type is unrecognized. Point will not deserialize correctly.", GH_Message_Type.error)
        End Select

      End If

      ' When a non-coordinate reference was read, this resets any stored coordinate to Unset. The
      ' point is then rebuilt from the document by LoadGeometry instead of relying on the saved
      ' value.
      ClearCaches()

      Return True
    End Function
#End Region

#Region "casting"

    Public Function CastFrom(ByVal source As Object) As Boolean Implements IGH_Goo.CastFrom
      ' Conversion is delegated to GH_Convert at the secondary level, and the result is written
      ' into this instance.
      Return GH_Convert.ToGHPoint(source, GH_Conversion.Secondary, Me)
    End Function

    Public Function CastTo(Of T)(ByRef target As T) As Boolean Implements IGH_Goo.CastTo
      ' Succeeds for any T that the type in GH_TypeLib.t_rc_point3d can be assigned to. The point
      ' is boxed into Object so it can be cast to the generic T. For any other T, target is left
      ' unchanged and False is returned.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_point3d)) Then
        Dim pt As Point3d = Me.m_value
        Dim pt_obj As Object = pt
        target = DirectCast(pt_obj, T)
        Return True
      End If

      Return False
    End Function

    Public Function ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
      Return m_value
    End Function

    Public ReadOnly Property QC_Type() As GH_QuickCastType Implements IGH_QuickCast.QC_Type
      Get
        Return GH_QuickCastType.pt
      End Get
    End Property

    Public Function QC_Hash() As Integer Implements IGH_QuickCast.QC_Hash
      ' Rounding to nine decimals makes coordinates that differ only past that digit hash alike.
      ' XOR ignores order, so (1,2,3) and (3,2,1) get equal hashes.
      Dim hash_x As Integer = Math.Round(m_value.X, 9).GetHashCode()
      Dim hash_y As Integer = Math.Round(m_value.Y, 9).GetHashCode()
      Dim hash_z As Integer = Math.Round(m_value.Z, 9).GetHashCode()
      Return hash_x Xor hash_y Xor hash_z
    End Function

    Public Function QC_Distance(ByVal other As IGH_QuickCast) As Double Implements IGH_QuickCast.QC_Distance
      ' Points and vectors are both measured as the distance to the other's QC_Pt. For text, this
      ' point is formatted into a GH_String and the text side does the measuring. Any other type
      ' throws.
      Select Case other.QC_Type
        Case GH_QuickCastType.pt
          Return Me.m_value.DistanceTo(other.QC_Pt())
        Case GH_QuickCastType.vec
          Return Me.m_value.DistanceTo(other.QC_Pt())
        Case GH_QuickCastType.text
          Return other.QC_Distance(New GH_String(GH_Format.FormatPoint(Me.m_value)))
        Case Else
          Throw New InvalidOperationException("GH_Point.QC_Distance cannot be called with a parameter of type " & other.[GetType]().FullName)
      End Select
    End Function

    <System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Bool() As Boolean Implements IGH_QuickCast.QC_Bool
      ' Every point except the exact origin counts as True.
      Return Not (Me.m_value = Point3d.Origin)
    End Function

    <System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Complex() As Types.Complex Implements IGH_QuickCast.QC_Complex
      ' X becomes the real part and Y the imaginary part; Z is dropped.
      Return New Types.Complex(Me.m_value.X, Me.m_value.Y)
    End Function

    <System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Matrix() As Rhino.Geometry.Matrix Implements IGH_QuickCast.QC_Matrix
      Throw New System.InvalidCastException("GH_Point cannot be cast to Rhino.Geometry.Matrix")
    End Function

    <System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Int() As Integer Implements IGH_QuickCast.QC_Int
      Throw New System.InvalidCastException("GH_Point cannot be cast to System.Int32")
    End Function

    <System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Num() As Double Implements IGH_QuickCast.QC_Num
      Throw New System.InvalidCastException("GH_Point cannot be cast to System.Double")
    End Function

    <System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Text() As String Implements IGH_QuickCast.QC_Text
      Return GH_Format.FormatPoint(Me.m_value)
    End Function

    <System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Pt() As Point3d Implements IGH_QuickCast.QC_Pt
      Return Me.m_value
    End Function

    <System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Vec() As Rhino.Geometry.Vector3d Implements IGH_QuickCast.QC_Vec
      ' The vector runs from the origin to the point, so it has the same components as the point.
      Return New Rhino.Geometry.Vector3d(Me.m_value)
    End Function

    <System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Col() As System.Drawing.Color Implements IGH_QuickCast.QC_Col
      ' The colour starts as White, and the Boolean result of the conversion call is ignored.
      Dim rc As System.Drawing.Color = System.Drawing.Color.White
      GH_Convert.ToColor(Me.m_value, rc, GH_Conversion.Secondary)
      Return rc
    End Function

    <System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QC_Interval() As Rhino.Geometry.Interval Implements IGH_QuickCast.QC_Interval
      Throw New System.InvalidCastException("GH_Point cannot be cast to Rhino.Geometry.Interval")
    End Function

    ''' <summary>
    ''' Different quick-cast types are ordered by their enum values. Two points are ordered by X,
    ''' then Y, then Z, and differences within 1e-9 count as equal. For example, (1,5,0) against
    ''' (1.0000000001,2,0): X is within tolerance, so Y decides, and 5 &gt; 2 gives a positive
    ''' result.
    ''' </summary>
    Public Function QC_CompareTo(ByVal other As IGH_QuickCast) As Integer Implements IGH_QuickCast.QC_CompareTo
      Dim this_type As GH_QuickCastType = Me.QC_Type
      Dim that_type As GH_QuickCastType = other.QC_Type
      If (this_type <> that_type) Then
        Return CType(this_type, [Enum]).CompareTo(CType(that_type, [Enum]))
      End If

      Dim value As Point3d = other.QC_Pt()
      Dim tolerance As Double = 0.000000001R

      If (Math.Abs(Me.m_value.X - value.X) > tolerance) Then
        Return Me.m_value.X.CompareTo(value.X)
      End If
      If (Math.Abs(Me.m_value.Y - value.Y) > tolerance) Then
        Return Me.m_value.Y.CompareTo(value.Y)
      End If
      If (Math.Abs(Me.m_value.Z - value.Z) > tolerance) Then
        Return Me.m_value.Z.CompareTo(value.Z)
      End If
      Return 0
    End Function


#End Region

#Region "baking"
    Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid points, including referenced points not yet loaded, are not baked, and obj_guid is
      ' left as it was.
      If Not Me.IsValid Then Return False
      obj_guid = doc.Objects.AddPoint(m_value, att)
      Return True
    End Function
#End Region

#Region "IGH_PreviewData Members"

    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' The clipping box is the one-point bounding box, so it is empty when the coordinate is
        ' invalid.
        Return Me.Boundingbox()
      End Get
    End Property

    ''' <summary>
    ''' A point has no mesh representation, so only the wire pass draws it.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      'Nothing to do here.
    End Sub

    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If (Me.IsValid) Then
        ' Point style and radius come from the global preview settings; the colour comes from the
        ' draw arguments.
        Dim style As PointStyle = CentralSettings.PreviewPointStyle
        Dim radius As Integer = CentralSettings.PreviewPointRadius
        args.Pipeline.DrawPoint(m_value, style, radius, args.Color)
      End If
    End Sub
#End Region

#Region "proxy"
    Public Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      Return New GH_PointProxy(Me)
    End Function

    ''' <summary>
    ''' Property-grid proxy whose setters write straight into the owning GH_Point and reload its
    ''' geometry after reference edits.
    ''' </summary>
    Public Class GH_PointProxy
      Inherits GH_GooProxy(Of GH_Point)

      ''' <summary>
      ''' Shared by every proxy. It holds the last point picked, so the next getter is set up from
      ''' it.
      ''' </summary>
      Private Shared m_getterPoint As GH_Point

      Public Sub New(Value As GH_Point)
        MyBase.New(Value)
      End Sub

      Public Overrides Sub Construct()
        Try
          ' The fade-out is paired with a fade-in in Finally, so the editor returns after a
          ' cancelled pick (the early Return), a successful pick or an exception.
          Instances.DocumentEditorFadeOut()
          Dim getter As New Grasshopper.Getters.GH_PointGetter()
          getter.RecreateSetup(m_getterPoint)
          Dim pt As GH_Point = getter.GetPoint()
          ' A cancelled pick returns Nothing, and the owner is left untouched.
          If (pt Is Nothing) Then Return
          m_getterPoint = pt
          ' The picked point's reference data object is assigned, not duplicated, so the owner and
          ' m_getterPoint hold the same instance.
          MyBase.Owner.m_refdata = pt.m_refdata
          MyBase.Owner.m_value = pt.m_value
          ' Evaluates the newly assigned reference so the owner's coordinate is filled from the
          ' document.
          MyBase.Owner.LoadGeometry()
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

#Region "Properties"

#Region "Reference"

      <System.ComponentModel.Description("Point references an object in Rhino."),
       System.ComponentModel.Category("Reference")>
      Public ReadOnly Property Referenced() As Boolean
        Get
          Return Owner.IsReferencedGeometry
        End Get
      End Property

      <System.ComponentModel.Description("Object Reference ID"),
       System.ComponentModel.Category("Reference"),
       System.ComponentModel.DisplayName("Reference object ID")>
      Public ReadOnly Property ReferenceID() As String
        Get
          ' Unreferenced points show "none" rather than an empty id.
          If (Not Owner.IsReferencedGeometry) Then
            Return "none"
          End If

          Return String.Format("{0}", Owner.ReferenceID)
        End Get
      End Property

      <System.ComponentModel.Description("Reference Type"),
       System.ComponentModel.Category("Reference"),
       System.ComponentModel.DisplayName("Reference type")>
      Public ReadOnly Property ReferenceType() As String
        Get
          If (Not Owner.IsReferencedGeometry) Then
            Return "none"
          End If

          ' For curve-type references, the label tells curve from edge by the sign of the
          ' reference index, through ReferencesCurve and ReferencesEdge.
          Select Case Owner.ReferenceData.m_RefType
            Case GH_PointRefType.point_object
              Return "Point object"

            Case GH_PointRefType.curve_ratio
              If (Owner.ReferencesCurve()) Then
                Return "Curve parameter ratio"
              End If
              If (Owner.ReferencesEdge()) Then
                Return "Edge parameter ratio"
              End If

            Case GH_PointRefType.curve_dist_start
              If (Owner.ReferencesCurve()) Then
                Return "Distance from curve start"
              End If
              If (Owner.ReferencesEdge()) Then
                Return "Distance from edge start"
              End If

            Case GH_PointRefType.curve_dist_end
              If (Owner.ReferencesCurve()) Then
                Return "Distance from curve end"
              End If
              If (Owner.ReferencesEdge()) Then
                Return "Distance from edge end"
              End If

            Case GH_PointRefType.srf_param
              Return "Surface parameter ratio"

          End Select
          Return "none"
        End Get
      End Property

      <System.ComponentModel.Description("Reference distance along curve or edge. Only applies when point is a curve or edge reference."),
       System.ComponentModel.Category("Reference"),
       System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)>
      Public Property Distance() As String
        Get
          If (Not Owner.IsReferencedGeometry) Then
            Return "None"
          End If

          ' A distance is shown only for distance-from-start or distance-from-end references, and
          ' it is read from parameter slot 0.
          Select Case Owner.ReferenceData.m_RefType
            Case GH_PointRefType.curve_dist_end, GH_PointRefType.curve_dist_start
              Return GH_Format.FormatDouble(Owner.ReferenceData.m_RefParam(0))
            Case Else
              Return "None"
          End Select
        End Get
        Set(ByVal value As String)
          If (Not Owner.IsReferencedGeometry) Then
            Return
          End If
          Select Case Owner.ReferenceData.m_RefType
            Case GH_PointRefType.curve_dist_end, GH_PointRefType.curve_dist_start
              Dim v As Double
              ' Text that fails to parse is ignored. On success, ClearCaches and LoadGeometry
              ' recompute the coordinate from the new distance.
              If GH_Convert.ToDouble_Secondary(value, v) Then
                Owner.ReferenceData.m_RefParam(0) = v
                Owner.ClearCaches()
                Owner.LoadGeometry()
              End If
          End Select
        End Set
      End Property

      <System.ComponentModel.Description("Reference parameter ratio along curve or edge domain. Only applies when point is a curve or edge reference."),
       System.ComponentModel.Category("Reference"),
       System.ComponentModel.DisplayName("Ratio (t)"),
      System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)>
      Public Property TParameterRatio() As String
        Get
          If (Not Owner.IsReferencedGeometry) Then
            Return "None"
          End If

          ' A ratio is shown only for curve_ratio references, and it is read from parameter slot
          ' 0.
          Select Case Owner.ReferenceData.m_RefType
            Case GH_PointRefType.curve_ratio
              Return GH_Format.FormatDouble(Owner.ReferenceData.m_RefParam(0))
            Case Else
              Return "None"
          End Select
        End Get
        Set(ByVal value As String)
          If (Not Owner.IsReferencedGeometry) Then
            Return
          End If
          Select Case Owner.ReferenceData.m_RefType
            Case GH_PointRefType.curve_ratio
              Dim t As Double
              ' Text that fails to parse is ignored. A parsed ratio is stored and the coordinate
              ' is evaluated again from the document.
              If GH_Convert.ToDouble_Secondary(value, t) Then
                Owner.ReferenceData.m_RefParam(0) = t
                Owner.ClearCaches()
                Owner.LoadGeometry()
              End If
          End Select
        End Set
      End Property

      <System.ComponentModel.Description("Reference parameter ratio along surface uv domain. Only applies when point is a surface reference."),
       System.ComponentModel.Category("Reference"),
       System.ComponentModel.DisplayName("Ratio (uv)"),
      System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)>
      Public ReadOnly Property UVParameterRatio() As GH_PointRefUV_Wrapper
        Get
          If Not Owner.IsReferencedGeometry Then Return Nothing
          Select Case Owner.ReferenceData.m_RefType
            Case GH_PointRefType.srf_param
              ' The wrapper edits the owner's live reference data and calls SrfRefChanged so the
              ' coordinate is reloaded after each uv change.
              Return New GH_PointRefUV_Wrapper(Owner.m_refdata, AddressOf SrfRefChanged)
          End Select
          Return Nothing
        End Get
      End Property

      ''' <summary>
      ''' Reloads the owner after a uv edit, so the displayed coordinate follows the new surface
      ''' parameters.
      ''' </summary>
      Protected Sub SrfRefChanged(sender As GH_PointRefUV_Wrapper, ref As GH_PointRefData)
        Owner.ClearCaches()
        Owner.LoadGeometry()
      End Sub

#End Region

#Region "Geometry"

      <System.ComponentModel.Description("X-coordinate"),
       System.ComponentModel.Category("Geometry"),
       System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)>
      Public Property X() As String
        Get
          ' An invalid point, such as an unloaded reference, shows the text "NaN" instead of a
          ' number.
          If Not Owner.IsValid Then Return "NaN"
          ' The format keeps at least one and at most seven decimals, so 2 shows as "2.0" and
          ' 1.23456789 as "1.2345679".
          Return String.Format("{0:0.0######}", Owner.Value.X)
        End Get
        Set(ByVal value As String)
          Dim v As Double
          If (GH_Convert.ToDouble_Secondary(value, v)) Then
            ' Point3d is a structure, so a new point is built and assigned back. Value keeps the
            ' reference data, so a referenced point's next load replaces this edit.
            Dim p As Point3d = Owner.Value
            Owner.Value = New Point3d(v, p.Y, p.Z)
            UserString = Nothing
          End If
        End Set
      End Property

      <System.ComponentModel.Description("Y-coordinate"),
       System.ComponentModel.Category("Geometry"),
       System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)>
      Public Property Y() As String
        Get
          If Not Owner.IsValid Then Return "NaN"
          Return String.Format("{0:0.0######}", Owner.Value.Y)
        End Get
        Set(ByVal value As String)
          Dim v As Double
          If (GH_Convert.ToDouble_Secondary(value, v)) Then
            ' Same rebuild-and-assign pattern as X, with only the Y component replaced.
            Dim p As Point3d = Owner.Value
            Owner.Value = New Point3d(p.X, v, p.Z)
            UserString = Nothing
          End If
        End Set
      End Property

      <System.ComponentModel.Description("Z-coordinate"),
       System.ComponentModel.Category("Geometry"),
       System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)>
      Public Property Z() As String
        Get
          If Not Owner.IsValid Then Return "NaN"
          Return String.Format("{0:0.0######}", Owner.Value.Z)
        End Get
        Set(ByVal value As String)
          Dim v As Double
          If (GH_Convert.ToDouble_Secondary(value, v)) Then
            ' Same rebuild-and-assign pattern as X, with only the Z component replaced.
            Dim p As Point3d = Owner.Value
            Owner.Value = New Point3d(p.X, p.Y, v)
            UserString = Nothing
          End If
        End Set
      End Property

#End Region

#End Region

    End Class

#End Region

  End Class

End Namespace
