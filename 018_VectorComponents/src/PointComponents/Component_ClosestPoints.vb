Imports Grasshopper.Kernel, Grasshopper.Kernel.Types
Imports Rhino.Geometry, Rhino

Namespace VectorComponents.PointComponents
''' <summary>
''' Returns up to Count cloud points nearest to Point, ordered nearest first, with their cloud
''' indices and distances.
''' </summary>
Public Class Component_ClosestPoints : Inherits GH_Component
  Public Sub New()
    MyBase.new("Closest Points", "CPs", "Find closest points in a point collection.", "Vector", "Point")
  End Sub

  Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
    pManager.AddPointParameter("Point", "P", "Point to search from", GH_ParamAccess.item)
    pManager.AddPointParameter("Cloud", "C", "Cloud of points to search", GH_ParamAccess.list)
    pManager.AddIntegerParameter("Count", "N", "Number of closest points to find", GH_ParamAccess.item, 3)
  End Sub

  Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
    pManager.AddPointParameter("Closest Point", "P", "Point in [C] closest to [P]", GH_ParamAccess.list)
    pManager.AddIntegerParameter("CP Index", "i", "Index of closest point", GH_ParamAccess.list)
    pManager.AddNumberParameter("Distance", "D", "Distance between [P] and [C](i)", GH_ParamAccess.list)
  End Sub

  Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
    ' Parse input
    Dim pt As Point3d = Point3d.Unset
    Dim geos As List(Of GH_Point) = New List(Of GH_Point)
    Dim cpCount As Integer

    If Not DA.GetData(0, pt) Then Return
    If Not DA.GetDataList(1, geos) Then Return
    If Not DA.GetData(2, cpCount) Then Return

    ' Validate input
    If Not pt.IsValid Then Return
    If geos.Count = 0 Then Return
    If cpCount < 1 Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Count must be a positive integer")
      Return
    End If

    ' Find the first [cpCount] points in the list
    Dim closestIndices(cpCount - 1) As Integer
    ' Both arrays are kept in parallel and sorted ascending by distance, which Array.BinarySearch
    ' below relies on.
    Dim closestDists(cpCount - 1) As Double

    ' Initialize to an invalid value...
    For i = 0 To closestIndices.Length - 1
      ' -1 marks an unused slot. MaxValue sorts it after any real distance, so the array stays
      ' ordered and empty slots fill first.
      closestIndices(i) = -1
      closestDists(i) = Double.MaxValue
    Next

    ' Find closest points.
    For tryIdx As Integer = 0 To geos.Count - 1
      ' No nulls...
      If geos(tryIdx) Is Nothing OrElse Not geos(tryIdx).IsValid Then Continue For

      ' Measure once and find position in the temp array
      Dim tryDist As Double = pt.DistanceTo(geos(tryIdx).Value)
      Dim insertAt As Integer = Array.BinarySearch(Of Double)(closestDists, tryDist)
      ' A negative result is the bitwise complement of the insertion point. Example: distances {1,
      ' 4, Max} and tryDist 2 give -2, and -2 Xor -1 gives 1.
      If insertAt < 0 Then insertAt = insertAt Xor -1 ' Bitwise XOR if it wasn't found

      ' Insert if it is before the end (otherwise skip)
      If insertAt < closestIndices.Length Then
        ' This could be slow-ish but it doesn't happen often
        For i = closestIndices.Length - 1 To insertAt + 1 Step -1
          ' Shifting from the end drops the last entry, so the arrays never grow past cpCount. In
          ' the example, 4 moves to slot 2 and Max falls off.
          closestIndices(i) = closestIndices(i - 1)
          closestDists(i) = closestDists(i - 1)
        Next

        ' Finally, insert in the right position
        closestIndices(insertAt) = tryIdx
        closestDists(insertAt) = tryDist
      End If
    Next

    ' Pull out associated points and distances
    Dim cpList As List(Of GH_Point) = New List(Of GH_Point)(cpCount)
    Dim ciList As List(Of Integer) = New List(Of Integer)(cpCount)
    Dim cdList As List(Of Double) = New List(Of Double)(cpCount)

    ' Fewer valid cloud points than Count leave -1 slots at the end, so the outputs hold
    ' min(Count, valid points) items.
    For i = 0 To closestIndices.Length - 1
      ' Now we can truncate things
      If closestIndices(i) < 0 Then Exit For

      ' Add to the lists
      cpList.Add(geos(closestIndices(i)))
      ciList.Add(closestIndices(i))
      cdList.Add(closestDists(i))
    Next

    ' Output
    DA.SetDataList(0, cpList)
    DA.SetDataList(1, ciList)
    DA.SetDataList(2, cdList)
  End Sub

  Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
    Get
      Return GH_Exposure.tertiary Or GH_Exposure.obscure
    End Get
  End Property

  Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
    Get
      Return My.Resources.PointSetCPMultiple_24x24
    End Get
  End Property

  Public Overrides ReadOnly Property ComponentGuid As System.Guid
    Get
      Return New Guid("{446014C4-C11C-45a7-8839-C45DC60950D6}")
    End Get
  End Property
End Class
End Namespace
