' Blends a numeric data tree from its last output toward each newly arrived input over a chosen
' delay, so changing numbers glide instead of jumping. SolveInstance keeps two snapshots: the
' values the blend starts from and the target values. It also keeps the UTC times at which the
' blend starts and ends, and outputs the linear mix for the current moment. While a blend is
' unfinished, the component schedules another solution a few milliseconds later and expires
' itself, which keeps frames coming until the target is reached. An empty input or a change in
' tree shape resets both snapshots and passes the input straight through.
Imports System
Imports System.Drawing
Imports System.Linq

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  Public Class GH_SmoothNumbersComponent
    Inherits GH_Component

    ''' <summary>
    ''' Start and end of the running blend in UTC; equal values mean there is nothing left to blend.
    ''' </summary>
    Private _time0 As DateTime, _time1 As DateTime
    ''' <summary>
    ''' Values the running blend starts from, which is the output shown at the moment the latest
    ''' target arrived.
    ''' </summary>
    Private _data0 As GH_Structure(Of GH_Number) = New GH_Structure(Of GH_Number)
    ''' <summary>
    ''' Target values of the running blend: the last input whose numbers differed from the previous
    ''' target.
    ''' </summary>
    Private _data1 As GH_Structure(Of GH_Number) = New GH_Structure(Of GH_Number)
    ''' <summary>
    ''' Blend duration in milliseconds; 2000 is also the value Read falls back to when nothing is
    ''' stored.
    ''' </summary>
    Private _delay As Integer = 2000

#Region "BASE"
    Public Sub New()
      MyBase.New("Smooth Numbers", "Smooth", "Smooth out changing numbers over time", "Math", "Util")
    End Sub

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_SmoothNumbers_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{5B424E1C-D061-43CD-8C20-DB84564B0502}")
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
      pManager.AddNumberParameter("Numbers", "N", "Changing numbers", GH_ParamAccess.tree)
      ' Optional so the component still solves with no input; an empty tree then takes the reset
      ' path in SolveInstance.
      pManager(0).Optional = True
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
      pManager.AddNumberParameter("Numbers", "N", "Smoothened numbers", GH_ParamAccess.tree)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      ' The whole input tree is read at once, because the snapshots are compared and merged as
      ' complete trees.
      Dim D0 = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of GH_Number))

      ' On the first solution _data0 is still empty, so any non-empty input differs in path count
      ' and takes this reset path.
      If D0.DataCount = 0 OrElse Not SimilarTrees(_data0, D0) Then
        _data0.Clear()
        _data1.Clear()
        _data0.MergeStructure(D0)
        _data1.MergeStructure(D0)
        _time0 = System.DateTime.UtcNow
        _time1 = _time0
        ' The input passes through unchanged, and the early return skips the timer check, so no
        ' further solution is scheduled.
        DA.SetDataTree(0, D0)
        Return
      ElseIf SimilarData(D0, _data1) Then
        Dim D = InterpolateNumbers(_data0, _data1, _time0, _time1)
        DA.SetDataTree(0, D)
      Else
        Dim D = InterpolateNumbers(_data0, _data1, _time0, _time1)
        ' Copied because InterpolateNumbers returns _data1 itself once the blend has ended, and
        ' _data1 is cleared just below; without the copy the output would be emptied.
        D = D.Duplicate()

        _data0.Clear()
        _data1.Clear()
        ' The new blend starts from what is currently shown, so a target that changes mid-blend
        ' continues smoothly from the current values.
        _data0.MergeStructure(D)
        _data1.MergeStructure(D0)
        _time0 = System.DateTime.UtcNow
        ' A tick is 100 ns, so the default 2000 ms gives 2000 × 10000 = 20,000,000 ticks, a two
        ' second window.
        _time1 = _time0 + New TimeSpan(_delay * TimeSpan.TicksPerMillisecond)

        DA.SetDataTree(0, D)
      End If

      ' Only an unfinished blend asks for another frame; once UtcNow passes _time1, the chain of
      ' scheduled solutions stops.
      If (System.DateTime.UtcNow < _time1) Then
        Dim doc = Me.OnPingDocument()
        If doc IsNot Nothing Then
          ' The callback runs just before the solution scheduled about 2 ms ahead and expires this
          ' component, so that solution recomputes it.
          doc.ScheduleSolution(2, AddressOf ExpireCallback)
        End If
      End If
    End Sub

    Private Sub ExpireCallback(doc As GH_Document)
      ' False, because the scheduled solution that invokes this callback already performs the
      ' recompute.
      ExpireSolution(False)
    End Sub

    ''' <summary>
    ''' Mixes A toward B by the elapsed fraction of the window from time0 to time1. Branches are
    ''' paired by index, so B must have A's paths and branch lengths; SolveInstance ensures this
    ''' through SimilarTrees.
    ''' </summary>
    Private Shared Function InterpolateNumbers(A As GH_Structure(Of GH_Number), B As GH_Structure(Of GH_Number), time0 As Date, time1 As Date) As GH_Structure(Of GH_Number)
      Dim now = System.DateTime.UtcNow
      ' This check also covers a zero delay, where time1 equals time0, so the division below never
      ' divides by zero. B is returned as is, not copied.
      If now >= time1 Then
        Return B
      End If

      ' Example: time0 at 0 s, time1 at 2 s and now at 0.5 s give t = 0.5 / 2 = 0.25.
      Dim t = Convert.ToDouble((now - time0).Ticks) / (time1 - time0).Ticks

      Dim R = New GH_Structure(Of GH_Number)
      For i = 0 To A.PathCount - 1
        Dim p = A.Path(i)
        Dim lA = A.Branches(i)
        Dim lB = B.Branches(i)

        Dim lR = R.EnsurePath(p)
        lR.Capacity = lA.Count

        For j = 0 To lA.Count - 1
          lR.Add(SmoothNumbers(lA(j), lB(j), t))
        Next
      Next

      Return R
    End Function

    ''' <summary>
    ''' Compares tree shape only: the path count, then branch by branch the item count and the
    ''' indexed entry. Values are not examined.
    ''' </summary>
    Private Function SimilarTrees(A As IGH_Structure, B As IGH_Structure) As Boolean
      If (A.PathCount <> B.PathCount) Then
        Return False
      End If

      For i = 0 To A.PathCount - 1
        If (A.Branch(i).Count <> B.Branch(i).Count) Then
          Return False
        End If
        If (A(i) <> B(i)) Then
          Return False
        End If
      Next

      Return True
    End Function

    ''' <summary>
    ''' Reports whether two equally shaped trees hold the same numbers. A null item matches only
    ''' another null, and two invalid values such as NaN count as equal.
    ''' </summary>
    Private Function SimilarData(A As GH_Structure(Of GH_Number), B As GH_Structure(Of GH_Number)) As Boolean
      For i = 0 To A.PathCount - 1
        Dim lA = A.Branches(i)
        Dim lB = B.Branches(i)

        For j = 0 To lA.Count - 1
          Dim x = lA(j)
          Dim y = lB(j)

          If (x Is Nothing AndAlso y Is Nothing) Then
            Continue For
          End If
          If (x Is Nothing) Then
            Return False
          End If
          If (y Is Nothing) Then
            Return False
          End If
          ' Skipped when both values are invalid, because NaN is unequal to itself and would make
          ' an unchanged NaN look like a new target.
          If Rhino.RhinoMath.IsValidDouble(x.Value) OrElse Rhino.RhinoMath.IsValidDouble(y.Value) Then
            If (x.Value <> y.Value) Then
              Return False
            End If
          End If
        Next
      Next

      Return True
    End Function

    ''' <summary>
    ''' Linear interpolation of one item: a null target yields null, and a null start jumps straight
    ''' to the target. Example: A = 10, B = 20, factor 0.25 gives 10 + 0.25 × 10 = 12.5.
    ''' </summary>
    Private Shared Function SmoothNumbers(A As GH_Number, B As GH_Number, factor As Double) As GH_Number
      If (B Is Nothing) Then
        Return Nothing
      End If
      If (A Is Nothing) Then
        Return B
      End If

      Return New GH_Number(A.Value + factor * (B.Value - A.Value))
    End Function
