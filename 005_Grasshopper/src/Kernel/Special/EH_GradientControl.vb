' Draws a gradient component on the canvas and evaluates a colour from it. EH_GradientControl owns
' the EH_Gradient and handles mouse input, menus and file I/O. EH_GradientControlAttributes lays
' out and draws that gradient. Layout places three input labels in a left column, puts the
' gradient strip in the remaining content box, and caches a UI box until the layout expires. The
' component maps the t input into the L0..L1 range before sampling the gradient. Any change to the
' gradient's grips or selection flows back through event handlers, which re-solve the component or
' redraw the canvas.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Gradient
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Plugin
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
  Public Class EH_GradientControlAttributes
    Inherits EH_Attributes

    ''' <summary>
    ''' Typed back-reference to the component whose gradient and parameters this object lays out and
    ''' draws.
    ''' </summary>
    Protected m_Owner As EH_GradientControl

    ''' <summary>
    ''' Cached background box; it is built lazily in Render_CreateUIObjects and dropped whenever the
    ''' layout expires.
    ''' </summary>
    Protected r_box As EH_UI_Box

    Public Sub New(ByVal nComponent As EH_GradientControl)
      ' A missing owner only raises an assertion, and the assignment still runs, so later members
      ' would dereference Nothing.
      If (nComponent Is Nothing) Then ASSERT(New Guid("{AD12B13A-4142-41a9-91B8-56BBE4CADA51}"), "EH_GradientControlAttributes cannot be constructed without a valid Component pointer")
      m_Owner = nComponent
      ' The initial 250 x 60 size is the starting point that each layout pass shrinks and
      ' re-inflates.
      m_boundingbox = New Rectangle(0, 0, 250, 60)
    End Sub
    Public Overrides Property Owner() As IEH_DefinitionObject
      Get
        Return m_Owner
      End Get
      Set(ByVal value As IEH_DefinitionObject)
        If (value Is Nothing OrElse Not TypeOf value Is EH_GradientControl) Then ASSERT(New Guid("{306A9082-E0E1-4353-B8EF-F8A1A369A218}"), "Attribute owner cannot be a EH_GradientControl")
        m_Owner = value
      End Set
    End Property
    ''' <summary>
    ''' The duplicate points at the same owner component, not a copy of it, and takes the shared
    ''' attribute data from this instance.
    ''' </summary>
    Public Overrides Function Duplicate() As IEH_Attributes
      Dim nDup As New EH_GradientControlAttributes(m_Owner)
      nDup.CopyDefaultData(Me)
      Return nDup
    End Function
    ''' <summary>
    ''' The input and output parameter attributes are appended after this object's own entry, so
    ''' they appear in the attribute tree alongside the component.
    ''' </summary>
    Public Overrides Sub AppendToAttributeTree(ByVal aList As System.Collections.Generic.List(Of IEH_Attributes))
      MyBase.AppendToAttributeTree(aList)
      For Each para As IEH_Param In m_Owner.Params.Input
        para.Attributes.AppendToAttributeTree(aList)
      Next
      For Each para As IEH_Param In m_Owner.Params.Output
        para.Attributes.AppendToAttributeTree(aList)
      Next
    End Sub

    Protected Overrides Sub ExpireLayout_Internal()
      r_box = Nothing
    End Sub
    ''' <summary>
    ''' Each pass subtracts 4 from the stored size and inflates by 2 per side at the end, so an
    ''' unchanged box keeps its size. For example, 250 x 60 becomes 246 x 60, then 250 x 64. After
    ''' that the height stays at 64.
    ''' </summary>
    Protected Overrides Sub Layout_Internal()

      ' The label column width grows to the widest input nickname plus 10. Sixty is the minimum
      ' height before the final inflate.
      Dim fBorder_X As Single = 0.0
      Dim fBorder_Y As Single = 60.0

      For Each par As IEH_Param In m_Owner.Params.Input
        Dim sz As SizeF = EH_FontServer.MeasureString(par.NickName, EH_FontServer.Standard)
        fBorder_X = Math.Max(fBorder_X, sz.Width)
      Next
      ' Rounds the label width to whole pixels so the column and the strip edges line up with the
      ' integer rectangle below.
      fBorder_X = Convert.ToInt32(fBorder_X + 10)

      m_boundingbox.Location = Pivot
      ' The width never drops below the label column plus 100, which leaves room for a usable
      ' gradient strip.
      m_boundingbox.Width = Math.Max(m_boundingbox.Width - 4, fBorder_X + 100)
      m_boundingbox.Height = Math.Max(m_boundingbox.Height - 4, fBorder_Y)
      m_boundingbox = EH_Convert.ToRectangle(m_boundingbox)

      ' The content box is the gradient strip. It is inset 3 px top and bottom, starts after the
      ' label column and stops 10 px short of the right edge. With a 246-wide box and a 30-px
      ' column, the strip is 206 wide.
      m_contentbox = m_boundingbox
      m_contentbox.Inflate(0, -3)
      m_contentbox.Width = m_contentbox.Width - (fBorder_X + 10)
      m_contentbox.X = m_contentbox.X + fBorder_X

      ' Parameters are laid out before the final Inflate, so their slots match the un-inflated
      ' box.
      LayoutInputParams()
      LayoutOutputParams()

      m_boundingbox.Inflate(2, 2)

    End Sub
    ''' <summary>
    ''' Assumes exactly three inputs, as registered by the component. The left column is split into
    ''' equal thirds, one per input, and each third serves as both bounding box and content box.
    ''' </summary>
    Protected Sub LayoutInputParams()
      Dim slot As New RectangleF(m_boundingbox.X, m_boundingbox.Y, m_contentbox.X - m_boundingbox.X, m_boundingbox.Height / 3)
      m_Owner.Params.Input(0).Attributes.BoundingBox = slot
      m_Owner.Params.Input(0).Attributes.ContentBox = slot
      slot.Y += slot.Height
      m_Owner.Params.Input(1).Attributes.BoundingBox = slot
      m_Owner.Params.Input(1).Attributes.ContentBox = slot
      slot.Y += slot.Height
      m_Owner.Params.Input(2).Attributes.BoundingBox = slot
      m_Owner.Params.Input(2).Attributes.ContentBox = slot
    End Sub
    ''' <summary>
    ''' The single output gets a zero-width slot 2 px beyond the right edge, so only its grip
    ''' position matters.
    ''' </summary>
    Protected Sub LayoutOutputParams()
      Dim nOutputSlot As RectangleF = m_boundingbox
      nOutputSlot.X = nOutputSlot.Right + 2
      nOutputSlot.Width = 0
      m_Owner.Params.Output(0).Attributes.BoundingBox = nOutputSlot
      m_Owner.Params.Output(0).Attributes.ContentBox = nOutputSlot
    End Sub

    Public Overrides ReadOnly Property PathName() As String
      Get
        ' Produces, for example, "Gradient (Gradient)" with the default nickname and name.
        Return String.Format("{0} ({1})", m_Owner.NickName, m_Owner.Name)
      End Get
    End Property

    ''' <summary>
    ''' Rounds the floating content box into the integer rectangle that the gradient drawing calls
    ''' take.
    ''' </summary>
    Public Function GradientRectangle() As Rectangle

      Dim rec As Rectangle = New Rectangle(Convert.ToInt32(m_contentbox.X), Convert.ToInt32(m_contentbox.Y), Convert.ToInt32(m_contentbox.Width), Convert.ToInt32(m_contentbox.Height))
      Return rec

    End Function

    ''' <summary>
    ''' The box colour follows the owner's runtime message level, white unless a warning or error is
    ''' present. One grip is added at the height of each parameter's grip.
    ''' </summary>
    Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As EH_Canvas)
      If (r_box Is Nothing) Then
        Dim nColour As EH_Box_Palette = EH_Box_Palette.White
        Select Case (DirectCast(m_Owner, EH_Component).RuntimeMessageLevel)
          Case EH_RuntimeMessageLevel.Warning
            nColour = EH_Box_Palette.Warning
          Case EH_RuntimeMessageLevel.Error
            nColour = EH_Box_Palette.[Error]
        End Select
        r_box = New EH_UI_Box(m_boundingbox, nColour, 8, 3)
        For Each para As IEH_Param In m_Owner.Params.Input
          r_box.AddInputGrip(para.Attributes.InputGrip.Y)
        Next
        For Each para As IEH_Param In m_Owner.Params.Output
          r_box.AddOutputGrip(para.Attributes.OutputGrip.Y)
        Next
      End If
    End Sub

    Protected Overrides Sub Render_Internal(ByVal iCanvas As EH_Canvas, ByVal iChannel As EH_CanvasChannel)

      ' The First channel draws the input parameters before the objects pass paints the body over
      ' them.
      Select Case iChannel
        Case EH_CanvasChannel.First
          For Each Par As IEH_Param In m_Owner.Params.Input
            Par.Attributes.Render(iCanvas, EH_CanvasChannel.First)
          Next

        Case EH_CanvasChannel.Objects
          ' Culls drawing when the box, widened by 10, is outside the viewport.
          If (Not iCanvas.Viewport.IsVisible(m_boundingbox, 10)) Then Return
          Dim g As Graphics = iCanvas.Graphics
          g.SmoothingMode = SmoothingMode.HighQuality
          r_box.RenderToDevice(g, m_selected, False)
          ' Draw order matters. Background and gradient come first, then shadow and a black frame,
          ' and the grips last, so that they sit on top of the frame.
          Dim rec As Rectangle = GradientRectangle()
          m_Owner.Gradient.Render_Background(iCanvas.Graphics, rec)
          m_Owner.Gradient.Render_Gradient(iCanvas.Graphics, rec)
          EH_GraphicsUtil.RectangleShadow(iCanvas.Graphics, rec, 10, 50)
          iCanvas.Graphics.DrawRectangle(Pens.Black, rec)
          m_Owner.Gradient.Render_Grips(iCanvas.Graphics, rec)
          Dim centerFormat As StringFormat = New StringFormat()
          centerFormat.Alignment = StringAlignment.Center
          centerFormat.LineAlignment = StringAlignment.Center
          ' Labels are skipped at zoom 0.4 and below. ClearType is used only when the horizontal
          ' scale of the transform is exactly 1; otherwise anti-aliased text is used.
          If (iCanvas.Viewport.Zoom > 0.4) Then
            If (g.Transform.Elements(0) = 1.0) Then : g.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType : Else : g.TextRenderingHint = EH_TextRenderingConstants.EH_AntiAlias
            End If
            Dim textbrush As SolidBrush = New SolidBrush(EH_UI_Box.TextColor(r_box.Palette, m_selected))
            ' Each nickname is centred inside the slot that LayoutInputParams assigned to its
            ' parameter.
            For i As Integer = 0 To m_Owner.Params.Input.Count - 1
              g.DrawString(m_Owner.Params.Input(i).NickName, EH_FontServer.Standard, textbrush, m_Owner.Params.Input(i).Attributes.BoundingBox, centerFormat)
            Next
            textbrush.Dispose()
          End If
          centerFormat.Dispose()
      End Select
    End Sub

  End Class

  Public Class EH_GradientControl
    Inherits EH_Component
    Implements IEH_StateAwareObject

    ''' <summary>
    ''' Backing field for the Gradient property; it is allocated on first read, and its change
    ''' events are hooked up by the property setter.
    ''' </summary>
    Protected m_grad As EH_Gradient
    ''' <summary>
    ''' True between a mouse-down on a gradient grip and the matching left-button release.
    ''' </summary>
    Protected m_dragging_gradientgrip As Boolean
    ''' <summary>
    ''' Non-Nothing only while a resize drag started on a border is in progress.
    ''' </summary>
    Protected m_Size_Border As EH_ResizeBorderComponent
    Protected m_GraphInteraction As Boolean

    Public Sub New()
      MyBase.New("Gradient", "Gradient", "Represents a multiple colour gradient", "Params", "Special")
      m_dragging_gradientgrip = False
      m_GraphInteraction = False
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_Component.EH_InputParamManager)
      ' L0 defaults to 0 and L1 to 1, so without inputs t samples the gradient's own unit range.
      pManager.Register_DoubleParam("Lower limit", "L0", "Lower limit of gradient range", 0, False)
      pManager.Register_DoubleParam("Upper limit", "L1", "Upper limit of gradient range", 1, False)
      pManager.Register_DoubleParam("Parameter", "t", "Parameter along gradient range", False)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_Component.EH_OutputParamManager)
      pManager.Register_ColourParam("Colour", "C", "Colour along gradient at parameter")
    End Sub
    ''' <summary>
    ''' Normalises t against the L0..L1 range and samples the gradient there. For example, L0=2,
    ''' L1=6 and t=3 give nt=0.25. A reversed range such as L0=1, L1=0 with t=0.25 gives 0.75, so
    ''' the gradient is read backwards.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)

      Dim l0 As Types.EH_Number = Nothing
      Dim l1 As Types.EH_Number = Nothing
      Dim t As Types.EH_Number = Nothing

      ' Any missing or invalid input ends the solve without setting the output.
      If (Not DA.GetData(0, l0)) Then Return
      If (Not DA.GetData(1, l1)) Then Return
      If (Not DA.GetData(2, t)) Then Return

      If (Not l0.IsValid) Then Return
      If (Not l1.IsValid) Then Return
      If (Not t.IsValid) Then Return

      Dim dl As Double = l1.Value - l0.Value
      ' A zero-length range would divide by zero. Instead the solve warns and still outputs the
      ' colour at parameter 0.
      If (dl = 0.0) Then
        AddRuntimeMessage(EH_RuntimeMessageLevel.Warning, "Cannot evaluate a gradient with a zero-length range")
        DA.SetData(0, Gradient.ColorAt(0.0))
        Return
      End If

      Dim nt As Double = (t.Value - l0.Value) / dl
      DA.SetData(0, Gradient.ColorAt(nt))

    End Sub

    Public Overrides Function CreateStandAloneAttributes() As Boolean
      ' Calling this twice only asserts; the existing attributes are then replaced.
      If (Not Attributes Is Nothing) Then ASSERT(New Guid("{23A416B0-FB41-44a7-9809-3014C209BC14}"), "Attributes already exist")
      m_Attributes = New EH_GradientControlAttributes(Me)
      Return True
    End Function
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{6DA9F120-3AD0-4b6e-9FE0-F8CDE3A649B7}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_GradientControl
      End Get
    End Property

    Public Overrides Function AppendToInstanceMenu(ByVal iMenu As System.Windows.Forms.ToolStripDropDown) As Boolean

      Menu_AppendObjectName(iMenu)
      Menu_AppendSeparator(iMenu)
      ' Locked and Linear show check marks that mirror the gradient's current flags. The preset
      ' entries below always appear unchecked.
      Menu_AppendGenericMenuItem(iMenu, "Locked", AddressOf Menu_LockedClicked, Nothing, Nothing, True, Gradient.Locked)
      Menu_AppendGenericMenuItem(iMenu, "Linear Interpolation", AddressOf Menu_LinearInterpolationClicked, My.Resources.Graph_Linear_16x16, Nothing, True, Gradient.Linear)
      Menu_AppendSeparator(iMenu)
      Menu_AppendGenericMenuItem(iMenu, "Greyscale", AddressOf Menu_GreyScaleClicked, My.Resources.Gradient_Greyscale, Nothing, True, False)
      Menu_AppendGenericMenuItem(iMenu, "Traffic", AddressOf Menu_TrafficClicked, My.Resources.Gradient_Traffic, Nothing, True, False)
      Menu_AppendGenericMenuItem(iMenu, "Spectrum", AddressOf Menu_SpectrumClicked, My.Resources.Gradient_Spectrum, Nothing, True, False)
      Menu_AppendGenericMenuItem(iMenu, "Zebra", AddressOf Menu_ZebraClicked, My.Resources.Gradient_Zebra, Nothing, True, False)
      Menu_AppendSeparator(iMenu)
      Menu_AppendWarningsAndErrors(iMenu)
      Menu_AppendSeparator(iMenu)
      Menu_AppendObjectHelp(iMenu)

    End Function
    Private Sub Menu_LockedClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' Redraws the canvas after the toggle so the grips' locked state shows at once.
      Gradient.Locked = Not Gradient.Locked
      EH_InstanceServer.RegenCanvas()
    End Sub
    Private Sub Menu_LinearInterpolationClicked(ByVal sender As Object, ByVal e As EventArgs)
      Gradient.Linear = Not Gradient.Linear
    End Sub
    ''' <summary>
    ''' Each preset builds a fresh gradient and assigns it through the property, which rewires the
    ''' event handlers. Raising the change event then re-solves the component through
    ''' GradientChanged.
    ''' </summary>
    Private Sub Menu_GreyScaleClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim nGrad As EH_Gradient = New EH_Gradient()
      nGrad.AddGrip(0, Color.White)
      nGrad.AddGrip(1, Color.Black)
      Gradient = nGrad
      Gradient.OnGradientChanged(False)
    End Sub
    Private Sub Menu_TrafficClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim nGrad As EH_Gradient = New EH_Gradient()
      nGrad.AddGrip(0, Color.Green)
      nGrad.AddGrip(0.5, Color.Yellow)
      nGrad.AddGrip(1, Color.Red)
      Gradient = nGrad
      Gradient.OnGradientChanged(False)
    End Sub
    Private Sub Menu_SpectrumClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim nGrad As EH_Gradient = New EH_Gradient()
      ' Both ends use the same colour, so the spectrum wraps around at 0 and 1.
      nGrad.AddGrip(0.0, Color.FromArgb(243, 57, 0))
      nGrad.AddGrip(0.1, Color.FromArgb(236, 27, 60))
      nGrad.AddGrip(0.2, Color.FromArgb(210, 0, 118))
      nGrad.AddGrip(0.3, Color.FromArgb(103, 0, 120))
      nGrad.AddGrip(0.4, Color.FromArgb(39, 72, 161))
      nGrad.AddGrip(0.5, Color.FromArgb(1, 192, 229))
      nGrad.AddGrip(0.6, Color.FromArgb(18, 178, 90))
      nGrad.AddGrip(0.7, Color.FromArgb(79, 186, 8))
      nGrad.AddGrip(0.8, Color.FromArgb(220, 237, 32))
      nGrad.AddGrip(0.9, Color.FromArgb(247, 159, 20))
      nGrad.AddGrip(1.0, Color.FromArgb(243, 57, 0))
      Gradient = nGrad
      Gradient.OnGradientChanged(False)
    End Sub
    Private Sub Menu_ZebraClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim nGrad As EH_Gradient = New EH_Gradient()
      ' Each grip receives two colours, swapped at every step, to alternate between white and
      ' black along the strip.
      nGrad.AddGrip(0.1, Color.White, Color.Black)
      nGrad.AddGrip(0.2, Color.Black, Color.White)
      nGrad.AddGrip(0.3, Color.White, Color.Black)
      nGrad.AddGrip(0.4, Color.Black, Color.White)
      nGrad.AddGrip(0.5, Color.White, Color.Black)
      nGrad.AddGrip(0.6, Color.Black, Color.White)
      nGrad.AddGrip(0.7, Color.White, Color.Black)
      nGrad.AddGrip(0.8, Color.Black, Color.White)
      nGrad.AddGrip(0.9, Color.White, Color.Black)
      Gradient = nGrad
      Gradient.OnGradientChanged(False)
    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim html As EH_HtmlFormatter = New EH_HtmlFormatter(Me)
      html.Title = "Gradient Control"
      html.Description = "Gradient controls allow you to define a colour gradient within a numeric domain. By default the unit domain (0.0 ~ 1.0) is used, but this can be adjusted via the L0 and L1 input parameters."
      html.ContactURI = "support@plugin-developer.example"
      html.AddRemark("You can activate the Gradient Editor by double clicking on a Gradient control. The Gradient Editor allows you to alter the colours and position of each grip.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
      html.AddRemark("By default, colours between grips are interpolated smoothly. If you change the Gradient type to <i>Linear</i>, the colour transitions across grips will become sharp.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
      html.AddRemark("If you lock a gradient, you will no longer be able to drag the grips. If you want to change a locked gradient, you can either unlock it temporarily or use the Gradient Editor, which is never locked.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
      html.AddRemark("You can alter the position of a grip without the Gradient Editor by dragging it along the Gradient rail.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
      html.AddRemark("You can alter the colour of a grip without the Gradient Editor by right clicking <b>on</b> the grip.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
      html.AddRemark("You can add new grips by clicking and dragging from the spectrum icon in the upper left corner. New grips are assigned a random colour, but once you place it on the rail, a colour menu will pop up automatically.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)
      html.AddRemark("You can remove grips by dragging them off the gradient area. You have to drag them well beyond the gradient extents.", EH_HtmlFormatterPalette.Black, EH_HtmlFormatterPalette.White)

      Return html.HtmlFormat

    End Function

    ''' <summary>
    ''' The getter allocates lazily: with no gradient, it builds one with grips at 0.15 and 0.85,
    ''' taking their colours from the settings server or the built-in fallbacks. It assigns through
    ''' the setter so the events get wired up.
    ''' </summary>
    Public Property Gradient() As EH_Gradient
      Get
        If (Not m_grad Is Nothing) Then Return m_grad
        Dim nGrad As EH_Gradient = New EH_Gradient()
        nGrad.AddGrip(0.15, EH_InstanceServer.SettingsServer.GetValue("GradientControl_Default0", Color.FromArgb(255, 130, 160)))
        nGrad.AddGrip(0.85, EH_InstanceServer.SettingsServer.GetValue("GradientControl_Default1", Color.FromArgb(220, 0, 40)))
        Gradient = nGrad
        Return nGrad
      End Get
      Set(ByVal value As EH_Gradient)
        ' Handlers are removed from the old gradient before swapping, so a replaced gradient no
        ' longer expires this component. Assigning Nothing leaves no gradient, and the next read
        ' creates a default one.
        If (Not m_grad Is Nothing) Then
          RemoveHandler m_grad.GradientChanged, AddressOf GradientChanged
          RemoveHandler m_grad.SelectionChanged, AddressOf SelectionChanged
          m_grad = Nothing
        End If
        If (Not value Is Nothing) Then
          m_grad = value
          AddHandler m_grad.GradientChanged, AddressOf GradientChanged
          AddHandler m_grad.SelectionChanged, AddressOf SelectionChanged
        End If
      End Set
    End Property
    ''' <summary>
    ''' Every change, intermediate or final, expires the solution so that the output colour follows
    ''' grip edits during a drag.
    ''' </summary>
    Private Sub GradientChanged(ByVal sender As EH_Gradient, ByVal bIntermediate As Boolean)
      ExpireSolution(True)
    End Sub
    Private Sub SelectionChanged(ByVal sender As EH_Gradient, ByVal grip As EH_GradientGrip)
      EH_InstanceServer.RegenCanvas()
    End Sub

    ''' <summary>
    ''' Left clicks are tested in order: the resize border first, then the gradient grips. Anything
    ''' else redraws and falls through to the base handler.
    ''' </summary>
    Public Overrides Function RespondToMouseDown(ByVal sender As Canvas.EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse

      Select Case (e.Button)
        Case MouseButtons.Left

          Dim borders As List(Of EH_BorderComponent) = EH_BorderComponent.CreateBorderComponents(Attributes.BoundingBox, 0, 6, 0, 0)
          For Each border As EH_BorderComponent In borders
            If (border.Region.Contains(e.CanvasLocation)) Then
              m_Size_Border = New EH_ResizeBorderComponent(border)
              ' Records the starting box, the pivot and the click point so that Solve can compute
              ' the new geometry while the mouse moves.
              m_Size_Border.Setup(Attributes.BoundingBox, Attributes.BoundingBox.Location, e.CanvasLocation, New Size(100, 60))
              Return EH_ObjectResponse.Capture
            End If
          Next

          ' Capturing the mouse routes subsequent moves and the release here, so the grip drag can
          ' be continued and finished.
          If (Gradient.MouseDown(Attributes.ContentBox, e.CanvasLocation)) Then
            m_dragging_gradientgrip = True
            EH_InstanceServer.RegenCanvas()
            Return EH_ObjectResponse.Capture
          End If
          EH_InstanceServer.RegenCanvas()

      End Select
      Return MyBase.RespondToMouseDown(sender, e)

    End Function
    Public Overrides Function RespondToMouseMove(ByVal sender As Canvas.EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse

      Select Case (e.Button)
        ' Hovering with no button only updates the cursor. A region whose border index is None is
        ' not a resize edge, so the event is ignored.
        Case MouseButtons.None
          Dim borders As List(Of EH_BorderComponent) = EH_BorderComponent.CreateBorderComponents(Attributes.BoundingBox, 0, 6, 0, 0)
          For Each border As EH_BorderComponent In borders
            If (border.Region.Contains(e.CanvasLocation)) Then
              sender.Cursor = border.Size_Cursor
              If (border.Index = EH_BorderIndex.None) Then : Return EH_ObjectResponse.Ignore : Else : Return EH_ObjectResponse.HandledButNoCaptureRequired
              End If
            End If
          Next
          Return EH_ObjectResponse.Ignore

        Case MouseButtons.Left
          If (m_dragging_gradientgrip) Then
            ' Grip dragging is forwarded to the gradient, which interprets the point relative to
            ' the strip.
            Gradient.MouseMove(Attributes.ContentBox, e.CanvasLocation)
            Return EH_ObjectResponse.Ignore
          End If

          If (Not m_Size_Border Is Nothing) Then

            Dim boundingbox As RectangleF, newpivot As PointF
            m_Size_Border.Solve(e.CanvasLocation, boundingbox, newpivot)
            ' Offsets the pivot by 2 px to cancel the Inflate(2, 2) that layout applies, so the
            ' box does not drift while resizing.
            newpivot += New Size(2, 2)
            Attributes.Pivot = newpivot
            Attributes.BoundingBox = boundingbox

            ' Expiring the layout rebuilds the content box, the parameter slots and the cached UI
            ' box at the new size before the redraw.
            Attributes.ExpireLayout()
            sender.Regen()

            Return EH_ObjectResponse.HandledButNoCaptureRequired

          End If

      End Select
      Return MyBase.RespondToMouseMove(sender, e)
    End Function
    Public Overrides Function RespondToMouseUp(ByVal sender As Canvas.EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse

      ' Ending a resize takes precedence over every other release handling.
      If (Not m_Size_Border Is Nothing) Then
        m_Size_Border = Nothing
        Return EH_ObjectResponse.Release
      End If

      If (e.Button = MouseButtons.Left AndAlso m_dragging_gradientgrip) Then
        Gradient.MouseUp(Attributes.ContentBox, e.CanvasLocation)
        ' Grips are deselected once the drag ends, so no grip stays highlighted after release.
        Gradient.UnselectAllGrips()
        m_dragging_gradientgrip = False
        Return EH_ObjectResponse.Release
      End If

      If (e.Button = MouseButtons.Right) Then
        If (Attributes.ContentBox.Contains(e.CanvasLocation)) Then
          ' A right click inside the strip opens the colour picker for the nearest grip within 10
          ' px. With no grip that close, the base handler runs instead.
          Dim grip As EH_GradientGrip = Gradient.NearestGrip(Attributes.ContentBox, e.CanvasLocation, 10)
          If (Not grip Is Nothing) Then
            Gradient.DisplayGripColourPicker(grip)
            Return EH_ObjectResponse.HandledButNoCaptureRequired
          End If
        End If

      End If

      Return MyBase.RespondToMouseUp(sender, e)
    End Function
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As Canvas.EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse

      ' Double clicks always open the gradient editor and are never passed to the base handler.
      Gradient.DisplayGradientEditor()
      Return EH_ObjectResponse.HandledButNoCaptureRequired

    End Function

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The gradient is written to its own "Gradient" chunk before the base component data.
      Dim gradChunk As GH_IWriter = writer.CreateChunk("Gradient")
      Gradient.Write(gradChunk)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim gradChunk As GH_IReader = reader.FindChunk("Gradient")

      ' A missing chunk is reported as an error but does not stop loading. Clearing the field
      ' makes the getter build and wire a default gradient.
      If gradChunk Is Nothing Then
        reader.AddMessage("Gradient chunk is missing, archive is corrupt", GH_Message_Type.error)
        m_grad = Nothing
        m_grad = Gradient   'Force allocation
        Return MyBase.Read(reader)
      End If

      Gradient.Read(gradChunk)
      Return MyBase.Read(reader)
    End Function

    ''' <summary>
    ''' The state is the gradient alone, serialised as XML inside a loose chunk named "gradient".
    ''' </summary>
    Public Function SaveState() As String Implements IEH_StateAwareObject.SaveState
      Dim chunk As GH_LooseChunk = New GH_LooseChunk("gradient")
      m_grad.Write(chunk)
      Return chunk.Serialize_Xml
    End Function
    Public Sub LoadState(ByVal state As String) Implements IEH_StateAwareObject.LoadState
      Dim chunk As GH_LooseChunk = New GH_LooseChunk("gradient")
      ' If the XML cannot be parsed, the current gradient is left untouched and the solution is
      ' not expired.
      If Not chunk.Deserialize_Xml(state) Then : Return : End If
      m_grad.Read(chunk)
      ExpireSolution(False)
    End Sub

  End Class

End Namespace
