' Implements a collapsible, titled container in the remote control panel that stacks
' GH_RCP_UI_Node children vertically below a coloured header bar. Children are added and removed
' through the collection methods, which subscribe to each child's layout and display expiry events
' so that a change in a child bubbles up as expiry of the group itself. Area changes and
' placeholder removal re-run LayoutObjects, which places the children one under another inside
' ObjectArea, and DesiredHeight reports the matching total so the parent can size the group.
' Clicks on the bar toggle between expanded and collapsed. Render draws the bar capsule, then the
' clipped child content, then the bar icon and caption.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.GUI.RemotePanel
  Public Class GH_RCP_UI_Group
    Inherits GH_RCP_UI_Element

#Region "Internal enumerations"
    ''' <summary>
    ''' Two-state fold-out flag behind Expanded and Collapsed; a new group starts expanded.
    ''' </summary>
    Private Enum GH_ContainerState
      collapsed
      expanded
    End Enum

#End Region

#Region "Members"

    Private m_name As String = String.Empty
    ''' <summary>
    ''' Header bar fill; its brightness also decides between black and white caption text in Render.
    ''' </summary>
    Private m_colour As Color = System.Drawing.Color.LightGray

    Private m_objects As List(Of GH_RCP_UI_Node) = New List(Of GH_RCP_UI_Node)
    Private m_state As GH_ContainerState = GH_ContainerState.expanded

    ''' <summary>
    ''' Cached header capsule. Render rebuilds it whenever its box no longer matches the client
    ''' rectangle, and the Colour setter discards it.
    ''' </summary>
    Private m_gui_box As GH_Capsule
#End Region

#Region "Constructors & Destructors"

    Public Sub New(ByVal frontend As IGH_RCP_ParentControl)
      MyBase.New(frontend)

      ' Five pixels of margin on every side; DesiredHeight adds Margin.Vertical (10) so the parent
      ' leaves that space around the group.
      MyBase.Margin = New Padding(5)

    End Sub

    Public Sub New(ByVal frontend As IGH_RCP_ParentControl, ByVal new_name As String)
      Me.New(frontend)
      m_name = new_name
    End Sub

    Public Sub New(ByVal frontend As IGH_RCP_ParentControl, ByVal new_name As String, ByVal new_area As Rectangle)
      Me.New(frontend)
      Me.Area = new_area
      m_name = new_name
    End Sub


#End Region

