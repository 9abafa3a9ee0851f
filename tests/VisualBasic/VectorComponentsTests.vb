Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

''' <summary>
''' The vector components of part 018 (VectorComponents.gha and, for its C# files,
''' VectorComponents.CSharp.gha): each is placed in a document, given its inputs as stored values
''' and solved.
''' </summary>
Public Class VectorComponentsTests


  Private Shared Function Solve(ByVal id As String, ParamArray inputs As Object()) As IGH_Component
    Dim component As IGH_Component = TryCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid(id)), IGH_Component)
    Assert.NotNull(component)
    Dim document As New GH_Document() With {.Enabled = True}
    document.AddObject(component, False)
    For i As Integer = 0 To inputs.Length - 1
      If inputs(i) Is Nothing Then Continue For
      Dim param As Object = component.Params.Input(i)
      param.PersistentData.Clear()
      If TypeOf inputs(i) Is Object() Then
        param.SetPersistentData(DirectCast(inputs(i), Object()))
      Else
        param.SetPersistentData(New Object() {inputs(i)})
      End If
    Next
    document.NewSolution(False)
    Return component
  End Function

  Private Shared Function Values(ByVal component As IGH_Component, ByVal output As Integer) As List(Of Object)
    Return component.Params.Output(output).VolatileData.AllData(True).Select(Function(g As IGH_Goo) g.ScriptVariable()).ToList()
  End Function

  <Fact>
  Public Sub VectorsAreDecomposed()
    Dim c As IGH_Component = Solve("{A50FCD4A-CF42-4c3f-8616-022761E6CC93}", New Vector3d(1, -2, 3.5))
    Assert.Equal(New Object() {1.0}, Values(c, 0).ToArray())
    Assert.Equal(New Object() {-2.0}, Values(c, 1).ToArray())
    Assert.Equal(New Object() {3.5}, Values(c, 2).ToArray())
  End Sub

  <Fact>
  Public Sub PointsArePulledToTheClosestGeometryAndSorted()
    Dim line As New LineCurve(New Point3d(0, 0, 0), New Point3d(10, 0, 0))
    Dim pull As IGH_Component = Solve("{902289DA-28DC-454B-98D4-B8F8AA234516}", New Point3d(2, 1, 0), New Object() {New Point3d(5, 5, 0), line})
    Assert.Equal(New Object() {New Point3d(2, 0, 0)}, Values(pull, 0).ToArray())
    Assert.Equal(1.0, CDbl(Values(pull, 1).Single()), 9)
    Assert.Equal(New Object() {1}, Values(pull, 2).ToArray())

    ' Sorted by x, then y, then z; the index map gives each point's place in the input.
    Dim sort As IGH_Component = Solve("{4E86BA36-05E2-4cc0-A0F5-3AD57C91F04E}", CObj(New Object() {New Point3d(3, 0, 0), New Point3d(1, 5, 0), New Point3d(1, 2, 0)}))
    Assert.Equal(New Object() {New Point3d(1, 2, 0), New Point3d(1, 5, 0), New Point3d(3, 0, 0)}, Values(sort, 0).ToArray())
    Assert.Equal(New Object() {2, 1, 0}, Values(sort, 1).ToArray())
  End Sub

  <Fact>
  Public Sub GridsSpreadPointsOverASphere()
    Dim cloud As IGH_Component = Solve("{FD68754E-6C60-44b2-9927-0A58146E0250}", New Point3d(1, 1, 1), 2.0, 6)
    Dim points As List(Of Object) = Values(cloud, 0)
    Dim normals As List(Of Object) = Values(cloud, 1)
    Assert.Equal(6, points.Count)
    For i As Integer = 0 To 5
      Dim p As Point3d = CType(points(i), Point3d)
      Assert.Equal(2.0, p.DistanceTo(New Point3d(1, 1, 1)), 9)
      Dim n As Vector3d = CType(normals(i), Vector3d)
      Assert.Equal(1.0, n.Length, 9)
    Next
    ' A single particle has nothing to spread against.
    Dim lone As IGH_Component = Solve("{FD68754E-6C60-44b2-9927-0A58146E0250}", New Point3d(0, 0, 0), 2.0, 1)
    Assert.Empty(Values(lone, 0))
    Assert.Contains("at least 2 particles", String.Join("|", lone.RuntimeMessages(GH_RuntimeMessageLevel.Error)))
  End Sub

End Class
