Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel
Imports System.Windows.Forms
Imports Grasshopper.GUI.Canvas
Imports System.Drawing

Namespace Grasshopper.GUI.RemotePanel
  ''' <summary>
  ''' A named, coloured group of nodes with a title bar that can be collapsed. Its nodes are stacked
  ''' vertically in the area below the bar, each at its desired height.
  ''' </summary>
  Public Class GH_Group
    Inherits GH_Element

#Region " Members "

    '''<summary>Stores the name of the group.</summary>
    Private m_name As String = String.Empty

    '''<summary>Stores the color of the group.</summary>
    Private m_colour As Color = Color.LightGray

    '''<summary>Stores a collection of all elements in the group.</summary>
    Private m_objects As New List(Of GH_Node)

    '''<summary>Stores the current state of this group.</summary>
    Private m_state As GH_ContainerState = GH_ContainerState.expanded

#End Region

#Region " Constructors "

    Public Sub New(ByVal frontend As IGH_ParentControl)
      MyBase.New(frontend)
      ' Five pixels on every side. DesiredHeight adds Margin.Vertical, which is 10 here.
      Margin = New Padding(5)
    End Sub

    Public Sub New(ByVal frontend As IGH_ParentControl, ByVal new_name As String)
      Me.New(frontend)
      m_name = new_name
    End Sub

    Public Sub New(ByVal frontend As IGH_ParentControl, ByVal new_name As String, ByVal new_area As Rectangle)
      Me.New(frontend)
      Area = new_area
      m_name = new_name
    End Sub

#End Region

