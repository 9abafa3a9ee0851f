' Builds and draws a radial picture of a data tree's path hierarchy. GrowTree links one branch per
' path into a parent/twig hierarchy. SolveLeafAngles then spreads the leaves over an angular fan,
' and Distribute_Phylogenetic gives each inner branch the mean angle of its twigs and places every
' branch in a ring band set by its path length. The render passes read those angles, offsets and
' lengths through EH_GraphicTreeDisplayArgs, which turns angle/offset pairs into canvas points.
' Each pass visits twigs before their parent, so parents paint over their children.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Drawing

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas


Namespace Grasshopper.Kernel.Data


#Region "Geomtry"
  Public Class EH_GraphicBranch

#Region "Members"
    Public Shared DomainAngleFactor As Single = 0.1F
    Public Shared TwigLengthFactor As Single = 0.7F
    Public Shared TwigLengthMin As Single = 10.0F

    Protected m_path As EH_Path
    Protected m_data As IList
    ''' <summary>
    ''' Offset and length are fractions of the display radius, because RadialCrd multiplies them by
    ''' radius; angle is in radians, since RadToDeg is applied to it before GDI+ arc drawing.
    ''' </summary>
    Protected m_offset, m_length, m_angle As Single
    Protected m_selected As Boolean

    Protected m_parent As EH_GraphicBranch
    Protected m_twigs As New List(Of EH_GraphicBranch)
#End Region

#Region "Properties"
    ''' <summary>
    ''' The tree-path of this branch.
    ''' </summary>
    Public Property Path() As EH_Path
      Get
        Return m_path
      End Get
      Set(ByVal value As EH_Path)
        m_path = value
      End Set
    End Property
    ''' <summary>
    ''' The data-list of this branch.
    ''' </summary>
    Public Property Data As IList
      Get
        Return m_data
      End Get
      Set(ByVal value As IList)
        m_data = value
      End Set
    End Property
    ''' <summary>
    ''' Evaluates True if this branch has no data, False otherwise.
    ''' </summary>
    Public ReadOnly Property IsEmpty() As Boolean
      Get
        If m_data Is Nothing Then Return True
        If m_data.Count = 0 Then Return True
        Return False
      End Get
    End Property
    ''' <summary>
    ''' Gets the amount of data in this branch.
    ''' </summary>
    Public ReadOnly Property DataCount() As Integer
      Get
        If m_data Is Nothing Then Return 0 Else Return m_data.Count
      End Get
    End Property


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

    Public Property Selected() As Boolean
      Get
        Return m_selected
      End Get
      Set(ByVal value As Boolean)
        m_selected = value
      End Set
    End Property
    ''' <summary>
    ''' Sets or clears the selection flag on this branch and on its whole subtree.
    ''' </summary>
    Public Sub SelectAll(ByVal bSelect As Boolean)
      m_selected = bSelect
      If Not m_twigs Is Nothing Then
        For t As Integer = 0 To m_twigs.Count - 1
          m_twigs(t).SelectAll(bSelect)
        Next
      End If
    End Sub
    ''' <summary>
    ''' Each descent stops at the first branch whose path reports IsAncestor for b_path and selects
    ''' that branch's entire subtree. Every branch visited before such a match is cleared, so all
    ''' branches outside the matched subtrees end up deselected.
    ''' </summary>
    Public Sub SelectAll(ByVal b_path As EH_Path)
      Dim index As Integer = 0
      ' index is required by the IsAncestor signature, but its value is not used here.
      If m_path.IsAncestor(b_path, index) Then
        Me.SelectAll(True)
      Else
        m_selected = False
        If Not m_twigs Is Nothing Then
          For b As Integer = 0 To m_twigs.Count - 1
            m_twigs(b).SelectAll(b_path)
          Next
        End If
      End If
    End Sub

    ''' <summary>
    ''' Gets or sets the parent of this branch.
    ''' </summary>
    Public Property Parent() As EH_GraphicBranch
      Get
        Return m_parent
      End Get
      Set(ByVal value As EH_GraphicBranch)
        m_parent = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the child branches of this branch.
    ''' </summary>
    Public Property Twigs() As List(Of EH_GraphicBranch)
      Get
        Return m_twigs
      End Get
      Set(ByVal value As List(Of EH_GraphicBranch))
        m_twigs = value
      End Set
    End Property


    ''' <summary>
    ''' Gets a value indicating whether this branch has no parent.
    ''' </summary>
    Public ReadOnly Property IsRoot() As Boolean
      Get
        If m_parent Is Nothing Then Return True
        Return False
      End Get
    End Property
    ''' <summary>
    ''' Gets a value indicating whether this branch is a trunk branch.
    ''' </summary>
    Public ReadOnly Property IsTrunk As Boolean
      Get
        ' Trunk means a path of exactly one element, whatever the branch's place in the hierarchy.
        If m_path.Length = 1 Then Return True
        Return False
      End Get
    End Property
    ''' <summary>
    ''' Gets a value indicating whether this branch is a leaf branch (has no children).
    ''' </summary>
    Public ReadOnly Property IsLeaf() As Boolean
      Get
        If m_twigs Is Nothing Then Return True
        If m_twigs.Count = 0 Then Return True
        Return False
      End Get
    End Property
    ''' <summary>
    ''' Gets the longest path length of this tree.
    ''' </summary>
    Public ReadOnly Property LongestPathLength() As Integer
      Get
        ' This depth-first walk keeps the largest path length found on any leaf; inner branches do
        ' not contribute. A lone root is itself a leaf, so it reports its own path length.
        Dim L As Integer = 0
        FindLongestPath(L)
        Return L
      End Get
    End Property
    Private Sub FindLongestPath(ByRef L As Integer)
      If Me.IsLeaf Then
        L = Math.Max(L, m_path.Length)
      Else
        For t As Integer = 0 To m_twigs.Count - 1
          m_twigs(t).FindLongestPath(L)
        Next
      End If
    End Sub
