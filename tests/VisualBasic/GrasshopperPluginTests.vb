Imports System.IO
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

''' <summary>
''' The start chain (parts 013 and 005): the host loads the plug-in, and the scripted command
''' -Grasshopper opens documents in the editor and switches the solver.
''' </summary>
Public Class GrasshopperPluginTests

  ''' <summary>The host log of loading the plug-in, once per process like the host does it.</summary>
  Friend Shared ReadOnly PluginLog As New StringWriter()
  ''' <summary>
  ''' VB runs shared field initializers in textual order, so PluginLog must stay declared above this
  ''' line; otherwise LoadPlugin would receive Nothing as its log. The registry is built once per
  ''' process and shared by every test, so editor and solver state carry over from one test to the
  ''' next.
  ''' </summary>
  Friend Shared ReadOnly Registry As Host.CommandRegistry = LoadPlugin()
  Private Shared Function LoadPlugin() As Host.CommandRegistry
    Dim host As New Host.CommandRegistry()
    ' The host loads each assembly of its folder built against its API, in name order:
    ' Grasshopper.dll, with its own commands, then the plug-in.
    host.LoadAssembly(GetType(Grasshopper.Instances).Assembly, PluginLog)
    ' Loading Grasshopper.dll before the plug-in mirrors the host's name order. The plug-in's load
    ' result is written to PluginLog, which ScriptedCommandOpensADocumentAndSwitchesTheSolver
    ' later searches for a success line.
    host.LoadAssembly(GetType(GrasshopperPlugin.GrasshopperPlugin).Assembly, PluginLog)
    ' Then the host's own commands (Export...).
    host.LoadAssembly(GetType(Host.CommandRegistry).Assembly, IO.TextWriter.Null)
    Return host
  End Function

  <Fact>
  Public Sub CommandOpensTheEditorWithCanvasRibbonAndMenus()
    Assert.True(Registry.RunLine("Grasshopper"))
    Dim editor As Grasshopper.GUI.GH_DocumentEditor = Grasshopper.Instances.DocumentEditor
    Try
      Assert.True(editor.Visible)
      ' The active canvas must be hosted on the editor form itself, not in some other window.
      Assert.Same(editor, Grasshopper.Instances.ActiveCanvas.FindForm())
      Dim ribbon As Grasshopper.GUI.Ribbon.GH_Ribbon = editor.Controls.OfType(Of Grasshopper.GUI.Ribbon.GH_Ribbon)().Single()
      ' A tab for each category of the objects the loaded libraries show.
      Dim categories As IEnumerable(Of String) = Grasshopper.Instances.ComponentServer.ObjectProxies.Where(Function(p) p.Exposure <> GH_Exposure.hidden).Select(Function(p) p.Desc.Category).Distinct()
      ' Without this check, an empty category list would make the Except assertion below pass
      ' without testing anything.
      Assert.NotEmpty(categories)
      ' Every visible category needs a tab whose NameFull matches it exactly. Extra tabs are
      ' allowed, since only missing categories are reported.
      Assert.Empty(categories.Except(ribbon.Tabs.Select(Function(t) t.NameFull)))
      Dim menu As Windows.Forms.MenuStrip = editor.Controls.OfType(Of Windows.Forms.MenuStrip)().Single()
      Dim names As String() = menu.Items.Cast(Of Windows.Forms.ToolStripItem)().Select(Function(item) item.Text).ToArray()
      ' Only the first six menu items are checked, so the editor may add further menus after Help.
      Assert.Equal(New String() {"File", "Edit", "View", "Display", "Solution", "Help"}, names.Take(6).ToArray())
    Finally
      ' Hiding in Finally returns the shared editor to a hidden state even when an assertion above
      ' fails. The check after the block confirms the hide took effect.
      Assert.True(Registry.RunLine("-Grasshopper Window Hide"))
    End Try
    Assert.False(editor.Visible)
  End Sub

  <Fact>
  Public Sub EditorShowsItsVersionAndIsTitledByTheDocumentOnItsCanvas()
    Assert.True(Registry.RunLine("-Grasshopper Window Show"))
    Dim editor As Grasshopper.GUI.GH_DocumentEditor = Grasshopper.Instances.DocumentEditor
    Dim status As Windows.Forms.StatusStrip = editor.Controls.OfType(Of Windows.Forms.StatusStrip)().Single()
    Assert.Contains(status.Items.Cast(Of Windows.Forms.ToolStripItem)(), Function(i) i.Text = Grasshopper.Versioning.VersionString)
    Dim canvas As Grasshopper.GUI.Canvas.GH_Canvas = Grasshopper.Instances.ActiveCanvas
    Dim menu As Windows.Forms.MenuStrip = editor.Controls.OfType(Of Windows.Forms.MenuStrip)().Single()
    Dim documents As Windows.Forms.ToolStripItem = menu.Items.Cast(Of Windows.Forms.ToolStripItem)().Single(Function(i) i.Name = "mnuDocuments")
    ' Both branches are needed because the shared canvas may or may not hold a document, depending
    ' on which tests ran earlier. For a document named "a.gh", the title is expected to be
    ' "Grasshopper - a.gh".
    If canvas.IsDocument Then
      Assert.Equal("Grasshopper - " & canvas.Document.DisplayName, editor.Text)
      Assert.Equal(canvas.Document.DisplayName, documents.Text)
    Else
      Assert.Equal("Grasshopper - No document…", editor.Text)
      ' With no document, the documents menu item must be hidden rather than showing an empty
      ' name.
      Assert.False(documents.Visible)
    End If
  End Sub

  <Fact>
  Public Sub RibbonListsTheKernelInputsGraphsAndGeometryParamsUnderEnglishNames()
    Assert.True(Registry.RunLine("Grasshopper"))
    Try
      Dim ribbon As Grasshopper.GUI.Ribbon.GH_Ribbon = Grasshopper.Instances.DocumentEditor.Controls.OfType(Of Grasshopper.GUI.Ribbon.GH_Ribbon)().Single()
      ' Tab, panel and name of the ribbon item of each component id.
      Dim listed = Function(id As String) String.Join(" ",
        From tab In ribbon.Tabs From panel In tab.Panels From item In panel.AllItems
        Where item.Proxy.Guid = New Guid(id) Select tab.NameFull & "/" & panel.Name & "/" & item.Proxy.Desc.Name)
      Assert.Equal("Params/Input/Image Sampler", listed("D69A3494-785B-4beb-969B-D2373F65ABFD"))
      Assert.Equal("Params/Input/Colour Picker", listed("339C0EE1-CF11-444f-8E10-65C9150EA755"))
      Assert.Equal("Params/Input/Colour Wheel", listed("51A2EDE9-8F8C-4fdf-A375-999C2062EAB7"))
      Assert.Equal("Params/Input/Boolean Toggle", listed("2E78987B-9DFB-42a2-8B76-3923AC8BD91A"))
      Assert.Equal("Display/Graphs/Bar Graph", listed("E1905A16-DA43-4705-BD65-41D34328C4E6"))
      Assert.Equal("Params/Geometry/Mesh Face", listed("E02B3DA5-543A-46ac-A867-0BA6B0A524DE"))
      Assert.Equal("Params/Geometry/Ordinate Dimension", listed("b23c41cf-6b36-46f1-9843-bcc0d9d69301"))
      Assert.Equal("Params/Geometry/Radial Dimension", listed("9B1495A1-6C40-447A-B8FB-60B7EA71B47F"))
      Assert.Equal("Params/Geometry/Annotation Dot", listed("2773c606-0a71-46d2-9921-e63e22e09e3b"))
      Assert.Equal("Params/Geometry/Text Entity", listed("79A2EB73-658A-41A1-99E6-C12FE3357DE0"))
      Assert.Equal("Params/Geometry/Geometry", listed("AC2BC2CB-70FB-4dd5-9C78-7E1EA97FE278"))
      Assert.Equal("Params/Geometry/Group", listed("B0851FC0-AB55-47d8-BDDA-CC6306A40176"))
      ' No tab carries a translated name.
      Assert.Empty(ribbon.Tabs.Where(Function(t) t.NameFull.Any(Function(c) AscW(c) >= &H3000)).Select(Function(t) t.NameFull))
    Finally
      Assert.True(Registry.RunLine("-Grasshopper Window Hide"))
    End Try
  End Sub

  <Fact>
  Public Sub PreferencesShowEveryPageBesideTheEditor()
    Assert.True(Registry.RunLine("-Grasshopper Window Show"))
    Dim editor As Grasshopper.GUI.GH_DocumentEditor = Grasshopper.Instances.DocumentEditor
    Using preferences As New Grasshopper.GUI.GH_SettingsGUI()
      ' Showing the preferences window with the editor as owner keeps it beside the editor.
      preferences.Show(editor)
      For Each page As Grasshopper.GUI.IGH_SettingFrontend In preferences.Frontends
        ' The page name serves as the failure message, which identifies the page that would not
        ' open.
        Assert.True(preferences.ShowPage(page.Name), page.Name)
        ' Pending window messages are pumped so that the page switch finishes before
        ' ActiveFrontend is read.
        Windows.Forms.Application.DoEvents()
        Assert.Same(page, preferences.ActiveFrontend)
      Next
      ' This confirms that cycling through all the pages did not dispose the owning editor.
      Assert.False(editor.IsDisposed)
    End Using
    Assert.True(Registry.RunLine("-Grasshopper Window Hide"))
  End Sub

  <Fact>
  Public Sub ScriptedCommandOpensADocumentAndSwitchesTheSolver()
    Dim registry As Host.CommandRegistry = GrasshopperPluginTests.Registry
    ' This assertion passes only if the plug-in's load, logged during shared initialization,
    ' reported success.
    Assert.Contains("GrasshopperPlugin.GrasshopperPlugin (GrasshopperPlugin): Success", PluginLog.ToString())

    Dim document As New GH_Document()
    Dim number As New Param_Number()
    number.PersistentData.Append(New GH_Number(4.25))
    ' The number parameter holds 4.25 as persistent data, so the round trip through the file can
    ' be checked by value and by InstanceGuid.
    document.AddObject(number, False)
    Dim group As New Grasshopper.GUI.RemotePanel.RcpGroup()
    group.Name = "Inputs"
    group.AddItem(New Grasshopper.GUI.RemotePanel.RcpLabelItem("Count"))
    ' The dead item refers to the parameter only by its InstanceGuid, which the reopened document
    ' must preserve.
    group.AddItem(New Grasshopper.GUI.RemotePanel.RcpDeadItem(number.InstanceGuid))
    document.RemotePanelLayout.Add(group)
    ' A fresh GUID in the name keeps concurrent or repeated runs from colliding. ChangeExtension
    ' then turns "plugin_x.gh" into "plugin_x.copy.gh".
    Dim file As String = Path.Combine(Path.GetTempPath(), "plugin_" & Guid.NewGuid().ToString("N") & ".gh")
    Dim copy As String = Path.ChangeExtension(file, ".copy.gh")
    Assert.True(New GH_DocumentIO(document).Save(file))
    Try
      Assert.True(registry.RunLine("-Grasshopper Document Open " & file))
      Assert.NotNull(Grasshopper.Instances.DocumentEditor)
      Dim canvas As Grasshopper.GUI.Canvas.GH_Canvas = Grasshopper.Instances.ActiveCanvas
      Assert.True(canvas.IsDocument)
      Assert.Equal(file, canvas.Document.FilePath)
      ' The cast relies on the reopened object being found under the same InstanceGuid it was
      ' saved with.
      Dim opened As Param_Number = DirectCast(canvas.Document.FindObject(number.InstanceGuid, True), Param_Number)
      Assert.Equal(4.25, opened.PersistentData.FirstItem.Value)
      Dim panel As Grasshopper.GUI.RemotePanel.RcpGroup = canvas.Document.RemotePanelLayout.Single()
      Assert.Equal("Inputs", panel.Name)
      Assert.Equal("Count", DirectCast(panel.Items.First(), Grasshopper.GUI.RemotePanel.RcpLabelItem).Text)
      ' The last panel item is read through its RcpItem base, so only its owner id is compared.
      Assert.Equal(number.InstanceGuid, DirectCast(panel.Items.Last(), Grasshopper.GUI.RemotePanel.RcpItem).OwnerInstanceId)

      ' SaveAs moves the document's FilePath to the copy path, as the next lines confirm.
      Assert.True(registry.RunLine("-Grasshopper Document SaveAs " & copy))
      Assert.True(System.IO.File.Exists(copy))
      Assert.Equal(copy, canvas.Document.FilePath)
      ' Deleting the copy and then running Save shows that a plain Save writes to the new path,
      ' not to the original file.
      System.IO.File.Delete(copy)
      Assert.True(registry.RunLine("-Grasshopper Document Save"))
      Assert.True(System.IO.File.Exists(copy))

      Assert.True(registry.RunLine("-Grasshopper Solver Disable"))
      Assert.False(GH_Document.EnableSolutions)
      ' Toggle from the disabled state must re-enable solutions.
      Assert.True(registry.RunLine("-Grasshopper Solver Toggle"))
      Assert.True(GH_Document.EnableSolutions)
      ' Several verbs on one line run left to right, so Disable followed by Enable leaves
      ' solutions enabled, and the banner verb is applied as well.
      Assert.True(registry.RunLine("-Grasshopper Solver Disable Solver Enable Banner Disable"))
      Assert.True(GH_Document.EnableSolutions)
      Assert.False(Grasshopper.Instances.AutoShowBanner)
      Assert.True(registry.RunLine("-Grasshopper Banner Enable"))
      Assert.True(Grasshopper.Instances.AutoShowBanner)

      ' CloseAll leaves the same canvas object with no document, which is why the earlier canvas
      ' reference can still be checked.
      Assert.True(registry.RunLine("-Grasshopper Document CloseAll Window Hide"))
      Assert.False(canvas.IsDocument)
      Assert.True(registry.RunLine("-Grasshopper Window Toggle"))
      Assert.True(Grasshopper.Instances.DocumentEditor.Visible)
      Assert.True(registry.RunLine("-Grasshopper Window Toggle"))
      ' After the second toggle the editor may be either Nothing or hidden, and both count as not
      ' visible.
      Assert.False(Grasshopper.Instances.DocumentEditor IsNot Nothing AndAlso Grasshopper.Instances.DocumentEditor.Visible)
      ' Load creates the editor without showing it.
      Assert.True(registry.RunLine("-Grasshopper Window Load"))
      Assert.False(Grasshopper.Instances.DocumentEditor.Visible)
      Assert.True(registry.RunLine("-Grasshopper Window Show"))
      Assert.True(Grasshopper.Instances.DocumentEditor.Visible)
      Assert.True(registry.RunLine("-Grasshopper Window Hide"))
    Finally
      ' EnableSolutions is shared static state, so it is reset here for later tests even if an
      ' assertion failed partway.
      GH_Document.EnableSolutions = True
      If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
      If System.IO.File.Exists(copy) Then System.IO.File.Delete(copy)
    End Try
  End Sub
End Class
