' Draws a geometry pipeline object on the canvas as a four-row capsule (title, layer filter, name
' filter, and a row of four type toggle icons) and handles its tooltips and double-clicks. Layout
' fixes Bounds and the four row rectangles. The tag, field and type-slot properties are derived
' from those rows, so SetupTooltip, RespondToMouseDoubleClick and Render all hit-test and draw
' against the same geometry, and Layout must run before any of them. A double-click on a text
' field opens a nested input box that writes the filter back to the owner, records undo and
' expires the solution. A double-click on a type icon toggles that bit of the owner's type filter.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Special

  Public Class GH_GeometryPipelineAttributes
    Inherits GH_Attributes(Of GH_GeometryPipeline)

    ''' <summary>
    ''' Shared on/off icon pairs, one pair per filterable type, loaded once for all instances;
    ''' Render picks the on or off icon by testing the matching bit of the owner's TypeFilter.
    ''' </summary>
    Private Shared m_iconPointOn As System.Drawing.Bitmap = My.Resources.Res_GUI.Filter_Point_20x20
    Private Shared m_iconPointOff As System.Drawing.Bitmap = My.Resources.Res_GUI.Filter_PointInactive_20x20
    Private Shared m_iconCurveOn As System.Drawing.Bitmap = My.Resources.Res_GUI.Filter_Curve_20x20
    Private Shared m_iconCurveOff As System.Drawing.Bitmap = My.Resources.Res_GUI.Filter_CurveInactive_20x20
    Private Shared m_iconBrepOn As System.Drawing.Bitmap = My.Resources.Res_GUI.Filter_Brep_20x20
    Private Shared m_iconBrepOff As System.Drawing.Bitmap = My.Resources.Res_GUI.Filter_BrepInactive_20x20
    Private Shared m_iconMeshOn As System.Drawing.Bitmap = My.Resources.Res_GUI.Filter_Mesh_20x20
    Private Shared m_iconMeshOff As System.Drawing.Bitmap = My.Resources.Res_GUI.Filter_MeshInactive_20x20

    Public Sub New(ByVal owner As GH_GeometryPipeline)
      MyBase.New(owner)
    End Sub

    ''' <summary>
    ''' The object only produces data, so Render gives the capsule an output grip and no input grip.
    ''' </summary>
    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides Sub ExpireLayout()
      MyBase.ExpireLayout()
    End Sub

    ''' <summary>
    ''' Width in pixels of the left label column holding "Layer:", "Name:" and "Type:"; it is also
    ''' the offset at which the filter text fields start.
    ''' </summary>
    Private Const TagWidth As Integer = 50

    ''' <summary>
    ''' Width is the largest of the nickname width, each filter text width plus the label column,
    ''' and 146, plus 10 padding; height is fixed at 80. For example, a short nickname, a layer
    ''' filter 40 wide (40+50=90) and an empty name filter (0+50=50) give max(90, 146) = 146, so the
    ''' width is 156.
    ''' </summary>
    Protected Overrides Sub Layout()

      Dim mw As Integer = TagWidth

      mw = Math.Max(mw, GH_FontServer.StringWidth(Owner.NickName, GH_FontServer.Standard))
      mw = Math.Max(mw, GH_FontServer.StringWidth(Owner.LayerFilter, GH_FontServer.StandardItalic) + TagWidth)
      mw = Math.Max(mw, GH_FontServer.StringWidth(Owner.NameFilter, GH_FontServer.StandardItalic) + TagWidth)
      ' The 146 floor keeps the type row wide enough: its slots start 53 in and four 24-wide slots
      ' end at 149, inside the 156 minimum width.
      mw = Math.Max(mw, 146)

      mw = mw + 10

      Bounds = New RectangleF(Pivot, New Size(mw, 80))

      ' Each row is Height/4 = 20 high and starts at the previous row's Bottom, so the four rows
      ' tile Bounds exactly.
      m_titleRegion = New RectangleF(Bounds.X, Bounds.Y, Bounds.Width, CType(Bounds.Height / 4, Integer))
      m_layerRegion = New RectangleF(Bounds.X, m_titleRegion.Bottom, Bounds.Width, CType(Bounds.Height / 4, Integer))
      m_nameRegion = New RectangleF(Bounds.X, m_layerRegion.Bottom, Bounds.Width, CType(Bounds.Height / 4, Integer))
      m_typeRegion = New RectangleF(Bounds.X, m_nameRegion.Bottom, Bounds.Width, CType(Bounds.Height / 4, Integer))
    End Sub

    Private m_titleRegion As RectangleF
    Private m_layerRegion As RectangleF
    Private m_nameRegion As RectangleF
    Private m_typeRegion As RectangleF
    ''' <summary>
    ''' Left TagWidth part of the layer row; Render draws the label right-aligned inside it so it
    ''' sits next to the field.
    ''' </summary>
    Private ReadOnly Property LayerRegionTag() As RectangleF
      Get
        Dim rc As RectangleF = m_layerRegion
        rc.Width = TagWidth
        Return rc
      End Get
    End Property
    ''' <summary>
    ''' Rest of the layer row after the label column, shrunk 3 pixels on each side. With width 156
    ''' the row's X+50 and width 106 become X+53 and width 100. The input box is also placed here.
    ''' </summary>
    Private ReadOnly Property LayerRegionField() As RectangleF
      Get
        Dim rc As RectangleF = m_layerRegion
        rc.X += TagWidth
        rc.Width -= TagWidth
        rc.Inflate(-3, 0)
        Return rc
      End Get
    End Property
    ''' <summary>
    ''' Label column of the name row, built the same way as LayerRegionTag.
    ''' </summary>
    Private ReadOnly Property NameRegionTag() As RectangleF
      Get
        Dim rc As RectangleF = m_nameRegion
        rc.Width = TagWidth
        Return rc
      End Get
    End Property
    ''' <summary>
    ''' Field part of the name row, built like LayerRegionField; it is used for hit-testing, drawing
    ''' and placing the input box.
    ''' </summary>
    Private ReadOnly Property NameRegionField() As RectangleF
      Get
        Dim rc As RectangleF = m_nameRegion
        rc.X += TagWidth
        rc.Width -= TagWidth
        rc.Inflate(-3, 0)
        Return rc
      End Get
    End Property

    ''' <summary>
    ''' Label column of the type row, where "Type:" is drawn.
    ''' </summary>
    Private ReadOnly Property TypeRegionTag() As RectangleF
      Get
        Dim rc As RectangleF = m_typeRegion
        rc.Width = TagWidth
        Return rc
      End Get
    End Property

    ''' <summary>
    ''' Returns a 24-wide slot in the type row, starting 53 in to line up with the text fields, then
    ''' shifted by the type's index: Point 0, Curve 1, Brep 2, Mesh 3. For Brep the slot spans X+101
    ''' to X+125. Any other type matches no case and gets the Point slot.
    ''' </summary>
    Private ReadOnly Property TypeRegionField(ByVal type As Rhino.DocObjects.ObjectType) As RectangleF
      Get
        Dim rc As RectangleF = m_typeRegion
        rc.X += 53
        rc.Width = 24

        Select Case type
          Case Rhino.DocObjects.ObjectType.Point
            rc.X += 0 * rc.Width
          Case Rhino.DocObjects.ObjectType.Curve
            rc.X += 1 * rc.Width
          Case Rhino.DocObjects.ObjectType.Brep
            rc.X += 2 * rc.Width
          Case Rhino.DocObjects.ObjectType.Mesh
            rc.X += 3 * rc.Width
        End Select

        Return rc
      End Get
    End Property

    ''' <summary>
    ''' Checks the regions in the same order as the double-click handler, so each tooltip describes
    ''' what a double-click at that point does. Points outside all fields fall back to the base
    ''' tooltip.
    ''' </summary>
    Public Overrides Sub SetupTooltip(ByVal point As PointF, ByVal e As GH_TooltipDisplayEventArgs)

      e.Title = "Geometry Pipeline"
      e.Icon = Owner.Icon_24x24

      If LayerRegionField.Contains(point) Then

        e.Text = "Double click to change the layer filter"
        ' The wildcard description is the same text for the layer and name filters.
        e.Description = "Filter is case-sensitive." & Environment.NewLine & _
          "The following wildcards are allowed:" & Environment.NewLine & _
          "? (any single character)" & Environment.NewLine & _
          "* (zero or more characters)" & Environment.NewLine & _
          "# (any single digit [0-9])" & Environment.NewLine & _
          "[chars] (any single character in chars)" & Environment.NewLine & _
          "[!chars] (any single character not in chars)"

      ElseIf NameRegionField.Contains(point) Then

        e.Text = "Double click to change the name filter"
        e.Description = "Filter is case-sensitive." & Environment.NewLine & _
          "The following wildcards are allowed:" & Environment.NewLine & _
          "? (any single character)" & Environment.NewLine & _
          "* (zero or more characters)" & Environment.NewLine & _
          "# (any single digit [0-9])" & Environment.NewLine & _
          "[chars] (any single character in chars)" & Environment.NewLine & _
          "[!chars] (any single character not in chars)"

      ElseIf TypeRegionField(Rhino.DocObjects.ObjectType.Point).Contains(point) Then

        e.Text = "Double click to toggle the point-type filter"

      ElseIf TypeRegionField(Rhino.DocObjects.ObjectType.Curve).Contains(point) Then

        e.Text = "Double click to toggle the curve-type filter"

      ElseIf TypeRegionField(Rhino.DocObjects.ObjectType.Brep).Contains(point) Then

        e.Text = "Double click to toggle the brep-type filter"

      ElseIf TypeRegionField(Rhino.DocObjects.ObjectType.Mesh).Contains(point) Then

        e.Text = "Double click to toggle the mesh-type filter"

      Else
        MyBase.SetupTooltip(point, e)
        Return
      End If

    End Sub
    ''' <summary>
    ''' Below zoom 0.6 the fields are too small to target, so every double-click goes to the base
    ''' handler.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

      If sender.Viewport.Zoom >= 0.6 Then

        If LayerRegionField.Contains(e.CanvasLocation) Then

          Dim inputbox As New LayerInputBox(Me)
          ' The current filter is the editor's starting text, and the canvas-to-control transform
          ' places the editor over the field in control coordinates.
          inputbox.ShowTextInputBox(sender, Owner.LayerFilter, True, True, sender.Viewport.XFormMatrix(GH_Viewport.GH_DisplayMatrix.CanvasToControl))

          Return GH_ObjectResponse.Handled

        ElseIf NameRegionField.Contains(e.CanvasLocation) Then

          Dim inputbox As New NameInputBox(Me)
          inputbox.ShowTextInputBox(sender, Owner.NameFilter, True, True, sender.Viewport.XFormMatrix(GH_Viewport.GH_DisplayMatrix.CanvasToControl))

          Return GH_ObjectResponse.Handled

        ElseIf TypeRegionField(Rhino.DocObjects.ObjectType.Point).Contains(e.CanvasLocation) Then

          ' Only the owner's filter bit changes here; the icon switches between on and off at the
          ' next render.
          Owner.ToggleTypeFilter(Rhino.DocObjects.ObjectType.Point)
          Return GH_ObjectResponse.Handled

        ElseIf TypeRegionField(Rhino.DocObjects.ObjectType.Curve).Contains(e.CanvasLocation) Then

          Owner.ToggleTypeFilter(Rhino.DocObjects.ObjectType.Curve)
          Return GH_ObjectResponse.Handled

        ElseIf TypeRegionField(Rhino.DocObjects.ObjectType.Brep).Contains(e.CanvasLocation) Then

          Owner.ToggleTypeFilter(Rhino.DocObjects.ObjectType.Brep)
          Return GH_ObjectResponse.Handled

        ElseIf TypeRegionField(Rhino.DocObjects.ObjectType.Mesh).Contains(e.CanvasLocation) Then

          Owner.ToggleTypeFilter(Rhino.DocObjects.ObjectType.Mesh)
          Return GH_ObjectResponse.Handled

        End If

      End If

      Return MyBase.RespondToMouseDoubleClick(sender, e)
    End Function

    ''' <summary>
    ''' Only the Objects channel gets custom drawing; every other channel is left to the base
    ''' renderer.
    ''' </summary>
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)

      If channel = GH_CanvasChannel.Objects Then

        Dim capsulePalette As GH_Palette = GH_CapsuleRenderEngine.GetImpliedPalette(Owner)
        ' A Normal palette becomes Hidden when the owner cannot preview, so the capsule looks like
        ' other objects without preview.
        If capsulePalette = GH_Palette.Normal AndAlso Not Owner.IsPreviewCapable Then capsulePalette = GH_Palette.Hidden

        Dim capsule As GH_Capsule

        capsule = GH_Capsule.CreateCapsule(Bounds, capsulePalette)
        ' The capsule gets an output grip at the base attributes' OutputGrip height but no input
        ' grip, matching HasInputGrip.
        capsule.AddOutputGrip(OutputGrip.Y)
        capsule.SetJaggedEdges(True, False)
        capsule.Render(graphics, Selected, Owner.Locked, Owner.Hidden)

        ' Below zoom 0.5 only the bare capsule is drawn; text and icons are skipped.
        If canvas.Viewport.Zoom >= 0.5 Then

          ' Crisp text is used only at exactly 1:1 zoom; every other zoom uses smoothed text.
          If canvas.Viewport.Zoom = 1.0 Then
            graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
          Else
            graphics.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText
          End If

          Dim textColour As Color = GH_CapsuleRenderEngine.GetImpliedStyle(capsule.Palette, Selected, Owner.Locked, Owner.Hidden).Text
          ' The text colour fades with zoom, using 0.5 and 0.8 as the fade bounds, so labels do
          ' not pop in at the 0.5 cutoff.
          textColour = GH_GraphicsUtil.FadeColour(0.5, 0.8, canvas.Viewport.Zoom, textColour)

          Dim textBrush As New SolidBrush(textColour)

          graphics.DrawString(Owner.NickName, GH_FontServer.StandardAdjusted, textBrush, m_titleRegion, GH_TextRenderingConstants.CenterCenter)
          GH_GraphicsUtil.EtchFadingHorizontal(graphics, m_titleRegion.X, m_titleRegion.Right, m_titleRegion.Bottom, 200, 35)

          graphics.DrawString("Layer:", GH_FontServer.StandardAdjusted, textBrush, LayerRegionTag, GH_TextRenderingConstants.FarCenter)
          graphics.DrawString("Name:", GH_FontServer.StandardAdjusted, textBrush, NameRegionTag, GH_TextRenderingConstants.FarCenter)
          graphics.DrawString("Type:", GH_FontServer.StandardAdjusted, textBrush, TypeRegionTag, GH_TextRenderingConstants.FarCenter)

          graphics.DrawString(Owner.LayerFilter, GH_FontServer.StandardAdjusted, textBrush, LayerRegionField, GH_TextRenderingConstants.NearCenter)
          graphics.DrawString(Owner.NameFilter, GH_FontServer.StandardAdjusted, textBrush, NameRegionField, GH_TextRenderingConstants.NearCenter)
          ' The brush is released once the last string is drawn, because the icons below do not
          ' need it.
          textBrush.Dispose()

          ' Each type is shown as on only when its bit is set in the combined TypeFilter flags.
          If (Owner.TypeFilter And Rhino.DocObjects.ObjectType.Point) = Rhino.DocObjects.ObjectType.Point Then
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Point), m_iconPointOn)
          Else
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Point), m_iconPointOff)
          End If

          If (Owner.TypeFilter And Rhino.DocObjects.ObjectType.Curve) = Rhino.DocObjects.ObjectType.Curve Then
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Curve), m_iconCurveOn)
          Else
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Curve), m_iconCurveOff)
          End If

          If (Owner.TypeFilter And Rhino.DocObjects.ObjectType.Brep) = Rhino.DocObjects.ObjectType.Brep Then
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Brep), m_iconBrepOn)
          Else
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Brep), m_iconBrepOff)
          End If

          If (Owner.TypeFilter And Rhino.DocObjects.ObjectType.Mesh) = Rhino.DocObjects.ObjectType.Mesh Then
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Mesh), m_iconMeshOn)
          Else
            GH_GraphicsUtil.RenderIcon(graphics, TypeRegionField(Rhino.DocObjects.ObjectType.Mesh), m_iconMeshOff)
          End If

        End If

        ' Disposed on both zoom branches, after all drawing that uses it.
        capsule.Dispose()

      Else

        MyBase.Render(canvas, graphics, channel)

      End If

    End Sub


    ''' <summary>
    ''' Text editor for the layer filter. It keeps the attributes object to reach the owner and
    ''' snaps its bounds to the integer rectangle of the field so it covers the drawn text.
    ''' </summary>
    Private Class LayerInputBox
      Inherits GH_TextBoxInputBase

      Private m_att As GH_GeometryPipelineAttributes
      Public Sub New(ByVal owner As GH_GeometryPipelineAttributes)
        m_att = owner
        Bounds = GH_Convert.ToRectangle(owner.LayerRegionField)
        Font = GH_FontServer.ConsoleAdjusted
      End Sub

      Protected Overrides Sub HandleTextInputAccepted(ByVal text As String)
        ' Unchanged text is ignored, so an edit that changes nothing adds no undo record and
        ' causes no recompute.
        If m_att.Owner.LayerFilter <> text Then
          ' The undo record is taken before the assignment so undo restores the old filter, and
          ' the solution is then expired so the new filter is used.
          m_att.Owner.RecordUndoEvent("Layer Filter")
          m_att.Owner.LayerFilter = text
          m_att.Owner.ExpireSolution(True)
        End If
      End Sub
    End Class

    ''' <summary>
    ''' Text editor for the name filter; it mirrors LayerInputBox but reads and writes NameFilter.
    ''' </summary>
    Private Class NameInputBox
      Inherits GH_TextBoxInputBase

      Private m_att As GH_GeometryPipelineAttributes
      Public Sub New(ByVal owner As GH_GeometryPipelineAttributes)
        m_att = owner
        Bounds = GH_Convert.ToRectangle(owner.NameRegionField)
        Font = GH_FontServer.ConsoleAdjusted
      End Sub

      Protected Overrides Sub HandleTextInputAccepted(ByVal text As String)
        ' The same change check, undo-before-assign order and solution expiry as the layer filter
        ' editor.
        If m_att.Owner.NameFilter <> text Then
          m_att.Owner.RecordUndoEvent("Name Filter")
          m_att.Owner.NameFilter = text
          m_att.Owner.ExpireSolution(True)
        End If
      End Sub
    End Class


  End Class

End Namespace
