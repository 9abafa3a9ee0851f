' Defines a component whose domain inputs and number outputs are paired by index, plus a nested
' curve type that turns 2D grips into a value profile. Inserting an input adds an output at the
' same index, and removing one drops it. VariableParameterMaintenance renames both sides and
' restores equal counts. ValueCurve builds its curve lazily from the grips and caches it until the
' segment type changes.
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special.GH_ValueTimeline.ValueCurve
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect

Namespace Grasshopper.Kernel.Special

  Public Class GH_ValueTimeline
    Inherits GH_Component
    Implements IGH_VariableParameterComponent

    Friend Enum SegmentType
      Linear
      Sine
      Nurbs
    End Enum

    Friend Class ValueCurve
      Private m_grips As New List(Of Point2d)
      Private m_type As SegmentType = SegmentType.Linear
      ''' <summary>
      ''' Cached result of CreateCurve; Nothing means it is rebuilt on the next Curve read.
      ''' </summary>
      Private m_curve As Curve

      Public Sub New()
        MyBase.New()
        m_grips.Add(New Point2d(0, 0))
        m_grips.Add(New Point2d(1, 1))
      End Sub

      Public Sub New(other As ValueCurve)
        MyBase.New()
        m_grips.AddRange(other.m_grips)
        m_type = other.m_type
        ' The curve is duplicated rather than shared, so disposing it in one instance, as the Type
        ' setter does, leaves the other intact.
        If other.m_curve IsNot Nothing Then m_curve = other.m_curve.DuplicateCurve
      End Sub

      Public Property Type As SegmentType
        Get
          Return m_type
        End Get
        Set(value As SegmentType)
          ' Setting the same type keeps the cached curve; a new type disposes it so the Curve
          ' getter rebuilds in the new style.
          If m_type = value Then Return
          m_type = value
          If m_curve IsNot Nothing Then
            m_curve.Dispose()
            m_curve = Nothing
          End If
        End Set
      End Property

      Public ReadOnly Property Curve As Curve
        Get
          If m_curve IsNot Nothing Then Return m_curve
          m_curve = CreateCurve()
          Return m_curve
        End Get
      End Property

      Private Function CreateCurve() As Curve
        If m_grips.Count = 0 Then Return Nothing
        ' A single grip becomes a flat line at its height from X=0 to X=1, so ValueAt returns that
        ' height everywhere.
        If m_grips.Count = 1 Then
          m_curve = New LineCurve(New Point2d(0, m_grips(0).Y), New Point2d(1, m_grips(0).Y))
          Return m_curve
        End If
        Select Case m_type
          Case SegmentType.Linear
            Dim pts As New List(Of Point3d)
            For Each p In m_grips
              pts.Add(New Point3d(p.X, p.Y, 0))
            Next
            m_curve = New PolylineCurve(pts)

          Case SegmentType.Sine
            Dim pc As New PolyCurve
            For i As Integer = 0 To m_grips.Count - 2
              Dim c = CreateSineSegment(m_grips(i), m_grips(i + 1))
              pc.Append(c)
            Next
            m_curve = pc

          Case SegmentType.Nurbs
            Dim pts As New List(Of Point3d)
            For Each p In m_grips
              pts.Add(New Point3d(p.X, p.Y, 0))
            Next
            m_curve = Rhino.Geometry.Curve.CreateInterpolatedCurve(pts, 3, CurveKnotStyle.Uniform)
        End Select
        Return m_curve
      End Function

      ''' <summary>
      ''' Builds a rational degree-3 curve with four control points. Both middle points sit at the
      ''' midpoint X, the first at the start height and the second at the end height, and they share
      ''' one fixed weight.
      ''' </summary>
      Private Function CreateSineSegment(p0 As Point2d, p1 As Point2d) As Curve
        Dim weight As Double = 0.566177
        Dim crv As New NurbsCurve(3, 4)
        crv.Points.SetPoint(0, p0.X, p0.Y, 0, 1.0)
        crv.Points.SetPoint(1, 0.5 * (p0.X + p1.X), p0.Y, 0, weight)
        crv.Points.SetPoint(2, 0.5 * (p0.X + p1.X), p1.Y, 0, weight)
        crv.Points.SetPoint(3, p1.X, p1.Y, 0, 1.0)
        Return crv
      End Function

      ''' <summary>
      ''' Reads the curve's height at X = t. For t at or beyond 0 or 1 it returns the first or last
      ''' grip's Y without touching the curve.
      ''' </summary>
      Public Function ValueAt(t As Double) As Double
        If m_grips.Count = 0 Then Return 0.0R
        If t <= 0 Then Return m_grips(0).Y
        If t >= 1 Then Return m_grips(m_grips.Count - 1).Y

        Dim crv = Me.Curve
        If crv Is Nothing Then Return 0.0R

        ' A world YZ plane moved to X = t cuts the curve where X equals t. With grips (0,0) and
        ' (1,1) in linear mode, t = 0.25 hits (0.25, 0.25), and only the first crossing's Y, 0.25,
        ' is returned.
        Dim cp As Plane = Plane.WorldYZ
        cp.OriginX = t

        Dim cx = Intersection.CurvePlane(crv, cp, 0.000001)
        If cx Is Nothing Then Return 0.0R
        If cx.Count = 0 Then Return 0.0R

        Return cx(0).PointA.Y
      End Function

    End Class

    Private m_offset As Double = 0.5

    Public Sub New()
      MyBase.New("Timeline", "Timeline", "A timeline of values", "Params", "Special")
    End Sub

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return MyBase.Icon
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{33EB59B9-5F81-4ef5-8C89-46E6E744522B}")
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
      pManager.AddIntervalParameter("A", "A", "Value domain for parameter", GH_ParamAccess.item, New Interval(0, 1))
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
    End Sub


