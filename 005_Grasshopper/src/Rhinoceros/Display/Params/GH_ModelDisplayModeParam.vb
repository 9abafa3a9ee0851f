Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Params
Imports Grasshopper.Rhinoceros.Render
Imports Rhino
Imports Rhino.Display
Imports Rhino.Input
Imports Rhino.Input.Custom
Namespace Grasshopper.Rhinoceros.Display.Params
  ''' <summary>
  ''' Parameter for display modes. Values are picked from a list box of the modes that allow object
  ''' assignment, or typed by name.
  ''' </summary>
  Public Class Param_ModelDisplayMode
    Inherits GH_ModelContentParam(Of GH_ModelDisplayMode)
    ''' <inheritdoc/>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' This Guid identifies the parameter type in saved definitions, so it must never change.
        Return New Guid("{64539BD9-E33E-4CFF-91DC-4987E8040D48}")
      End Get
    End Property
    ''' <value>Always Returns GH_Exposure.hidden.</value>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Hidden keeps the parameter off the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property
    ''' <summary>
    ''' Gets the module icon.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ObjectDisplayMode_24x24
      End Get
    End Property
    ''' <summary>
    ''' Initializes a new instance of the Param_ModelDisplayMode class.
    ''' </summary>
    Sub New()
      MyBase.New(New GH_InstanceDescription("Model Display Mode", "Display Mode", "Contains a collection of model display modes", "Params", "Objects"))
    End Sub
    ''' <summary>
    ''' Custom preferred cast override.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_ModelDisplayMode
      Return GH_ModelDisplayMode.PreferredCast(data)
    End Function
    ''' <summary>
    ''' Method called when the user right-clicks the parameter and clicks 'Set one <type>'.
    ''' This method is only ever called when there are NO sources to this parameter.
    ''' </summary>
    ''' <param name="value">Value assigned to this parameter if successful.</param>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelDisplayMode) As GH_GetterResult
      Dim getter = New GetString()
      ' The default is looked up by Id, so it follows the local name in the user's language.
      getter.SetDefaultString(DisplayModeDescription.GetDisplayMode(DisplayModeDescription.WireframeId).LocalName)
      getter.SetCommandPrompt(String.Format("{0} Name", TypeName))
      getter.AcceptNothing(True)
      Dim rc = getter.[Get]()
      ' Only a typed string succeeds. Any other result cancels and leaves value untouched.
      If rc = GetResult.String Then
        Dim description = DisplayModeDescription.FindByName(getter.StringResult())
        ' An unknown name cancels rather than failing, and value is left unchanged.
        If description Is Nothing Then
          Return GH_GetterResult.cancel
        End If
        ' Only the mode Id is stored. No document is passed, because display modes are looked up
        ' without one.
        value = New GH_ModelDisplayMode(Nothing, description.Id)
        Return GH_GetterResult.success
      End If
      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' Method called when the user right-clicks the parameter and clicks 'Set many <type>'.
    ''' This method is only ever called when there are NO sources to this parameter.
    ''' </summary>
    ''' <param name="values">Values assigned to this parameter if successful.</param>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelDisplayMode)) As GH_GetterResult
      ' Many values are set through the list box instead, so this prompt never yields data.
      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' Adds support for a list box of all display modes.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The list is offered only when the parameter has no sources and a Rhino document is open.
      If Me.SourceCount <> 0 Then Return Nothing
      If Instances.ActiveRhinoDoc Is Nothing Then Return Nothing
      Dim disp = New ToolStripMenuItem(String.Format("Set {0}", "Display Modes"))
      ' The size scales with the UI; for example, a scale of 1.5 gives a 225 by 225 pixel box.
      ' Sorted stays False so the order matches the order of the display modes.
      Dim list = New ListBox() With {
          .BorderStyle = BorderStyle.FixedSingle,
          .Width = CInt(GH_GraphicsUtil.UiScale * 150),
          .Height = CInt(GH_GraphicsUtil.UiScale * 150),
          .SelectionMode = SelectionMode.MultiExtended,
          .Sorted = False
      }
      ' This handler is attached before RefreshList, which detaches and reattaches it around
      ' filling. Removing a new delegate works because VB matches delegates by target and method.
      AddHandler list.SelectedIndexChanged, New EventHandler(AddressOf ListBox_SelectedIndexChanged)
      Menu_AppendCustomItem(disp.DropDown, list, Nothing, True, CInt(GH_GraphicsUtil.UiScale * 150), True)
      RefreshList(list)
      Return disp
    End Function
    ''' <summary>
    ''' Refreshes the list using ModelDisplayMode names.
    ''' </summary>
    Private Sub RefreshList(ByVal listBox As ListBox)
      ' Without detaching, each selection restored below would fire the handler, which clears
      ' PersistentData while it is being enumerated and expires the solution.
      RemoveHandler listBox.SelectedIndexChanged, New EventHandler(AddressOf ListBox_SelectedIndexChanged)
      listBox.BeginUpdate()
      listBox.Items.Clear()
      For Each item In DisplayModeDescription.GetDisplayModes()
        ' Modes that cannot be assigned to objects are left out of the list.
        If Not item.AllowObjectAssignment Then Continue For
        Dim display = New GH_ModelDisplayMode(Nothing, item.Id)
        display.PullContent()
        listBox.Items.Add(display)
      Next
      ' Restoring the selection depends on stored values comparing equal to the freshly built
      ' items, because the list finds them by Equals.
      For Each item As GH_ModelDisplayMode In PersistentData.OfType(Of GH_ModelDisplayMode)()
        listBox.SelectedItems.Add(item)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, New EventHandler(AddressOf ListBox_SelectedIndexChanged)
    End Sub
    ''' <summary>
    ''' Listbox selection has changed -> populate persistent data.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return
      ' This is recorded before Clear so that undo restores the previous values.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      ' Values follow list order, not click order. An empty selection leaves the parameter with no
      ' persistent data.
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelDisplayMode))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ' Expiring with recompute makes downstream components see the new selection at once.
      ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' We want to hide the normal single/many value menu items since in this case, 
    ''' that options are not use.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub
    ''' <summary>
    ''' We don’t want to append the default manage collection menu option.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub
  End Class
  ''' <summary>
  ''' Parameter for page layouts of the active document. Each value holds the document and the main
  ''' viewport Id of one page view.
  ''' </summary>
  Public Class Param_ModelPageViewport
    Inherits GH_ModelContentParam(Of GH_ModelPageViewport)
    ''' <inheritdoc/>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{4E007C9E-6521-4819-B16F-BDD3E768E003}")
      End Get
    End Property
    ''' <value>Always Returns GH_Exposure.hidden.</value>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    ''' <summary>
    ''' Gets the module icon.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Pages_24x24
      End Get
    End Property
    ''' <summary>
    ''' Initializes a new instance of the Param_ModelPageViewport class.
    ''' </summary>
    Sub New()
      MyBase.New(New GH_InstanceDescription("Page Layout", "Layout", "Contains a collection of rhino layouts", "Params", "Geometry"))
    End Sub
    ''' <summary>
    ''' Custom preferred cast override.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_ModelPageViewport
      Return GH_ModelPageViewport.PreferredCast(data)
    End Function
    ''' <summary>
    ''' Method called when the user right-clicks the parameter and clicks 'Set one <type>'.
    ''' This method is only ever called when there are NO sources to this parameter.
    ''' </summary>
    ''' <param name="value">Value assigned to this parameter if successful.</param>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelPageViewport) As GH_GetterResult
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return GH_GetterResult.cancel
      Dim getter = New GetString()
      ' The active view's name is offered as a default only when that view is a page layout;
      ' otherwise a name must be typed.
      If Instances.ActiveRhinoDoc.Views.ActiveView.MainViewport.ViewportType = ViewportType.PageViewMainViewport Then
        getter.SetDefaultString(doc.Views.ActiveView.MainViewport.Name)
        getter.AcceptNothing(True)
      End If
      getter.SetCommandPrompt(String.Format("{0} Name", TypeName))
      Dim rc As GetResult = getter.[Get]()
      If rc = GetResult.String Then
        Dim viewName As String = getter.StringResult()
        ' If two layouts share a name, the first page view returned wins.
        Dim item = doc.Views.GetPageViews().FirstOrDefault(Function(x) x.MainViewport.Name = viewName)
        If item Is Nothing Then Return GH_GetterResult.cancel
        value = New GH_ModelPageViewport(doc, item.MainViewport.Id)
        Return GH_GetterResult.success
      End If
      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' Method called when the user right-clicks the parameter and clicks 'Set many <type>'.
    ''' This method is only ever called when there are NO sources to this parameter.
    ''' </summary>
    ''' <param name="values">Values assigned to this parameter if successful.</param>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelPageViewport)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' Adds support for a list box of all page layouts.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      If Me.SourceCount <> 0 Then Return Nothing
      If Instances.ActiveRhinoDoc Is Nothing Then Return Nothing
      Dim disp = New ToolStripMenuItem(String.Format("Set {0}", "Page Layouts"))
      Dim list = New ListBox() With {
          .DisplayMember = "DisplayName",
          .BorderStyle = BorderStyle.FixedSingle,
          .Width = CInt(GH_GraphicsUtil.UiScale * 150),
          .Height = CInt(GH_GraphicsUtil.UiScale * 150),
          .SelectionMode = SelectionMode.MultiExtended,
          .Sorted = False
      }
      AddHandler list.SelectedIndexChanged, New EventHandler(AddressOf ListBox_SelectedIndexChanged)
      Menu_AppendCustomItem(disp.DropDown, list, Nothing, True, CInt(GH_GraphicsUtil.UiScale * 150), True)
      RefreshList(list)
      Return disp
    End Function
    ''' <summary>
    ''' Refreshes the list using ModelPageViewport names.
    ''' </summary>
    Private Sub RefreshList(ByVal listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, New EventHandler(AddressOf ListBox_SelectedIndexChanged)
      listBox.BeginUpdate()
      ' Items show their Path property, which replaces the DisplayName set when the list was
      ' created.
      listBox.DisplayMember = "Path"
      listBox.Items.Clear()
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      ' doc is not checked here, because Menu_CustomMultiValueItem calls this only after making
      ' sure a document is open.
      For Each item In doc.Views.GetPageViews()
        Dim p = New GH_ModelPageViewport(doc, item.MainViewport.Id)
        p.PullContent()
        listBox.Items.Add(p)
      Next
      For Each item As GH_ModelPageViewport In PersistentData.OfType(Of GH_ModelPageViewport)()
        listBox.SelectedItems.Add(item)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, New EventHandler(AddressOf ListBox_SelectedIndexChanged)
    End Sub
    ''' <summary>
    ''' Listbox selection has changed -> populate persistent data.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return
      ' The same order as the display mode parameter applies: record undo, replace the data,
      ' notify, then recompute.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelPageViewport))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' We want to hide the normal single/many value menu items since in this case, 
    ''' that options are not use.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub
    ''' <summary>
    ''' We don’t want to append the default manage collection menu option.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub
  End Class
  ''' <summary>
  ''' Parameter for standard modeling viewports of the active document, identified by document and
  ''' main viewport Id.
  ''' </summary>
  Public Class Param_ModelStandardViewport
    Inherits GH_ModelContentParam(Of GH_ModelStandardViewport)
    ''' <inheritdoc/>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{2AAB104A-5B20-4D8F-A918-FDA5F016C828}")
      End Get
    End Property
    ''' <value>Always Returns GH_Exposure.hidden.</value>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    ''' <summary>
    ''' Gets the module icon.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Viewport_24x24
      End Get
    End Property
    ''' <summary>
    ''' Initializes a new instance of the Param_ModelStandardViewport class.
    ''' </summary>
    Sub New()
      MyBase.New(New GH_InstanceDescription("Viewport", "Viewport", "Contains a collection of rhino viewports", "Params", "Geometry"))
    End Sub
    ''' <summary>
    ''' Custom preferred cast override.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_ModelStandardViewport
      Return GH_ModelStandardViewport.PreferredCast(data)
    End Function
    ''' <summary>
    ''' Method called when the user right-clicks the parameter and clicks 'Set one <type>'.
    ''' This method is only ever called when there are NO sources to this parameter.
    ''' </summary>
    ''' <param name="value">Value assigned to this parameter if successful.</param>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelStandardViewport) As GH_GetterResult
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return GH_GetterResult.cancel
      Dim getter = New GetString()
      ' The active view's name is offered as a default only when that view is a standard modeling
      ' viewport.
      If Instances.ActiveRhinoDoc.Views.ActiveView.MainViewport.ViewportType = ViewportType.StandardModelingViewport Then
        getter.SetDefaultString(doc.Views.ActiveView.MainViewport.Name)
        getter.AcceptNothing(True)
      End If
      getter.SetCommandPrompt(String.Format("{0} Name", TypeName))
      Dim rc As GetResult = getter.[Get]()
      If rc = GetResult.String Then
        Dim viewName As String = getter.StringResult()
        ' Only standard views are searched, so typing a page layout name cancels.
        Dim item = doc.Views.GetStandardRhinoViews().FirstOrDefault(Function(x) x.MainViewport.Name = viewName)
        If item Is Nothing Then Return GH_GetterResult.cancel
        value = New GH_ModelStandardViewport(doc, item.MainViewport.Id)
        Return GH_GetterResult.success
      End If
      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' Method called when the user right-clicks the parameter and clicks 'Set many <type>'.
    ''' This method is only ever called when there are NO sources to this parameter.
    ''' </summary>
    ''' <param name="values">Values assigned to this parameter if successful.</param>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelStandardViewport)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' Adds support for a list box of all viewports.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      If Me.SourceCount <> 0 Then Return Nothing
      If Instances.ActiveRhinoDoc Is Nothing Then Return Nothing
      Dim disp = New ToolStripMenuItem(String.Format("Set {0}", "Viewports"))
      Dim list = New ListBox() With {
          .DisplayMember = "DisplayName",
          .BorderStyle = BorderStyle.FixedSingle,
          .Width = CInt(GH_GraphicsUtil.UiScale * 150),
          .Height = CInt(GH_GraphicsUtil.UiScale * 150),
          .SelectionMode = SelectionMode.MultiExtended,
          .Sorted = False
      }
      AddHandler list.SelectedIndexChanged, New EventHandler(AddressOf ListBox_SelectedIndexChanged)
      Menu_AppendCustomItem(disp.DropDown, list, Nothing, True, CInt(GH_GraphicsUtil.UiScale * 150), True)
      RefreshList(list)
      Return disp
    End Function
    ''' <summary>
    ''' Refreshes the list using ModelStandardViewport names.
    ''' </summary>
    Private Sub RefreshList(ByVal listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, New EventHandler(AddressOf ListBox_SelectedIndexChanged)
      listBox.BeginUpdate()
      ' Items show their Path property, which replaces the DisplayName set when the list was
      ' created.
      listBox.DisplayMember = "Path"
      listBox.Items.Clear()
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      ' doc is non-null here, because the menu item is built only when a document is open.
      For Each item In doc.Views.GetStandardRhinoViews()
        Dim p = New GH_ModelStandardViewport(doc, item.MainViewport.Id)
        p.PullContent()
        listBox.Items.Add(p)
      Next
      For Each item As GH_ModelStandardViewport In PersistentData.OfType(Of GH_ModelStandardViewport)()
        listBox.SelectedItems.Add(item)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, New EventHandler(AddressOf ListBox_SelectedIndexChanged)
    End Sub
    ''' <summary>
    ''' Listbox selection has changed -> populate persistent data.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return
      ' Undo is recorded before the data is replaced, so undo restores the previous selection.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelStandardViewport))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' We want to hide the normal single/many value menu items since in this case, 
    ''' that options are not use.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub
    ''' <summary>
    ''' We don’t want to append the default manage collection menu option.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub
  End Class
End Namespace
