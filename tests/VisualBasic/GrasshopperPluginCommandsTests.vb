Imports System.IO
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

''' <summary>
''' The plug-in's other commands (parts 013 and 005), each run by its name from the host start:
''' the host registry that loaded Grasshopper.dll and the plug-in. The windows the commands open
''' are answered from a timer, as a user would answer them.
''' </summary>
Public Class GrasshopperPluginCommandsTests

  Private Shared ReadOnly Property Registry As Host.CommandRegistry
    Get
      ' The same registry that loaded Grasshopper.dll and the plug-in is used, so commands run
      ' against that one host.
      Return GrasshopperPluginTests.Registry
    End Get
  End Property

  ''' <summary>Runs a command line and gives what it printed on the command line.</summary>
  Private Shared Function Run(ByVal line As String) As String
    ' Console output is captured only for this run. The restore in Finally keeps a throwing
    ' command from leaving later output in a discarded writer. Success or failure is read from the
    ' printed text, not from RunLine's result.
    Dim output As New StringWriter()
    Dim saved As TextWriter = Console.Out
    Console.SetOut(output)
    Try
      Registry.RunLine(line)
    Finally
      Console.SetOut(saved)
    End Try
    Return output.ToString()
  End Function

  ''' <summary>Answers, from a timer, each shown window that matches, until disposed.</summary>
  Private NotInheritable Class Answerer(Of T As Form)
    Implements IDisposable
    ''' <summary>
    ''' On every tick, each visible matching window is answered and counted. Count can therefore
    ''' exceed the number of windows if one stays visible across ticks.
    ''' </summary>
    Private ReadOnly m_timer As New Timer() With {.Interval = 50}
    Public Count As Integer
    Public Sub New(ByVal match As Func(Of T, Boolean), ByVal answer As Action(Of T))
      AddHandler m_timer.Tick,
        Sub()
          ' The matches are copied to a list first, because answering may close a form and change
          ' OpenForms while it is being walked.
          For Each form As T In Application.OpenForms.OfType(Of T)().Where(Function(f) f.Visible AndAlso match(f)).ToList()
            Count += 1
            answer(form)
          Next
        End Sub
      ' The timer starts in the constructor, so it is already running when the command opens its
      ' window.
      m_timer.Start()
    End Sub
    ''' <summary>
    ''' Disposing the timer stops further ticks, which ends the answering when the Using block
    ''' closes.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
      m_timer.Dispose()
    End Sub
  End Class

  ''' <summary>Runs a command line while the windows that match are answered; fails when none opened.</summary>
  Private Shared Function RunAnswering(Of T As Form)(ByVal line As String, ByVal match As Func(Of T, Boolean), ByVal answer As Action(Of T)) As String
    ' The command's printed output is added to the failure message, so a window that never opened
    ' can be told apart from a command that failed early.
    Using answerer As New Answerer(Of T)(match, answer)
      Dim output As String = Run(line)
      Assert.True(answerer.Count > 0, line & " opened no window to answer. " & output)
      Return output
    End Using
  End Function

  ''' <summary>Clicks the button of a message box with the given text (the access key left out).</summary>
  Private Shared Sub Click(ByVal form As Form, ByVal text As String)
    ' Access keys appear as "&" in button text: "&Yes" matches "Yes". The first matching button in
    ' the whole control tree is clicked.
    All(form).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = text).PerformClick()
  End Sub
  ''' <summary>The control of a window with the given name.</summary>
  Private Shared Function Named(Of C As Control)(ByVal form As Form, ByVal name As String) As C
    ' Single searches the whole tree and fails on a missing or duplicated name.
    Return All(form).OfType(Of C)().Single(Function(control) control.Name = name)
  End Function
  ''' <summary>The text of a text window.</summary>
  Private Shared Function Content(ByVal dialog As Form) As String
    Return Named(Of TextBox)(dialog, "txtContent").Text
  End Function
  ''' <summary>
  ''' Pre-order walk: each control is yielded before its descendants, lazily and recursively.
  ''' </summary>
  Private Shared Iterator Function All(ByVal root As Control) As IEnumerable(Of Control)
    For Each child As Control In root.Controls
      Yield child
      For Each grand As Control In All(child)
        Yield grand
      Next
    Next
  End Function

  ''' <summary>The editor, loaded, with the given document on its canvas.</summary>
  Private Shared Function ShowOnCanvas(ByVal document As GH_Document) As Grasshopper.GUI.Canvas.GH_Canvas
    ' The load command makes the editor and its canvas ready, and the given document then replaces
    ' the canvas document. Callers set it back to Nothing in Finally.
    Assert.True(Registry.RunLine("-Grasshopper Window Load"))
    Dim canvas As Grasshopper.GUI.Canvas.GH_Canvas = Grasshopper.Instances.ActiveCanvas
    canvas.Document = document
    Return canvas
  End Function

  <Fact>
  Public Sub HostStartRegistersTheCommandsOfThePluginAndOfGrasshopper()
    ' Each listed command name, from Grasshopper and from the plug-in, must be registered.
    Dim names As String() = Registry.CommandNames.ToArray()
    For Each name As String In {"Grasshopper", "GrasshopperBake", "GrasshopperExportHelp", "GrasshopperDeveloperSettings",
                                "GrasshopperRegisterExtensions", "GrasshopperUnloadPlugin", "GrasshopperGetSDKDocumentation",
                                "GrasshopperAppStore", "GrasshopperSwarm", "GrasshopperFolders", "GrasshopperProcessProperties",
                                "GrasshopperMarkovChainDescription", "GrasshopperComponentList", "GrasshopperFlattenAllParameters",
                                "GrasshopperPlaceAllComponents", "GrasshopperPanel"}
      Assert.Contains(name, names)
    Next
    ' The plug-in log must not report a duplicate registration.
    Assert.DoesNotContain("is registered already", GrasshopperPluginTests.PluginLog.ToString())
  End Sub

  <Fact>
  Public Sub BakeAddsTheSelectedObjectsOfTheBakeDocument()
    ' A new host document is made active so the bake lands where no other objects exist, letting
    ' Single find the one baked object.
    Dim host As New Rhino.RhinoDoc()
    Rhino.RhinoDoc.ActiveDoc = host
    Dim document As New GH_Document() With {.Enabled = True}
    Dim chosen As New Param_Curve()
    chosen.PersistentData.Append(New GH_Curve(New LineCurve(New Point3d(0, 0, 0), New Point3d(0, 5, 0))))
    document.AddObject(chosen, False)
    Dim other As New Param_Curve()
    other.PersistentData.Append(New GH_Curve(New LineCurve(New Point3d(1, 0, 0), New Point3d(1, 5, 0))))
    document.AddObject(other, False)
    ' A solution is computed before selecting, so bake has volatile data. Only the first parameter
    ' is selected.
    document.NewSolution(False)
    chosen.Attributes.Selected = True

    Grasshopper.Plugin.Commands.BakeDocument = document
    Assert.Contains("Command GrasshopperBake: success", Run("GrasshopperBake"))
    Dim baked As Rhino.DocObjects.RhinoObject = host.Objects.Single()
    ' The end point (0,5,0) belongs to the selected curve. The other parameter's curve would end
    ' at (1,5,0).
    Assert.Equal(New Point3d(0, 5, 0), DirectCast(baked.Geometry, Curve).PointAtEnd)

    ' The bake document is used once; a second run has nothing to bake.
    Dim again As String = Run("GrasshopperBake")
    ' The second run finds no bake document and reports failure.
    Assert.Contains("This Bake operation was pointless", again)
    Assert.Contains("Command GrasshopperBake: failure", again)
  End Sub

  <Fact>
  Public Sub ComponentListShowsEveryComponentWithItsHash()
    ' The proxy list is read up front so the number of hash lines can be checked against it.
    Dim proxies As IList(Of IGH_ObjectProxy) = Grasshopper.Instances.ComponentServer.ObjectProxies
    Dim text As String = Nothing
    Dim output As String = RunAnswering(Of Grasshopper.GUI.GH_SimpleTextDialog)("GrasshopperComponentList", Function(f) True,
      Sub(dialog)
        text = Content(dialog)
        dialog.Close()
      End Sub)
    Assert.Contains("Command GrasshopperComponentList: success", output)
    Dim number As IGH_ObjectProxy = proxies.First(Function(p) p.Guid = New Param_Number().ComponentGuid)
    ' Each component gets a header of the form ":: Category.SubCategory {guid}".
    Assert.Contains(":: " & number.Desc.Category & "." & number.Desc.SubCategory & " {" & number.Guid.ToString() & "}", text)
    ' Hash lines are the ones starting with two spaces and a sign. There must be one per proxy.
    Dim hashes As String() = text.Split({Environment.NewLine}, StringSplitOptions.None).Where(Function(l) l.StartsWith("  +") OrElse l.StartsWith("  -")).ToArray()
    Assert.Equal(proxies.Count, hashes.Length)
    ' The hash is written as a sign and a ten-digit zero-padded magnitude: a hash of −42 gives "
    ' -0000000042, {guid}".
    Assert.Contains(String.Format("  {0}{1:0000000000}, {{{2}}}", If(number.Guid.GetHashCode() < 0, "-", "+"), Math.Abs(number.Guid.GetHashCode()), number.Guid), text)
  End Sub

  <Fact>
  Public Sub FlattenAllParametersAsksThenFlattensTheParamsOfTheActiveDocument()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim numbers As New Param_Number()
    ' Two items on separate branches {0} and {1}, so flattening has two branches to merge.
    numbers.PersistentData.Append(New GH_Number(1), New Grasshopper.Kernel.Data.GH_Path(0))
    numbers.PersistentData.Append(New GH_Number(2), New Grasshopper.Kernel.Data.GH_Path(1))
    document.AddObject(numbers, False)
    Dim canvas As Grasshopper.GUI.Canvas.GH_Canvas = ShowOnCanvas(document)
    Try
      ' Any answer but Yes leaves the document as it is.
      Dim output As String = RunAnswering(Of Form)("GrasshopperFlattenAllParameters", Function(f) f.Text = "Flatten warning", Sub(box) Click(box, "No"))
      Assert.Contains("Command GrasshopperFlattenAllParameters: nothing", output)
      Assert.Equal(GH_DataMapping.None, numbers.DataMapping)

      output = RunAnswering(Of Form)("GrasshopperFlattenAllParameters", Function(f) f.Text = "Flatten warning", Sub(box) Click(box, "Yes"))
      ' One parameter is flattened. Its two items, which were on two paths, now share a single
      ' path: 1 path, 2 items.
      Assert.Contains("Flattened 1 parameters", output)
      Assert.Equal(GH_DataMapping.Flatten, numbers.DataMapping)
      Assert.Equal(1, numbers.VolatileData.PathCount)
      Assert.Equal(2, numbers.VolatileData.DataCount)
    Finally
      ' The document is detached from the canvas so the next test starts from a clean canvas.
      canvas.Document = Nothing
    End Try
  End Sub

  <Fact>
  Public Sub PlaceAllComponentsPutsTheComponentsOnTheCanvasInAGrid()
    Dim document As New GH_Document()
    ' The document-events test component tells of each event in a message box.
    Using events As New Answerer(Of Form)(Function(f) f.Text = "Document Events", Sub(box) Click(box, "OK"))
      ' The answerer around this block clicks OK on each event message box for the whole time the
      ' command runs.
      Dim canvas As Grasshopper.GUI.Canvas.GH_Canvas = ShowOnCanvas(document)
      Try
        Assert.Contains("Command GrasshopperPlaceAllComponents: success", Run("GrasshopperPlaceAllComponents"))
        Assert.True(Grasshopper.Instances.DocumentEditor.Visible)
        Dim placed As List(Of IGH_DocumentObject) = document.Objects.ToList()
        Dim skipped As String() = {"Cluster", "Graph Mapper", "Panel"}
        ' Cluster, Graph Mapper and Panel are left out of both the expected count and the placed
        ' objects.
        Dim expected As Integer = Grasshopper.Instances.ComponentServer.ObjectProxies.Where(Function(p) Not skipped.Contains(p.Desc.Name)).Count()
        ' At least 90 % of the expected objects must be placed, using integer division: 300
        ' expected needs 270.
        Assert.True(placed.Count >= expected * 9 \ 10, String.Format("{0} of {1} placed", placed.Count, expected))
        Assert.DoesNotContain(placed, Function(o) skipped.Contains(o.Name))
        ' One object in each cell of a square grid 150 units apart (a few objects' bounds do not
        ' follow their pivot).
        Dim cells = placed.Select(Function(o) New System.Drawing.Point(CInt(Math.Floor((o.Attributes.Bounds.X + o.Attributes.Bounds.Width / 2 + 75) / 150)), CInt(Math.Floor((o.Attributes.Bounds.Y + o.Attributes.Bounds.Height / 2 + 75) / 150)))).ToList()
        ' Adding 75 and dividing by 150 rounds a bounds centre to its nearest grid cell: x = 160
        ' gives floor(235 / 150) = 1. At least 95 % of objects must fall in distinct cells.
        Assert.True(cells.Distinct().Count() >= placed.Count * 95 \ 100)
        ' The grid side is the rounded square root of the proxy count: 400 proxies give 20
        ' columns, numbered 0 to 19.
        Dim side As Integer = Convert.ToInt32(Math.Sqrt(Grasshopper.Instances.ComponentServer.ObjectProxies.Count))
        Dim columns = cells.Where(Function(c) c.X >= 0 AndAlso c.X < side).ToList()
        Assert.True(columns.Count >= placed.Count * 95 \ 100)
        ' Every column from 0 to side − 1 must hold at least one object.
        Assert.Equal(Enumerable.Range(0, side), columns.Select(Function(c) c.X).Distinct().OrderBy(Function(x) x))
      Finally
        canvas.Document = Nothing
        ' The command leaves the editor visible, so it is hidden again here.
        Registry.RunLine("-Grasshopper Window Hide")
      End Try
    End Using
  End Sub

  <Fact>
  Public Sub MarkovChainDescriptionNamesTheObjectsPlacedOneAfterAnother()
    Dim canvas As Grasshopper.GUI.Canvas.GH_Canvas = ShowOnCanvas(New GH_Document())
    Dim chain As GH_MarkovChain = Grasshopper.Instances.MarkovChain
    ' The shared chain is cleared before and after, so placements by other tests do not change the
    ' counts.
    chain.Clear()
    Try
      For Each id As Guid In {New Param_Number().ComponentGuid, New Param_Curve().ComponentGuid, New Param_Number().ComponentGuid}
        ' The order Number, Curve, Number produces two transitions: Number to Curve, and the pair
        ' Number → Curve to Number.
        Assert.True(canvas.InstantiateNewObject(id, New System.Drawing.PointF(0, 0), False))
      Next
      Dim text As String = Nothing
      Dim output As String = RunAnswering(Of Grasshopper.GUI.GH_SimpleTextDialog)("GrasshopperMarkovChainDescription", Function(f) True,
        Sub(dialog)
          text = Content(dialog)
          dialog.Close()
        End Sub)
      Assert.Contains("Command GrasshopperMarkovChainDescription: success", output)
      Dim number As String = New Param_Number().Name
      Dim curve As String = New Param_Curve().Name
      ' The description lists each preceding object or pair with a two-space indent, followed by
      ' its successor and count with a four-space indent.
      Assert.Contains("  " & number & ":" & Environment.NewLine & "    " & curve & " (1)", text)
      Assert.Contains("  " & number & " → " & curve & ":" & Environment.NewLine & "    " & number & " (1)", text)
    Finally
      chain.Clear()
      canvas.Document = Nothing
    End Try
  End Sub

  <Fact>
  Public Sub ProcessPropertiesPrintsTheMemoryOfTheHostProcess()
    Dim output As String = Run("GrasshopperProcessProperties")
    Assert.Contains("Command GrasshopperProcessProperties: success", output)
    ' "  Working set: " is 15 characters long, so Substring(15) leaves just the number.
    Dim line As String = output.Split({Environment.NewLine}, StringSplitOptions.None).Single(Function(l) l.StartsWith("  Working set: "))
    ' AllowThousands with the invariant culture accepts grouped output such as "1,234,567".
    Assert.True(Long.Parse(line.Substring(15), Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture) > 0, line)
  End Sub

  <Fact>
  Public Sub ExportHelpWritesATopicPerComponentAndTheSummaryIntoTheChosenFolder()
    Dim folder As String = Path.Combine(Path.GetTempPath(), "gh_help_" & Guid.NewGuid().ToString("N"))
    Directory.CreateDirectory(folder)
    ' The previous export folder is kept and restored, so the folder dialog can be pointed at the
    ' test folder.
    Dim saved As String = Grasshopper.Instances.Settings.GetValue("Help:ExportFolder", String.Empty)
    Grasshopper.Instances.Settings.SetValue("Help:ExportFolder", folder)
    Try
      ' The folder dialog opens on the last export folder; the user accepts it.
      Dim output As String = RunAnswering(Of Form)("GrasshopperExportHelp", Function(f) f.Text.Contains("Browse"), Sub(dialog) Click(dialog, "OK"))
      Assert.Contains("Command GrasshopperExportHelp: success", output)
      Dim summary As String = Directory.GetFiles(folder, "* Help Summary.htm").Single()
      Dim number As New Param_Number()
      ' Each topic file is named Category.SubCategory.Guid.htm. The summary must link to it by
      ' file name.
      Dim topic As String = Path.Combine(folder, String.Format("{0}.{1}.{2}.htm", number.Category, number.SubCategory, number.ComponentGuid))
      Assert.True(File.Exists(topic), topic)
      Dim summaryText As String = File.ReadAllText(summary)
      Assert.Contains(Path.GetFileName(topic), summaryText)
      ' Components without an icon are listed without an image: the summary shows only the icons
      ' that were written.
      For Each image As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(summaryText, "<img src=""([^""]+\.png)"">")
        ' Every PNG referenced by an img tag in the summary must exist in the folder.
        Assert.True(File.Exists(Path.Combine(folder, image.Groups(1).Value)), image.Value)
      Next
    Finally
      Grasshopper.Instances.Settings.SetValue("Help:ExportFolder", saved)
      Directory.Delete(folder, True)
    End Try
  End Sub

  <Fact>
  Public Sub DeveloperSettingsSavesTheLoadingOptionsAndLibraryFolders()
    ' The COFF flag and the folder list are saved so Finally can restore both.
    Dim coff As Boolean = Grasshopper.Instances.Settings.GetValue("Assemblies:COFF", True)
    Dim folders As List(Of String) = Grasshopper.Folders.CustomAssemblyFolders
    Dim library As String = Path.Combine(Path.GetTempPath(), "gh_libraries")
    Try
      Dim output As String = RunAnswering(Of Grasshopper.GUI.GH_DeveloperSettings)("GrasshopperDeveloperSettings", Function(f) True,
        Sub(dialog)
          Named(Of CheckBox)(dialog, "chkLoadCOFFImages").Checked = Not coff
          ' After the add button is clicked, the first control in pnlFolders is given the new
          ' path. The stored list must then end with that path, after the old folders.
          Named(Of ToolStrip)(dialog, "ToolStrip1").Items("AddFolderButton").PerformClick()
          DirectCast(Named(Of Panel)(dialog, "pnlFolders").Controls(0), Grasshopper.GUI.GH_FolderPathBrowser).Path = library
          Named(Of Button)(dialog, "OkButton").PerformClick()
        End Sub)
      Assert.Contains("Command GrasshopperDeveloperSettings: success", output)
      Assert.Equal(Not coff, Grasshopper.Instances.Settings.GetValue("Assemblies:COFF", True))
      Assert.Equal(folders.Concat({library}).ToList(), Grasshopper.Folders.CustomAssemblyFolders)
    Finally
      Grasshopper.Instances.Settings.SetValue("Assemblies:COFF", coff)
      Grasshopper.Folders.CustomAssemblyFolders = folders
    End Try
  End Sub

  <Fact>
  Public Sub DeveloperSettingsKeepTheOrderOfTheLibraryFolders()
    Dim folders As List(Of String) = Grasshopper.Folders.CustomAssemblyFolders
    Dim listed As New List(Of String) From {Path.Combine(Path.GetTempPath(), "gh_first"), Path.Combine(Path.GetTempPath(), "gh_second")}
    ' A known two-folder list replaces the current one, so the order can be checked exactly.
    Grasshopper.Folders.CustomAssemblyFolders = listed
    Try
      ' Accepting the dialog unchanged stores the folders in the order they were listed.
      Dim output As String = RunAnswering(Of Grasshopper.GUI.GH_DeveloperSettings)("GrasshopperDeveloperSettings", Function(f) True,
        Sub(dialog) Named(Of Button)(dialog, "OkButton").PerformClick())
      Assert.Contains("Command GrasshopperDeveloperSettings: success", output)
      ' Accepting the dialog without changes stores the folders in their original order.
      Assert.Equal(listed, Grasshopper.Folders.CustomAssemblyFolders)
    Finally
      Grasshopper.Folders.CustomAssemblyFolders = folders
    End Try
  End Sub

  <Fact>
  Public Sub RegisterExtensionsRegistersTheDocumentTypesWithTheirIcons()
    Dim keys As String() = {".gha", ".gh", ".ghx", "Grasshopper Assembly", "Grasshopper Binary Document", "Grasshopper Xml Document"}
    Try
      ' The command writes its type keys under HKEY_CLASSES_ROOT, which are then read back here.
      Assert.Contains("Command GrasshopperRegisterExtensions: success", Run("GrasshopperRegisterExtensions"))
      Dim classes As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot
      Assert.Equal("Grasshopper Binary Document", classes.OpenSubKey(".gh").GetValue(Nothing))
      Dim icon As String = CStr(classes.OpenSubKey("Grasshopper Xml Document\DefaultIcon").GetValue(Nothing))
      Assert.Equal("GH_Xml.ico", Path.GetFileName(icon))
      ' The DefaultIcon value is a full path that must point to an existing GH_Xml.ico file.
      Assert.True(File.Exists(icon), icon)
    Finally
      For Each key As String In keys
        ' False means a key that was never created is skipped instead of raising an error.
        Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree(key, False)
      Next
    End Try
  End Sub

  <Fact>
  Public Sub UnloadPluginUnloadsEveryOpenDocument()
    Dim document As GH_Document = Grasshopper.Instances.DocumentServer.AddNewDocument()
    Try
      ' A newly added document starts in a context other than Unloaded.
      Assert.NotEqual(GH_DocumentContext.Unloaded, document.Context)
      Assert.Contains("Command GrasshopperUnloadPlugin: success", Run("GrasshopperUnloadPlugin"))
      Assert.Equal(GH_DocumentContext.Unloaded, document.Context)
    Finally
      ' The document is removed from the server even if an assert fails.
      Grasshopper.Instances.DocumentServer.RemoveDocument(document)
    End Try
  End Sub

  <Fact>
  Public Sub AppStoreOpensTheStoreDialog()
    Dim buttons As String() = Nothing
    Dim products As Integer = -1
    Dim output As String = RunAnswering(Of Grasshopper.GUI.GH_AppStoreTestDialog)("GrasshopperAppStore", Function(f) True,
      Sub(dialog)
        Dim tools As ToolStrip = Named(Of ToolStrip)(dialog, "tlbBrowser")
        buttons = tools.Items.Cast(Of ToolStripItem)().Select(Function(item) item.Text).ToArray()
        tools.Items("btnLoadProducts").PerformClick()
        ' Loading products is clicked before the list is counted, so the zero count shows the list
        ' is still empty after a load.
        products = Named(Of ListView)(dialog, "lstBrowser").Items.Count
        dialog.Close()
      End Sub)
    Assert.Contains("Command GrasshopperAppStore: success", output)
    Assert.Contains("Load Products", buttons)
    ' The store answers nothing: loading products lists none, so nothing can be bought.
    Assert.Equal(0, products)
  End Sub

  <Fact>
  Public Sub PanelShowsThePublishedSliderOfTheOpenedDocumentAndMovesIt()
    Dim document As New GH_Document()
    ' The slider is published into a group of the document's remote panel layout. That layout is
    ' saved with the document into a temporary file.
    Dim slider As New Grasshopper.Kernel.Special.GH_NumberSlider() With {.NickName = "Count"}
    document.AddObject(slider, False)
    Dim group As New Grasshopper.GUI.RemotePanel.RcpGroup() With {.Name = "Inputs"}
    group.AddItem(slider.PublishRcpItem())
    document.RemotePanelLayout.Add(group)
    Dim file As String = Path.Combine(Path.GetTempPath(), "panel_" & Guid.NewGuid().ToString("N") & ".gh")
    Assert.True(New GH_DocumentIO(document).Save(file))
    ' The panel is identified by its class's GUID, the same id the host panel calls use.
    Dim id As Guid = GetType(Grasshopper.GUI.RemotePanel.RemoteControlPanel).GUID
    Try
      Assert.True(Registry.RunLine("-Grasshopper Document Open " & file))
      ' Opening the file creates new objects, so the slider is looked up by the instance id it was
      ' saved with.
      Dim opened As Grasshopper.Kernel.Special.GH_NumberSlider = DirectCast(Grasshopper.Instances.ActiveCanvas.Document.FindObject(slider.InstanceGuid, True), Grasshopper.Kernel.Special.GH_NumberSlider)
      Assert.Contains("Command GrasshopperPanel: success", Run("GrasshopperPanel"))
      Assert.True(Rhino.UI.Panels.IsPanelVisible(id))
      ' The host shows the panel in a window of its own; the panel's Load binds the document's layout.
      Dim panel As Grasshopper.GUI.RemotePanel.RemoteControlPanel = DirectCast(Rhino.UI.Panels.GetPanel(id), Grasshopper.GUI.RemotePanel.RemoteControlPanel)
      Assert.True(panel.FindForm().Visible)
      Assert.Same(opened.OnPingDocument(), panel.Document)
      Dim layout As Grasshopper.GUI.RemotePanel.RcpLayoutControl = All(panel).OfType(Of Grasshopper.GUI.RemotePanel.RcpLayoutControl)().Single()
      ' Refresh is called before the bounds are compared, so the item and slider bounds come from
      ' a drawn layout.
      layout.Refresh()
      Dim item As System.Drawing.Rectangle = panel.Document.RemotePanelLayout.Single().Items.Single().Bounds
      Assert.True(item.Contains(opened.Slider.Bounds), item.ToString() & " " & opened.Slider.Bounds.ToString())
      ' Dragging the grip half the rail to the right moves the slider from 0.25 to 0.75.
      Dim grip As System.Drawing.Point = System.Drawing.Point.Round(New System.Drawing.PointF(opened.Slider.Grip.X + opened.Slider.Grip.Width / 2, opened.Slider.Grip.Y + opened.Slider.Grip.Height / 2))
      ' Half the rail width is used: a 200 pixel rail gives 100, so 0.25 + 100 / 200 = 0.75. A 201
      ' pixel rail gives 0.25 + 100 / 201, which rounds to 0.748.
      Dim dx As Integer = opened.Slider.Rail.Width \ 2
      ' The protected mouse handlers are called through reflection on the layout control, with
      ' coordinates in its own pixels.
      Dim mouse As Action(Of String, Integer) =
        Sub(name, x) GetType(Control).GetMethod(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(layout, {New MouseEventArgs(MouseButtons.Left, 1, x, grip.Y, 0)})
      mouse("OnMouseDown", grip.X)
      mouse("OnMouseMove", grip.X + dx)
      mouse("OnMouseUp", grip.X + dx)
      Dim expected As Decimal = Decimal.Round(0.25D + CDec(dx) / opened.Slider.Rail.Width, 3)
      Assert.Equal(expected, opened.CurrentValue)
    Finally
      ' The panel is closed and the saved file deleted whether or not the asserts pass.
      Rhino.UI.Panels.ClosePanel(id)
      System.IO.File.Delete(file)
    End Try
  End Sub

  <Fact>
  Public Sub SwarmOpensTheBrowserOfTheProjectSharingLibrary()
    Dim saved As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
    Dim home As String = Path.Combine(Path.GetTempPath(), "swarm_" & Guid.NewGuid().ToString("N"))
    ' XDG_DATA_HOME is pointed at a throwaway folder, so anything stored under it by the library
    ' goes there. The old value is put back afterwards.
    Environment.SetEnvironmentVariable("XDG_DATA_HOME", home)
    Try
      ' The command looks for the library among the loaded assemblies: here the test's use loads it.
      Assert.NotNull(GetType(TheSwarm.SwarmBrowser).Assembly)
      Assert.Contains("Command GrasshopperSwarm: success", Run("GrasshopperSwarm"))
      ' Exactly one browser window must be open and visible after the command.
      Dim browser As Form = Application.OpenForms.OfType(Of TheSwarm.SwarmBrowser)().Single()
      Assert.True(browser.Visible)
      browser.Close()
    Finally
      Environment.SetEnvironmentVariable("XDG_DATA_HOME", saved)
      If Directory.Exists(home) Then Directory.Delete(home, True)
    End Try
  End Sub

  <Fact>
  Public Sub GetSdkDocumentationDownloadsTheHelpFileWhereTheUserSavesIt()
    ' A server on this machine answers for the documentation once.
    Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    ' Binding to port 0 gets a free port number. The listener is then stopped so the HTTP listener
    ' can take that port.
    free.Start()
    Dim port As Integer = DirectCast(free.LocalEndpoint, Net.IPEndPoint).Port
    free.Stop()
    Dim listener As New Net.HttpListener()
    listener.Prefixes.Add(String.Format("http://localhost:{0}/", port))
    listener.Start()
    Dim served As Byte() = Text.Encoding.ASCII.GetBytes("ITSF help file")
    Dim server As New Threading.Thread(
      Sub()
        ' This blocks until one request arrives and answers it with the fixed bytes. The
        ' background flag keeps the thread from holding the process open if no request comes.
        Dim context As Net.HttpListenerContext = listener.GetContext()
        context.Response.OutputStream.Write(served, 0, served.Length)
        context.Response.Close()
      End Sub)
    server.IsBackground = True
    server.Start()
    Dim settings As GH_SettingsServer = Grasshopper.Instances.Settings
    ' The flag tells an absent key from an empty value, so Finally can either restore the old URL
    ' or delete the key.
    Dim had As Boolean = settings.ContainsKey("Commands.SDKDocumentationUrl")
    Dim saved As String = settings.GetValue("Commands.SDKDocumentationUrl", String.Empty)
    settings.SetValue("Commands.SDKDocumentationUrl", String.Format("http://localhost:{0}/docs/GrasshopperSDK.chm", port))
    Dim target As String = Path.Combine(Path.GetTempPath(), "sdk_" & Guid.NewGuid().ToString("N") & ".chm")
    Try
      ' The user types where to save the file in the save dialog.
      Dim output As String = RunAnswering(Of Form)("GrasshopperGetSDKDocumentation", Function(f) f.Text = "Save Grasshopper SDK Documentation As...",
        Sub(dialog)
          ' The editable combo box showing the suggested "Grasshopper SDK" name is the file name
          ' field, and it is given the full target path.
          All(dialog).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown AndAlso c.Text = "Grasshopper SDK").Text = target
          Click(dialog, "Save")
        End Sub)
      Assert.Contains("Grasshopper SDK documentation saved to: " & target, output)
      Assert.Contains("Command GrasshopperGetSDKDocumentation: success", output)
      ' The saved file must hold exactly the bytes the local server sent.
      Assert.Equal(served, File.ReadAllBytes(target))
    Finally
      If had Then settings.SetValue("Commands.SDKDocumentationUrl", saved) Else settings.DeleteValue("Commands.SDKDocumentationUrl")
      listener.Close()
      If File.Exists(target) Then File.Delete(target)
    End Try
  End Sub

  <Fact>
  Public Sub GetSdkDocumentationDownloadsNothingWithoutInternetAccess()
    ' With internet access turned off, the command must fail without downloading. The access flag
    ' is turned back on in Finally.
    Rhino.RhinoApp.IsInternetAccessAllowed = False
    Try
      Assert.Contains("Command GrasshopperGetSDKDocumentation: failure", Run("GrasshopperGetSDKDocumentation"))
    Finally
      Rhino.RhinoApp.IsInternetAccessAllowed = True
    End Try
  End Sub
End Class
