Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

''' <summary>
''' The surface components of part 030 (SurfaceComponents.gha and SurfaceComponents.CSharp.gha):
''' the component server loads both libraries from the folder of Grasshopper.dll, each component is
''' placed in a document with its inputs wired to parameters holding the values, the document is
''' solved and the outputs are read back.
''' </summary>
Public Class SurfaceComponentsTests


  Private Shared Function Place(ByVal id As String, ByVal document As GH_Document, ParamArray inputs As Object()) As IGH_Component
    Dim component As IGH_Component = TryCast(Grasshopper.Instances.ComponentServer.EmitObject(New Guid(id)), IGH_Component)
    Assert.NotNull(component)
    document.AddObject(component, False)
    For i As Integer = 0 To inputs.Length - 1
      If inputs(i) Is Nothing Then Continue For
      Dim source As New Parameters.Param_GenericObject()
      source.SetPersistentData(If(TypeOf inputs(i) Is Object(), DirectCast(inputs(i), Object()), New Object() {inputs(i)}))
      document.AddObject(source, False)
      component.Params.Input(i).AddSource(source)
    Next
    Return component
  End Function

  Private Shared Function Solve(ByVal id As String, ParamArray inputs As Object()) As IGH_Component
    Dim document As New GH_Document() With {.Enabled = True}
    Dim component As IGH_Component = Place(id, document, inputs)
    document.NewSolution(False)
    Return component
  End Function

  Private Shared Function Values(ByVal component As IGH_Component, ByVal output As Integer) As List(Of Object)
    Return component.Params.Output(output).VolatileData.AllData(True).Select(Function(g As IGH_Goo) g.ScriptVariable()).ToList()
  End Function

  Private Shared Function Messages(ByVal component As IGH_Component, ByVal level As GH_RuntimeMessageLevel) As String
    Return String.Join("|", component.RuntimeMessages(level))
  End Function

  Private Shared Function BoxBrep() As GH_Brep
    Return New GH_Brep(Brep.CreateFromBox(New Box(Plane.WorldXY, New Interval(0, 2), New Interval(0, 3), New Interval(0, 4))))
  End Function

  Private Shared Function Pt(ByVal x As Double, ByVal y As Double, ByVal z As Double) As GH_Point
    Return New GH_Point(New Point3d(x, y, z))
  End Function

  <Fact>
  Public Sub PrimitivesAreBuiltFromTheirInputs()
    ' Box 2Pt with the corners given in reverse order still gives the 2 x 3 x 4 box.
    Dim box As Box = CType(Values(Solve("{2A43EF96-8F87-4892-8B94-237A47E8D3CF}", Pt(2, 3, 4), Pt(0, 0, 0)), 0).Single(), Box)
    Assert.Equal(24.0, box.Volume, 9)
    Assert.Equal(0.0, box.X.Min, 9) : Assert.Equal(3.0, box.Y.Max, 9)
    ' So does the obsolete Box 2Pt that older documents hold, its sides running from the lower corner.
    Dim obsolete As Box = CType(Values(Solve("{9AEF6EB4-98C3-4b0e-B875-1A7CB1BB1038}", Pt(2, 3, 4), Pt(0, 0, 0)), 0).Single(), Box)
    Assert.Equal(24.0, obsolete.Volume, 9)
    Assert.Equal(0.0, obsolete.X.T0, 9) : Assert.Equal(3.0, obsolete.Y.T1, 9)
    ' Plane Srf of 5 x 2 gives an area of 10; a zero size warns and gives nothing.
    Dim plane As New GH_Plane(Rhino.Geometry.Plane.WorldXY)
    Dim srf As IGH_Component = Solve("{439A55A5-2F9E-4f66-9DE2-32F24FEC2EF5}", plane, New GH_Interval(New Interval(0, 5)), New GH_Interval(New Interval(0, 2)))
    Dim surface As Brep = CType(Values(srf, 0).Single(), Brep)
    Assert.Equal(10.0, AreaMassProperties.Compute(surface).Area, 9)
    Dim flat As IGH_Component = Solve("{439A55A5-2F9E-4f66-9DE2-32F24FEC2EF5}", plane, New GH_Interval(New Interval(3, 3)), New GH_Interval(New Interval(0, 2)))
    Assert.Empty(Values(flat, 0))
    Assert.Contains("zero dimensions", Messages(flat, GH_RuntimeMessageLevel.Warning))
  End Sub

  <Fact>
  Public Sub SphereCylinderAndConeGiveSurfacesOfRevolutionMeasuredOnTheSurface()
    ' Each surface goes into an Area component: the sphere of radius 2 has 16 pi, the side of the
    ' cylinder of radius 1 and length 3 has 6 pi, the side of the cone of radius 3 and length 4 has 15 pi.
    Dim document As New GH_Document() With {.Enabled = True}
    Dim shapes As IGH_Component() = {
      Place("{DABC854D-F50E-408a-B001-D043C7DE151D}", document, Nothing, New GH_Number(2)),
      Place("{0373008A-80EE-45be-887D-AB5A244AFC29}", document, Nothing, New GH_Number(1), New GH_Number(3)),
      Place("{03E331ED-C4D1-4a23-AFA2-F57B87D2043C}", document, Nothing, New GH_Number(3), New GH_Number(4))}
    Dim areas As New List(Of IGH_Component)
    For Each shape As IGH_Component In shapes
      Dim area As IGH_Component = Place("{2E205F24-9279-47b2-B414-D06DCD0B21A7}", document)
      area.Params.Input(0).AddSource(shape.Params.Output(0))
      areas.Add(area)
    Next
    document.NewSolution(False)
    For Each shape As IGH_Component In shapes
      Assert.Empty(shape.RuntimeMessages(GH_RuntimeMessageLevel.Error))
    Next
    Assert.Equal(16 * Math.PI, CDbl(Values(areas(0), 0).Single()), 4)
    Assert.Equal(6 * Math.PI, CDbl(Values(areas(1), 0).Single()), 4)
    Assert.Equal(15 * Math.PI, CDbl(Values(areas(2), 0).Single()), 4)
  End Sub

  <Fact>
  Public Sub BoundingBoxHoldsTheWholeSphere()
    ' The sphere of radius 2 about (1, 0, 0) fills the box from (-1, -2, -2) to (3, 2, 2).
    Dim document As New GH_Document() With {.Enabled = True}
    Dim sphere As IGH_Component = Place("{DABC854D-F50E-408a-B001-D043C7DE151D}", document, New GH_Plane(New Plane(New Point3d(1, 0, 0), Vector3d.ZAxis)), New GH_Number(2))
    Dim bbox As IGH_Component = Place("{0BB3D234-9097-45db-9998-621639C87D3B}", document)
    bbox.Params.Input(0).AddSource(sphere.Params.Output(0))
    document.NewSolution(False)
    Dim box As Box = CType(Values(bbox, 0).Single(), Box)
    Assert.True(box.PointAt(0, 0, 0).DistanceTo(New Point3d(-1, -2, -2)) < 0.000001, box.PointAt(0, 0, 0).ToString())
    Assert.True(box.PointAt(1, 1, 1).DistanceTo(New Point3d(3, 2, 2)) < 0.000001, box.PointAt(1, 1, 1).ToString())
  End Sub

  <Fact>
  Public Sub VolumeOfASavedDocumentMeasuresASphereAndACappedCylinderOnTheirSurfaces()
    ' The sphere of radius 2 holds 32 pi / 3; the cylinder of radius 1 and length 3, its ends capped by Cap
    ' Holes, holds 3 pi with its centroid halfway up. The document is saved and opened again, as a user does.
    Dim document As New GH_Document()
    Dim sphere As IGH_Component = Place("{DABC854D-F50E-408a-B001-D043C7DE151D}", document, Nothing, New GH_Number(2))
    Dim cylinder As IGH_Component = Place("{0373008A-80EE-45be-887D-AB5A244AFC29}", document, Nothing, New GH_Number(1), New GH_Number(3))
    Dim cap As IGH_Component = Place("{B648D933-DDEA-4e75-834C-8F6F3793E311}", document)
    cap.Params.Input(0).AddSource(cylinder.Params.Output(0))
    Dim volumes As New List(Of IGH_Component)
    For Each solid As IGH_Component In {sphere, cap}
      Dim volume As IGH_Component = Place("{224F7648-5956-4b26-80D9-8D771F3DFD5D}", document)
      volume.Params.Input(0).AddSource(solid.Params.Output(0))
      volumes.Add(volume)
    Next
    Dim file As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "volumes_" & Guid.NewGuid().ToString("N") & ".ghx")
    Try
      Assert.True(New GH_DocumentIO(document).Save(file))
      Dim io As New GH_DocumentIO()
      Assert.True(io.Open(file))
      io.Document.Enabled = True
      io.Document.NewSolution(False)
      Dim opened As IGH_Component() = volumes.Select(Function(v) DirectCast(io.Document.FindObject(v.InstanceGuid, True), IGH_Component)).ToArray()
      For Each volume As IGH_Component In opened
        Assert.Equal("", Messages(volume, GH_RuntimeMessageLevel.Error) & Messages(volume, GH_RuntimeMessageLevel.Warning))
      Next
      Assert.Equal(32 * Math.PI / 3, CDbl(Values(opened(0), 0).Single()), 4)
      Assert.Equal(3 * Math.PI, CDbl(Values(opened(1), 0).Single()), 4)
      Assert.Equal(1.5, CType(Values(opened(1), 1).Single(), Point3d).Z, 4)
    Finally
      System.IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub AnalysisMeasuresBrepsAndRejectsOpenCurves()
    ' Area and volume of the 2 x 3 x 4 box brep, with their centroids in the middle of the box.
    Dim area As IGH_Component = Solve("{2E205F24-9279-47b2-B414-D06DCD0B21A7}", BoxBrep())
    Assert.Equal(52.0, CDbl(Values(area, 0).Single()), 9)
    Assert.Equal(New Point3d(1, 1.5, 2), CType(Values(area, 1).Single(), Point3d))
    Dim volume As IGH_Component = Solve("{224F7648-5956-4b26-80D9-8D771F3DFD5D}", BoxBrep())
    Assert.Equal(24.0, CDbl(Values(volume, 0).Single()), 9)
    Assert.Empty(volume.RuntimeMessages(GH_RuntimeMessageLevel.Warning))
    ' One face alone is open: a volume with a warning.
    Dim face As New GH_Brep(Brep.CreateFromCornerPoints(New Point3d(0, 0, 0), New Point3d(1, 0, 0), New Point3d(1, 1, 0), New Point3d(0, 1, 0), 0.001))
    Assert.Contains("not closed", Messages(Solve("{224F7648-5956-4b26-80D9-8D771F3DFD5D}", face), GH_RuntimeMessageLevel.Warning))
    ' An open curve has no area: an error and no output.
    Dim open As IGH_Component = Solve("{2E205F24-9279-47b2-B414-D06DCD0B21A7}", New GH_Curve(New LineCurve(New Point3d(0, 0, 0), New Point3d(4, 0, 0))))
    Assert.Empty(Values(open, 0))
    Assert.Contains("must be closed", Messages(open, GH_RuntimeMessageLevel.Error))
  End Sub

  <Fact>
  Public Sub SurfaceBoundariesJoinTheNakedEdges()
    ' Two faces sharing one edge: the six naked edges join into one closed loop of length 2+1+2+1.
    Dim a As Brep = Brep.CreateFromCornerPoints(New Point3d(0, 0, 0), New Point3d(1, 0, 0), New Point3d(1, 1, 0), New Point3d(0, 1, 0), 0.001)
    Dim b As Brep = Brep.CreateFromCornerPoints(New Point3d(1, 0, 0), New Point3d(2, 0, 0), New Point3d(2, 1, 0), New Point3d(1, 1, 0), 0.001)
    Dim joined As Brep = Brep.JoinBreps(New Brep() {a, b}, 0.001)(0)
    Dim loops As List(Of Object) = Values(Solve("{BB0C1104-CBCA-4952-A9D4-D28453A2941F}", New GH_Brep(joined)), 0)
    Dim boundary As Curve = CType(loops.Single(), Curve)
    Assert.True(boundary.IsClosed)
    Assert.Equal(6.0, boundary.GetLength(), 9)
  End Sub

  <Fact>
  Public Sub MeshesAreMadeFromBrepFacesAndTakenApart()
    ' Simple Mesh gives one quad per box face; Deconstruct and Face Vertices read it back.
    Dim document As New GH_Document() With {.Enabled = True}
    Dim simple As IGH_Component = Place("{C3F9CEA5-6FD4-4db5-959B-08CD08ED9FE1}", document, BoxBrep())
    Dim parts As IGH_Component = Place("{BA2D8F57-0738-42b4-B5A5-FE4D853517EB}", document)
    parts.Params.Input(0).AddSource(simple.Params.Output(0))
    Dim corners As IGH_Component = Place("{AAB142B1-B870-46de-8E86-654C9A554D90}", document)
    corners.Params.Input(0).AddSource(parts.Params.Output(1))
    document.NewSolution(False)
    Assert.Equal(24, Values(parts, 0).Count)
    Assert.Equal(6, Values(parts, 1).Count)
    Assert.Equal(New Object() {4}, Values(corners, 0).Skip(1).Take(1).ToArray())
    ' A face with five corners keeps its four sharpest: one quad and no error.
    Dim pentagon As Brep = Brep.CreatePlanarBreps(New PolylineCurve(New Point3d() {New Point3d(0, 0, 0), New Point3d(2, 0, 0), New Point3d(3, 1, 0), New Point3d(1, 3, 0), New Point3d(-1, 1, 0), New Point3d(0, 0, 0)}), 0.001)(0)
    Dim five As IGH_Component = Solve("{C3F9CEA5-6FD4-4db5-959B-08CD08ED9FE1}", New GH_Brep(pentagon))
    Assert.Empty(five.RuntimeMessages(GH_RuntimeMessageLevel.Error))
    Dim quad As Mesh = CType(Values(five, 0).Single(), Mesh)
    Assert.Equal(1, quad.Faces.Count)
    Assert.Equal(4, quad.Vertices.Count)
  End Sub

  <Fact>
  Public Sub CustomMeshSettingsReachAMeshComponent()
    ' Custom Mesh Settings with Stitch off and a 90 degree Max Angle, wired into the Settings input
    ' of a mesh component (ShrinkWrap, from the curve library) that wraps four points.
    Dim document As New GH_Document() With {.Enabled = True}
    Dim custom As IGH_Component = Place("{4A0180E5-D8F9-46e7-BD34-CED804601462}", document, New GH_Boolean(False), Nothing, Nothing, Nothing, Nothing, Nothing, New GH_Number(0.5), New GH_Number(90.0))
    Dim wrap As IGH_Component = Place("{af684a85-eb3c-4d62-8931-cc2820855100}", document, CObj(New Object() {Pt(0, 0, 0), Pt(2, 0, 0), Pt(0, 2, 0), Pt(0, 0, 2)}))
    Dim target As IGH_Param = wrap.Params.Input(7)
    target.AddSource(custom.Params.Output(0))
    document.NewSolution(False)
    Dim settings As MeshingParameters = DirectCast(target.VolatileData.AllData(True).Single(), Grasshopper.Rhinoceros.ModelMeshingParameters).ToMeshingParameters(Nothing)
    Assert.True(settings.JaggedSeams)
    Assert.Equal(Math.PI / 2, settings.GridAngle, 9)
    Assert.Equal(0.5, settings.Tolerance, 9)
    Assert.Equal(0.0, settings.RelativeTolerance, 9)
    Assert.Equal(400, settings.GridMaxCount)
    Assert.Equal(4, DirectCast(Values(wrap, 0).Single(), Mesh).Vertices.Count)
  End Sub

  <Fact>
  Public Sub BoundingBoxFollowsItsUnionOption()
    ' Two points: per object, two boxes; after the menu's Union Box, one box around both.
    Dim document As New GH_Document() With {.Enabled = True}
    Dim bbox As IGH_Component = Place("{0BB3D234-9097-45db-9998-621639C87D3B}", document, CObj(New Object() {Pt(0, 0, 0), Pt(2, 1, 5)}))
    document.NewSolution(False)
    Assert.Equal(2, Values(bbox, 0).Count)
    Dim menu As New ContextMenuStrip()
    bbox.AppendMenuItems(menu)
    Dim union As ToolStripMenuItem = menu.Items.OfType(Of ToolStripMenuItem)().First(Function(m) m.Text = "Union Box")
    Assert.False(union.Checked)
    union.PerformClick()
    Assert.Equal("Union Box", bbox.Message)
    Assert.Equal(GH_ParamAccess.item, bbox.Params.Output(0).Access)
    Dim box As Box = CType(Values(bbox, 0).Single(), Box)
    Assert.Equal(New Point3d(2, 1, 5), box.PointAt(1, 1, 1))
    ' The option is saved with the component and read back into a new one.
    Dim archive As New GH_IO.Serialization.GH_Archive()
    archive.AppendObject(bbox, "bbox")
    Dim copy As IGH_Component = TryCast(Grasshopper.Instances.ComponentServer.EmitObject(bbox.ComponentGuid), IGH_Component)
    archive.ExtractObject(copy, "bbox")
    Assert.Equal("Union Box", copy.Message)
  End Sub

  <Fact>
  Public Sub IsotrimOfASingularDomainIsRefused()
    Dim srf As New GH_Surface(New PlaneSurface(Plane.WorldXY, New Interval(0, 4), New Interval(0, 4)))
    Dim half As IGH_Component = Solve("{6A9CCAAB-1B03-484e-BBDA-BE9C81584A66}", srf, New GH_Interval2D(New UVInterval(New Interval(0, 2), New Interval(0, 4))))
    Assert.Equal(8.0, AreaMassProperties.Compute(CType(Values(half, 0).Single(), Brep)).Area, 9)
    ' A U-domain wholly beyond the surface collapses onto its edge.
    Dim beyond As IGH_Component = Solve("{6A9CCAAB-1B03-484e-BBDA-BE9C81584A66}", srf, New GH_Interval2D(New UVInterval(New Interval(5, 6), New Interval(0, 4))))
    Assert.Empty(Values(beyond, 0))
    Assert.Contains("U-domain is singular", Messages(beyond, GH_RuntimeMessageLevel.Remark))
  End Sub

  <Fact>
  Public Sub PlanarSurfaceAndCapHolesCloseOutlines()
    ' Planar Srf (freeform) fills a closed 2 x 3 rectangle.
    Dim rect As New GH_Curve(New PolylineCurve(New Point3d() {New Point3d(0, 0, 0), New Point3d(2, 0, 0), New Point3d(2, 3, 0), New Point3d(0, 3, 0), New Point3d(0, 0, 0)}))
    Dim planar As IGH_Component = Solve("{D51E9B65-AA4E-4fd6-976C-CEF35D421D05}", rect)
    Assert.Equal(6.0, AreaMassProperties.Compute(CType(Values(planar, 0).Single(), Brep)).Area, 9)
    ' Cap Holes (solids) closes an open unit box into a solid of volume 1.
    Dim c As Func(Of Double, Double, Double, Point3d) = Function(x, y, z) New Point3d(x, y, z)
    Dim sides As Brep() = {
      Brep.CreateFromCornerPoints(c(0, 0, 0), c(0, 1, 0), c(1, 1, 0), c(1, 0, 0), 0.001),
      Brep.CreateFromCornerPoints(c(0, 0, 0), c(1, 0, 0), c(1, 0, 1), c(0, 0, 1), 0.001),
      Brep.CreateFromCornerPoints(c(1, 0, 0), c(1, 1, 0), c(1, 1, 1), c(1, 0, 1), 0.001),
      Brep.CreateFromCornerPoints(c(1, 1, 0), c(0, 1, 0), c(0, 1, 1), c(1, 1, 1), 0.001),
      Brep.CreateFromCornerPoints(c(0, 1, 0), c(0, 0, 0), c(0, 0, 1), c(0, 1, 1), 0.001)}
    Dim open As Brep = Brep.JoinBreps(sides, 0.001).Single()
    Assert.False(open.IsSolid)
    Dim capped As Brep = CType(Values(Solve("{B648D933-DDEA-4e75-834C-8F6F3793E311}", New GH_Brep(open)), 0).Single(), Brep)
    Assert.True(capped.IsSolid)
    Assert.Equal(1.0, capped.GetVolume(), 9)
    ' A twisted face has no planar hole to cap: an error and no output.
    Dim twisted As New GH_Brep(Brep.CreateFromCornerPoints(c(0, 0, 0), c(1, 0, 0), c(1, 1, 1), c(0, 1, 0), 0.001))
    Dim failed As IGH_Component = Solve("{B648D933-DDEA-4e75-834C-8F6F3793E311}", twisted)
    Assert.Empty(Values(failed, 0))
    Assert.Contains("Capping algorithm failed", Messages(failed, GH_RuntimeMessageLevel.Error))
  End Sub

  <Fact>
  Public Sub PlanarSurfaceFillsACircleOfASavedDocument()
    ' Planar Srf wired to the Circle component (radius 2 on World XY), saved and opened again, fills the disc.
    Dim document As New GH_Document()
    Dim circle As IGH_Component = Place("{807B86E3-BE8D-4970-92B5-F8CDCB45B06B}", document, New GH_Plane(Plane.WorldXY), New GH_Number(2.0))
    Dim planar As IGH_Component = Place("{D51E9B65-AA4E-4fd6-976C-CEF35D421D05}", document)
    planar.Params.Input(0).AddSource(circle.Params.Output(0))
    Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "planar_" & Guid.NewGuid().ToString("N") & ".gh")
    Try
      Assert.True(New GH_DocumentIO(document).Save(file))
      Dim opened As New GH_DocumentIO()
      Assert.True(opened.Open(file))
      opened.Document.Enabled = True
      opened.Document.NewSolution(False)
      Dim disc As Brep = CType(Values(CType(opened.Document.FindObject(planar.InstanceGuid, True), IGH_Component), 0).Single(), Brep)
      Assert.InRange(AreaMassProperties.Compute(disc).Area, 4 * Math.PI - 0.05, 4 * Math.PI)
    Finally
      IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub FourPointSurfaceJoinsTheCornersInTheirOrder()
    ' Corners given round a 2 x 3 rectangle: the rulings join A with D and B with C (area 6, no
    ' twist), and the surface ends at C.
    Dim quad As IGH_Component = Solve("{C77A8B3B-C569-4d81-9B59-1C27299A1C45}", Pt(0, 0, 0), Pt(2, 0, 0), Pt(2, 3, 0), Pt(0, 3, 0))
    Dim surface As Brep = CType(Values(quad, 0).Single(), Brep)
    Assert.Equal(6.0, AreaMassProperties.Compute(surface).Area, 9)
    Assert.Equal(New Point3d(2, 3, 0), surface.GetBoundingBox(True).Max)
    ' Without the fourth corner: the triangle of the three.
    Dim triangle As Brep = CType(Values(Solve("{C77A8B3B-C569-4d81-9B59-1C27299A1C45}", Pt(0, 0, 0), Pt(2, 0, 0), Pt(2, 3, 0)), 0).Single(), Brep)
    Assert.Equal(3.0, AreaMassProperties.Compute(triangle).Area, 9)
  End Sub

  <Fact>
  Public Sub MeshSurfaceUVGivesOneQuadPerGridCell()
    ' A 4 x 2 plane surface with U Count 3 and V Count 2: 6 quads on a 4 x 3 grid of vertices.
    Dim srf As New GH_Surface(New PlaneSurface(Plane.WorldXY, New Interval(0, 4), New Interval(0, 2)))
    Dim mesh As Mesh = CType(Values(Solve("{58CF422F-19F7-42f7-9619-FC198C51C657}", srf, New GH_Integer(3), New GH_Integer(2)), 0).Single(), Mesh)
    Assert.Equal(6, mesh.Faces.Count)
    Assert.Equal(12, mesh.Vertices.Count)
    ' Vertices go row by row along V for each U step: the last one is the far corner.
    Assert.Equal(New Point3f(4, 2, 0), mesh.Vertices(11))
    ' Equalized spans on a flat surface give the same grid.
    Dim equal As Mesh = CType(Values(Solve("{58CF422F-19F7-42f7-9619-FC198C51C657}", srf, New GH_Integer(3), New GH_Integer(2), Nothing, New GH_Boolean(True)), 0).Single(), Mesh)
    Assert.Equal(6, equal.Faces.Count)
    Assert.Equal(4.0, equal.Vertices(11).X, 4) : Assert.Equal(2.0, equal.Vertices(11).Y, 4)
    ' A count below one gives no mesh.
    Assert.Empty(Values(Solve("{58CF422F-19F7-42f7-9619-FC198C51C657}", srf, New GH_Integer(0), New GH_Integer(2)), 0))
  End Sub

  <Fact>
  Public Sub SurfaceDomainGivesTheUAndVDomains()
    Dim srf As New GH_Surface(New PlaneSurface(Plane.WorldXY, New Interval(0, 4), New Interval(0, 2)))
    Dim domain As UVInterval = CType(Values(Solve("{304536C6-A5BE-46c3-8DFC-392382DD35D6}", srf), 0).Single(), UVInterval)
    Assert.Equal(New Interval(0, 4), domain.U)
    Assert.Equal(New Interval(0, 2), domain.V)
  End Sub

  <Fact>
  Public Sub SurfaceDomainReportsAReferencedSurfaceThatFailsToLoad()
    ' The surface refers to an object the host document (made after the definition, so the
    ' definition follows it) does not hold.
    Dim document As New GH_Document() With {.Enabled = True}
    Rhino.RhinoDoc.ActiveDoc = New Rhino.RhinoDoc()
    Dim component As IGH_Component = Place("{304536C6-A5BE-46c3-8DFC-392382DD35D6}", document, New GH_Surface(Guid.NewGuid()))
    document.NewSolution(False)
    Assert.Equal("Surface geometry failed to load", Messages(component, GH_RuntimeMessageLevel.Error))
    Assert.Empty(Values(component, 0))
  End Sub

  <Fact>
  Public Sub SurfaceValueRefusesManyFacesAndForgetsTheOldFace()
    Dim srf As New GH_Surface(New PlaneSurface(Plane.WorldXY, New Interval(0, 4), New Interval(0, 4)))
    Assert.True(srf.IsPointOnFace(3, 3))
    srf.Value = New PlaneSurface(Plane.WorldXY, New Interval(0, 2), New Interval(0, 2)).ToBrep()
    Assert.False(srf.IsPointOnFace(3, 3))
    ' A box has six faces: it is refused and the surface keeps its face.
    Dim face As Brep = srf.Value
    Assert.Throws(Of InvalidOperationException)(Sub() srf.Value = BoxBrep().Value)
    Assert.Same(face, srf.Value)
  End Sub

End Class