#End Region

#Region "CTOR"
    ''' <summary>
    ''' Constructs a new empty Graphic Tree-branch.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Grows a tree of branches from a list of paths.
    ''' </summary>
    ''' <param name="paths"></param>
    Public Sub GrowTree(ByVal paths As List(Of EH_Path))
      ' Data is never filled by GrowTree, so every grown branch starts with no data.
      Parent = Nothing
      Path = Nothing
      Me.Data = Nothing
      If paths Is Nothing Then Return
      If paths.Count = 0 Then Return
      ' Element 0 always becomes the root. EH_TreeBuilder.AllPaths returns its paths sorted by
      ' PathLengthComparer.
      GrowTree(paths, 0)
    End Sub
    ''' <summary>
    ''' Consumes the caller's list in place. Every adopted slot is set to Nothing, so a path can be
    ''' claimed by one branch only and is skipped by all later scans.
    ''' </summary>
    Private Sub GrowTree(ByVal paths As List(Of EH_Path), ByVal index As Integer)
      m_path = paths(index)
      ' Clearing the slot before the scan stops this branch from matching its own path.
      paths.Item(index) = Nothing
      m_twigs = New List(Of EH_GraphicBranch)

      For t As Integer = 0 To paths.Count - 1
        Dim pB As EH_Path = paths(t)
        If Not pB Is Nothing Then
          Dim indexer As Integer
          ' A path becomes a direct twig only when IsAncestor against this branch's path succeeds
          ' with indexer equal to 1. Other related paths are left for the recursive calls to pick
          ' up.
          If pB.IsAncestor(m_path, indexer) Then
            If indexer = 1 Then
              Dim B As New EH_GraphicBranch
              B.Parent = Me
              ' The recursive call clears the slots of the grandchildren it adopts, so this loop
              ' finds those slots empty as it continues past t.
              B.GrowTree(paths, t)
              m_twigs.Add(B)
            End If
          End If
        End If
      Next t

      ' Grown leaves hold Nothing instead of an empty list, which is why IsLeaf and the render
      ' passes test for Nothing.
      If m_twigs.Count = 0 Then m_twigs = Nothing
    End Sub
