' Presents one row per available upgrade for the components in a document: an on/off checkbox, the
' old and new component icons with an arrow between them, and the old name with how many objects
' use it. Rows are built lazily by EnsureUpgraders after Document is set, and assigning Document
' discards them. Every paint re-lays the rows in 28-pixel bands shifted by the scroll offset, and
' the mouse and tooltip handlers hit-test those same regions. Upgraders hands back only the rows
' left checked.
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports System.Drawing.Drawing2D

Namespace Grasshopper.GUI
Public Class GH_UpgradeComponentControl
  Inherits GH_DoubleBufferedPanel

  ''' <summary>
  ''' Per-row state: the upgrader, its on-screen band, whether it is checked, and how many document
  ''' objects it matches; the derived regions split Region left to right.
  ''' </summary>
  Private Class UpgraderUI
    Public Upgrader As IGH_UpgradeObject
    Public Region As Rectangle
    Public Active As Boolean
    Public Count As Integer
    Public ProxyFrom As IGH_ObjectProxy
    Public ProxyTo As IGH_ObjectProxy
    Public Sub New(ByVal upgradeObject As IGH_UpgradeObject)
      Me.Upgrader = upgradeObject
      Me.Active = True
      Me.Count = 1
      ' Proxies are resolved once here; EnsureUpgraders drops the row when either is Nothing, so
      ' painting and tooltips use both without checks.
      Me.ProxyFrom = Instances.ComponentServer.EmitObjectProxy(upgradeObject.UpgradeFrom)
      Me.ProxyTo = Instances.ComponentServer.EmitObjectProxy(upgradeObject.UpgradeTo)
    End Sub

    Public ReadOnly Property CheckRegion As Rectangle
      Get
        Dim rc = Me.Region
        rc.Width = 20
        Return rc
      End Get
    End Property
    Public ReadOnly Property IconFromRegion As Rectangle
      Get
        Dim rc = Me.CheckRegion
        rc.X = rc.Right
        rc.Width = 28
        Return rc
      End Get
    End Property
    Public ReadOnly Property ArrowRegion As Rectangle
      Get
        Dim rc = Me.IconFromRegion
        rc.X = rc.Right
        rc.Width = 16
        Return rc
      End Get
    End Property
    Public ReadOnly Property IconToRegion As Rectangle
      Get
        Dim rc = Me.ArrowRegion
        rc.X = rc.Right
        rc.Width = 28
        Return rc
      End Get
    End Property
    ''' <summary>
    ''' Takes whatever width remains after the fixed 20+28+16+28 = 92 pixels; e.g. a row from X 0 to
    ''' 288 gives a name box at X 92, width 196.
    ''' </summary>
    Public ReadOnly Property NameRegion As Rectangle
      Get
        Dim rc = Me.IconToRegion
        rc.X = rc.Right
        rc.Width = Me.Region.Right - rc.X
        Return rc
      End Get
    End Property
  End Class

  Public Sub New()
    MyBase.New()
  End Sub

  Private m_doc As GH_Document
  Private m_upgraders As List(Of UpgraderUI)
  Public Property Document As GH_Document
    Get
      Return m_doc
    End Get
    Set(ByVal value As GH_Document)
      m_doc = value
      m_upgraders = Nothing
    End Set
  End Property
  ''' <summary>
  ''' Builds a new list on each call, filtered to checked rows, in the order their source components
  ''' were first met in the document.
  ''' </summary>
  Public ReadOnly Property Upgraders As List(Of IGH_UpgradeObject)
    Get
      EnsureUpgraders()
      Dim rc = New List(Of IGH_UpgradeObject)
      For Each uiobject In m_upgraders
        If (uiobject.Active) Then
          rc.Add(uiobject.Upgrader)
        End If
      Next
      Return rc
    End Get
  End Property
  Private Sub EnsureUpgraders()
    If (Not m_upgraders Is Nothing) Then Return
    m_upgraders = New List(Of UpgraderUI)

    ' An absent or empty document leaves an empty but non-Nothing list, so callers can iterate
    ' without a null check.
    If (m_doc Is Nothing) OrElse (m_doc.ObjectCount = 0) Then Return

    For i = 0 To m_doc.ObjectCount - 1
      Dim obj = m_doc.Objects(i)
      Dim cmpid = obj.ComponentGuid

      ' A further object of an already listed component type only bumps that row's count; e.g.
      ' three objects of one upgradable type give a single row showing ×3.
      For Each uiobject In m_upgraders
        If (uiobject.Upgrader.UpgradeFrom = cmpid) Then
          uiobject.Count += 1
          GoTo continue_for
        End If
      Next

      Dim up = Instances.ComponentServer.FindUpgrader(cmpid)
      If (up Is Nothing) Then
        Continue For
      End If

      Dim ui = New UpgraderUI(up)
      ' Rows whose source or target proxy cannot be emitted are skipped, and a later object of the
      ' same type repeats the lookup since no row exists to count it.
      If (ui.ProxyFrom Is Nothing) OrElse (ui.ProxyTo Is Nothing) Then
        Continue For
      End If

      m_upgraders.Add(ui)
