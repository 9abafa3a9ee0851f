' Runs the main editor window around the active definition. On load it restores the saved window
' geometry, builds the component ribbon and subscribes to the definition server. On close it saves
' the geometry and then either unsubscribes or only hides the window. Server events arrive through
' NewActiveDefinition and DefinitionListChanged, which keep the title bar, the definition combo
' box and the canvas toolbar in step with the current definition. The field m_last_used_def holds
' the single definition whose ModifiedChanged event this form has hooked, and each path that
' replaces it first removes the old handler. Collapse state (m_Collapsed, m_ExpandedHeight,
' m_CollapsedHeight) is shared with position storage, so a collapsed window saves its expanded
' height.
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Display

Namespace Grasshopper.GUI
    Partial Public Class EH_DefinitionEditor
        Inherits System.Windows.Forms.Form

#Region "Form base"
        ''' <summary>
        ''' The order matters here: geometry is restored before m_ExpandedHeight is captured, and
        ''' NewActiveDefinition is called once by hand before the handlers are attached, so the
        ''' title and toolbar match whatever definition already exists when the form first appears.
        ''' </summary>
        Private Sub DefinitionEditorForm_Load(ByVal sender As Object, ByVal e As EventArgs)

            ' With AllPaintingInWmPaint the form does its background erase during the paint
            ' message rather than in a separate erase step, which reduces flicker.
            Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)

            'Make sure that all fields contain correct decimal separators
            Plugin.EH_InstanceServer.EnforceInvariantCulture()

            'Fix the text rendering defaults for all form objects
            EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)

            'Populate the ribbon with available tabs and objects
            Me.PopulateRibbon()

            'Restore form position data
            Me.RestoreDialogPositionData()
            ' Seeds the expanded height from the restored size; CollapseForm overwrites it each
            ' time the form collapses.
            Me.m_ExpandedHeight = Me.Height
            Me.CanvasSplitter.AdjustNeighbour()

            'Update the canvas toolbar panel
            Me.EnableCanvasToolbar(Plugin.EH_InstanceServer.DefinitionServer.IsActiveDefinition)

            'Connect events so that we can spot activedefinition changes
            Me.NewActiveDefinition(Plugin.EH_InstanceServer.DefinitionServer, Plugin.EH_InstanceServer.DefinitionServer.ActiveDefinition, Nothing)
            ' The handlers are attached only after the direct call above. FormClosing removes them
            ' again, but only on a real close, not when the form is merely hidden.
            AddHandler Plugin.EH_InstanceServer.DefinitionServer.NewActiveDefinition, AddressOf Me.NewActiveDefinition
            AddHandler Plugin.EH_InstanceServer.DefinitionServer.DefinitionListChanged, AddressOf Me.DefinitionListChanged
        End Sub
        ''' <summary>
        ''' Sets the flag that FormClosing checks, so this close goes through instead of becoming a
        ''' hide. Nothing here resets the flag, so every later closing also proceeds.
        ''' </summary>
        Public Sub Close_Force()
            m_force_close = True
            Me.Close()
        End Sub
        ''' <summary>
        ''' Window position and widget settings are stored on every close attempt, including ones
        ''' that end up turned into a hide.
        ''' </summary>
        Private Sub DefinitionEditorForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)

            'Always store form position data
            Me.StoreDialogPositionData()

            'Always store canvas widget positions
            Me.Canvas.StoreAllPersistentWidgetSettings()

            ' The form truly closes only when forced through Close_Force or when the application,
            ' the owner form or Windows is shutting down. A user clicking the close box falls
            ' through to the Else branch.
            If (Me.m_force_close OrElse e.CloseReason = CloseReason.ApplicationExitCall OrElse e.CloseReason = CloseReason.FormOwnerClosing OrElse e.CloseReason = CloseReason.WindowsShutDown) Then
                'Disconnect events so that we no longer spot activedefinition changes
                RemoveHandler Plugin.EH_InstanceServer.DefinitionServer.NewActiveDefinition, AddressOf Me.NewActiveDefinition
                RemoveHandler Plugin.EH_InstanceServer.DefinitionServer.DefinitionListChanged, AddressOf Me.DefinitionListChanged
                ' This is the only definition the form keeps a ModifiedChanged handler on, so
                ' releasing it here fully detaches the form from definition events.
                If (m_last_used_def IsNot Nothing) Then
                    RemoveHandler m_last_used_def.ModifiedChanged, AddressOf DefinitionModifiedChanged
                    m_last_used_def = Nothing
                End If
            Else
                ' Cancelling and hiding keeps the form instance and its server subscriptions
                ' alive, so a later FadeIn or Show brings it back with its state intact.
                e.Cancel = True
                Me.Hide()
            End If

            ' Focus goes back to Rhino in both branches, whether the form closed or was hidden.
            Call Plugin.EH_GrasshopperPlugin.FocusOnRhino()
        End Sub
        ''' <summary>
        ''' Writes the window state, location, size and ribbon height under "DefEditor.*" keys that
        ''' RestoreDialogPositionData reads back. The state is stored as its FormWindowState
        ''' integer: Normal 0, Minimized 1, Maximized 2.
        ''' </summary>
        Private Sub StoreDialogPositionData()
            Call Kernel.EH_LogServer.AddMessage("Storing Definition Editor Dialog settings", EH_RuntimeMessageType.Info, "EH_DefinitionEditor::StoreDialogPositionData()")

            'Save the current state of the window
            Call Plugin.EH_InstanceServer.SettingsServer.SetValue("DefEditor.State", CInt(Me.WindowState))

            'Save the current location of the window
            Call Plugin.EH_InstanceServer.SettingsServer.SetValue("DefEditor.Location.X", Me.Location.X)
            ' Location is written even when the form is maximized or minimized. On restore it is
            ' ignored for state 2 and replaced by defaults for state 1.
            Call Plugin.EH_InstanceServer.SettingsServer.SetValue("DefEditor.Location.Y", Me.Location.Y)

            'Save the current size of the window
            Call Plugin.EH_InstanceServer.SettingsServer.SetValue("DefEditor.Size.W", Me.Size.Width)
            ' A collapsed form is only as tall as its frame, so saving that height would reopen it
            ' at collapsed size. The remembered expanded height is stored instead.
            If (Me.m_Collapsed) Then
                Call Plugin.EH_InstanceServer.SettingsServer.SetValue("DefEditor.Size.H", Me.m_ExpandedHeight)
            Else
                Call Plugin.EH_InstanceServer.SettingsServer.SetValue("DefEditor.Size.H", Me.Size.Height)
            End If

            'Store the current height of the ribbon
            Call Plugin.EH_InstanceServer.SettingsServer.SetValue("DefEditor.RibbonPanel.H", rbnCategories.Height)

            Call Kernel.EH_LogServer.AddMessage("Finished storing Definition Editor Dialog settings", EH_RuntimeMessageType.Info, "EH_DefinitionEditor::StoreDialogPositionData()")
        End Sub
        ''' <summary>
        ''' Reads the keys written by StoreDialogPositionData. Missing keys fall back to location
        ''' 100,100 and size 720×450, and the ribbon height falls back to 100.
        ''' </summary>
        Private Sub RestoreDialogPositionData()
            Call Kernel.EH_LogServer.AddMessage("Retrieving Definition Editor Dialog settings", EH_RuntimeMessageType.Info, "EH_DefinitionEditor::RestoreDialogPositionData()")

            'Get the latest settings
            Dim nState As Int32 = Plugin.EH_InstanceServer.SettingsServer.GetValue("DefEditor.State", 0)
            ' A form saved while minimized has its stored geometry overwritten with the defaults
            ' before they are read back below, so it reopens at 100,100 with size 720×450.
            Select Case (nState)
                Case 1 'Minimized
                    Plugin.EH_InstanceServer.SettingsServer.SetValue("DefEditor.Location.X", 100)
                    Plugin.EH_InstanceServer.SettingsServer.SetValue("DefEditor.Location.Y", 100)
                    Plugin.EH_InstanceServer.SettingsServer.SetValue("DefEditor.Size.W", 720)
                    Plugin.EH_InstanceServer.SettingsServer.SetValue("DefEditor.Size.H", 450)
                Case 2 'Maximized
                    Me.WindowState = FormWindowState.Maximized
            End Select

            ' Any state other than 2, including 0, 1 and unknown values, restores as Normal with
            ' the stored geometry. A maximized form skips this block and keeps its current
            ' location and size.
            If (nState <> 2) Then
                Me.WindowState = FormWindowState.Normal

                'Restore location and size
                Me.Location = New Drawing.Point(CInt(Plugin.EH_InstanceServer.SettingsServer.GetValue("DefEditor.Location.X", 100)), CInt(Plugin.EH_InstanceServer.SettingsServer.GetValue("DefEditor.Location.Y", 100)))
                Me.Size = New Drawing.Size(CInt(Plugin.EH_InstanceServer.SettingsServer.GetValue("DefEditor.Size.W", 720)), CInt(Plugin.EH_InstanceServer.SettingsServer.GetValue("DefEditor.Size.H", 450)))
            End If

            'Check that we are within allowed screen limits
            Dim screen_size As Drawing.Rectangle = Screen.GetWorkingArea(Me.Location)
            ' The left and top edges are clamped to 0 first, then the form is pulled back so its
            ' right and bottom edges fit. For example, with a working-area right edge of 1920, a
            ' width of 720 and X of 1500, 1500 > 1200, so X becomes 1200.
            If (Me.Location.X < 0) Then
                Me.Location = New Drawing.Point(0, Me.Location.Y)
            End If
            If (Me.Location.Y < 0) Then
                Me.Location = New Drawing.Point(Me.Location.X, 0)
            End If
            If (Me.Location.X > screen_size.Right - Me.Width) Then
                Me.Location = New Drawing.Point(screen_size.Right - Me.Width, Me.Location.Y)
            End If
            If (Me.Location.Y > screen_size.Bottom - Me.Height) Then
                Me.Location = New Drawing.Point(Me.Location.X, screen_size.Bottom - Me.Height)
            End If

            'Restore ribbon height
            rbnCategories.Height = rbnCategories.NearestHeight(Plugin.EH_InstanceServer.SettingsServer.GetValue("DefEditor.RibbonPanel.H", CInt(100)))

            Call Kernel.EH_LogServer.AddMessage("Finished retrieving Definition Editor Dialog settings", EH_RuntimeMessageType.Info, "EH_DefinitionEditor::RestoreDialogPositionData()")
        End Sub
