' Parameter that turns incoming integers into colour palettes and shows a circular wheel on the
' canvas for editing them. GH_ColourWheel owns a GH_ColourWheelState, which holds the style, grips
' and wheel circle; its attributes class reads and drives that same object. Left-button drags go
' to the state's grip-drag methods, record one undo entry per drag and expire the solution on each
' change. Rendering resets the state's wheel circle around the pivot, and the hit tests rely on
' it. Collection turns the source data into one integer per grafted branch and asks the state for
' a palette.
Imports System.Collections.Generic
Imports System.IO

Imports GH_IO.Serialization

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Special

  Public Class GH_ColourWheelAttributes
    Inherits GH_Attributes(Of GH_ColourWheel)

#Region "Members"

    ''' <summary>
    ''' Set when a grip drag begins and cleared on the first move, so an undo entry is recorded only
    ''' if the drag actually moves something, and only once per drag.
    ''' </summary>
    Private m_recordUndo As Boolean = False

#End Region

#Region "Constructor"

    Public Sub New(ByVal owner As GH_ColourWheel)
      ' Starts as a 200x200 box centred on the pivot, matching the radius-100 wheel drawn in
      ' Render.
      MyBase.New(owner) : Pivot = New Point(0, 0) : Bounds = New Rectangle(-100, -100, 200, 200)
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property AllowMessageBalloon As Boolean
      Get
        Return False
      End Get
    End Property

#End Region

#Region "Layout"

    Protected Overrides Sub Layout()
      ' Snaps the pivot to a whole point and keeps the bounds centred on it.
      MyBase.Layout() : Pivot = GH_Convert.ToPoint(Pivot) : Bounds = New RectangleF(Pivot.X - 100.0F, Pivot.Y - 100.0F, 200.0F, 200.0F)
    End Sub

#End Region

#Region "Mouse Control"

    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

      If (e.Button = System.Windows.Forms.MouseButtons.Left) Then
        ' The event is captured only if the press hits a grip; otherwise the base behaviour, such
        ' as selecting or moving the object, applies.
        If (Owner.State.BeginGripDrag(e.CanvasLocation)) Then
          m_recordUndo = True : Return GH_ObjectResponse.Capture
        End If
      End If

      Return MyBase.RespondToMouseDown(sender, e)
    End Function
    Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

      If (Owner.State.Dragging) Then
        If (m_recordUndo) Then
          ' The undo entry is recorded before the first grip change, so it holds the state from
          ' before the drag.
          m_recordUndo = False : Owner.RecordUndoEvent("Wheel Change")
        End If

        If (Owner.State.ContinueGripDrag(e.CanvasLocation)) Then
          ' Each accepted move recomputes the palettes right away, so output updates live while
          ' dragging.
          Owner.ExpireSolution(True) : Return GH_ObjectResponse.Handled
        End If
      End If

      Return MyBase.RespondToMouseMove(sender, e)
    End Function
    Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

      If (Owner.State.Dragging) Then
        ' Returning Release ends the capture that began in RespondToMouseDown.
        Owner.State.EndGripDrag() : Return GH_ObjectResponse.Release
      End If

      Return MyBase.RespondToMouseUp(sender, e)

    End Function

    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean

      ' The cheap bounds test runs first. The circle test then allows a 2-unit margin past the
      ' wheel's radius.
      If (Not Bounds.Contains(point)) Then Return False

      With Owner.State.Wheel
        With .Center
          ' Relies on the Wheel circle last set in Render, so hits follow the drawn position.
          Return (.DistanceTo(New Rhino.Geometry.Point3d(point.X, point.Y, 0)) < Owner.State.Wheel.Radius + 2)
        End With
      End With

    End Function
    Public Overrides Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean

      Select Case method
        Case GH_PickBox.Window : Return MyBase.IsPickRegion(box, method)

        Case GH_PickBox.Crossing
          With Owner.State.Wheel
            Dim pt As PointF = New PointF(.Center.X, .Center.Y)
            ' A crossing box hits when its point nearest the wheel centre lies within radius+2.
            ' This also covers a box that contains the centre.
            Dim closest As PointF = GH_GraphicsUtil.BoxClosestPoint(pt, box)
            Return ((.Center.DistanceTo(New Rhino.Geometry.Point3d(closest.X, closest.Y, 0))) < .Radius + 2)
          End With

        Case Else : Return False

      End Select

    End Function
    Public Overrides Sub SetupTooltip(ByVal point As PointF, ByVal e As GH_TooltipDisplayEventArgs)
      e.Title = "Colour Wheel"
      e.Text = Owner.Description
      e.Description = "The input for the Colour Wheel consists of an integer indicating how many colours to generate in a single palette."
      e.Icon = Owner.Icon_24x24
    End Sub

#End Region

