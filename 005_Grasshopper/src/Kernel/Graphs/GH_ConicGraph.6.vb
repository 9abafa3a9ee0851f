' Evaluates a one-grip graph shaped as a rational quadratic NURBS curve from (0,0) to (1,1),
' fitted to the grip position held in Cx and Cy. Moving the grip goes through UpdateEquation,
' which drops the cached curve and copies the grip into Cx and Cy. Curve then rebuilds the curve
' on demand with FitConic and MakeConic, and both drawing and ValueAt read that cached curve. A
' grip on the diagonal, or a fit that finds no usable weight, falls back to a straight line. A
' grip close to the unit-square edges makes ValueAt return a constant 0 or 1.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters

Imports RMA.OpenNURBS

Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports System.Math

Namespace Grasshopper.Kernel.Graphs
  Partial Public Class GH_ConicGraph
    Inherits GH_AbstractGraph

    '========================================================================================
    ' Conic Constructors
    '========================================================================================

#Region "Constructors"

    ''' <summary>
    ''' The default grip (0.5, 0.5) lies on the diagonal, so a new graph starts as the identity
    ''' line.
    ''' </summary>
    Public Sub New()
      MyBase.New("Conic", "Conic curve evaluator")
      Me.Cx = 0.5
      Me.Cy = 0.5
    End Sub

#End Region

    '========================================================================================
    ' Duplication Methods
    '========================================================================================

#Region "Duplication Methods"

    ''' <summary>
    ''' Only Cx and Cy are copied; the duplicate rebuilds its own curve the first time Curve is
    ''' called.
    ''' </summary>
    Protected Overloads Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph
      Dim ret As New GH_ConicGraph

      ret.Cx = Me.Cx
      ret.Cy = Me.Cy

      Return ret
    End Function

#End Region

    '========================================================================================
    ' Grip Overrides
    '========================================================================================

#Region "Grip Overrides"

    ''' <summary>
    ''' The graph has exactly one grip, and Grips(0) is read back by UpdateEquation.
    ''' </summary>
    Protected Overrides Sub CreateGrips()
      Me.ClearGrips()
      Me.AddGrip(New GH_GraphGrip(Cx, Cy))
    End Sub

#End Region

    '========================================================================================
    ' Conic Equation Solver
    '========================================================================================

#Region "Conic Equation Solver"

    ''' <summary>
    ''' Disposes the cached curve and sets it to Nothing so the next Curve call refits it; call this
    ''' whenever Cx or Cy changes.
    ''' </summary>
    Protected Sub DestroyCurve()
      If (m_crv IsNot Nothing) Then
        m_crv.Dispose()
        m_crv = Nothing
      End If
    End Sub

    Protected Overloads Function Curve() As OnNurbsCurve
      If (m_crv Is Nothing) Then
        m_crv = FitConic(New On3dPoint(Cx, Cy, 0))
      End If

      Return m_crv
    End Function

    ''' <summary>
    ''' Fits a curve from (0,0) to (1,1) to the target S. Points below the diagonal are reflected to
    ''' the upper side first, then the result is mirrored back. Returns Nothing from the fit only
    ''' when no weight is found, which is replaced by the straight line.
    ''' </summary>
    Protected Function FitConic(ByVal S As IOn3dPoint) As OnNurbsCurve
      Dim crv As OnNurbsCurve = Nothing
      Dim a, b, c As Double

      ' A point exactly on the diagonal skips fitting and leaves crv as Nothing, which yields the
      ' straight line below.
      If S.x = S.y Then
      Else
        Dim tx, ty As Double
        tx = S.x : ty = S.y

        ' Maps (x, y) to (1 - x, 1 - y), so the working point always has tx < ty.
        If tx > ty Then
          tx = 1 - tx
          ty = 1 - ty
        End If

        ' Targets on or outside the open unit square get a huge weight, which pulls the curve
        ' almost into the corner at (0,1).
        If (tx <= 0) OrElse (tx >= 1) OrElse (ty <= 0) OrElse (ty >= 1) Then
          crv = MakeConic(1000000)
        Else
          Dim A1, B1, C1, d1, SqrtAC, AA, BB, rho1, rho2 As Double

          a = 1 - ty
          b = ty - tx
          c = tx

          A1 = 2 * c / b
          B1 = a - c
          C1 = -c - System.Math.Sqrt(a * c)
          d1 = -c + System.Math.Sqrt(a * c)
          SqrtAC = 2 * c / b

          ' Worked case: S = (0.25, 0.75) gives a = 0.25, b = 0.5, c = 0.25, so B1 = 0 and the
          ' weight is 0.5 / 0.5 = 1, a plain parabola.
          If B1 = 0 Then
            crv = MakeConic(b / (2 * c))
          Else
            ' Two candidate weights come from the two roots; the first candidate whose denominator
            ' is non-negative is used. If both are negative, crv stays Nothing.
            AA = A1 * (B1 / C1) - SqrtAC
            BB = A1 * (B1 / d1) - SqrtAC
            rho1 = 1 / AA
            rho2 = 1 / BB

            If AA >= 0 Then
              crv = MakeConic(rho1)
            Else
              If BB >= 0 Then
                crv = MakeConic(rho2)
              End If
            End If
          End If
        End If
      End If

      If crv Is Nothing Then
        Dim ln As New OnLineCurve(New On3dPoint(0, 0, 0), New On3dPoint(1, 1, 0))
        Return ln.NurbsCurve
      End If

      ' Undoes the earlier reflection by mirroring across the line y = x. The plane passes through
      ' the origin with normal (-1, 1, 0), so the endpoints (0,0) and (1,1) stay fixed.
      If S.x > S.y Then
        Dim x As New OnXform

        x.Mirror(New On3dPoint(0, 0, 0), New On3dVector(-1, 1, 0))
        crv.Transform(x)
      End If

      Return crv
    End Function

    ''' <summary>
    ''' Builds a rational quadratic Bezier: dimension 3, rational, order 3, three control points.
    ''' The knot vector is 0,0,1,1.
    ''' </summary>
    Protected Function MakeConic(ByVal w As Double) As OnNurbsCurve
      Dim crv As New OnNurbsCurve(3, True, 3, 3)

      crv.SetCV(0, New On4dPoint(0, 0, 0, 1))
      ' Homogeneous coordinates: (0, w, 0, w) is the point (0, 1) with weight w. The middle
      ' control point is therefore always the corner (0,1), and w only sets how strongly the curve
      ' is pulled toward it.
      crv.SetCV(1, New On4dPoint(0, w, 0, w))
      crv.SetCV(2, New On4dPoint(1, 1, 0, 1))
      crv.SetKnot(0, 0)
      crv.SetKnot(1, 0)
      crv.SetKnot(2, 1)
      crv.SetKnot(3, 1)

      Return crv
    End Function

