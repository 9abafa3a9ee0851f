' Builds a one-rail sweep Brep in Grasshopper by converting the rail and section curves to
' OpenNURBS types and filling an argument block for the Rhino Sweep1 routine. SolveInstance reads
' the rail, section list and trim flag, wraps the rail in a poly-edge, and finds a rail parameter
' near each usable section with CurveCPCP_Simple. CurveCPCP_Simple alternates projections between
' the two curves through ProjectParam until the gap stops shrinking. The resulting breps are
' converted back and output as a list.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Runtime
Imports RMA.OpenNURBS
Imports RMA.Rhino
Public Class Component_Sweep1Surface
  Inherits GH_Component

  Public Sub New()
    MyBase.New("Sweep1", "Swp1", "Create a sweep surface with one rail curve.", "Surface", "Freeform")
  End Sub

  Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
    pManager.Register_CurveParam("Rail", "R", "Rail curve")
    pManager.Register_CurveParam("Sections", "S", "Section curves", GH_ParamAccess.list)
    ' Defaults to True, so trimming at kinks is on unless the input says otherwise.
    pManager.Register_BooleanParam("Trim", "T", "Trim at kinks", True, False)
  End Sub

  Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
    pManager.Register_BRepParam("Brep", "S", "Resulting Brep")
  End Sub

  Protected Overrides Sub SolveInstance(ByVal iData As Grasshopper.Kernel.IGH_DataAccess)

    Dim grail As GH_Curve = Nothing
    Dim gsections As New List(Of GH_Curve)
    Dim gmake_corners As GH_Boolean = Nothing

    ' Runs before any GetData call, so an empty section input ends the solve with no runtime
    ' message at all.
    If Params.Input(1).VolatileDataCount = 0 Then
      '//no sections -- avoid annoying errors...
      Exit Sub
    End If

    If (Not iData.GetData(0, grail)) Then Exit Sub
    If (Not iData.GetData(2, gmake_corners)) Then Exit Sub
    If (Not iData.GetDataList(1, gsections)) Then Exit Sub
    If (Not grail.IsValid) Then Exit Sub
    If (Not gmake_corners.IsValid) Then Exit Sub
    If gsections.Count = 0 Then Exit Sub

    Dim sw1args As New MArgsRhinoSweep1()
    Dim poly_rail As New MRhinoPolyEdge
    ' The rail is appended as a single segment, so the poly-edge's closed state and start point
    ' are those of the input curve.
    poly_rail.Append(Rhino.Runtime.Interop.ToOnCurve(grail.Value))
    If Not poly_rail.IsValid() Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "MRhinoPolyEdge rail curve is not valid...")
      Exit Sub
    End If
    sw1args.m_rail_curve = poly_rail
    sw1args.m_bClosed = poly_rail.IsClosed()

    Dim shape_curves As New List(Of OnCurve)
    For Each shape As GH_Curve In gsections
      ' Skipped sections add neither a shape curve nor a rail parameter, which keeps both arrays
      ' index-aligned.
      If shape Is Nothing Then Continue For
      If Not shape.IsValid Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Section curve geometry failed to load or is invalid")
        Continue For
      End If


      Dim crv As OnCurve = Rhino.Runtime.Interop.ToOnCurve(shape.Value)

      shape_curves.Add(crv)

      Dim proj As Double
      Dim tSection As Double
      Dim tRail As Double
      Dim pings As Integer
      ' The returned Boolean is not checked, so tRail is appended even when the initial projection
      ' fails.
      CurveCPCP_Simple(crv, poly_rail, tSection, tRail, proj, pings)
      ' The search stops at 100 iterations, so this warning marks slow convergence between 21 and
      ' that cap.
      If pings > 20 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, (pings & " iterations were required to find the section/rail cp param"))
      End If
      sw1args.m_rail_params.Append(tRail)

    Next

    If shape_curves.Count = 0 Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Insufficient section curves could be constructed")
      Exit Sub
    End If
    sw1args.m_shape_curves = shape_curves.ToArray()

    ' The angle tolerance comes from the active document, so a document must be open when this
    ' runs.
    sw1args.m_angle_tolerance = RhUtil.RhinoApp().ActiveDoc().AngleToleranceRadians()
    sw1args.m_miter_attempts = 0
    sw1args.m_miter_count = 0

    sw1args.m_bUsePivotPoint = False
    sw1args.m_bUsePoints(0) = 0
    sw1args.m_bUsePoints(1) = 0
    sw1args.m_pivot_point = poly_rail.PointAtStart()

    ' A True trim input selects miter type 1, a False one selects 2.
    If gmake_corners.Value Then
      sw1args.m_miter_type = 1
    Else
      sw1args.m_miter_type = 2
    End If

    sw1args.m_simplify = 0
    sw1args.m_style = 0

    Dim sweeps As OnBrep() = Nothing
    ' A failed call and a successful call that yields no breps both produce the same error
    ' message.
    If (RhUtil.RhinoSweep1(sw1args, sweeps)) Then

      If (sweeps Is Nothing) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Sweep1 operation failed")
      Else
        Dim sweep_breps As New List(Of Brep)
        For Each sweep As OnBrep In sweeps
          sweep_breps.Add(Rhino.Runtime.Interop.FromOnBrep(sweep))
        Next

        iData.SetDataList(0, sweep_breps)
      End If
    Else
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Sweep1 operation failed")
    End If
  End Sub

  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return GH_Exposure.secondary
    End Get
  End Property

  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      ' This fixed Guid identifies the component in saved definitions and must not change.
      Return New Guid("{CF2799CC-C200-4424-AA53-EDD97A551470}")
    End Get
  End Property


  Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
    Get
      Return My.Resources.Default_24x24_Sweep1
    End Get
  End Property

  ''' <summary>
  ''' Estimates the parameters where curves A and B come closest. It returns False only when an end
  ''' point cannot be projected; otherwise it returns True with distance set to the best gap found.
  ''' </summary>
  Public Shared Function CurveCPCP_Simple(ByVal A As IOnCurve, ByVal B As IOnCurve, ByRef tA As Double, ByRef tB As Double, ByRef distance As Double, ByRef pings As Integer) As Boolean
    pings = 0
    Const CONST_CONVERGENCE_TOLERANCE As Double = 0.0000001
    Const CONST_CONVERGENCE_PINGS As Integer = 100

    '//assign initial values to the floating variables tA, tB and the float we are already trying to minimize (distance).
    Dim dist As Double = Double.MaxValue
    ' On a closed curve the start and end coincide, so only the start is projected; an open curve
    ' tries both ends.
    If A.IsClosed() Then
      Dim tStart As Double = Nothing
      Dim distStart As Double = ProjectParam(A.PointAtStart(), B, tStart)
      If Double.IsNaN(distStart) Then
        Return False
      End If
      dist = distStart
      tA = A.Domain().Min()
      tB = tStart
    Else
      Dim tA0 As Double = Nothing
      Dim tA1 As Double = Nothing
      Dim dist0 As Double = ProjectParam(A.PointAtStart(), B, tA0)
      Dim dist1 As Double = ProjectParam(A.PointAtEnd(), B, tA1)
      If Double.IsNaN(dist0) Or Double.IsNaN(dist1) Then
        Return False
      End If
      ' Ties go to the end: dist0 = 2 and dist1 = 2 set tA to the domain maximum.
      If dist0 < dist1 Then
        dist = dist0
        tA = A.Domain().Min()
        tB = tA0
      Else
        dist = dist1
        tA = A.Domain().Max()
        tB = tA1
      End If

    End If


    ' Since ping starts at 1, the first step projects B's point onto A and updates tA; even steps
    ' then project A's point onto B and update tB.
    Dim ping As Integer = 1
    While True

      If Math.Abs(dist) < CONST_CONVERGENCE_TOLERANCE Then
        Exit While
      End If


      '//project the closest point onto each curve to see if it produces a shorter distance between the two...
      Dim t As Double
      Dim proj_dist As Double
      pings = pings + 1


      If ping Mod 2 = 0 Then

        proj_dist = ProjectParam(A.PointAt(tA), B, t)
        If Double.IsNaN(proj_dist) Then
          Exit While
        End If
        ' A step is kept only if it cuts the distance by more than the tolerance. For example,
        ' with dist = 0.5 a projection of 0.3 is kept, and a following 0.3 stops the loop with
        ' pings = 2.
        If proj_dist < dist - CONST_CONVERGENCE_TOLERANCE Then
          dist = proj_dist
          tB = t
        Else
          Exit While
        End If
      Else

        proj_dist = ProjectParam(B.PointAt(tB), A, t)
        If Double.IsNaN(proj_dist) Then
          Exit While
        End If
        If proj_dist < dist - CONST_CONVERGENCE_TOLERANCE Then
          dist = proj_dist
          tA = t
        Else
          Exit While
        End If
      End If
      ping = ping + 1


      If ping > CONST_CONVERGENCE_PINGS Then
        Exit While
      End If
    End While
    distance = dist
    Return True
  End Function

  ''' <summary>
  ''' Returns the distance from p to its closest point on c and writes that point's parameter to t,
  ''' or NaN when no closest point is found.
  ''' </summary>
  Protected Shared Function ProjectParam(ByVal p As IOn3dPoint, ByVal c As IOnCurve, ByRef t As Double) As Double
    If Not c.GetClosestPoint(p, t) Then
      Return Double.NaN
    End If
    Return p.DistanceTo(c.PointAt(t))
  End Function

End Class