#End Region

#Region "Angle Solvers"
    ''' <summary>
    ''' Lays the leaves, in depth-first order, evenly across the fan from angle - spread to angle +
    ''' spread. It also records the longest leaf path in args.maxPathLength, which is reset first so
    ''' it reflects this call alone. Distribute_Phylogenetic derives inner angles from these leaf
    ''' angles, so it needs this to have run first.
    ''' </summary>
    Public Sub SolveLeafAngles(ByVal angle As Single, ByVal spread As Single, _
         ByVal angle_per_item As Single, ByVal args As EH_GraphicTreeDisplayArgs)

      args.maxPathLength = 0
      Dim leaves As New List(Of EH_GraphicBranch)(100)
      Me.AppendLeafs(leaves)
      If leaves.Count = 0 Then Return
      ' A single leaf goes straight to the centre angle; this also avoids dividing by leaves.Count
      ' - 1 below, which would be zero.
      If leaves.Count = 1 Then
        leaves(0).Angle = angle
        args.maxPathLength = leaves(0).m_path.Length
        Return
      End If

      ' The half-width is capped at angle_per_item per leaf. Example: spread 1.0, angle_per_item
      ' 0.1 and four leaves give spread 0.4, so A = angle - 0.4 and B = angle + 0.4.
      spread = Math.Min(spread, leaves.Count * angle_per_item)
      Dim A As Single = angle - spread
      Dim B As Single = angle + spread

      For l As Integer = 0 To leaves.Count - 1
        ' VB's / operator is floating-point division, so P runs 0, 1/3, 2/3, 1 for four leaves.
        ' With angle 0 and spread 0.4, the leaves sit at -0.4, -0.133, 0.133 and 0.4.
        Dim P As Single = Convert.ToSingle(l / (leaves.Count - 1))
        Dim X As Single = A + P * (B - A)
        leaves(l).Angle = X

        args.AdjustMaxPathLength(leaves(l).m_path.Length)
      Next
    End Sub
    Private Sub AppendLeafs(ByVal LL As List(Of EH_GraphicBranch))
      If Me.IsLeaf Then
        LL.Add(Me)
      Else
        For t As Integer = 0 To m_twigs.Count - 1
          m_twigs(t).AppendLeafs(LL)
        Next
      End If
    End Sub
#End Region

#Region "Offset Solvers"
    ''' <summary>
    ''' Post-order pass: twigs are placed before their parent, so each inner branch averages their
    ''' final angles. Leaves keep the angle set by SolveLeafAngles and receive only offset and
    ''' length.
    ''' </summary>
    Public Sub Distribute_Phylogenetic(ByVal max_path_length_inverse As Double)
      If Me.IsLeaf Then
        Distribute_PhylogeneticOffset(max_path_length_inverse)
        Return
      End If

      For Each twig As EH_GraphicBranch In Me.m_twigs
        twig.Distribute_Phylogenetic(max_path_length_inverse)
      Next

      ' The root sits at the origin with zero angle, offset and length.
      If Me.IsRoot Then
        m_angle = 0.0F
        m_offset = 0.0F
        m_length = 0.0F
      Else
        Dim A As Single = 0.0F
        For t As Integer = 0 To m_twigs.Count - 1
          A += m_twigs(t).Angle
        Next
        ' Mean of the twig angles; for example, twigs at -0.4, 0.0 and 0.4 give 0.0.
        Me.Angle = A / m_twigs.Count
        Distribute_PhylogeneticOffset(max_path_length_inverse)
      End If
    End Sub
    ''' <summary>
    ''' Maps path length L to the band running from (L - 1) to L times max_path_length_inverse, so
    ''' all branches of one path length share a ring. Example: inverse 0.25 and L = 3 give offset
    ''' 0.5 and length 0.25. A zero-length path collapses to the origin.
    ''' </summary>
    Private Sub Distribute_PhylogeneticOffset(ByVal max_path_length_inverse As Double)
      'Cheap!
      Dim L As Integer = m_path.Length
      If L = 0 Then
        m_offset = 0.0F
        m_length = 0.0F
      Else
        m_offset = Convert.ToSingle((L - 1) * max_path_length_inverse)
        m_length = Convert.ToSingle((L - 0) * max_path_length_inverse) - m_offset
      End If
    End Sub