#End Region

#Region "Populate Ribbon"
        ''' <summary>
        ''' Creates nine default tabs in a fixed order, then sends each exposed proxy from
        ''' ObjectProxyCache to the tab whose Name equals the proxy's Category. A category with no
        ''' matching tab gets a new tab appended at the end, and afterwards Sort is called on every
        ''' tab.
        ''' </summary>
        Public Sub PopulateRibbon()
            Call EH_LogServer.AddMessage("Commencing ribbon population", EH_RuntimeMessageType.Info, "EH_DefinitionEditor::PopulateRibbon()")

            Dim gh_proxies As List(Of Kernel.EH_ObjectProxy)
            Dim rbn_tabs As New List(Of GUI.RibbonControl.EH_RibbonTab)

            'Add default tabs
            rbn_tabs.Add(New GUI.RibbonControl.EH_RibbonTab(Me.rbnCategories, "Params"))
            rbn_tabs.Add(New GUI.RibbonControl.EH_RibbonTab(Me.rbnCategories, "Logic"))
            rbn_tabs.Add(New GUI.RibbonControl.EH_RibbonTab(Me.rbnCategories, "Scalar"))
            rbn_tabs.Add(New GUI.RibbonControl.EH_RibbonTab(Me.rbnCategories, "Vector"))
            rbn_tabs.Add(New GUI.RibbonControl.EH_RibbonTab(Me.rbnCategories, "Curve"))
            rbn_tabs.Add(New GUI.RibbonControl.EH_RibbonTab(Me.rbnCategories, "Surface"))
            rbn_tabs.Add(New GUI.RibbonControl.EH_RibbonTab(Me.rbnCategories, "Mesh"))
            rbn_tabs.Add(New GUI.RibbonControl.EH_RibbonTab(Me.rbnCategories, "Intersect"))
            rbn_tabs.Add(New GUI.RibbonControl.EH_RibbonTab(Me.rbnCategories, "XForm"))
            For Each tab As GUI.RibbonControl.EH_RibbonTab In rbn_tabs
                Me.rbnCategories.AddTab(tab)
            Next
            ' Of the tabs added here, only the first one, "Params", is made visible.
            rbn_tabs(0).Visible = True

            'Retrieve a list of all objects
            gh_proxies = Plugin.EH_InstanceServer.ComponentServer.ObjectProxyCache
            Call EH_LogServer.AddMessage(String.Format("Collected {0} Grasshopper UI objects", gh_proxies.Count), EH_RuntimeMessageType.Info, "EH_DefinitionEditor::PopulateRibbon()")

            'Run through all retrieved proxies and create those tabs and categories we
            'haven't already created
            For Each iComponentItem As Kernel.EH_ObjectProxy In gh_proxies
                ' A proxy with ExposeInUI false is neither registered nor able to create a tab for
                ' its category.
                If (Not iComponentItem.ExposeInUI) Then Continue For

                ' Compares names exactly, so a proxy whose Category is "Curve" joins the default
                ' Curve tab. The GoTo then skips the tab-creation code below.
                For Each iRibbonTab As GUI.RibbonControl.EH_RibbonTab In rbn_tabs
                    If (iRibbonTab.Name = iComponentItem.Category) Then
                        iRibbonTab.RegisterItem(iComponentItem)
                        GoTo NextGHO
                    End If
                Next

                'Colon, did not find a ribbontab for this component
                'Create proper tab for it
                Dim new_tab As New GUI.RibbonControl.EH_RibbonTab(Me.rbnCategories, iComponentItem.Category)
                ' The new tab is added to both the ribbon and rbn_tabs. Later proxies with the
                ' same category then find it in the search above instead of creating a duplicate
                ' tab.
                Me.rbnCategories.AddTab(new_tab)
                rbn_tabs.Add(new_tab)
                new_tab.RegisterItem(iComponentItem)

