' A floating form that shows the volatile data and data-tree layout of one parameter picked on a
' canvas, as two HTML views. Setting Canvas hooks the canvas events and derives Document, Document
' hooks SolutionEnd, and Parameter hooks the parameter's change and expiry events and rebuilds
' both views through UpdateUI. A parameter is picked either by click-dragging from the toolbar
' target button onto the canvas, tracked through CurrentMouseMode, or, with AutoUpdateOnPick on,
' by any mouse-down on a canvas object. Expiry only raises a flag, so the HTML is rebuilt when the
' next solution ends. While a parameter is loaded, the canvas post-paint event draws a marker
' joining the toolbar button to the parameter.
Imports GH_IO.Serialization
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports Rhino.UI

Imports Grasshopper
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Linq
Imports System.ComponentModel
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.GUI
Public Class GH_ParamViewerForm

#Region " Private Enumerations "

  ''' <summary>
  ''' Defines the different mouse modes for toolbar actions.
  ''' </summary>
  Private Enum MouseMode
    ''' <summary>
    ''' No toolbar button is hovered and no drag is running.
    ''' </summary>
    None
    ''' <summary>
    ''' The pointer is over the auto-update toggle button.
    ''' </summary>
    UpdateButton
    ''' <summary>
    ''' The pointer is over the target button with no mouse button held.
    ''' </summary>
    OverTarget
    ''' <summary>
    ''' A left-button drag from the target button is picking a parameter.
    ''' </summary>
    DragTarget
  End Enum

#End Region

#Region " Private Class Variables "

  Private m_document As GH_Document = Nothing
  Private m_canvas As GH_Canvas = Nothing
  ''' <summary>
  ''' InstanceGuid of the top-level object that owns the viewed parameter, compared against deleted
  ''' objects to clear the view; reset whenever Parameter changes.
  ''' </summary>
  Private m_guid As Guid = Guid.Empty
  Private m_param As IGH_Param = Nothing
  ''' <summary>
  ''' Raised on parameter expiry or a document switch and cleared by DocumentSolutionEnd, which
  ''' rebuilds the HTML only when it is set.
  ''' </summary>
  Private m_paramExpired As Boolean = False
  Private m_autoUpdate As Boolean
  Private m_mousemode As MouseMode = MouseMode.None

  ''' <summary>
  ''' Toolbar icons; the inactive target icon is painted while auto-update is on, because the target
  ''' button is then inert.
  ''' </summary>
  Private m_iconUpdate As Bitmap = My.Resources.Res_CanvasToolbar.AutoUpdate_24x24
  Private m_iconTargetActive As Bitmap = My.Resources.Res_CanvasToolbar.Target_24x24
  Private m_iconTargetInactive As Bitmap = My.Resources.Res_CanvasToolbar.TargetInactive_24x24

#End Region

#Region " Form Designer "

  Private Sub GH_ParamViewerForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
  End Sub

#End Region

#Region " Form Properties "

  ''' <summary>
  ''' Clearing Canvas on close unhooks every canvas, document and parameter handler and invalidates
  ''' the canvas, so the target marker is gone on the next repaint.
  ''' </summary>
  Private Sub GH_ParamViewerForm_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
    Canvas = Nothing
  End Sub

  ''' <summary>
  ''' The setter unhooks and invalidates the old canvas before hooking and invalidating the new one,
  ''' so neither keeps a stale marker. The parameter is cleared before Document is switched, so the
  ''' views are emptied and no parameter of the old document stays loaded.
  ''' </summary>
  Public Property Canvas As GH_Canvas
    Get
      Return m_canvas
    End Get
    Set(value As GH_Canvas)
      If (m_canvas Is value) Then Return

      If (m_canvas IsNot Nothing) Then
        RemoveHandler m_canvas.HandleDestroyed, AddressOf CanvasHandleDestroyed
        RemoveHandler m_canvas.DocumentChanged, AddressOf CanvasDocumentChanged
        RemoveHandler m_canvas.DocumentObjectMouseDown, AddressOf CanvasDocumentObjectMouseDown
        RemoveHandler m_canvas.Document_ObjectsDeleted, AddressOf CanvasDocumentObjectDeleted
        RemoveHandler m_canvas.CanvasPostPaintWidgets, AddressOf CanvasPostPaintWidgets
        m_canvas.Invalidate()
      End If

      m_canvas = value

      If (m_canvas IsNot Nothing) Then
        AddHandler m_canvas.HandleDestroyed, AddressOf CanvasHandleDestroyed
        AddHandler m_canvas.DocumentChanged, AddressOf CanvasDocumentChanged
        AddHandler m_canvas.DocumentObjectMouseDown, AddressOf CanvasDocumentObjectMouseDown
        AddHandler m_canvas.Document_ObjectsDeleted, AddressOf CanvasDocumentObjectDeleted
        AddHandler m_canvas.CanvasPostPaintWidgets, AddressOf CanvasPostPaintWidgets
        m_canvas.Invalidate()
      End If

      Me.Parameter = Nothing

      If (m_canvas IsNot Nothing) Then
        Document = m_canvas.Document
      Else
        Document = Nothing
      End If
    End Set
  End Property

  ''' <summary>
  ''' The setter moves the ObjectChanged and SolutionExpired handlers from the old parameter to the
  ''' new one, records the owner's guid for deletion checks, and rebuilds the HTML at once,
  ''' including for every new pick during a drag.
  ''' </summary>
  Private Property Parameter As IGH_Param
    Get
      Return m_param
    End Get
    Set(value As IGH_Param)
      If (m_param Is value) Then Return

      If (m_param IsNot Nothing) Then
        RemoveHandler m_param.ObjectChanged, AddressOf ParameterObjectChanged
        RemoveHandler m_param.SolutionExpired, AddressOf ParameterSolutionExpired
      End If

      m_param = value

      If (m_param IsNot Nothing) Then
        AddHandler m_param.ObjectChanged, AddressOf ParameterObjectChanged
        AddHandler m_param.SolutionExpired, AddressOf ParameterSolutionExpired
      End If

      If (m_param IsNot Nothing) Then
        ' Top-level attributes are used, so a parameter attached to a component is tracked by that
        ' component's guid and deleting the component clears the view.
        m_guid = m_param.Attributes.GetTopLevel.InstanceGuid
      Else
        m_guid = Guid.Empty
      End If

      UpdateUI()
    End Set
  End Property

  ''' <summary>
  ''' Switching documents moves the SolutionEnd handler and raises the expiry flag, so the next
  ''' finished solution in the new document refreshes the views.
  ''' </summary>
  Private Property Document As GH_Document
    Get
      Return m_document
    End Get
    Set(value As GH_Document)
      If (m_document Is value) Then Return

      If (m_document IsNot Nothing) Then
        RemoveHandler m_document.SolutionEnd, AddressOf DocumentSolutionEnd
      End If

      m_document = value

      If (m_document IsNot Nothing) Then
        AddHandler m_document.SolutionEnd, AddressOf DocumentSolutionEnd
      End If

      m_paramExpired = True
    End Set
  End Property

  Public Property AutoUpdateOnPick() As Boolean
    Get
      Return m_autoUpdate
    End Get
    Set(value As Boolean)
      m_autoUpdate = value
    End Set
  End Property

#End Region

#Region " Canvas Event Handlers "

  ''' <summary>
  ''' The canvas control is going away, so the form detaches from it and closes itself.
  ''' </summary>
  Private Sub CanvasHandleDestroyed(sender As Object, e As EventArgs)
    Canvas = Nothing
    Me.Close()
  End Sub

  ''' <summary>
  ''' The parameter belongs to the old document, so it is dropped before the new document is hooked.
  ''' </summary>
  Private Sub CanvasDocumentChanged(sender As GH_Canvas, e As GH_CanvasDocumentChangedEventArgs)
    Me.Parameter = Nothing
    Document = e.NewDocument
  End Sub

  ''' <summary>
  ''' Only active in auto-update mode; whatever e.Object.Parameter returns is assigned, so a pick
  ''' that yields Nothing clears the viewer.
  ''' </summary>
  Private Sub CanvasDocumentObjectMouseDown(sender As Object, e As GH_CanvasObjectMouseDownEventArgs)
    If (AutoUpdateOnPick = True) Then
      Me.Parameter = e.Object.Parameter
    End If
  End Sub

  ''' <summary>
  ''' Stops at the first deleted object whose guid matches the tracked owner; deleting unrelated
  ''' objects leaves the view alone.
  ''' </summary>
  Private Sub CanvasDocumentObjectDeleted(sender As Object, e As GH_DocObjectEventArgs)
    For Each obj As IGH_DocumentObject In e.Objects
      If (obj.InstanceGuid = m_guid) Then Parameter = Nothing : Exit Sub
    Next
  End Sub

  ''' <summary>
  ''' A change to the object only repaints the toolbar name and icon; the HTML waits for a solution.
  ''' </summary>
  Private Sub ParameterObjectChanged(sender As IGH_DocumentObject, e As GH_ObjectChangedEventArgs)
    panelToolbar.Invalidate()
  End Sub

  ''' <summary>
  ''' Data is not final while a solution runs, so only the flag is set here and DocumentSolutionEnd
  ''' does the rebuild.
  ''' </summary>
  Private Sub ParameterSolutionExpired(sender As IGH_DocumentObject, e As GH_SolutionExpiredEventArgs)
    m_paramExpired = True
  End Sub

  Private Sub DocumentSolutionEnd(sender As Object, e As GH_SolutionEventArgs)
    If Not m_paramExpired Then Exit Sub

    m_paramExpired = False
    UpdateUI()
  End Sub

  ''' <summary>
  ''' Draws only on a canvas that currently shows this form's document. During a drag the
  ''' full-canvas mask is drawn; otherwise the static marker is drawn whether or not the form has
  ''' focus.
  ''' </summary>
  Private Sub CanvasPostPaintWidgets(sender As GH_Canvas)
    If Canvas Is Nothing Then Exit Sub
    If Document Is Nothing Then Exit Sub
    If Not sender.IsDocument Then Exit Sub
    If Document IsNot sender.Document Then Exit Sub

    'Draw dynamic target onto canvas.
    If (CurrentMouseMode = MouseMode.DragTarget) Then PaintDynamicTarget(sender) : Exit Sub

    'Draw static target arrow.
    If (Me.ContainsFocus) Then PaintStaticTarget(sender) : Exit Sub

    PaintStaticTarget(sender)
  End Sub

  ''' <summary>
  ''' Maps the centre of the toolbar target button into canvas pixels (toolbar client, then screen,
  ''' then canvas client). With a 200 by 28 toolbar the button is (174,2,24,24) and its centre is
  ''' (186,14). The parameter bounds are grown by 2 canvas units for input and output parameters
  ''' before projection. If the button centre already lies inside the projected box only the box is
  ''' filled; otherwise a cone from the centre to the box is drawn, fading from strong to faint
  ''' toward the box corner furthest from the centre.
  ''' </summary>
  Private Sub PaintStaticTarget(ghCanvas As GH_Canvas)
    If Parameter Is Nothing Then Exit Sub
    If Document Is Nothing Then Exit Sub
    If ghCanvas.Document IsNot Document Then Exit Sub

    Dim trgReg As Rectangle = TargetButtonRegion
    Dim trgPt0 As New Point(Convert.ToInt32(trgReg.X + 0.5 * trgReg.Width), Convert.ToInt32(trgReg.Y + 0.5 * trgReg.Height))
    Dim trgPt1 As Point = panelToolbar.PointToScreen(trgPt0)
    Dim trgPt2 As Point = ghCanvas.PointToClient(trgPt1)

    'Get and expand the target rectangle.
    Dim prjTarget As RectangleF = Parameter.Attributes.Bounds
    Select Case Parameter.Kind
      Case GH_ParamKind.input
        prjTarget.Inflate(2.0F, 2.0F)
      Case GH_ParamKind.output
        prjTarget.Inflate(2.0F, 2.0F)
      Case GH_ParamKind.floating
        prjTarget.Inflate(0.0F, 0.0F)
    End Select

    'Project target onto screen.
    prjTarget = ghCanvas.Viewport.ProjectRectangle(prjTarget)

    'Get the center of the projected target.
    Dim prjCenter As New Point(Convert.ToInt32(prjTarget.X + 0.5 * prjTarget.Width), Convert.ToInt32(prjTarget.Y + 0.5 * prjTarget.Height))

    'Get the correct arrow.
    Dim trgPath As GraphicsPath = Nothing
    If (prjTarget.Contains(trgPt2)) Then
      trgPath = New GraphicsPath()
      trgPath.AddRectangle(prjTarget)
    Else
      trgPath = GH_GraphicsUtil.BoxViewCone(trgPt2, prjTarget)
    End If

    'Find a point furthest away from source point.
    Dim pt1 As PointF = GH_GraphicsUtil.BoxFurthestPoint(trgPt2, prjTarget)

    If (trgPath IsNot Nothing) Then
      ' The gradient runs from the source point to the furthest corner; TileFlipXY mirrors it past
      ' those ends.
      Dim arrowBrush As New Drawing2D.LinearGradientBrush(trgPt2, pt1, Color.FromArgb(220, Color.HotPink), Color.FromArgb(50, Color.HotPink))
      arrowBrush.WrapMode = Drawing2D.WrapMode.TileFlipXY

      ' The points and path are in control pixels, so the canvas transform is reset to identity
      ' for drawing and restored afterwards for the widgets painted later.
      Dim old_transform As Matrix = ghCanvas.Graphics.Transform
      ghCanvas.Graphics.SmoothingMode = SmoothingMode.AntiAlias
      ghCanvas.Graphics.ResetTransform()
      ghCanvas.Graphics.FillPath(arrowBrush, trgPath)
      ghCanvas.Graphics.DrawPath(Pens.Maroon, trgPath)
      ghCanvas.Graphics.Transform = old_transform

      trgPath.Dispose()
      arrowBrush.Dispose()
    End If
  End Sub

  ''' <summary>
  ''' Covers the canvas, grown by 5 pixels so no edge strip is left, with translucent white, cutting
  ''' a hole at the current parameter so the pick stands out; with no parameter the whole canvas is
  ''' masked. Unlike the static marker, the 2-pixel growth here is applied after projection, in
  ''' screen pixels.
  ''' </summary>
  Private Sub PaintDynamicTarget(ghCanvas As GH_Canvas)
    Dim reset As Drawing2D.Matrix = ghCanvas.Graphics.Transform
    ghCanvas.Graphics.ResetTransform()

    Dim expandedClientRectangle As Rectangle = ghCanvas.ClientRectangle
    expandedClientRectangle.Inflate(5, 5)
    Dim reg As New Region(expandedClientRectangle)
    Dim prjTarget As Rectangle = Rectangle.Empty
    If (Parameter IsNot Nothing) Then
      'First exclude the target rectangle from the region.
      Dim box As RectangleF = Parameter.Attributes.Bounds
      prjTarget = GH_Convert.ToRectangle(ghCanvas.Viewport.ProjectRectangle(box))
      Select Case Parameter.Kind
        Case GH_ParamKind.input
          prjTarget.Inflate(2, 2)
        Case GH_ParamKind.output
          prjTarget.Inflate(2, 2)
        Case GH_ParamKind.floating
          prjTarget.Inflate(0, 0)
      End Select
      reg.Exclude(prjTarget)
    End If
    Dim mask As New SolidBrush(Color.FromArgb(180, Color.White))
    ghCanvas.Graphics.FillRegion(mask, reg)
    mask.Dispose()
    reg.Dispose()

    If (Parameter IsNot Nothing) Then
      ghCanvas.Graphics.DrawRectangle(Pens.Black, prjTarget)

      Dim bracketPen As New Pen(Color.Black, 3.0F)
      ' Corner brackets sit 4 pixels outside the frame with 6-pixel arms; for a box with Left 100,
      ' x0 is 96 and the top-left bracket runs (102,y0), (96,y0), (96,y0+6).
      Dim d As Integer = 6
      Dim x0 As Integer = prjTarget.Left - 4
      Dim x1 As Integer = prjTarget.Right + 4
      Dim y0 As Integer = prjTarget.Top - 4
      Dim y1 As Integer = prjTarget.Bottom + 4

      ghCanvas.Graphics.DrawLines(bracketPen, {New Point(x0 + d, y0), New Point(x0, y0), New Point(x0, y0 + d)})
      ghCanvas.Graphics.DrawLines(bracketPen, {New Point(x1 - d, y0), New Point(x1, y0), New Point(x1, y0 + d)})
      ghCanvas.Graphics.DrawLines(bracketPen, {New Point(x0 + d, y1), New Point(x0, y1), New Point(x0, y1 - d)})
      ghCanvas.Graphics.DrawLines(bracketPen, {New Point(x1 - d, y1), New Point(x1, y1), New Point(x1, y1 - d)})

      bracketPen.Dispose()
    End If

    ghCanvas.Graphics.Transform = reset
  End Sub

  Private Sub InvalidateCanvas()
    If Canvas Is Nothing Then Exit Sub

    Canvas.Invalidate()
  End Sub

#End Region

#Region " Form Event Handlers "

  ''' <summary>
  ''' Moving or resizing the form moves the target button on screen, so the canvas marker must be
  ''' redrawn; with no parameter nothing is drawn, so the repaint is skipped.
  ''' </summary>
  Private Sub GH_ParamViewerForm_LocationChanged(sender As Object, e As EventArgs) Handles MyBase.LocationChanged
    If Parameter Is Nothing Then Exit Sub
    InvalidateCanvas()
  End Sub

  Private Sub GH_ParamViewerForm_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
    If Parameter Is Nothing Then Exit Sub
    InvalidateCanvas()
  End Sub

  ''' <summary>
  ''' Focus changes repaint the canvas regardless of whether a parameter is loaded.
  ''' </summary>
  Private Sub GH_ParamViewerForm_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
    InvalidateCanvas()
  End Sub

  Private Sub GH_ParamViewerForm_Deactivate(sender As Object, e As EventArgs) Handles MyBase.Deactivate
    InvalidateCanvas()
  End Sub

