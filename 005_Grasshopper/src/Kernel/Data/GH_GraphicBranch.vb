' Builds and draws a radial diagram of a data tree, where each branch holds one path, its data
' list and a polar position given as an angle, a radial offset and a length. GrowTree links
' branches into a parent and twig hierarchy from a flat path list. SolveLeafAngles must run before
' Distribute_Phylogenetic, because the first spreads the leaves over an arc and the second keeps
' those leaf angles while setting offsets from path depth and giving each inner branch the mean
' angle of its twigs. The render methods recurse into twigs before drawing their own branch, and
' they turn polar values into canvas points through the shared GH_GraphicTreeDisplayArgs.
Option Explicit On

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI.Base

Namespace Grasshopper.Kernel.Data
  Public Class GH_GraphicBranch

#Region "Members"
    '==== Fixed Attributes =====
    Protected m_path As GH_Path
    ''' <summary>
    ''' Items stored in this branch; it may be Nothing, which IsEmpty and DataCount treat the same
    ''' as an empty list.
    ''' </summary>
    Protected m_data As IList

    '==== Rendered Attributes ====
    Protected m_offset As Single
    Protected m_length As Single
    ''' <summary>
    ''' Polar position in radians; RadialCrd in the display args turns this angle and an offset into
    ''' a canvas point.
    ''' </summary>
    Protected m_angle As Single

    '==== Selection Attributes ====
    Protected m_selected As Boolean

    '==== Topological Relationships ====
    Protected m_parent As GH_GraphicBranch
    ''' <summary>
    ''' Child branches. GrowTree replaces an empty list with Nothing, so IsLeaf and every loop over
    ''' this field must handle both Nothing and zero items.
    ''' </summary>
    Protected m_twigs As New List(Of GH_GraphicBranch)

    '==== Parameter Settings ====
    Public Shared DomainAngleFactor As Single = 0.1F
    Public Shared TwigLengthFactor As Single = 0.7F
    Public Shared TwigLengthMin As Single = 10.0F

    '==== AUX Items ====
    Private Shared s_solid_brush As New SolidBrush(Color.White)
#End Region