#End Region

    '========================================================================================
    ' Evaluation Overrides
    '========================================================================================

#Region "Evaluation Overrides"

    Public Overrides Function GDI_GraphPath(ByVal reg As RectangleF) As System.Drawing.PointF()
      Return GH_AbstractGraph.OnCurveToPointFArray(Curve(), reg)
    End Function

    ''' <summary>
    ''' Inputs are clamped outside [0,1]. The degenerate grip positions are answered directly,
    ''' before any curve is built.
    ''' </summary>
    Public Overrides Function ValueAt(ByVal t As Double) As Double
      If t <= 0 Then Return 0.0
      If t >= 1 Then Return 1.0
      Const tol As Double = 0.000001

      If Cx = Cy Then Return t
      ' Within 1e-6 of the bottom or right edge the graph is treated as 0 everywhere inside (0,1).
      ' The next line treats the left or top edge as 1.
      If Cy < tol OrElse Cx > 1 - tol Then Return 0
      If Cx < tol OrElse Cy > 1 - tol Then Return 1

      Return GH_AbstractGraph.IntersectionEvaluate(Curve(), t)
    End Function

#End Region

    '========================================================================================
    ' Utility Overrides
    '========================================================================================

#Region "Utility Overrides"

    ''' <summary>
    ''' The cache is discarded before the grip is read, so the next evaluation fits the new
    ''' position.
    ''' </summary>
    Protected Overrides Sub UpdateEquation()
      Me.DestroyCurve()

      Cx = Me.Grips(0).X
      Cy = Me.Grips(0).Y
    End Sub

    ''' <summary>
    ''' Uses the same tolerance tests as ValueAt; the diagonal is always valid, and edge-hugging
    ''' grips are reported invalid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If (Cx = Cy) Then Return True
        Const tol As Double = 0.000001

        If Cy < tol OrElse Cx > 1 - tol Then Return False
        If Cx < tol OrElse Cy > 1 - tol Then Return False

        Return True
      End Get
    End Property

#End Region

    '========================================================================================
    ' Display Properties
    '========================================================================================

#Region "Display Properties"

    Public Overrides ReadOnly Property GraphTypeID() As System.Guid
      Get
        Return New Guid("{C6FB0727-30DA-47ff-AC6A-692624676835}")
      End Get
    End Property

    Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
      Get
        Return My.Resources.Graph_Conic_16x16
      End Get
    End Property

#End Region

    '========================================================================================
    ' Serialization Implementations
    '========================================================================================

#Region "Serialization Implementation"

    ''' <summary>
    ''' The keys "Cx" and "Cy" must match those read in Read.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetDouble("Cx", Cx)
      writer.SetDouble("Cy", Cy)
      Return True
    End Function

    ''' <summary>
    ''' Grips are rebuilt after the values are loaded, so the single grip appears at the stored
    ''' position. The old curve is disposed so it is not reused.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ClearGrips()
      Me.DestroyCurve()
      Cx = reader.GetDouble("Cx")
      Cy = reader.GetDouble("Cy")
      CreateGrips()
      Return True
    End Function

#End Region

  End Class

End Namespace
