' Lets the user compose an export of a canvas bitmap with three optional overlays: an axis-aligned
' cropping rectangle, a rotatable focus frame whose surroundings are subdued, and a rotatable
' frame filled with a capture of a Rhino view. All frames live in the image panel's client pixels;
' LoadSettings turns stored fractions of the panel size into pixels and SaveSettings turns them
' back, both under the "grasshopper_quickexport" settings key. Mouse input on the image panel goes
' through FrameElementAt to pick a handle. MouseDown snapshots the frames into m_drag, MouseMove
' rebuilds frames from that snapshot and the pointer, and MouseUp clears it. Save and Copy render
' the canvas image plus the enabled overlays into a new bitmap with CreateImageForExport, persist
' the settings and close the dialog with OK.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports Grasshopper.Kernel

Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry


Namespace Grasshopper.GUI
Partial Public Class GH_QuickImageEditor
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Toolbar button size and gap, passed through Global_Proc.UiAdjust once and shared by every
  ''' RegionXxxButton property.
  ''' </summary>
  Private Shared ReadOnly ButtonSize As Integer = Global_Proc.UiAdjust(28)
  Private Shared ReadOnly ButtonSpacing As Integer = Global_Proc.UiAdjust(8)
  ''' <summary>
  ''' GripRadius is both the drawn grip radius and the hit tolerance used by FrameElementAt.
  ''' FrameWidth is the pen width of every frame outline and also widens the hit zone around a frame
  ''' by half its value.
  ''' </summary>
  Private ReadOnly GripRadius As Integer
  Private ReadOnly FrameWidth As Integer
  Private ReadOnly ShadowStrength As Integer
  Private ReadOnly ShadowBlurring As Integer
  Private ReadOnly FocusBlurring As Integer
  ''' <summary>
  ''' Blur, greyscale and contrast parameters that CreateImageForExport applies to everything
  ''' outside the focus frame. ShadowStrength and ShadowBlurring feed DrawFrameBackground.
  ''' </summary>
  Private ReadOnly FocusBlurWeight0 As Integer
  Private ReadOnly FocusBlurWeight1 As Integer
  Private ReadOnly FocusGreyscale As Double
  Private ReadOnly FocusContrast As Double

  ''' <summary>
  ''' The appearance fields are ReadOnly, so they can only be assigned here. A changed application
  ''' setting therefore only affects editors constructed afterwards.
  ''' </summary>
  Public Sub New()
    GripRadius = Instances.Settings.GetValue("QuickImage:GripRadius", 5)
    FrameWidth = Instances.Settings.GetValue("QuickImage:FrameWidth", 8)
    ShadowStrength = Instances.Settings.GetValue("QuickImage:ShadowStrength", 255)
    ShadowBlurring = Instances.Settings.GetValue("QuickImage:ShadowBlurring", 20)
    FocusBlurring = Instances.Settings.GetValue("QuickImage:FocusBlurring", 1)
    FocusBlurWeight0 = Instances.Settings.GetValue("QuickImage:FocusBlurW0", 6)
    FocusBlurWeight1 = Instances.Settings.GetValue("QuickImage:FocusBlurW1", 1)
    FocusGreyscale = Instances.Settings.GetValue("QuickImage:FocusGreyScale", 0.3)
    FocusContrast = Instances.Settings.GetValue("QuickImage:FocusContrast", 0.8)

    InitializeComponent()
  End Sub

  ''' <summary>
  ''' Holding Control or Shift changes the cursor over a frame body (constrained versus free drag).
  ''' The cursor is refreshed on press and release so it updates without waiting for a mouse move.
  ''' </summary>
  Private Sub GH_QuickImageEditor_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
    If e.KeyCode = Keys.ControlKey OrElse e.KeyCode = Keys.ShiftKey Then
      UpdateCursor()
    End If
  End Sub

  Private Sub GH_QuickImageEditor_KeyUp(sender As Object, e As KeyEventArgs) Handles MyBase.KeyUp
    If e.KeyCode = Keys.ControlKey OrElse e.KeyCode = Keys.ShiftKey Then
      UpdateCursor()
    End If
  End Sub

  ''' <summary>
  ''' Grows or shrinks the form by the gap between the canvas image size and the panel client size.
  ''' For example, a 1200x800 image in a 1000x700 panel adds 200 to the width and 100 to the height.
  ''' The panel then shows the image one to one, as far as it follows the form's size.
  ''' </summary>
  Private Sub GH_QuickImageEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    If (CanvasImage IsNot Nothing) Then
      ImagePanel.BackgroundImage = CanvasImage
      ImagePanel.BackgroundImageLayout = ImageLayout.Center

      Dim wi As Integer = CanvasImage.Width
      Dim hi As Integer = CanvasImage.Height
      Dim wc As Integer = ImagePanel.ClientSize.Width
      Dim hc As Integer = ImagePanel.ClientSize.Height
      Dim wd As Integer = wi - wc
      Dim hd As Integer = hi - hc

      Me.Width += wd
      Me.Height += hd

    End If

    ' Called only after the resize, because LoadSettings scales the stored fractions by the
    ' panel's current client size.
    LoadSettings()

    ' Needs FrameViewport from LoadSettings, since the capture size is taken from the frame's
    ' on-screen size.
    UpdateViewportImage()
  End Sub

  ''' <summary>
  ''' Rebuilds all three frames from stored fractions of the panel client size. X and Y give the
  ''' frame centre. W and H give the full width and height, which is why they are halved into
  ''' symmetric intervals. For example, FocusW 0.25 on a 1000-pixel panel gives the interval
  ''' -125..125, a 250-pixel frame.
  ''' </summary>
  Private Sub LoadSettings()

    ' Every missing key falls back to the default given in its GetValue call, which is also what
    ' the reset button relies on after clearing the store.
    Dim server As New GH_SettingsServer("grasshopper_quickexport")

    ShowVersion = server.GetValue("ShowVersion", False)

    ' Load normalized coordinates
    Dim fx As Double = server.GetValue("FocusX", 0.35)
    Dim fy As Double = server.GetValue("FocusY", 0.35)
    ' Fractions above 1 or below 0 are not clamped, so a frame may start partly outside the panel.
    Dim fw As Double = server.GetValue("FocusW", 0.25)
    Dim fh As Double = server.GetValue("FocusH", 0.25)
    ' Rotation in radians about the frame centre, as Plane.Rotate expects. SaveSettings writes it
    ' with Vector3d.VectorAngle.
    Dim fa As Double = server.GetValue("FocusA", 0.0)

    ' Scale coordinates to client size.
    fx *= ImagePanel.ClientSize.Width
    fy *= ImagePanel.ClientSize.Height
    ' Halved here because the Rectangle3d intervals run from -w to +w around the plane origin.
    fw *= 0.5 * ImagePanel.ClientSize.Width
    fh *= 0.5 * ImagePanel.ClientSize.Height

    ' Create new frame.
    Dim fp As Plane = Plane.WorldXY
    fp.OriginX = fx
    fp.OriginY = fy
    fp.Rotate(fa, fp.ZAxis, fp.Origin)
    ' Symmetric intervals put the plane origin at the rectangle centre, so PointAt(0.5, 0.5)
    ' returns it. SaveSettings depends on that to recover the centre.
    FrameFocus = New Rectangle3d(fp, New Interval(-fw, fw), New Interval(-fh, fh))

    ShowFocusFrame = server.GetValue("ShowFocusFrame", False)


    ' Load normalized coordinates
    Dim vx As Double = server.GetValue("ViewportX", 0.65)
    Dim vy As Double = server.GetValue("ViewportY", 0.65)
    Dim vw As Double = server.GetValue("ViewportW", 0.15)
    Dim vh As Double = server.GetValue("ViewportH", 0.15)
    Dim va As Double = server.GetValue("ViewportA", 0.0)

    ' Scale coordinates to client size.
    vx *= ImagePanel.ClientSize.Width
    vy *= ImagePanel.ClientSize.Height
    vw *= 0.5 * ImagePanel.ClientSize.Width
    vh *= 0.5 * ImagePanel.ClientSize.Height

    ' Create new frame.
    Dim vp As Plane = Plane.WorldXY
    vp.OriginX = vx
    vp.OriginY = vy
    vp.Rotate(va, vp.ZAxis, vp.Origin)
    FrameViewport = New Rectangle3d(vp, New Interval(-vw, vw), New Interval(-vh, vh))

    ShowViewportFrame = server.GetValue("ShowViewportFrame", False)


    ' Load normalized coordinates
    Dim cx0 As Double = server.GetValue("CropX0", 0.1)
    Dim cx1 As Double = server.GetValue("CropX1", 0.9)
    Dim cy0 As Double = server.GetValue("CropY0", 0.1)
    Dim cy1 As Double = server.GetValue("CropY1", 0.9)

    ' Scale coordinates to client size.
    Dim xLeft As Integer = Convert.ToInt32(cx0 * ImagePanel.ClientSize.Width)
    ' Crop values are edge positions rather than centre and size. Convert.ToInt32 rounds to the
    ' nearest pixel. With the defaults on a 1000x700 panel the crop spans 100,70 to 900,630.
    Dim xRight As Integer = Convert.ToInt32(cx1 * ImagePanel.ClientSize.Width)
    Dim yTop As Integer = Convert.ToInt32(cy0 * ImagePanel.ClientSize.Height)
    Dim yBottom As Integer = Convert.ToInt32(cy1 * ImagePanel.ClientSize.Height)

    ' An inverted or zero-size stored crop is replaced by a frame with a 32-pixel margin on every
    ' side.
    If xRight <= xLeft OrElse yBottom <= yTop Then
      FrameCrop = Rectangle.FromLTRB(32, 32, ImagePanel.ClientSize.Width - 32, ImagePanel.ClientSize.Height - 32)
    Else
      FrameCrop = Rectangle.FromLTRB(xLeft, yTop, xRight, yBottom)
    End If

    ShowCropFrame = server.GetValue("ShowCropFrame", False)

  End Sub

  ''' <summary>
  ''' The inverse of LoadSettings: it divides pixel values by the current panel client size, so a
  ''' panel of another size next time still gets proportionally placed frames.
  ''' </summary>
  Private Sub SaveSettings()
    Dim server As New GH_SettingsServer("grasshopper_quickexport")
    ' Clearing first means the store holds exactly the keys written below and nothing left over.
    Call server.Clear()

    server.SetValue("ShowVersion", ShowVersion)


    ' Store normalized focus coordinates (to avoid scaling issues)
    Dim fx As Double = FrameFocus.PointAt(0.5, 0.5).X
    ' Rectangle3d.Width is the full width, matching the full-width fraction LoadSettings expects.
    ' For example, 250 / 1000 stores 0.25, which loads back as -125..125.
    Dim fy As Double = FrameFocus.PointAt(0.5, 0.5).Y
    Dim fw As Double = FrameFocus.Width
    Dim fh As Double = FrameFocus.Height
    Dim fa As Double

    fx = fx / ImagePanel.ClientSize.Width
    fy = fy / ImagePanel.ClientSize.Height
    fw = fw / ImagePanel.ClientSize.Width
    fh = fh / ImagePanel.ClientSize.Height

    server.SetValue("FocusX", fx)
    server.SetValue("FocusY", fy)
    server.SetValue("FocusW", fw)
    server.SetValue("FocusH", fh)

    ' The angle between world X and the frame's X axis is measured within WorldXY, so the
    ' direction of rotation survives the round trip through Plane.Rotate in LoadSettings.
    fa = Vector3d.VectorAngle(Vector3d.XAxis, FrameFocus.Plane.XAxis, Plane.WorldXY)
    server.SetValue("FocusA", fa)

    server.SetValue("ShowFocusFrame", ShowFocusFrame)


    ' Store normalized viewport coordinates (to avoid scaling issues)
    Dim vx As Double = FrameViewport.PointAt(0.5, 0.5).X
    Dim vy As Double = FrameViewport.PointAt(0.5, 0.5).Y
    Dim vw As Double = FrameViewport.Width
    Dim vh As Double = FrameViewport.Height
    Dim va As Double

    vx = vx / ImagePanel.ClientSize.Width
    vy = vy / ImagePanel.ClientSize.Height
    vw = vw / ImagePanel.ClientSize.Width
    vh = vh / ImagePanel.ClientSize.Height

    server.SetValue("ViewportX", vx)
    server.SetValue("ViewportY", vy)
    server.SetValue("ViewportW", vw)
    server.SetValue("ViewportH", vh)

    va = Vector3d.VectorAngle(Vector3d.XAxis, FrameViewport.Plane.XAxis, Plane.WorldXY)
    server.SetValue("ViewportA", va)

    server.SetValue("ShowViewportFrame", ShowViewportFrame)


    ' Store normalized cropping frame (to avoid scaling issues).
    Dim cx0 As Double = FrameCrop.Left
    Dim cx1 As Double = FrameCrop.Right
    Dim cy0 As Double = FrameCrop.Top
    Dim cy1 As Double = FrameCrop.Bottom

    cx0 = cx0 / ImagePanel.ClientSize.Width
    cx1 = cx1 / ImagePanel.ClientSize.Width
    cy0 = cy0 / ImagePanel.ClientSize.Height
    cy1 = cy1 / ImagePanel.ClientSize.Height

    server.SetValue("CropX0", cx0)
    server.SetValue("CropX1", cx1)
    server.SetValue("CropY0", cy0)
    server.SetValue("CropY1", cy1)
    server.SetValue("ShowCropFrame", ShowCropFrame)

    ' Nothing reaches persistent storage until this call.
    Call server.WritePersistentSettings()
  End Sub


  ''' <summary>
  ''' Hit-test results from FrameElementAt. Each result selects a cursor, a tooltip and the
  ''' behaviour of a left-button drag.
  ''' </summary>
  Private Enum UXElement
    None
    CropContent

    CropUL
    CropUR
    CropLR
    CropLL

    CropL
    CropT
    CropR
    CropB

    FocusContent
    FocusGrip0
    FocusGrip1

    ViewportContent
    ViewportGrip0
    ViewportGrip1
  End Enum
  ''' <summary>
  ''' Non-null only between a left MouseDown and the next left MouseUp. MouseMove ignores drags
  ''' while it is Nothing.
  ''' </summary>
  Private m_drag As DragData = Nothing

  ''' <summary>
  ''' State captured at the press. The frame copies let MouseMove rebuild geometry from the starting
  ''' state instead of accumulating changes. Point stays at the press location, while Point3d is
  ''' advanced by DragLoose on each move.
  ''' </summary>
  Private Class DragData
    Public Property Element As UXElement
    Public Property Constrain As Boolean
    Public Property FocusFrame As Rectangle3d
    Public Property ViewportFrame As Rectangle3d
    Public Property CroppingFrame As Rectangle
    Public Property Point As System.Drawing.Point
    Public Property Point3d As Point3d
  End Class

  Public Property CanvasImage As Bitmap
  Public Property ViewportImage As Bitmap

  Public Property FrameCrop As Rectangle
  Public Property FrameFocus As Rectangle3d
  Public Property FrameViewport As Rectangle3d

  Public Property ViewportName As String

  ''' <summary>
  ''' The four focus corners in Rectangle3d order, as PointF for GDI+ paths.
  ''' </summary>
  Private ReadOnly Property FocusFramePoints As PointF()
    Get
      Dim points(3) As PointF
      For i As Integer = 0 To 3
        points(i) = GH_Convert.ToPointF(FrameFocus.Corner(i))
      Next
      Return points
    End Get
  End Property

  ''' <summary>
  ''' The viewport corners reordered so the first one is nearest the top-left of the panel and the
  ''' rest follow clockwise on screen. The y axis points down in panel coordinates. PaintViewport
  ''' and CreateImageForExport map the capture's upper-left, upper-right and lower-left corners onto
  ''' points 0, 1 and 3.
  ''' </summary>
  Private ReadOnly Property ViewportFramePoints As PointF()
    Get
      Dim bbox = FrameViewport.BoundingBox
      ' An unbounded line through the bounding box's minimum corner with direction (1,-1). Every
      ' corner lies at or beyond that minimum, so the distance grows with x+y and the nearest
      ' corner has the smallest x+y. On a tie the lower corner index wins, because the comparison
      ' is strict.
      Dim probe = New Line(bbox.PointAt(0, 0, 0), New Vector3d(10, -10, 0))
      Dim ci_closest = -1
      Dim fi_closest = Double.MaxValue
      For ci As Integer = 0 To 3
        Dim fi = probe.DistanceTo(FrameViewport.Corner(ci), False)
        If (fi < fi_closest) Then
          fi_closest = fi
          ci_closest = ci
        End If
      Next

      ' Walks the four corners cyclically from the chosen one and repeats the first, so the closed
      ' polyline holds five points.
      Dim outline = New Polyline(5)
      Dim i As Integer = ci_closest
      For j As Integer = 0 To 3
        outline.Add(FrameViewport.Corner(i))
        i += 1
        If (i > 3) Then i = 0
      Next
      outline.Add(outline.First)

      ' In y-down coordinates a positive Z means clockwise on screen: (0,0), (1,0), (1,1) gives
      ' +1. Reversing the closed polyline keeps the start corner and flips the winding.
      Dim n = Vector3d.CrossProduct(outline(1) - outline(0), outline(2) - outline(1))
      If (n.Z < 0.0) Then outline.Reverse()

      Dim points(3) As PointF
      For i = 0 To 3
        points(i) = GH_Convert.ToPointF(outline(i))
      Next
      Return points
    End Get
  End Property

  ''' <summary>
  ''' Refreshes the preview bitmap shown inside the viewport frame. The capture has the frame's
  ''' on-screen size, taken from the edge lengths of ViewportFramePoints.
  ''' </summary>
  Private Sub UpdateViewportImage()

    Dim cvt As RhinoView = Nothing
    If Not String.IsNullOrEmpty(ViewportName) Then
      For Each view As RhinoView In RhinoDoc.ActiveDoc.Views
        If view.MainViewport.Name.Equals(ViewportName, StringComparison.OrdinalIgnoreCase) Then
          cvt = view
          Exit For
        End If
      Next
    End If

    ' A missing, empty or unmatched ViewportName falls back to the active view. The name match
    ' ignores case.
    If cvt Is Nothing Then cvt = RhinoDoc.ActiveDoc.Views.ActiveView

    ' Width comes from points 0-1 and height from points 0-3, so the capture's aspect matches
    ' whichever frame edge is currently treated as the top.
    Dim pts() As PointF = ViewportFramePoints
    Dim wi As Integer = Convert.ToInt32(GH_GraphicsUtil.Distance(pts(0), pts(1)))
    Dim hi As Integer = Convert.ToInt32(GH_GraphicsUtil.Distance(pts(0), pts(3)))

    ' At least 10 pixels per side, so a collapsed frame still yields a capture.
    wi = Math.Max(10, wi)
    hi = Math.Max(10, hi)

    ' When the capture returns Nothing, the previous ViewportImage is kept and nothing is
    ' repainted.
    Dim btm As Bitmap = cvt.CaptureToBitmap(New Size(wi, hi))
    If (btm IsNot Nothing) Then
      If (ViewportImage IsNot Nothing) Then
        ViewportImage.Dispose()
        ViewportImage = Nothing
      End If

      ' Any exception from the filter is swallowed, and the capture is still used as is.
      Try
        Dim mem As New GH_MemoryBitmap(btm)
        mem.Filter_Equalize(GH_BitmapChannel.A, CByte(255))
        mem.Release(True)
      Catch ex As Exception
      End Try

      ViewportImage = btm
      ImagePanel.Invalidate()
    End If

  End Sub

  ''' <summary>
  ''' Hit priority: crop corners, then crop edges, then viewport grips and body, then focus grips
  ''' and body, then the crop interior, else None. Crop handles therefore win over frames, and
  ''' frames win over the crop interior. Hidden frames are skipped.
  ''' </summary>
  Private Function FrameElementAt(clientPoint As System.Drawing.Point) As UXElement

    ' An empty crop rectangle offers no corner or edge handles, even when the crop display is on.
    If (ShowCropFrame) Then
      If (Not FrameCrop.IsEmpty) Then

        If (GH_GraphicsUtil.Distance(clientPoint, New PointF(FrameCrop.Left, FrameCrop.Top)) < GripRadius) Then
          Return UXElement.CropUL
        End If
        If (GH_GraphicsUtil.Distance(clientPoint, New PointF(FrameCrop.Right, FrameCrop.Top)) < GripRadius) Then
          Return UXElement.CropUR
        End If
        If (GH_GraphicsUtil.Distance(clientPoint, New PointF(FrameCrop.Right, FrameCrop.Bottom)) < GripRadius) Then
          Return UXElement.CropLR
        End If
        If (GH_GraphicsUtil.Distance(clientPoint, New PointF(FrameCrop.Left, FrameCrop.Bottom)) < GripRadius) Then
          Return UXElement.CropLL
        End If

        ' DistanceTo with True measures to the finite edge segment. A point beyond an edge's end
        ' is only caught by the corner tests above.
        Dim p As New Point3d(clientPoint.X, clientPoint.Y, 0.0)
        Dim l As Line

        l = New Rhino.Geometry.Line(FrameCrop.Left, FrameCrop.Top, 0.0, FrameCrop.Right, FrameCrop.Top, 0.0)
        If (l.DistanceTo(p, True) < GripRadius) Then
          Return UXElement.CropT
        End If

        l = New Rhino.Geometry.Line(FrameCrop.Right, FrameCrop.Top, 0.0, FrameCrop.Right, FrameCrop.Bottom, 0.0)
        If (l.DistanceTo(p, True) < GripRadius) Then
          Return UXElement.CropR
        End If

        l = New Rhino.Geometry.Line(FrameCrop.Right, FrameCrop.Bottom, 0.0, FrameCrop.Left, FrameCrop.Bottom, 0.0)
        If (l.DistanceTo(p, True) < GripRadius) Then
          Return UXElement.CropB
        End If

        l = New Rhino.Geometry.Line(FrameCrop.Left, FrameCrop.Bottom, 0.0, FrameCrop.Left, FrameCrop.Top, 0.0)
        If (l.DistanceTo(p, True) < GripRadius) Then
          Return UXElement.CropL
        End If

      End If
    End If

    If (ShowViewportFrame) Then

      Dim p As New Point3d(clientPoint.X, clientPoint.Y, 0.0)

      ' Only the diagonally opposite corners at parameters (0,0) and (1,1) carry grips, matching
      ' the two grips ImagePanel_Paint draws.
      If FrameViewport.PointAt(0, 0).DistanceTo(p) < GripRadius Then
        Return UXElement.ViewportGrip0
      End If

      If FrameViewport.PointAt(1, 1).DistanceTo(p) < GripRadius Then
        Return UXElement.ViewportGrip1
      End If

      If (FrameViewport.Contains(p) <> PointContainment.Outside) Then
        Return UXElement.ViewportContent
      End If

      ' Points just outside count as the body when within half the outline width, because the
      ' white outline straddles the boundary.
      If FrameViewport.ClosestPoint(p).DistanceTo(p) < 0.5 * FrameWidth Then
        Return UXElement.ViewportContent
      End If

    End If

    If (ShowFocusFrame) Then

      Dim p As New Point3d(clientPoint.X, clientPoint.Y, 0.0)

      If FrameFocus.PointAt(0, 0).DistanceTo(p) < GripRadius Then
        Return UXElement.FocusGrip0
      End If

      If FrameFocus.PointAt(1, 1).DistanceTo(p) < GripRadius Then
        Return UXElement.FocusGrip1
      End If

      If (FrameFocus.Contains(p) <> PointContainment.Outside) Then
        Return UXElement.FocusContent
      End If

      If FrameFocus.ClosestPoint(p).DistanceTo(p) < 0.5 * FrameWidth Then
        Return UXElement.FocusContent
      End If

    End If

    ' Tested last, so frames lying inside the crop can still be grabbed.
    If (ShowCropFrame) Then
      If (Not FrameCrop.IsEmpty) Then

        If (FrameCrop.Contains(clientPoint)) Then
          Return UXElement.CropContent
        End If

      End If
    End If

    ' None is what starts a fresh rubber-band crop in MouseMove.
    Return UXElement.None
  End Function

  ''' <summary>
  ''' For key events, which carry no mouse position. It converts the current screen cursor position
  ''' into panel coordinates.
  ''' </summary>
  Private Sub UpdateCursor()
    UpdateCursor(ImagePanel.PointToClient(Cursor.Position))
  End Sub

  ''' <summary>
  ''' Chooses the panel cursor from the element under the point. Custom cursors come from
  ''' Instances.CursorServer, stock ones from Cursors.
  ''' </summary>
  Private Sub UpdateCursor(clientPoint As System.Drawing.Point)
    Select Case FrameElementAt(clientPoint)
      Case UXElement.None
        Instances.CursorServer.AttachCursor(ImagePanel, "GH_CroppingFrame")
      Case UXElement.CropContent
        ImagePanel.Cursor = Cursors.SizeAll
      Case UXElement.CropUL, UXElement.CropLR
        ImagePanel.Cursor = Cursors.SizeNWSE
      Case UXElement.CropUR, UXElement.CropLL
        ImagePanel.Cursor = Cursors.SizeNESW
      Case UXElement.CropT, UXElement.CropB
        ImagePanel.Cursor = Cursors.SizeNS
      Case UXElement.CropL, UXElement.CropR
        ImagePanel.Cursor = Cursors.SizeWE
      Case UXElement.ViewportContent, UXElement.FocusContent
        ' Exact equality means Control and Shift held together do not count as a constraint. The
        ' same rule sets DragData.Constrain.
        If (ModifierKeys = Keys.Control OrElse ModifierKeys = Keys.Shift) Then
          Instances.CursorServer.AttachCursor(ImagePanel, "GH_DragOrthogonal")
        Else
          Instances.CursorServer.AttachCursor(ImagePanel, "GH_DragPhysical")
        End If
      Case UXElement.ViewportGrip0, UXElement.ViewportGrip1, UXElement.FocusGrip0, UXElement.FocusGrip1
        ImagePanel.Cursor = Cursors.SizeAll
      Case Else
        Instances.CursorServer.ResetCursor(ImagePanel)
    End Select
  End Sub

  ''' <summary>
  ''' A left press snapshots all frames and the handle under the pointer. That element stays fixed
  ''' for the whole drag, even after the pointer leaves it.
  ''' </summary>
  Private Sub ImagePanel_MouseDown(sender As Object, e As MouseEventArgs) Handles ImagePanel.MouseDown
    If (e.Button = Windows.Forms.MouseButtons.Left) Then
      m_drag = New DragData()
      m_drag.CroppingFrame = FrameCrop
      m_drag.FocusFrame = FrameFocus
      m_drag.ViewportFrame = FrameViewport
      m_drag.Point = e.Location
      m_drag.Point3d = New Point3d(e.Location.X, e.Location.Y, 0.0)
      m_drag.Element = FrameElementAt(e.Location)
      ' The constraint is also decided once at the press. Changing modifiers mid-drag switches the
      ' cursor but not the drag mode.
      If (ModifierKeys = Keys.Control OrElse ModifierKeys = Keys.Shift) Then
        m_drag.Constrain = True
      Else
        m_drag.Constrain = False
      End If
      Return

    End If

    ' A right press on the viewport frame opens a menu listing every view of the active document.
    ' The currently named one is checked, ignoring case.
    If (e.Button = Windows.Forms.MouseButtons.Right) Then
      If (FrameElementAt(e.Location) = UXElement.ViewportContent) Then
        Dim viewMenu As New ToolStripDropDownMenu()

        ' A Nothing ViewportName is compared as an empty string.
        Dim cvname As String = Me.ViewportName : If cvname Is Nothing Then cvname = String.Empty
        For Each v As RhinoView In RhinoDoc.ActiveDoc.Views
          Dim vname As String = v.MainViewport.Name
          Dim vchecked As Boolean = vname.Equals(cvname, StringComparison.OrdinalIgnoreCase)
          GH_DocumentObject.Menu_AppendItem(viewMenu, vname, AddressOf Menu_ViewportNameDown, True, vchecked)
        Next

        viewMenu.Show(ImagePanel, e.Location)
      End If
      Return
    End If

  End Sub

  ''' <summary>
  ''' With no button down, only the cursor is updated. A left drag dispatches on the element picked
  ''' at MouseDown.
  ''' </summary>
  Private Sub ImagePanel_MouseMove(sender As Object, e As MouseEventArgs) Handles ImagePanel.MouseMove

    If (e.Button = Windows.Forms.MouseButtons.None) Then
      UpdateCursor(e.Location)
      Return
    End If

    If (e.Button = Windows.Forms.MouseButtons.Left AndAlso m_drag IsNot Nothing) Then

      Select Case (m_drag.Element)
        Case UXElement.None
          ' A rubber-band crop from the press point to the pointer. Min/Max keep it well formed in
          ' any drag direction, and it is clipped to the panel. It also switches the crop display
          ' on, so the tool panel is repainted to highlight its button.
          Dim rec = Rectangle.FromLTRB( _
           Math.Min(m_drag.Point.X, e.X), Math.Min(m_drag.Point.Y, e.Y), _
           Math.Max(m_drag.Point.X, e.X), Math.Max(m_drag.Point.Y, e.Y))
          FrameCrop = Rectangle.Intersect(ImagePanel.ClientRectangle, rec)
          ShowCropFrame = True
          ImagePanel.Invalidate()
          ToolPanel.Invalidate()
          Return
        ' Moves the snapshot by the total pointer displacement since the press. The result is not
        ' clipped, so the crop may leave the panel; CreateImageForExport intersects it with the
        ' panel later.
        Case UXElement.CropContent
          Dim rec = m_drag.CroppingFrame
          rec.Offset(e.X - m_drag.Point.X, e.Y - m_drag.Point.Y)
          FrameCrop = rec
          ImagePanel.Invalidate()
          Return
        ' Corner drags keep the opposite corner from the snapshot, and Min/Max let the corner pass
        ' it without a negative size. For example, with a snapshot of 100,100 to 300,200, dragging
        ' the upper-left corner to (350,50) gives 300,50 to 350,200.
        Case UXElement.CropUL
          FrameCrop = Rectangle.FromLTRB( _
           Math.Min(e.X, m_drag.CroppingFrame.Right), Math.Min(e.Y, m_drag.CroppingFrame.Bottom), _
           Math.Max(e.X, m_drag.CroppingFrame.Right), Math.Max(e.Y, m_drag.CroppingFrame.Bottom))
          ImagePanel.Invalidate()
          Return
        Case UXElement.CropUR
          FrameCrop = Rectangle.FromLTRB( _
           Math.Min(m_drag.CroppingFrame.Left, e.X), Math.Min(e.Y, m_drag.CroppingFrame.Bottom), _
           Math.Max(m_drag.CroppingFrame.Left, e.X), Math.Max(e.Y, m_drag.CroppingFrame.Bottom))
          ImagePanel.Invalidate()
          Return
        Case UXElement.CropLR
          FrameCrop = Rectangle.FromLTRB( _
           Math.Min(m_drag.CroppingFrame.Left, e.X), Math.Min(m_drag.CroppingFrame.Top, e.Y), _
           Math.Max(m_drag.CroppingFrame.Left, e.X), Math.Max(m_drag.CroppingFrame.Top, e.Y))
          ImagePanel.Invalidate()
          Return
        Case UXElement.CropLL
          FrameCrop = Rectangle.FromLTRB( _
           Math.Min(e.X, m_drag.CroppingFrame.Right), Math.Min(m_drag.CroppingFrame.Top, e.Y), _
           Math.Max(e.X, m_drag.CroppingFrame.Right), Math.Max(m_drag.CroppingFrame.Top, e.Y))
          ImagePanel.Invalidate()
          Return
        ' Edge drags move one coordinate to the pointer and keep the other three from the
        ' snapshot, with the same Min/Max flipping.
        Case UXElement.CropL
          FrameCrop = Rectangle.FromLTRB( _
           Math.Min(e.X, m_drag.CroppingFrame.Right), Math.Min(m_drag.CroppingFrame.Top, m_drag.CroppingFrame.Bottom), _
           Math.Max(e.X, m_drag.CroppingFrame.Right), Math.Max(m_drag.CroppingFrame.Top, m_drag.CroppingFrame.Bottom))
          ImagePanel.Invalidate()
          Return
        Case UXElement.CropT
          FrameCrop = Rectangle.FromLTRB( _
           Math.Min(m_drag.CroppingFrame.Left, m_drag.CroppingFrame.Right), Math.Min(e.Y, m_drag.CroppingFrame.Bottom), _
           Math.Max(m_drag.CroppingFrame.Left, m_drag.CroppingFrame.Right), Math.Max(e.Y, m_drag.CroppingFrame.Bottom))
          ImagePanel.Invalidate()
          Return
        Case UXElement.CropR
          FrameCrop = Rectangle.FromLTRB( _
           Math.Min(m_drag.CroppingFrame.Left, e.X), Math.Min(m_drag.CroppingFrame.Top, m_drag.CroppingFrame.Bottom), _
           Math.Max(m_drag.CroppingFrame.Left, e.X), Math.Max(m_drag.CroppingFrame.Top, m_drag.CroppingFrame.Bottom))
          ImagePanel.Invalidate()
          Return
        Case UXElement.CropB
          FrameCrop = Rectangle.FromLTRB( _
           Math.Min(m_drag.CroppingFrame.Left, m_drag.CroppingFrame.Right), Math.Min(m_drag.CroppingFrame.Top, e.Y), _
           Math.Max(m_drag.CroppingFrame.Left, m_drag.CroppingFrame.Right), Math.Max(m_drag.CroppingFrame.Top, e.Y))
          ImagePanel.Invalidate()
          Return
        ' Body drags of the focus or viewport frame: a pure translation when constrained,
        ' otherwise move-and-rotate.
        Case UXElement.FocusContent, UXElement.ViewportContent
          If (m_drag.Constrain) Then
            Call DragConstrain(New Point3d(e.X, e.Y, 0.0))
          Else
            Call DragLoose(New Point3d(e.X, e.Y, 0.0))
          End If
          ImagePanel.Invalidate()
          Return
        ' Grip drags work in the snapshot frame's own plane, so the rotation is kept. The
        ' pointer's plane parameters become one end of each interval, and the opposite corner's
        ' parameters (p1, q1) stay as the other end.
        Case UXElement.ViewportGrip0
          Dim viewportFrame = m_drag.ViewportFrame
          Dim p0 As Double : Dim q0 As Double : viewportFrame.Plane.ClosestParameter(FrameViewport.PointAt(0, 0), p0, q0)
          Dim p1 As Double : Dim q1 As Double : viewportFrame.Plane.ClosestParameter(FrameViewport.PointAt(1, 1), p1, q1)
          Dim p As Double : Dim q As Double : viewportFrame.Plane.ClosestParameter(New Point3d(e.X, e.Y, 0.0), p, q)
          viewportFrame.X = New Interval(p, p1)
          viewportFrame.Y = New Interval(q, q1)
          FrameViewport = viewportFrame
          ImagePanel.Invalidate()
          Return

        ' Here p1 and q1 are overwritten with the pointer's parameters, while p0 and q0 keep the
        ' (0,0) corner fixed.
        Case UXElement.ViewportGrip1
          Dim viewportFrame = m_drag.ViewportFrame
          Dim p0 As Double : Dim q0 As Double : viewportFrame.Plane.ClosestParameter(FrameViewport.PointAt(0, 0), p0, q0)
          Dim p1 As Double : Dim q1 As Double : viewportFrame.Plane.ClosestParameter(FrameViewport.PointAt(1, 1), p1, q1)
          viewportFrame.Plane.ClosestParameter(New Point3d(e.X, e.Y, 0.0), p1, q1)
          viewportFrame.X = New Interval(p0, p1)
          viewportFrame.Y = New Interval(q0, q1)
          FrameViewport = viewportFrame
          ImagePanel.Invalidate()
          Return

        ' The same as the viewport grips, applied to the focus frame.
        Case UXElement.FocusGrip0
          Dim focusFrame = m_drag.FocusFrame
          Dim p0 As Double : Dim q0 As Double : focusFrame.Plane.ClosestParameter(FrameFocus.PointAt(0, 0), p0, q0)
          Dim p1 As Double : Dim q1 As Double : focusFrame.Plane.ClosestParameter(FrameFocus.PointAt(1, 1), p1, q1)
          Dim p As Double : Dim q As Double : focusFrame.Plane.ClosestParameter(New Point3d(e.X, e.Y, 0.0), p, q)
          focusFrame.X = New Interval(p, p1)
          focusFrame.Y = New Interval(q, q1)
          FrameFocus = focusFrame
          ImagePanel.Invalidate()
          Return

        Case UXElement.FocusGrip1
          Dim focusFrame = m_drag.FocusFrame
          Dim p0 As Double : Dim q0 As Double : focusFrame.Plane.ClosestParameter(FrameFocus.PointAt(0, 0), p0, q0)
          Dim p1 As Double : Dim q1 As Double : focusFrame.Plane.ClosestParameter(FrameFocus.PointAt(1, 1), p1, q1)
          focusFrame.Plane.ClosestParameter(New Point3d(e.X, e.Y, 0.0), p1, q1)
          focusFrame.X = New Interval(p0, p1)
          focusFrame.Y = New Interval(q0, q1)
          FrameFocus = focusFrame
          ImagePanel.Invalidate()
          Return

      End Select
    End If
  End Sub

  ''' <summary>
  ''' A new capture is made only at release, and only after drags that changed the viewport frame,
  ''' since the capture size follows the frame size.
  ''' </summary>
  Private Sub ImagePanel_MouseUp(sender As Object, e As MouseEventArgs) Handles ImagePanel.MouseUp
    If (e.Button = Windows.Forms.MouseButtons.Left) Then
      If (m_drag IsNot Nothing) Then
        Select Case m_drag.Element
          Case UXElement.ViewportGrip0, UXElement.ViewportGrip1, UXElement.ViewportContent
            UpdateViewportImage()
        End Select
      End If

      ' Cleared for every left release, so a later move without a press does nothing.
      m_drag = Nothing
      ImagePanel.Invalidate()
      ToolPanel.Invalidate()
    End If
  End Sub

  ''' <summary>
  ''' Menu items carry the view name as their text. It becomes the new ViewportName and triggers a
  ''' fresh capture.
  ''' </summary>
  Private Sub Menu_ViewportNameDown(sender As Object, e As EventArgs)
    Dim viewportNameMenuItem = TryCast(sender, ToolStripMenuItem)
    If (viewportNameMenuItem IsNot Nothing) Then
      Me.ViewportName = viewportNameMenuItem.Text
      UpdateViewportImage()
    End If

  End Sub

  ''' <summary>
  ''' Translates the snapshot frame by the total displacement from the press point. DragConstrain
  ''' never advances m_drag.Point3d, so the angle stays as it was at the press.
  ''' </summary>
  Private Sub DragConstrain(target As Point3d)
    Select Case (m_drag.Element)
      Case UXElement.FocusContent
        Dim xform = Transform.Translation(target - m_drag.Point3d)
        Dim frame = m_drag.FocusFrame
        frame.Transform(xform)
        FrameFocus = frame
      Case UXElement.ViewportContent
        Dim xform = Transform.Translation(target - m_drag.Point3d)
        Dim frame = m_drag.ViewportFrame
        frame.Transform(xform)
        FrameViewport = frame
    End Select
  End Sub

  ''' <summary>
  ''' Incremental: it starts from the current frame rather than the snapshot, and stores the target
  ''' in m_drag.Point3d at the end, so each move applies only the change since the previous event.
  ''' The frame is translated by the pointer delta, then rotated about the pointer by the change in
  ''' the pointer's angle around the frame centre.
  ''' </summary>
  Private Sub DragLoose(target As Point3d)
    Dim frame As Rectangle3d
    Dim pivot As Point3d
    Dim pivRad As Double
    Select Case (m_drag.Element)
      Case UXElement.FocusContent
        frame = FrameFocus
        pivot = FrameFocus.PointAt(0.5, 0.5)
        pivRad = 0.5 * FrameFocus.Corner(0).DistanceTo(FrameFocus.Corner(2))
      Case UXElement.ViewportContent
        frame = FrameViewport
        pivot = FrameViewport.PointAt(0.5, 0.5)
        pivRad = 0.5 * FrameViewport.Corner(0).DistanceTo(FrameViewport.Corner(2))
      Case Else
        Return
    End Select


    ' The angles are measured from the frame centre to the previous and the current pointer
    ' position.
    Dim pivVecStart As Double = Math.Atan2(m_drag.Point3d.Y - pivot.Y, m_drag.Point3d.X - pivot.X)
    Dim pivVecCurrent As Double = Math.Atan2(target.Y - pivot.Y, target.X - pivot.X)
    Dim angle As Double = 180.0 * (pivVecCurrent - pivVecStart) / Math.PI
    ' Wraps into -180..180 when atan2 crosses ±π. For example, going from 179° to -179° gives
    ' -358, which becomes +2.
    If (angle > 180.0) Then angle -= 360.0 Else If (angle < -180.0) Then angle += 360.0

    Dim dx As Double = target.X - m_drag.Point3d.X
    Dim dy As Double = target.Y - m_drag.Point3d.Y

    ' The rotation is scaled by (distance from the centre / half diagonal)². With a half diagonal
    ' of 100, grabbing at 100 gives factor 1 and grabbing at 50 gives 0.25. Grabbing within 20
    ' pixels of the centre gives no rotation at all.
    Dim dist As Double = pivot.DistanceTo(m_drag.Point3d)

    If (dist < 20.0) Then
      angle = 0.0
    Else
      ' Max(0.1, …) keeps a degenerate, zero-size frame from dividing by zero.
      dist = dist * dist / Math.Max(0.1, pivRad * pivRad)
      angle *= dist
    End If

    ' Rotating about the pointer after translating keeps the grabbed spot under the cursor.
    Dim xformTranslate = Transform.Translation(dx, dy, 0.0)
    Dim xformRotate = Transform.Rotation(RhinoMath.ToRadians(angle), target)

    frame.Transform(xformTranslate)
    frame.Transform(xformRotate)

    Select Case (m_drag.Element)
      Case UXElement.FocusContent
        FrameFocus = frame
      Case UXElement.ViewportContent
        FrameViewport = frame
    End Select

    m_drag.Point3d = target

  End Sub


  ''' <summary>
  ''' Visibility toggles, loaded and saved with the frame settings and flipped by the tool panel
  ''' buttons.
  ''' </summary>
  Private Property ShowVersion As Boolean
  Private Property ShowCropFrame As Boolean
  Private Property ShowFocusFrame As Boolean
  Private Property ShowViewportFrame As Boolean

  '' UX elements that we measured ourselves.
  Private ReadOnly Property RegionCropButton() As Drawing.Rectangle
    Get
      ' The crop button sits at (2,2) after UiAdjust, and each next region is shifted right by
      ' ButtonSize plus ButtonSpacing. For example, with 28 and 8 the x positions are 2, 38, 74,
      ' 110 and 146, so no two regions overlap.
      Return New Drawing.Rectangle( _
       Global_Proc.UiAdjust(2), _
       Global_Proc.UiAdjust(2), _
       ButtonSize, _
       ButtonSize)
    End Get
  End Property
  Private ReadOnly Property RegionFocusButton() As Drawing.Rectangle
    Get
      Dim bounds = RegionCropButton
      bounds.X = bounds.Right + ButtonSpacing
      bounds.Width = ButtonSize
      Return bounds
    End Get
  End Property
  Private ReadOnly Property RegionViewportButton() As Drawing.Rectangle
    Get
      Dim bounds = RegionFocusButton
      bounds.X = bounds.Right + ButtonSpacing
      bounds.Width = ButtonSize
      Return bounds
    End Get
  End Property
  Private ReadOnly Property RegionVersionButton() As Drawing.Rectangle
    Get
      Dim bounds = RegionViewportButton
      bounds.X = bounds.Right + ButtonSpacing
      bounds.Width = ButtonSize
      Return bounds
    End Get
  End Property
  Private ReadOnly Property RegionResetButton() As Drawing.Rectangle
    Get
      Dim bounds = RegionVersionButton
      bounds.X = bounds.Right + ButtonSpacing
      bounds.Width = ButtonSize
      Return bounds
    End Get
  End Property


  ''' <summary>
  ''' Hover flags, recomputed on every tool panel move, cleared on leave and read only by
  ''' ToolPanel_Paint.
  ''' </summary>
  Private Property MouseOverCropButton() As Boolean
  Private Property MouseOverFocusButton() As Boolean
  Private Property MouseOverViewportButton() As Boolean
  Private Property MouseOverVersionButton() As Boolean
  Private Property MouseOverResetButton() As Boolean

  ''' <summary>
  ''' Clears every hover highlight once the pointer leaves the tool panel.
  ''' </summary>
  Private Sub ToolPanel_MouseLeave(sender As Object, e As EventArgs) Handles ToolPanel.MouseLeave
    Me.MouseOverCropButton = False
    Me.MouseOverFocusButton = False
    Me.MouseOverViewportButton = False
    Me.MouseOverVersionButton = False
    Me.MouseOverResetButton = False

    Me.ToolPanel.Invalidate()
  End Sub
  ''' <summary>
  ''' Recomputes all five hover flags against the button regions; at most one can be true because
  ''' the regions do not overlap.
  ''' </summary>
  Private Sub ToolPanel_MouseMove(sender As Object, e As MouseEventArgs) Handles ToolPanel.MouseMove
    Me.MouseOverCropButton = Me.RegionCropButton.Contains(e.Location)
    Me.MouseOverFocusButton = Me.RegionFocusButton.Contains(e.Location)
    Me.MouseOverViewportButton = Me.RegionViewportButton.Contains(e.Location)
    Me.MouseOverVersionButton = Me.RegionVersionButton.Contains(e.Location)
    Me.MouseOverResetButton = Me.RegionResetButton.Contains(e.Location)

    Me.ToolPanel.Invalidate()
  End Sub
  ''' <summary>
  ''' Toggles whichever button region holds the press; since the regions do not overlap, at most one
  ''' branch runs.
  ''' </summary>
  Private Sub ToolPanel_MouseDown(sender As Object, e As MouseEventArgs) Handles ToolPanel.MouseDown
    If Me.RegionCropButton.Contains(e.Location) Then
      Me.ShowCropFrame = Not Me.ShowCropFrame

      Me.ImagePanel.Invalidate()
      Me.ToolPanel.Invalidate()
    End If
    If Me.RegionFocusButton.Contains(e.Location) Then
      Me.ShowFocusFrame = Not Me.ShowFocusFrame

      Me.ImagePanel.Invalidate()
      Me.ToolPanel.Invalidate()
    End If
    If Me.RegionViewportButton.Contains(e.Location) Then
      Me.ShowViewportFrame = Not Me.ShowViewportFrame

      Me.ImagePanel.Invalidate()
      Me.ToolPanel.Invalidate()
    End If
    If Me.RegionVersionButton.Contains(e.Location) Then
      Me.ShowVersion = Not Me.ShowVersion

      Me.ImagePanel.Invalidate()
      Me.ToolPanel.Invalidate()
    End If
    ' Reset wipes the stored settings, persists the empty store and reloads it. Every frame and
    ' toggle therefore returns to the defaults written into LoadSettings.
    If Me.RegionResetButton.Contains(e.Location) Then
      Dim server As New GH_SettingsServer("grasshopper_quickexport")
      server.Clear()
      server.WritePersistentSettings()
      LoadSettings()

      Me.ImagePanel.Invalidate()
      Me.ToolPanel.Invalidate()
    End If
  End Sub
  ''' <summary>
  ''' Toggle buttons stay highlighted while their feature is on. The reset button has no state, so
  ''' it only highlights on hover.
  ''' </summary>
  Private Sub ToolPanel_Paint(sender As Object, e As PaintEventArgs) Handles ToolPanel.Paint
    e.Graphics.SmoothingMode = SmoothingMode.HighQuality
    e.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText

    GH_GraphicsUtil.RenderHighlightBox(e.Graphics, Me.RegionCropButton, 2, Me.ShowCropFrame, Me.MouseOverCropButton Or Me.ShowCropFrame)
    GH_GraphicsUtil.RenderHighlightBox(e.Graphics, Me.RegionFocusButton, 2, Me.ShowFocusFrame, Me.MouseOverFocusButton Or Me.ShowFocusFrame)
    GH_GraphicsUtil.RenderHighlightBox(e.Graphics, Me.RegionViewportButton, 2, Me.ShowViewportFrame, Me.MouseOverViewportButton Or Me.ShowViewportFrame)
    GH_GraphicsUtil.RenderHighlightBox(e.Graphics, Me.RegionVersionButton, 2, Me.ShowVersion, Me.MouseOverVersionButton Or Me.ShowVersion)
    GH_GraphicsUtil.RenderHighlightBox(e.Graphics, Me.RegionResetButton, 2, Me.MouseOverResetButton, Me.MouseOverResetButton)

    GH_GraphicsUtil.RenderIcon(e.Graphics, Me.RegionCropButton, My.Resources.Res_GUI.CroppingFrame_24x24)
    GH_GraphicsUtil.RenderIcon(e.Graphics, Me.RegionFocusButton, My.Resources.Res_GUI.FocusFrame_24x24)
    GH_GraphicsUtil.RenderIcon(e.Graphics, Me.RegionViewportButton, My.Resources.Res_GUI.ViewportFrame_24x24)
    GH_GraphicsUtil.RenderIcon(e.Graphics, Me.RegionVersionButton, My.Resources.Res_GUI.DisplayVersion_24x24)
    GH_GraphicsUtil.RenderIcon(e.Graphics, Me.RegionResetButton, My.Resources.Res_GUI.ForgetSettings_24x24)
  End Sub
  ''' <summary>
  ''' Tooltips are chosen by which button region holds the pointer.
  ''' </summary>
  Private Sub ToolbarTooltip_PopulateTooltip(sender As Object, e As GH_TooltipDisplayEventArgs) Handles ToolPanelTooltip.PopulateTooltip
    If (Me.RegionCropButton.Contains(e.Point)) Then
      e.Title = "Cropping Frame"
      e.Text = "Click to toggle the cropping frame"
      e.Description = "The exported image will be limited to the cropping frame."
      e.Icon = My.Resources.Res_GUI.CroppingFrame_24x24
      Return
    End If
    If (Me.RegionFocusButton.Contains(e.Point)) Then
      e.Title = "Focus Frame"
      e.Text = "Click to toggle the focus frame"
      e.Description = "Everything outside the focus frame will be drawn slightly subdued."
      e.Icon = My.Resources.Res_GUI.FocusFrame_24x24
      Return
    End If
    If (Me.RegionViewportButton.Contains(e.Point)) Then
      e.Title = "Viewport Frame"
      e.Text = "Click to toggle the Rhino viewport frame"
      e.Description = "The viewport frame will contain a copy of the currently active viewport."
      e.Icon = My.Resources.Res_GUI.ViewportFrame_24x24
      Return
    End If
    If (Me.RegionVersionButton.Contains(e.Point)) Then
      e.Title = "Version Code"
      e.Text = "Click to toggle the Grasshopper version code"
      e.Icon = My.Resources.Res_GUI.DisplayVersion_24x24
      Return
    End If
    If (Me.RegionResetButton.Contains(e.Point)) Then
      e.Title = "Erase Custom Settings"
      e.Text = "Revert all frame and cropping settings to default"
      e.Icon = My.Resources.Res_GUI.ForgetSettings_24x24
    End If
  End Sub
  ''' <summary>
  ''' Tooltips follow the same hit test as cursors and drags. Only body hits add a Description about
  ''' the Control/Shift constraint.
  ''' </summary>
  Private Sub Tooltip_PopulateTooltip(sender As Object, e As GH_TooltipDisplayEventArgs) Handles ImagePanelTooltip.PopulateTooltip

    Select Case FrameElementAt(e.Point)
      Case UXElement.None
        e.Icon = My.Resources.Res_GUI.CroppingFrame_24x24
        e.Title = "Cropping Frame"
        e.Text = "Click and drag to define a new cropping frame"

      Case UXElement.CropContent
        e.Icon = My.Resources.Res_GUI.CroppingFrame_24x24
        e.Title = "Cropping Frame"
        e.Text = "Click and drag to move the cropping frame"

      Case UXElement.CropL
        e.Icon = My.Resources.Res_GUI.CroppingFrame_24x24
        e.Title = "Cropping Frame"
        e.Text = "Click and drag to adjust the cropping frame left edge"
      Case UXElement.CropR
        e.Icon = My.Resources.Res_GUI.CroppingFrame_24x24
        e.Title = "Cropping Frame"
        e.Text = "Click and drag to adjust the cropping frame right edge"
      Case UXElement.CropT
        e.Icon = My.Resources.Res_GUI.CroppingFrame_24x24
        e.Title = "Cropping Frame"
        e.Text = "Click and drag to adjust the cropping frame top edge"
      Case UXElement.CropB
        e.Icon = My.Resources.Res_GUI.CroppingFrame_24x24
        e.Title = "Cropping Frame"
        e.Text = "Click and drag to adjust the cropping frame bottom edge"

      Case UXElement.CropUL, UXElement.CropLL, UXElement.CropLR, UXElement.CropUR
        e.Icon = My.Resources.Res_GUI.CroppingFrame_24x24
        e.Title = "Cropping Frame"
        e.Text = "Click and drag to adjust the cropping frame corner"

      Case UXElement.ViewportContent
        e.Icon = My.Resources.Res_GUI.ViewportFrame_24x24
        e.Title = "Viewport Frame"
        e.Text = "Click and drag to move the viewport frame"
        e.Description = "Hold Control or Shift to move the frame without rotation"
      Case UXElement.ViewportGrip0, UXElement.ViewportGrip1
        e.Icon = My.Resources.Res_GUI.ViewportFrame_24x24
        e.Title = "Viewport Frame"
        e.Text = "Click and drag to move the corners of the viewport frame"

      Case UXElement.FocusContent
        e.Icon = My.Resources.Res_GUI.FocusFrame_24x24
        e.Title = "Focus Frame"
        e.Text = "Click and drag to move the focus frame"
        e.Description = "Hold Control or Shift to move the frame without rotation"
      Case UXElement.FocusGrip0, UXElement.FocusGrip1
        e.Icon = My.Resources.Res_GUI.FocusFrame_24x24
        e.Title = "Focus Frame"
        e.Text = "Click and drag to move the corners of the focus frame"

    End Select

  End Sub
  ''' <summary>
  ''' Paint order: focus dimming, viewport preview, crop shading, then version text. The crop
  ''' shading therefore darkens frames lying outside the crop.
  ''' </summary>
  Private Sub ImagePanel_Paint(sender As Object, e As PaintEventArgs) Handles ImagePanel.Paint

    If (ShowFocusFrame) Then
      e.Graphics.SmoothingMode = SmoothingMode.HighQuality
      PaintFocus(e.Graphics)
      PaintGrip(e.Graphics, FrameFocus.PointAt(0, 0))
      PaintGrip(e.Graphics, FrameFocus.PointAt(1, 1))
    End If

    If (ShowViewportFrame) Then
      e.Graphics.SmoothingMode = SmoothingMode.HighQuality
      PaintViewport(e.Graphics)
      PaintGrip(e.Graphics, FrameViewport.PointAt(0, 0))
      PaintGrip(e.Graphics, FrameViewport.PointAt(1, 1))
    End If

    If (ShowCropFrame) Then
      PaintCrop(e.Graphics)
    End If

    ' The version text is right- and bottom-aligned inside the crop, inset by 2 pixels. It uses
    ' the whole panel when the crop is hidden or empty.
    If (ShowVersion) Then
      Dim rec = FrameCrop : If (rec.IsEmpty OrElse Not ShowCropFrame) Then rec = New Rectangle(0, 0, ImagePanel.ClientSize.Width, ImagePanel.ClientSize.Height)

      rec.Inflate(-2, -2)
      Dim textFormat = New StringFormat(StringFormatFlags.NoWrap) : textFormat.Trimming = StringTrimming.None
      textFormat.Alignment = StringAlignment.Far
      textFormat.LineAlignment = StringAlignment.Far
      e.Graphics.DrawString(Versioning.VersionString, GH_FontServer.Large, Brushes.White, rec, textFormat)
      textFormat.Dispose()
    End If
  End Sub

  ''' <summary>
  ''' Dims everything outside the focus polygon and outlines it in white.
  ''' </summary>
  Private Sub PaintFocus(canvas As Graphics)
    Dim pts() = FocusFramePoints

    Dim fgp As New GraphicsPath()
    fgp.AddPolygon(pts)

    ' With the default alternate fill mode, the polygon added inside the large rectangle becomes a
    ' hole. Only the area outside the frame is filled grey. The rectangle overshoots the panel on
    ' every side.
    Dim bgp As New GraphicsPath()
    bgp.AddRectangle(New Rectangle(-10, -10, ImagePanel.ClientSize.Width + 50, ImagePanel.ClientSize.Height + 50))
    bgp.AddPolygon(pts)

    Dim bgb As New SolidBrush(Color.FromArgb(100, Color.Gray))
    canvas.FillPath(bgb, bgp)
    bgb.Dispose()
    bgp.Dispose()

    Dim fgc As New Pen(Color.White, CSng(FrameWidth))
    fgc.LineJoin = LineJoin.Round
    canvas.DrawPath(fgc, fgp)
    fgc.Dispose()
    fgp.Dispose()
  End Sub

  ''' <summary>
  ''' Draws the captured view inside the viewport frame, or a solid fill while no capture exists.
  ''' </summary>
  Private Sub PaintViewport(canvas As Graphics)
    Dim pts() = ViewportFramePoints
    Dim bmp = ViewportImage
    Dim fgp As New GraphicsPath()
    fgp.AddPolygon(pts)

    If (bmp Is Nothing) Then
      canvas.FillPath(Brushes.HotPink, fgp)
    Else
      ' The three points set the image's upper-left, upper-right and lower-left corners. They rely
      ' on the clockwise order from ViewportFramePoints.
      canvas.DrawImage(bmp, New PointF() {pts(0), pts(1), pts(3)})
    End If

    Dim fgc As New Pen(Color.White, CSng(FrameWidth))
    fgc.LineJoin = LineJoin.Round
    canvas.DrawPath(fgc, fgp)
    fgc.Dispose()
    fgp.Dispose()
  End Sub

  ''' <summary>
  ''' A faint wide dark ring under a white disc with a black border, centred on a frame corner.
  ''' </summary>
  Private Sub PaintGrip(canvas As Graphics, center As Point3d)
    Dim rp = GH_Convert.ToPointF(center)
    Dim re As New RectangleF(rp.X - GripRadius, rp.Y - GripRadius, CSng(GripRadius * 2), CSng(GripRadius * 2))

    Dim d1 As New Pen(Color.FromArgb(30, Color.Black), 4.0F)
    canvas.DrawEllipse(d1, re)
    d1.Dispose()

    canvas.FillEllipse(Brushes.White, re)

    Dim d2 As New Pen(Color.Black, 2.0F)
    canvas.DrawEllipse(d2, re)
    d2.Dispose()
  End Sub

  ''' <summary>
  ''' Shades the panel outside the crop, again using the alternate-fill hole, then draws a dashed
  ''' outline.
  ''' </summary>
  Private Sub PaintCrop(canvas As Graphics)
    If (FrameCrop.IsEmpty) Then Return

    ' Smoothing is turned off so the rectangle edges land on whole pixels.
    canvas.SmoothingMode = SmoothingMode.None
    Dim shade As New GraphicsPath()
    shade.AddRectangle(ImagePanel.ClientRectangle)
    shade.AddRectangle(FrameCrop)

    Dim shadeBrush As New SolidBrush(Color.FromArgb(80, 80, 80, 220))
    canvas.FillPath(shadeBrush, shade)
    shadeBrush.Dispose()

    shade.Dispose()

    Dim framePen As New Pen(Color.FromArgb(0, 0, 150), 1.0F) With {.DashPattern = {3.0F, 1.0F}}
    canvas.DrawRectangle(framePen, FrameCrop)
    framePen.Dispose()
  End Sub

  ''' <summary>
  ''' The exported image is written as PNG only when the dialog returns OK. Settings are saved and
  ''' this form closes with OK even when the file dialog is cancelled or there is no image.
  ''' </summary>
  Private Sub ButtonSave_Click(sender As Object, e As EventArgs) Handles ButtonSave.Click

    Dim btm As Bitmap = CreateImageForExport()
    If (btm IsNot Nothing) Then
      Dim dialog As New SaveFileDialog()
      dialog.Title = "Grasshopper Canvas Image"

      ' The time is formatted with semicolons, because colons are not allowed in Windows file
      ' names.
      dialog.FileName = String.Format("Canvas at {0:HH};{0:mm};{0:ss}", DateTime.Now())
      dialog.Filter = "Images|*.png"

      Dim result = dialog.ShowDialog(Me)
      If (result = DialogResult.OK) Then
        btm.Save(dialog.FileName, Imaging.ImageFormat.Png)
      End If
      dialog.Dispose()
      btm.Dispose() : btm = Nothing
    End If

    Call SaveSettings()
    Me.DialogResult = Windows.Forms.DialogResult.OK
  End Sub

  ''' <summary>
  ''' Puts the exported image on the clipboard, then disposes the local bitmap. Settings are saved
  ''' and the form closes exactly as after a save.
  ''' </summary>
  Private Sub CopyButton_Click(sender As Object, e As EventArgs) Handles CopyButton.Click

    Dim btm As Bitmap = CreateImageForExport()
    If (btm IsNot Nothing) Then
      Clipboard.SetImage(btm)

      btm.Dispose() : btm = Nothing
    End If

    Call SaveSettings()
    Me.DialogResult = Windows.Forms.DialogResult.OK
  End Sub

  ''' <summary>
  ''' Renders the canvas image and the enabled overlays into a new 32-bit ARGB bitmap, which the
  ''' caller must dispose. It returns Nothing when there is no canvas image.
  ''' </summary>
  Private Function CreateImageForExport() As Bitmap

    If CanvasImage Is Nothing Then Return Nothing

    Dim img As Bitmap = Nothing
    Dim ofsx As Integer = 0
    Dim ofsy As Integer = 0
    Dim rec As Rectangle = FrameCrop
    ' Without a usable crop, the output has the full canvas size and no offset.
    If Not ShowCropFrame Or rec.IsEmpty Then
      rec = New Rectangle(0, 0, CanvasImage.Width, CanvasImage.Height)
      img = New Bitmap(CanvasImage.Width, CanvasImage.Height, Imaging.PixelFormat.Format32bppArgb)
    Else
      ' The crop is clipped to the panel. The negative offsets shift all drawing so the crop's
      ' top-left lands at (0,0). For example, a crop of (100,50,400,300) yields a 400x300 bitmap
      ' with the canvas drawn at (-100,-50).
      rec = Rectangle.Intersect(rec, ImagePanel.ClientRectangle)
      If rec.IsEmpty Then rec = New Rectangle(0, 0, CanvasImage.Width, CanvasImage.Height)
      img = New Bitmap(rec.Width, rec.Height, Imaging.PixelFormat.Format32bppArgb)

      ofsx = -rec.X
      ofsy = -rec.Y
    End If


    ' The canvas is drawn at its own size, and the frame points below are shifted by the same
    ' offsets into output coordinates.
    Dim gfx As Graphics = Graphics.FromImage(img)
    gfx.DrawImage(CanvasImage, ofsx, ofsy, CanvasImage.Width, CanvasImage.Height)

    If (ShowFocusFrame) Then

      Dim gpt As New GraphicsPath()
      Dim pts() = FocusFramePoints
      For i As Integer = 0 To pts.Length - 1
        pts(i) = New PointF(pts(i).X + ofsx, pts(i).Y + ofsy)
      Next
      gpt.AddPolygon(pts)

      ' The whole output is blurred, greyed and reduced in contrast first. The memory bitmap is
      ' released before gfx draws on the same bitmap again.
      Dim mem As New GH_MemoryBitmap(img)
      mem.Filter_Blur(FocusBlurring, FocusBlurWeight0, FocusBlurWeight1)
      mem.Filter_GreyScale(FocusGreyscale)
      mem.Filter_Contrast(GH_BitmapChannel.RGB, FocusContrast)
      mem.Release(True)

      ' Shadow first, then the unfiltered canvas clipped to the frame polygon restores the sharp
      ' interior, then the white outline on top. Drawing the interior before the filter would get
      ' it subdued too.
      DrawFrameBackground(gfx, img, gpt)
      gfx.SetClip(gpt)
      gfx.DrawImage(CanvasImage, ofsx, ofsy, CanvasImage.Width, CanvasImage.Height)
      gfx.ResetClip()
      DrawFrameForeground(gfx, gpt)

    End If

    ' The viewport overlay is captured afresh here instead of reusing the preview ViewportImage.
    If (ShowViewportFrame) Then
      Dim gpt As New GraphicsPath() : Dim pts() = ViewportFramePoints
      For i As Integer = 0 To pts.Length - 1
        pts(i) = New PointF(pts(i).X + ofsx, pts(i).Y + ofsy)
      Next
      gpt.AddPolygon(pts)

      ' The same view lookup as UpdateViewportImage; both must follow the same rule so the preview
      ' and the export show the same view.
      Dim cvt As RhinoView = Nothing
      If Not String.IsNullOrEmpty(Me.ViewportName) Then
        For Each view As RhinoView In RhinoDoc.ActiveDoc.Views
          If view.MainViewport.Name.Equals(Me.ViewportName, StringComparison.OrdinalIgnoreCase) Then
            cvt = view
            Exit For
          End If
        Next
      End If

      If cvt Is Nothing Then cvt = RhinoDoc.ActiveDoc.Views.ActiveView

      Dim wi As Integer = Convert.ToInt32(GH_GraphicsUtil.Distance(pts(0), pts(1)))
      Dim hi As Integer = Convert.ToInt32(GH_GraphicsUtil.Distance(pts(0), pts(3)))

      ' Captured at twice the frame's size and reduced with bicubic interpolation when drawn into
      ' the parallelogram.
      Dim btm As Bitmap = cvt.CaptureToBitmap(New Size(2 * wi, 2 * hi))
      If (btm IsNot Nothing) Then
        DrawFrameBackground(gfx, img, gpt)
        gfx.InterpolationMode = InterpolationMode.HighQualityBicubic
        gfx.DrawImage(btm, New PointF() {pts(0), pts(1), pts(3)})
        btm.Dispose()
        DrawFrameForeground(gfx, gpt)

      End If

    End If

    ' The version text is built on its own padded bitmap: semi-transparent black text blurred into
    ' a soft halo, then white text on top.
    If (ShowVersion) Then
      Dim txt As String = Versioning.VersionString
      Dim fnt As Font = Grasshopper.Kernel.GH_FontServer.Large
      Dim siz As Size = Kernel.GH_Convert.ToSize(Kernel.GH_FontServer.MeasureString(txt, fnt))
      Dim rec2 As New Rectangle(0, 0, siz.Width + 10, siz.Height + 10)

      ' The bitmap is 10 pixels larger than the measured text, leaving 5 pixels of padding per
      ' side for the blur to spread into.
      Dim b2 As New Bitmap(rec2.Width, rec2.Height, Imaging.PixelFormat.Format32bppArgb)
      Dim g2 As Graphics = Graphics.FromImage(b2)
      g2.Clear(Color.Transparent)
      g2.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

      Dim b As New SolidBrush(Color.FromArgb(200, Color.Black))
      g2.DrawString(txt, fnt, b, rec2, GH_TextRenderingConstants.CenterCenter)

      Dim m As New GH_MemoryBitmap(b2)
      m.Filter_Blur(6)
      m.Release(True)

      g2.DrawString(txt, fnt, Brushes.White, rec2, GH_TextRenderingConstants.CenterCenter)

      ' Placed 5 pixels past the right and bottom edges, so the padding there is cut off and the
      ' text itself ends flush with the corner. For example, 80x20 text gives a 90x30 bitmap drawn
      ' at x = 315 on a 400-wide image, with the text covering 320 to 400.
      gfx.DrawImage(b2, img.Width - b2.Width + 5, img.Height - b2.Height + 5, b2.Width, b2.Height)

      b.Dispose()
      g2.Dispose()
      b2.Dispose()
    End If

    gfx.Dispose() : gfx = Nothing
    Return img

  End Function

  ''' <summary>
  ''' Casts a soft drop shadow under a frame. The frame path is filled and stroked in black on a
  ''' transparent mask the size of the output, offset 2 pixels down-right, blurred, and composited
  ''' at (0,0). Source is used only for its size.
  ''' </summary>
  Private Sub DrawFrameBackground(canvas As Graphics, source As Bitmap, framePath As GraphicsPath)

    Dim mask As New Bitmap(source.Width, source.Height, Imaging.PixelFormat.Format32bppArgb)
    ' ShadowStrength is clamped to the valid alpha range 0–255.
    Dim shadowColor = Color.FromArgb(Math.Min(Math.Max(0, ShadowStrength), 255), Color.Black)
    Dim g As Graphics = Graphics.FromImage(mask)
    Dim shadowPen = New Pen(shadowColor, CSng(FrameWidth - 2))
    Dim shadowBrush = New SolidBrush(shadowColor)
    ' The path is cloned so the 2-pixel offset does not move the caller's path, which
    ' DrawFrameForeground still needs.
    Dim shadowPath = DirectCast(framePath.Clone(), GraphicsPath)
    Dim offset = New System.Drawing.Drawing2D.Matrix()
    offset.Translate(2.0F, 2.0F)
    shadowPath.Transform(offset)
    g.Clear(Color.Transparent)
    g.FillPath(shadowBrush, shadowPath)
    g.DrawPath(shadowPen, shadowPath)
    offset.Dispose()
    shadowPath.Dispose()
    shadowPen.Dispose()
    shadowBrush.Dispose()
    g.Dispose()

    Dim mem = New GH_MemoryBitmap(mask)
    mem.Filter_Blur(ShadowBlurring)
    mem.Release(True)

    ' The mask covers the whole output, so the shadow can spread past the frame edge.
    canvas.DrawImage(mask, 0, 0, mask.Width, mask.Height)
    mask.Dispose()
  End Sub

  ''' <summary>
  ''' The white outline with rounded joins, in the same style as the on-screen frames in PaintFocus
  ''' and PaintViewport.
  ''' </summary>
  Private Sub DrawFrameForeground(canvas As Graphics, framePath As GraphicsPath)
    canvas.SmoothingMode = SmoothingMode.HighQuality

    Dim framePen As New Pen(Color.White, CSng(FrameWidth))
    framePen.LineJoin = LineJoin.Round
    canvas.DrawPath(framePen, framePath)

    framePen.Dispose()
  End Sub

End Class
End Namespace
