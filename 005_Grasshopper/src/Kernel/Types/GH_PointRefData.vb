' Records where a referenced point sits on a curve or surface, as a reference kind plus up to two
' numbers, and turns those numbers back into a point. The Set methods derive m_RefParam from a
' parameter, either as a normalized curve or surface parameter or as an arc length from the curve
' start or end. The Ev methods reverse this for the current m_RefType, yielding NaN or
' Point3d.Unset when the kind does not fit. Every Set call first clears the cached ObjRef.
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
  'Used by object-component-proxies for point referencing.
  Public Class GH_PointRefData
    Public m_RefID As Guid = Guid.Empty
    Public m_RefIndex As Int32 = -1
    ''' <summary>
    ''' Index 0 holds the curve value or surface u, and index 1 holds the surface v.
    ''' </summary>
    Public m_RefParam As Double() = New Double(1) {}
    Public m_RefType As GH_PointRefType = GH_PointRefType.point_object

    Private m_objref As ObjRef

    Public Sub New()
    End Sub

    Public Sub New(iOther As GH_PointRefData)
      m_RefID = iOther.m_RefID
      m_RefIndex = iOther.m_RefIndex
      ' Elements are copied rather than the array reference, so the two instances do not share
      ' parameters.
      m_RefParam(0) = iOther.m_RefParam(0)
      m_RefParam(1) = iOther.m_RefParam(1)
      m_RefType = iOther.m_RefType
      If iOther.m_objref IsNot Nothing Then
        ' The ObjRef is duplicated so each instance owns, and can dispose, its own.
        m_objref = New ObjRef(iOther.m_objref)
      End If
    End Sub

    Friend Property ObjectReference As ObjRef
      Get
        Return m_objref
      End Get
      Set
        ' Replacing the reference disposes the old one; assigning Nothing is how the Set methods
        ' release it.
        If m_objref IsNot Nothing Then
          m_objref.Dispose()
        End If
        m_objref = value
      End Set
    End Property

    Public Function SetCurveParam(c As Curve, t As Double) As Boolean
      ObjectReference = Nothing
      Select Case m_RefType
        Case GH_PointRefType.curve_ratio
          Return SetCurveRatioParam(c, t)
        Case GH_PointRefType.curve_dist_start
          Return SetCurveDistFromStartParam(c, t)
        Case GH_PointRefType.curve_dist_end
          Return SetCurveDistFromEndParam(c, t)
        ' Other reference kinds return False, leaving the stored parameters unchanged, although
        ' the ObjRef is still cleared.
        Case Else
          Return False
      End Select
    End Function

    Protected Function SetCurveRatioParam(c As Curve, t As Double) As Boolean
      ObjectReference = Nothing
      ' For example, domain 2..6 and t = 3 give 0.25.
      m_RefParam(0) = c.Domain.NormalizedParameterAt(t)
      Return True
    End Function

    Protected Function SetCurveDistFromStartParam(c As Curve, t As Double) As Boolean
      ObjectReference = Nothing
      ' Measures the arc length from the domain start to t; a failed measurement returns False and
      ' leaves m_RefParam unchanged.
      Dim l As Double = c.GetLength(1e-08, New Interval(c.Domain.Min, t))
      If Not RhinoMath.IsValidDouble(l) Then
        Return False
      End If
      If l = 0.0 Then
        m_RefParam(0) = 0
      Else
        m_RefParam(0) = l
      End If
      Return True
    End Function

    Protected Function SetCurveDistFromEndParam(c As Curve, t As Double) As Boolean
      ObjectReference = Nothing
      Dim l As Double = c.GetLength(1e-08, New Interval(t, c.Domain.Max))
      If Not RhinoMath.IsValidDouble(l) Then
        Return False
      End If
      If l = 0.0 Then
        m_RefParam(0) = 0
      Else
        m_RefParam(0) = l
      End If
      Return True
    End Function

    Public Function SetSurfaceParam(srf As Surface, u As Double, v As Double) As Boolean
      ObjectReference = Nothing
      m_RefParam(0) = srf.Domain(0).NormalizedParameterAt(u)
      m_RefParam(1) = srf.Domain(1).NormalizedParameterAt(v)
      Return True
    End Function

    Public Function EvCurveParam(c As Curve) As Double
      Dim t As Double
      Select Case m_RefType
        Case GH_PointRefType.curve_ratio
          Return c.Domain.ParameterAt(m_RefParam(0))
        Case GH_PointRefType.curve_dist_start
          Dim d As Double = m_RefParam(0)
          If d <= 0.0 Then
            Return c.Domain.Min
          End If
          If d >= c.GetLength() Then
            Return c.Domain.Max
          End If
          If Not c.LengthParameter(d, t) Then
            Return Double.NaN
          End If
          Return t
        Case GH_PointRefType.curve_dist_end
          Dim d As Double = m_RefParam(0)
          If d <= 0.0 Then
            Return c.Domain.Max
          End If
          Dim l As Double = c.GetLength()
          If d >= l Then
            Return c.Domain.Min
          End If
          ' A distance from the end becomes a distance from the start, so length 10 and d = 3 give
          ' LengthParameter(7).
          If Not c.LengthParameter(l - d, t) Then
            Return Double.NaN
          End If
          Return t
        Case Else
          Return Double.NaN
      End Select
    End Function

    Public Function EvCurve(c As Curve) As Point3d
      Dim t As Double = EvCurveParam(c)
      ' NaN, from an unsupported kind or a failed length lookup, becomes Point3d.Unset instead of
      ' evaluating the curve.
      Return If(Double.IsNaN(t), Point3d.Unset, c.PointAt(t))
    End Function

    Public Function EvSurface(s As Surface) As Point3d
      Dim u As Double, v As Double
      Select Case m_RefType
        ' Only srf_param is evaluated, mapping the normalized u and v back into each domain
        ' direction.
        Case GH_PointRefType.srf_param
          u = s.Domain(0).ParameterAt(m_RefParam(0))
          v = s.Domain(1).ParameterAt(m_RefParam(1))
          Return s.PointAt(u, v)
        Case Else
          Return Point3d.Unset
      End Select
    End Function

  End Class
End Namespace