#End Region

#Region " Mouse Event Handlers "

  ''' <summary>
  ''' With auto-update on, OverTarget and DragTarget are turned into None, so the target button
  ''' neither highlights nor starts a drag. Only a real change repaints the toolbar and swaps the
  ''' cursor, which is the target cursor just for DragTarget.
  ''' </summary>
  Private Property CurrentMouseMode As MouseMode
    Get
      Return m_mousemode
    End Get
    Set(value As MouseMode)
      If AutoUpdateOnPick AndAlso MouseMode.OverTarget = value Then value = MouseMode.None
      If AutoUpdateOnPick AndAlso MouseMode.DragTarget = value Then value = MouseMode.None

      If (m_mousemode <> value) Then
        m_mousemode = value
        panelToolbar.Invalidate()

        If (m_mousemode = MouseMode.DragTarget) Then
          Instances.CursorServer.AttachCursor(panelToolbar, "GH_Target")
        Else
          Instances.CursorServer.ResetCursor(panelToolbar)
        End If
      End If
    End Set
  End Property

#End Region

#Region " Data & Topology "
  ''' <summary>
  ''' Both browsers are pointed at a blank page and any loaded document is overwritten with empty
  ''' text before the new text is assigned, so no view keeps content from the previous parameter.
  ''' With no parameter both views end up empty.
  ''' </summary>
  Private Sub UpdateUI()
    panelToolbar.Invalidate()

    HtmlData.AllowNavigation = True
    HtmlTopo.AllowNavigation = True
    HtmlData.Navigate("about:blank")
    HtmlTopo.Navigate("about:blank")
    If HtmlData.Document IsNot Nothing Then
      HtmlData.Document.Write(String.Empty)
    End If
    If HtmlTopo.Document IsNot Nothing Then
      HtmlTopo.Document.Write(String.Empty)
    End If


    If m_param Is Nothing Then
      HtmlTopo.DocumentText = String.Empty
      HtmlData.DocumentText = String.Empty
    Else
      HtmlTopo.DocumentText = TopoHtml()
      HtmlData.DocumentText = DataHtml()
    End If

  End Sub

  ''' <summary>
  ''' Called only from UpdateUI while a parameter is loaded. The header reads "no branches" for 0,
  ''' "1 branch" for 1 and, for example, "Data with 3 branches" for 3, followed by one line per
  ''' branch with its path and its item count.
  ''' </summary>
  Private Function TopoHtml() As String

    Dim W As New GH_HtmlWriter()
    Dim C As New GH_CssConstants()

    W.Title = "Grasshopper Parameter topology"

    If (m_param.VolatileData Is Nothing) Then

      W.WriteDivStart(C.BlockContent)
      W.WriteText("null data", C.TextFaintCheat)
      W.WriteDivEnd()

    Else

      Dim i, bC As Integer
      bC = m_param.VolatileData.PathCount

      W.WriteDivStart(C.BlockContent)
      Select Case bC
        Case 0 : W.WriteText("Data with no branches")
        Case 1 : W.WriteText("Data with 1 branch")
        Case Else : W.WriteText(String.Format("Data with {0} branches", m_param.VolatileData.PathCount))
      End Select
      W.WriteDivEnd()

      For i = 0 To bC - 1

        Dim gh_path As GH_Path = m_param.VolatileData.Path(i)
        ' Branches are read here by index; DataHtml reads them by path.
        Dim lS As System.Collections.IList = m_param.VolatileData.Branch(i)

        W.WriteDivStart(C.BlockContent)
        W.WriteText(gh_path.ToString, GH_HtmlTextProperties.Code)

        W.WriteSpanStart(C.TextFaintCheat)
        W.WriteText(String.Concat(" N =  ", lS.Count.ToString), GH_HtmlTextProperties.Code)
        W.WriteSpanEnd()

        W.WriteDivEnd()

      Next i

    End If

    Return W.ComposeHTMLDocument(C.Default, C.Text)

  End Function

  ''' <summary>
  ''' One section per branch: the path as a header, an ordered list of the items with Nothing shown
  ''' as "&lt;null&gt;" and every other item cast to IGH_Goo and shown through ToString, then a
  ''' separator block.
  ''' </summary>
  Private Function DataHtml() As String
    Dim W As New GH_HtmlWriter()
    Dim C As New GH_CssConstants()

    W.Title = "Grasshopper Parameter data"

    For i As Integer = 0 To m_param.VolatileData.PathCount - 1

      Dim p As GH_Path = m_param.VolatileData.Path(i)
      Dim list As System.Collections.IList = m_param.VolatileData.Branch(p)

      W.WriteDivStart(C.BlockSection)
      W.WriteText("data path: ", C.TextParagraph, C.TextFaintCheat)
      W.WriteText(p.ToString, C.TextParagraph)
      W.WriteDivEnd()

      W.WriteDivStart(C.BlockContent, C.Text, C.TextMonospace)
      W.WriteOrderedListStart(0, C.BlockListTight)
      For Each obj As Object In list
        If (obj Is Nothing) Then
          W.WriteListItem("<null>", C.TextFaintCheat)
        Else
          Dim g As IGH_Goo = CType(obj, IGH_Goo)
          W.WriteListItem(g.ToString)
        End If
      Next
      W.WriteListEnd()
      W.WriteDivEnd()

      W.WriteDivStart(C.BlockSeparator)
      W.WriteDivEnd()

    Next
    Return W.ComposeHTMLDocument(C.Default, C.Text)
  End Function

