Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Display.Params
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Drafting.Params
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Model.Params
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

''' <summary>
''' The model content of part 005 that the other host tests leave out: linetypes and display
''' modes, written into the host document from a solved param and read back from its objects.
''' </summary>
<Collection("Host document")>
Public Class RhinocerosModelTests

  ''' <summary>A fresh host document, made the active one (referenced data loads from it).</summary>
  Private Shared Function NewHostDocument() As RhinoDoc
    ' Each test builds its own host document, so tables and objects added in one test do not leak
    ' into the next one.
    Dim doc As New RhinoDoc()
    RhinoDoc.ActiveDoc = doc
    Return doc
  End Function

  <Fact>
  Public Sub UnnamedEarthLocationAndTextureMappingAreReadFromTheHost()
    Dim host As RhinoDoc = NewHostDocument()
    ' A latitude of 47.5 is written to the host's anchor and read back through the model wrapper's
    ' Latitude.
    host.EarthAnchorPoint = New EarthAnchorPoint() With {.EarthBasepointLatitude = 47.5, .EarthBasepointLongitude = -122.25}
    Dim location As New ModelEarthAnchorPoint(host.EarthAnchorPoint)
    Assert.Equal(47.5, location.Latitude.Value)
    ' This is a planar mapping over unit intervals on all three axes, and only its mapping type is
    ' checked after wrapping.
    Dim plane As Rhino.Render.TextureMapping = Rhino.Render.TextureMapping.CreatePlaneMapping(Rhino.Geometry.Plane.WorldXY, New Interval(0, 1), New Interval(0, 1), New Interval(0, 1))
    Dim mapping As New Grasshopper.Rhinoceros.Render.ModelTextureMapping(plane)
    Assert.Equal(Rhino.Render.TextureMappingType.PlaneMapping, mapping.ToAttributes().MappingType.Value)
  End Sub

  <Fact>
  Public Sub TextureMappingIsWrittenToAFileAndReadBack()
    Dim plane As Rhino.Render.TextureMapping = Rhino.Render.TextureMapping.CreatePlaneMapping(Rhino.Geometry.Plane.WorldXY, New Interval(0, 1), New Interval(0, 1), New Interval(0, 1))
    Dim chunk As New GH_IO.Serialization.GH_LooseChunk("Mapping")
    ' Write is reached through the GH_ISerializable interface and must report success into the
    ' chunk.
    Assert.True(DirectCast(New Grasshopper.Rhinoceros.Render.ModelTextureMapping(plane), GH_IO.GH_ISerializable).Write(chunk))
    ' An empty wrapper is filled from the chunk, and the plane mapping type surviving the round
    ' trip shows that the mapping itself was stored.
    Dim read As New Grasshopper.Rhinoceros.Render.ModelTextureMapping()
    Assert.True(DirectCast(read, GH_IO.GH_ISerializable).Read(chunk))
    Assert.Equal(Rhino.Render.TextureMappingType.PlaneMapping, read.ToAttributes().MappingType.Value)
  End Sub

  <Fact>
  Public Sub CustomUnitSystemKeepsItsNameInTheHostAndUnknownNamesDoNotCast()
    Dim host As RhinoDoc = NewHostDocument()
    ' The value is a custom unit system that carries its own name, Cubits, with 1.0 as its scale
    ' argument.
    Dim cubits As New ModelUnitSystem(New ModelUnitSystem.Value(UnitSystem.CustomUnitSystem, "Cubits", 1.0))
    ' The unit system is written into the host's model space.
    cubits.AdjustDocumentUnitSystem(host, ActiveSpace.ModelSpace)
    Dim name As String = Nothing, meters As Double
    ' GetCustomUnitSystem returns the stored name and length through its ByRef arguments and
    ' returns True when a custom system is set.
    Assert.True(host.GetCustomUnitSystem(True, name, meters))
    Assert.Equal("Cubits", name)
    ' A name that no unit system is known by casts to Nothing rather than becoming a new custom
    ' system.
    Assert.Null(ModelUnitSystem.Cast("Furlongs"))
  End Sub

  <Fact>
  Public Sub LinetypeIsBakedIntoTheHostTableAndReadBackFromAnObjectUsingIt()
    Dim host As RhinoDoc = NewHostDocument()
    Dim linetypes As New Param_ModelLinetype()
    ' The segments 2.0 and -1.0 give a drawn dash and a gap. The asserts below read segment 1 back
    ' as length 1.0 with solid False, so the negative sign became the gap flag.
    linetypes.PersistentData.Append(CType(New ModelLinetype.Attributes() With {.Path = "Rail", .Segments = {2.0, -1.0}}, ModelLinetype))
    Dim document As New GH_Document() With {.Enabled = True}
    document.AddObject(linetypes, False)
    ' The param is solved before baking, so BakeGeometry works on its solved values.
    document.NewSolution(False)

    Dim ids As New List(Of Guid)
    ' Baking puts the linetype into the host's linetype table, and the single reported id is that
    ' table entry's id.
    linetypes.BakeGeometry(host, host.CreateDefaultAttributes(), ids)
    Dim rail As Linetype = host.Linetypes.FindName("Rail")
    Assert.NotNull(rail)
    Assert.Equal(rail.Id, ids.Single())
    Dim length As Double, solid As Boolean
    Assert.Equal(2, rail.SegmentCount)
    ' GetSegment fills length and solid through ByRef arguments and returns True when the index is
    ' valid.
    Assert.True(rail.GetSegment(1, length, solid))
    Assert.Equal(1.0, length)
    Assert.False(solid)

    ' An object drawn with the linetype gives it back with its pattern.
    Dim id As Guid = host.Objects.AddLine(New Line(0, 0, 0, 4, 0, 0), New ObjectAttributes() With {.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject, .LinetypeIndex = rail.Index})
    Dim drafting As ObjectDrafting = New ModelObject(host.Objects.FindId(id)).Drafting
    Assert.Equal(ObjectLinetypeSource.LinetypeFromObject, drafting.Linetype.Value.Source)
    ' The name comes back through the object's drafting wrapper, not from the table entry.
    Assert.Equal("Rail", drafting.Linetype.Value.Linetype.Name.ToString())
    Assert.Equal({2.0, -1.0}, drafting.Linetype.Value.Linetype.Segments)
  End Sub

  <Fact>
  Public Sub BakingANamedConstructionPlaneAddsItToTheHostTable()
    Dim host As RhinoDoc = NewHostDocument()
    ' The plane WorldYZ is stored under the name Site.
    Dim named As ModelNamedConstructionPlane = New ModelNamedConstructionPlane.Attributes() With {.Path = "Site", .CPlane = New ModelConstructionPlane(Plane.WorldYZ)}
    Dim id As Guid
    ' Baking with attributes adds a new entry to the table, and True reports that it was accepted.
    Assert.True(DirectCast(named, IGH_BakeAwareData).BakeGeometry(host, host.CreateDefaultAttributes(), id))
    ' Find gives a negative index when no plane of that name exists, so a result of zero or more
    ' means the plane was added.
    Assert.True(host.NamedConstructionPlanes.Find("Site") >= 0)
  End Sub

  <Fact>
  Public Sub PurgingTrackingKeepsAViewWhoseTrackingMatchesItsViewport()
    Dim host As RhinoDoc = NewHostDocument()
    Dim viewport As Rhino.Display.RhinoViewport = host.Views.ActiveView.MainViewport
    ' A tracking string as a push leaves it: cache name, three unset numbers, then the viewport id.
    Dim tracking As String = $"Views{vbLf}{vbLf}{vbLf}{vbLf}{viewport.Id}{vbLf}"
    ' The string is stored on the viewport under the key that the enabler audits.
    viewport.SetUserString(".gh-tracking-key", tracking)
    ' Reading the view enabler registers it, as loading the plug-in does.
    Call GetType(ModelStandardViewport).GetField("SharedContentEnabler", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing)
    Dim enabler As Type = GetType(ModelStandardViewport).Assembly.GetType("Grasshopper.Rhinoceros.ModelContentEnabler")
    ' AuditTrackingInfo is invoked with the Purge value, which is parsed by name from the nested
    ' TrackingAction enum.
    enabler.GetMethod("AuditTrackingInfo").Invoke(Nothing, {host, [Enum].Parse(enabler.GetNestedType("TrackingAction"), "Purge")})
    ' The tracking string is left untouched because the viewport id inside it is the id of the
    ' viewport carrying it.
    Assert.Equal(tracking, viewport.GetUserString(".gh-tracking-key"))
  End Sub

  <Fact>
  Public Sub DraftingLinetypeScaleCastsToANumber()
    ' A line scale of 2.5 is the number the cast must produce.
    Dim drafting As New ObjectDrafting(New ObjectDrafting.Attributes() With {.LineScale = 2.5})
    Dim number As Grasshopper.Kernel.Types.GH_Number = Nothing
    ' CastTo fills the ByRef target and returns True when the conversion succeeds.
    Assert.True(drafting.CastTo(number))
    Assert.Equal(2.5, number.Value)
  End Sub

  <Fact>
  Public Sub DisplayModeOfABakedObjectIsFoundByNameOrAddedAsACopyOfShaded()
    Dim host As RhinoDoc = NewHostDocument()
    Dim modes As New Param_ModelDisplayMode()
    ' The plain name "Shaded" is converted to a display mode through CType.
    modes.PersistentData.Append(CType("Shaded", ModelDisplayMode))
    ' A mode by a name that no installed mode has.
    modes.PersistentData.Append(CType(New ModelDisplayMode.Attributes() With {.Path = "Presentation " & Guid.NewGuid().ToString("N")}, ModelDisplayMode))
    Dim document As New GH_Document() With {.Enabled = True}
    document.AddObject(modes, False)
    document.NewSolution(False)

    ' The two solved modes come back in the order they were appended: Shaded first, then the
    ' unknown name.
    Dim solved As ModelDisplayMode() = modes.VolatileData.AllData(True).Cast(Of ModelDisplayMode)().ToArray()
    Dim modeIds As New List(Of Guid)
    For Each mode As ModelDisplayMode In solved
      ' A point object is created only to obtain editable attributes. Each mode is baked onto its
      ' own new object.
      Dim edit As ModelObject.Attributes = New ModelObject(host, host.CreateDefaultAttributes(), New Point(New Point3d(1, 2, 3))).ToAttributes()
      edit.Display = New ObjectDisplay.Attributes() With {.Mode = mode}
      Dim id As Guid
      Assert.True(DirectCast(CType(edit, ModelObject), IGH_BakeAwareData).BakeGeometry(host, host.CreateDefaultAttributes(), id))
      Dim attributes As ObjectAttributes = host.Objects.FindId(id).Attributes
      ' The mode id is taken from the override stored for Guid.Empty and kept in the same order as
      ' solved.
      modeIds.Add(attributes.GetDisplayModeOverride(Guid.Empty))
      ' Read back, the object tells its display mode.
      Assert.Equal(modeIds.Last(), CType(New ModelObject(host.Objects.FindId(id)).Display.Mode.Id, Guid))
    Next

    ' The name Shaded resolved to the built-in shaded mode's id rather than to a new mode.
    Assert.Equal(Rhino.Display.DisplayModeDescription.ShadedId, modeIds(0))
    ' The unknown name produced a newly added mode, which the Finally deletes so that it does not
    ' outlive the test.
    Dim added As Rhino.Display.DisplayModeDescription = Rhino.Display.DisplayModeDescription.GetDisplayMode(modeIds(1))
    Try
      ' The added mode takes the path as its English name and copies its shading setting from
      ' Shaded.
      Assert.Equal(solved(1).Path.ToString(), added.EnglishName)
      Assert.Equal(Rhino.Display.DisplayModeDescription.GetDisplayMode(Rhino.Display.DisplayModeDescription.ShadedId).DisplayAttributes.ShadingEnabled, added.DisplayAttributes.ShadingEnabled)
    Finally
      Rhino.Display.DisplayModeDescription.DeleteDiplayMode(added.Id)
    End Try
  End Sub

  <Fact>
  Public Sub GradientPresetWithAJumpGivesTwoStopsInOrder()
    Dim gradient As New Grasshopper.GUI.Gradient.GH_Gradient()
    ' A single grip at 0.5 has a different colour on each side, which makes a jump in the
    ' gradient.
    gradient.AddGrip(New Grasshopper.GUI.Gradient.GH_Grip(0.5, System.Drawing.Color.Red, System.Drawing.Color.Blue))
    Dim stops As New Param_DisplayColorStop()
    ' The preset is loaded as if its menu item were pressed.
    Dim flags As System.Reflection.BindingFlags = System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic
    ' The handler is given a menu item that carries the gradient, together with a single left
    ' click.
    GetType(Param_DisplayColorStop).GetMethod("Menu_SetPresetClicked", flags).Invoke(stops, {New Grasshopper.GUI.GH_GradientMenuItem() With {.Gradient = gradient}, New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 1, 0, 0, 0)})

    Dim positions As Double() = stops.PersistentData.AllData(True).Cast(Of DisplayColorStop)().Select(Function(x) x.Value.Position).ToArray()
    ' The jump grip becomes two stops, and the second stop lies after the first.
    Assert.Equal(2, positions.Length)
    Assert.True(positions(1) > positions(0))
  End Sub

  <Fact>
  Public Sub ModelObjectsWithoutGeometryCompareByTheirAttributes()
    Dim label As New ModelObject.Attributes() With {.Path = "Label"}
    ' Two distinct instances with the same path and no geometry compare equal.
    Assert.True(label.Equals(New ModelObject.Attributes() With {.Path = "Label"}))
  End Sub

  <Fact>
  Public Sub CancellingTheManualEarthLocationPromptKeepsTheStoredAnchor()
    NewHostDocument()
    Dim anchors As New Param_EarthAnchorPoint()
    ' The stored anchor is at latitude 47.5 before the prompt opens.
    anchors.PersistentData.Append(New ModelEarthAnchorPoint(New EarthAnchorPoint() With {.EarthBasepointLatitude = 47.5, .EarthBasepointLongitude = -122.25}))
    Dim document As New GH_Document() With {.Enabled = True}
    document.AddObject(anchors, False)
    ' Nothing is typed at the prompt, so it is cancelled.
    KernelJobsHostTests.Click(anchors, "Set Earth coordinates manually")
    ' After the cancel, the single stored anchor still has its latitude of 47.5.
    Assert.Equal(47.5, anchors.PersistentData.Single().Latitude.Value)
  End Sub

  <Fact>
  Public Sub TextureSlotReadsTheSlotAmountAsAFraction()
    Dim material As Rhino.Render.RenderContent = Rhino.Render.RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.BasicMaterialType)
    ' An amount of 50 is set on the material's bitmap slot.
    material.SetChildSlotAmount("bitmap-texture", 50.0, Rhino.Render.RenderContent.ChangeContexts.Program)
    ' The amount of 50 reads back as 0.5, compared to six decimal places.
    Assert.Equal(0.5, New Grasshopper.Rhinoceros.Render.ModelTextureSlot(material, "bitmap-texture").Amount.Value, 6)
  End Sub

  <Fact>
  Public Sub SetTexturesListsEachTextureOfAMaterialOnce()
    Dim host As RhinoDoc = NewHostDocument()
    Dim material As Rhino.Render.RenderContent = Rhino.Render.RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.BasicMaterialType)
    ' Each of the three slots gets a distinct texture named after the slot.
    For Each slot As String In {"bitmap-texture", "bump-texture", "transparency-texture"}
      Dim texture As Rhino.Render.RenderContent = Rhino.Render.RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.SimpleBitmapTextureType)
      texture.Name = slot
      material.SetChild(texture, slot)
    Next
    ' Adding the material makes its three child textures part of the host document.
    host.RenderMaterials.Add(DirectCast(material, Rhino.Render.RenderMaterial))
    Dim param As New Grasshopper.Rhinoceros.Render.Params.Param_ModelRenderTexture()
    Dim document As New GH_Document()
    document.AddObject(param, False)
    Using menu As New System.Windows.Forms.ContextMenuStrip()
      param.AppendMenuItems(menu)
      Dim item = menu.Items.OfType(Of System.Windows.Forms.ToolStripMenuItem)().Single(Function(i) i.Text = "Set Textures")
      Dim picker = item.DropDownItems.OfType(Of System.Windows.Forms.ToolStripControlHost)().Select(Function(h) h.Control).OfType(Of System.Windows.Forms.ListBox)().Single()
      ' Unset, then the three textures.
      Assert.Equal(4, picker.Items.Count)
    End Using
  End Sub

  <Fact>
  Public Sub AmbientLightCastsToASkylight()
    ' A disabled ambient light is the source for the cast.
    Dim ambient As New Light() With {.LightStyle = LightStyle.Ambient, .IsEnabled = False}
    Dim skylight = Grasshopper.Rhinoceros.Render.ModelRenderSkylight.Cast(New Grasshopper.Kernel.Types.GH_Light(ambient))
    Assert.NotNull(skylight)
    ' The cast keeps the light's disabled state.
    Assert.False(skylight.Enabled.Value)
  End Sub

  <Fact>
  Public Sub BlockDefinitionWithAMissingObjectTakesTheBoxOfTheOthers()
    Dim host As RhinoDoc = NewHostDocument()
    Dim dot As New ModelObject(host, host.CreateDefaultAttributes(), New Point(New Point3d(5, 5, 5)))
    ' One of the two objects is Nothing, so the box comes only from the point at (5,5,5). Its Min
    ' and Max are therefore both that point.
    Dim block As ModelInstanceDefinition = CType(New ModelInstanceDefinition.Attributes() With {.Path = "Block", .Objects = {dot, Nothing}}, ModelInstanceDefinition)
    Assert.Equal(New Point3d(5, 5, 5), block.GetBoundingBox(Transform.Identity).Min)
    Assert.Equal(New Point3d(5, 5, 5), block.BoundingBox.Max)
  End Sub

  <Fact>
  Public Sub PushingAHatchWhosePatternWasDeletedRestoresThePattern()
    Dim host As RhinoDoc = NewHostDocument()
    ' The pattern index is kept so it can be compared after the pattern is restored.
    Dim index As Integer = host.HatchPatterns.Add(New HatchPattern() With {.Name = "Stripes"})
    Dim outline As New PolylineCurve({New Point3d(0, 0, 0), New Point3d(2, 0, 0), New Point3d(2, 2, 0), New Point3d(0, 0, 0)})
    Dim hatched As New ModelObject(host, host.CreateDefaultAttributes(), Hatch.Create(outline, index, 0, 1, 0.001)(0))
    ' The pattern is deleted after the hatch has already been built with its index.
    host.HatchPatterns.Delete(index, True)

    ' Pushed without attributes, the hatch finds its pattern by id and brings it back.
    Dim id As Guid
    Assert.True(DirectCast(hatched, IGH_BakeAwareData).BakeGeometry(host, Nothing, id))
    ' The pattern is restored under its name at the same index it had before.
    Assert.Equal(index, host.HatchPatterns.FindName("Stripes").Index)
  End Sub

  <Fact>
  Public Sub PushingAHatchWithAnUnnamedPatternOfAKnownIdRewritesThatPattern()
    Dim host As RhinoDoc = NewHostDocument()
    Dim index As Integer = host.HatchPatterns.Add(New HatchPattern() With {.Name = "Stripes"})
    ' The pattern is known only by its id: no name, and lines of its own.
    Dim edit As ModelHatchPattern.Attributes = CType(host.HatchPatterns(index), ModelHatchPattern).ToAttributes()
    edit.Path = Nothing
    ' A single line with segments 1.0 and -0.5 gives a line-based fill.
    edit.Lines = {CType(New ModelHatchLine.Attributes() With {.Segments = {1.0, -0.5}}, ModelHatchLine)}
    Dim outline As New PolylineCurve({New Point3d(0, 0, 0), New Point3d(2, 0, 0), New Point3d(2, 2, 0), New Point3d(0, 0, 0)})
    ' The hatch is cast together with these pattern attributes, so the push carries the edited
    ' lines.
    Dim hatched As ModelObject = ModelObject.Cast(New Grasshopper.Kernel.Types.GH_Hatch(Hatch.Create(outline, index, 0, 1, 0.001)(0), edit))

    Dim id As Guid
    Assert.True(DirectCast(hatched, IGH_BakeAwareData).BakeGeometry(host, Nothing, id))
    ' The existing name Stripes is kept even though the attributes had none, while the fill type
    ' is rewritten to Lines.
    Assert.Equal("Stripes", host.HatchPatterns(index).Name)
    Assert.Equal(HatchPatternFillType.Lines, host.HatchPatterns(index).FillType)
  End Sub

End Class