#Region "Render"

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)

      Select Case channel
        Case GH_CanvasChannel.Wires
          RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)

        Case GH_CanvasChannel.Objects

          If (canvas.Viewport.IsVisible(Bounds, 0)) Then
            GH_CapsuleRenderEngine.RenderInputGrip(graphics, canvas.Viewport.Zoom, InputGrip, True)
            GH_CapsuleRenderEngine.RenderOutputGrip(graphics, canvas.Viewport.Zoom, OutputGrip, True)
            ' The wheel circle is rebuilt from the pivot on every visible draw. Hit tests and
            ' drags use this stored circle.
            Owner.State.Wheel = New Rhino.Geometry.Circle(New Rhino.Geometry.Point3d(Pivot.X, Pivot.Y, 0), 100.0)
            ' The zoom fade value is passed as a fraction of 255.
            Owner.State.RenderWheel(graphics, (GH_Canvas.ZoomFadeMedium / 255.0), Selected)
          End If

      End Select

    End Sub

#End Region

  End Class


  Public Class GH_ColourWheel
    Inherits GH_Param(Of GH_Colour)
    Implements IGH_StateAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Colour Wheel", "Wheel", "Creates a palette of related colours", "Params", "Input"))

      ' Triad is the default style for a new wheel, and Read resets to it as well.
      m_grips = New GH_ColourWheelState
      m_grips.SetDefault(GH_ColourWheelStyle.Triad)
    End Sub
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ColourWheelAttributes(Me)
    End Sub

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ColourWheel_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{51A2EDE9-8F8C-4fdf-A375-999C2062EAB7}")
      End Get
    End Property

#Region "Grips and State"

    Dim m_grips As GH_ColourWheelState
    Public Property State As GH_ColourWheelState
      Get
        Return m_grips
      End Get
      Set(ByVal Value As GH_ColourWheelState)
        ' Nothing is replaced by a fresh state, so State never returns Nothing to the attributes
        ' or to the menu handlers.
        If (Value Is Nothing) Then Value = New GH_ColourWheelState
        m_grips = Value
      End Set
    End Property

#End Region

#Region "Menu"

    Public Overrides Function AppendMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown) As Boolean

      Menu_AppendWireDisplay(menu)
      Menu_AppendDisconnectWires(menu)

      GH_DocumentObject.Menu_AppendSeparator(menu)

      Menu_AppendFlattenParameter(menu)
      Menu_AppendGraftParameter(menu)
      Menu_AppendSimplifyParameter(menu)

      GH_DocumentObject.Menu_AppendSeparator(menu)

      Dim mono = GH_DocumentObject.Menu_AppendItem(menu, "Monochromatic", AddressOf Menu_MonochromaticClicked, My.Resources.Res_ContextMenu.ColourWheelMonochromatic)
      Dim bi = GH_DocumentObject.Menu_AppendItem(menu, "Bichromatic", AddressOf Menu_BichromaticClicked, My.Resources.Res_ContextMenu.ColourWheelBichromatic)
      Dim tri = GH_DocumentObject.Menu_AppendItem(menu, "Trichromatic", AddressOf Menu_TrichromaticClicked, My.Resources.Res_ContextMenu.ColourWheelTrichromatic)
      Dim tet = GH_DocumentObject.Menu_AppendItem(menu, "Tetrachromatic", AddressOf Menu_TetrachromaticClicked, My.Resources.Res_ContextMenu.ColourWheelTetrachromatic)
      GH_DocumentObject.Menu_AppendSeparator(menu)

      Dim comp = GH_DocumentObject.Menu_AppendItem(menu, "Complementary", AddressOf Menu_ComplementaryClicked, My.Resources.Res_ContextMenu.ColourWheelComplementary)
      Dim triad = GH_DocumentObject.Menu_AppendItem(menu, "Triad", AddressOf Menu_TriadClicked, My.Resources.Res_ContextMenu.ColourWheelTriad)
      Dim tetrad = GH_DocumentObject.Menu_AppendItem(menu, "Tetrad", AddressOf Menu_TetradClicked, My.Resources.Res_ContextMenu.ColourWheelTetrad)
      GH_DocumentObject.Menu_AppendSeparator(menu)

      mono.ToolTipText = "A single continuous range of colours."
      bi.ToolTipText = "Two separate colour ranges."
      tri.ToolTipText = "Three separate colour ranges."
      tet.ToolTipText = "Four separate colour ranges."
      comp.ToolTipText = "Two complementary colour ranges."
      triad.ToolTipText = "Three distributed colour ranges."
      tetrad.ToolTipText = "Four distributed colour ranges."

      Menu_AppendObjectHelp(menu)

      Return True
    End Function
    Private Sub Menu_MonochromaticClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' Clicking the style already active returns early, so it records no undo entry and triggers
      ' no recompute. The same applies to each handler below.
      If (State.Style = GH_ColourWheelStyle.Monochromatic) Then Return
      ' The undo entry comes before the style change. The lowest grip is then written back with
      ' its current value under the new style before the solution expires.
      RecordUndoEvent("Monochromatic") : State.Style = GH_ColourWheelStyle.Monochromatic : State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex)) : ExpireSolution(True)
    End Sub
    Private Sub Menu_BichromaticClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (State.Style = GH_ColourWheelStyle.Bichromatic) Then Return
      RecordUndoEvent("Bichromatic") : State.Style = GH_ColourWheelStyle.Bichromatic : State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex)) : ExpireSolution(True)
    End Sub
    Private Sub Menu_TrichromaticClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (State.Style = GH_ColourWheelStyle.Trichromatic) Then Return
      RecordUndoEvent("Trichromatic") : State.Style = GH_ColourWheelStyle.Trichromatic : State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex)) : ExpireSolution(True)
    End Sub
    Private Sub Menu_TetrachromaticClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (State.Style = GH_ColourWheelStyle.Tetrachromatic) Then Return
      RecordUndoEvent("Tetrachromatic") : State.Style = GH_ColourWheelStyle.Tetrachromatic : State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex)) : ExpireSolution(True)
    End Sub

    Private Sub Menu_ComplementaryClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (State.Style = GH_ColourWheelStyle.Complementary) Then Return
      RecordUndoEvent("Complementary") : State.Style = GH_ColourWheelStyle.Complementary : State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex)) : ExpireSolution(True)
    End Sub
    Private Sub Menu_TriadClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (State.Style = GH_ColourWheelStyle.Triad) Then Return
      RecordUndoEvent("Triad") : State.Style = GH_ColourWheelStyle.Triad : State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex)) : ExpireSolution(True)
    End Sub
    Private Sub Menu_TetradClicked(ByVal sender As Object, ByVal e As EventArgs)
      If (State.Style = GH_ColourWheelStyle.Tetrad) Then Return
      RecordUndoEvent("Tetrad") : State.Style = GH_ColourWheelStyle.Tetrad : State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex)) : ExpireSolution(True)
    End Sub