#Region "Properties"
    'Fixed attributes
    Public Property Path As GH_Path
      Get
        Return m_path
      End Get
      Set(value As GH_Path)
        m_path = value
      End Set
    End Property
    Public Property Data As IList
      Get
        Return m_data
      End Get
      Set(value As IList)
        m_data = value
      End Set
    End Property
    Public ReadOnly Property IsEmpty() As Boolean
      Get
        If m_data Is Nothing Then Return True
        If m_data.Count = 0 Then Return True
        Return False
      End Get
    End Property
    Public ReadOnly Property DataCount() As Integer
      Get
        If m_data Is Nothing Then Return 0
        Return m_data.Count
      End Get
    End Property

    'Rendered attributes
    Public Property Offset() As Single
      Get
        Return m_offset
      End Get
      Set(ByVal value As Single)
        m_offset = value
      End Set
    End Property
    Public Property Length() As Single
      Get
        Return m_length
      End Get
      Set(ByVal value As Single)
        m_length = value
      End Set
    End Property
    Public Property Angle() As Single
      Get
        Return m_angle
      End Get
      Set(ByVal value As Single)
        m_angle = value
      End Set
    End Property

    'Selection attributes
    Public Property Selected() As Boolean
      Get
        Return m_selected
      End Get
      Set(ByVal value As Boolean)
        m_selected = value
      End Set
    End Property
    Public Sub SelectAll(ByVal bSelect As Boolean)
      m_selected = bSelect
      If m_twigs IsNot Nothing Then
        For i As Integer = 0 To m_twigs.Count - 1
          m_twigs(i).SelectAll(bSelect)
        Next
      End If
    End Sub
    ''' <summary>
    ''' Selects this branch and its whole subtree when m_path.IsAncestor reports a match against
    ''' b_path. Otherwise it deselects only this branch and keeps searching the twigs, so branches
    ''' outside any matching subtree end up deselected.
    ''' </summary>
    Public Sub SelectAll(ByVal b_path As GH_Path)
      Dim off As Integer = 0
      If m_path.IsAncestor(b_path, off) Then
        SelectAll(True)
        Return
      End If

      m_selected = False
      If m_twigs IsNot Nothing Then
        For i As Integer = 0 To m_twigs.Count - 1
          m_twigs(i).SelectAll(b_path)
        Next
      End If
    End Sub

    'Topological relationships
    Public Property Parent() As GH_GraphicBranch
      Get
        Return m_parent
      End Get
      Set(ByVal value As GH_GraphicBranch)
        m_parent = value
      End Set
    End Property
    Public Property Twigs() As List(Of GH_GraphicBranch)
      Get
        Return m_twigs
      End Get
      Set(ByVal value As List(Of GH_GraphicBranch))
        m_twigs = value
      End Set
    End Property
    Public ReadOnly Property IsRoot() As Boolean
      Get
        If m_parent Is Nothing Then Return True
        Return False
      End Get
    End Property
    Public ReadOnly Property IsTrunk() As Boolean
      Get
        If m_path.Length = 1 Then Return True
        Return False
      End Get
    End Property
    Public ReadOnly Property IsLeaf() As Boolean
      Get
        If m_twigs Is Nothing Then Return True
        If m_twigs.Count = 0 Then Return True
        Return False
      End Get
    End Property
    ''' <summary>
    ''' Deepest path length found at any leaf. Inner branches only pass the search on, so their own
    ''' lengths are never compared.
    ''' </summary>
    Public ReadOnly Property LongestPathLength() As Integer
      Get
        Dim L As Integer = 0
        FindLongestPath(L)
        Return L
      End Get
    End Property
    Private Sub FindLongestPath(ByRef L As Integer)
      If Me.IsLeaf Then
        L = Math.Max(L, m_path.Length)
        Return
      End If

      For i As Integer = 0 To m_twigs.Count - 1
        m_twigs(i).FindLongestPath(L)
      Next
    End Sub

#End Region

#Region "Construction"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Resets this instance as the root and builds the hierarchy from paths(0) downwards. The list
    ''' is changed in place: each path that gets a branch is set to Nothing, and entries not reached
    ''' from paths(0) through one-level steps stay unplaced.
    ''' </summary>
    Public Sub GrowTree(ByVal paths As List(Of GH_Path))
      m_parent = Nothing
      m_path = Nothing
      Me.Data = Nothing

      If paths Is Nothing Then Return
      If paths.Count = 0 Then Return

      GrowTree(paths, 0)
    End Sub
    ''' <summary>
    ''' Depth-first build that takes paths(index) as this branch's path, then scans the whole list
    ''' for paths one level away from it, creating a twig and recursing into it for each. Twig order
    ''' follows list order, and that order later fixes leaf order and angles.
    ''' </summary>
    Private Sub GrowTree(ByVal paths As List(Of GH_Path), ByVal index As Integer)

      'Set this branch's path
      m_path = paths(index)
      ' Marks the path as consumed so that no later scan, here or in any other branch, can claim
      ' it a second time.
      paths(index) = Nothing

      m_twigs = New List(Of GH_GraphicBranch)
      For i As Integer = 0 To paths.Count - 1
        Dim li As GH_Path = paths(i)
        Dim rel As Integer
        If li Is Nothing Then Continue For
        If li.IsAncestor(m_path, rel) = False Then Continue For
        If rel <> 1 Then Continue For 'Immediate relationship only, ie. no intermediates.

        Dim twig As GH_GraphicBranch = New GH_GraphicBranch
        twig.Parent = Me
        twig.GrowTree(paths, i)
        m_twigs.Add(twig)
      Next

      'Set twigs to Nothing if we didn't add any
      If m_twigs.Count = 0 Then m_twigs = Nothing

    End Sub
#End Region

#Region "Calculation"
    ''' <summary>
    ''' Collects leaves in depth-first twig order and spaces them evenly from angle-spread to
    ''' angle+spread, while recording the deepest leaf path in args. For example, three leaves with
    ''' angle 0, spread 1 and angle_per_item 0.2 give a spread of 0.6 and angles -0.6, 0 and 0.6.
    ''' </summary>
    Public Sub SolveLeafAngles(ByVal angle As Single, ByVal spread As Single, ByVal angle_per_item As Single, ByVal args As GH_GraphicTreeDisplayArgs)

      'Leaf ordering and angle solver
      args.maxPathLength = 0
      Dim LL As New List(Of GH_GraphicBranch)(100)
      AppendLeafs(LL)
      If LL.Count = 0 Then Return
      If LL.Count = 1 Then
        LL(0).Angle = angle
        args.maxPathLength = LL(0).m_path.Length
        Return
      End If
      ' Caps the half-arc so that a small number of leaves is not stretched over the full spread.
      spread = Math.Min(spread, LL.Count * angle_per_item)
      Dim start As Single = angle - spread
      Dim end_ As Single = angle + spread

      For i As Integer = 0 To LL.Count - 1
        ' VB's / operator is floating-point division, so relative runs from 0 to 1 across the
        ' leaves. The single-leaf case returned above keeps this line from dividing by zero.
        Dim relative As Single = Convert.ToSingle(i / (LL.Count - 1))
        Dim absolute As Single = start + relative * (end_ - start)
        LL(i).Angle = absolute
        args.AdjustMaxPathLength(LL(i).m_path.Length)
      Next

    End Sub
    Private Sub AppendLeafs(ByVal LL As List(Of GH_GraphicBranch))
      If Me.IsLeaf Then
        LL.Add(Me)
        Return
      End If

      For i As Integer = 0 To m_twigs.Count - 1
        m_twigs(i).AppendLeafs(LL)
      Next
    End Sub

    ''' <summary>
    ''' Post-order pass in which leaves keep their solved angle and only receive an offset and
    ''' length. Inner branches process their twigs first and then take the mean twig angle, so that
    ''' mean already includes the deeper averages.
    ''' </summary>
    Public Sub Distribute_Phylogenetic(ByVal max_path_length_inverse As Double)
      If Me.IsLeaf Then
        Distribute_PhylogeneticOffset(max_path_length_inverse)

      Else
        'Average the leaves to obtain an angle.
        For Each twig As GH_GraphicBranch In Me.m_twigs
          twig.Distribute_Phylogenetic(max_path_length_inverse)
        Next

        ' The root is never drawn, so it sits at the origin with zero extent.
        If Me.IsRoot Then
          m_angle = 0
          m_offset = 0
          m_length = 0
        Else
          Dim angle_sum As Single
          angle_sum = 0
          For i As Integer = 0 To m_twigs.Count - 1
            angle_sum += m_twigs(i).Angle
          Next
          Angle = angle_sum / m_twigs.Count

          Me.Distribute_PhylogeneticOffset(max_path_length_inverse)
        End If
      End If
    End Sub
    ''' <summary>
    ''' Places a branch on the ring for its depth, with offset (depth-1) times the inverse and a
    ''' length of one ring width. For example, an inverse of 0.25 and a depth of 2 give offset 0.25
    ''' and length 0.25, which spans radii 0.25 to 0.5.
    ''' </summary>
    Private Sub Distribute_PhylogeneticOffset(ByVal max_path_length_inverse As Double)
      Dim l As Integer = m_path.Length

      If l = 0 Then
        m_offset = 0
        m_length = 0
      Else
        m_offset = Convert.ToSingle((l - 1) * max_path_length_inverse)
        m_length = Convert.ToSingle((l - 0) * max_path_length_inverse) - m_offset
      End If
    End Sub