#Region "IGH_VariableParameterComponent"

    Public Function CanInsertParameter(side As GH_ParameterSide, index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanInsertParameter
      If side = GH_ParameterSide.Output Then Return False
      ' The first input keeps its registered settings, so nothing is inserted in front of it.
      If index = 0 Then Return False
      Return True
    End Function

    ''' <summary>
    ''' Only inputs can be removed, and never the last one remaining.
    ''' </summary>
    Public Function CanRemoveParameter(side As GH_ParameterSide, index As Integer) As Boolean Implements IGH_VariableParameterComponent.CanRemoveParameter
      If side = GH_ParameterSide.Output Then Return False
      If Params.Input.Count < 2 Then Return False
      Return True
    End Function

    ''' <summary>
    ''' Registers a number output at the same index first, so output i keeps pairing with input i.
    ''' The new input starts with domain 0 to 1 and an empty nickname, which
    ''' VariableParameterMaintenance fills in.
    ''' </summary>
    Public Function CreateParameter(side As GH_ParameterSide, index As Integer) As IGH_Param Implements IGH_VariableParameterComponent.CreateParameter
      Dim output As New Param_Number
      Params.RegisterOutputParam(output, index)

      Dim domain As New Param_Interval
      domain.SetPersistentData(New Interval(0, 1))
      domain.NickName = String.Empty
      Return domain
    End Function

    Public Function DestroyParameter(side As GH_ParameterSide, index As Integer) As Boolean Implements IGH_VariableParameterComponent.DestroyParameter
      ' Removes the output at the removed input's index so the pairing by index survives.
      Params.UnregisterOutputParameter(Params.Output(index))
      Return True
    End Function

    Public Sub VariableParameterMaintenance() Implements IGH_VariableParameterComponent.VariableParameterMaintenance
      For i As Integer = 1 To Params.Input.Count - 1
        Dim p = Params.Input(i)

        If p.NickName = String.Empty Then
          ' A blank nickname is replaced by one from GH_ComponentParamServer.InventUniqueNickname,
          ' given the capital letters and the current inputs.
          p.NickName = GH_ComponentParamServer.InventUniqueNickname("ABCDEFGHIJKLMNOPQRSTUVWXYZ", Params.Input)
        End If

        p.Name = $"Domain {p.NickName}"
        p.Description = "Numeric domain for all values"
        p.Access = GH_ParamAccess.tree
        p.Optional = True
      Next
      RepairParameterMatching()

      For i As Integer = 0 To Params.Input.Count - 1
        Dim nickname = Params.Input(i).NickName
        Params.Output(i).Name = $"Value {nickname}"
        Params.Output(i).NickName = nickname
        Params.Output(i).Description = $"Interpolated values for {nickname}"
      Next
    End Sub

    ''' <summary>
    ''' Adds or removes outputs at the end until their count equals the input count, then reruns
    ''' maintenance to name them. The rerun calls back here, finds the counts equal and returns, so
    ''' the recursion stops after one round. For example, 3 inputs and 1 output give two new number
    ''' outputs and one extra pass.
    ''' </summary>
    Private Sub RepairParameterMatching()
      If Params.Output.Count = Params.Input.Count Then
        Return
      End If

      Do Until Params.Output.Count = Params.Input.Count
        If Params.Output.Count < Params.Input.Count Then
          Params.RegisterOutputParam(New Param_Number)
        Else
          Params.UnregisterOutputParameter(Params.Output(Params.Output.Count - 1))
        End If
      Loop

      VariableParameterMaintenance()
    End Sub


#End Region

    '
    ' Work in Progress
    '
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      ' Each input's interval tree is read by index and, when the read succeeds, an empty number
      ' tree is written to the output with the same index.
      For i As Integer = 0 To Params.Input.Count - 1
        Dim data As GH_Structure(Of GH_Interval) = Nothing
        If (DA.GetDataTree(i, data)) Then
          Dim output As New GH_Structure(Of GH_Number)
          DA.SetDataTree(i, output)
        End If
      Next
    End Sub

  End Class

End Namespace
