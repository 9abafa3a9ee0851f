' Describes a graph that maps 0 to 1 onto 0 to 1 along a NURBS curve from (0,0) to (1,1), shaped
' by one draggable grip at (Cx, Cy). UpdateEquation copies the grip position into Cx and Cy and
' drops the cached curve. Curve then refits it lazily through FitConic and MakeConic, and both
' drawing and ValueAt read that cached curve. Only Cx and Cy are duplicated and archived, and Read
' rebuilds the grip from them.
Imports System
Imports System.Drawing

Imports GH_IO
Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Graphs
  Partial Public Class GH_ConicGraph
    Inherits GH_AbstractGraph

#Region "Constructors"

    Public Sub New()
      MyBase.New("Conic", "Conic curve evaluator")
      ' A grip on the diagonal makes FitConic return the straight line and ValueAt return t
      ' unchanged.
      Me.Cx = 0.5 : Me.Cy = 0.5
    End Sub

#End Region

    Protected Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph
      Dim gc As New GH_ConicGraph
      gc.Cx = Me.Cx : gc.Cy = Me.Cy
      Return gc
    End Function

#Region "Overrides"

    Protected Overrides Sub CreateGrips()
      ClearGrips()
      ' UpdateEquation reads Grips(0), so this single grip must stay at index 0.
      AddGrip(New GH_GraphGrip(Me.Cx, Me.Cy))
    End Sub
    Protected Sub DestroyCurve()
      ' Disposing and clearing the cache makes the next Curve call refit from the current Cx and
      ' Cy.
      If (m_crv IsNot Nothing) Then m_crv.Dispose()
      m_crv = Nothing
    End Sub
    Protected Function Curve() As NurbsCurve
      ' The fitted curve is cached until DestroyCurve runs, so repeated drawing and evaluation
      ' reuse one fit.
      If m_crv Is Nothing Then
        m_crv = FitConic(New Point3d(Cx, Cy, 0))
      End If
      Return m_crv
    End Function
    Protected Function FitConic(ByVal S As Point3d) As NurbsCurve
      Dim A As Double                     'Coefficients
      Dim pCrv As NurbsCurve = Nothing    'Rhino geometry curve
      Dim sx, sy, u As Double             'Conic starting point
      Dim w As Double                     'Conic weight

      'Diagonal cases
      Dim B1, C1, Q1, Q2 As Double
      Dim W0, W1, W2 As Double

      sx = S.X
      sy = S.Y

      'Special cases
      If sx = sy Then
        'Straight diagonal, handled by the line below
      Else
        ' After this swap sx < sy always holds, e.g. (0.8, 0.4) becomes (0.2, 0.6); the original S
        ' is checked again at the end to mirror the result back.
        If sx > sy Then
          'Invert the shape through X=Y for simplicity
          sx = 1 - sx
          sy = 1 - sy
        End If

        ' A grip on or beyond any edge of the unit square skips the formulas below and gets a very
        ' large weight instead.
        If (sx <= 0 OrElse sx >= 1 OrElse sy <= 0 OrElse sy >= 1) Then
          pCrv = MakeConic(1000000)
        Else
          ' Worked example for S = (0.2, 0.6): u = 0.4, w = 0.4, A = 0.2.
          u = 1 - sy
          w = sy - sx
          A = sx

          'Diagonal shape determinators
          Q1 = 2 * A / w
          B1 = u - A
          C1 = -A - System.Math.Sqrt(u * A)
          Q2 = -A + System.Math.Sqrt(u * A)
          W0 = 2 * A / w

          ' B1 = 0 means u = A, which also makes Q2 zero, so this branch keeps the division by Q2
          ' from running; e.g. (0.25, 0.75) gives weight 0.5 / 0.5 = 1.
          If B1 = 0 Then
            pCrv = MakeConic(w / (2 * A))
          Else
            'Diagonal
            W1 = Q1 * (B1 / C1) - W0
            W2 = Q1 * (B1 / Q2) - W0
            If W1 >= 0 Then
              pCrv = MakeConic(1 / W1)
            ElseIf W2 >= 0 Then
              pCrv = MakeConic(1 / W2)
            Else
              'Non-diagonal
            End If
          End If
        End If
      End If

      'Special case
      If pCrv Is Nothing Then
        ' Reached when sx = sy, or when neither W1 nor W2 is non-negative.
        Dim p0 As New Point3d(0, 0, 0)
        Dim p1 As New Point3d(1, 1, 0)
        Return New LineCurve(p0, p1).ToNurbsCurve()
      End If

      ' Tests the original S, not the swapped values, and mirrors across the line y = x through
      ' the origin (normal (-1, 1, 0)).
      If S.X > S.Y Then

        Dim mt As Transform = Transform.Mirror(New Point3d(0, 0, 0), New Vector3d(-1, 1, 0))
        pCrv.Transform(mt)

      End If

      Return pCrv

    End Function
    Protected Function MakeConic(ByVal w As Double) As NurbsCurve
      ' Dimension 3, rational, order 3 (quadratic), three control points; the ends are fixed at
      ' (0,0) and (1,1).
      Dim pCrv As NurbsCurve = New NurbsCurve(3, True, 3, 3)  'Rhino geometry curve

      pCrv.Points(0) = New ControlPoint(0, 0, 0)
      ' The middle control point takes w both as its Y coordinate and as its weight.
      pCrv.Points(1) = New ControlPoint(0, w, 0, w)

      pCrv.Points(2) = New ControlPoint(1, 1, 0)
      ' Rhino stores order + count - 2 = 4 knots; 0,0,1,1 clamps the curve to its first and last
      ' control points.
      pCrv.Knots(0) = 0
      pCrv.Knots(1) = 0
      pCrv.Knots(2) = 1
      pCrv.Knots(3) = 1

      Return pCrv

    End Function

    Public Overrides Function GDI_GraphPath(ByVal reg As RectangleF) As System.Drawing.PointF()
      Return GH_AbstractGraph.CurveToPointFArray(Me.Curve(), reg)
    End Function

    Public Overrides Function ValueAt(ByVal t As Double) As Double
      ' Inputs outside the domain are clamped before any curve work.
      If t <= 0 Then Return 0
      If t >= 1 Then Return 1
      Dim epsilon As Double = 0.000001
      If Cx = Cy Then Return t
      ' A grip within epsilon of the bottom or right edge gives 0, and one near the left or top
      ' edge gives 1; IsValid applies the same tests.
      If Cy < epsilon OrElse Cx > 1 - epsilon Then
        Return 0
      ElseIf Cx < epsilon OrElse Cy > 1 - epsilon Then
        Return 1
      Else
        Return GH_AbstractGraph.IntersectionEvaluate(Curve(), t)
      End If
    End Function

    Protected Overrides Sub UpdateEquation()
      ' Once the cache is dropped, the next Curve call refits from the new grip position.
      DestroyCurve()
      Cx = Grips(0).X : Cy = Grips(0).Y
    End Sub

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' The exact diagonal is always valid, even at the corners (0,0) and (1,1).
        If (Cx = Cy) Then Return True
        Dim epsilon As Double = 0.000001
        If (Cy < epsilon OrElse Cx > 1 - epsilon) Then Return False
        If (Cx < epsilon OrElse Cy > 1 - epsilon) Then Return False
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property GraphTypeID() As System.Guid
      Get
        ' The same fixed identifier is returned on every call, so it identifies this graph type.
        Return New Guid("{C6FB0727-30DA-47ff-AC6A-692624676835}")
      End Get
    End Property

    Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
      Get
        Return My.Resources.Res_ContextMenu.Graph_Conic_16x16
      End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetDouble("Cx", Me.Cx)
      writer.SetDouble("Cy", Me.Cy)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' The grip is rebuilt from the loaded values so it matches Cx and Cy.
      ClearGrips()
      Me.Cx = reader.GetDouble("Cx")
      Me.Cy = reader.GetDouble("Cy")
      CreateGrips()
      Return True
    End Function

#End Region

  End Class
End Namespace
