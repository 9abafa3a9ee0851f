Imports System.Drawing
Imports System.IO
Imports Grasshopper.GUI
Imports Grasshopper.GUI.MRU
Imports Grasshopper.Kernel

''' <summary>The editor's GUI pieces of part 005 that work without a window on screen.</summary>
Public Class GrasshopperGuiTests

  ''' <summary>
  ''' A second save of the same path, differing only in case, replaces the existing record rather
  ''' than adding one. The replaced record moves to the end of the list and keeps the spelling and
  ''' timestamp of that latest save. The second server, on the same file, can only see this through
  ''' what WriteList stored.
  ''' </summary>
  <Fact>
  Public Sub RecentFilesKeepOneRecordPerPathAndReadBackFromTheirFile()
    ' A fresh temporary name on each run keeps repeated or parallel runs from reading one
    ' another's list, and the Finally block removes it.
    Dim file As String = Path.Combine(Path.GetTempPath(), "mru_" & Guid.NewGuid().ToString("N") & ".txt")
    Try
      Dim mru As New GH_MRU_Server(file)
      mru.AppendRecentFileRecord(New DateTime(2020, 1, 1), "/a/first.gh")
      mru.AppendRecentFileRecord(New DateTime(2021, 1, 1), "/a/second.gh")
      ' Saving the first file again replaces its record (paths compare without case) and makes it newest.
      mru.AppendRecentFileRecord(New DateTime(2022, 1, 1), "/A/FIRST.gh")
      ' Three appends name only two distinct paths, so the case-insensitive match must replace
      ' rather than add. That gives 2 records, not 3.
      Assert.Equal(2, mru.RecordCount)
      mru.WriteList()

      ' This instance shares no memory with the first, so the records it holds can only have come
      ' from the file.
      Dim again As New GH_MRU_Server(file)
      ' The list reads oldest to newest: second.gh stays first, and the re-saved record comes last
      ' with the upper-case spelling it was given last.
      Assert.Equal({"/a/second.gh", "/A/FIRST.gh"}, again.Records.Select(Function(r) r.FilePath).ToArray())
      ' Index 1 is the replaced record. Finding the third timestamp there shows the date was
      ' replaced along with the path.
      Assert.Equal(New DateTime(2022, 1, 1), again.Records(1).FileDate)
    Finally
      If IO.File.Exists(file) Then IO.File.Delete(file)
    End Try
  End Sub

  ''' <summary>
  ''' The font is written and read back through the picker's own state. Family name, point size and
  ''' bold style must all survive that round trip.
  ''' </summary>
  <Fact>
  Public Sub FontPickerGivesBackTheFontItWasSetTo()
    ' The system default family is used because it is sure to be installed wherever the test runs.
    Dim family As FontFamily = SystemFonts.DefaultFont.FontFamily
    Using picker As New GH_FontPicker()
      picker.SelectedFont = New Font(family, 13.0F, FontStyle.Bold)
      Dim font As Font = picker.SelectedFont
      Assert.Equal(family.Name, font.FontFamily.Name)
      ' The font was built with no unit argument, which means points. So SizeInPoints must give
      ' back exactly 13.
      Assert.Equal(13.0F, font.SizeInPoints)
      Assert.True(font.Bold)
    End Using
  End Sub

  ''' <summary>
  ''' The settings folder is pointed at a throwaway folder so the dialog's presets never reach the
  ''' real settings. The old folder is put back in Finally.
  ''' </summary>
  <Fact>
  Public Sub PreviewColourPresetsReachTheMaterialSettings()
    Dim folder As String = Path.Combine(Path.GetTempPath(), "ghsettings_" & Guid.NewGuid().ToString("N"))
    ' SettingsFolder is shared by every settings table in the process. Without the restore, later
    ' tests would read and write in a folder that has been deleted.
    Dim oldFolder As String = GH_SettingsServer.SettingsFolder
    GH_SettingsServer.SettingsFolder = folder
    Try
      Using dialog As New GH_DocumentPreviewSettings()
        ' An empty store gives the default presets, and saving writes them all.
        dialog.LoadPresets()
        dialog.SavePresets()
      End Using
      ' A new table opened under "grasshopper_materials" sees only what SavePresets wrote. This
      ' also checks the table name the dialog saves under.
      Dim stored As New GH_SettingsServer("grasshopper_materials")
      ' Preset keys run from Preset_1 to Preset_28. White is used as the default because neither
      ' expected colour is white, so a missing key fails the comparison.
      Assert.Equal(28, stored.GetValue("Count", 0))
      Assert.Equal(Color.FromArgb(50, 50, 50).ToArgb(), stored.GetValue("Preset_1", Color.White).ToArgb())
      Assert.Equal(Color.FromArgb(100, 200, 255).ToArgb(), stored.GetValue("Preset_28", Color.White).ToArgb())
    Finally
      GH_SettingsServer.SettingsFolder = oldFolder
      If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Try
  End Sub

  <Fact>
  Public Sub ADigitPreviewDraggedPastZeroCommitsWithItsNewSign()
    ' Four digits with the point after two; dragging the units digit 0.7 up from -0.3 previews 1.3.
    Dim number As New Grasshopper.GUI.Base.GH_DigitNumber(4, 2)
    ' Value changes only when Round commits the offset assigned to digit 1. The assert checks that
    ' the committed number has turned positive, not just that its digits changed.
    number.Value = -0.3D
    number.AssignOffset(1, 0.7D)
    number.Round()
    Assert.Equal(1.3D, number.Value)
  End Sub

  ''' <summary>
  ''' Under de-DE the decimal separator is a comma. If the bound were formatted and parsed back with
  ''' the current culture, a different number would come out. Here the maximum must gain exactly one
  ''' step.
  ''' </summary>
  <Fact>
  Public Sub AFloatSliderWithEqualBoundsIsWidenedByOneStepUnderACommaCulture()
    ' Culture is per thread. It is saved so the Finally block can restore it for whatever runs
    ' next on this thread.
    Dim oldCulture = Threading.Thread.CurrentThread.CurrentCulture
    Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
    Try
      Dim slider As New Grasshopper.GUI.Base.GH_SliderBase() With {.DecimalPlaces = 3, .Minimum = 5D, .Maximum = 5D}
      slider.FixDomain()
      Assert.Equal(5D, slider.Minimum)
      ' Three decimal places make one step 0.001. The equal bounds 5 and 5 therefore become 5 and
      ' 5 + 0.001 = 5.001, and the minimum is left where it was.
      Assert.Equal(5.001D, slider.Maximum)
    Finally
      Threading.Thread.CurrentThread.CurrentCulture = oldCulture
    End Try
  End Sub

  <Fact>
  Public Sub AScrollBarStaysInsideARailShorterThanTheDisplay()
    ' A quarter of the content shows, so the bar is a quarter of the 80 pixel rail.
    Dim scroll As New Grasshopper.GUI.Base.GH_ScrollBarVerticalBase() With {.Display = 100, .Content = 400, .OffsetNormalised = 1}
    ' OffsetNormalised 1 puts the bar at the end of its travel. Its bottom must sit on the rail's
    ' bottom, 10 + 80 = 90, not at the display size of 100.
    Dim bar As RectangleF = scroll.ScrollBar(New RectangleF(0, 10, 12, 80))
    Assert.Equal(20.0F, bar.Height)
    Assert.Equal(90.0F, bar.Bottom)
  End Sub

  ''' <summary>
  ''' At origin (0,0) and zoom 1, the target (150,130) lies past the 100 by 100 region. The expected
  ''' point is the region's far corner minus the target: 100 − 150 = −50 and 100 − 130 = −30.
  ''' </summary>
  <Fact>
  Public Sub ANamedViewBringsATargetRightOfAndBelowTheRegionIntoIt()
    Dim viewport As New Grasshopper.GUI.Canvas.GH_Viewport(New Point(0, 0), 1.0F)
    Dim view As New Grasshopper.GUI.Canvas.GH_NamedView(viewport, New Rectangle(0, 0, 100, 100), New PointF(150, 130))
    Assert.Equal(New PointF(-50, -30), view.Point)
  End Sub

  ''' <summary>
  ''' The canvas point under the control's midpoint is recorded before zooming. After zooming, that
  ''' same point must project back onto the midpoint, so the zoom pivots on the centre.
  ''' </summary>
  <Fact>
  Public Sub ZoomingWithTargetAdjustmentKeepsTheControlCentreFixed()
    Dim viewport As New Grasshopper.GUI.Canvas.GH_Viewport(New Point(10, 10), 1.0F) With {.Size = New Size(500, 500)}
    ' The projection is computed after Size is set, so UnprojectPoint works from the new size and
    ' origin.
    viewport.ComputeProjection()
    Dim centre As PointF = viewport.UnprojectPoint(viewport.ControlMidPoint)
    ' The True index asks for the zoom with target adjustment that the test name refers to.
    viewport.Zoom(True) = 2.0F
    Assert.Equal(viewport.ControlMidPoint, viewport.ProjectPoint(centre))
  End Sub

  ''' <summary>
  ''' The form remembers the requested value separately from the shown one. A maximum below 8 shows
  ''' 4, and restoring the maximum brings 8 back instead of keeping 4.
  ''' </summary>
  <Fact>
  Public Sub KnobOptionsGiveBackTheValueOnceTheLimitIsWidenedAgain()
    Using form As New GH_ControlKnobOptionsForm()
      form.LimitValue = True
      form.MinimumValue = 0D
      form.MaximumValue = 10D
      ' The limit and the 0..10 bounds are set before Value, so 8 is in range when it is assigned.
      form.Value = 8D
      ' A lower maximum clamps the value shown; raising it again brings back the value asked for.
      form.MaximumValue = 4D
      Assert.Equal(4D, form.Value)
      form.MaximumValue = 10D
      Assert.Equal(8D, form.Value)
    End Using
  End Sub

  ''' <summary>
  ''' Three stops at 0, 0.5 and 1 over a 200 pixel wide rectangle. x = 100 is parameter 100 / 200 =
  ''' 0.5, so the press lands on the middle grip.
  ''' </summary>
  <Fact>
  Public Sub GradientGripDraggedOffAndBackStaysInTheGradient()
    Dim gradient As New Grasshopper.GUI.Gradient.GH_Gradient({0.0, 0.5, 1.0}, {Color.Red, Color.Lime, Color.Blue})
    Dim dest As New RectangleF(0, 0, 200, 20)
    ' The real cursor position is read here so the later move can be made relative to it.
    Dim start As Point = Windows.Forms.Cursor.Position
    Assert.True(gradient.MouseDown(dest, New PointF(100, 10)))
    ' The drag threshold is measured on the screen cursor.
    Windows.Forms.Cursor.Position = New Point(start.X + 20, start.Y)
    ' y = 200 is far below the 20 pixel high rectangle, so the grip counts as dragged off and is
    ' left out, giving 2 grips.
    gradient.MouseMove(dest, New PointF(100, 200))
    Assert.Equal(2, gradient.GripCount)
    ' Back inside at x = 150 the grip returns at 150 / 200 = 0.75. After the release the gradient
    ' again has 3 grips, with that one at index 1.
    gradient.MouseMove(dest, New PointF(150, 10))
    gradient.MouseUp(dest, New PointF(150, 10), False)
    Assert.Equal(3, gradient.GripCount)
    Assert.Equal(0.75, gradient(1).Parameter)
  End Sub

  ''' <summary>
  ''' Only the first batch of lines carries a version line. The header shows "Unspecified version",
  ''' so it follows the lines of the latest PopulateRelease call, not of earlier ones.
  ''' </summary>
  <Fact>
  Public Sub VersionHistoryReleaseShowsTheVersionOfItsOwnLines()
    Using release As New GH_VersionHistoryRelease()
      release.PopulateRelease({"Version 1.0", "  ● New thing"})
      release.PopulateRelease({"  ○ Fixed thing"})
      ' Find searches all nested controls by name. Single fails if the header is missing or
      ' appears twice.
      Dim header As Windows.Forms.Control = release.Controls.Find("VersionText", True).Single()
      Assert.Equal("Unspecified version", header.Text)
    End Using
  End Sub

  ''' <summary>
  ''' Flipping the check box through its Checked property is enough to raise the panel's change
  ''' event once and to copy the box's state into Parameters.
  ''' </summary>
  <Fact>
  Public Sub MeshingParametersPanelReportsAnEditedSetting()
    Using panel As New GH_MeshingParametersFrontEnd()
      ' Parameters are assigned before the handler is attached, so events raised while the
      ' controls are filled are not counted.
      panel.Parameters = New Rhino.Geometry.MeshingParameters()
      Dim raised As Integer = 0
      AddHandler panel.MeshingParametersChanged, Sub(sender, e) raised += 1
      Dim box As Windows.Forms.CheckBox = panel.Controls.Find("JaggedSeams", True).OfType(Of Windows.Forms.CheckBox)().Single()
      ' Flipping the box, rather than setting a fixed value, guarantees a change whatever the
      ' default parameters gave.
      box.Checked = Not box.Checked
      Assert.Equal(1, raised)
      Assert.Equal(box.Checked, panel.Parameters.JaggedSeams)
    End Using
  End Sub

  <Fact>
  Public Sub NewThemeStartsFromTheDefaultColours()
    Dim theme As New Grasshopper.GUI.Theme.GH_Theme()
    ' Colours are compared by ToArgb because Color equality also compares names and known-colour
    ' state. ARGB integers compare only the channels.
    Assert.Equal(Color.FromArgb(210, 210, 210).ToArgb(), theme.BackGround.Colour1.ToArgb())
    Assert.Equal(150, theme.Page.GridWidth)
    Assert.Equal(Color.FromArgb(255, 250, 90).ToArgb(), theme.Objects.PanelColour.ToArgb())
  End Sub

  <Fact>
  Public Sub StyleWithoutSelectorSortsBeforeOneWithSelector()
    Dim blank As New Grasshopper.GUI.HTML.GH_CssStyle()
    Dim named As New Grasshopper.GUI.HTML.GH_CssStyle("p")
    ' Both directions are checked, so the ordering of this pair is shown to be antisymmetric, with
    ' the selector-less style first.
    Assert.True(blank.CompareTo(named) < 0)
    Assert.True(named.CompareTo(blank) > 0)
  End Sub

  <Fact>
  Public Sub RibbonPanelFindsAnItemShownAsPlainDropdown()
    ' Exposure is changed on the proxy returned by DuplicateProxy, not on the one listed by the
    ' component server.
    Dim proxy As IGH_ObjectProxy = Grasshopper.Instances.ComponentServer.ObjectProxies.First(Function(p) p.Guid = New Grasshopper.Kernel.Parameters.Param_Number().ComponentGuid).DuplicateProxy()
    proxy.Exposure = GH_Exposure.dropdown
    Dim panel As New Grasshopper.GUI.Ribbon.GH_RibbonPanel("Params")
    Assert.True(panel.AddItem(New Grasshopper.GUI.Ribbon.GH_RibbonItem(proxy)))
    ' Contains is asked with exactly the exposure the item was added with, plain dropdown and no
    ' other flags.
    Assert.True(panel.Contains(proxy.Guid, GH_Exposure.dropdown))
  End Sub

  <Fact>
  Public Sub ScrollerEditorValueSpringsBackDuringADragOfTheLowerLimitPastTheUpperAndBack()
    Using editor As New GH_NumericScrollerValueEditor()
      editor.SetupValues(0D, 10D, 5D, 2)
      ' The private m_scroller field of the numLower control is read by reflection. This lets the
      ' test set its value and raise its change notification directly, as a drag would.
      Dim lower = DirectCast(GetType(GH_DigitScroller).GetField("m_scroller", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(editor.Controls.Find("numLower", True).Single()), Grasshopper.GUI.Base.GH_DigitScrollerBase)
      ' Two steps of one drag, before its release: past the upper limit, which pushes it and the value up, then back.
      For Each stepValue As Decimal In {12D, 5D}
        ' Value is set first and OnValueChanged raised afterwards, so the editor sees each lower
        ' limit in the order a drag would produce them.
        lower.Value = stepValue
        lower.OnValueChanged(True)
      Next
      ' After the lower limit returns to 5, the upper limit and value are back at 10 and 5 rather
      ' than staying at the 12 they were pushed to.
      Assert.Equal(10D, editor.UpperLimit)
      Assert.Equal(5D, editor.Value)
    End Using
  End Sub

End Class