#Region " Public Properties "

    Public Property Name() As String
      Get
        Return m_name
      End Get
      Set(ByVal value As String)
        m_name = value
        ' Null is stored as an empty string, so the name drawn by RenderBarText is never null.
        If String.IsNullOrEmpty(m_name) Then m_name = String.Empty
      End Set
    End Property

    '''<summary>Gets or sets the group color.</summary>
    '''<value>A valid color.</value>
    Public Property Colour() As Color
      Get
        Return m_colour
      End Get
      Set(ByVal value As Color)
        m_colour = value
        ' Drops the cached capsule so the next Render builds a new one.
        m_gui_box = Nothing
      End Set
    End Property

    '''<summary>Gets the area of the top bar.</summary>
    Public ReadOnly Property BarArea() As Rectangle
      Get
        Dim b As Rectangle = ClientArea
        b.Height = GH_Group.BarSize
        Return b
      End Get
    End Property

    '''<summary>Gets the area of the bar icon.</summary>
    Public ReadOnly Property BarIconArea() As Rectangle
      Get
        Dim b As Rectangle = ClientArea
        b.Height = GH_Group.BarSize
        b.Width = GH_Group.BarSize
        Return b
      End Get
    End Property

    '''<summary>Gets the area of the bar text.</summary>
    Public ReadOnly Property BarTextArea() As Rectangle
      Get
        Dim b As Rectangle = ClientArea
        b.X += GH_Group.BarSize
        b.Height = GH_Group.BarSize
        ' The text starts after the square icon, so the width shrinks by the same amount and the
        ' right edge stays where it was.
        b.Width -= GH_Group.BarSize
        Return b
      End Get
    End Property

    '''<summary>Gets the area of bar below the name bar.</summary>
    Public ReadOnly Property FoldOutArea() As Rectangle
      Get
        Dim b As Rectangle = ClientArea
        b.Y += GH_Group.BarSize
        ' The height is zero or negative whenever the client area is no taller than the bar.
        b.Height -= GH_Group.BarSize
        Return b
      End Get
    End Property

    '''<summary>Gets the outside boundary of the area inside the group.</summary>
    Public ReadOnly Property ObjectArea() As Rectangle
      Get
        'All objects included in a group should fit nicely inside the group itself.
        'Padding the objects inside the group provides a nicer outline.

        Dim pad As Padding = GH_Group.ContentPadding
        Dim box As Rectangle = FoldOutArea

        Dim o_area As Rectangle = box
        o_area.X += pad.Left
        o_area.Y += pad.Top
        o_area.Width -= pad.Horizontal
        o_area.Height -= pad.Vertical

        ' Example: a fold-out height of 6 minus padding 8 gives -2. It is clamped to 0 at the top
        ' of the fold-out area, so the layout never gets a negative height.
        If o_area.Height < 0 Then
          o_area.Y = box.Y
          o_area.Height = 0
        End If

        Return o_area
      End Get
    End Property

    '''<summary>Gets the number of items in this group.</summary>
    Public ReadOnly Property ObjectCount() As Integer
      Get
        Return m_objects.Count
      End Get
    End Property

    '''<summary>Provides access to all the items contained in this group.</summary>
    Public ReadOnly Property Objects() As List(Of GH_Node)
      Get
        Return m_objects
      End Get
    End Property

#End Region

#Region " Public Methods "

    Public Sub AppendObject(ByVal obj As GH_Node)
      If obj Is Nothing Then Throw New ArgumentNullException("obj")
      ' Child changes bubble up as layout or display expiry of the group. The handlers are
      ' detached through RemoveObject and RemovePlaceHolders.
      AddHandler obj.LayoutExpired, AddressOf ChildLayoutExpired
      AddHandler obj.DisplayExpired, AddressOf ChildDisplayExpires
      m_objects.Add(obj)
      OnLayoutExpired()
    End Sub
    Public Sub InsertObject(ByVal obj As GH_Node, ByVal index As Integer)
      If obj Is Nothing Then Throw New ArgumentNullException("obj")
      AddHandler obj.LayoutExpired, AddressOf ChildLayoutExpired
      AddHandler obj.DisplayExpired, AddressOf ChildDisplayExpires
      m_objects.Insert(index, obj)
      OnLayoutExpired()
    End Sub
    Public Sub RemoveObject(ByVal obj As GH_Node)
      ' Checked first so that no handler is detached from an object this group does not hold.
      If Not m_objects.Contains(obj) Then Throw New ArgumentException("Object doesn't exist in collection.")
      RemoveHandler obj.LayoutExpired, AddressOf ChildLayoutExpired
      RemoveHandler obj.DisplayExpired, AddressOf ChildDisplayExpires
      m_objects.Remove(obj)
      OnLayoutExpired()
    End Sub
    Public Sub RemoveObject(ByVal index As Integer)
      ' Valid indices are 0 to Count - 1. Anything else throws before any handler is touched.
      If index < 0 Then Throw New System.IndexOutOfRangeException("Index must be equal to or larger than zero.")
      If index >= m_objects.Count Then Throw New System.IndexOutOfRangeException("Index must be less than the size of the collection.")
      RemoveHandler m_objects(index).LayoutExpired, AddressOf ChildLayoutExpired
      RemoveHandler m_objects(index).DisplayExpired, AddressOf ChildDisplayExpires
      m_objects.RemoveAt(index)
      OnLayoutExpired()
    End Sub

    Public Sub RemovePlaceHolders()
      ' Builds a new list rather than removing in place. The order of the remaining nodes is kept.
      Dim newobjs As New List(Of GH_Node)(m_objects.Count)
      Dim dirty As Boolean = False
      For i As Integer = 0 To m_objects.Count - 1
        If TypeOf m_objects(i) Is GH_PlaceHolder Then
          RemoveHandler m_objects(i).LayoutExpired, AddressOf ChildLayoutExpired
          RemoveHandler m_objects(i).DisplayExpired, AddressOf ChildDisplayExpires
          dirty = True
        Else
          newobjs.Add(m_objects(i))
        End If
      Next
      ' Only relays out when at least one placeholder was found.
      If dirty Then
        m_objects = newobjs
        LayoutObjects()
      End If
    End Sub

    Private Sub ChildLayoutExpired(ByVal sender As GH_Element)
      OnLayoutExpired()
    End Sub

    Private Sub ChildDisplayExpires(ByVal sender As GH_Element)
      OnDisplayExpired()
    End Sub

    '''<summary>Find the index of the object at the specified location.</summary>
    '''<param name="pt">Search location.</param>
    '''<returns>Returns -1 if no object is found.</returns>
    Public Function IndexAt(ByVal pt As Point) As Integer

      For i As Integer = 0 To m_objects.Count - 1
        If m_objects(i).Contains(pt) Then Return i
      Next
      Return -1

    End Function

    '''<summary>Find the object at the specified location.</summary>
    '''<param name="pt">Search location.</param>
    '''<returns>Null if no object is found.</returns>
    Public Function ObjectAt(ByVal pt As Point) As GH_Node

      Dim index As Integer = IndexAt(pt)
      If index < 0 Then Return Nothing
      Return m_objects(index)

    End Function

    '''<summary>Retrieves information about the nearest objects to Pt.</summary>
    '''<param name="pt">Search location.</param>
    '''<param name="distance">Outputs the distance to the nearest object.</param>
    '''<param name="index">
    ''' Outputs the index of the nearest object.
    ''' If the cursor is close to the bottom of a large node, then the index may be the index of the next node. 
    ''' If the group is empty, then the index is 0.
    ''' </param>
    '''<returns>True on success, false on failure.</returns>
    Public Function ObjectProximity(ByVal pt As Point, ByRef distance As Double, ByRef index As Integer) As Boolean
      ' A collapsed group reports no proximity, and distance and index are left unchanged.
      If Collapsed Then Return False
      distance = Double.MaxValue
      index = -1

      If m_objects.Count = 0 Then
        ' An empty group is measured against its object area, and index 0 means "insert at the
        ' start".
        Dim location As Point = GH_GraphicsUtil.BoxClosestPoint(pt, Me.ObjectArea)
        Dim delta As Double = (location.X - pt.X) * (location.X - pt.X) + (location.Y - pt.Y) * (location.Y - pt.Y)
        distance = Math.Sqrt(delta)
        index = 0
        Return True
      End If

      ' Squared distances are compared here, and the square root is taken only once at the end. On
      ' a tie the earlier node wins.
      For i As Integer = 0 To m_objects.Count - 1
        Dim location As Point = GH_GraphicsUtil.BoxClosestPoint(pt, m_objects(i).ClientArea)
        Dim delta As Double = (location.X - pt.X) * (location.X - pt.X) + (location.Y - pt.Y) * (location.Y - pt.Y)
        If delta < distance Then
          distance = delta
          index = i
        End If
      Next


        ' The index may become Count, which means "append after the last node". Example: last node
        ' Y=100, Height=40 gives a threshold of 136, so any point below 136 appends.
        If index = m_objects.Count - 1 Then
            Dim clientbox As Rectangle = m_objects(m_objects.Count - 1).ClientArea
            If pt.Y > clientbox.Y + 0.9 * clientbox.Height Then
                index = index + 1
            End If
        End If

      If index < 0 Then Return False
      distance = Math.Sqrt(distance)
      Return True
    End Function