#End Region

#Region "Collect"

    Protected Overrides Sub CollectVolatileData_FromSources()
      ' Output is cleared first, so with no sources the parameter ends up empty.
      VolatileData.Clear()

      If (SourceCount = 0) Then Return
      Dim iTree = New DataTree(Of Integer)
      For Each source In Sources
        source.CollectData()
        ' Only sources that actually collected or computed data contribute; the others are skipped
        ' silently.
        If (source.Phase = GH_SolutionPhase.Collected OrElse source.Phase = GH_SolutionPhase.Computed) Then
          For i = 0 To source.VolatileData.PathCount - 1
            Dim p = source.VolatileData.Path(i)
            Dim b = source.VolatileData.Branch(i)

            If (b.Count = 0) Then
              ' Empty branches keep their paths so the output tree keeps its structure.
              iTree.EnsurePath(p)
            Else
              For Each item As IGH_Goo In b
                Dim n As Integer
                If (item Is Nothing) Then
                  ' Null items count as 0.
                  iTree.Add(0, p)
                ElseIf GH_Convert.ToInt32(item, n, GH_Conversion.Both) Then
                  iTree.Add(n, p)
                Else
                  ' An item that can't be converted to an integer is dropped and flagged, while
                  ' the rest of the branch is still used.
                  AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "The colour wheel must be supplied with integers")
                End If
              Next
            End If
          Next
        End If
      Next

      ' Grafting gives each integer its own branch, so each integer produces a separate palette.
      iTree.Graft(False)

      Dim j As Integer = 0
      For i = 0 To iTree.BranchCount - 1
        ' The first argument to CreatePalette goes up by 3 for each branch: 3, 6, 9 and so on.
        j = j + 3
        Dim p = iTree.Path(i)
        ' Only the first item of the branch is read; after grafting, a branch is expected to hold
        ' a single integer.
        Dim palette = State.CreatePalette(j, iTree.Branch(p)(0))

        Dim cSet As New List(Of GH_Colour)
        For Each clr In palette
          cSet.Add(New GH_Colour(clr))
        Next
        ' Each palette is stored under the path of the integer that produced it.
        m_data.AppendRange(cSet, p)
      Next

      m_data.TrimExcess()

    End Sub

#End Region

#Region "IO"

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The state is written next to the base data in the same archive.
      State.Write(writer) : Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' The state is reset to Triad before reading, so anything the archive doesn't set takes
      ' Triad defaults instead of keeping earlier values.
      State.SetDefault(GH_ColourWheelStyle.Triad) : State.Read(reader) : Return MyBase.Read(reader)
    End Function
    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      ' SaveState and LoadState both use a chunk named "Wheel", which lets a state saved as XML
      ' load back.
      Dim okay As New GH_LooseChunk("Wheel") : State.Write(okay) : Return okay.Serialize_Xml
    End Function
    Public Sub LoadState(ByVal stateXml As String) Implements IGH_StateAwareObject.LoadState
      Dim okay As New GH_LooseChunk("Wheel") : okay.Deserialize_Xml(stateXml) : State.Read(okay)
    End Sub

#End Region

  End Class

End Namespace