#End Region

#Region "MENU"
    Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As System.Windows.Forms.ToolStripDropDown)
      Menu_AppendItem(menu, "Half second delay", AddressOf Menu_HalfSecondClicked, True, _delay = 500)
      Menu_AppendItem(menu, "One second delay", AddressOf Menu_OneSecondClicked, True, _delay = 1000)
      Menu_AppendItem(menu, "Two second delay", AddressOf Menu_TwoSecondClicked, True, _delay = 2000)
      Menu_AppendItem(menu, "Three second delay", AddressOf Menu_ThreeSecondClicked, True, _delay = 3000)
      Menu_AppendItem(menu, "Four second delay", AddressOf Menu_FourSecondClicked, True, _delay = 4000)
      Menu_AppendItem(menu, "Five second delay", AddressOf Menu_FiveSecondClicked, True, _delay = 5000)
      Menu_AppendItem(menu, "Ten second delay", AddressOf Menu_TenSecondClicked, True, _delay = 10000)
    End Sub

    Private Sub Menu_HalfSecondClicked(sender As Object, e As EventArgs)
      ' The undo record is taken before the assignment so that undo restores the old delay, and
      ' choosing the current delay records nothing. A new delay affects only blends started
      ' afterwards, because _time1 is fixed when a target arrives.
      If (_delay <> 500) Then
        RecordUndoEvent("Half second delay")
        _delay = 500
      End If
    End Sub

    Private Sub Menu_OneSecondClicked(sender As Object, e As EventArgs)
      If (_delay <> 1000) Then
        RecordUndoEvent("One second delay")
        _delay = 1000
      End If
    End Sub

    Private Sub Menu_TwoSecondClicked(sender As Object, e As EventArgs)
      If (_delay <> 2000) Then
        RecordUndoEvent("Two second delay")
        _delay = 2000
      End If
    End Sub

    Private Sub Menu_ThreeSecondClicked(sender As Object, e As EventArgs)
      If (_delay <> 3000) Then
        RecordUndoEvent("Three second delay")
        _delay = 3000
      End If
    End Sub

    Private Sub Menu_FourSecondClicked(sender As Object, e As EventArgs)
      If (_delay <> 4000) Then
        RecordUndoEvent("Four second delay")
        _delay = 4000
      End If
    End Sub

    Private Sub Menu_FiveSecondClicked(sender As Object, e As EventArgs)
      If (_delay <> 5000) Then
        RecordUndoEvent("Five second delay")
        _delay = 5000
      End If
    End Sub

    Private Sub Menu_TenSecondClicked(sender As Object, e As EventArgs)
      If (_delay <> 10000) Then
        RecordUndoEvent("Ten second delay")
        _delay = 10000
      End If
    End Sub
#End Region

#Region "I/O"
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetInt32("SmoothDelay", _delay)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      If reader.ItemExists("SmoothDelay") Then
        ' Negative stored values are clamped to 0, which makes every change apply at once; a
        ' missing key restores the 2000 ms default.
        _delay = Math.Max(0, reader.GetInt32("SmoothDelay"))
      Else
        _delay = 2000
      End If
      Return MyBase.Read(reader)
    End Function
#End Region

  End Class
End Namespace