#End Region

#Region "Render wires"
    ''' <summary>
    ''' Draws each non-root branch as a straight radial segment from Offset to Offset + Length.
    ''' Branches with two or more twigs also get an arc at the outer radius joining the first and
    ''' last twig angles.
    ''' </summary>
    Public Sub RenderWires_Schematic(ByVal G As Graphics, ByVal e As EH_GraphicTreeDisplayArgs)
      If Not m_twigs Is Nothing Then
        For t As Integer = 0 To m_twigs.Count - 1
          m_twigs(t).RenderWires_Schematic(G, e)
        Next
      End If
      If IsRoot Then Return
      ' Zero-length branches draw nothing, here and in the other passes.
      If Length < 0.001F Then Return

      Dim A As PointF = e.RadialCrd(Me.Angle, Me.Offset)
      Dim B As PointF = e.RadialCrd(Me.Angle, Me.Offset + Me.Length)

      Dim thickness As Single = e.vp.LimitUnit(1.6F, 1.0F, 4.0F)
      Dim colour As Color = Color.Black
      Dim tailpen As Pen = New Pen(colour, thickness)
      tailpen.StartCap = Drawing2D.LineCap.Round
      tailpen.EndCap = Drawing2D.LineCap.Round

      If Not m_twigs Is Nothing Then
        If m_twigs.Count > 1 Then
          ' Leaves get ascending angles in depth-first order, so twig 0 holds the smallest angle
          ' and the last twig the largest, and a1 - a0 is a positive sweep. Twigs whose angles
          ' differ by 0.5 degrees or less get no arc.
          Dim a0 As Single = EH_GraphicTreeDisplayArgs.RadToDeg(m_twigs(0).Angle)
          Dim a1 As Single = EH_GraphicTreeDisplayArgs.RadToDeg(m_twigs(m_twigs.Count - 1).Angle)
          If Math.Abs(a0 - a1) > 0.5F Then
            ' RadialCrd negates cosine and sine, which places angle a in the direction a + 180
            ' degrees. Adding 180 here makes the GDI+ arc, measured clockwise from +X with Y
            ' pointing down, pass through the twig endpoints.
            a0 = EH_GraphicTreeDisplayArgs.RemapDegrees(a0)
            a1 = EH_GraphicTreeDisplayArgs.RemapDegrees(a1)
            G.DrawArc(tailpen, e.RadialBox(Me.Offset + Me.Length), a0, a1 - a0)
          End If
        End If
      End If

      G.DrawLine(tailpen, A, B)

      tailpen.Dispose()
    End Sub
    ''' <summary>
    ''' Organic variant: a leaf draws its own straight radial segment. An inner branch draws no
    ''' segment for itself, but one Bezier from its own Offset to each twig's Offset.
    ''' </summary>
    Public Sub RenderWires_Organic(ByVal G As Graphics, ByVal e As EH_GraphicTreeDisplayArgs)
      If Not m_twigs Is Nothing Then
        For t As Integer = 0 To m_twigs.Count - 1
          m_twigs(t).RenderWires_Organic(G, e)
        Next
      End If
      If IsRoot Then Return
      If Length < 0.001F Then Return

      Dim thickness As Single = e.vp.LimitUnit(1.6F, 1.0F, 4.0F)
      ' The colour comes from FG_Colour, so leaf wires and inner wires differ in colour.
      Dim tailpen As Pen = New Pen(FG_Colour(), thickness)
      tailpen.LineJoin = Drawing2D.LineJoin.Round
      tailpen.StartCap = Drawing2D.LineCap.Round
      tailpen.EndCap = Drawing2D.LineCap.Round

      If IsLeaf Then
        G.DrawLine(tailpen, e.RadialCrd(Angle, Offset), e.RadialCrd(Angle, Offset + Length))
      Else
        For t As Integer = 0 To m_twigs.Count - 1
          Dim p0, p1, p2, p3 As PointF
          SolveBezier(m_twigs(t), e, p0, p1, p2, p3)
          G.DrawBezier(tailpen, p0, p1, p2, p3)
        Next
      End If

      tailpen.Dispose()
    End Sub

#End Region

#Region "Render nodes"
    ''' <summary>
    ''' One offset set is shared across the whole pass, so each rail circle is drawn once however
    ''' many branches sit on that ring.
    ''' </summary>
    Public Sub RenderNodes(ByVal G As Graphics, ByVal e As EH_GraphicTreeDisplayArgs)
      Dim RR As New SortedDictionary(Of Double, Boolean)
      RenderNodes(G, e, RR)
    End Sub
    Private Sub RenderNodes(ByVal G As Graphics, ByVal e As EH_GraphicTreeDisplayArgs, _
     ByVal R As SortedDictionary(Of Double, Boolean))
      If Not m_twigs Is Nothing Then
        For t As Integer = 0 To m_twigs.Count - 1
          m_twigs(t).RenderNodes(G, e, R)
        Next
      End If
      ' After its twigs, a branch draws a rail circle at its offset. The offset is rounded to
      ' three decimals so nearly equal float offsets share one key and one circle. The root draws
      ' nothing.
      If Me.IsRoot Then Return

      'Render rail indicator
      RenderRailCircle(G, e, Math.Round(Offset, 3), R)

      'Render node
      Dim radius As Single = e.vp.LimitUnit(2.5F, 1.5F, 10.0F)
      Dim pc As PointF = e.RadialCrd(Angle, Offset)

      ' A leaf gets a small solid dot at its inner end and a ring at its outer end; an inner
      ' branch gets a ring only at its offset. A ring is a foreground disc overdrawn by a
      ' background disc at 0.6 of its radius.
      If IsLeaf Then
        RenderDot(G, pc, 0.5F * radius, FG_Colour())

        'Render leaf - in the radial or circular meaning of the word
        RenderRailCircle(G, e, Math.Round(Offset + Length, 3), R)
        pc = e.RadialCrd(Angle, Offset + Length)
        RenderDot(G, pc, 1.0F * radius, FG_Colour())
        RenderDot(G, pc, 0.6F * radius, BG_Colour())
      Else
        RenderDot(G, pc, 1.0F * radius, FG_Colour())
        RenderDot(G, pc, 0.6F * radius, BG_Colour())
      End If
    End Sub
#End Region

#Region "Render tags"
    ''' <summary>
    ''' Labels each non-root branch with its path at 80 percent along the Bezier its parent would
    ''' draw to it. The point is computed in screen space after ProjectPoint.
    ''' </summary>
    Public Sub RenderTags(ByVal G As Graphics, ByVal e As EH_GraphicTreeDisplayArgs)
      If Not m_twigs Is Nothing Then
        For t As Integer = 0 To m_twigs.Count - 1
          m_twigs(t).RenderTags(G, e)
        Next
      End If
      If IsRoot Then Return
      If Length < 0.001F Then Return

      Dim anchor As New Point(100000, 100000)
      Dim txt As String = Nothing
      Dim size As New SizeF
      Dim width As Single
      Dim p0, p1, p2, p3 As PointF

      ' m_parent is set here, because the IsRoot test above has already returned for parentless
      ' branches.
      m_parent.SolveBezier(Me, e, p0, p1, p2, p3)

      p0 = e.vp.ProjectPoint(p0)
      p1 = e.vp.ProjectPoint(p1)
      p2 = e.vp.ProjectPoint(p2)
      p3 = e.vp.ProjectPoint(p3)

      ' The placeholder anchor set above is always replaced here.
      anchor = EH_Convert.ToPoint(EH_BezierSolver.PointAt(p0, p1, p2, p3, 0.8F))

      '2. Build Text
      txt = m_path.Format("{0}", "⁞")
      size = G.MeasureString(txt, EH_FontServer.Standard)

      '3. Check if there is enough room for the text.
      width = EH_GraphicTreeDisplayArgs.Distance(p0, p3)
      ' The tag is dropped unless the chord from p0 to p3 is at least three times the text width;
      ' a 20-pixel label, for example, needs a 60-pixel chord.
      If width < (3.0F * size.Width) Then Return

      '3. Render annotation
      RenderTextDot(G, anchor, txt, EH_FontServer.Standard, size, _
        Color.White, Color.Black)
    End Sub
#End Region

#Region "Primitives"
    ''' <summary>
    ''' Draws a faint circle once per key per pass. The key is recorded before the zero test, so the
    ''' origin is marked done without being drawn. The arc starts at 110 degrees and sweeps 320,
    ''' leaving a 40-degree gap centred on 90 degrees, straight below the origin on screen.
    ''' </summary>
    Private Sub RenderRailCircle(ByVal G As Graphics, ByVal e As EH_GraphicTreeDisplayArgs, _
      ByVal key As Double, ByVal D As SortedDictionary(Of Double, Boolean))
      If D.ContainsKey(key) Then Return
      D.Add(key, True)

      Dim colour As Color = Color.FromArgb(50, 0, 0, 0)
      Dim thickness As Single = e.vp.ZoomInverse
      Dim pen As New Pen(colour, thickness)
      pen.StartCap = Drawing2D.LineCap.RoundAnchor
      pen.EndCap = Drawing2D.LineCap.RoundAnchor
      If key < 0.001 Then pen.Dispose() : Return

      Dim box As RectangleF = e.RadialBox(Convert.ToSingle(key))
      Dim a As Integer = 20
      G.DrawArc(pen, box, 90 + a, 360 - 2 * a)
      pen.Dispose()
    End Sub

    ''' <summary>
    ''' A single shared brush is recoloured on each RenderDot call instead of being created and
    ''' disposed for every dot.
    ''' </summary>
    Private Shared s_solid_brush As New SolidBrush(Color.White)
    Protected Sub RenderDot(ByVal G As Graphics, ByVal center As PointF, ByVal radius As Single, ByVal colour As Color)
      s_solid_brush.Color = colour
      G.FillEllipse(s_solid_brush, center.X - radius, center.Y - radius, 2.0F * radius, 2.0F * radius)
    End Sub
    ''' <summary>
    ''' Draws a pill with a one-pixel outline: a foreground line height - 1 wide, then a background
    ''' line height - 3 wide over it, both with triangle caps. The text is then centred on pt in the
    ''' foreground colour.
    ''' </summary>
    Protected Sub RenderTextDot(ByVal G As Graphics, _
      ByVal pt As Point, _
      ByVal text As String, _
      ByVal font As Font, _
      ByVal size As SizeF, _
      ByVal color_bg As Color, _
      ByVal color_fg As Color)

      Dim pen_bg As New Pen(color_bg, Convert.ToInt32(size.Height) - 3)
      Dim pen_fg As New Pen(color_fg, Convert.ToInt32(size.Height) - 1)
      pen_bg.StartCap = Drawing2D.LineCap.Triangle
      pen_bg.EndCap = Drawing2D.LineCap.Triangle
      pen_fg.StartCap = Drawing2D.LineCap.Triangle
      pen_fg.EndCap = Drawing2D.LineCap.Triangle
      ' Three pixels are trimmed from the half-length, since the triangle caps extend beyond the
      ' line ends.
      Dim W As Integer = Convert.ToInt32(0.5F * size.Width) - 3
      G.DrawLine(pen_fg, pt.X - W, pt.Y - 0.5F, _
                         pt.X + W, pt.Y - 0.5F)
      G.DrawLine(pen_bg, pt.X - W, pt.Y - 0.5F, _
                         pt.X + W, pt.Y - 0.5F)
      pen_bg.Dispose()
      pen_fg.Dispose()

      Dim brush As New SolidBrush(color_fg)
      Dim pos_x As Integer = Convert.ToInt32(pt.X - 0.5 * size.Width)
      Dim pos_y As Integer = Convert.ToInt32(pt.Y - 0.5 * size.Height)

      G.DrawString(text, font, brush, pos_x, pos_y)
      brush.Dispose()
    End Sub
    ''' <summary>
    ''' The control points lie at 55 and 45 percent of the radial gap, on the parent's angle and on
    ''' the twig's angle. The curve therefore leaves the parent and meets the twig along their
    ''' radial directions. Example: H0 = 0.25 and H = 0.5 give S = 0.3875 and T = 0.3625.
    ''' </summary>
    Protected Sub SolveBezier(ByVal twig As EH_GraphicBranch, ByVal e As EH_GraphicTreeDisplayArgs, _
         ByRef P0 As PointF, ByRef P1 As PointF, ByRef P2 As PointF, ByRef P3 As PointF)

      Dim A0 As Single = Me.Angle
      Dim A1 As Single = twig.Angle
      Dim H0 As Single = Me.Offset
      Dim S, T, H As Single
      H = twig.Offset
      S = H0 + 0.55F * (H - H0)
      T = H0 + 0.45F * (H - H0)

      P0 = e.RadialCrd(A0, H0)
      P1 = e.RadialCrd(A0, S)
      P2 = e.RadialCrd(A1, T)
      P3 = e.RadialCrd(A1, H)
    End Sub
    ''' <summary>
    ''' Draws the path text, plus an item-count line (singular for exactly one item) when data is
    ''' present, on a rounded pill centred on anchor.
    ''' </summary>
    Protected Sub RenderBranchTag(ByVal G As Graphics, ByVal anchor As PointF, ByVal font As Font, _
      ByVal color_fg As Color, ByVal color_bg As Color)

      Dim txt As String = m_path.Format("{0}", ":")
      If m_data IsNot Nothing Then
        If (m_data.Count = 1) Then
          txt += lf + String.Format("{0} item", m_data.Count)
        Else
          txt += lf + String.Format("{0} items", m_data.Count)
        End If
      End If

      Dim txt_size As SizeF = G.MeasureString(txt, font)
      ' The outline pen is wider by 2 divided by the transform's first element, which is its X
      ' scale when there is no rotation. This keeps the outline about one device pixel per side at
      ' any zoom.
      Dim col_pen_f As Pen = New Pen(color_fg, txt_size.Height + 2.0F / G.Transform.Elements(0))
      Dim col_pen_b As Pen = New Pen(color_bg, txt_size.Height)
      col_pen_f.StartCap = Drawing2D.LineCap.Round
      col_pen_f.EndCap = Drawing2D.LineCap.Round
      col_pen_b.StartCap = Drawing2D.LineCap.Round
      col_pen_b.EndCap = Drawing2D.LineCap.Round

      G.DrawLine(col_pen_f, anchor.X - 0.4F * txt_size.Width, anchor.Y, _
                            anchor.X + 0.4F * txt_size.Width, anchor.Y)
      G.DrawLine(col_pen_b, anchor.X - 0.4F * txt_size.Width, anchor.Y, _
                            anchor.X + 0.4F * txt_size.Width, anchor.Y)
      col_pen_f.Dispose()
      col_pen_b.Dispose()

      G.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
      Dim brush As New SolidBrush(color_fg)
      G.DrawString(txt, font, brush, _
        anchor.X - 0.5F * txt_size.Width, anchor.Y - 0.5F * txt_size.Height)
      brush.Dispose()
    End Sub

    ''' <summary>
    ''' Leaves and inner branches get different fill colours; FG_Colour supplies the matching ring
    ''' and wire colour.
    ''' </summary>
    Protected Function BG_Colour() As Color
      If IsLeaf Then Return Color.FromArgb(255, 155, 0)
      Return Color.FromArgb(155, 255, 50)
    End Function
    Protected Function FG_Colour() As Color
      If IsLeaf Then Return Color.FromArgb(100, 0, 0)
      Return Color.FromArgb(0, 50, 0)
    End Function
#End Region

  End Class
#End Region

End Namespace