#Region "Properties"

    ''' <summary>
    ''' The setter turns a null value into an empty string, but the constructors assign the name
    ''' directly without this step.
    ''' </summary>
    Public Property Name As String
      Get
        Return m_name
      End Get
      Set(ByVal value As String)
        m_name = value

        If String.IsNullOrEmpty(m_name) Then
          m_name = String.Empty
        End If
      End Set
    End Property

    Public Property Colour As Color
      Get
        Return m_colour
      End Get
      Set(ByVal value As Color)
        ' Dropping the cached capsule makes the next Render build a fresh one.
        m_colour = value
        m_gui_box = Nothing
      End Set
    End Property

    ''' <summary>
    ''' The header strip: the top BarSize (20) pixels of ClientArea at full width.
    ''' </summary>
    Public ReadOnly Property BarArea As Rectangle
      Get
        Dim bar_area As Rectangle = ClientArea
        bar_area.Height = BarSize
        Return bar_area
      End Get
    End Property
    ''' <summary>
    ''' A BarSize square at the left end of the header; it holds the expand/collapse glyph and is
    ''' the click target for toggling.
    ''' </summary>
    Public ReadOnly Property BarIconArea As Rectangle
      Get
        Dim bar_area As Rectangle = ClientArea
        bar_area.Height = BarSize
        bar_area.Width = BarSize
        Return bar_area
      End Get
    End Property
    ''' <summary>
    ''' The header to the right of the icon square, where the name is drawn; a 200-pixel-wide client
    ''' gives X + 20 and width 180.
    ''' </summary>
    Public ReadOnly Property BarTextArea As Rectangle
      Get
        Dim bar_area As Rectangle = ClientArea
        bar_area.X += BarSize
        bar_area.Height = BarSize
        bar_area.Width -= BarSize

        Return bar_area
      End Get
    End Property
    ''' <summary>
    ''' Everything in ClientArea below the header; a 60-pixel-high client gives a 40-pixel fold-out.
    ''' </summary>
    Public ReadOnly Property FoldOutArea As Rectangle
      Get
        Dim fold_area As Rectangle = ClientArea
        fold_area.Y += BarSize
        fold_area.Height -= BarSize

        Return fold_area
      End Get
    End Property
    ''' <summary>
    ''' FoldOutArea shrunk by ContentPadding (4 on each side). When the fold-out is shorter than the
    ''' 8 pixels of vertical padding, for example 5 pixels high giving -3, the height is clamped to
    ''' 0 and the top is reset to the fold-out top.
    ''' </summary>
    Public ReadOnly Property ObjectArea As Rectangle
      Get
        Dim padding As Padding = ContentPadding
        Dim client As Rectangle = FoldOutArea

        Dim area As Rectangle = client
        area.X += padding.Left
        area.Y += padding.Top
        area.Width -= padding.Horizontal
        area.Height -= padding.Vertical

        If area.Height < 0 Then
          area.Y = client.Y
          area.Height = 0
        End If

        Return area
      End Get
    End Property


    Public ReadOnly Property ObjectCount As Integer
      Get
        Return m_objects.Count
      End Get
    End Property
    ''' <summary>
    ''' Returns the live list itself. The handler wiring and layout expiry done by AppendObject,
    ''' InsertObject and the RemoveObject overloads happen only when those methods are used.
    ''' </summary>
    Public ReadOnly Property Objects As List(Of GH_RCP_UI_Node)
      Get
        Return m_objects
      End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Hooks the child's expiry events before adding it, so its layout and display changes
    ''' propagate as this group's expiry. It then flags the group's own layout as expired.
    ''' </summary>
    Public Sub AppendObject(ByVal obj As GH_RCP_UI_Node)
      If obj Is Nothing Then Throw New ArgumentNullException("obj")

      AddHandler obj.LayoutExpired, AddressOf ChildLayoutExpired
      AddHandler obj.DisplayExpired, AddressOf ChildDisplayExpires

      m_objects.Add(obj)
      OnLayoutExpired()
    End Sub
    ''' <summary>
    ''' Same wiring as AppendObject. The index follows List.Insert rules, so it must lie between 0
    ''' and ObjectCount.
    ''' </summary>
    Public Sub InsertObject(ByVal obj As GH_RCP_UI_Node, ByVal index As Integer)
      If obj Is Nothing Then Throw New ArgumentNullException("obj")

      AddHandler obj.LayoutExpired, AddressOf ChildLayoutExpired
      AddHandler obj.DisplayExpired, AddressOf ChildDisplayExpires

      m_objects.Insert(index, obj)
      OnLayoutExpired()
    End Sub
    ''' <summary>
    ''' A node that is not in the collection, Nothing included, raises ArgumentException. Handlers
    ''' are detached before removal so the group stops reacting to the node.
    ''' </summary>
    Public Sub RemoveObject(ByVal obj As GH_RCP_UI_Node)
      If (m_objects.Contains(obj) = False) Then Throw New ArgumentException("Object doesn't exist in collection.")

      RemoveHandler obj.LayoutExpired, AddressOf ChildLayoutExpired
      RemoveHandler obj.DisplayExpired, AddressOf ChildDisplayExpires

      m_objects.Remove(obj)
      OnLayoutExpired()
    End Sub
    ''' <summary>
    ''' Valid indices run from 0 to ObjectCount - 1; any other index raises IndexOutOfRangeException
    ''' before any handler is touched.
    ''' </summary>
    Public Sub RemoveObject(ByVal index As Integer)
      If (index < 0) Then Throw New IndexOutOfRangeException("Index must be equal to or larger than zero.")
      If (index >= m_objects.Count) Then Throw New IndexOutOfRangeException("Index must be less than the size of the collection.")

      RemoveHandler m_objects(index).LayoutExpired, AddressOf ChildLayoutExpired
      RemoveHandler m_objects(index).DisplayExpired, AddressOf ChildDisplayExpires

      m_objects.RemoveAt(index)
      OnLayoutExpired()
    End Sub

    ''' <summary>
    ''' Rebuilds the list without GH_RCP_UI_PlaceHolder entries and unhooks each dropped one. The
    ''' list is replaced and the children relaid out only when at least one placeholder was found.
    ''' </summary>
    Public Sub RemovePlaceHolders()
      Dim clean_list As New List(Of GH_RCP_UI_Node)(m_objects.Count)
      Dim found As Boolean = False

      For i As Integer = 0 To m_objects.Count - 1
        If (TypeOf (Me.m_objects(i)) Is GH_RCP_UI_PlaceHolder) Then
          found = True
          RemoveHandler m_objects(i).LayoutExpired, AddressOf ChildLayoutExpired
          RemoveHandler m_objects(i).DisplayExpired, AddressOf ChildDisplayExpires
        Else
          clean_list.Add(Me.m_objects(i))
        End If
      Next

      If (found = True) Then
        m_objects = clean_list

        Me.LayoutObjects()
      End If
    End Sub

    ''' <summary>
    ''' Forward a child's expiry as this group's own, through the base class expiry calls.
    ''' </summary>
    Private Sub ChildLayoutExpired(ByVal sender As GH_RCP_UI_Element)
      OnLayoutExpired()
    End Sub
    Private Sub ChildDisplayExpires(ByVal sender As GH_RCP_UI_Element)
      OnDisplayExpired()
    End Sub

    ''' <summary>
    ''' Returns the first child whose Contains accepts the point, or -1 when none does.
    ''' </summary>
    Public Function IndexAt(ByVal pt As Point) As Integer
      For i As Integer = 0 To m_objects.Count - 1
        If (m_objects(i).Contains(pt)) Then
          Return i
        End If
      Next

      Return -1
    End Function
    Public Function ObjectAt(ByVal pt As Point) As GH_RCP_UI_Node
      Dim index As Integer = Me.IndexAt(pt)
      If (index < 0) Then Return Nothing
      Return m_objects(index)
    End Function
    ''' <summary>
    ''' Finds the insertion slot nearest to pt. A collapsed group returns False and leaves distance
    ''' and index as they were passed in. An empty group returns index 0 with the distance to
    ''' ObjectArea. Otherwise index is the child with the smallest squared distance to its client
    ''' box, and distance becomes the square root of that.
    ''' </summary>
    Public Function ObjectProximity(ByVal pt As Point, ByRef distance As Double, ByRef index As Integer) As Boolean
      If (Me.Collapsed = True) Then Return False

      distance = Double.MaxValue
      index = -1

      If (m_objects.Count = 0) Then
        Dim a_pt As Point = GH_GraphicsUtil.BoxClosestPoint(pt, Me.ObjectArea)
        Dim a_dt As Double = (a_pt.X - pt.X) * (a_pt.X - pt.X) + (a_pt.Y - pt.Y) * (a_pt.Y - pt.Y)

        distance = Math.Sqrt(a_dt)
        index = 0

        Return True
      End If

      For i As Integer = 0 To m_objects.Count - 1
        Dim folder_closest As Point = GH_GraphicsUtil.BoxClosestPoint(pt, m_objects(i).ClientArea)
        Dim folder_dist As Double = (folder_closest.X - pt.X) * (folder_closest.X - pt.X) + (folder_closest.Y - pt.Y) * (folder_closest.Y - pt.Y)

        If (folder_dist < distance) Then
          distance = folder_dist
          index = i
        End If
      Next

      ' A point in the bottom tenth of the last child moves the slot past it. For a last child at
      ' Y 100 with height 20, any pt.Y above 118 gives index = ObjectCount.
      If (index = m_objects.Count - 1) Then
        Dim client As Rectangle = m_objects(m_objects.Count - 1).ClientArea
        If (pt.Y > client.Y + 0.9 * client.Height) Then
          index = index + 1
        End If
      End If

      If (index < 0) Then Return False

      distance = Math.Sqrt(distance)
      Return True
    End Function

    Public Sub Toggle()
      If (Me.Expanded = True) Then
        Me.Collapse()
      Else
        Me.Expand()
      End If
    End Sub

    ''' <summary>
    ''' Expand and Collapse both return early when already in the target state, so no layout expiry
    ''' is raised for a no-op.
    ''' </summary>
    Public Sub Expand()
      If (Me.Expanded = True) Then Return

      m_state = GH_ContainerState.expanded
      OnLayoutExpired()
    End Sub
    Public Sub Collapse()
      If (Me.Collapsed = True) Then Return

      m_state = GH_ContainerState.collapsed
      OnLayoutExpired()
    End Sub


    Public ReadOnly Property Expanded As Boolean
      Get
        Return (m_state = GH_ContainerState.expanded)
      End Get
    End Property
    Public ReadOnly Property Collapsed As Boolean
      Get
        Return (m_state = GH_ContainerState.collapsed)
      End Get
    End Property

    ''' <summary>
    ''' Setting an equal rectangle returns at once. A real change stores it and restacks the
    ''' children into the new ObjectArea.
    ''' </summary>
    Public Overrides Property Area As Rectangle
      Get
        Return MyBase.Area
      End Get
      Set(ByVal value As Rectangle)
        If (MyBase.Area = value) Then Return

        MyBase.Area = value
        Me.LayoutObjects()
      End Set
    End Property

    ''' <summary>
    ''' Stacks the children top to bottom inside ObjectArea with no gaps, each at full width and at
    ''' its DesiredHeight. The fold state is not consulted here.
    ''' </summary>
    Public Sub LayoutObjects()
      GH_RCP_UI_LayoutEngine.EnsureDesiredHeights(m_objects)

      Dim objects As Rectangle = Me.ObjectArea
      Dim top As Integer = objects.Top

      For i As Integer = 0 To m_objects.Count - 1
        Dim a_area As Rectangle = m_objects(i).Area
        a_area.X = objects.X
        a_area.Y = top
        a_area.Width = objects.Width
        a_area.Height = m_objects(i).DesiredHeight

        Me.m_objects(i).Area = a_area

        top += a_area.Height
      Next
    End Sub

    ''' <summary>
    ''' Collapsed: header plus margin, 20 + 10 = 30. Expanded: header, children, margin and padding.
    ''' An empty expanded group reserves 12 pixels for content, giving 20 + 12 + 10 + 8 = 50.
    ''' </summary>
    Public Overrides ReadOnly Property DesiredHeight As Integer
      Get
        If (Collapsed = True) Then Return BarSize + Margin.Vertical

        Dim cnt_height As Integer = 0
        If (m_objects.Count = 0) Then cnt_height += 12

        For i As Integer = 0 To m_objects.Count - 1
          cnt_height += m_objects(i).DesiredHeight
        Next

        Return BarSize + cnt_height + Margin.Vertical + ContentPadding.Vertical
      End Get
    End Property

    Public Shared ReadOnly Property BarSize As Integer
      Get
        Return 20
      End Get
    End Property
    ''' <summary>
    ''' Builds a new Padding of 4 on every side on each call, so Horizontal and Vertical are both 8.
    ''' </summary>
    Public Shared ReadOnly Property ContentPadding As Padding
      Get
        Dim pad As New Padding()
        pad.All = 4

        Return pad
      End Get
    End Property