NextGHO:
            Next

            'Sort every tab that we have created so far
            For Each iRibbonTab As GUI.RibbonControl.EH_RibbonTab In rbnCategories.Tabs
                iRibbonTab.Sort()
            Next

            Call EH_LogServer.AddMessage("Finished populating ribbon", EH_RuntimeMessageType.Info, "EH_DefinitionEditor::PopulateRibbon()")
        End Sub
        ''' <summary>
        ''' All canvas-dependent buttons and the zoom box share one flag. Callers pass whether there
        ''' is an active definition to act on.
        ''' </summary>
        Public Sub EnableCanvasToolbar(ByVal bEnable As Boolean)
            cmbZoom.Enabled = bEnable
            btnNamedViews.Enabled = bEnable
            btnNavigate.Enabled = bEnable
            btnZoomExtents.Enabled = bEnable
            btnZoomLowerLeft.Enabled = bEnable
            btnZoomLowerRight.Enabled = bEnable
            btnZoomUpperLeft.Enabled = bEnable
            btnZoomUpperRight.Enabled = bEnable
            btnAlign.Enabled = bEnable
            btnPreviewOn.Enabled = bEnable
            btnPreviewOff.Enabled = bEnable
            btnRecompute.Enabled = bEnable
            btnBakeSelected.Enabled = bEnable
            btnPreviewSettings.Enabled = bEnable
        End Sub
