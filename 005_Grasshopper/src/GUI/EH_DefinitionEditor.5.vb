' Handles the editor window's menus, toolbar buttons, zoom box and status bar. Most handlers take
' the active definition from EH_InstanceServer.DefinitionServer, act on it, then ask
' EH_InstanceServer to redraw the canvas or everything. Several drop-downs are rebuilt each time
' they open, and each generated item carries its target in Tag (a widget, state index, definition
' or named view) so one shared click handler can act on it. The status bar shows the latest
' runtime message through m_statusbar_message and m_statusbar_timer: SetStatusBarEvent stores the
' message, and each timer tick redraws its age and reschedules itself until the message expires.
' SetUserZoom and SetCanvasZoom keep cmbZoom and the canvas viewport in step.
Imports Grasshopper.Kernel
Imports Grasshopper.Plugin
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.HTML
Imports RMA.Rhino

Namespace Grasshopper.GUI

	Partial Public Class EH_DefinitionEditor
		Inherits System.Windows.Forms.Form

		''' <summary>
		''' Rebuilds the widget list from scratch on every opening, so the check marks always match
		''' each widget's current Visible flag. The widget itself is stored in Tag for
		''' WidgetMenu_Click.
		''' </summary>
		Private Sub mnuWidgets_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuWidgets.DropDownOpening
			mnuWidgets.DropDownItems.Clear()
			For Each W As Widgets.IEH_CanvasWidget In Me.Canvas.Widgets
				Dim itm As New ToolStripMenuItem(W.Name)
				AddHandler itm.Click, AddressOf WidgetMenu_Click
				itm.Tag = W
				itm.Checked = W.Visible
				mnuWidgets.DropDownItems.Add(itm)
			Next
		End Sub
		''' <summary>
		''' Flips the visibility of the widget held in the clicked item's Tag and redraws the canvas
		''' so the change shows at once. The item's check mark is not changed here; it is corrected
		''' the next time the menu opens.
		''' </summary>
		Private Sub WidgetMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs)
			Dim itm As ToolStripMenuItem = sender
			Dim W As Widgets.IEH_CanvasWidget = itm.Tag
			W.Visible = Not W.Visible
			EH_InstanceServer.RegenCanvas()
		End Sub
		Private Sub mnuBringToFront_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuBringToFront.Click
			Dim Def As EH_Definition
			Def = EH_InstanceServer.DefinitionServer.ActiveDefinition
			If Def Is Nothing Then Return

			Dim SELECTED As List(Of IEH_DefinitionObject)
			' Collects the objects that pass this four-way tristate filter. If none pass, the
			' method returns before any rearranging or redraw.
			SELECTED = Def.FilterObjects(EH_FilterTristate.Exclude, EH_FilterTristate.Include, EH_FilterTristate.DontCare, EH_FilterTristate.DontCare)

			If SELECTED.Count = 0 Then Return

			' Each object is moved on its own, in the order FilterObjects returned them, so the
			' last object in the list ends up frontmost. The canvas is redrawn only once, after
			' the loop.
			For Each O As IEH_DefinitionObject In SELECTED
				Def.ArrangeAttributes(O.Attributes, EH_ArrangeMotion.BringToFront)
			Next

			EH_InstanceServer.RegenCanvas()
		End Sub
		Private Sub mnuPutToBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPutToBack.Click
			Dim Def As EH_Definition
			Def = EH_InstanceServer.DefinitionServer.ActiveDefinition
			If Def Is Nothing Then Return

			Dim SELECTED As List(Of IEH_DefinitionObject)
			' Uses the same filter as Bring To Front, so both commands act on the same set of
			' objects.
			SELECTED = Def.FilterObjects(EH_FilterTristate.Exclude, EH_FilterTristate.Include, EH_FilterTristate.DontCare, EH_FilterTristate.DontCare)

			If SELECTED.Count = 0 Then Return

			For Each O As IEH_DefinitionObject In SELECTED
				Def.ArrangeAttributes(O.Attributes, EH_ArrangeMotion.SendToBack)
			Next

			EH_InstanceServer.RegenCanvas()
		End Sub
		Private Sub mnuSortSelection_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSortSelection.Click

		End Sub

		''' <summary>
		''' Rebuilds the Solution menu's state each time it opens. Commands that need a definition
		''' are enabled only when one is active. The Restore State submenu is cleared first so
		''' repeated openings never add duplicate entries.
		''' </summary>
		Private Sub mnuSolution_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSolution.DropDownOpening

			mnuRestoreState.DropDownItems.Clear()

			If EH_InstanceServer.DefinitionServer.IsActiveDefinition Then
				mnuRecompute.Enabled = True
				mnuSaveState.Enabled = True
				mnuPreviewOn.Enabled = True
				mnuPreviewOff.Enabled = True
				mnuBakeSelected.Enabled = True
				mnuShadeSolutionGeometry.Enabled = True
				mnuPreviewSolutionGeometry.Enabled = True
				' Clear Ignore List is offered only when the active definition's ignore list has
				' entries.
				If EH_InstanceServer.ActiveDefinition.IgnoreListLength = 0 Then
					mnuClearIgnoreList.Enabled = False
				Else
					mnuClearIgnoreList.Enabled = True
				End If

				Dim STATES As EH_StateServer = EH_InstanceServer.DefinitionServer.ActiveDefinition.StateServer
				If STATES.Count = 0 Then
					mnuRestoreState.Enabled = False
				Else
					mnuRestoreState.Enabled = True
					For i As Int32 = 0 To STATES.Count - 1
						Dim itm As New ToolStripMenuItem(STATES.Item(i).Name, My.Resources.File_Save)
						' Tag holds the state's index rather than the state itself, so
						' mnuRestoreState_Click restores by position in the state server.
						itm.Tag = i
						AddHandler itm.Click, AddressOf mnuRestoreState_Click
						mnuRestoreState.DropDownItems.Add(itm)
					Next
				End If
			Else
				mnuClearIgnoreList.Enabled = False
				mnuRecompute.Enabled = False
				mnuSaveState.Enabled = False
				mnuRestoreState.Enabled = False
				mnuPreviewOn.Enabled = False
				mnuPreviewOff.Enabled = False
				mnuBakeSelected.Enabled = False
				mnuShadeSolutionGeometry.Enabled = False
				mnuPreviewSolutionGeometry.Enabled = False
			End If

			' The solver item is checked, with the locked icon, when solutions are disabled. When
			' solutions are enabled it is unchecked and shows the unlocked icon.
			If EH_Definition.EnableSolutions Then
				mnuDisableSolver.Checked = False
				mnuDisableSolver.Image = My.Resources.Resources.ScriptVariableUnlocked
			Else
				mnuDisableSolver.Checked = True
				mnuDisableSolver.Image = My.Resources.Resources.ScriptVariableLocked
			End If


		End Sub
		''' <summary>
		''' Restores the state whose index is in the item's Tag. RestoreState returns two counts
		''' through ByRef arguments. Only obj_ is reported: when it is greater than zero, an error
		''' appears on the status bar. For example, obj_ = 3 gives "3 objects could not be
		''' restored". class_ is not used.
		''' </summary>
		Private Sub mnuRestoreState_Click(ByVal sender As Object, ByVal e As System.EventArgs)
			If EH_InstanceServer.DefinitionServer.IsActiveDefinition = False Then Return
			Dim itm As ToolStripMenuItem = sender
			Dim idx As Int32 = DirectCast(itm.Tag, Int32)
			Dim class_, obj_ As Int32

			EH_InstanceServer.DefinitionServer.ActiveDefinition.StateServer.RestoreState(idx, class_, obj_)
			If obj_ > 0 Then
				SetStatusBarEvent(New EH_RuntimeMessage(String.Format("{0} objects could not be restored", obj_), EH_RuntimeMessageType.Error, "State server"))
			End If

		End Sub
		Private Sub mnuDisableSolver_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDisableSolver.Click
			' EH_Definition.EnableSolutions is shared, not per definition. The menu's check mark
			' and icon catch up the next time the Solution menu opens.
			EH_Definition.EnableSolutions = Not EH_Definition.EnableSolutions
		End Sub
		Private Sub mnuClearIgnoreList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClearIgnoreList.Click
			If EH_InstanceServer.DefinitionServer.ActiveDefinition Is Nothing Then Return
			EH_InstanceServer.ActiveDefinition.ClearIgnoreList()
		End Sub
		Private Sub mnuRecompute_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRecompute.Click
			If EH_InstanceServer.DefinitionServer.IsActiveDefinition = False Then Return
			EH_InstanceServer.DefinitionServer.ActiveDefinition.NewSolution(True)
		End Sub
		''' <summary>
		''' Bakes the geometry of every selected active object into the active document. All bakes
		''' go into one undo record, so a single undo removes the whole batch.
		''' </summary>
		Private Sub mnuBake_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuBakeSelected.Click
			If EH_InstanceServer.DefinitionServer.ActiveDefinition IsNot Nothing Then

				RhUtil.RhinoApp().ActiveDoc().BeginUndoRecord("GrasshopperBake")

				For Each O As IEH_ActiveObject In EH_InstanceServer.DefinitionServer.ActiveDefinition.ActiveObjects()
					If O.Attributes.Selected = True Then
						O.BakeGeometry(RhUtil.RhinoApp().ActiveDoc(), Nothing)
					End If
				Next

				RhUtil.RhinoApp().ActiveDoc().EndUndoRecord()

			End If
			' The document is redrawn even when no definition is active and nothing was baked.
			RhUtil.RhinoApp().ActiveDoc().Regen()
		End Sub

		Private Sub mnuSaveState_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSaveState.Click
			Dim Def As EH_Definition
			Def = EH_InstanceServer.DefinitionServer.ActiveDefinition
			If Def Is Nothing Then Return
			' Takes a snapshot of the current document as a new state. It appears in Restore State
			' the next time the Solution menu opens.
			Def.StateServer.NewStateFromDocument()
		End Sub
		Private Sub mnuPreviewOn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPreviewOn.Click
			If EH_InstanceServer.DefinitionServer.IsActiveDefinition = False Then Return
			' Preview changes call RegenAll rather than RegenCanvas, so every view is redrawn, not
			' just the canvas.
			EH_InstanceServer.DefinitionServer.ActiveDefinition.SetPreviewFlags(True)
			EH_InstanceServer.RegenAll()
		End Sub
		Private Sub mnuPreviewOff_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPreviewOff.Click
			If EH_InstanceServer.DefinitionServer.IsActiveDefinition = False Then Return
			EH_InstanceServer.DefinitionServer.ActiveDefinition.SetPreviewFlags(False)
			EH_InstanceServer.RegenAll()
		End Sub

		Private Sub PreviewSolutionGeometryToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPreviewSolutionGeometry.Click

		End Sub
		Private Sub ShadeSolutionGeometryToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuShadeSolutionGeometry.Click

		End Sub


		''' <summary>
		''' Removes only the entries whose Tag is an EH_Definition, which are the ones
		''' WindowToolStripMenuItem_DropDownOpening added. Fixed menu items have no such Tag and
		''' stay. Matching items are collected first and removed afterwards, because removing from
		''' Items while enumerating it would break the For Each loop.
		''' </summary>
		Private Sub WindowToolStripMenuItem_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuWindow.DropDownClosed

			Dim eventTabs As New List(Of ToolStripItem)

			For Each t As ToolStripItem In mnuWindow.DropDown.Items
				If t.Tag Is Nothing Then Continue For
				If TypeOf t.Tag Is EH_Definition Then
					eventTabs.Add(t)
				End If
			Next

			For Each tab As ToolStripItem In eventTabs
				mnuWindow.DropDown.Items.Remove(tab)
			Next

		End Sub
		''' <summary>
		''' Adds one entry per loaded definition, labelled with FileNameProxy, and checks the active
		''' one. These entries exist only while the menu is open; the closing handler strips them
		''' again.
		''' </summary>
		Private Sub WindowToolStripMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuWindow.DropDownOpening

			' Brings the check mark in line with RespondToFadeEvent, which
			' mnuHideDuringPickers_Click toggles.
			mnuHideDuringPickers.Checked = RespondToFadeEvent

			For Each Def As EH_Definition In EH_InstanceServer.DefinitionServer.Definitions
				Dim itm As New ToolStripMenuItem(Def.FileNameProxy)

				itm.Tag = Def
				If EH_InstanceServer.DefinitionServer.ActiveDefinition Is Def Then itm.Checked = True
				AddHandler itm.Click, AddressOf SelectDefinitionToolStripMenuItem_Click

				mnuWindow.DropDown.Items.Add(itm)
			Next

		End Sub
		Private Sub mnuCollapseWindow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCollapseWindow.Click
			CollapseForm()
		End Sub

		Private Sub mnuHideDuringPickers_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuHideDuringPickers.Click
			RespondToFadeEvent = Not RespondToFadeEvent
		End Sub
		Private Sub mnuBrowseDefinitions_Click(ByVal sender As Object, ByVal e As System.EventArgs)
			MsgBox("Display definition browser dialog", MsgBoxStyle.Information, "ToDo")
		End Sub

		''' <summary>
		''' Makes the definition stored in Tag active and redraws everything so the canvas shows it.
		''' </summary>
		Private Sub SelectDefinitionToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
			Dim itm As ToolStripMenuItem = sender
			Dim Def As EH_Definition = itm.Tag
			EH_InstanceServer.DefinitionServer.ActiveDefinition = Def
			EH_InstanceServer.RegenAll()
		End Sub

		Private Sub HelpToolStripMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuHelp.DropDownOpening
			' Close Help Forms is enabled only while at least one help popup is registered.
			mnuCloseHelpForms.Enabled = EH_HtmlHelpPopup.RegisteredForms.Count > 0
		End Sub
		Private Sub mnuCloseHelpForms_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCloseHelpForms.Click
			EH_HtmlHelpPopup.CloseAllPopupDialogs()
		End Sub

		Private Sub MainPageToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MainPageToolStripMenuItem.Click
			' If the browser cannot be launched, the exception is swallowed and the click has no
			' visible effect. The other help links below use the same pattern.
			Try
				Diagnostics.Process.Start("http://wiki.example/default.aspx/Docs/ExplicitHistoryPluginMainPage.html")
			Catch ex As Exception
			End Try
		End Sub
		Private Sub InterfaceExplainedToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles InterfaceExplainedToolStripMenuItem.Click
			Try
				Diagnostics.Process.Start("http://wiki.example/default.aspx/Docs/ExplicitHistoryPluginInterfaceExplained.html")
			Catch ex As Exception
			End Try
		End Sub
		Private Sub PersistentDataExplainedToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PersistentDataExplainedToolStripMenuItem.Click
			Try
				Diagnostics.Process.Start("http://wiki.example/default.aspx/Docs/ExplicitHistoryPersistentDataRecordManagement.html")
			Catch ex As Exception
			End Try
		End Sub
		Private Sub VolatileDataExplainedToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles VolatileDataExplainedToolStripMenuItem.Click
			Try
				Diagnostics.Process.Start("http://wiki.example/default.aspx/Docs/ExplicitHistoryVolatileDataInheritance.html")
			Catch ex As Exception
			End Try
		End Sub
		Private Sub DatastreamMatchingExplainedToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DatastreamMatchingExplainedToolStripMenuItem.Click
			Try
				Diagnostics.Process.Start("http://wiki.example/default.aspx/Docs/ExplicitHistoryDataStreamMatchingAlgorithms.html")
			Catch ex As Exception
			End Try
		End Sub
		Private Sub HistoryObjectsWikiPageToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles HistoryObjectsWikiPageToolStripMenuItem.Click
			Try
				Diagnostics.Process.Start("http://wiki.example/default.aspx/Docs/ExplicitHistoryPluginObjectsExplained.html")
			Catch ex As Exception
			End Try
		End Sub
		Private Sub ExpressionLanguageWikiToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExpressionLanguageWikiToolStripMenuItem.Click
			Try
				Diagnostics.Process.Start("http://wiki.example/default.aspx/Docs/ExplicitHistoryPluginExpressionLanguage.html")
			Catch ex As Exception
			End Try
		End Sub
		Private Sub ComponentOverviewWikiToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
			Try
				Diagnostics.Process.Start("http://wiki.example/default.aspx/Docs/ExplicitHistoryPluginComponentsOverview.html")
			Catch ex As Exception
			End Try
		End Sub
		Private Sub DownloadExampleFilesToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DownloadExampleFilesToolStripMenuItem.Click
			Try
				Diagnostics.Process.Start("http://wiki.example/default.aspx/Docs/ExplicitHistoryExamples.html")
			Catch ex As Exception
			End Try
		End Sub
		Private Sub mnuGrasshopperGroup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuGrasshopperGroup.Click
			Try
				Diagnostics.Process.Start("http://community.example/forum/categories/discussion-1/listForCategory")
			Catch ex As Exception
			End Try
		End Sub

		Private Sub mnuExportHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuExportHelp.Click
			RhUtil.RhinoApp().RunScript("! _GrasshopperExportHelp", 0)
		End Sub
		''' <summary>
		''' Shows the banner centred on screen as a modal dialog. AutoHide is turned off so it stays
		''' open until the user closes it.
		''' </summary>
		Private Sub AboutToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAbout.Click
			Dim banner As New EH_Banner()
			banner.AutoHide = False
			EH_WindowsFormUtil.CenterFormOnScreen(banner, True)
			banner.ShowDialog()
		End Sub

		''' <summary>
		''' A left click clears the status bar. A right click pops up recent warnings and errors
		''' from the message log at the cursor. If the log is empty, no popup appears.
		''' </summary>
		Private Sub lblMessage_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblMessage.MouseDown
			Select Case e.Button
				Case Windows.Forms.MouseButtons.Left

					ClearStatusBar()

				Case Windows.Forms.MouseButtons.Right

					If EH_LogServer.MessageLog.Count = 0 Then Exit Sub
					Dim DD As New ToolStripDropDown

					' Walks the log from its end, so the newest messages appear at the top.
					For i As Int32 = EH_LogServer.MessageLog.Count - 1 To 0 Step -1

						Dim IM As Image = Nothing

						Select Case EH_LogServer.MessageLog(i).Type
							' Unset and Info messages are skipped, so only warnings and errors are
							' listed. A log holding only those types produces an empty popup.
							Case Grasshopper.Kernel.EH_RuntimeMessageType.Unset, EH_RuntimeMessageType.Info
								Continue For
							Case EH_RuntimeMessageType.Warning
								IM = My.Resources.Warning_16x16
							Case EH_RuntimeMessageType.Error
								IM = My.Resources.Error_16x16
						End Select

						' The doubled braces are escapes, so each line reads as the long time
						' string in literal braces, followed by the message.
						DD.Items.Add(String.Format("{{{0}}} {1}", EH_LogServer.MessageLog(i).Event.ToLongTimeString, EH_LogServer.MessageLog(i).Message), IM)
						' The check runs after the Add, so the list stops at 51 items, not 50.
						If DD.Items.Count > 50 Then Exit For

					Next


					DD.Show(Cursor.Position)

			End Select
		End Sub
		Private Sub lblRSS_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblRSS.MouseDown

		End Sub

		''' <summary>
		''' A Nothing selection is ignored. Otherwise the selected item, typed as Object, is
		''' assigned straight to ActiveDefinition.
		''' </summary>
		Private Sub cmbDefinitions_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDefinitions.SelectedIndexChanged
			Dim obj As Object = cmbDefinitions.SelectedItem
			If obj Is Nothing Then Exit Sub
			EH_InstanceServer.DefinitionServer.ActiveDefinition = obj
		End Sub

		''' <summary>
		''' This timer is shared by SetStatusBarEvent, ClearStatusBar and EventTimerExpired. Its
		''' Interval is rewritten on every tick to control how often the message age is redrawn.
		''' </summary>
		Protected WithEvents m_statusbar_timer As System.Windows.Forms.Timer
		''' <summary>
		''' Stopping first discards any pending tick for an older message. Passing Nothing clears
		''' the bar. Otherwise an Interval of 1 makes the first tick fire almost at once, so the
		''' label is drawn by EventTimerExpired rather than here.
		''' </summary>
		Public Sub SetStatusBarEvent(ByVal [event] As EH_RuntimeMessage)
			m_statusbar_timer.Stop()
			If [event] Is Nothing Then
				ClearStatusBar()
			Else
				m_statusbar_message = [event]
				m_statusbar_timer.Interval = 1
				m_statusbar_timer.Start()
			End If
		End Sub
		''' <summary>
		''' Clearing m_statusbar_message as well as stopping the timer means a late tick finds no
		''' message and does nothing further. Refresh repaints the status strip immediately.
		''' </summary>
		Public Sub ClearStatusBar()
			m_statusbar_timer.Stop()
			m_statusbar_message = Nothing
			lblMessage.Image = Nothing
			lblMessage.Text = "..."
			barStatus.Refresh()
		End Sub
		Protected Sub EventTimerExpired(ByVal sender As Object, ByVal e As EventArgs) Handles m_statusbar_timer.Tick

			m_statusbar_timer.Stop()

			' With no stored message, the bar is cleared and the timer is not restarted.
			Dim msg As EH_RuntimeMessage = m_statusbar_message
			If msg Is Nothing Then
				ClearStatusBar()
				Exit Sub
			End If

			Dim t As Int32
			' CInt rounds the elapsed seconds to the nearest whole number. For example, 59.6 s
			' becomes 60, which still falls in the one-second band.
			t = CInt((DateTime.Now - msg.Event).TotalSeconds)

			Dim ti As Int32 = -1

			' Up to 60 s old, the label is redrawn every second with the exact age. From 61 to 300
			' s, it is redrawn every 10 s, and the age is rounded to tens: 137 gives CInt(13.7) =
			' 14, shown as 140. CInt rounds halves to even, so 125 shows as 120. Past 300 s, the
			' message is cleared and the timer stops.
			Select Case t
				Case Is <= 60
					ti = 1000
				Case Is <= 300
					ti = 10000
					t = 10 * CInt(t / 10)
				Case Else
					ClearStatusBar()
					Exit Sub
			End Select

			lblMessage.Text = String.Format("{0} ({1} seconds ago)", msg.Message, t)

			' Warnings and errors get their own icon. Every other type, including Unset, gets the
			' info icon.
			Select Case msg.Type
				Case EH_RuntimeMessageType.Warning
					lblMessage.Image = My.Resources.Warning_16x16
				Case EH_RuntimeMessageType.Error
					lblMessage.Image = My.Resources.Error_16x16
				Case Else
					lblMessage.Image = My.Resources.Info_16x16
			End Select

			barStatus.Refresh()
			' Reschedules using the interval chosen above, so the label keeps ticking until the
			' message expires.
			m_statusbar_timer.Interval = ti
			m_statusbar_timer.Start()

		End Sub

		''' <summary>
		''' Any viewport change, such as a zoom from the mouse, rewrites the zoom box text.
		''' </summary>
		Private Sub Canvas_ViewportChanged(ByVal sender As Canvas.EH_Canvas, ByVal VP As Canvas.EH_Viewport) Handles Canvas.ViewportChanged
			SetCanvasZoom()
		End Sub
		''' <summary>
		''' Enter applies the typed zoom. Escape discards it and shows the canvas's current zoom
		''' again. Both keys are marked handled; all other keys pass through.
		''' </summary>
		Private Sub cmbZoom_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cmbZoom.KeyDown
			Select Case e.KeyCode

				Case Keys.Return, Keys.Enter
					SetUserZoom()
					e.Handled = True

				Case Keys.Cancel, Keys.Escape
					SetCanvasZoom()
					e.Handled = True

				Case Else
					e.Handled = False

			End Select
		End Sub
		Private Sub cmbZoom_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbZoom.LostFocus
			SetUserZoom()
		End Sub
		Private Sub cmbZoom_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbZoom.SelectedIndexChanged
			SetUserZoom()
		End Sub
		''' <summary>
		''' Reads cmbZoom as a percentage and applies it to the canvas. Percent signs and spaces are
		''' stripped before parsing, which uses the current culture. Text that cannot be parsed, or
		''' parses to NaN, is replaced with the current zoom.
		''' </summary>
		Private Sub SetUserZoom()

			Dim Expr As String = cmbZoom.Text
			Expr = Expr.Replace("%", "")
			Expr = Expr.Replace(" ", "")

			Dim NewZoom As Single = Single.NaN
			If Single.TryParse(Expr, NewZoom) = False Or Single.IsNaN(NewZoom) = True Then
				SetCanvasZoom()
				Exit Sub
			End If

			' Converts the percentage to a factor and clamps it to 0.05–10, which is 5%–1000%. For
			' example, "250 %" becomes 2.5, and "2" is clamped up to 0.05.
			NewZoom = NewZoom * 0.01F
			NewZoom = Math.Max(NewZoom, 0.05F)
			NewZoom = Math.Min(NewZoom, 10.0F)

			' The exact comparison skips rebuilding the view when the value has not changed, for
			' example when LostFocus follows an Enter that already applied it.
			If Me.Canvas.Viewport.Zoom = NewZoom Then Exit Sub
			' The new zoom is applied around the viewport's current canvas midpoint, so the view
			' stays centred where it was. The unnamed view is used only as a carrier and is never
			' stored.
			Dim NV As New EH_NamedView(String.Empty, Me.Canvas.Viewport.CanvasMidPoint, NewZoom, True)
			NV.SetToViewport(Me.Canvas)

			' Rewrites the box in canonical form, so typed "250" is shown as "250%", and a clamped
			' value shows as its clamped percentage.
			SetCanvasZoom()

		End Sub
		Private Sub SetCanvasZoom()
			' The "{0:0}" format rounds to a whole percent, so a zoom of 0.456 shows as "46%". The
			' text is left untouched when it already matches.
			Dim ZoomValue As Double = Me.Canvas.Viewport.Zoom * 100
			Dim Expr As String = String.Format("{0:0}%", ZoomValue)
			If cmbZoom.Text = Expr Then Exit Sub
			cmbZoom.Text = Expr
			cmbZoom.Control.Refresh()
		End Sub

		''' <summary>
		''' The menu item is enabled first because PerformClick does nothing on a disabled
		''' ToolStripItem.
		''' </summary>
		Private Sub btnDefProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
			mnuDefinitionProperties.Enabled = True
			mnuDefinitionProperties.PerformClick()
		End Sub
		Private Sub btnStartSketch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartSketch.Click
			' Replaces the canvas's active interaction with a markup interaction bound to this
			' canvas.
			Dim IE As New EH_MarkupInteraction(Me.Canvas)
			Me.Canvas.ActiveInteraction = IE
		End Sub

		''' <summary>
		''' Without an active definition, the drop-down opens with whatever it held before. The
		''' first two items are fixed. Every item from index 2 on was generated earlier and is
		''' removed from the end backwards, so the indices still to be removed stay valid.
		''' </summary>
		Private Sub btnNamedViews_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNamedViews.DropDownOpening
			If EH_InstanceServer.DefinitionServer.IsActiveDefinition = False Then Exit Sub

			If btnNamedViews.DropDownItems.Count > 2 Then
				For q As Int32 = btnNamedViews.DropDownItems.Count - 1 To 2 Step -1
					btnNamedViews.DropDownItems.RemoveAt(q)
				Next
			End If

			' A definition with no named views gets a single disabled placeholder, so the list
			' never appears empty.
			If EH_InstanceServer.DefinitionServer.ActiveDefinition.Properties.ViewList.Count = 0 Then

				Dim itm As ToolStripItem = btnNamedViews.DropDownItems.Add("No named views...")
				itm.Enabled = False

			Else
				For Each NV As EH_NamedView In EH_InstanceServer.DefinitionServer.ActiveDefinition.Properties.ViewList
					Dim itm As ToolStripItem = btnNamedViews.DropDownItems.Add(NV.Name)
					' Tag carries the view for ItemRestoreView_Click. Deleting a view does not
					' remove its item until the drop-down is rebuilt on the next opening.
					itm.Tag = NV
					itm.Image = My.Resources.Error_16x16
					AddHandler itm.Click, AddressOf Me.ItemRestoreView_Click
				Next
			End If
		End Sub
		Private Sub mnuSaveView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStoreView.Click
			mnuStoreCurrentView.PerformClick()
		End Sub
		''' <summary>
		''' Clicking a view item moves the active canvas to that view. It returns early when there
		''' is no Tag, no active canvas or no active definition.
		''' </summary>
		Private Sub ItemRestoreView_Click(ByVal sender As Object, ByVal e As System.EventArgs)
			Dim itm As ToolStripItem = sender
			If itm.Tag Is Nothing Then Exit Sub
			Dim NV As EH_NamedView = itm.Tag
			Dim CV As EH_Canvas = EH_InstanceServer.ActiveCanvas
			If CV Is Nothing Then Exit Sub
			If EH_InstanceServer.DefinitionServer.IsActiveDefinition = False Then Exit Sub
			' A click whose X position in the parent drop-down's client coordinates is under 30
			' pixels, over the image margin, asks whether to delete the view. Yes deletes it and
			' stops. No or Cancel falls through and restores the view as usual.
			If itm.GetCurrentParent.PointToClient(Cursor.Position).X < 30 Then
				Dim R As DialogResult = MessageBox.Show("Do you want to delete this named view?", "View: " & NV.Name, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
				If R = Windows.Forms.DialogResult.Yes Then

					EH_InstanceServer.DefinitionServer.ActiveDefinition.Properties.ViewList.Remove(NV)


					Exit Sub
				End If
			End If
			' SetToViewportSmooth is given 500, then the canvas is redrawn.
			NV.SetToViewportSmooth(CV, 500)
			EH_InstanceServer.RegenCanvas()
		End Sub
		Private Sub btnNavigate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNavigate.Click
			Me.Canvas.ShowNavigationPane()
		End Sub

		''' <summary>
		''' This and the toolbar buttons below only call PerformClick on the matching menu item.
		''' Each command's checks therefore live in one handler, and a button does nothing while its
		''' menu item is disabled.
		''' </summary>
		Private Sub btnZoomExtents_ButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomExtents.ButtonClick
			mnuZoomExtents.PerformClick()
		End Sub
		Private Sub btnZoomSelected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomSelected.Click
			mnuZoomSelected.PerformClick()
		End Sub
		Private Sub btnZoomUpperLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomUpperLeft.Click
			mnuFocusUpperLeft.PerformClick()
		End Sub
		Private Sub btnZoomUpperRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomUpperRight.Click
			mnuFocusUpperRight.PerformClick()
		End Sub
		Private Sub btnZoomLowerLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomLowerLeft.Click
			mnuFocusLowerLeft.PerformClick()
		End Sub
		Private Sub btnZoomLowerRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomLowerRight.Click
			mnuFocusLowerRight.PerformClick()
		End Sub
		Private Sub btnPreviewOn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPreviewOn.Click
			mnuPreviewOn.PerformClick()
		End Sub
		Private Sub btnPreviewOff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPreviewOff.Click
			mnuPreviewOff.PerformClick()
		End Sub
		Private Sub btnRecompute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRecompute.Click
			mnuRecompute.PerformClick()
		End Sub

	End Class

End Namespace
