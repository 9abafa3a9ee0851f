Imports Grasshopper.Kernel, Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace VectorComponents.PointComponents
''' <summary>
''' Orders points by the curve parameter of their closest point on the curve, running from the
''' curve's start toward its end.
''' </summary>
Public Class Component_SortPointsAlongCurve : Inherits GH_Component
  Public Sub New()
    MyBase.New("Sort Along Curve", "AlongCrv", "Sort points along a curve", "Vector", "Point")
    ' Preview is off by default.
    Hidden = True
  End Sub

  Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
    Get
      Return GH_Exposure.tertiary Or GH_Exposure.obscure
    End Get
  End Property

  Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
    Get
      Return My.Resources.SortAlongCurve_24x24
    End Get
  End Property

  Public Overrides ReadOnly Property ComponentGuid As Guid
    Get
      Return New Guid("{59AAEBF8-6654-46b7-8386-89223C773978}")
    End Get
  End Property

  Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
    pManager.AddPointParameter("Points", "P", "Points to sort", GH_ParamAccess.list)
    pManager.AddCurveParameter("Curve", "C", "Curve to sort along", GH_ParamAccess.item)
  End Sub

  Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
    pManager.AddPointParameter("Points", "P", "Sorted points", GH_ParamAccess.list)
    pManager.AddIntegerParameter("Indices", "I", "Point index map", GH_ParamAccess.list)
  End Sub

  Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
    ' Parse input
    Dim pts As List(Of GH_Point) = New List(Of GH_Point)
    If Not DA.GetDataList(0, pts) OrElse pts.Count = 0 Then Return
    Dim crv As Curve = Nothing
    If Not DA.GetData(1, crv) Then Return

    ' Input validation done while generating combo list
    Dim ptList As List(Of PointIndexCombo) = New List(Of PointIndexCombo)(pts.Count)

    Dim t As Double
    ' Null and invalid points are dropped, so the outputs can be shorter than the input. Indices
    ' still refer to input positions. Example: {A, null, B} can give indices {2, 0}.
    For i As Integer = 0 To pts.Count - 1
      ' Exclude null points... can't sort without a valid point!
      If pts(i) Is Nothing Then Continue For

      ' No valid point, no interest
      Dim pt As Point3d = pts(i).Value
      If Not pt.IsValid Then Continue For

      ' Finding the curve parameter of the closest point
      crv.ClosestPoint(pt, t)
      ' Param is the curve parameter, not arc length. It only orders the points and never measures
      ' distance along the curve.
      ptList.Add(New PointIndexCombo(pt, i, t))
    Next

    ' Sort the combo
    ptList.Sort()

    ' Create sorted, indexed lists of GH_Point and GH_Integer
    Dim ptsOut As List(Of GH_Point) = New List(Of GH_Point)(ptList.Count)
    Dim idxOut As List(Of GH_Integer) = New List(Of GH_Integer)(ptList.Count)
    For i As Integer = 0 To ptList.Count - 1
      Dim ptCombo As PointIndexCombo = ptList(i)
      ' The input goo is reused rather than rebuilt from the combo.
      ptsOut.Add(pts(ptCombo.Index))
      idxOut.Add(New GH_Integer(ptCombo.Index)) 'Necessary because GH_Comparable differentiates between ints
    Next

    ' Output
    DA.SetDataList(0, ptsOut)
    DA.SetDataList(1, idxOut)
  End Sub

  ''' <summary>
  ''' Used to describe a point and the (previous) index at which it was found
  ''' </summary>
  Private Class PointIndexCombo : Implements IComparable(Of PointIndexCombo)
    Public Point As Point3d
    Public Index As Integer
    Public Param As Double

    Public Sub New(pt As Point3d, index As Integer, param As Double)
      Me.Point = pt
      Me.Index = index
      Me.Param = param
    End Sub

    Public Function CompareTo(other As PointIndexCombo) As Integer Implements IComparable(Of PointIndexCombo).CompareTo
      ' Points projecting to the same parameter compare equal. List.Sort is unstable, so their
      ' relative order is not guaranteed.
      Return Me.Param.CompareTo(other.Param)
    End Function
  End Class
End Class
End Namespace
