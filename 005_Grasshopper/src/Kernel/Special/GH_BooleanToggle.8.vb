' A canvas Boolean toggle. GH_BooleanToggle keeps one Boolean in m_value and hands it to the
' solution as a single GH_Boolean at path {0}. GH_BooleanToggleAttributes draws the object as a
' capsule holding the nickname and a black "True"/"False" button; a left double-click on that
' button records an undo, flips the value and expires the solution, so downstream objects
' recompute with the new value. The value is persisted under the "ToggleValue" key by Write/Read
' and as the text "True"/"False" by SaveState/LoadState. Publish returns a remote-panel proxy that
' shows an OK or error icon for the value and flips it on a single click.
Imports System

Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
  Public Class GH_BooleanToggleAttributes
    Inherits GH_Attributes(Of GH_BooleanToggle)

    ''' <summary>
    ''' Initializes a new instance of the GH_BooleanToggleAttributes class.
    ''' </summary>
    ''' <param name="owner">Boolean Toggle that owns these attributes.</param>
    Public Sub New(ByVal owner As GH_BooleanToggle)
      MyBase.New(owner)
      ' Layout runs as soon as the owner is attached, because the tooltip, mouse and render code
      ' below all depend on the m_button and m_name rectangles.
      Call Me.PerformLayout()
    End Sub

    ''' <summary>
    ''' Gets a value indicating whether the item has any input grips.
    ''' Basic toggles don't have inputs.
    ''' </summary>
    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether the item can display a tooltip.
    ''' </summary>
    Public Overrides ReadOnly Property TooltipEnabled() As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Provides tooltip content based on a mouse screen position.
    ''' </summary>
    ''' <param name="point">Point in screen space.</param>
    ''' <param name="e">Tooltip event context.</param>
    Public Overrides Sub SetupTooltip(ByVal point As PointF, ByVal e As GUI.GH_TooltipDisplayEventArgs)
      ' Only the button rectangle gets the toggle-specific tooltip; the rest of the object falls
      ' back to the standard tooltip.
      If (Me.m_button.Contains(point)) Then
        e.Icon = Me.Owner.Icon_24x24
        e.Title = "Boolean Toggle"
        e.Text = "Double click here to toggle the Boolean state"
      Else
        MyBase.SetupTooltip(point, e)
      End If
    End Sub

    ''' <summary>
    ''' Respond to mouse down events on the object.
    ''' </summary>
    ''' <param name="sender">Owner canvas.</param>
    ''' <param name="e">Mouse event arguments.</param>
    ''' <returns>Response code.</returns>
    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' A left press on the button at zoom 0.5 or more is consumed here, so the base handling
      ' never sees it; the toggling itself happens on double-click. Below that zoom the button is
      ' treated as ordinary object area.
      If (e.Button = MouseButtons.Left AndAlso sender.Viewport.Zoom >= 0.5F AndAlso Me.m_button.Contains(e.CanvasLocation)) Then
        Return GH_ObjectResponse.Handled
      End If

      Return MyBase.RespondToMouseDown(sender, e)
    End Function

    ''' <summary>
    ''' Respond to the MouseDoubleClick event.
    ''' </summary>
    ''' <param name="sender">Owner canvas.</param>
    ''' <param name="e">Mouse event arguments.</param>
    ''' <returns>Response code.</returns>
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (e.Button = MouseButtons.Left AndAlso sender.Viewport.Zoom >= 0.5F AndAlso Me.m_button.Contains(e.CanvasLocation)) Then
        ' The undo record is made before Value changes, so it holds the state from before the
        ' toggle.
        Owner.RecordUndoEvent("Toggle")
        Owner.Value = Not (Owner.Value)
        ' Passing True asks for a new solution straight away, which makes
        ' CollectVolatileData_Custom publish the flipped value.
        Owner.ExpireSolution(True)
        Return GH_ObjectResponse.Handled
      End If

      Return MyBase.RespondToMouseDoubleClick(sender, e)
    End Function

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Select Case (channel)
        Case GH_CanvasChannel.Objects
          ' Only the Objects channel is drawn, and nothing is drawn when the bounds, widened by 10
          ' units, are off-screen.
          If (canvas.Viewport.IsVisible(Me.Bounds, 10.0F) = False) Then Return
          ' The palette is used only for the nickname's text colour; the capsules pick their own
          ' styles.
          Dim palette As GH_PaletteStyle = GH_CapsuleRenderEngine.GetPaletteStyle(GH_Palette.Normal, Me.Selected, Owner.Locked, True)
          Dim capsule0 As GH_Capsule = GH_Capsule.CreateCapsule(Me.Bounds, GH_Palette.Normal)
          capsule0.Font = GH_FontServer.Standard
          capsule0.AddOutputGrip(Me.OutputGrip.Y)
          capsule0.Render(graphics, Me.Selected, Owner.Locked, True)
          capsule0.Dispose()

          ' ZoomFadeLow serves as the alpha, so at low zoom it is 0 and the nickname is skipped,
          ' while at higher zoom the text fades in.
          Dim zoomFade As Integer = GH_Canvas.ZoomFadeLow
          If (zoomFade > 0 AndAlso Owner.NickName.Length > 0) Then
            Using nickName As Brush = New SolidBrush(Color.FromArgb(zoomFade, palette.m_text))
              graphics.DrawString(Owner.NickName, GH_FontServer.Standard, nickName, Me.m_name, GH_TextRenderingConstants.CenterCenter)
            End Using
          End If

          Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(Me.m_button, GH_Palette.Black)
          capsule.TextOrientation = GH_Orientation.horizontal_center
          capsule.Font = GH_FontServer.StandardItalic
          capsule.Text = TernaryIf(Of String)(Owner.Value, "True", "False")
          ' The button is always rendered as unselected, so it stays black whether or not the
          ' object is selected.
          capsule.Render(graphics, False, Owner.Locked, False)
          capsule.Dispose()
      End Select

    End Sub

  End Class

  ''' <summary>
  ''' A floating parameter without inputs, whose only data is the Boolean it stores itself.
  ''' </summary>
  Public Class GH_BooleanToggle
    Inherits GH_Param(Of GH_Boolean)
    Implements IGH_StateAwareObject, IGH_RCP_Aware

    '=====================================================
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Boolean Toggle", "Toggle", "Boolean (true/false) toggle", "Params", "Input"))
    End Sub

    Public Overrides Sub CreateAttributes()
      Me.m_attributes = New GH_BooleanToggleAttributes(Me)
    End Sub

    '=====================================================
    Private m_value As Boolean = False

    Public Property Value() As Boolean
      Get
        Return Me.m_value
      End Get
      Set(ByVal value As Boolean)
        ' The setter only stores the value and does not expire anything, so every caller that
        ' changes it must call ExpireSolution itself, as both click handlers do.
        Me.m_value = value
      End Set
    End Property

    Protected Overrides Sub CollectVolatileData_Custom()
      ' Clearing first means each solution carries exactly one item, the current value at path
      ' {0}, and never anything left over from earlier data.
      Me.m_data.Clear()
      Me.m_data.Append(New GH_Boolean(Me.m_value), New GH_Path(0))
    End Sub

    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_BooleanToggle2_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property DataType() As GH_ParamData
      Get
        Return GH_ParamData.local
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' This fixed GUID identifies the object type in saved documents, so changing it stops
        ' existing files from resolving to this class.
        Return New Guid("{2E78987B-9DFB-42a2-8B76-3923AC8BD91A}")
      End Get
    End Property

    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        Return False
      End Get
    End Property
    ''' <summary>
    ''' The base is not called, so the context menu gets no extra items from this override.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      'Do nothing.
    End Sub

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The toggle value is written before the base data, and Read restores it in the same order.
      writer.SetBoolean("ToggleValue", Value)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Value = reader.GetBoolean("ToggleValue")
      Return MyBase.Read(reader)
    End Function

#Region "State"
    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      If Me.m_value Then
        Return "True"
      Else
        Return "False"
      End If
    End Function
    Public Sub LoadState(ByVal state As String) Implements IGH_StateAwareObject.LoadState
      ' The comparison ignores case, so "TRUE" gives True, while any other text, including "yes"
      ' or an empty string, gives False.
      If (state.Equals("True", StringComparison.OrdinalIgnoreCase)) Then
        Me.m_value = True
      Else
        Me.m_value = False
      End If
      ' Passing False marks the object as expired without starting a solution, so whoever loads
      ' the state decides when to recompute.
      Me.ExpireSolution(False)
    End Sub
#End Region

#Region "Publish"
    Public Function Publish(ByVal frontend As GUI.RemotePanel.IGH_ParentControl) As GUI.RemotePanel.GH_Node Implements IGH_RCP_Aware.Publish
      Return New GH_BooleanTogglePublishProxy(frontend, Me)
    End Function

    Public Class GH_BooleanTogglePublishProxy : Inherits GUI.RemotePanel.GH_Node
      Public Sub New(ByVal frontend As GUI.RemotePanel.IGH_ParentControl, ByVal owner As GH_BooleanToggle)
        MyBase.New(frontend, owner.InstanceGuid)
        m_toggle = owner
        ' The proxy watches the toggle's change events and redraws only when the nickname changes,
        ' because the nickname is the label it shows.
        AddHandler m_toggle.ObjectChanged, AddressOf SwitchChanged
      End Sub
      Private m_toggle As GH_BooleanToggle
      Private Sub SwitchChanged(ByVal sender As IGH_DocumentObject, ByVal e As GH_ObjectChangedEventArgs)
        If (e.Type = GH_ObjectEventType.NickName) Then
          OnDisplayExpired()
        End If
      End Sub

      Public Overrides ReadOnly Property DesiredHeight() As Integer
        Get
          ' Twenty pixels fits the 20-pixel icon strip, plus the control's vertical margin.
          Return 20 + Margin.Vertical
        End Get
      End Property
      Public Overrides ReadOnly Property Owner() As IGH_DocumentObject
        Get
          Return m_toggle
        End Get
      End Property

      Public Overrides Sub Render(ByVal G As System.Drawing.Graphics)
        Dim screenArea As Rectangle = ClientArea
        Dim okArea As Rectangle = screenArea
        Dim switchArea As Rectangle = screenArea

        ' The icon takes the leftmost 20 pixels and the name starts 5 pixels after it; for a
        ' ClientArea at X=0 with Width=200, okArea spans 0–20 and switchArea runs from X=25 with
        ' Width 175.
        okArea.Width = 20
        switchArea.X = okArea.Right + 5
        switchArea.Width = screenArea.Right - switchArea.X

        If m_toggle.Value Then
          G.DrawImage(My.Resources.Res_SignalIcons.OK_16x16, okArea)
        Else
          G.DrawImage(My.Resources.Res_SignalIcons.Error_16x16, okArea)
        End If

        G.TextRenderingHint = GUI.GH_TextRenderingConstants.GH_CrispText
        G.DrawString(m_toggle.NickName, GH_FontServer.Standard, Brushes.Black, switchArea, GUI.GH_TextRenderingConstants.NearCenter)

        If FrontEnd.EditMode Then
          RenderDefaultEditModeOverlay(G)
        End If
      End Sub

      Public Overrides Function RespondToMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs) As GUI.Canvas.GH_ObjectResponse
        ' In edit mode clicks are ignored, so arranging the panel never changes the value.
        If FrontEnd.EditMode Then Return GH_ObjectResponse.Ignore

        If e.Button = MouseButtons.Left Then
          Dim okArea As Rectangle = ClientArea
          okArea.Width = 20
          ' Only a left click inside the icon strip toggles; clicks on the name fall through to
          ' the base handler.
          If okArea.Contains(e.Location) Then
            'Yup, switch basically.
            m_toggle.Value = Not m_toggle.Value
            ' As on the canvas, the value is flipped and then a solution is started, so the new
            ' value reaches downstream objects.
            m_toggle.ExpireSolution(True)
            Return GH_ObjectResponse.Handled
          End If
        End If


        Return MyBase.RespondToMouseClick(e)
      End Function

    End Class
#End Region

  End Class


End Namespace
