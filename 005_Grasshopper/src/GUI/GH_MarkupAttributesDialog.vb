' Lets the user edit a markup's line width, dash pattern and colour from one strip of painted
' areas, and then accept or cancel the edit. ReadAttributes loads an object's properties into both
' OriginalProperties and ModifiedProperties. The slider, dash menu and colour picker change only
' ModifiedProperties and raise AttributesChanged each time, so a listener can preview with
' WriteAttributes and restore with UndoAttributes. Each area is computed from the panel's client
' rectangle by the region properties, which mouse handling, hover tracking and painting all share.
' Mouse-down starts a window drag, a slider drag, a menu or a result, and mouse-move and mouse-up
' carry on and end those drags.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.Base

Namespace Grasshopper.GUI
  Public Class GH_MarkupAttributesDialog
    Inherits Form

    ''' <summary>
    ''' Defines the slider dimensions, colour, dash and ok/cancel buttons.
    ''' </summary>
    Private Enum AreaCode
      None
      Grip
      Slider
      Dash
      Colour
      Accept
      Cancel
    End Enum

    ''' <summary>
    ''' Shared, so the icons are loaded once for the type rather than once per dialog.
    ''' </summary>
    Private Shared ReadOnly CancelIcon As Drawing.Bitmap = My.Resources.Res_SignalIcons.Error_24x24
    Private Shared ReadOnly AcceptIcon As Drawing.Bitmap = My.Resources.Res_SignalIcons.OK_24x24

    ''' <summary>
    ''' Occurs when the end user has changed any number of attributes.
    ''' </summary>
    Public Event AttributesChanged(ByVal sender As GH_MarkupAttributesDialog)
    ''' <summary>
    ''' Occurs when the end user has clicked the "Accepted" button.
    ''' </summary>
    Public Event AttributesAccepted(ByVal sender As GH_MarkupAttributesDialog)
    ''' <summary>
    ''' Occurs when the end user has clicked the "Denied" button.
    ''' </summary>
    Public Event AttributesDenied(ByVal sender As GH_MarkupAttributesDialog)

    ''' <summary>
    ''' Starts both property sets at the defaults, so the dialog has valid values even before
    ''' ReadAttributes is called.
    ''' </summary>
    Public Sub New()
      Dim props As GH_MarkupProperties
      props = New GH_MarkupProperties()
      props.SetDefault()

      Me.OriginalProperties = props
      Me.ModifiedProperties = props

      ' The slider is set up before its ValueChanged handler is attached, so these initial values
      ' do not reach ModifiedProperties or raise AttributesChanged.
      _slider = New GH_SliderBase()
      _slider.Minimum = 1D
      _slider.Maximum = 30D
      _slider.Value = 3D
      _slider.DecimalPlaces = 0
      _slider.Type = GH_SliderAccuracy.Integer

      AddHandler _slider.ValueChanged, AddressOf Me.SliderValueChanged

      InitializeComponent()
    End Sub

    Private Sub GH_MarkupAttributesDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      ' The strip is 450 by 24 units, scaled through UiAdjust; the region properties lay out all
      ' areas inside this height.
      Me.SetClientSizeCore(Global_Proc.UiAdjust(450), Global_Proc.UiAdjust(24))
    End Sub
    Private Sub GH_MarkupAttributes_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
      Call Plugin.GH_PluginUtil.BringRhinoToTop()
    End Sub
    Private Sub OnAttributesChanged()
      RaiseEvent AttributesChanged(Me)
    End Sub


    ''' <summary>
    ''' The area under the cursor; painting reads it to highlight the grip, Accept and Cancel.
    ''' </summary>
    Private _area As AreaCode = AreaCode.None
    Private _dragWindow As Boolean = False
    Private _dragSlider As Boolean = False
    ''' <summary>
    ''' The cursor's position relative to the window's top-left corner at the start of a grip drag.
    ''' </summary>
    Private _windowOffset As Drawing.Point = Drawing.Point.Empty

    Private ReadOnly _slider As GH_SliderBase

    Public Property OriginalProperties As GH_MarkupProperties
    Public Property ModifiedProperties As GH_MarkupProperties

    ''' <summary>
    ''' Both sets get the same value, so OriginalProperties keeps what the object had when it was
    ''' read. If setting the slider value raises ValueChanged, SliderValueChanged writes that width
    ''' back and raises AttributesChanged.
    ''' </summary>
    Public Sub ReadAttributes(ByVal iAtt As GH_MarkupAttributes)
      Me.OriginalProperties = iAtt.Properties
      Me.ModifiedProperties = iAtt.Properties

      _slider.Value = Convert.ToInt32(Me.ModifiedProperties.Width)

      Panel.Invalidate()
    End Sub
    Public Sub WriteAttributes(ByVal iAtt As GH_MarkupAttributes)
      iAtt.Properties = Me.ModifiedProperties
      Panel.Invalidate()
    End Sub
    Public Sub UndoAttributes(ByVal iAtt As GH_MarkupAttributes)
      iAtt.Properties = Me.OriginalProperties
      Panel.Invalidate()
    End Sub

    ''' <summary>
    ''' The other regions are laid out leftward from CancelRegion, and WidthRegion takes whatever is
    ''' left between the grip and DashRegion. With a 450 by 24 panel and a grip width of 16: Cancel
    ''' 426–450, Accept 402–426, Colour 354–402, Dash 258–354, Width 16–258.
    ''' </summary>
    Public ReadOnly Property GripRegion As Drawing.Rectangle
      Get
        Dim r As Drawing.Rectangle = Me.Panel.ClientRectangle
        r.Width = Global_Proc.UiAdjust(16)
        Return r
      End Get
    End Property
    Public ReadOnly Property WidthRegion As Drawing.Rectangle
      Get
        Dim r As Drawing.Rectangle = Me.GripRegion
        Dim x As Drawing.Rectangle = Me.DashRegion

        r.X = r.Right
        r.Width = x.X - r.X

        Return r
      End Get
    End Property
    Public ReadOnly Property DashRegion As Drawing.Rectangle
      Get
        Dim r As Drawing.Rectangle = Me.ColourRegion
        ' ColourRegion's width is twice the height, so the dash area is four heights wide and ends
        ' where the colour area starts.
        r.X -= (r.Width * 2)
        r.Width = (r.Width * 2)
        Return r
      End Get
    End Property
    Public ReadOnly Property ColourRegion As Drawing.Rectangle
      Get
        Dim r As Drawing.Rectangle = Me.CancelRegion
        ' Moving back three square widths and keeping two puts the colour area right next to the
        ' left side of AcceptRegion.
        r.X -= (r.Width * 3)
        r.Width = (r.Width * 2)
        Return r
      End Get
    End Property
    Public ReadOnly Property AcceptRegion As Drawing.Rectangle
      Get
        Dim r As Drawing.Rectangle = Me.CancelRegion
        r.X -= r.Width
        Return r
      End Get
    End Property
    Public ReadOnly Property CancelRegion As Drawing.Rectangle
      Get
        Dim r As Drawing.Rectangle = Me.Panel.ClientRectangle
        ' A square as tall as the panel, at its right edge.
        r.X = r.Right - r.Height
        r.Width = r.Height
        Return r
      End Get
    End Property

    Private Sub FormKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
      Select Case e.KeyCode
        ' The event is raised before DialogResult is set, so listeners run while the dialog is
        ' still open; setting DialogResult then closes a modally shown form.
        Case Keys.Escape, Keys.Cancel
          RaiseEvent AttributesDenied(Me)
          Me.DialogResult = Windows.Forms.DialogResult.Cancel

        Case Keys.Return
          RaiseEvent AttributesAccepted(Me)
          Me.DialogResult = Windows.Forms.DialogResult.OK

        Case Else
      End Select
    End Sub
    Private Sub Panel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Panel.MouseDown
      If (Me.GripRegion.Contains(e.Location)) Then

        '' The user wants to move the dialog around.
        '' Adjust the window offset so we don't have to bother about the actual mouse location.
        If (e.Button = System.Windows.Forms.MouseButtons.Left) Then
          Me.Activate()
          _dragWindow = True
          ' Example: window at (100,200) and cursor at (110,205) give an offset of (10,5); the
          ' cursor later at (150,240) moves the window to (140,235), so the grabbed point stays
          ' under the cursor.
          _windowOffset.X = System.Windows.Forms.Cursor.Position.X - Me.DesktopLocation.X
          _windowOffset.Y = System.Windows.Forms.Cursor.Position.Y - Me.DesktopLocation.Y
        End If
      Else
        If (e.Button = System.Windows.Forms.MouseButtons.Left) Then
          If (Me.AcceptRegion.Contains(e.Location)) Then
            RaiseEvent AttributesAccepted(Me)
            Me.DialogResult = Windows.Forms.DialogResult.OK
          End If
        End If
        If (e.Button = System.Windows.Forms.MouseButtons.Left) Then
          If (Me.CancelRegion.Contains(e.Location)) Then
            RaiseEvent AttributesDenied(Me)
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
          End If
        End If
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
          If (Me.WidthRegion.Contains(e.Location)) Then
            ' _dragSlider is set only when the slider accepts the press, so later moves go to it
            ' only then.
            If (_slider.MouseDown(e, e.Location)) Then
              _dragSlider = True
            End If
          End If
        End If
        ' Unlike the checks above, these menus open for any mouse button.
        If Me.ColourRegion.Contains(e.Location) Then
          Dim menu As New ToolStripDropDown
          ' Disposal is posted with BeginInvoke so it runs after the Closed event has returned,
          ' not inside the menu's own event.
          AddHandler menu.Closed, Sub(s, a) Me.BeginInvoke(New MethodInvoker(AddressOf menu.Dispose))
          Dim picker As GH_ColourPicker

          picker = GH_DocumentObject.Menu_AppendColourPicker(menu, Me.ModifiedProperties.Colour, AddressOf PickerColourChanged)
          picker.AllowNumericInput = False
          picker.BackColor = Drawing.SystemColors.Window

          menu.Show(System.Windows.Forms.Cursor.Position)
        ElseIf Me.DashRegion.Contains(e.Location) Then
          Dim menu As New ToolStripDropDown
          AddHandler menu.Closed, Sub(s, a) Me.BeginInvoke(New MethodInvoker(AddressOf menu.Dispose))
          ' The last argument ticks the entry that matches the current pattern.
          GH_DocumentObject.Menu_AppendItem(menu, "Solid", AddressOf SolidClicked, True, (Me.ModifiedProperties.Pattern = GH_MarkupDashPattern.Solid))
          GH_DocumentObject.Menu_AppendItem(menu, "Dotted", AddressOf DottedClicked, True, (Me.ModifiedProperties.Pattern = GH_MarkupDashPattern.Dot))
          GH_DocumentObject.Menu_AppendItem(menu, "Dashed", AddressOf DashedClicked, True, (Me.ModifiedProperties.Pattern = GH_MarkupDashPattern.Dash))
          GH_DocumentObject.Menu_AppendItem(menu, "Dash Dotted", AddressOf DashDotClicked, True, (Me.ModifiedProperties.Pattern = GH_MarkupDashPattern.DashDot))
          GH_DocumentObject.Menu_AppendItem(menu, "Double Dashed", AddressOf DoubleDashClicked, True, (Me.ModifiedProperties.Pattern = GH_MarkupDashPattern.DoubleDash))
          menu.Show(System.Windows.Forms.Cursor.Position)
        End If
      End If
    End Sub
    Private Sub SolidClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
      Me.SetPattern(GH_MarkupDashPattern.Solid)
    End Sub
    Private Sub DashedClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
      Me.SetPattern(GH_MarkupDashPattern.Dash)
    End Sub
    Private Sub DottedClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
      Me.SetPattern(GH_MarkupDashPattern.Dot)
    End Sub
    Private Sub DashDotClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
      Me.SetPattern(GH_MarkupDashPattern.DashDot)
    End Sub
    Private Sub DoubleDashClicked(ByVal sender As Object, ByVal e As System.EventArgs)
      Me.SetPattern(GH_MarkupDashPattern.DoubleDash)
    End Sub
    Private Sub SetPattern(ByVal pattern As GH_MarkupDashPattern)
      ' Reads the current set, changes only the pattern and assigns the set back; the slider and
      ' colour handlers follow the same pattern for their members.
      Dim props As GH_MarkupProperties = Me.ModifiedProperties
      props.Pattern = pattern
      Me.ModifiedProperties = props
      Panel.Invalidate()
      Me.OnAttributesChanged()
    End Sub

    Private Sub Panel_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Panel.MouseMove
      ' During a slider drag, hover resolution is skipped and the area is held at Slider, even if
      ' the cursor leaves the width region.
      If (_dragSlider) Then
        _area = AreaCode.Slider
        _slider.MouseMove(e, e.Location)
      Else
        Me.ResolveMouseOver(e.Location)
        If e.Button = Windows.Forms.MouseButtons.Left AndAlso _dragWindow Then
          ' Uses screen cursor coordinates minus the stored offset, as explained in
          ' Panel_MouseDown.
          Me.SetDesktopLocation(Windows.Forms.Cursor.Position.X - _windowOffset.X, Windows.Forms.Cursor.Position.Y - _windowOffset.Y)
        End If
      End If
    End Sub
    Private Sub Panel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Panel.MouseUp
      If (_dragSlider) Then
        _slider.MouseUp(e, e.Location)
      End If
      ' Resets every drag state on any button release, so a missed release cannot leave a drag
      ' running.
      _dragSlider = False
      _dragWindow = False
      _windowOffset = Drawing.Point.Empty
    End Sub
    Private Sub Panel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Panel.MouseLeave
      ' Clears the hover highlight when the cursor leaves the panel.
      _area = AreaCode.None
      Panel.Invalidate()
    End Sub

    ''' <summary>
    ''' Sets _area to the region under the point and repaints only when that area changes, so
    ''' ordinary mouse moves do not redraw the strip each time. The regions do not overlap, so the
    ''' order of the checks does not change the result.
    ''' </summary>
    Private Sub ResolveMouseOver(ByVal point As Drawing.Point)
      If (Me.GripRegion.Contains(point)) Then
        If (_area <> AreaCode.Grip) Then
          _area = AreaCode.Grip
          Me.Panel.Invalidate()
        End If
      ElseIf (Me.WidthRegion.Contains(point)) Then
        If (_area <> AreaCode.Slider) Then
          _area = AreaCode.Slider
          Me.Panel.Invalidate()
        End If
      ElseIf (Me.DashRegion.Contains(point)) Then
        If (_area <> AreaCode.Dash) Then
          _area = AreaCode.Dash
          Me.Panel.Invalidate()
        End If
      ElseIf (Me.ColourRegion.Contains(point)) Then
        If (_area <> AreaCode.Colour) Then
          _area = AreaCode.Colour
          Me.Panel.Invalidate()
        End If
      ElseIf (Me.AcceptRegion.Contains(point)) Then
        If (_area <> AreaCode.Accept) Then
          _area = AreaCode.Accept
          Me.Panel.Invalidate()
        End If
      ElseIf (Me.CancelRegion.Contains(point)) Then
        If (_area <> AreaCode.Cancel) Then
          _area = AreaCode.Cancel
          Me.Panel.Invalidate()
        End If
      Else
        If (_area <> AreaCode.None) Then
          _area = AreaCode.None
          Me.Panel.Invalidate()
        End If
      End If
    End Sub

    Private Sub SliderValueChanged(ByVal sender As Object, ByVal e As GH_SliderEventArgs)
      Dim props As GH_MarkupProperties = Me.ModifiedProperties
      ' The slider works in whole numbers from 1 to 30, and the value is converted to an integer
      ' before it is stored as the width.
      props.Width = Convert.ToInt32(e.Value)
      Me.ModifiedProperties = props
      Me.OnAttributesChanged()
    End Sub

    Private Sub PickerColourChanged(ByVal sender As GH_ColourPicker, ByVal e As GH_ColourPickerEventArgs)
      Dim props As GH_MarkupProperties = Me.ModifiedProperties
      props.Colour = e.Colour
      Me.ModifiedProperties = props
      Me.OnAttributesChanged()
    End Sub

    Private Sub Panel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Panel.Paint
      '' Paint the grip
      If (_area = AreaCode.Grip) Then
        e.Graphics.FillRectangle(Drawing.SystemBrushes.ActiveCaption, Me.GripRegion)
      Else
        e.Graphics.FillRectangle(Drawing.SystemBrushes.InactiveCaption, Me.GripRegion)
      End If

      Dim widthArea As Drawing.Rectangle = Me.WidthRegion
      ' The slider bounds are reassigned on every paint, so the slider always follows the current
      ' layout.
      _slider.Bounds = widthArea
      _slider.Render(e.Graphics)

      Dim dashArea As Drawing.Rectangle = Me.DashRegion
      e.Graphics.FillRectangle(Drawing.Brushes.Black, dashArea)
      ' Previews the pattern as a white line three units thick on black, inset six units from each
      ' end of the dash area.
      Dim dashPen As Drawing.Pen = New Drawing.Pen(Drawing.Color.White, CType(Global_Proc.UiAdjust(3), Single))
      GH_MarkupAttributes.AssignDashProperties(dashPen, Me.ModifiedProperties.Pattern, 1.0F)
      Dim cx0 As Int32 = dashArea.X + Global_Proc.UiAdjust(6)
      Dim cx1 As Int32 = dashArea.Right - Global_Proc.UiAdjust(6)
      ' Vertical centre; for Y 0 and Height 24 this gives 12. Convert.ToInt32 rounds a .5 value to
      ' the nearest even number.
      Dim cy As Int32 = dashArea.Y + Convert.ToInt32(dashArea.Height / 2.0R)
      e.Graphics.DrawLine(dashPen, cx0, cy, cx1, cy)
      dashPen.Dispose()

      '' Paint the colour
      GH_GraphicsUtil.RenderColourIcon(e.Graphics, Me.ColourRegion, Me.ModifiedProperties.Colour, 1.0F)

      If (_area = AreaCode.Accept) Then
        Dim ok As Drawing.Rectangle = Me.AcceptRegion
        ' The highlight box is drawn only while hovered, from a rectangle one pixel smaller in
        ' each dimension; the icon is then always drawn on top of it.
        ok.Width -= 1
        ok.Height -= 1
        GH_GraphicsUtil.RenderHighlightBox(e.Graphics, ok, Global_Proc.UiAdjust(2))
      End If
      GH_GraphicsUtil.RenderIcon(e.Graphics, Me.AcceptRegion, AcceptIcon)

      If (_area = AreaCode.Cancel) Then
        Dim err As Drawing.Rectangle = Me.CancelRegion
        err.Width -= 1
        err.Height -= 1
        GH_GraphicsUtil.RenderHighlightBox(e.Graphics, err, Global_Proc.UiAdjust(2))
      End If
      GH_GraphicsUtil.RenderIcon(e.Graphics, Me.CancelRegion, CancelIcon)
    End Sub
  End Class
End Namespace
