Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Windows.Forms
Imports Grasshopper.Display
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Geometry.SpatialTrees
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

''' <summary>
''' Kernel pieces of part 005: the planar convex hull and Voronoi solvers, the 3D spatial
''' tree with its filters, the colour sphere's shaded surface, the sampling of a locked bitmap, the
''' meshing queue of the preview, and the folders command of the plug-in.
''' </summary>
Public Class KernelLeftoversTests

  <Fact>
  Public Sub ConvexHullKeepsOnlyTheOutlineOfThePoints()
    ' A square, a point inside it and one halfway along its bottom edge.
    Dim points As New List(Of GH_Point) From {
      New GH_Point(New Point3d(0, 0, 0)), New GH_Point(New Point3d(4, 0, 0)), New GH_Point(New Point3d(2, 0, 0)),
      New GH_Point(New Point3d(2, 1, 0)), New GH_Point(New Point3d(4, 4, 0)), New GH_Point(New Point3d(0, 4, 0)), Nothing}
    Dim hull As Polyline = Grasshopper.Kernel.Geometry.ConvexHull.Solver.ComputeHull(points)

    Assert.True(hull.IsClosed)
    Assert.Equal(5, hull.Count)
    Dim corners As String() = hull.Take(4).Select(Function(p) String.Format("{0},{1}", p.X, p.Y)).OrderBy(Function(s) s).ToArray()
    Assert.Equal({"0,0", "0,4", "4,0", "4,4"}, corners)

    ' One point has no hull.
    Assert.Null(Grasshopper.Kernel.Geometry.ConvexHull.Solver.ComputeHull(points.Take(1)))
    ' Nor has one point among null nodes.
    Dim lone As New Node2List()
    lone.Append(New Node2(1, 1))
    lone.Append(Nothing)
    lone.Append(Nothing)
    Assert.Null(Grasshopper.Kernel.Geometry.ConvexHull.Solver.ComputeHull(lone))
  End Sub

  <Fact>
  Public Sub VoronoiCellsShareTheBoundaryBetweenTheirNodes()
    Dim nodes As New Node2List()
    nodes.Append(New Node2(8, 5))
    nodes.Append(New Node2(2, 5))
    nodes.Append(New Node2(5, 9))
    Dim outline As New List(Of Node2) From {New Node2(0, 0), New Node2(10, 0), New Node2(10, 10), New Node2(0, 10)}

    Dim brute As List(Of Grasshopper.Kernel.Geometry.Voronoi.Cell2) = Grasshopper.Kernel.Geometry.Voronoi.Solver.Solve_BruteForce(nodes, outline)
    ' The cells come back in the order of the nodes given, although the solver sorts them by x.
    Assert.Equal(8.0, brute(0).M.x)
    Assert.Equal(2.0, brute(1).M.x)
    ' The left node's cell: the left half below the bisector with the top node.
    Assert.True(brute(1).C.All(Function(c) c.x <= 5.0))
    Assert.Equal(Area(outline), brute.Sum(Function(cell) Area(cell.C)), 6)

    ' The same cells from the triangulation of the three nodes.
    Dim triangulation As New Grasshopper.Kernel.Geometry.Delaunay.Connectivity(3, {New Grasshopper.Kernel.Geometry.Delaunay.Face(0, 1, 2)})
    Dim connected As List(Of Grasshopper.Kernel.Geometry.Voronoi.Cell2) = Grasshopper.Kernel.Geometry.Voronoi.Solver.Solve_Connectivity(nodes, triangulation, outline)
    For i As Integer = 0 To 2
      Assert.Equal(Area(brute(i).C), Area(connected(i).C), 6)
    Next
  End Sub

  Private Shared Function Area(ByVal corners As List(Of Node2)) As Double
    Dim sum As Double = 0.0
    For i As Integer = 0 To corners.Count - 1
      Dim j As Integer = (i + 1) Mod corners.Count
      sum += corners(i).x * corners(j).y - corners(j).x * corners(i).y
    Next
    Return Math.Abs(0.5 * sum)
  End Function

  <Fact>
  Public Sub SpatialTreeFindsTheItemsItsFilterAccepts()
    Dim points As New List(Of Point3d)
    For i As Integer = 0 To 19
      points.Add(New Point3d(i Mod 5, i \ 5, i Mod 3))
    Next
    Dim tree As New Node3d(Of Point3d)(AddressOf TreeDelegates.Point3dCoordinates, points, 4)
    Assert.NotEmpty(tree.Children)

    Dim right As Validation3d(Of Point3d) = Function(pt, index, node) pt.X >= 3
    Dim found As List(Of Index3d(Of Point3d)) = tree.Find(right)
    Dim expected As Integer() = Enumerable.Range(0, 20).Where(Function(i) i Mod 5 >= 3).ToArray()
    Assert.Equal(expected, found.Select(Function(f) f.GlobalIndex).OrderBy(Function(i) i).ToArray())
    Assert.All(found, Sub(f) Assert.Equal(points(f.GlobalIndex), f.Item))
    Assert.Equal(20, tree.Find(Nothing).Count)
  End Sub

  <Fact>
  Public Sub NodeListSquareBoxIsACubeAndSearchesFollowASetNode()
    Dim nodes As New Node3List()
    nodes.Append(New Node3(0, 0, 0))
    nodes.Append(New Node3(10, 10, 0))
    nodes.Append(New Node3(5, 5, 2))
    Dim x0, x1, y0, y1, z0, z1 As Double
    Assert.True(nodes.BoundingBox(0, True, x0, x1, y0, y1, z0, z1))
    ' X and Y both span 10, so only Z is padded, by 4 on each side.
    Assert.Equal({10.0, 10.0, 10.0}, {x1 - x0, y1 - y0, z1 - z0})
    Assert.Equal(-4.0, z0)

    ' A node set after a sort is sorted into place by the next sort.
    nodes.Sort(Node3List.NodeListSort.X)
    nodes(0) = New Node3(20, 0, 0)
    nodes.Sort(Node3List.NodeListSort.X)
    Assert.Equal(2, nodes.BinarySearch_X(20))
  End Sub

  <Fact>
  Public Sub TreeKeepsMorePointsAtOnePlaceThanItsLimit()
    Dim tree As New Tree3d(Of Point3d)(AddressOf Tree3d(Of Point3d).Point3dConverter, New BoundingBox(New Point3d(0, 0, 0), New Point3d(1, 1, 1)), 4)
    For i As Integer = 0 To 9
      tree.Insert(New Point3d(0.5, 0.5, 0.5))
    Next
    Assert.Equal(10, tree.AllElements().Count)
    Dim distance As Double
    Dim closest As Point3d
    Assert.NotNull(tree.NearestPoint(New Point3d(1, 1, 1), distance, closest))
    Assert.Equal(New Point3d(0.5, 0.5, 0.5), closest)
  End Sub

  <Fact>
  Public Sub KernelPlaneProjectsPointsOntoItself()
    ' The kernel's own plane, made from the host's plane, beside which it lives.
    Dim plane As New Grasshopper.Kernel.Geometry.Plane(New Rhino.Geometry.Plane(New Point3d(1, 1, 0), Vector3d.XAxis, Vector3d.YAxis))
    Dim s, t As Double
    plane.Project(New Node3(3, 4, 5), s, t)
    Assert.Equal(2.0, s, 9)
    Assert.Equal(3.0, t, 9)

    ' Two axes are made orthonormal: Y loses its part along X.
    Dim skew As New Grasshopper.Kernel.Geometry.Plane(New Node3(0, 0, 0), New Vec3(2, 0, 0), New Vec3(1, 1, 0))
    Dim pt As New Node3(3, 4, 5)
    skew.Project(pt)
    Assert.Equal("3,4,0", String.Format("{0},{1},{2}", Math.Round(pt.x, 9), Math.Round(pt.y, 9), Math.Round(pt.z, 9)))
  End Sub

  <Fact>
  Public Sub ColourSpherePaintsItsSurfaceUnderTheGrid()
    Dim sphere As New Grasshopper.GUI.Base.GH_ColourSphere(New Rectangle(0, 0, 200, 200))
    Using image As New Bitmap(200, 200)
      Using g As Graphics = Graphics.FromImage(image)
        g.Clear(Color.Magenta)
        sphere.RenderSphere(g)
      End Using
      ' Points inside the sphere's outline, away from its centre lines.
      Dim inside As Drawing.Point() = {New Drawing.Point(70, 80), New Drawing.Point(130, 120), New Drawing.Point(85, 130), New Drawing.Point(120, 70)}
      Dim painted As Integer = inside.Count(Function(p) image.GetPixel(p.X, p.Y).ToArgb() <> Color.Magenta.ToArgb())
      Assert.True(painted >= 3, "painted " & painted)
      ' Outside the outline nothing is painted.
      Assert.Equal(Color.Magenta.ToArgb(), image.GetPixel(3, 3).ToArgb())
    End Using
  End Sub

  <Fact>
  Public Sub MemoryBitmapMirrorsAlongOneSideAndTilesAlongTheOther()
    ' Four columns and two rows, each pixel coloured by its column and row.
    Using image As New Bitmap(4, 2, Imaging.PixelFormat.Format32bppArgb)
      For x As Integer = 0 To 3
        For y As Integer = 0 To 1
          image.SetPixel(x, y, Color.FromArgb(255, 10 * x, 100 * y, 0))
        Next
      Next
      Dim sampled = Function(mode As WrapMode, x As Integer, y As Integer) As String
                      Dim bmp As New GH_MemoryBitmap(image, mode, True)
                      Dim col As Color
                      Assert.True(bmp.Sample(x, y, col))
                      bmp.ReleaseMemory()
                      Return String.Format("{0},{1}", col.R \ 10, col.G \ 100)
                    End Function
      ' Column 5 mirrors to column 2, row 3 repeats row 1.
      Assert.Equal("2,1", sampled(WrapMode.TileFlipX, 5, 3))
      ' Column 5 repeats column 1, row 3 mirrors to row 0.
      Assert.Equal("1,0", sampled(WrapMode.TileFlipY, 5, 3))
    End Using
  End Sub

  ''' <summary>A bucket that queues another bucket on the engine that meshes it.</summary>
  Private Class QueueingBucket
    Implements IGH_BucketMesher
    Private m_state As GH_BucketMesherState
    Public Sub BeginMeshing(ByVal engine As GH_ThreadMesher) Implements IGH_BucketMesher.BeginMeshing
      m_state = GH_BucketMesherState.completed
      engine.AddBucket(New QueueingBucket())
    End Sub
    Public ReadOnly Property MeshingState As GH_BucketMesherState Implements IGH_BucketMesher.MeshingState
      Get
        Return m_state
      End Get
    End Property
  End Class

  <Fact>
  Public Sub MeshingRunRefusesABucketQueuedWhileItRunsAndIsReadyAgain()
    Dim mesher As New GH_ThreadMesher()
    mesher.AddBucket(New QueueingBucket())
    ' The refusal is an assert dialog; the user closes it.
    Dim refusals As Integer = 0
    Dim closer As New Timer With {.Interval = 50}
    AddHandler closer.Tick,
      Sub()
        For Each box As GH_ASSERT_DIALOG In Application.OpenForms.OfType(Of GH_ASSERT_DIALOG)().Where(Function(f) f.Visible).ToArray()
          refusals += 1
          box.Close()
        Next
      End Sub
    closer.Start()
    Try
      mesher.Start(False)
    Finally
      closer.Dispose()
    End Try
    Assert.Equal(1, refusals)
    Assert.True(mesher.Accessible)
  End Sub

  <Fact>
  Public Sub FoldersCommandOpensTheChosenFolderThroughTheShell()
    ' The shell's file opener, replaced by a script that writes down what it was asked to open.
    Dim bin As String = Path.Combine(Path.GetTempPath(), "gh_opener_" & Guid.NewGuid().ToString("N"))
    Directory.CreateDirectory(bin)
    Dim record As String = Path.Combine(bin, "opened.txt")
    Dim opener As String = Path.Combine(bin, "xdg-open")
    File.WriteAllText(opener, "#!/bin/sh" & vbLf & "echo ""$1"" > """ & record & """" & vbLf)
    Process.Start("chmod", "+x """ & opener & """").WaitForExit()
    Dim savedPath As String = Environment.GetEnvironmentVariable("PATH")
    Environment.SetEnvironmentVariable("PATH", bin & ":" & savedPath)
    Try
      Assert.True(GrasshopperPluginTests.Registry.RunLine("GrasshopperFolders Clusters"))
      Dim waited As Integer = 0
      While Not File.Exists(record) AndAlso waited < 10000
        Threading.Thread.Sleep(100)
        waited += 100
      End While
      Assert.Equal(Grasshopper.Folders.DefaultClusterFolder, File.ReadAllText(record).Trim(Chr(10)))
    Finally
      Environment.SetEnvironmentVariable("PATH", savedPath)
      Directory.Delete(bin, True)
    End Try
  End Sub

  <Fact>
  Public Sub SanityTransformPutsFarLargeGeometryBackInItsPlace()
    ' Far from the origin and larger than the size range, so both the move and the scaling apply.
    Dim xform As New GH_SanityXForm()
    Assert.True(xform.CreateSanityXForms(New BoundingBox(New Point3d(20000, 0, 0), New Point3d(40000, 1, 1))))
    Dim goo As IGH_GeometricGoo = New GH_Point(New Point3d(25000, 2, 3))
    xform.MakeSane(goo)
    xform.MakeInsane(goo)
    Assert.True(DirectCast(goo, GH_Point).Value.DistanceTo(New Point3d(25000, 2, 3)) < 0.000001)
    Dim point As New Point3d(25000, 2, 3)
    xform.MakeSane(point)
    xform.MakeInsane(point)
    Assert.True(point.DistanceTo(New Point3d(25000, 2, 3)) < 0.000001)
    Dim plane As New Rhino.Geometry.Plane(New Point3d(25000, 2, 3), Vector3d.ZAxis)
    xform.MakeSane(plane)
    xform.MakeInsane(plane)
    Assert.True(plane.Origin.DistanceTo(New Point3d(25000, 2, 3)) < 0.000001)
  End Sub

End Class
