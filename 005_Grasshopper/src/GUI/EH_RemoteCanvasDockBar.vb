' Mirrors the number sliders and boolean switches of the active definition as remote controls
' stacked in a panel, beside a toolbar for choosing the active definition, recomputing it and
' setting its preview mode. On load the bar subscribes to the definition server's
' active-definition and list-changed events, builds the panel, and hooks the active definition's
' ObjectAdded and ObjectDeleted events. When the active definition changes, those object handlers
' move from the old definition to the new one. The combo box is then refilled, the toolbar and
' preview icon are updated, and the panel is rebuilt. Later additions and deletions add or remove
' single controls instead of rebuilding.
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Display
Imports Grasshopper.Plugin

Imports RMA.OpenNURBS
Imports RMA.Rhino.RhUtil

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base


Namespace Grasshopper.GUI
Public Class EH_RemoteCanvasDockBar

  Sub New()

    MyBase.new()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  ''' <summary>
  ''' Builds a new Guid from the same fixed literal on every call, so every caller gets an equal
  ''' value identifying this bar.
  ''' </summary>
  Public Shared Function BarID() As Guid
    Return New Guid("{7F21A56A-5176-4ff2-8574-18C4ACC05703}")
  End Function

  ''' <summary>
  ''' Server subscriptions come first so later changes reach the bar. The panel is then built and
  ''' the object handlers hooked for whatever definition is already active.
  ''' </summary>
  Private Sub EH_RemoteCanvasDockBar_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    AddHandler EH_InstanceServer.DefinitionServer.NewActiveDefinition, AddressOf NewActiveDefinition
    AddHandler EH_InstanceServer.DefinitionServer.DefinitionListChanged, AddressOf DefinitionListChanged
    EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)

    RecreateRemoteControlCollection()
    CreateHandlers(EH_InstanceServer.ActiveDefinition)

  End Sub

  ''' <summary>
  ''' Each show or hide asks the definition server to re-check its display conduits.
  ''' </summary>
  Private Sub EH_RemoteCanvasDockBar_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
    EH_InstanceServer.DefinitionServer.EvaluateConduitValidity()
  End Sub

  ''' <summary>
  ''' Defaults to True. When False, full rebuilds in RecreateRemoteControlCollection return at once,
  ''' but single controls are still added and removed by the object events.
  ''' </summary>
  Protected m_Active As Boolean = True
  Public Property Active() As Boolean
    Get
      Return m_Active
    End Get
    Set(ByVal value As Boolean)
      m_Active = value
    End Set
  End Property


  ''' <summary>
  ''' Only the recompute button and the definition combo are toggled; the preview drop-down keeps
  ''' its state.
  ''' </summary>
  Private Sub EnableToolbar(ByVal bEnable As Boolean)
    btnRecompute.Enabled = bEnable
    cmbDefinitions.Enabled = bEnable
  End Sub

  ''' <summary>
  ''' Because Clear resets the selection to none, assigning SelectedItem raises
  ''' SelectedIndexChanged. That handler writes the same definition back to the server's
  ''' ActiveDefinition. With no definitions the combo is left empty and disabled.
  ''' </summary>
  Private Sub DefinitionListChanged(ByVal sender As EH_DefinitionServer)
    cmbDefinitions.Items.Clear()
    If (sender.Definitions.Count = 0) Then
      cmbDefinitions.Enabled = False
    Else
      cmbDefinitions.Enabled = True
      For Each iDefinition As EH_Definition In sender.Definitions
        cmbDefinitions.Items.Add(iDefinition)
      Next

      If (sender.ActiveDefinition IsNot Nothing) Then
        cmbDefinitions.SelectedItem = sender.ActiveDefinition
      End If
    End If
  End Sub

  ''' <summary>
  ''' The previous definition is released before the new one is hooked, so events from a definition
  ''' that is no longer active do not add controls. When nDef is Nothing the toolbar is disabled and
  ''' the preview icon keeps its last image.
  ''' </summary>
  Private Sub NewActiveDefinition(ByVal sender As EH_DefinitionServer, ByVal nDef As EH_Definition, ByVal nPrevDef As EH_Definition)
    ReleaseHandlers(nPrevDef)
    CreateHandlers(nDef)
    DefinitionListChanged(sender)

    If (nDef Is Nothing) Then
      EnableToolbar(False)
    Else
      EnableToolbar(True)
      Select Case nDef.PreviewMode
        Case Display.EH_ConduitMode.disabled
          btnPreviewSettings.Image = My.Resources.PreviewDisabled
        Case Display.EH_ConduitMode.wireframe
          btnPreviewSettings.Image = My.Resources.PreviewWireFrame
        Case Display.EH_ConduitMode.shaded
          btnPreviewSettings.Image = My.Resources.PreviewGeometry
      End Select
    End If
    RecreateRemoteControlCollection(nDef)
  End Sub

  ''' <summary>
  ''' Releasing first means calling this twice for the same definition still leaves one subscription
  ''' per event. RemoveHandler on a handler that was never added does nothing in VB.
  ''' </summary>
  Private Sub CreateHandlers(ByVal source As EH_Definition)
    ReleaseHandlers(source)
    If source Is Nothing Then Return

    AddHandler source.ObjectAdded, AddressOf Definition_ObjectAdded
    AddHandler source.ObjectDeleted, AddressOf Definition_ObjectDeleted
  End Sub
  Private Sub ReleaseHandlers(ByVal source As EH_Definition)
    If source Is Nothing Then Return

    RemoveHandler source.ObjectAdded, AddressOf Definition_ObjectAdded
    RemoveHandler source.ObjectDeleted, AddressOf Definition_ObjectDeleted
  End Sub

  ''' <summary>
  ''' Both type tests run independently, and the attribute list is not used. Objects of any other
  ''' type are ignored.
  ''' </summary>
  Private Sub Definition_ObjectAdded(ByVal sender As EH_Definition, ByVal nObject As IEH_DefinitionObject, ByVal bAttributes As List(Of IEH_Attributes))
    If nObject Is Nothing Then Return
    If TypeOf (nObject) Is EH_NumberSlider Then
      RegisterSlider(CType(nObject, EH_NumberSlider))
    End If
    If TypeOf (nObject) Is EH_BooleanSwitch Then
      RegisterSwitch(CType(nObject, EH_BooleanSwitch))
    End If
  End Sub
  ''' <summary>
  ''' Treats an unhidden object like a newly added one, so an unhidden slider or switch gets its
  ''' control back.
  ''' </summary>
  Private Sub Definition_ObjectUnHidden(ByVal sender As EH_Definition, ByVal nObject As IEH_DefinitionObject, ByVal bAttributes As List(Of IEH_Attributes))
    If nObject Is Nothing Then Return
    Definition_ObjectAdded(sender, nObject, bAttributes)
  End Sub
  ''' <summary>
  ''' Mirrors Definition_ObjectAdded and removes at most one control per deleted slider or switch.
  ''' </summary>
  Private Sub Definition_ObjectDeleted(ByVal sender As EH_Definition, ByVal nObject As IEH_DefinitionObject, ByVal bAttributes As List(Of IEH_Attributes))
    If nObject Is Nothing Then Return
    If TypeOf (nObject) Is EH_NumberSlider Then
      UnregisterSlider(CType(nObject, EH_NumberSlider))
    End If
    If TypeOf (nObject) Is EH_BooleanSwitch Then
      UnregisterSwitch(CType(nObject, EH_BooleanSwitch))
    End If
  End Sub

  Private Sub btnRecompute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRecompute.Click
    ' NewSolution(True) runs only when the server reports an active definition, so a click with
    ' none does nothing.
    If EH_InstanceServer.DefinitionServer.IsActiveDefinition Then EH_InstanceServer.DefinitionServer.ActiveDefinition.NewSolution(True)
  End Sub

  Private Sub btnRebuildEvents_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs)
    If Not EH_InstanceServer.DefinitionServer.IsActiveDefinition Then Exit Sub

  End Sub
  ''' <summary>
  ''' Flips the flag. When it has just been switched on, a solution is forced so the definition
  ''' catches up with events it ignored while the flag was off.
  ''' </summary>
  Private Sub btnRespondToExpHis_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    If Not EH_InstanceServer.DefinitionServer.IsActiveDefinition Then Exit Sub
    EH_InstanceServer.DefinitionServer.ActiveDefinition.RespondToGrasshopperEvents = Not EH_InstanceServer.DefinitionServer.ActiveDefinition.RespondToGrasshopperEvents
    If EH_InstanceServer.DefinitionServer.ActiveDefinition.RespondToGrasshopperEvents Then EH_InstanceServer.DefinitionServer.ActiveDefinition.NewSolution(True)
  End Sub
  ''' <summary>
  ''' Same pattern as btnRespondToExpHis_Click, for the Rhino-event flag.
  ''' </summary>
  Private Sub btnRespondToRhino_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    If Not EH_InstanceServer.DefinitionServer.IsActiveDefinition Then Exit Sub
    EH_InstanceServer.DefinitionServer.ActiveDefinition.RespondToRhinoEvents = Not EH_InstanceServer.DefinitionServer.ActiveDefinition.RespondToRhinoEvents
    If EH_InstanceServer.DefinitionServer.ActiveDefinition.RespondToRhinoEvents Then EH_InstanceServer.DefinitionServer.ActiveDefinition.NewSolution(True)
  End Sub
  ''' <summary>
  ''' Bolds the menu item that matches the current preview mode and resets the other two to the
  ''' toolbar font. Each opening creates a new bold Font.
  ''' </summary>
  Private Sub btnPreviewSettings_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPreviewSettings.DropDownOpening
    Dim iActiveDef As EH_Definition = EH_InstanceServer.DefinitionServer.ActiveDefinition
    If iActiveDef Is Nothing Then Return
    Select Case iActiveDef.PreviewMode
      Case Display.EH_ConduitMode.disabled
        btnNoPreview.Font = New Drawing.Font(tlbDefAccess.Font, Drawing.FontStyle.Bold)
        btnWireframePreview.Font = tlbDefAccess.Font
        btnShadedPreview.Font = tlbDefAccess.Font
      Case Display.EH_ConduitMode.wireframe
        btnNoPreview.Font = tlbDefAccess.Font
        btnWireframePreview.Font = New Drawing.Font(tlbDefAccess.Font, Drawing.FontStyle.Bold)
        btnShadedPreview.Font = tlbDefAccess.Font
      Case Display.EH_ConduitMode.shaded
        btnNoPreview.Font = tlbDefAccess.Font
        btnWireframePreview.Font = tlbDefAccess.Font
        btnShadedPreview.Font = New Drawing.Font(tlbDefAccess.Font, Drawing.FontStyle.Bold)
    End Select
  End Sub
  ''' <summary>
  ''' The mode is set before Regen so the redraw of Rhino's active document uses it. The button icon
  ''' is then updated to match.
  ''' </summary>
  Private Sub btnNoPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNoPreview.Click
    If Not EH_InstanceServer.DefinitionServer.IsActiveDefinition Then Exit Sub
    EH_InstanceServer.DefinitionServer.ActiveDefinition.PreviewMode = Display.EH_ConduitMode.disabled
    RhinoApp().ActiveDoc().Regen()
    btnPreviewSettings.Image = My.Resources.PreviewDisabled
  End Sub
  ''' <summary>
  ''' Same sequence as btnNoPreview_Click, for wireframe preview.
  ''' </summary>
  Private Sub btnWireframePreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWireframePreview.Click
    If Not EH_InstanceServer.DefinitionServer.IsActiveDefinition Then Exit Sub
    EH_InstanceServer.DefinitionServer.ActiveDefinition.PreviewMode = Display.EH_ConduitMode.wireframe
    RhinoApp().ActiveDoc().Regen()
    btnPreviewSettings.Image = My.Resources.PreviewWireFrame
  End Sub
  ''' <summary>
  ''' Same sequence as btnNoPreview_Click, for shaded preview.
  ''' </summary>
  Private Sub btnShadedPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShadedPreview.Click
    If Not EH_InstanceServer.DefinitionServer.IsActiveDefinition Then Exit Sub
    EH_InstanceServer.DefinitionServer.ActiveDefinition.PreviewMode = Display.EH_ConduitMode.shaded
    RhinoApp().ActiveDoc().Regen()
    btnPreviewSettings.Image = My.Resources.PreviewGeometry
  End Sub


  Private Sub cmbDefinitions_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDefinitions.SelectedIndexChanged
    Dim nDef = cmbDefinitions.SelectedItem
    ' SelectedItem is Nothing while the combo is being cleared and refilled, and that case is
    ' skipped.
    If nDef Is Nothing Then Exit Sub
    With EH_InstanceServer.DefinitionServer
      .ActiveDefinition = CType(nDef, EH_Definition)
    End With
  End Sub

  ''' <summary>
  ''' Rebuilds the panel for the server's current active definition.
  ''' </summary>
  Public Sub RecreateRemoteControlCollection()
    RecreateRemoteControlCollection(EH_InstanceServer.ActiveDefinition)
  End Sub
  Public Sub RecreateRemoteControlCollection(ByVal source As EH_Definition)
    If Not Active Then Return

    ' Layout is suspended so removing and adding many controls triggers a single layout pass; both
    ' exits resume it.
    Me.pnlControls.SuspendLayout()
    ' The controls are copied to an array before Clear so they can still be unregistered and
    ' disposed afterwards. With 3 controls the upper bound is 2, and with 0 controls it is -1,
    ' which gives an empty array.
    Dim iOldControls(Me.pnlControls.Controls.Count - 1) As Windows.Forms.Control
    Me.pnlControls.Controls.CopyTo(iOldControls, 0)
    Me.pnlControls.Controls.Clear()
    ' Only remote switch and slider controls are unregistered and disposed; any other control is
    ' just dropped from the panel.
    For Each iOldControl As Windows.Forms.Control In iOldControls
      If TypeOf (iOldControl) Is EH_RemoteSwitchControl Then
        CType(iOldControl, EH_RemoteSwitchControl).UnregisterTarget()
        iOldControl.Dispose()
      ElseIf TypeOf (iOldControl) Is EH_RemoteSliderControl Then
        CType(iOldControl, EH_RemoteSliderControl).UnregisterTarget()
        iOldControl.Dispose()
      End If
    Next
    ' With no definition the whole toolbar is disabled and the panel stays empty.
    If source Is Nothing Then
      Me.tlbDefAccess.Enabled = False
      Me.pnlControls.ResumeLayout()
      Return
    End If

    Me.tlbDefAccess.Enabled = True
    Dim iSliders As List(Of EH_NumberSlider) = Me.FindSliders(source)
    Dim iSwitches As List(Of EH_BooleanSwitch) = Me.FindSwitches(source)

    ' Switches are added before sliders. With Dock Top, each newly added control is docked above
    ' the earlier ones, so the sliders end up above the switches.
    For Each iSwitch In iSwitches
      Me.RegisterSwitch(iSwitch)
    Next

    For Each iSlider In iSliders
      Me.RegisterSlider(iSlider)
    Next

    Me.pnlControls.ResumeLayout()
  End Sub


  ''' <summary>
  ''' Creates a control each time it is called, so a switch registered twice gets two controls.
  ''' Always returns True.
  ''' </summary>
  Protected Function RegisterSwitch(ByVal iSwitch As EH_BooleanSwitch) As Boolean
    Dim iSwitchControl As New EH_RemoteSwitchControl
    iSwitchControl.RegisterTarget(iSwitch)
    iSwitchControl.Dock = System.Windows.Forms.DockStyle.Top
    pnlControls.Controls.Add(iSwitchControl)
    Return True
  End Function
  ''' <summary>
  ''' Removes only the first control whose target is the given switch and returns True; it returns
  ''' False if none matches. Returning right after Remove keeps the loop from continuing over the
  ''' changed collection.
  ''' </summary>
  Protected Function UnregisterSwitch(ByVal iSwitch As EH_BooleanSwitch) As Boolean
    For Each iControl As Windows.Forms.Control In pnlControls.Controls
      If TypeOf (iControl) Is EH_RemoteSwitchControl Then
        Dim iSwitch_Control As EH_RemoteSwitchControl = CType(iControl, EH_RemoteSwitchControl)
        If iSwitch_Control.IsTarget(iSwitch) Then
          iSwitch_Control.UnregisterTarget()
          pnlControls.Controls.Remove(iControl)
          Return True
        End If
      End If
    Next
    Return False
  End Function

  ''' <summary>
  ''' Same as RegisterSwitch, for sliders: one new control per call, docked to the top.
  ''' </summary>
  Protected Function RegisterSlider(ByVal iSlider As EH_NumberSlider) As Boolean
    Dim iSliderControl As New EH_RemoteSliderControl
    iSliderControl.RegisterTarget(iSlider)
    iSliderControl.Dock = System.Windows.Forms.DockStyle.Top
    pnlControls.Controls.Add(iSliderControl)
    Return True
  End Function
  ''' <summary>
  ''' Same first-match removal as UnregisterSwitch, for slider controls.
  ''' </summary>
  Protected Function UnregisterSlider(ByVal iSlider As EH_NumberSlider) As Boolean
    For Each iControl As Windows.Forms.Control In pnlControls.Controls
      If TypeOf (iControl) Is EH_RemoteSliderControl Then
        Dim iSlider_Control As EH_RemoteSliderControl = CType(iControl, EH_RemoteSliderControl)
        If iSlider_Control.IsTarget(iSlider) Then
          iSlider_Control.UnregisterTarget()
          pnlControls.Controls.Remove(iControl)
          Return True
        End If
      End If
    Next
    Return False
  End Function

  ''' <summary>
  ''' Returns an empty list for a Nothing definition; otherwise the sliders in the order the
  ''' definition enumerates its objects.
  ''' </summary>
  Protected Function FindSliders(ByVal iDef As EH_Definition) As List(Of EH_NumberSlider)
    Dim iSliderList As New List(Of EH_NumberSlider)
    If iDef Is Nothing Then Return iSliderList
    For Each iObject In iDef.Objects
      If TypeOf (iObject) Is Grasshopper.Kernel.Special.EH_NumberSlider Then
        iSliderList.Add(CType(iObject, EH_NumberSlider))
      End If
    Next
    Return iSliderList
  End Function
  ''' <summary>
  ''' Same scan as FindSliders, collecting boolean switches instead.
  ''' </summary>
  Protected Function FindSwitches(ByVal iDef As EH_Definition) As List(Of EH_BooleanSwitch)
    Dim iSwitchList As New List(Of EH_BooleanSwitch)
    If iDef Is Nothing Then Return iSwitchList
    For Each iObject In iDef.Objects
      If TypeOf (iObject) Is Grasshopper.Kernel.Special.EH_BooleanSwitch Then
        iSwitchList.Add(CType(iObject, EH_BooleanSwitch))
      End If
    Next
    Return iSwitchList
  End Function

End Class
End Namespace
