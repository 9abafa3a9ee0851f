Imports System.Collections.Generic

Imports Rhino

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Components
''' <summary>
''' Interpolates values between time t0 and t1
''' </summary>
Public Class GH_SmoothNumbersComponent
  Inherits GH_Component

#Region "Members"
  ''' <summary>
  ''' _data0 and _time0 hold the start of the current transition, and _data1 and _time1 hold its
  ''' target; _delay is the transition length in milliseconds.
  ''' </summary>
  Private _data0 As GH_Structure(Of GH_Number) = New GH_Structure(Of GH_Number)()
  Private _data1 As GH_Structure(Of GH_Number) = New GH_Structure(Of GH_Number)()
  Private _time0 As Date
  Private _time1 As Date
  Private _delay As Int32 = 2000
#End Region

#Region "Constructors"
  Public Sub New()
    MyBase.New("Smooth Numbers", "Smooth",
               "Smooth out changing numbers over time",
               "Math", "Util")
  End Sub
#End Region

#Region "Component methods"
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
#End Region

#Region "Registration"
  Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
    ' The input is optional, so a disconnected input gives empty data, which resets the state in
    ' SolveInstance.
    pManager.AddNumberParameter("Numbers", "N", "Changing numbers", GH_ParamAccess.tree)
    pManager(0).Optional = True
  End Sub
  Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
    pManager.AddNumberParameter("Numbers", "N", "Smoothened numbers", GH_ParamAccess.tree)
  End Sub
#End Region

#Region "Solver"
  ''' <summary>
  ''' A change in tree shape, or empty input, resets the state and passes the input straight
  ''' through. Input equal to the target continues the current transition. New values start a
  ''' transition from the current blended value to the new data over _delay ms. While the transition
  ''' is unfinished, the solution is re-run so the output moves.
  ''' </summary>
  Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
    Dim data As GH_Structure(Of GH_Number) = CType(Params.Input(0).VolatileData, GH_Structure(Of GH_Number))

    ' Comparing against _data0 detects changes in tree shape, because both stored trees always
    ' share the input's shape.
    If (data.DataCount = 0) OrElse Not SimilarTrees(_data0, data) Then
      _data0.Clear()
      _data1.Clear()

      'Trees are dissimilar
      _data0.MergeStructure(data)
      _data1.MergeStructure(data)

      _time0 = Date.UtcNow
      ' When _time1 equals _time0, InterpolateNumbers returns the target at once and no callback
      ' is scheduled.
      _time1 = _time0

      DA.SetDataTree(0, data)
      Return
    End If

    Dim doc As GH_Document
    If SimilarData(data, _data1) Then
      'Data is identical, interpolate as usual

      Dim smooth As GH_Structure(Of GH_Number) = GH_SmoothNumbersComponent.InterpolateNumbers(_data0, _data1, _time0, _time1)
      DA.SetDataTree(0, smooth)
    Else
      'New data, roll over time 1 and expire the solution after the delay

      Dim smooth As GH_Structure(Of GH_Number) = GH_SmoothNumbersComponent.InterpolateNumbers(_data0, _data1, _time0, _time1)
      ' InterpolateNumbers may return _data1 itself once the transition is over, and _data1 is
      ' cleared just below, so a copy is needed or smooth would be emptied.
      smooth = smooth.Duplicate()

      _data0.Clear()
      _data1.Clear()

      _data0.MergeStructure(smooth)
      _data1.MergeStructure(data)

      _time0 = Date.UtcNow
      ' With a 2000 ms delay, an input that changes from 0 to 10 gives 2.5 when solved 0.5 s
      ' later, since the factor is 0.25.
      _time1 = _time0 + New TimeSpan(_delay * TimeSpan.TicksPerMillisecond)

      DA.SetDataTree(0, smooth)
    End If

    If Date.Compare(Date.UtcNow, _time1) < 0 Then
      doc = OnPingDocument()
      ' While the target time has not been reached, another solution is scheduled through
      ' ExpireCallback.
      If doc IsNot Nothing Then doc.ScheduleSolution(2, New GH_Document.GH_ScheduleDelegate(AddressOf ExpireCallback))
    End If
  End Sub

  Private Sub ExpireCallback(doc As GH_Document)
    ExpireSolution(False)
  End Sub

  ''' <summary>
  ''' Blends each item linearly by the elapsed fraction of the transition. At or after time1 it
  ''' returns B itself. The early return also handles time1 equal to time0, so the division never
  ''' has a zero span. B must have the same shape as A, which the SimilarTrees check ensures.
  ''' </summary>
  Private Shared Function InterpolateNumbers(ByVal A As GH_Structure(Of GH_Number), ByVal B As GH_Structure(Of GH_Number), ByVal time0 As Date, ByVal time1 As Date) As GH_Structure(Of GH_Number)
    Dim now As [Date] = _
        Date.UtcNow

    If Date.Compare(now, time1) >= 0 Then
      Return B
    End If

    Dim factor As Double = _
        (Convert.ToDouble((now - time0).Ticks) / (time1 - time0).Ticks)
    Dim result As New GH_Structure(Of GH_Number)

    For i As Int32 = 0 To A.PathCount - 1
      Dim path As GH_Path = A.Path(i)
      Dim branchA As List(Of GH_Number) = A.Branches(i)
      Dim branchB As List(Of GH_Number) = B.Branches(i)

      Dim branchResult As List(Of GH_Number) = result.EnsurePath(path)
      branchResult.Capacity = branchA.Count

      For j As Int32 = 0 To branchA.Count - 1
        branchResult.Add(GH_SmoothNumbersComponent.SmoothNumbers(branchA(j), branchB(j), factor))
      Next
    Next

    Return result
  End Function

  ''' <summary>
  ''' The trees must have the same path count, the same item count in each branch, and equal entries
  ''' at each index.
  ''' </summary>
  Private Function SimilarTrees(ByVal A As IGH_Structure, ByVal B As IGH_Structure) As Boolean
    If A.PathCount <> B.PathCount Then Return False

    For i As Int32 = 0 To A.PathCount - 1
      If (A.Branch(i).Count <> B.Branch(i).Count) Then
        Return False
      End If

      If A(i) <> B(i) Then
        Return False
      End If
    Next

    Return True
  End Function
  ''' <summary>
  ''' Nulls match only nulls. A pair whose values are both invalid doubles counts as equal, since
  ''' neither passes IsValidDouble; if only one is valid, their values are compared.
  ''' </summary>
  Private Function SimilarData(ByVal A As GH_Structure(Of GH_Number), ByVal B As GH_Structure(Of GH_Number)) As Boolean
    For i As Int32 = 0 To A.PathCount - 1
      Dim branchA As List(Of GH_Number) = A.Branches(i)
      Dim branchB As List(Of GH_Number) = B.Branches(i)

      For j As Int32 = 0 To branchA.Count - 1
        Dim a_i As GH_Number = branchA(j)
        Dim b_i As GH_Number = branchB(j)

        If a_i Is Nothing Then
          If b_i Is Nothing Then
            Continue For
          Else
            Return False
          End If
        ElseIf b_i Is Nothing Then
          Return False
        End If

        If RhinoMath.IsValidDouble(a_i.Value) OrElse RhinoMath.IsValidDouble(b_i.Value) Then
          If Not (a_i.Value = b_i.Value) Then
            Return False
          End If
        End If
      Next
    Next

    Return True
  End Function
  ''' <summary>
  ''' A missing target gives Nothing, and a missing start jumps to the target. For example, A=0,
  ''' B=10 and factor 0.25 give 2.5.
  ''' </summary>
  Private Shared Function SmoothNumbers(ByVal A As GH_Number, ByVal B As GH_Number, ByVal factor As Double) As GH_Number
    If B Is Nothing Then Return Nothing
    If A Is Nothing Then Return B
    Return New GH_Number(A.Value + factor * (B.Value - A.Value))
  End Function

  Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As System.Windows.Forms.ToolStripDropDown)
    ' Each item is checked when it matches the current delay, so a delay loaded from a file that
    ' is not in this list shows no check.
    Menu_AppendItem(menu, "Half second delay", AddressOf Menu_HalfSecondClicked, True, _delay = 500)
    Menu_AppendItem(menu, "One second delay", AddressOf Menu_OneSecondClicked, True, _delay = 1000)
    Menu_AppendItem(menu, "Two second delay", AddressOf Menu_TwoSecondClicked, True, _delay = 2000)
    Menu_AppendItem(menu, "Three second delay", AddressOf Menu_ThreeSecondClicked, True, _delay = 3000)
    Menu_AppendItem(menu, "Four second delay", AddressOf Menu_FourSecondClicked, True, _delay = 4000)
    Menu_AppendItem(menu, "Five second delay", AddressOf Menu_FiveSecondClicked, True, _delay = 5000)
    Menu_AppendItem(menu, "Ten second delay", AddressOf Menu_TenSecondClicked, True, _delay = 10000)
  End Sub
  Private Sub Menu_HalfSecondClicked(sender As Object, e As EventArgs)
    ' Undo is recorded only when the value changes; the new delay applies to the next transition
    ' that starts.
    If _delay <> 500 Then RecordUndoEvent("Half second delay") : _delay = 500
  End Sub
  Private Sub Menu_OneSecondClicked(sender As Object, e As EventArgs)
    If _delay <> 1000 Then RecordUndoEvent("One second delay") : _delay = 1000
  End Sub
  Private Sub Menu_TwoSecondClicked(sender As Object, e As EventArgs)
    If _delay <> 2000 Then RecordUndoEvent("Two second delay") : _delay = 2000
  End Sub
  Private Sub Menu_ThreeSecondClicked(sender As Object, e As EventArgs)
    If _delay <> 3000 Then RecordUndoEvent("Three second delay") : _delay = 3000
  End Sub
  Private Sub Menu_FourSecondClicked(sender As Object, e As EventArgs)
    If _delay <> 4000 Then RecordUndoEvent("Four second delay") : _delay = 4000
  End Sub
  Private Sub Menu_FiveSecondClicked(sender As Object, e As EventArgs)
    If _delay <> 5000 Then RecordUndoEvent("Five second delay") : _delay = 5000
  End Sub
  Private Sub Menu_TenSecondClicked(sender As Object, e As EventArgs)
    If _delay <> 10000 Then RecordUndoEvent("Ten second delay") : _delay = 10000
  End Sub
#End Region

#Region "Serialization"
  Public Overrides Function Write(writer As GH_IWriter) As Boolean
    writer.SetInt32("SmoothDelay", _delay)
    Return MyBase.Write(writer)
  End Function
  Public Overrides Function Read(reader As GH_IReader) As Boolean
    If reader.ItemExists("SmoothDelay") Then
      ' A negative stored delay is clamped to 0, which makes every change jump straight to the new
      ' values; a missing entry falls back to 2000 ms.
      _delay = Math.Max(0, reader.GetInt32("SmoothDelay"))
    Else
      _delay = 2000
    End If
    Return MyBase.Read(reader)
  End Function
#End Region
End Class
End Namespace