#End Region

#Region "Fade In - Out"
        ''' <summary>
        ''' Backed by the "DefEditor.RespondToFade" setting, which defaults to True. FadeOut reads
        ''' the same key directly rather than through this property.
        ''' </summary>
        Public Shared Property RespondToFadeEvent() As Boolean
            Get
                Return Plugin.EH_InstanceServer.SettingsServer.GetValue("DefEditor.RespondToFade", True)
            End Get
            Set(ByVal value As Boolean)
                Call Plugin.EH_InstanceServer.SettingsServer.SetValue("DefEditor.RespondToFade", value)
            End Set
        End Property

        ''' <summary>
        ''' Does nothing if the form is already hidden or the fade setting is off; in either case
        ''' conduit evaluation is left running.
        ''' </summary>
        Public Sub FadeOut()
            If (Not Me.Visible) Then Return
            If (Not Plugin.EH_InstanceServer.SettingsServer.GetValue("DefEditor.RespondToFade", True)) Then Return

            ' Conduit evaluation is suspended only when the form actually hides here, and FadeIn
            ' resumes it.
            Plugin.EH_InstanceServer.DefinitionServer.SuspendConduitEvaluation()

            Me.Hide()
            Call Plugin.EH_GrasshopperPlugin.FocusOnRhino()
        End Sub
        ''' <summary>
        ''' Does not check the fade setting. It resumes conduit evaluation and shows the form
        ''' whenever the form is hidden, including after a close-box hide.
        ''' </summary>
        Public Sub FadeIn()
            If (Me.Visible) Then Return

            Plugin.EH_InstanceServer.DefinitionServer.ResumeConduitEvaluation()

            Me.Show()
            Me.Select()
        End Sub