#End Region

#Region "Render"
    ''' <summary>
    ''' Draws each non-root branch as a straight radial segment, twigs first so that parents are
    ''' painted on top. It also draws an arc at the branch's outer radius that joins its first and
    ''' last twig angles.
    ''' </summary>
    Public Sub RenderWires_Schematic(ByVal G As Graphics, ByVal e As GH_GraphicTreeDisplayArgs)
      'Render all twigs
      If m_twigs IsNot Nothing Then
        For i As Integer = 0 To m_twigs.Count - 1
          m_twigs(i).RenderWires_Schematic(G, e)
        Next
      End If

      'Abort here if we are root or completely collapsed
      If IsRoot Then Return
      ' Branches with effectively zero length would draw as dots, so they are skipped.
      If Length < 0.001F Then Return

      'Render self
      Dim crdfrom As PointF = e.RadialCrd(Angle, Offset)
      Dim crdto As PointF = e.RadialCrd(Angle, Offset + Length)
      Dim thickness As Single = e.vp.LimitUnit(1.6F, 1.0F, 4.0F)
      Dim colour As Color = Color.Black
      Dim pen As New Pen(colour, thickness)
      pen.StartCap = LineCap.Round
      pen.EndCap = LineCap.Round
      If (m_twigs IsNot Nothing AndAlso m_twigs.Count > 1) Then
        Dim _first As Single = GH_GraphicTreeDisplayArgs.RadToDeg(m_twigs(0).Angle)
        Dim _last As Single = GH_GraphicTreeDisplayArgs.RadToDeg(m_twigs(m_twigs.Count - 1).Angle)
        ' A gap of half a degree or less between the first and last twig is too small to draw as
        ' an arc.
        If Math.Abs(_first - _last) > 0.5F Then
          ' RadialCrd negates cosine and sine, which places angle a opposite to where DrawArc
          ' measures a, so 180 degrees is added. The sweep then runs from the first twig's angle
          ' to the last.
          _first = GH_GraphicTreeDisplayArgs.RemapDegrees(_first)
          _last = GH_GraphicTreeDisplayArgs.RemapDegrees(_last)
          G.DrawArc(pen, e.RadialBox(Offset + Length), _first, _last - _first)
        End If
      End If
      G.DrawLine(pen, crdfrom, crdto)

      pen.Dispose()
    End Sub
    ''' <summary>
    ''' Curved variant in which leaves get a straight radial segment. Inner branches get one Bezier
    ''' from their own inner point to each twig's inner point, and because a twig's inner point lies
    ''' at its parent's outer radius, these curves span the parent's length instead of a straight
    ''' line.
    ''' </summary>
    Public Sub RenderWires_Organic(ByVal G As Graphics, ByVal e As GH_GraphicTreeDisplayArgs)
      If m_twigs IsNot Nothing Then
        For i As Integer = 0 To m_twigs.Count - 1
          m_twigs(i).RenderWires_Organic(G, e)
        Next
      End If
      If IsRoot Then Return
      If Length < 0.001F Then Return
      Dim thickness As Single = e.vp.LimitUnit(1.6F, 1.0F, 4.0F)
      Dim pen As New Pen(FG_Colour(), thickness)
      pen.LineJoin = LineJoin.Round
      pen.StartCap = LineCap.Round
      pen.EndCap = LineCap.Round
      If IsLeaf Then
        Dim crdfrom As PointF = e.RadialCrd(Angle, Offset)
        Dim crdto As PointF = e.RadialCrd(Angle, Offset + Length)
        G.DrawLine(pen, crdfrom, crdto)
      Else

        'Render Bezier curves towards twigs
        For i As Integer = 0 To m_twigs.Count - 1
          Dim P0, P1, P2, P3 As PointF
          SolveBezier(m_twigs(i), e, P0, P1, P2, P3)
          G.DrawBezier(pen, P0, P1, P2, P3)
        Next

      End If
      pen.Dispose()
    End Sub
    ''' <summary>
    ''' Entry point that creates one sorted dictionary and shares it across the whole recursion, so
    ''' each rail circle radius is drawn once.
    ''' </summary>
    Public Sub RenderNodes(ByVal G As Graphics, ByVal e As GH_GraphicTreeDisplayArgs)
      Dim Radii As New SortedDictionary(Of Double, Boolean)
      RenderNodes(G, e, Radii)
    End Sub
    Private Sub RenderNodes(ByVal G As Graphics, ByVal e As GH_GraphicTreeDisplayArgs, ByVal R As SortedDictionary(Of Double, Boolean))

      'First render all twigs
      If m_twigs IsNot Nothing Then
        For i As Integer = 0 To m_twigs.Count - 1
          m_twigs(i).RenderNodes(G, e, R)
        Next
      End If

      'Then render self
      If IsRoot Then Return
      ' Rounding to three decimals merges offsets that differ only by float error, so only one
      ' rail is drawn per ring.
      RenderRailCircle(G, e, Math.Round(Offset, 3), R)
      Dim dotsize As Single = e.vp.LimitUnit(2.5F, 1.5F, 10.0F)
      Dim crd As PointF = e.RadialCrd(Angle, Offset)
      ' Leaves show a small solid dot at the inner end and a ringed dot at the outer end, and they
      ' also register the outer radius as a rail. Inner branches show only the ringed dot, which
      ' is a background-coloured dot over a larger foreground one.
      If IsLeaf Then
        RenderDot(G, crd, 0.5F * dotsize, FG_Colour())
        RenderRailCircle(G, e, Math.Round(Offset + Length, 3), R)
        crd = e.RadialCrd(Angle, Offset + Length)
        RenderDot(G, crd, 1.0F * dotsize, FG_Colour())
        RenderDot(G, crd, 0.6F * dotsize, BG_Colour())
      Else
        'Render short dot
        RenderDot(G, crd, 1.0F * dotsize, FG_Colour())
        RenderDot(G, crd, 0.6F * dotsize, BG_Colour())
      End If
    End Sub
    ''' <summary>
    ''' Labels each non-root branch with its path, placed at 0.8 along the parent-to-branch Bezier
    ''' in projected coordinates. The label is drawn only when the chord of that curve is at least
    ''' three times the label width.
    ''' </summary>
    Public Sub RenderTags(ByVal G As Graphics, ByVal e As GH_GraphicTreeDisplayArgs)
      'First render all twigs
      If m_twigs IsNot Nothing Then
        For i As Integer = 0 To m_twigs.Count - 1
          m_twigs(i).RenderTags(G, e)
        Next
      End If
      If IsRoot Then Return
      If Length < 0.001F Then Return

      'Render self
      Dim anchor As New Point(100000, 100000)
      Dim textcurve As String = Nothing
      Dim sizecurve As SizeF = SizeF.Empty

      Dim P0, P1, P2, P3 As PointF
      ' m_parent is not Nothing at this point, because roots returned above.
      m_parent.SolveBezier(Me, e, P0, P1, P2, P3)

      P0 = e.vp.ProjectPoint(P0)
      P1 = e.vp.ProjectPoint(P1)
      P2 = e.vp.ProjectPoint(P2)
      P3 = e.vp.ProjectPoint(P3)

      ' Takes the point at 0.8 along the curve, near this branch rather than its parent.
      anchor = GH_Convert.ToPoint(Grasshopper.GUI.GH_BezierSolver.PointAt(P0, P1, P2, P3, 0.8F))
      textcurve = m_path.Format("{0}", "⁞")
      sizecurve = G.MeasureString(textcurve, GH_FontServer.Standard)

      Dim l As Single = GH_GraphicTreeDisplayArgs.Distance(P0, P3)
      If Not (l < 3.0F * sizecurve.Width) Then ' Don't draw tags that don't fit.

        RenderTextDot(G, anchor, textcurve, GH_FontServer.Standard, sizecurve, Color.White, Color.Black)
      End If
    End Sub