#End Region

#Region " Group Attributes "


    '''<summary>Represents the state of the group.</summary>
    Private Enum GH_ContainerState As Integer
      collapsed = 0
      expanded = 1
    End Enum

    '''<summary>Toggles the group between Collapsed and Expanded.</summary>
    Public Sub Toggle()
      If Expanded Then
        Collapse()
      Else
        Expand()
      End If
    End Sub

    '''<summary>Expands the folded group.</summary>
    Public Sub Expand()
      If Expanded Then Return
      m_state = GH_ContainerState.expanded
      OnLayoutExpired()
    End Sub

    '''<summary>Folds the expanded group.</summary>
    Public Sub Collapse()
      If Collapsed Then Return
      m_state = GH_ContainerState.collapsed
      OnLayoutExpired()
    End Sub

    '''<summary>Gets whether or not the group is expanded.</summary>
    Public ReadOnly Property Expanded() As Boolean
      Get
        Return (m_state = GH_ContainerState.expanded)
      End Get
    End Property

    '''<summary>Gets whether or not the group is collapsed.</summary>
    Public ReadOnly Property Collapsed() As Boolean
      Get
        Return (m_state = GH_ContainerState.collapsed)
      End Get
    End Property

    Public Overrides Property Area() As System.Drawing.Rectangle
      Get
        Return MyBase.Area
      End Get
      Set(ByVal value As System.Drawing.Rectangle)
        ' An unchanged area skips the relayout.
        If MyBase.Area = value Then Return
        MyBase.Area = value
        LayoutObjects()
      End Set
    End Property

    '''<summary>Relayout all the nodes inside this group.</summary>
    Public Sub LayoutObjects()
      ' Each node gets the full width of the object area, and y advances by that node's height.
      ' Nodes are not clipped or shrunk to fit the group's height.
      GH_LayoutEngine.EnsureDesiredHeights(Me.m_objects)
      Dim o_area As Rectangle = Me.ObjectArea
      Dim y As Integer = o_area.Top
      For i As Integer = 0 To Me.m_objects.Count - 1
        Dim o_box As Rectangle = m_objects(i).Area
        o_box.X = o_area.X
        o_box.Y = y
        o_box.Width = o_area.Width
        o_box.Height = m_objects(i).DesiredHeight
        Me.m_objects(i).Area = o_box
        y += o_box.Height
      Next

    End Sub

    Public Overrides ReadOnly Property DesiredHeight() As Integer
      Get
        ' Collapsed: 20 + 10 = 30 pixels.
        If Collapsed Then Return GH_Group.BarSize + Me.Margin.Vertical
        Dim height As Integer = 0

        ' An empty expanded group reserves 12 pixels, so its total is 20 + 12 + 10 + 8 = 50.
        If m_objects.Count = 0 Then height += 12

        For i As Integer = 0 To Me.ObjectCount - 1
          height += m_objects(i).DesiredHeight
        Next

        Return GH_Group.BarSize + height + Me.Margin.Vertical + GH_Group.ContentPadding.Vertical

      End Get

    End Property

    '''<summary>Gets the size of the top bar. This can only be a capacity setting, fonts will not affect it.</summary>
    Public Shared ReadOnly Property BarSize() As Integer
      Get
        ' A fixed value. BarArea, the icon square and DesiredHeight all depend on it.
        Return 20
      End Get
    End Property

    Public Shared ReadOnly Property ContentPadding() As Padding
      Get
        ' A new instance is returned on each call, so changing it has no lasting effect.
        Return New Padding(4)
      End Get
    End Property

