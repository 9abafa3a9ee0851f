Imports Grasshopper.Kernel, Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace VectorComponents.PointComponents
''' <summary>
''' Sorts by X, then Y, then Z, and reports the input index of each sorted point.
''' </summary>
Public Class Component_SortPoints : Inherits GH_Component
  Public Sub New()
    MyBase.New("Sort Points", "Sort Pt", "Sort points by Euclidean coordinates (first x, then y, then z)", "Vector", "Point")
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
      Return My.Resources.SortPoints_24x24
    End Get
  End Property

  Public Overrides ReadOnly Property ComponentGuid As Guid
    Get
      Return New Guid("{4E86BA36-05E2-4cc0-A0F5-3AD57C91F04E}")
    End Get
  End Property

  Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
    pManager.AddPointParameter("Points", "P", "Points to sort", GH_ParamAccess.list)
  End Sub

  Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
    pManager.AddPointParameter("Points", "P", "Sorted points", GH_ParamAccess.list)
    pManager.AddIntegerParameter("Indices", "I", "Point index map", GH_ParamAccess.list)
  End Sub

  Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
    ' Parse input
    Dim pts As List(Of GH_Point) = New List(Of GH_Point)
    If Not DA.GetDataList(0, pts) OrElse pts.Count = 0 Then Return

    ' Input validation done while generating combo list
    Dim ptList As List(Of PointIndexCombo) = New List(Of PointIndexCombo)(pts.Count)
    For i As Integer = 0 To pts.Count - 1
      ' Null entries become Unset, so they sort together with invalid points.
      ptList.Add(New PointIndexCombo(If(pts(i) Is Nothing, Point3d.Unset, pts(i).Value), i))
    Next

    ' Sort the combo
    ptList.Sort()

    ' Create sorted, indexed lists of GH_Point and GH_Integer
    Dim ptsOut As List(Of GH_Point) = New List(Of GH_Point)(pts.Count)
    Dim idxOut As List(Of GH_Integer) = New List(Of GH_Integer)(pts.Count)
    ' List.Sort is not stable. Equal points, and invalid ones among themselves, may come out in
    ' any order.
    For i As Integer = 0 To ptList.Count - 1
      Dim ptCombo As PointIndexCombo = ptList(i)
      ptsOut.Add(pts(ptCombo.Index))            'Do this to preserve null entries if any exist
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
    ''' <summary>
    ''' Cached so CompareTo does not re-check validity on every comparison.
    ''' </summary>
    Public Valid As Boolean
    Public Point As Point3d
    Public Index As Integer

    Public Sub New(pt As Point3d, index As Integer)
      Me.Point = pt
      Me.Index = index
      Me.Valid = pt.IsValid
    End Sub

    ''' <summary>
    ''' Invalid entries compare lower than valid ones, so they go to the front. Example: {(1,0,0),
    ''' null, (0,5,0)} gives indices {1, 2, 0}.
    ''' </summary>
    Public Function CompareTo(other As PointIndexCombo) As Integer Implements IComparable(Of PointIndexCombo).CompareTo
      ' Valid points are better than invalid points (and order doesn't matter so much if they're both invalid)
      If Me.Valid Then
        If other.Valid Then
          Return Me.Point.CompareTo(other.Point)
        Else
          Return 1
        End If
      ElseIf other.Valid Then
        Return -1
      Else
        Return 0
      End If
    End Function
  End Class
End Class
End Namespace