#End Region

#Region "Collapse And Expand"
        ''' <summary>
        ''' Shrinks the form to its frame height. For example, a 600-pixel form with a 570-pixel
        ''' client area collapses to 30 and remembers 600. The remembered height has a floor of 200,
        ''' so expanding a tiny form gives at least 200.
        ''' </summary>
        Public Sub CollapseForm()
            If (m_Collapsed) Then Return

            m_ExpandedHeight = Math.Max(Me.Height, 200)
            ' A negative value means the collapsed height has not been measured yet. It is
            ' computed once, so later changes to the frame size are not picked up.
            If (m_CollapsedHeight < 0) Then
                m_CollapsedHeight = Me.Height - Me.ClientRectangle.Height
            End If
            Me.Height = m_CollapsedHeight
            m_Collapsed = True
        End Sub
        Public Sub ExpandForm()
            If (Not m_Collapsed) Then Return

            ' Restores the height captured at the last collapse, or the one seeded on load.
            Me.Height = m_ExpandedHeight
            m_Collapsed = False
        End Sub
        Public Sub ToggleForm()
            If (m_Collapsed) Then
                Me.ExpandForm()
            Else
                Me.CollapseForm()
            End If
        End Sub
#End Region

#Region "Handle Winmessages"
        ''' <summary>
        ''' Only a WM_SYSCOMMAND whose wParam equals SC_COLLAPSE is handled here. Every other
        ''' message, including other system commands, goes to the base implementation.
        ''' </summary>
        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            Dim WM_SYSCOMMAND As Integer = &H112
            Dim SC_MAXIMIZE As Integer = &HF030
            Dim SC_MINIMIZE As Integer = &HF020
            Dim SC_CLOSE As Integer = &HF060
            Dim SC_COLLAPSE As Integer = &HF032

            If (m.Msg = WM_SYSCOMMAND) Then
                If (m.WParam.ToInt32 = SC_COLLAPSE) Then
                    Call Me.ToggleForm()
                    ' Exiting here keeps default processing from ever seeing this command, so the
                    ' toggle is the only effect.
                    Exit Sub
                End If
            End If

            MyBase.WndProc(m)
        End Sub
#End Region

        ''' <summary>
        ''' When the form is expanded, visible and not minimized, menu shortcuts get the first
        ''' chance at a key. An unmatched letter A–Z is forwarded to Rhino, and other keys are left
        ''' alone. Otherwise every key goes to Rhino.
        ''' </summary>
        Private Sub Editor_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            If (Not Me.m_Collapsed AndAlso Me.Visible AndAlso Me.WindowState <> FormWindowState.Minimized) Then
                If (Not EH_MenuShortCutWrapper.GenerateShortcutCommand(e.KeyData, mnuMain)) Then
                    'If the user presses an ascii key, send it to Rhino
                    If (e.KeyCode >= Keys.A AndAlso e.KeyCode <= Keys.Z) Then
                        'Send keycode to Rhino intead.
                        Grasshopper.Plugin.EH_GrasshopperPlugin.SendKeyCodeToRhino(e.KeyValue)
                        ' Marking the key handled stops the letter from also reaching the focused
                        ' control in the editor.
                        e.Handled = True
                    End If
                End If
            Else
                'Form is collapsed or hidden
                Grasshopper.Plugin.EH_GrasshopperPlugin.SendKeyCodeToRhino(e.KeyValue)
                ' In collapsed, hidden or minimized mode every key is forwarded to Rhino and
                ' consumed, not only letters.
                e.Handled = True
            End If
        End Sub
        Private Sub EH_DefinitionEditor_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs)
            ' Any show or hide, whether from FadeIn, FadeOut or a close-box hide, re-evaluates
            ' conduit validity.
            Plugin.EH_InstanceServer.DefinitionServer.EvaluateConduitValidity()
        End Sub