#End Region

#Region " Toolbar Panel "

  ''' <summary>
  ''' The target button's rectangle moved left by its width plus 2, giving a 2-pixel gap; a target
  ''' at (174,2,24,24) gives (148,2,24,24).
  ''' </summary>
  Private ReadOnly Property UpdateButtonRegion As Rectangle
    Get
      Dim r As Rectangle = TargetButtonRegion
      r.X -= (r.Width + 2)
      Return r
    End Get
  End Property

  ''' <summary>
  ''' A square at the right end of the toolbar whose side equals the toolbar height, shrunk by 2 on
  ''' every side; a 200 by 28 toolbar gives X 172 and width 28, then (174,2,24,24).
  ''' </summary>
  Private ReadOnly Property TargetButtonRegion As Rectangle
    Get
      Dim r As Rectangle = panelToolbar.ClientRectangle
      r.X = r.Right - r.Height
      r.Width = r.Height
      r.Inflate(-2, -2)
      Return r
    End Get
  End Property

  ''' <summary>
  ''' Only left clicks act: over the toggle they flip auto-update, over the target they start a drag
  ''' if a canvas is attached.
  ''' </summary>
  Private Sub panelToolbar_MouseDown(sender As Object, e As MouseEventArgs) Handles panelToolbar.MouseDown
    Select Case e.Button

      Case Windows.Forms.MouseButtons.Left
        Select Case CurrentMouseMode

          Case MouseMode.UpdateButton
            AutoUpdateOnPick = Not AutoUpdateOnPick
            panelToolbar.Invalidate()
          Case MouseMode.OverTarget
            If Canvas Is Nothing Then Exit Sub
            ' The setter attaches the target cursor, and the canvas repaint draws the drag mask.
            CurrentMouseMode = MouseMode.DragTarget
            InvalidateCanvas()

        End Select

    End Select
  End Sub

  ''' <summary>
  ''' With no button held this tracks hovering, testing the toggle before the target. With the left
  ''' button held during a drag, WinForms mouse capture keeps moves arriving here while the pointer
  ''' is over the canvas.
  ''' </summary>
  Private Sub panelToolbar_MouseMove(sender As Object, e As MouseEventArgs) Handles panelToolbar.MouseMove
    Select Case e.Button

      Case Windows.Forms.MouseButtons.None
        'Test if we're hovering one of the buttons.
        If (UpdateButtonRegion.Contains(e.Location) = True) Then CurrentMouseMode = MouseMode.UpdateButton : Exit Select
        If (TargetButtonRegion.Contains(e.Location) = True) Then CurrentMouseMode = MouseMode.OverTarget : Exit Select

        CurrentMouseMode = MouseMode.None

      Case Windows.Forms.MouseButtons.Left
        'Move the target.
        Select Case CurrentMouseMode
          Case MouseMode.DragTarget
            If (Canvas Is Nothing) Then Exit Sub
            If Not Canvas.IsDocument Then Exit Sub

            ' The target cursor is attached again on every move while dragging.
            Instances.CursorServer.AttachCursor(panelToolbar, "GH_Target")

            Dim mouse_screen As Point = Windows.Forms.Cursor.Position
            Dim mouse_canvas As Point = Canvas.PointToClient(mouse_screen)

            'Make sure we're not hovering over our UI.
            If Me.Bounds.Contains(mouse_screen) Then Exit Sub
            If Not Canvas.ClientRectangle.Contains(mouse_canvas) Then Exit Sub

            'Test components.
            Dim mouse As PointF = Canvas.Viewport.UnprojectPoint(mouse_canvas)
            ' The pointer is unprojected into canvas space and the document's object hit test runs
            ' with the Attributes filter; no object or an object without a parameter gives
            ' Nothing, so dragging over empty space clears the viewer.
            Dim obj As GH_RelevantObjectData = Canvas.Document.RelevantObjectAtPoint(mouse, GH_RelevantObjectFilter.Attributes)
            Dim par As IGH_Param = Nothing
            If (obj IsNot Nothing AndAlso obj.Parameter IsNot Nothing) Then
              par = obj.Parameter
            End If

            'Assign new parameter if one was found.
            If (Parameter IsNot par) Then
              Parameter = par
              ' Refresh repaints at once, so the mask hole follows the pick during the drag.
              Canvas.Refresh()
            End If

        End Select

    End Select
  End Sub

  ''' <summary>
  ''' Releasing the left button ends the drag and keeps the last picked parameter; the canvas
  ''' repaint then removes the mask.
  ''' </summary>
  Private Sub panelToolbar_MouseUp(sender As Object, e As MouseEventArgs) Handles panelToolbar.MouseUp
    Select Case e.Button
      Case Windows.Forms.MouseButtons.Left
        If (CurrentMouseMode = MouseMode.DragTarget) Then
          CurrentMouseMode = MouseMode.None
        End If
    End Select
    If Canvas IsNot Nothing Then Canvas.Invalidate()
  End Sub

  Private Sub panelToolbar_MouseLeave(sender As Object, e As EventArgs) Handles panelToolbar.MouseLeave
    CurrentMouseMode = MouseMode.None
  End Sub

  ''' <summary>
  ''' The toggle always has a tooltip; the target has one only in OverTarget, which the mouse-mode
  ''' setter never allows while auto-update is on.
  ''' </summary>
  Private Sub ToolbarTooltip_PopulateTooltip(sender As Object, e As GH_TooltipDisplayEventArgs) Handles ToolbarTooltip.PopulateTooltip

    If (UpdateButtonRegion.Contains(e.Point) = True) Then
      e.Icon = m_iconUpdate
      e.Title = "Auto Update"
      e.Text = "When checked, this viewer will automatically" & Environment.NewLine &
               "switch to a new target on every Mouse-Down event."
    End If

    If (TargetButtonRegion.Contains(e.Point) = True) Then
      If (CurrentMouseMode = MouseMode.OverTarget) Then
        e.Icon = m_iconTargetActive
        e.Title = "Assign Target"
        e.Text = "Click+Drag from here to assign a new target parameter"
      End If
    End If

  End Sub

  ''' <summary>
  ''' Paint order matters: background, then content, then hover highlight, then the auto-update
  ''' frame, then icons drawn last so highlights stay beneath them.
  ''' </summary>
  Private Sub panelToolbar_Paint(sender As Object, e As PaintEventArgs) Handles panelToolbar.Paint
    'Paint background.
    e.Graphics.Clear(panelToolbar.BackColor)

    'Paint toolbar contents.
    If (m_param Is Nothing) Then
      PaintNoParamMessage(e.Graphics)
    Else
      PaintParamInfo(e.Graphics)
    End If

    'Paint muted area.
    Select Case CurrentMouseMode
      Case MouseMode.UpdateButton
        GH_GraphicsUtil.RenderHighlightBox(e.Graphics, UpdateButtonRegion, ButtonFrameMode.None, False, True)
      Case MouseMode.OverTarget, MouseMode.DragTarget
        GH_GraphicsUtil.RenderHighlightBox(e.Graphics, TargetButtonRegion, ButtonFrameMode.None)
    End Select

    'Draw frames.
    If AutoUpdateOnPick Then GH_GraphicsUtil.RenderHighlightBox(e.Graphics, UpdateButtonRegion, ButtonFrameMode.None)

    'Paint buttons.
    GH_GraphicsUtil.RenderIcon(e.Graphics, UpdateButtonRegion, m_iconUpdate)
    If AutoUpdateOnPick Then
      GH_GraphicsUtil.RenderIcon(e.Graphics, TargetButtonRegion, m_iconTargetInactive)
    Else
      GH_GraphicsUtil.RenderIcon(e.Graphics, TargetButtonRegion, m_iconTargetActive)
    End If

  End Sub

  ''' <summary>
  ''' The message fills the strip from 5 pixels inside the left edge to 5 pixels before the update
  ''' button.
  ''' </summary>
  Private Sub PaintNoParamMessage(gfx As Graphics)
    Dim fnt As Font = GH_FontServer.NewFont(panelToolbar.Font.FontFamily, 8.0!, FontStyle.Italic)
    Dim rec As Rectangle
    rec = Rectangle.FromLTRB(panelToolbar.ClientRectangle.Left + 5, panelToolbar.ClientRectangle.Top,
                             UpdateButtonRegion.Left - 5, panelToolbar.ClientRectangle.Bottom)

    gfx.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
    gfx.DrawString("No parameter loaded", fnt, SystemBrushes.ControlDarkDark, rec, GH_TextRenderingConstants.CenterCenter)
    fnt.Dispose()
  End Sub

  ''' <summary>
  ''' The same strip as the message holds a 28-pixel icon column and then the owner path text. For a
  ''' 200-pixel toolbar the strip is 5 to 143, the icon 5 to 33 and the text 33 to 143.
  ''' </summary>
  Private Sub PaintParamInfo(gfx As Graphics)
    Dim tbar As Rectangle = Rectangle.FromLTRB(panelToolbar.ClientRectangle.Left + 5, panelToolbar.ClientRectangle.Top,
                                               UpdateButtonRegion.Left - 5, panelToolbar.ClientRectangle.Bottom)
    Dim iconRec As Rectangle = tbar
    iconRec.Width = 28

    GH_GraphicsUtil.RenderIcon(gfx, iconRec, m_param.Icon_24x24)

    Dim rec As Rectangle = tbar
    rec.X += 28
    rec.Width -= 28

    gfx.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
    gfx.DrawString(m_param.Attributes.PathName, panelToolbar.Font, SystemBrushes.ControlDarkDark, rec, GH_TextRenderingConstants.NearCenter)
  End Sub

#End Region

End Class
End Namespace
