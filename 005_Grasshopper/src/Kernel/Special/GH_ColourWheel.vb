' Provides the canvas attributes and the parameter for a colour wheel that turns each incoming
' integer into a palette of GH_Colour values. GH_ColourWheelAttributes draws a wheel of radius 100
' around its pivot and stores that circle in the owner's state. It uses the circle for picking and
' sends left-button drags to the state's grip methods. GH_ColourWheel owns the
' GH_ColourWheelState. Its menu switches the style, CollectVolatileData_FromSources reads the
' state to build one palette per grafted integer, and Write/Read and SaveState/LoadState persist
' it. Grip drags and style changes both record undo before changing the state, then expire the
' solution.
Imports Rhino.Geometry

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Keeps a fixed 200 by 200 square centred on the pivot, matching the radius-100 circle built in
  ''' Render. m_recordUndo ties each grip drag to at most one undo record.
  ''' </summary>
  Public Class GH_ColourWheelAttributes
    Inherits GH_Attributes(Of GH_ColourWheel)

    Public Sub New(owner As GH_ColourWheel)
      MyBase.New(owner)
      ' No undo is pending until a grip is actually grabbed.
      m_recordUndo = False
      Me.Pivot = PointF.Empty
      ' The starting bounds are centred on the origin, which matches the empty pivot set just
      ' above.
      Me.Bounds = New Rectangle(-100, -100, 200, 200)
    End Sub

    Protected Overrides Sub Layout()
      MyBase.Layout()
      ' The pivot is converted to a whole-number point before the bounds are rebuilt around it.
      ' The 100-unit half-width matches the wheel radius used in Render.
      Me.Pivot = GH_Convert.ToPoint(Me.Pivot)
      Me.Bounds = New RectangleF(Me.Pivot.X - 100.0F, Me.Pivot.Y - 100.0F, 200.0F, 200.0F)
    End Sub

    Public Overrides ReadOnly Property AllowMessageBalloon As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' A left press is captured only when BeginGripDrag reports a grip at the cursor. Any other
    ''' press falls through to the base handling.
    ''' </summary>
    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (e.Button = MouseButtons.Left) Then
        If (Me.Owner.State.BeginGripDrag(e.CanvasLocation)) Then
          ' This only arms undo. A click with no movement leaves no undo entry.
          Me.m_recordUndo = True
          Return GH_ObjectResponse.Capture
        End If
      End If
      Return MyBase.RespondToMouseDown(sender, e)
    End Function

    Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (Me.Owner.State.Dragging) Then
        ' The first move of a drag records "Wheel Change" before ContinueGripDrag changes
        ' anything, so undo returns to the state before the drag. Clearing the flag keeps later
        ' moves from adding more records.
        If (Me.m_recordUndo) Then
          Me.m_recordUndo = False
          Me.Owner.RecordUndoEvent("Wheel Change")
        End If
        ' The solution is expired only when ContinueGripDrag reports a change.
        If (Me.Owner.State.ContinueGripDrag(e.CanvasLocation)) Then
          MyBase.Owner.ExpireSolution(True)
          Return GH_ObjectResponse.Handled
        End If
      End If
      Return MyBase.RespondToMouseMove(sender, e)
    End Function

    Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' A drag in progress is ended and the mouse capture released. Otherwise the base handler
      ' decides.
      If (Me.Owner.State.Dragging) Then
        Me.Owner.State.EndGripDrag()
        Return GH_ObjectResponse.Release
      End If
      Return MyBase.RespondToMouseUp(sender, e)
    End Function

    ''' <summary>
    ''' A cheap bounds test runs first, then a distance test against the circle Render last stored
    ''' in State.Wheel. With radius 100, a point 101.5 from the centre hits, and one 102 away misses
    ''' because the test is strictly less than radius plus 2.
    ''' </summary>
    Public Overrides Function IsPickRegion(point As PointF) As Boolean
      If (Not Me.Bounds.Contains(point)) Then
        Return False
      End If
      Dim circle As Circle = Me.Owner.State.Wheel
      Dim distance As Double = circle.Center.DistanceTo(New Point3d(CDbl(point.X), CDbl(point.Y), 0))
      Return distance < Me.Owner.State.Wheel.Radius + 2
    End Function

    Public Overrides Function IsPickRegion(box As RectangleF, method As GH_PickBox) As Boolean
      Select Case method
        Case GH_PickBox.Crossing
          Dim hit = False
          Dim circle As Circle = Me.Owner.State.Wheel
          ' Takes the box point closest to the wheel centre. If that point lies within radius plus
          ' 2, the box touches the wheel. For example, with centre (0,0), radius 100 and a box
          ' spanning x 101 to 150 and y -10 to 10, the closest point is (101,0). It lies 101 away,
          ' which is under 102, so it counts as a hit.
          Dim closest As PointF = GH_GraphicsUtil.BoxClosestPoint(New PointF(Convert.ToSingle(circle.Center.X), Convert.ToSingle(circle.Center.Y)), box)
          hit = circle.Center.DistanceTo(New Point3d(CDbl(closest.X), CDbl(closest.Y), 0)) < circle.Radius + 2 ' 2 for some margin
          Return hit
        Case GH_PickBox.Window
          ' Window selection uses the base test on the square bounds. Every other pick method
          ' returns False below.
          Return MyBase.IsPickRegion(box, method)
      End Select
      Return False
    End Function

    Public Overrides Sub SetupTooltip(point As PointF, e As GH_TooltipDisplayEventArgs)
      e.Title = "Colour Wheel"
      e.Text = Me.Owner.Description
      e.Description = "The input for the Colour Wheel consists of an integer indicating how many colours to generate in a single palette."
      e.Icon = Me.Owner.Icon_24x24
    End Sub

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Wires
          Me.RenderIncomingWires(canvas.Painter, Me.Owner.Sources, Me.Owner.WireDisplay)
        Case GH_CanvasChannel.Objects
          ' Nothing is drawn on the objects channel when the bounds are outside the viewport.
          If (canvas.Viewport.IsVisible(Me.Bounds, 0)) Then
            GH_CapsuleRenderEngine.RenderInputGrip(graphics, canvas.Viewport.Zoom, Me.InputGrip, True)
            GH_CapsuleRenderEngine.RenderOutputGrip(graphics, canvas.Viewport.Zoom, Me.OutputGrip, True)
            ' The circle is rebuilt from the pivot on every render and stored in State.Wheel
            ' before RenderWheel runs. Picking and grip drags read this stored circle, so they
            ' follow wherever the wheel was last drawn.
            Dim circle As Circle = New Circle(New Point3d(CDbl(Me.Pivot.X), CDbl(Me.Pivot.Y), 0), 100)
            Me.Owner.State.Wheel = circle
            ' GH_Canvas.ZoomFadeMedium is divided by 255 to give the fraction passed to
            ' RenderWheel. The selection flag is passed along with it.
            Me.Owner.State.RenderWheel(graphics, GH_Canvas.ZoomFadeMedium / 255.0, Me.Selected)
          End If
          Exit Select
      End Select
    End Sub

    Protected m_recordUndo As Boolean
  End Class

  ''' <summary>
  ''' A colour parameter whose palettes come from its GH_ColourWheelState and the integers on its
  ''' sources rather than from stored colours.
  ''' </summary>
  Public Class GH_ColourWheel
    Inherits GH_Param(Of GH_Colour)
    Implements IGH_StateAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Colour Wheel", "Wheel", "Creates a palette of related colours", "Params", "Input"))
      ' m_grips already exists here. VB runs its field initializer after the base constructor and
      ' before this line, so SetDefault makes a new wheel start as Triad.
      Me.m_grips.SetDefault(GH_ColourWheelStyle.Triad)
    End Sub

    Public Overrides Sub CreateAttributes()
      Me.m_attributes = New GH_ColourWheelAttributes(Me)
    End Sub

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ColourWheel_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{51A2EDE9-8F8C-4fdf-A375-999C2062EAB7}")
      End Get
    End Property

    Public Property State As GH_ColourWheelState
      Get
        Return Me.m_grips
      End Get
      Set(value As GH_ColourWheelState)
        ' A Nothing value is swapped for a fresh state, so State never returns null to the
        ' attributes or the solution code.
        If (value Is Nothing) Then
          value = New GH_ColourWheelState
        End If
        Me.m_grips = value
      End Set
    End Property

#Region "Menu"
    ''' <summary>
    ''' Append custom menu items.
    ''' </summary>
    Public Overrides Function AppendMenuItems(menu As ToolStripDropDown) As Boolean

      Menu_AppendWireDisplay(menu)
      Menu_AppendDisconnectWires(menu)

      GH_DocumentObject.Menu_AppendSeparator(menu)

      Menu_AppendFlattenParameter(menu)
      Menu_AppendGraftParameter(menu)
      Menu_AppendSimplifyParameter(menu)

      GH_DocumentObject.Menu_AppendSeparator(menu)

      Dim monochromatic = GH_DocumentObject.Menu_AppendItem(menu, "Monochromatic", New EventHandler(AddressOf Menu_MonochromaticClicked), My.Resources.Res_ContextMenu.ColourWheelMonochromatic)
      Dim bichromatic = GH_DocumentObject.Menu_AppendItem(menu, "Bichromatic", New EventHandler(AddressOf Menu_BichromaticClicked), My.Resources.Res_ContextMenu.ColourWheelBichromatic)
      Dim trichromatic = GH_DocumentObject.Menu_AppendItem(menu, "Trichromatic", New EventHandler(AddressOf Menu_TrichromaticClicked), My.Resources.Res_ContextMenu.ColourWheelTrichromatic)
      Dim tetrachromatic = GH_DocumentObject.Menu_AppendItem(menu, "Tetrachromatic", New EventHandler(AddressOf Menu_TetrachromaticClicked), My.Resources.Res_ContextMenu.ColourWheelTetrachromatic)

      GH_DocumentObject.Menu_AppendSeparator(menu)

      Dim complementary = GH_DocumentObject.Menu_AppendItem(menu, "Complementary", New EventHandler(AddressOf Menu_ComplementaryClicked), My.Resources.Res_ContextMenu.ColourWheelComplementary)
      Dim triad = GH_DocumentObject.Menu_AppendItem(menu, "Triad", New EventHandler(AddressOf Menu_TriadClicked), My.Resources.Res_ContextMenu.ColourWheelTriad)
      Dim tetrad = GH_DocumentObject.Menu_AppendItem(menu, "Tetrad", New EventHandler(AddressOf Menu_TetradClicked), My.Resources.Res_ContextMenu.ColourWheelTetrad)

      GH_DocumentObject.Menu_AppendSeparator(menu)

      monochromatic.ToolTipText = "A single continuous range of colours."
      bichromatic.ToolTipText = "Two separate colour ranges."
      trichromatic.ToolTipText = "Three separate colour ranges."
      tetrachromatic.ToolTipText = "Four separate colour ranges."

      complementary.ToolTipText = "Two complementary colour ranges."
      triad.ToolTipText = "Three distributed colour ranges."
      tetrad.ToolTipText = "Four distributed colour ranges."

      Menu_AppendObjectHelp(menu)
      Return True
    End Function

    ''' <summary>
    ''' Every style handler returns early when the style is already active, so no empty undo record
    ''' or recompute happens. It records undo before switching, so undo restores the prior style. It
    ''' then expires the solution so palettes are rebuilt under the new style.
    ''' </summary>
    Private Sub Menu_MonochromaticClicked(sender As Object, e As EventArgs)

      If (Me.State.Style = GH_ColourWheelStyle.Monochromatic) Then Return
      RecordUndoEvent("Monochromatic")
      Me.State.Style = GH_ColourWheelStyle.Monochromatic
      ' Passes the lowest grip's current value back through SetGrip. Whatever SetGrip applies to
      ' that grip therefore runs with the new style in place.
      Me.State.SetGrip(GH_ColourWheelGrip.LowestIndex, Me.State.GetGrip(GH_ColourWheelGrip.LowestIndex))
      ExpireSolution(True)

    End Sub
    Private Sub Menu_BichromaticClicked(sender As Object, e As EventArgs)

      If (Me.State.Style = GH_ColourWheelStyle.Bichromatic) Then Return
      RecordUndoEvent("Bichromatic")
      Me.State.Style = GH_ColourWheelStyle.Bichromatic
      Me.State.SetGrip(GH_ColourWheelGrip.LowestIndex, Me.State.GetGrip(GH_ColourWheelGrip.LowestIndex))
      ExpireSolution(True)

    End Sub
    Private Sub Menu_TrichromaticClicked(sender As Object, e As EventArgs)

      If (Me.State.Style = GH_ColourWheelStyle.Trichromatic) Then Return
      RecordUndoEvent("Trichromatic")
      Me.State.Style = GH_ColourWheelStyle.Trichromatic
      Me.State.SetGrip(GH_ColourWheelGrip.LowestIndex, Me.State.GetGrip(GH_ColourWheelGrip.LowestIndex))
      ExpireSolution(True)

    End Sub
    Private Sub Menu_TetrachromaticClicked(sender As Object, e As EventArgs)

      If (Me.State.Style = GH_ColourWheelStyle.Tetrachromatic) Then Return
      RecordUndoEvent("Tetrachromatic")
      Me.State.Style = GH_ColourWheelStyle.Tetrachromatic
      Me.State.SetGrip(GH_ColourWheelGrip.LowestIndex, Me.State.GetGrip(GH_ColourWheelGrip.LowestIndex))
      ExpireSolution(True)

    End Sub

    Private Sub Menu_ComplementaryClicked(sender As Object, e As EventArgs)

      If (Me.State.Style = GH_ColourWheelStyle.Complementary) Then Return
      RecordUndoEvent("Complementary")
      Me.State.Style = GH_ColourWheelStyle.Complementary
      Me.State.SetGrip(GH_ColourWheelGrip.LowestIndex, Me.State.GetGrip(GH_ColourWheelGrip.LowestIndex))
      ExpireSolution(True)

    End Sub
    Private Sub Menu_TriadClicked(sender As Object, e As EventArgs)

      If (Me.State.Style = GH_ColourWheelStyle.Triad) Then Return
      RecordUndoEvent("Triad")
      Me.State.Style = GH_ColourWheelStyle.Triad
      Me.State.SetGrip(GH_ColourWheelGrip.LowestIndex, Me.State.GetGrip(GH_ColourWheelGrip.LowestIndex))
      ExpireSolution(True)

    End Sub
    Private Sub Menu_TetradClicked(sender As Object, e As EventArgs)

      If (Me.State.Style = GH_ColourWheelStyle.Tetrad) Then Return
      RecordUndoEvent("Tetrad")
      Me.State.Style = GH_ColourWheelStyle.Tetrad
      Me.State.SetGrip(GH_ColourWheelGrip.LowestIndex, Me.State.GetGrip(GH_ColourWheelGrip.LowestIndex))
      ExpireSolution(True)

    End Sub
#End Region

    ''' <summary>
    ''' Ignores the base collection. Every source's items are read as integers into one tree, each
    ''' integer is grafted into its own branch, and one palette is appended per branch under the
    ''' same path.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()
      ' Clearing first means a wheel with no sources outputs an empty tree rather than stale
      ' palettes.
      Me.VolatileData.Clear()
      If Me.SourceCount = 0 Then Return

      Dim tree As New DataTree(Of Integer)

      For Each source As IGH_Param In Me.Sources
        source.CollectData()
        ' A source that did not reach Collected or Computed after CollectData contributes nothing.
        If source.Phase <> GH_SolutionPhase.Collected AndAlso source.Phase <> GH_SolutionPhase.Computed Then Continue For
        For index As Integer = 0 To source.VolatileData.PathCount - 1
          Dim path = source.VolatileData.Path(index)
          Dim branch = source.VolatileData.Branch(index)
          ' An empty branch still gets its path created, but no value is added to it.
          If branch.Count = 0 Then
            tree.EnsurePath(path)
          Else
            For i As Integer = 0 To branch.Count - 1
              ' Each branch item is cast to IGH_Goo. A null item counts as 0.
              Dim ghGoo = DirectCast(branch(i), IGH_Goo)
              Dim num As Integer
              If ghGoo Is Nothing Then
                tree.Add(0, path)
              ElseIf GH_Convert.ToInt32(ghGoo, num, GH_Conversion.Both) Then
                tree.Add(num, path)
              Else
                ' A non-convertible item raises an error message. It is then left out, and the
                ' remaining items are still processed.
                Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "The colour wheel must be supplied with integers")
              End If
            Next
          End If
        Next
      Next

      ' Grafting moves every integer into its own branch, so the loop below reads each one
      ' separately.
      tree.Graft(False)

      ' seed grows by 3 before each branch is used. The first palette gets 3, the second 6, and
      ' the third 9, so the value a palette receives depends on its branch order.
      Dim seed As Integer = 0
      For index As Integer = 0 To tree.BranchCount - 1
        seed += 3
        Dim path As GH_Path = tree.Path(index)
        ' The grafted branch's first item is the integer handed to CreatePalette.
        Dim palette As List(Of Color) = Me.State.CreatePalette(seed, tree.Branch(path)(0))
        Dim colours As New List(Of GH_Colour)
        For Each col As Color In palette
          colours.Add(New GH_Colour(col))
        Next
        ' Each palette goes under the same path as its integer, so the output tree mirrors the
        ' grafted input paths.
        Me.m_data.AppendRange(colours, path)
      Next

      Me.m_data.TrimExcess()

    End Sub

    ''' <summary>
    ''' The state is written ahead of the base data. Read consumes them in that same order.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Me.State.Write(writer)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Triad defaults are applied first, so the read starts from a known state rather than from
      ' whatever the wheel held before.
      Me.State.SetDefault(GH_ColourWheelStyle.Triad)
      Me.State.Read(reader)
      Return MyBase.Read(reader)
    End Function

#Region "IGH_StateAwareObject Members"

    ''' <summary>
    ''' Only the wheel state is stored, in a loose chunk named "Wheel" and serialized to XML.
    ''' LoadState rebuilds that chunk from the string and reads it into the existing state without
    ''' expiring the solution.
    ''' </summary>
    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      Dim chunk As New GH_IO.Serialization.GH_LooseChunk("Wheel")
      Me.State.Write(chunk)
      Return chunk.Serialize_Xml()
    End Function

    Public Sub LoadState(state As String) Implements IGH_StateAwareObject.LoadState
      Dim chunk As New GH_IO.Serialization.GH_LooseChunk("Wheel")
      chunk.Deserialize_Xml(state)
      Me.State.Read(chunk)
    End Sub

#End Region

    ''' <summary>
    ''' Initialized at declaration so the constructor can call SetDefault on it straight away.
    ''' </summary>
    Private m_grips As New GH_ColourWheelState

  End Class
End Namespace