#Region "Defintion and Canvas Control"
        ''' <summary>
        ''' Runs from the server event and is also called directly by NewActiveDefinition and the
        ''' save handlers. It re-hooks ModifiedChanged if the active definition has changed,
        ''' rebuilds the combo box from scratch, sets the toolbar and then refreshes the title.
        ''' </summary>
        Private Sub DefinitionListChanged(ByVal sender As EH_DefinitionServer)

            'This new definition must be registered and have an event assigned for change of Modified status
            If (m_last_used_def IsNot sender.ActiveDefinition) Then

                ' The old handler is removed before the field is reassigned, so the form never
                ' stays subscribed to a definition it no longer tracks.
                If (m_last_used_def IsNot Nothing) Then
                    RemoveHandler m_last_used_def.ModifiedChanged, AddressOf DefinitionModifiedChanged
                    m_last_used_def = Nothing
                End If

                If (sender.ActiveDefinition IsNot Nothing) Then
                    m_last_used_def = sender.ActiveDefinition
                    AddHandler m_last_used_def.ModifiedChanged, AddressOf DefinitionModifiedChanged
                    ' Syncs the title right away instead of waiting for the next ModifiedChanged
                    ' event.
                    DefinitionModifiedChanged(m_last_used_def, m_last_used_def.IsModified)
                End If
            End If

            'Definitions have changed, doublecheck everything
            cmbDefinitions.Items.Clear()
            ' With zero definitions the combo box is left empty and disabled, and the toolbar is
            ' not changed in this branch.
            If (sender.Definitions.Count = 0) Then

                'No Open Definitions, disable combobox.
                cmbDefinitions.Enabled = False

            Else

                'We now have definitions, enable combobox and populate.
                cmbDefinitions.Enabled = True
                ' The items are the definition objects themselves, so the combo box shows each one
                ' through its ToString, and SelectedItem below can match by reference.
                For Each iDefiniton As EH_Definition In sender.Definitions
                    cmbDefinitions.Items.Add(iDefiniton)
                Next

                If (sender.ActiveDefinition IsNot Nothing) Then

                    'The current active definitions is available in the server. Select it.
                    cmbDefinitions.SelectedItem = sender.ActiveDefinition
                    EnableCanvasToolbar(True)

                Else

                    'There is no active definition.
                    EnableCanvasToolbar(False)

                End If
            End If

            ' This final title refresh shows the "No definition" title when there is no active
            ' definition; otherwise it shows the active definition's name.
            If (sender Is Nothing) Then

                DefinitionModifiedChanged(Nothing, False)

            ElseIf (sender.ActiveDefinition Is Nothing) Then

                DefinitionModifiedChanged(Nothing, False)

            Else

                DefinitionModifiedChanged(sender.ActiveDefinition, sender.ActiveDefinition.IsModified)

            End If
        End Sub
        ''' <summary>
        ''' Handles a change of active definition: it updates the zoom box, moves the
        ''' ModifiedChanged hook, refreshes the title, reuses DefinitionListChanged for the combo
        ''' box, then sets the toolbar and preview icon and regenerates all views.
        ''' </summary>
        Private Sub NewActiveDefinition(ByVal sender As EH_DefinitionServer, ByVal nDef As EH_Definition, ByVal nPrevDef As EH_Definition)

            'Update the zoom combobox
            SetCanvasZoom()

            'This new definition must be registered and have an event assigned for change of Modified status
            If (m_last_used_def IsNot nDef) Then

                If (m_last_used_def IsNot Nothing) Then
                    RemoveHandler m_last_used_def.ModifiedChanged, AddressOf DefinitionModifiedChanged
                    m_last_used_def = Nothing
                End If

                If (nDef IsNot Nothing) Then
                    m_last_used_def = sender.ActiveDefinition
                    AddHandler m_last_used_def.ModifiedChanged, AddressOf DefinitionModifiedChanged
                End If
            End If
            ' The previous definition is also unhooked explicitly. RemoveHandler for a delegate
            ' that is not attached does nothing, so this is harmless when it was already released
            ' above.
            If (nPrevDef IsNot Nothing) Then
                RemoveHandler nPrevDef.ModifiedChanged, AddressOf DefinitionModifiedChanged
            End If
            ' Refreshes the title for the new definition; Nothing gives the "No definition" title.
            DefinitionModifiedChanged(nDef, False)


            'Definitions has changed, doublecheck everything.
            DefinitionListChanged(sender)

            ' The toolbar is set again after DefinitionListChanged, and the preview button icon is
            ' chosen from PreviewMode. A mode outside these three cases leaves the current icon in
            ' place.
            If (nDef Is Nothing) Then
                EnableCanvasToolbar(False)
            Else
                EnableCanvasToolbar(True)
                Select Case (nDef.PreviewMode)
                    Case EH_ConduitMode.disabled
                        btnPreviewSettings.Image = My.Resources.PreviewDisabled
                    Case EH_ConduitMode.wireframe
                        btnPreviewSettings.Image = My.Resources.PreviewWireFrame
                    Case EH_ConduitMode.shaded
                        btnPreviewSettings.Image = My.Resources.PreviewGeometry
                End Select
            End If
            ' Regeneration runs last, after every UI element reflects the new definition.
            Plugin.EH_InstanceServer.RegenAll()
        End Sub
        ''' <summary>
        ''' The title is built from FileNameProxy, for example "Grasshopper - " followed by that
        ''' name, or a fixed text when there is no definition.
        ''' </summary>
        Private Sub DefinitionModifiedChanged(ByVal sender As EH_Definition, ByVal bModified As Boolean)

            If (sender Is Nothing) Then
                Me.Text = "Grasshopper - No definition…"
            Else
                Me.Text = "Grasshopper - " & sender.FileNameProxy
            End If

        End Sub