#End Region

#Region "Methods - Response"

    ''' <summary>
    ''' A left click on the icon square toggles the fold; any other click goes to the base class.
    ''' </summary>
    Public Overrides Function RespondToMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs) As Canvas.GH_ObjectResponse
      If (e.Button = Windows.Forms.MouseButtons.Left) Then
        If (Me.BarIconArea.Contains(e.Location) = True) Then
          Me.Toggle()
          Return GH_ObjectResponse.Handled
        End If
      End If

      Return MyBase.RespondToMouseClick(e)
    End Function
    ''' <summary>
    ''' A left double click on either the icon square or the caption toggles the fold.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(ByVal e As System.Windows.Forms.MouseEventArgs) As Canvas.GH_ObjectResponse
      If (e.Button = Windows.Forms.MouseButtons.Left) Then
        If (Me.BarIconArea.Contains(e.Location) = True) Then
          Me.Toggle()
          Return GH_ObjectResponse.Handled
        End If
      End If

      If (e.Button = Windows.Forms.MouseButtons.Left) Then
        If (Me.BarTextArea.Contains(e.Location) = True) Then
          Me.Toggle()
          Return GH_ObjectResponse.Handled
        End If
      End If

      Return MyBase.RespondToMouseDoubleClick(e)
    End Function

#End Region

#Region "Methods - Render"

    Public Overrides Sub Render(ByVal G As System.Drawing.Graphics)
      G.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
      G.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

      ' The capsule spans the whole ClientArea. The fold-out panel is then painted over its lower
      ' part, inset 3 pixels on the left, right and bottom.
      Dim bar_area As Rectangle = Me.ClientArea
      Dim fold_area As Rectangle
      fold_area = Me.FoldOutArea
      fold_area.X += 3
      fold_area.Y += 0
      fold_area.Width -= 6
      fold_area.Height -= 3

      ' The cached capsule is reused only while its box still equals the client rectangle.
      If (m_gui_box IsNot Nothing) Then
        If (m_gui_box.Box <> bar_area) Then
          m_gui_box = Nothing
        End If
      End If

      If (m_gui_box Is Nothing) Then
        m_gui_box = GH_Capsule.CreateCapsule(bar_area, GH_Palette.Normal)
      End If

      m_gui_box.RenderEngine.RenderBackground_Alternative(G, m_colour, False)
      m_gui_box.RenderEngine.RenderOutlines(G, 1.0F, GH_Skin.palette_hidden_standard)

      ' Caption colour is black on a bar brighter than 0.5 and white otherwise.
      Dim black As Color = Color.White
      If (Me.Colour.GetBrightness > 0.5) Then black = Color.Black
      Dim black_b As New SolidBrush(black)
      Dim white_b As New SolidBrush(Color.White)

      ' Content drawing is skipped when the inset fold-out has no height left.
      If (fold_area.Height > 0) Then
        G.RenderingOrigin = MyBase.Area.Location
        G.FillRectangle(white_b, fold_area)

        ' Clipping keeps the children, shadow and separators inside the white panel. The clip is
        ' reset before the border so the outline is drawn in full.
        G.SetClip(fold_area)

        For i As Integer = 0 To m_objects.Count - 1
          m_objects(i).Render(G)
        Next
        GH_GraphicsUtil.ShadowRectangle(G, fold_area, 10, 20)
        ' Separators are drawn only outside edit mode.
        If (Me.FrontEnd.EditMode = False) Then
          Me.RenderObjectSeparators(G)
        End If

        G.ResetClip()

        G.DrawRectangle(Pens.Black, fold_area)
      End If

      Me.RenderBarIcon(G)
      Me.RenderBarText(G, black_b)

      black_b.Dispose()
      white_b.Dispose()
    End Sub

    ''' <summary>
    ''' Draws a faint line (alpha 15) under every child except the last, so fewer than two children
    ''' need no lines.
    ''' </summary>
    Private Sub RenderObjectSeparators(ByVal G As System.Drawing.Graphics)
      If (Me.Collapsed = True) Then Return
      If (m_objects.Count < 2) Then Return

      Dim fold_area As Rectangle = Me.FoldOutArea
      fold_area.X += 3
      fold_area.Y += 0
      fold_area.Width -= 6
      fold_area.Height -= 3

      Dim separator As New Pen(Color.FromArgb(15, Color.Black))
      For i As Integer = 0 To m_objects.Count - 2
        Dim separator_y As Integer = m_objects(i).Y + m_objects(i).Height
        G.DrawLine(separator, fold_area.X, separator_y, fold_area.Right, separator_y)
      Next

      separator.Dispose()
    End Sub
    ''' <summary>
    ''' Picks the expanded or collapsed glyph, centres it in the icon square and disposes the bitmap
    ''' after drawing.
    ''' </summary>
    Private Sub RenderBarIcon(ByVal G As System.Drawing.Graphics)
      Dim bar_icon As Bitmap = Nothing
      If (Me.Expanded = True) Then
        bar_icon = My.Resources.Res_GUI.Expanded_11x11
      Else
        bar_icon = My.Resources.Res_GUI.Collapsed_11x11
      End If

      Dim bar_area As Rectangle = Me.BarIconArea
      GH_GraphicsUtil.RenderCenteredIcon(G, bar_area, bar_icon)

      bar_icon.Dispose()
    End Sub
    ''' <summary>
    ''' The caption is left-aligned and vertically centred in BarTextArea, using the brush chosen in
    ''' Render.
    ''' </summary>
    Private Sub RenderBarText(ByVal G As System.Drawing.Graphics, ByVal B As System.Drawing.Brush)
      G.DrawString(m_name, GH_FontServer.Standard, B, Me.BarTextArea, GH_TextRenderingConstants.StringFormat(StringAlignment.Near, StringAlignment.Center))
    End Sub

#End Region

  End Class
End Namespace