#End Region

#Region "Auxiliary Rendering"
    ''' <summary>
    ''' Draws the faint guide circle for radius key once per render. The key is recorded before the
    ''' zero check, so a zero radius is also considered only once.
    ''' </summary>
    Private Sub RenderRailCircle(
     ByVal G As Graphics,
     ByVal e As GH_GraphicTreeDisplayArgs,
     ByVal key As Double,
     ByVal D As SortedDictionary(Of Double, Boolean))

      If D.ContainsKey(key) Then Return
      D.Add(key, True)
      If key < 0.001 Then Return

      Dim pen As New Pen(Color.FromArgb(50, 0, 0, 0), e.vp.ZoomInverse)
      pen.StartCap = LineCap.RoundAnchor
      pen.EndCap = LineCap.RoundAnchor

      Dim edge As Single = Convert.ToSingle(key)
      Dim box As RectangleF = e.RadialBox(edge)
      Dim shave_degrees As Integer = 20
      ' Starts at 110 degrees and sweeps 320, which leaves a 40-degree gap centred on 90 degrees.
      ' GDI+ measures these angles clockwise on a y-down canvas, so the gap lies straight below
      ' the origin.
      G.DrawArc(pen, box, 90 + shave_degrees, 360 - (2 * shave_degrees))
      pen.Dispose()
    End Sub

    ''' <summary>
    ''' Fills with the single shared brush, which is recoloured on each call.
    ''' </summary>
    Protected Sub RenderDot(ByVal G As Graphics, ByVal center As PointF, ByVal radius As Single, ByVal colour As Color)
      s_solid_brush.Color = colour
      G.FillEllipse(s_solid_brush, center.X - radius, center.Y - radius, 2 * radius, 2 * radius)
    End Sub
    ''' <summary>
    ''' Draws a label on a capsule: a foreground stroke two units thicker than the background stroke
    ''' painted over it leaves a one-pixel foreground outline. The text is then centred on pt in the
    ''' foreground colour.
    ''' </summary>
    Protected Sub RenderTextDot(ByVal G As Graphics, ByVal pt As Point, ByVal text As String, ByVal font As Font, ByVal size As SizeF, ByVal color_bg As Color, ByVal color_fg As Color)
      Dim penbg As New Pen(color_bg, System.Convert.ToInt32(size.Height) - 3)
      Dim penfg As New Pen(color_fg, System.Convert.ToInt32(size.Height) - 1)
      penbg.StartCap = LineCap.Triangle
      penbg.EndCap = LineCap.Triangle
      penfg.StartCap = LineCap.Triangle
      penfg.EndCap = LineCap.Triangle
      Dim hlf As Integer = System.Convert.ToInt32(0.5F * size.Width) - 3
      G.DrawLine(penfg, pt.X - hlf, pt.Y - 0.5F, pt.X + hlf, pt.Y - 0.5F)
      G.DrawLine(penbg, pt.X - hlf, pt.Y - 0.5F, pt.X + hlf, pt.Y - 0.5F)
      penbg.Dispose()
      penfg.Dispose()

      Dim bru As New SolidBrush(color_fg)
      Dim x As Integer = System.Convert.ToInt32(pt.X - 0.5 * size.Width)
      Dim y As Integer = System.Convert.ToInt32(pt.Y - 0.5 * size.Height)
      G.DrawString(text, font, bru, x, y)
      bru.Dispose()
    End Sub
    ''' <summary>
    ''' Control points for the curve from this branch's inner point to a twig's inner point. P1
    ''' stays on this branch's angle at 55% of the radial gap and P2 on the twig's angle at 45%, so
    ''' the curve leaves and arrives radially. For example, offsets 0.25 and 0.5 give control
    ''' offsets 0.3875 and 0.3625.
    ''' </summary>
    Protected Sub SolveBezier(ByVal twig As GH_GraphicBranch, ByVal e As GH_GraphicTreeDisplayArgs, ByRef P0 As PointF, ByRef P1 As PointF, ByRef P2 As PointF, ByRef P3 As PointF)

      Dim angleT As Single = Me.Angle
      Dim angleL As Single = twig.Angle

      Dim offsetT As Single = Me.Offset
      Dim offsetL As Single = twig.Offset
      Dim offsetS As Single = offsetT + 0.55F * (offsetL - offsetT)
      Dim offsetE As Single = offsetT + 0.45F * (offsetL - offsetT)

      P0 = e.RadialCrd(angleT, offsetT)
      P1 = e.RadialCrd(angleT, offsetS)
      P2 = e.RadialCrd(angleL, offsetE)
      P3 = e.RadialCrd(angleL, offsetL)

    End Sub
    ''' <summary>
    ''' Draws the path with ";" separators and, when data is set, a second line with the item count.
    ''' The text sits on an outlined, round-capped band that is 0.8 text widths long.
    ''' </summary>
    Protected Sub RenderBranchTag(ByVal G As Graphics, ByVal anchor As PointF, ByVal font As Font, ByVal color_fg As Color, ByVal color_bg As Color)
      Dim tag As String = m_path.Format("{0}", ";")
      If m_data IsNot Nothing Then
        If m_data.Count = 1 Then
          tag &= System.Environment.NewLine & String.Format("{0} item", m_data.Count)
        Else
          tag &= System.Environment.NewLine & String.Format("{0} items", m_data.Count)
        End If
      End If

      Dim tagsize As SizeF = G.MeasureString(tag, font)
      Dim xform As Matrix = G.Transform
      ' Dividing by the first element of the current transform's matrix adds about two device
      ' pixels of width at any zoom, which gives a one-pixel outline on each side.
      Dim pen_fg As New Pen(color_fg, tagsize.Height + 2.0F / xform.Elements(0))
      xform.Dispose()
      Dim pen_bg As New Pen(color_bg, tagsize.Height)
      pen_fg.StartCap = LineCap.Round
      pen_fg.EndCap = LineCap.Round
      pen_bg.StartCap = LineCap.Round
      pen_bg.EndCap = LineCap.Round

      G.DrawLine(pen_fg, anchor.X - 0.4F * tagsize.Width, anchor.Y, anchor.X + 0.4F * tagsize.Width, anchor.Y)
      G.DrawLine(pen_bg, anchor.X - 0.4F * tagsize.Width, anchor.Y, anchor.X + 0.4F * tagsize.Width, anchor.Y)
      pen_fg.Dispose()
      pen_bg.Dispose()

      ' Sets the hint on G itself, so it stays in effect after this call returns.
      G.TextRenderingHint = GUI.GH_TextRenderingConstants.GH_CrispText
      Dim bru_fg As New SolidBrush(color_fg)
      G.DrawString(tag, font, bru_fg, anchor.X - 0.5F * tagsize.Width, anchor.Y - 0.5F * tagsize.Height)
      bru_fg.Dispose()
    End Sub

    ''' <summary>
    ''' Leaves and inner branches get different colour pairs, which the dots and organic wires use.
    ''' </summary>
    Protected Function BG_Colour() As Color
      If IsLeaf Then
        Return Color.FromArgb(255, 155, 0)
      Else
        Return Color.FromArgb(155, 255, 50)
      End If
    End Function
    Protected Function FG_Colour() As Color
      If IsLeaf Then
        Return Color.FromArgb(100, 0, 0)
      Else
        Return Color.FromArgb(0, 50, 0)
      End If
    End Function

#End Region

  End Class
End Namespace