#End Region

        ''' <summary>
        ''' Re-enables every File item once the menu closes, so their state outside the open menu
        ''' does not depend on whether a definition existed at the last opening.
        ''' </summary>
        Private Sub mnuFile_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFile.DropDownClosed
            mnuSaveDefinition.Enabled = True
            mnuSaveDefinitionAs.Enabled = True
            mnuSaveCopy.Enabled = True
            mnuMergeDefinition.Enabled = True
            mnuDefinitionProperties.Enabled = True
            mnuClose.Enabled = True
            mnuRecentFiles.Enabled = True
        End Sub
        ''' <summary>
        ''' Each time the menu opens, the file items are enabled or disabled by whether a definition
        ''' is active, and the Close item is labelled with that definition's FileNameProxy.
        ''' </summary>
        Private Sub mnuFile_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFile.DropDownOpening
            If (Plugin.EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then
                mnuSaveDefinition.Enabled = True
                mnuSaveDefinitionAs.Enabled = True
                mnuSaveCopy.Enabled = True
                mnuMergeDefinition.Enabled = True
                mnuDefinitionProperties.Enabled = True
                mnuClose.Enabled = True
                mnuClose.Text = String.Format("Close {0}", Plugin.EH_InstanceServer.DefinitionServer.ActiveDefinition.FileNameProxy)
            Else
                mnuSaveDefinition.Enabled = False
                mnuSaveDefinitionAs.Enabled = False
                mnuSaveCopy.Enabled = False
                mnuMergeDefinition.Enabled = False
                mnuDefinitionProperties.Enabled = False
                mnuClose.Enabled = False
                mnuClose.Text = "Close"
            End If

            ' Recent Files is enabled only when the recent-files server holds at least one record.
            If (Plugin.EH_InstanceServer.MRU_Server.MRURecordCount = 0) Then
                mnuRecentFiles.Enabled = False
            Else
                mnuRecentFiles.Enabled = True
            End If
        End Sub

#Region "Menu File"
        Private Sub mnuNewDefinition_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNewDefinition.Click
            Call Plugin.EH_InstanceServer.DefinitionServer.CreateNewActiveDefinition()
        End Sub
        ''' <summary>
        ''' If ReadFromFile returns False, nothing changes and the current definition stays active.
        ''' </summary>
        Private Sub mnuOpenDefinition_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuOpenDefinition.Click

            Dim io_wrapper As New EH_DefinitionIOWrapper(False)
            If (Not io_wrapper.ReadFromFile()) Then Return

            ' Processes pending window messages before the active definition switches and its
            ' solution runs.
            Application.DoEvents()

            ' The loaded definition becomes active and gets a new solution. The wrapper's
            ' reference to it is then dropped, leaving the server as its holder here.
            Plugin.EH_InstanceServer.DefinitionServer.ActiveDefinition = io_wrapper.Definition
            Plugin.EH_InstanceServer.DefinitionServer.ActiveDefinition.NewSolution(True)
            io_wrapper.Definition = Nothing
            io_wrapper = Nothing
            Plugin.EH_InstanceServer.RegenCanvas()
            ' The modified flag is cleared last, after solving and redrawing, so any change
            ' flagged during those steps is discarded and the freshly opened file shows as
            ' unmodified.
            Plugin.EH_InstanceServer.ActiveDefinition.IsModified = False
        End Sub
        ''' <summary>
        ''' Reports success or failure of the save in the status bar, then rebuilds the combo box
        ''' and title from the server whatever the outcome.
        ''' </summary>
        Private Sub mnuSaveDefinition_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSaveDefinition.Click
            If (Plugin.EH_InstanceServer.ActiveDefinition Is Nothing) Then Return

            Dim io_wrapper As New EH_DefinitionIOWrapper(True)
            If (io_wrapper.SaveToFile()) Then
                SetStatusBarEvent(New EH_RuntimeMessage("Save successfully completed...", EH_RuntimeMessageType.Info, "Editor"))
            Else
                SetStatusBarEvent(New EH_RuntimeMessage("Save command failed!", EH_RuntimeMessageType.Error, "Editor"))
            End If
            DefinitionListChanged(Plugin.EH_InstanceServer.DefinitionServer)

        End Sub
        ''' <summary>
        ''' The result of SaveAsToFile is not checked; the combo box and title are rebuilt from the
        ''' server in every case.
        ''' </summary>
        Private Sub mnuSaveDefinitionAs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSaveDefinitionAs.Click
            If (Plugin.EH_InstanceServer.ActiveDefinition Is Nothing) Then Return

            Dim io_wrapper As New EH_DefinitionIOWrapper(True)
            io_wrapper.SaveAsToFile()
            DefinitionListChanged(Plugin.EH_InstanceServer.DefinitionServer)

        End Sub
        ''' <summary>
        ''' Writes a copy through the wrapper; unlike the other save commands, no combo box or title
        ''' refresh follows.
        ''' </summary>
        Private Sub mnuSaveCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSaveCopy.Click
            If (Plugin.EH_InstanceServer.ActiveDefinition Is Nothing) Then Return

            Dim io_wrapper As New EH_DefinitionIOWrapper(True)
            io_wrapper.SaveAsCopyToFile()
        End Sub
#End Region
    End Class
End Namespace
