' Wraps an OpenNURBS curve as Grasshopper geometry data that either holds its own curve or refers
' to a Rhino document object, meaning a whole curve object or, through an edge index, one edge of
' a Brep. Referenced geometry is fetched lazily by LoadGeometry, which the Curve getter, IsValid
' and the editing methods call before they touch m_Curve. Any in-place edit then resets the
' reference ID and edge index, because the stored curve no longer matches the document object.
' Write and Read store only the reference ID and edge index. Shared helpers let the user pick
' curves or edges and classify continuity at a curve parameter, and a nested proxy shows curve
' facts in a property grid.
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Undo
Imports Grasshopper.Kernel.Types.Transforms
Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Geometry
Imports GH_IO.Serialization
Imports System.Drawing
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Types


    Public Class GH_Curve
        Inherits GH_GeometricGoo
        Implements IGH_BakeAwareData

#Region "Members"
        ''' <summary>
        ''' Edge selector for referenced Brep geometry: below zero, LoadGeometry reads a whole curve
        ''' object, and at zero or above it reads that entry of the Brep edge list.
        ''' </summary>
        Protected m_edge_index As Integer = (-1)
        ''' <summary>
        ''' Either a curve this instance owns or a copy loaded from the document; for referenced
        ''' geometry it stays Nothing until LoadGeometry succeeds.
        ''' </summary>
        Protected m_Curve As OnCurve