continue_for:
    Next

  End Sub
  Private Sub LayoutUpgraders()
    EnsureUpgraders()
    If (m_upgraders.Count = 0) Then
      Return
    End If

    Dim r_left = Me.ClientRectangle.Left
    ' Rows end where the scroll rail begins, so rows and rail do not overlap.
    Dim r_right = Me.ClientRectangle.Right - ScrollRail.Width
    Dim r_top = Me.ClientRectangle.Top
    Dim r_last = m_upgraders.Count - 1

    For i = 0 To r_last
      m_upgraders(i).Region = Rectangle.FromLTRB(r_left, r_top, r_right, r_top + 28)
      r_top += 28
    Next
    ' The combined height of all rows, e.g. 84 pixels for three rows, becomes the scroll content
    ' while the rail height is the visible extent.
    Dim bounds = Rectangle.Union(m_upgraders(0).Region, m_upgraders(r_last).Region)

    m_scroll.Display = ScrollRail.Height
    m_scroll.Content = bounds.Height
    ' Every row is shifted by the same content offset, so Region values are only meaningful after
    ' this method has run in a paint.
    Dim offset = CType(m_scroll.ContentOffset, Integer)
    For Each upgrader In m_upgraders
      upgrader.Region.Offset(0, offset)
    Next


  End Sub

  Private ReadOnly Property ScrollRail As Rectangle
    Get
      Dim rc As Rectangle = Me.ClientRectangle
      rc.X = rc.Right - 12
      rc.Width = 12
      Return rc
    End Get
  End Property
  Private ReadOnly Property ScrollGrip As Rectangle
    Get
      Dim rc As Rectangle = ScrollRail
      rc.Inflate(-2, -2)
      rc = m_scroll.ScrollBar(rc)
      Return rc
    End Get
  End Property
  Private m_scroll As New GH_ScrollBarVerticalBase()
  Private m_scrolling As Boolean = False
  Private Sub GH_UpgradeComponentControl_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
    ' A left press on the grip starts a drag and returns, so the same click cannot also toggle a
    ' checkbox.
    m_scrolling = False
    If (e.Button = MouseButtons.Left) Then
      If (ScrollGrip.Contains(e.Location)) Then
        m_scroll.BeginDrag(ScrollRail, e.Y)
        m_scrolling = True
        Return
      End If
    End If

    ' m_upgraders stays Nothing until the first paint or Upgraders access, so clicks before then
    ' do nothing.
    If (e.Button = MouseButtons.Left) AndAlso (Not m_upgraders Is Nothing) Then
      For Each uiobject In m_upgraders
        If (uiobject.CheckRegion.Contains(e.Location)) Then
          uiobject.Active = Not uiobject.Active
          Me.Invalidate()
          Return
        End If
      Next
    End If
  End Sub
  Private Sub GH_UpgradeComponentControl_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
    If (m_scrolling AndAlso m_scroll.ContinueDrag(e.Y)) Then
      Me.Invalidate()
    End If
  End Sub
  Private Sub GH_UpgradeComponentControl_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
    m_scrolling = False
  End Sub


  Public Sub PopulateTooltip(ByVal sender As Object, ByVal e As GH_TooltipDisplayEventArgs)
    ' Only the checkbox and the two icon areas fill the tooltip; the arrow, the name and the
    ' scroll rail leave the event untouched.
    If (ScrollRail.Contains(e.Point)) Then Return

    If (Not m_upgraders Is Nothing) Then
      For Each uiobject In m_upgraders
        If (uiobject.Region.Contains(e.Point)) Then
          If (uiobject.CheckRegion.Contains(e.Point)) Then
            e.Text = "Click to (de)activate this upgrader"
            Return
          End If
          If (uiobject.IconFromRegion.Contains(e.Point)) Then
            e.Icon = uiobject.ProxyFrom.Icon
            e.Title = uiobject.ProxyFrom.Desc.Name
            e.Text = uiobject.ProxyFrom.Desc.Description
            Return
          End If
          If (uiobject.IconToRegion.Contains(e.Point)) Then
            e.Icon = uiobject.ProxyTo.Icon
            e.Title = uiobject.ProxyTo.Desc.Name
            e.Text = uiobject.ProxyTo.Desc.Description
            Return
          End If
        End If
      Next
    End If
  End Sub
  ''' <summary>
  ''' Left empty because OnPaint clears the whole surface with BackColor itself.
  ''' </summary>
  Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
  End Sub
  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
    e.Graphics.Clear(Me.BackColor)
    e.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
    e.Graphics.SmoothingMode = SmoothingMode.HighQuality

    ' Layout runs before the grip is drawn because it feeds the content and display sizes to
    ' m_scroll.
    LayoutUpgraders()

    Dim gp = GH_CapsuleRenderEngine.CreateRoundedRectangle(ScrollGrip, 2)
    e.Graphics.FillPath(SystemBrushes.ControlDark, gp)
    gp.Dispose()

    Dim sf_bounds = GH_TextRenderingConstants.NearCenter
    For Each upgrader In m_upgraders

      If (upgrader.Region.Bottom < Me.ClientRectangle.Top) Then
        Continue For
      End If
      ' Rows are in ascending order, so the first one below the view ends painting.
      If (upgrader.Region.Top > Me.ClientRectangle.Bottom) Then
        Return
      End If

      Dim rc = upgrader.CheckRegion
      ' Centres a 14-pixel checkbox in the 20-pixel check column; for a row at X 0, Y 0 the centre
      ' is (10, 14) and the box spans 3 to 17 by 7 to 21.
      Dim cx = CType(rc.X + 0.5 * rc.Width, Integer)
      Dim cy = CType(rc.Y + 0.5 * rc.Height, Integer)
      Dim cp = 7
      rc = Rectangle.FromLTRB(cx - cp, cy - cp, cx + cp, cy + cp)
      If (upgrader.Active) Then
        ControlPaint.DrawCheckBox(e.Graphics, rc, ButtonState.Checked Or ButtonState.Flat)
      Else
        ControlPaint.DrawCheckBox(e.Graphics, rc, ButtonState.Flat)
      End If

      GH_GraphicsUtil.RenderIcon(e.Graphics, upgrader.IconFromRegion, upgrader.ProxyFrom.Icon)
      GH_GraphicsUtil.RenderIcon(e.Graphics, upgrader.ArrowRegion, My.Resources.Res_GUI.Mapping_Operator_14x15)
      GH_GraphicsUtil.RenderIcon(e.Graphics, upgrader.IconToRegion, upgrader.ProxyTo.Icon)

      ' The obsolete overlay is drawn on top of the icon already rendered into the same region.
      If (upgrader.ProxyFrom.Obsolete) Then GH_GraphicsUtil.RenderIcon(e.Graphics, upgrader.IconFromRegion, My.Resources.Res_Overlay.Obsolete_Overlay_24x24)
      If (upgrader.ProxyTo.Obsolete) Then GH_GraphicsUtil.RenderIcon(e.Graphics, upgrader.IconToRegion, My.Resources.Res_Overlay.Obsolete_Overlay_24x24)

      Dim caption = String.Format("{0} (×{1})", upgrader.ProxyFrom.Desc.Name, upgrader.Count)
      e.Graphics.DrawString(caption, Me.Font, SystemBrushes.ControlText, upgrader.NameRegion, sf_bounds)
      GH_GraphicsUtil.EtchFadingHorizontal(e.Graphics, upgrader.Region.X, upgrader.Region.Right, upgrader.Region.Bottom, 200, 35)
    Next

  End Sub

End Class
End Namespace