#End Region

#Region " Interaction Handlers "

    Public Overrides Function RespondToMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs) As GH_ObjectResponse
      If e.Button = MouseButtons.Left Then
        If Me.BarIconArea.Contains(e.Location) Then
          Toggle()
          Return GH_ObjectResponse.Handled
        End If
      End If

      Return MyBase.RespondToMouseClick(e)
    End Function
    ''' <summary>
    ''' A double-click toggles on either the icon or the name text. A single click only toggles on
    ''' the icon.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(ByVal e As System.Windows.Forms.MouseEventArgs) As GH_ObjectResponse
      If e.Button = MouseButtons.Left Then
        If Me.BarIconArea.Contains(e.Location) Then
          Toggle()
          Return GH_ObjectResponse.Handled
        End If
      End If
      If e.Button = MouseButtons.Left Then
        If Me.BarTextArea.Contains(e.Location) Then
          Toggle()
          Return GH_ObjectResponse.Handled
        End If
      End If

      Return MyBase.RespondToMouseDoubleClick(e)
    End Function

#End Region

#Region " Drawing "

    Dim m_gui_box As GH_Capsule

    Public Overrides Sub Render(ByVal G As System.Drawing.Graphics)
      G.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
      G.SmoothingMode = SmoothingMode.HighQuality

      'Rectangle that contains all objects inside the group.
      Dim o_area As Rectangle
      Dim box As Rectangle = MyBase.ClientArea
      o_area = FoldOutArea
      ' Insets the content by 3 pixels on the left, the right and the bottom.
      o_area.X += 3
      o_area.Y += 0
      o_area.Width -= 6
      o_area.Height -= 3

      ' The cached capsule is only valid for the client box it was built for.
      If Not m_gui_box Is Nothing AndAlso Not m_gui_box.Box = box Then
        'Object invalidated.
        m_gui_box = Nothing
      End If

      If m_gui_box Is Nothing Then
        m_gui_box = GH_Capsule.CreateCapsule(box, GH_Palette.Normal)
      End If

      'Box
      m_gui_box.RenderEngine.RenderBackground_Alternative(G, m_colour, False)
      m_gui_box.RenderEngine.RenderOutlines(G, 1.0F, GH_Skin.palette_hidden_standard)

      Dim textBrush As SolidBrush
      Dim foldOutBrush As SolidBrush
      With m_gui_box
        Dim c As Color = Color.White
        ' Black text on bright colours (brightness above 0.5) and white text on dark ones keep the
        ' name readable.
        If Me.Colour.GetBrightness > 0.5 Then c = Color.Black
        textBrush = New SolidBrush(c)
        foldOutBrush = New SolidBrush(Color.White)
      End With

      ' When the group is collapsed or too short, the content, shadow and separators are skipped.
      ' The bar is still drawn.
      If o_area.Height > 0 Then
        G.RenderingOrigin = Me.Area.Location
        G.FillRectangle(foldOutBrush, o_area)
        ' Clipping keeps child rendering and the shadow inside the content rectangle.
        G.SetClip(o_area)

        'Render objects.
        For i As Integer = 0 To m_objects.Count - 1
          m_objects(i).Render(G)
        Next

        GH_GraphicsUtil.ShadowRectangle(G, o_area, 10, 20)

        If Not Me.FrontEnd.EditMode Then
          RenderObjectSeparators(G)
        End If

        ' The clip is reset first so that the outline is drawn on the edge of o_area.
        G.ResetClip()
        G.DrawRectangle(Pens.Black, o_area)
      End If

      'Draw graphical elements.
      RenderBarIcon(G)
      RenderBarText(G, textBrush)

      textBrush.Dispose()

      foldOutBrush.Dispose()

    End Sub

    Private Sub RenderObjectSeparators(ByVal G As Graphics)
      If Me.Collapsed Then Return
      If m_objects.Count < 2 Then Return
      Dim o_area As Rectangle
      o_area = FoldOutArea
      o_area.X += 3
      o_area.Y += 0
      o_area.Width -= 6
      o_area.Height -= 3

      Dim p As New Pen(Color.FromArgb(15, Color.Black))

      For i As Integer = 0 To m_objects.Count - 2
        ' One line goes at the bottom of every node except the last.
        Dim h As Integer = m_objects(i).Y + m_objects(i).Height
        G.DrawLine(p, o_area.X, h, o_area.Right, h)
      Next
      p.Dispose()
    End Sub

    Private Sub RenderBarIcon(ByVal G As Graphics)
      'Gets the icon for the top bar.

      Dim icon As Bitmap = Nothing
      If Me.Expanded Then
        icon = My.Resources.Res_GUI.Expanded_11x11
      Else
        icon = My.Resources.Res_GUI.Collapsed_11x11
      End If

      Dim b As Rectangle = Me.BarIconArea
      GH_GraphicsUtil.RenderCenteredIcon(G, b, icon)

      icon.Dispose()

    End Sub
    Private Sub RenderBarText(ByVal G As Graphics, ByVal B As Brush)
      'Draws the text of the name bar.

      G.DrawString(m_name, GH_FontServer.Standard, B, Me.BarTextArea, GH_TextRenderingConstants.NearCenter)
    End Sub


#End Region

  End Class
End Namespace