#End Region

        ''' <summary>
        ''' Initializes a new empty curve.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Initializes a new curve based on a duplicate of nCurve.
        ''' </summary>
        ''' <param name="nCurve"></param>
        Public Sub New(ByVal nCurve As IOnCurve)
            ' Delegates to Set, so the stored curve is a duplicate of nCurve and a Nothing
            ' argument leaves an empty curve.
            Me.Set(nCurve)
        End Sub

        ''' <summary>
        ''' Initializes a new curve based on a reference to a Rhino Document object.
        ''' </summary>
        ''' <param name="nUUID"></param>
        Public Sub New(ByVal nUUID As Guid)
            MyBase.New(nUUID)
        End Sub

        ''' <summary>
        ''' Initializes a new curve with a reference to a single Brep edge.
        ''' </summary>
        ''' <param name="nUUID"></param>
        ''' <param name="edge_index"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal nUUID As Guid, ByVal edge_index As Integer)
            MyBase.New(nUUID)
            ' The edge index is stored unchecked; LoadGeometry compares it with the Brep's edge
            ' count when the geometry is first needed.
            m_edge_index = edge_index
        End Sub

        ''' <summary>
        ''' Duplicates another curve instance as a new curve instance.
        ''' </summary>
        ''' <param name="iOther"></param>
        Public Sub New(ByVal iOther As GH_Curve)
            ' Set duplicates the curve and copies the box, so the two instances never share
            ' mutable geometry.
            Me.Set(iOther)
        End Sub

        Public Overloads Sub [Set](ByVal iOther As GH_Curve)
            ' A Nothing source leaves every field of this instance as it was, rather than clearing
            ' it.
            If (iOther Is Nothing) Then Return
            Me.m_UUID = iOther.m_UUID
            Me.m_edge_index = iOther.m_edge_index
            ' Both caches are cleared first, so a source without a curve or box leaves none here
            ' either.
            Me.m_Box = Nothing
            Me.m_Curve = Nothing
            If Not (iOther.m_Curve Is Nothing) Then Me.m_Curve = iOther.m_Curve.DuplicateCurve()
            If Not (iOther.m_Box Is Nothing) Then Me.m_Box = New OnBoundingBox(iOther.m_Box)
        End Sub

        Public Overloads Sub [Set](ByVal iCrv As IOnCurve)
            If (iCrv Is Nothing) Then Return

            ' A raw curve has no document link, so the reference and edge index are reset and the
            ' cached box is discarded.
            Me.m_UUID = Guid.Empty
            Me.m_edge_index = (-1)
            Me.m_Box = Nothing

            If (iCrv Is Nothing) Then
                Me.m_Curve = Nothing
            Else
                Me.m_Curve = iCrv.DuplicateCurve()
            End If
        End Sub

        Public Overloads Shared Narrowing Operator CType(instance As Grasshopper.Kernel.Types.GH_Curve) As RMA.OpenNURBS.OnCurve
            If instance Is Nothing Then Return Nothing
            ' Goes through the Curve getter, so referenced geometry is loaded first; the instance
            ' held by this goo is returned, so edits to it change this goo.
            Return instance.Curve
        End Operator

        ''' <summary>
        ''' Make a duplicate of this instance
        ''' </summary>
        ''' <returns></returns>
        Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
            Return DuplicateCurve()
        End Function

        ''' <summary>
        ''' Duplicates the underlying curve as a new instance
        ''' </summary>
        ''' <returns></returns>
        Public Function DuplicateCurve() As GH_Curve
            ' The copy constructor calls Set, which duplicates the curve and box and keeps the
            ' same reference ID and edge index.
            Return New GH_Curve(Me)
        End Function

        ''' <summary>
        ''' Creates a new GH_CurveProxy instance as lightweight proxy for this goo.
        ''' </summary>
        ''' <returns></returns>
        Public Overrides Function EmitProxy() As IGH_GooProxy
            Return New GH_CurveProxy(Me)
        End Function

        ''' <summary>
        ''' Gets or sets the edge index of this curve.
        ''' </summary>
        Public Property EdgeIndex As Integer
            Get
                Return Me.m_edge_index
            End Get
            Set(value As Integer)
                ' Values below -1 are clamped, e.g. -5 becomes -1, so any negative input selects
                ' whole-curve extraction; ClearCaches then drops a loaded referenced curve so the
                ' new index takes effect.
                Me.m_edge_index = Math.Max(value, (-1))
                Me.ClearCaches()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the underlying curve value of this curve.
        ''' </summary>
        Public Property Curve As OnCurve
            Get
                ' Referenced geometry is loaded on first read; if loading fails the getter returns
                ' Nothing.
                LoadGeometry()
                Return Me.m_Curve
            End Get
            Set(value As OnCurve)
                ' The value is stored as is, leaving the reference ID, edge index and cached box
                ' untouched.
                Me.m_Curve = value
            End Set
        End Property

#Region "Interface"
        Public Overrides Function CalculateBoundingBox() As OnBoundingBox
            ' Returns Nothing when no curve is held and none can be loaded from the document.
            If Not LoadGeometry() Then Return Nothing
            Dim bb As New OnBoundingBox
            ' The tight box follows the curve itself rather than its control points.
            m_Curve.GetTightBoundingBox(bb)
            Return bb
        End Function

        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                LoadGeometry()
                If m_Curve Is Nothing Then Return False
                Return m_Curve.IsValid
            End Get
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

        Public Overrides Sub ClearCaches()
            MyBase.ClearCaches()
            ' A referenced curve is discarded so the next LoadGeometry reads it again from the
            ' document; a local curve is kept and only its own cached box is cleared.
            If (Me.IsReferencedGeometry) Then Me.m_Curve = Nothing
            If Not (Me.m_Curve Is Nothing) Then Me.m_Curve.ClearBoundingBox()
        End Sub

        Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
            Get
                Return Not (Me.m_Curve Is Nothing)
            End Get
        End Property

        Public Overrides Function LoadGeometry() As Boolean
            ' Already loaded or locally held curves are returned as is without a document lookup.
            If Not (Me.m_Curve Is Nothing) Then Return True
            If Not (Me.IsReferencedGeometry) Then Return False
            ' Lookup uses the active Rhino document, so a reference resolves only while its object
            ' exists in that document.
            Dim rhinoObject As IRhinoObject = RhUtil.RhinoApp.ActiveDoc().LookupObject(Me.ReferenceID)
            If (rhinoObject Is Nothing) Then Return False

            'no edge index => straightforward curve extraction
            If (Me.m_edge_index < 0) Then
                If Not (rhinoObject.IsKindOf(MRhinoCurveObject.m_CRhinoCurveObject_class_id)) Then Return False
                Dim curveObject As IRhinoCurveObject = MRhinoCurveObject.ConstCast(rhinoObject)
                ' A duplicate is kept so later edits to this goo do not alter the object in the
                ' document.
                Me.m_Curve = curveObject.Curve().DuplicateCurve()
            Else
                'edge index means we must attempt edge extraction...
                If Not rhinoObject.IsKindOf(MRhinoBrepObject.m_CRhinoBrepObject_class_id) Then
                    Return False
                End If

                'extract a copy of this edge
                Dim brepObject As IRhinoBrepObject = MRhinoBrepObject.ConstCast(rhinoObject)
                ' An index past the last edge makes loading fail instead of indexing out of range;
                ' e.g. with 12 edges, index 12 returns False.
                If Me.m_edge_index >= brepObject.Brep.m_E.Count() Then Return False
                ' The Brep edge is used through its curve interface and duplicated, giving a
                ' standalone curve for that one edge.
                Me.m_Curve = CType(brepObject.Brep.m_E(Me.m_edge_index), IOnCurve).DuplicateCurve
            End If
            Return True
        End Function

        Public Function SubCurve(ByVal domain As IOnInterval) As OnNurbsCurve
            ' IsValid loads referenced geometry, so m_Curve is set past this check.
            If Not Me.IsValid Then Return Nothing
            Dim result As New OnNurbsCurve()
            ' Converts to NURBS with a tolerance of 0.00001, limited to the requested domain.
            Me.m_Curve.NurbsCurve(result, 0.00001, domain)
            If Not result.IsValid Then Return Nothing
            Return result
        End Function

        Public Function MakeDeformable() As Boolean
            If Not Me.IsValid Then Return False
            ' A curve that is already deformable is kept unchanged, but the reference is still
            ' reset so later edits are treated as local.
            If Me.m_Curve.IsDeformable Then
                Me.m_edge_index = (-1)
                Me.m_UUID = Guid.Empty
                Return True
            End If
            Dim rc As New OnNurbsCurve
            ' Other curve kinds are replaced by their NURBS form, which can take any linear
            ' transform.
            Me.m_Curve.NurbsCurve(rc)
            If Not (rc.IsValid) Then Return False
            Me.m_Curve = rc
            Me.m_edge_index = (-1)
            Me.m_UUID = Guid.Empty
            Return True
        End Function

        Public Overrides Function Transform(xForm As IOnXform) As IGH_GeometricGoo
            If Not (Me.LoadGeometry()) Then Return Nothing
            ' IsSimilarity returning 0 means the transform can change shape (e.g. a non-uniform
            ' scale), so the curve is converted to a deformable form first.
            If xForm.IsSimilarity() = 0 AndAlso Not Me.MakeDeformable() Then
                Global_Proc.ASSERT(New Guid("{D618BA9B-3D85-476d-8C31-CB6D624F705D}"), "Conversion from OnCurve into OnNurbsCurve failed.")
            End If
            ' The cached box is dropped because a general transform does not map a tight box to a
            ' tight box.
            Me.m_Box = Nothing
            Me.m_Curve.Transform(xForm)
            ' The transformed curve no longer matches the referenced object, so the reference ID
            ' and edge index are reset.
            Me.m_UUID = Guid.Empty
            Me.m_edge_index = (-1)
            Return Nothing
        End Function

        Public Overrides Function Morph(xMorph As IOnSpaceMorph) As IGH_GeometricGoo
            If Not (Me.LoadGeometry()) Then Return Nothing
            ' The HQMorphs setting selects morphing through a temporary Rhino object instead of
            ' the curve's own Morph.
            Dim useObjectMorph As Boolean = Global_Proc.Settings.GetValue("HQMorphs", False)
            If Not useObjectMorph Then
                If Not Me.m_Curve.IsDeformable Then Me.m_Curve.MakeDeformable()
                If Me.m_Curve.IsMorphable Then
                    Me.m_Curve.Morph(xMorph)
                Else
                    ' Falls back to the document-based morph when the curve cannot be morphed
                    ' directly, even with the setting off.
                    useObjectMorph = True
                End If
            End If
            If useObjectMorph Then
                Dim tmpobj As New MRhinoCurveObject
                tmpobj.SetCurve(Me.m_Curve)
                ' The temporary curve object is morphed by the active document; a Nothing result
                ' leaves this goo's curve unchanged and returns Nothing.
                Dim mobj As MRhinoObject = RhUtil.RhinoApp.ActiveDoc.MorphObject(tmpobj, xMorph, False, False)
                If (mobj Is Nothing) Then Return Nothing
                Dim crvobj As MRhinoCurveObject = MRhinoCurveObject.Cast(mobj)
                ' The morphed curve is duplicated from the result object so this goo owns its
                ' geometry.
                Me.m_Curve = crvobj.Curve.DuplicateCurve()
            End If
            Me.m_UUID = Guid.Empty
            ' ClearCaches runs after the reference ID has been reset, and it clears the curve's
            ' own cached box.
            Me.ClearCaches()
            Return Nothing
        End Function

        Public Overrides Sub Translate(vMove As IOn3dVector)
            If Not (Me.LoadGeometry()) Then Return
            Me.m_Curve.Translate(vMove)
            ' A translation moves a tight box by the same vector, so both corners are shifted
            ' instead of recomputing; e.g. a box (0,0,0)-(1,2,3) moved by (5,0,0) becomes
            ' (5,0,0)-(6,2,3).
            If Not (Me.m_Box Is Nothing) Then
                Me.m_Box.m_max += vMove
                Me.m_Box.m_min += vMove
            End If
            Me.m_UUID = Guid.Empty
            Me.m_edge_index = (-1)
        End Sub

        Public Function Project(pt As IOn3dPoint, <Out()> ByRef t As Double, <Out()> ByRef p As On3dPoint) As Boolean
            If Not (Me.LoadGeometry()) Then Return False
            If (pt Is Nothing) Then Return False
            ' t receives the closest parameter; p is set only on success, so callers should read
            ' it only when True is returned.
            If Not Me.m_Curve.GetClosestPoint(pt, t) Then Return False
            p = New On3dPoint(Me.m_Curve.PointAt(t))
            Return True
        End Function

        ''' <summary>
        ''' Continuity codes ordered by smoothness, so larger values mean smoother joins; bogus
        ''' marks input that could not be evaluated.
        ''' </summary>
        Public Enum GH_Continuity As Integer
            bogus = -2
            gap = -1
            G0 = 0
            G1 = 1
            G2 = 2
            G3_or_better = 3
        End Enum

        ''' <summary>
        ''' Gets Grasshopper Curve continuity code for a point on a curve.
        ''' </summary>
        ''' <param name="curve">Curve that holds the point.</param>
        ''' <param name="t">Parameter on the curve.</param>
        ''' <returns>
        ''' <para>GH_Continuity.bogus if the curve or parameter is invalid or the point cannot be evaluated.</para>
        ''' <para>GH_Continuity.gap if a point discontinuity at t.</para>
        ''' <para>GH_Continuity.G0 if a tangent discontinuity at t.</para>
        ''' <para>GH_Continuity.G1 if a second derivative discontinuity at t.</para>
        ''' <para>GH_Continuity.G2 if no discontinuity was found at t.</para>
        ''' </returns>
        Public Shared Function Continuity(curve As OnCurve, t As Double) As GH_Curve.GH_Continuity
            If curve Is Nothing Then Return GH_Curve.GH_Continuity.bogus
            If Not curve.IsValid Then Return GH_Curve.GH_Continuity.bogus
            If Double.IsNaN(t) Then Return GH_Curve.GH_Continuity.bogus

            ' Static locals are initialised once and shared by all calls.
            Static POINT_EPSILON As Double = 1.0E-12
            ' 0.1 degrees in radians
            Static DEFAULT_C1_TOLERANCE As Double = 0.0017453292519943296
            Static DEFAULT_C1_COS_TOLERANCE As Double = Math.Cos(DEFAULT_C1_TOLERANCE)
            Static C0_EPSILON As Double = 0.000001
            Static RADIUS_LIMIT As Double = 10000000000.0
            Static DEFAULT_C2_TOLERANCE As Double = 0.0001

            Dim i As Integer = 0, H As Double = 0.0
            Dim d1A As New On3dVector, d2A As New On3dVector, d1B As New On3dVector, d2B As New On3dVector

            Dim A As New On3dPoint, B As New On3dPoint

            ' Get point discontinuity
            If Not (curve.EvPoint(t, A, -1, i) AndAlso curve.EvPoint(t, B, 1, i)) Then Return GH_Curve.GH_Continuity.bogus
            ' Check point discontinuity
            H = OnUtil.On_SQRT_EPSILON * (A.MaximumCoordinate + B.MaximumCoordinate) + POINT_EPSILON
            If A.DistanceTo(B) > H Then Return GH_Curve.GH_Continuity.gap

            ' Get tangent discontinuity
            Dim V1 As New On3dVector, V2 As New On3dVector
            ' The tangent evaluations reuse A for the point; only V1 and V2, the one-sided
            ' tangents, are compared. A failure here is reported as G0.
            If Not (curve.EvTangent(t, A, V1, -1, i) AndAlso curve.EvTangent(t, A, V2, 1, i)) Then Return GH_Curve.GH_Continuity.G0

            ' Check tangent discontinuity
            If V1.IsParallelTo(V2, DEFAULT_C1_TOLERANCE) <> 1 Then Return GH_Curve.GH_Continuity.G0

            ' Get curvature discontinuity
            If Not (curve.Ev2Der(t, A, d1A, d2A, -1, i) AndAlso curve.Ev2Der(t, B, d1B, d2B, 1, i)) Then Return GH_Curve.GH_Continuity.G1

            ' Check second derivative direction
            If d2A.IsParallelTo(d2B, DEFAULT_C1_TOLERANCE) <> 1 Then Return GH_Curve.GH_Continuity.G1

            ' Check second derivative magnitude
            If Math.Abs(d2A.Length - d2B.Length) > DEFAULT_C2_TOLERANCE Then Return GH_Curve.GH_Continuity.G1

            'We got no discontinuities.
            Return GH_Curve.GH_Continuity.G2
        End Function
#End Region

#Region "IO"
        Public Overrides Function Write(writer As GH_IWriter) As Boolean
            ' Only the reference ID and edge index are written, not the curve geometry itself.
            writer.SetGuid("RefID", Me.m_UUID)
            writer.SetInt32("EdgeIndex", Me.m_edge_index)
            Return True
        End Function

        Public Overrides Function Read(reader As GH_IReader) As Boolean
            ' Every field is reset before reading so no loaded curve or cached box from earlier
            ' state survives.
            Me.m_UUID = Guid.Empty
            Me.m_Box = Nothing
            Me.m_Curve = Nothing
            Me.m_edge_index = (-1)
            Me.ClearCaches()
            Me.m_UUID = reader.GetGuid("RefID")
            ' The stored edge index is read without the clamping that the EdgeIndex setter
            ' applies.
            Me.m_edge_index = reader.GetInt32("EdgeIndex")
            Return True
        End Function

        Public Function BakeGeometry(doc As MRhinoDoc, att As IRhinoObjectAttributes, ByRef obj_guid As Guid, ByRef obj_inst As IRhinoObject) As Boolean Implements IGH_BakeAwareData.BakeGeometry
            ' Uses m_Curve directly without LoadGeometry, so referenced geometry that has not been
            ' loaded yet returns False.
            If Me.m_Curve Is Nothing Then Return False
            If Not (Me.m_Curve.IsValid) Then Return False
            ' The attributes are passed on as OpenNURBS object attributes, and the new object's ID
            ' is read back from the attributes of the added object.
            obj_inst = doc.AddCurveObject(Me.m_Curve, (DirectCast(att, IOn3dmObjectAttributes)))
            obj_guid = DirectCast(obj_inst.Attributes(), IOn3dmObjectAttributes).m_uuid
            Return True
        End Function

        Public Shared Function GetCurve(Optional ObjectPrompt As String = "Curve objects to reference", Optional bAllowPreselect As Boolean = False, Optional bAllowMultiple As Boolean = True) As List(Of GH_Curve)
            Dim tmplist As New List(Of GH_Curve)

            ' PromptForObjectReference returns only success, nothing or cancel, all handled below,
            ' so the loop ends on its first pass.
            Do
                Dim nItemCount As Integer = tmplist.Count
                Dim rc As IRhinoCommand.result = PromptForObjectReference(tmplist, bAllowPreselect, bAllowMultiple, ObjectPrompt)
                Select Case (rc)
                    Case IRhinoCommand.result.success, IRhinoCommand.result.nothing
                        Return tmplist
                    Case IRhinoCommand.result.cancel
                        ' Cancel returns Nothing, while success or an empty selection returns the
                        ' list, which may be empty.
                        Return Nothing
                End Select
            Loop
        End Function

        Public Shared Function PromptForObjectReference(rcList As List(Of GH_Curve), bAllowPreselect As Boolean, bAllowMultiple As Boolean, ObjectPrompt As String) As IRhinoCommand.result
            Dim rhinoGetObject As New MRhinoGetObject
            DirectCast(rhinoGetObject, MRhinoGet).SetCommandPrompt(ObjectPrompt)
            ' Accepting nothing lets the user finish without picking, which maps to the nothing
            ' result.
            DirectCast(rhinoGetObject, MRhinoGet).AcceptNothing(True)
            rhinoGetObject.EnablePreSelect(bAllowPreselect)
            ' Both whole curves and Brep edges can be picked.
            rhinoGetObject.SetGeometryFilter(CType(IRhinoGetObject.GEOMETRY_TYPE_FILTER.curve_object Or IRhinoGetObject.GEOMETRY_TYPE_FILTER.edge_object, IRhinoGetObject.GEOMETRY_TYPE_FILTER))

            Dim rc As IRhinoGet.result
            If bAllowMultiple Then
                ' Minimum 1 and maximum 0 allows any number of objects; the other branch requires
                ' exactly one.
                rc = rhinoGetObject.GetObjects(1, 0)
            Else
                rc = rhinoGetObject.GetObjects(1, 1)
            End If

            Select Case (rc)
                Case IRhinoGet.result.object
                    For i As Integer = 0 To rhinoGetObject.ObjectCount() - 1
                        ' A pick may carry an edge, a curve or both; the edge is checked first so
                        ' edges become edge-index references.
                        Dim ben As IOnBrepEdge = rhinoGetObject.Object(i).Edge
                        Dim crv As IOnCurve = rhinoGetObject.Object(i).Curve
                        If Not ben Is Nothing Then
                            ' Results are appended to the caller's list, so repeated prompts add
                            ' to it.
                            rcList.Add(New GH_Curve(rhinoGetObject.Object(i).ObjectUuid, ben.m_edge_index))
                        ElseIf Not crv Is Nothing Then
                            rcList.Add(New GH_Curve(rhinoGetObject.Object(i).m_uuid))
                        End If

                    Next
                    Return IRhinoCommand.result.success
                Case IRhinoGet.result.nothing
                    Return IRhinoCommand.result.nothing
                Case Else
                    Return IRhinoCommand.result.cancel
            End Select


        End Function
#End Region

#Region "CastTo & CastFrom"
        Public Overrides Function CastFrom(ByVal source As Object) As Boolean
            ' Conversion is delegated to GH_Convert, which may use both primary and secondary
            ' conversions and writes into this instance.
            Return GH_Convert.ToGHCurve(source, GH_Conversion.Both, Me)
        End Function

        Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
            Dim targetType As Type = GetType(T)
            ' Succeeds when T is OnCurve or any type it can be assigned to, such as Object; other
            ' targets return False.
            If (targetType.IsAssignableFrom(GH_TypeLib.t_on_curve)) Then
                If Not Me.LoadGeometry Then Return False
                ' A duplicate is returned so the caller can edit it without changing this goo.
                Dim returnobj As Object = Me.Curve.DuplicateCurve()
                target = returnobj
                Return True
            Else
                Return False
            End If
        End Function

#End Region

#Region "Internals"
        Public Class GH_CurveProxy
            Inherits GH_GooProxy(Of GH_Curve)

            Public Sub New(Value As GH_Curve)
                MyBase.New(Value)
            End Sub

            Public Overrides Function FromString(ByVal [in] As String) As Boolean
                ' Text input is not supported, so parsing always fails.
                Return False
            End Function

            <Description("Object ID of referenced curve")> _
            <DisplayName("Object ID")> _
            <Category("Reference")> _
            <RefreshProperties(RefreshProperties.All)> _
            Public Property ObjectID() As String
                Get
                    ' Local curves report "none" instead of an ID.
                    If Me.m_owner.IsReferencedGeometry Then
                        Return String.Format("{0}", Me.m_owner.ReferenceID)
                    End If
                    Return "none"
                End Get
                Set(value As String)
                    ' Only an existing reference can be redirected; a local curve ignores the
                    ' value.
                    If (Not Me.m_owner.IsReferencedGeometry) Then Return
                    Try
                        ' Text that Guid cannot parse throws, and the empty Catch leaves the
                        ' current reference unchanged.
                        Dim uuid As New Guid(value)
                        Me.m_owner.ReferenceID = uuid
                        ' ClearCaches drops the loaded curve so the next access loads the new
                        ' object.
                        Me.m_owner.ClearCaches()
                    Catch ex As Exception
                    End Try
                End Set
            End Property


            <Description("Length of the curve")> _
            <Category("Properties")> _
            Public ReadOnly Property Length As String
                Get
                    ' The Curve getter loads referenced geometry, so these properties can trigger
                    ' a document lookup.
                    If (Me.m_owner.Curve Is Nothing) Then Return "none"
                    Dim dLength As Double = 0#
                    If Not Me.m_owner.Curve.GetLength(dLength) Then Return "none"
                    ' Length uses three decimals and the current Rhino unit symbol, e.g. 12.5
                    ' becomes "12.500" plus the symbol.
                    Return String.Format("{0:0.000} {1}", dLength, GH_Format.RhinoUnitSymbol)
                End Get
            End Property


            <Description("Domain of the curve")> _
            <Category("Properties")> _
            Public ReadOnly Property Domain As String
                Get
                    If (Me.m_owner.Curve Is Nothing) Then Return "none"
                    Return GH_Format.FormatInterval(Me.m_owner.Curve.Domain)
                End Get
            End Property

            <Description("True if curve is planar")> _
            <Category("Geometry")> _
            Public ReadOnly Property Planar As Boolean
                Get
                    If (Me.m_owner.Curve Is Nothing) Then Return False
                    Return Me.m_owner.Curve.IsPlanar
                End Get
            End Property


            <Description("True of curve is linear")> _
            <Category("Properties")> _
            Public ReadOnly Property Linear As Boolean
                Get
                    If (Me.m_owner.Curve Is Nothing) Then Return False
                    Return Me.m_owner.Curve.IsLinear
                End Get
            End Property


            <Description("True for closed and periodic curves")> _
            <Category("Properties")> _
            Public ReadOnly Property Closed As Boolean
                Get
                    If (Me.m_owner.Curve Is Nothing) Then Return False
                    Return Me.m_owner.Curve.IsClosed
                End Get
            End Property

            <Description("True if curve is periodic")> _
            <Category("Properties")> _
            Public ReadOnly Property Periodic As Boolean
                Get
                    If (Me.m_owner.Curve Is Nothing) Then Return False
                    Return Me.m_owner.Curve.IsPeriodic
                End Get
            End Property

            <Description("True if curve can be accurately deformed with squishy transformations")> _
            <Category("Properties")> _
            Public ReadOnly Property Deformable As Boolean
                Get
                    If (Me.m_owner.Curve Is Nothing) Then Return False
                    Return Me.m_owner.Curve.IsDeformable
                End Get
            End Property

            <Description("Type of curve")> _
            <Category("Properties")> _
            <DisplayName("Curve type")> _
            Public ReadOnly Property Type As String
                Get
                    If (Me.m_owner.Curve Is Nothing) Then Return "No curve"
                    Dim cur As OnCurve = Me.m_owner.Curve
                    ' The first matching class wins, checked in the order Arc, Line, Polyline,
                    ' NURBS, Polycurve; any other kind reports "Other".
                    If (cur.IsKindOf(OnArcCurve.m_ON_ArcCurve_class_id)) Then Return "Arc"
                    If (cur.IsKindOf(OnLineCurve.m_ON_LineCurve_class_id)) Then Return "Line"
                    If (cur.IsKindOf(OnPolylineCurve.m_ON_PolylineCurve_class_id)) Then Return "Polyline"
                    If (cur.IsKindOf(OnNurbsCurve.m_ON_NurbsCurve_class_id)) Then Return "Nurbs curve"
                    If (cur.IsKindOf(OnPolyCurve.m_ON_PolyCurve_class_id)) Then Return "Polycurve"
                    Return "Other"
                End Get
            End Property
        End Class
#End Region

    End Class

End Namespace
