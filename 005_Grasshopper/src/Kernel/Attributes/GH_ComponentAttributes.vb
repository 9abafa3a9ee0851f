' Lays out, draws and handles mouse input for a component on the canvas. The component sits in a
' narrow central box, with its input parameters stacked on the left and its outputs on the right.
' Layout runs in a fixed order: round the pivot, size the central box, place inputs and then
' outputs (each widened for state tags), and finally union everything into Bounds. When the owner
' implements IGH_VariableParameterComponent, small plus and minus hit regions are built lazily on
' the box edges during rendering. A left click on one of these regions inserts or removes a
' parameter, recording an undo event and expiring the solution.
Imports System.Collections.Generic

Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI

Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Attributes
  ''' <summary>
  ''' Attribute object for a component. It owns the layout of the component's parameter attributes,
  ''' creating GH_LinkedParamAttributes for any parameter that has none, and it hosts the
  ''' variable-parameter hit regions.
  ''' </summary>
  Public Class GH_ComponentAttributes
    Inherits GH_Attributes(Of IGH_Component)

#Region "Initialisation"

    ''' <summary>
    ''' Holds the owner cast to the variable-parameter interface, or Nothing when the owner does not
    ''' implement it. Every ZUI path is guarded by m_drawZui or a Nothing check before this field is
    ''' used.
    ''' </summary>
    Private m_varParamCast As IGH_VariableParameterComponent
    ''' <summary>
    ''' The central component box computed by Layout. The ZUI regions, the name capsule and the icon
    ''' are all anchored to this rectangle, and ContentBox exposes it.
    ''' </summary>
    Protected m_innerBounds As RectangleF

    ''' <summary>
    ''' Initializes a new instance of the GH_ComponentAttributes class.
    ''' </summary>
    ''' <param name="component">Temporary Parameter Owner.</param>
    Public Sub New(ByVal component As IGH_Component)
      MyBase.New(component)

      ' The ZUI flag is fixed here for the life of this object, so changing the owner's interfaces
      ' later has no effect.
      If (TypeOf (component) Is IGH_VariableParameterComponent) Then
        m_drawZui = True
        m_varParamCast = CType(component, IGH_VariableParameterComponent)
      Else
        m_drawZui = False
      End If
    End Sub

    ''' <summary>
    ''' The component attributes report no grips of their own. Grip positions are taken from each
    ''' parameter's attributes when the capsule is drawn.
    ''' </summary>
    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overrides ReadOnly Property HasOutputGrip As Boolean
      Get
        Return False
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Cached hit regions. Nothing means they are stale and must be rebuilt by
    ''' LayoutVariableParameterZui the next time the ZUI is drawn.
    ''' </summary>
    Private m_insertRegions As List(Of InsertParamRegion)
    Private m_removeRegions As List(Of RemoveParamRegion)

    ''' <summary>
    ''' Dropping the region caches here ensures they are rebuilt against the new parameter bounds
    ''' rather than the old ones.
    ''' </summary>
    Public Overrides Sub ExpireLayout()
      MyBase.ExpireLayout()

      m_insertRegions = Nothing
      m_removeRegions = Nothing
    End Sub

#Region "Layout"

    ''' <summary>
    ''' Performs total layout. 
    ''' </summary>
    Protected Overrides Sub Layout()

      ' The pivot is rounded to whole units first, because LayoutComponentBox reads the pivot back
      ' through owner.Attributes when it positions the box.
      Pivot = GH_Convert.ToPoint(Pivot)
      ' Step order matters: the parameter layouts need the box, and LayoutBounds needs the final
      ' parameter bounds, including any state tags.
      m_innerBounds = LayoutComponentBox(Owner)
      LayoutInputParams(Owner, m_innerBounds)
      LayoutOutputParams(Owner, m_innerBounds)
      Bounds = LayoutBounds(Owner, m_innerBounds)

    End Sub

    ''' <summary>
    ''' Calculates how the top level component box should be drawn.
    ''' </summary>
    ''' <param name="owner">Owning component.</param>
    Public Shared Function LayoutComponentBox(ByVal owner As IGH_Component) As RectangleF
      ' Reserves 20 units of length for each parameter on the busier side, with a minimum of 24.
      ' For example, 3 inputs and 2 outputs give 60.
      Dim width As Integer = Math.Max(owner.Params.Input.Count, owner.Params.Output.Count) * 20
      width = Math.Max(width, 24)
      Dim height As Integer = 24

      ' Outside icon mode the nickname is drawn along the box, so the length must also fit the
      ' measured text plus 6 units of padding.
      If GH_Attributes(Of IGH_Component).IsIconMode(owner.IconDisplayMode) = False Then
        Dim text_size As Size = GH_Convert.ToSize(GH_FontServer.MeasureString(owner.NickName, GH_FontServer.LargeAdjusted))
        width = Math.Max(width, text_size.Width + 6)
      End If

      ' The computed length is used as the vertical extent and 24 as the horizontal one, and the
      ' rectangle is centred on the pivot. For example, with length 60 and pivot (100,100), the
      ' result is X=88, Y=70, 24 wide and 60 tall, snapped to integers.
      Return GH_Convert.ToRectangle(New RectangleF(owner.Attributes.Pivot.X - 0.5F * height, owner.Attributes.Pivot.Y - 0.5F * width, height, width))
    End Function

    ''' <summary>
    ''' Stacks the input attributes in equal slices down the left side of the box. All inputs share
    ''' one column width, taken from the widest nickname.
    ''' </summary>
    Public Shared Sub LayoutInputParams(ByVal owner As IGH_Component, ByVal componentBox As RectangleF)

      Dim input_count As Integer = owner.Params.Input.Count
      If (input_count = 0) Then Exit Sub

      Dim max_width As Integer = 0
      For Each _ghp As IGH_Param In owner.Params.Input
        max_width = Math.Max(max_width, GH_FontServer.StringWidth(_ghp.NickName, GH_FontServer.StandardAdjusted))
      Next
      ' Column width is the widest nickname plus 6, but never less than 12. An input list of empty
      ' nicknames therefore still gets a 12-unit column.
      max_width = Math.Max(max_width + 6, 12)

      ' Each input receives an equal share of the box height. For example, a box 60 tall with 3
      ' inputs gives slices 20 tall at offsets 0, 20 and 40.
      Dim grip_height As Single = componentBox.Height / input_count

      For i As Integer = 0 To input_count - 1
        Dim _ghp As IGH_Param = owner.Params.Input(i)
        If (_ghp.Attributes Is Nothing) Then
          _ghp.Attributes = New GH_LinkedParamAttributes(_ghp, owner.Attributes)
        End If

        ' The column ends exactly at the box's left edge. Because the drawn width is 3 less than
        ' the column, a 3-unit gap remains between the parameter and the box.
        Dim bounds_x As Single = componentBox.X - max_width
        Dim bounds_y As Single = componentBox.Y + i * grip_height
        Dim bounds_width As Single = max_width - 3
        Dim bounds_height As Single = grip_height

        ' The pivot is the centre of the full column slot, not of the narrower bounds rectangle.
        _ghp.Attributes.Pivot = New PointF(bounds_x + 0.5F * max_width, bounds_y + 0.5F * grip_height)
        _ghp.Attributes.Bounds = GH_Convert.ToRectangle(New RectangleF(bounds_x, bounds_y, bounds_width, bounds_height))
      Next

      '-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-'
      '   Layout parameter state tags                           '
      Dim has_state_tags As Boolean = False
      ' Second pass: gather each input's state tags, lay them out to the left of its bounds, and
      ' grow the bounds to cover them.
      For i As Integer = 0 To input_count - 1
        Dim _ghp As IGH_Param = owner.Params.Input(i)
        Dim _obj As GH_LinkedParamAttributes = _ghp.Attributes

        '   Get the parameter's state tags                     '
        _obj.m_renderTags = _ghp.StateTags
        ' An empty tag collection is stored as Nothing, so the renderer only needs a null check to
        ' skip it.
        If (_obj.m_renderTags.Count = 0) Then _obj.m_renderTags = Nothing

        '   Attempt to layout the state tags                   '
        If Not (_obj.m_renderTags Is Nothing) Then
          has_state_tags = True
          ' The tags are laid out against integer bounds. Their bounding box is merged in only
          ' when non-empty, so a tag set that produced no geometry leaves the bounds unchanged.
          Dim pi As Rectangle = GH_Convert.ToRectangle(_obj.Bounds)
          _obj.m_renderTags.Layout(pi, GH_StateTagLayoutDirection.Left)

          pi = _obj.m_renderTags.BoundingBox
          If Not (pi.IsEmpty) Then
            _obj.Bounds = RectangleF.Union(_obj.Bounds, pi)
          End If
        End If
      Next

      ' If any input grew, all inputs are widened to the leftmost X while keeping their right
      ' edges, so the column stays aligned. For example, lefts 40 and 30 both become 30.
      If (has_state_tags) Then

        ' Single.MaxValue acts as the seed for the minimum. The loop always lowers it, because
        ' input_count is known to be above zero at this point.
        Dim new_left As Single = Single.MaxValue
        For i As Integer = 0 To input_count - 1
          Dim _obj As IGH_Attributes = owner.Params.Input(i).Attributes
          new_left = Math.Min(new_left, _obj.Bounds.X)
        Next

        For i As Integer = 0 To input_count - 1
          Dim _obj As IGH_Attributes = owner.Params.Input(i).Attributes
          Dim js As RectangleF = _obj.Bounds
          js.Width = js.Right - new_left
          js.X = new_left
          _obj.Bounds = js
        Next

      End If
      '-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-'

    End Sub
    ''' <summary>
    ''' Mirror of LayoutInputParams for the right side. Tags are laid out to the right, and right
    ''' edges are aligned instead of left edges.
    ''' </summary>
    Public Shared Sub LayoutOutputParams(ByVal owner As IGH_Component, ByVal componentBox As RectangleF)

      Dim output_count As Integer = owner.Params.Output.Count
      If (output_count = 0) Then Exit Sub

      Dim max_width As Integer = 0
      For Each _ghp As IGH_Param In owner.Params.Output
        max_width = Math.Max(max_width, GH_FontServer.StringWidth(_ghp.NickName, GH_FontServer.StandardAdjusted))
      Next
      max_width = Math.Max(max_width + 6, 12)

      ' Same equal-slice rule as the inputs. Because both sides use the box height, the slices
      ' differ whenever the input and output counts differ.
      Dim grip_height As Single = componentBox.Height / output_count

      For i As Integer = 0 To output_count - 1
        Dim _ghp As IGH_Param = owner.Params.Output(i)
        If (_ghp.Attributes Is Nothing) Then
          _ghp.Attributes = New GH_LinkedParamAttributes(_ghp, owner.Attributes)
        End If

        ' Outputs start 3 units to the right of the box and use the full column width, so the gap
        ' sits before the column rather than inside it.
        Dim bounds_x As Single = componentBox.Right + 3.0F
        Dim bounds_y As Single = componentBox.Y + i * grip_height
        Dim bounds_width As Single = max_width
        Dim bounds_height As Single = grip_height

        _ghp.Attributes.Pivot = New PointF(bounds_x + 0.5F * max_width, bounds_y + 0.5F * grip_height)
        _ghp.Attributes.Bounds = GH_Convert.ToRectangle(New RectangleF(bounds_x, bounds_y, bounds_width, bounds_height))
      Next

      '-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-'
      '   Layout parameter state tags                           '
      Dim has_state_tags As Boolean = False
      For i As Integer = 0 To output_count - 1
        Dim _ghp As IGH_Param = owner.Params.Output(i)
        Dim _obj As GH_LinkedParamAttributes = _ghp.Attributes

        '   Get the parameter's state tags                     '
        _obj.m_renderTags = _ghp.StateTags
        If (_obj.m_renderTags.Count = 0) Then _obj.m_renderTags = Nothing

        '   Attempt to layout the state tags                   '
        If Not (_obj.m_renderTags Is Nothing) Then
          has_state_tags = True
          Dim pi As Rectangle = GH_Convert.ToRectangle(_obj.Bounds)
          ' Tags grow outward, away from the box, so the edge that touches the box is unchanged.
          _obj.m_renderTags.Layout(pi, GH_StateTagLayoutDirection.Right)

          pi = _obj.m_renderTags.BoundingBox
          If Not (pi.IsEmpty) Then
            _obj.Bounds = RectangleF.Union(_obj.Bounds, pi)
          End If
        End If
      Next

      ' Extends every output to the rightmost right edge and keeps each X. For example, right
      ' edges 150 and 170 both become 170.
      If (has_state_tags) Then

        Dim new_right As Single = Single.MinValue
        For i As Integer = 0 To output_count - 1
          Dim _obj As IGH_Attributes = owner.Params.Output(i).Attributes
          new_right = Math.Max(new_right, _obj.Bounds.Right)
        Next

        For i As Integer = 0 To output_count - 1
          Dim _obj As IGH_Attributes = owner.Params.Output(i).Attributes
          Dim js As RectangleF = _obj.Bounds
          ' Only the width changes. X stays put, so the edge nearest the box does not move.
          js.Width = new_right - js.X
          _obj.Bounds = js
        Next

      End If
      '-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-'

    End Sub
    ''' <summary>
    ''' Unions the given box with every parameter's bounds from owner.Params, then pads 2 units on
    ''' each side. This requires every parameter to already have attributes, which the Layout steps
    ''' before this one guarantee.
    ''' </summary>
    Public Shared Function LayoutBounds(ByVal owner As IGH_Component, ByVal bounds As RectangleF) As RectangleF
      For Each par As IGH_Param In owner.Params
        bounds = RectangleF.Union(bounds, par.Attributes.Bounds)
      Next

      bounds.Inflate(2, 2)
      Return bounds
    End Function
#End Region

#Region "Interaction"

    ''' <summary>
    ''' Adds this object first, then lets each parameter append its own attributes, so the list
    ''' holds the component before its parameters.
    ''' </summary>
    Public Overrides Sub AppendToAttributeTree(ByVal attributes As List(Of IGH_Attributes))
      attributes.Add(Me)

      For Each _ghp In Owner.Params
        _ghp.Attributes.AppendToAttributeTree(attributes)
      Next
    End Sub

    Public ReadOnly Property ContentBox() As RectangleF
      Get
        Return m_innerBounds
      End Get
    End Property

#Region "ZUI"
    ''' <summary>
    ''' Handles left clicks on the ZUI plus and minus regions when zoomed in far enough. All other
    ''' input goes to the base class.
    ''' </summary>
    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

      If e.Button = System.Windows.Forms.MouseButtons.Left Then
        ' ZoomFadeHigh must exceed 5. At lower fades the regions are nearly invisible, so clicks
        ' fall through to normal selection.
        If m_drawZui AndAlso GH_Canvas.ZoomFadeHigh > 5 Then
          ' Remove regions are tested before insert regions. A point inside a region of both kinds
          ' is treated as a remove.
          If Not (m_removeRegions Is Nothing) Then
            For Each _rem As RemoveParamRegion In m_removeRegions
              If _rem.Contains(e.CanvasLocation) Then
                ' Once a region is hit, the click is marked Handled even if the interface then
                ' refuses the change. This stops the click from selecting or dragging the
                ' component.
                Select Case _rem.Side
                  Case GH_ParameterSide.Input
                    If (m_varParamCast.CanRemoveParameter(GH_ParameterSide.Input, _rem.Index)) Then
                      ' The undo record is created before the change. If DestroyParameter
                      ' declines, the record is deleted again so no empty undo step is left
                      ' behind.
                      Dim id As Guid = Owner.RecordUndoEvent("Remove Parameter")
                      If (m_varParamCast.DestroyParameter(GH_ParameterSide.Input, _rem.Index)) Then
                        ' Keeps MasterParameterIndex pointing at the same parameter. Removing the
                        ' master sets it to -1, and removing an earlier input shifts it down, so
                        ' master 3 becomes 2 when index 1 is removed.
                        If (_rem.Index = Owner.MasterParameterIndex) Then
                          Owner.MasterParameterIndex = -1
                        ElseIf (_rem.Index < Owner.MasterParameterIndex) Then
                          Owner.MasterParameterIndex -= 1
                        End If

                        ' The parameter is still read at _rem.Index after DestroyParameter
                        ' returns. It is unregistered from the server here, then the component
                        ' gets a maintenance call, listeners are notified, and the solution is
                        ' recomputed.
                        Owner.Params.UnregisterInputParameter(Owner.Params.Input(_rem.Index))
                        m_varParamCast.VariableParameterMaintenance()
                        Owner.Params.OnParametersChanged()
                        Owner.ExpireSolution(True)
                      Else
                        ' The undo record lives on the owning document. With no document
                        ' reachable, there is no record to roll back.
                        Dim doc As GH_Document = Owner.OnPingDocument()
                        If (doc IsNot Nothing) Then doc.UndoServer.RemoveRecord(id)
                      End If
                    End If

                  Case GH_ParameterSide.Output
                    If (m_varParamCast.CanRemoveParameter(GH_ParameterSide.Output, _rem.Index)) Then
                      Dim id As Guid = Owner.RecordUndoEvent("Remove Parameter")
                      If (m_varParamCast.DestroyParameter(GH_ParameterSide.Output, _rem.Index)) Then
                        Owner.Params.UnregisterOutputParameter(Owner.Params.Output(_rem.Index))
                        m_varParamCast.VariableParameterMaintenance()
                        Owner.Params.OnParametersChanged()
                        Owner.ExpireSolution(True)
                      Else
                        Dim doc As GH_Document = Owner.OnPingDocument()
                        If (doc IsNot Nothing) Then doc.UndoServer.RemoveRecord(id)
                      End If
                    End If
                End Select

                Return GH_ObjectResponse.Handled
              End If
            Next
          End If

          ' Reached only when no remove region contained the click.
          If Not (m_insertRegions Is Nothing) Then
            For Each _ins As InsertParamRegion In m_insertRegions
              If _ins.Contains(e.CanvasLocation) Then
                Select Case _ins.Side
                  Case GH_ParameterSide.Input
                    ' Insert follows the same undo pattern as remove, except that a Nothing result
                    ' from CreateParameter means the insertion was declined.
                    If (m_varParamCast.CanInsertParameter(GH_ParameterSide.Input, _ins.Index)) Then
                      Dim id As Guid = Owner.RecordUndoEvent("Insert Parameter")
                      Dim proxy As IGH_Param = m_varParamCast.CreateParameter(GH_ParameterSide.Input, _ins.Index)
                      If (proxy IsNot Nothing) Then
                        ' An insert at or before the master index pushes the master down one
                        ' place. For example, master 2 with an insert at 2 becomes 3, so it still
                        ' names the same parameter.
                        If (Owner.MasterParameterIndex >= _ins.Index) Then
                          Owner.MasterParameterIndex += 1
                        End If
                        ' The wire style is inferred before registration, so the neighbour lookup
                        ' sees the list without the new parameter.
                        proxy.WireDisplay = ImpliedParameterWireStyle(_ins.Side, _ins.Index)
                        Owner.Params.RegisterInputParam(proxy, _ins.Index)
                        m_varParamCast.VariableParameterMaintenance()
                        Owner.Params.OnParametersChanged()
                        Owner.ExpireSolution(True)
                      Else
                        Dim doc As GH_Document = Owner.OnPingDocument()
                        If (doc IsNot Nothing) Then doc.UndoServer.RemoveRecord(id)
                      End If
                    End If

                  Case GH_ParameterSide.Output
                    If (m_varParamCast.CanInsertParameter(GH_ParameterSide.Output, _ins.Index)) Then
                      Dim id As Guid = Owner.RecordUndoEvent("Insert Parameter")
                      Dim proxy As IGH_Param = m_varParamCast.CreateParameter(GH_ParameterSide.Output, _ins.Index)
                      If (proxy IsNot Nothing) Then
                        proxy.WireDisplay = ImpliedParameterWireStyle(_ins.Side, _ins.Index)
                        Owner.Params.RegisterOutputParam(proxy, _ins.Index)
                        m_varParamCast.VariableParameterMaintenance()
                        Owner.Params.OnParametersChanged()
                        Owner.ExpireSolution(True)
                      Else
                        Dim doc As GH_Document = Owner.OnPingDocument()
                        If (doc IsNot Nothing) Then doc.UndoServer.RemoveRecord(id)
                      End If
                    End If
                End Select

                Return GH_ObjectResponse.Handled
              End If
            Next
          End If
        End If
      End If

      Return MyBase.RespondToMouseDown(sender, e)
    End Function

    ''' <summary>
    ''' Picks a wire display for a parameter about to be inserted at index, based on the parameters
    ''' at index and index-1. A faint or hidden style on either neighbour is inherited.
    ''' </summary>
    Private Function ImpliedParameterWireStyle(ByVal side As GH_ParameterSide, ByVal index As Integer) As GH_ParamWireDisplay

      Dim count As Integer = 0
      If (side = GH_ParameterSide.Input) Then
        count = Owner.Params.Input.Count - 1
      Else
        count = Owner.Params.Output.Count - 1
      End If

      ' No existing parameters on that side means there is no neighbour to copy, so the default is
      ' used.
      If (count < 0) Then Return GH_ParamWireDisplay.[default]

      ' Both indices are clamped into 0..count. For example, with 3 inputs and an insert at 3,
      ' both become 2, so only the last parameter is consulted. An insert at 0 consults only the
      ' first.
      Dim idx1 As Integer = index
      Dim idx2 As Integer = index - 1

      idx1 = Math.Max(idx1, 0)
      idx2 = Math.Max(idx2, 0)
      idx1 = Math.Min(idx1, count)
      idx2 = Math.Min(idx2, count)

      Dim par1 As IGH_Param
      Dim par2 As IGH_Param

      If (side = GH_ParameterSide.Input) Then
        par1 = Owner.Params.Input(idx1)
        par2 = Owner.Params.Input(idx2)
      Else
        par1 = Owner.Params.Output(idx1)
        par2 = Owner.Params.Output(idx2)
      End If

      ' The parameter at idx1 is checked first. If it is faint and the one at idx2 is hidden, the
      ' result is faint.
      Select Case par1.WireDisplay
        Case GH_ParamWireDisplay.faint : Return GH_ParamWireDisplay.faint
        Case GH_ParamWireDisplay.hidden : Return GH_ParamWireDisplay.hidden
      End Select

      Select Case par2.WireDisplay
        Case GH_ParamWireDisplay.faint : Return GH_ParamWireDisplay.faint
        Case GH_ParamWireDisplay.hidden : Return GH_ParamWireDisplay.hidden
      End Select

      Return GH_ParamWireDisplay.[default]

    End Function


    ''' <summary>
    ''' Produces "NickName (Name)". For example, a nickname Add with name Addition gives "Add
    ''' (Addition)".
    ''' </summary>
    Public Overrides ReadOnly Property PathName() As String
      Get
        Return String.Format("{0} ({1})", Owner.NickName, Owner.Name)
      End Get
    End Property

    ''' <summary>
    ''' Shows an insert or remove tooltip when the point lies in a ZUI region. Insert regions are
    ''' checked first, and the reported index is the region's own index.
    ''' </summary>
    Public Overrides Sub SetupTooltip(ByVal canvasPoint As PointF, ByVal e As GH_TooltipDisplayEventArgs)

      If Not m_insertRegions Is Nothing Then
        For Each ins As InsertParamRegion In m_insertRegions
          If (ins.Contains(canvasPoint)) Then
            Dim partype As String = "input"
            If (ins.Side = GH_ParameterSide.Output) Then partype = "output"
            e.Icon = My.Resources.Res_ObjectIcons.InsertParameter_24x24
            e.Title = "Insert Parameter"
            e.Text = String.Format("Insert an {0} parameter at index {1}", partype, ins.Index)
            Return
          End If
        Next
      End If

      If Not m_removeRegions Is Nothing Then
        For Each rmv As RemoveParamRegion In m_removeRegions
          If (rmv.Contains(canvasPoint)) Then
            Dim partype As String = "input"
            If (rmv.Side = GH_ParameterSide.Output) Then partype = "output"
            e.Icon = My.Resources.Res_ObjectIcons.RemoveParameter_24x24
            e.Title = "Remove Parameter"
            e.Text = String.Format("Remove the {0} parameter at index {1}", partype, rmv.Index)
            Return
          End If
        Next
      End If

      MyBase.SetupTooltip(canvasPoint, e)
    End Sub

    ''' <summary>
    ''' Extends picking to the message rectangle. That rectangle has height only in icon mode with a
    ''' non-blank message, and the point is rounded to integers before the test.
    ''' </summary>
    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      If (MyBase.IsPickRegion(point)) Then Return True
      If (MessageRectangle.Height > 0 AndAlso MessageRectangle.Contains(GH_Convert.ToPoint(point))) Then Return True
      Return False
    End Function


    ''' <summary>
    ''' A circular hit area for inserting a parameter at Index on Side. Its grip point lies on the
    ''' central box edge, between two parameters or at either end.
    ''' </summary>
    Private Class InsertParamRegion
      Public Sub New(ByVal owner As GH_ComponentAttributes, ByVal side As GH_ParameterSide, ByVal index As Integer, ByVal grip As PointF)
        m_attributes = owner
        m_index = index
        m_side = side
        ' The bounds are a 6 by 6 square centred on the grip, because RadiusMax is 3.
        m_bounds = New RectangleF(grip.X - RadiusMax, grip.Y - RadiusMax, 2 * RadiusMax, 2 * RadiusMax)
      End Sub
      Private m_attributes As GH_ComponentAttributes
      Private m_bounds As RectangleF
      Private m_side As GH_ParameterSide
      Private m_index As Integer

      Public ReadOnly Property Attributes() As GH_ComponentAttributes
        Get
          Return m_attributes
        End Get
      End Property
      Public ReadOnly Property Component() As IGH_Component
        Get
          Return m_attributes.Owner
        End Get
      End Property
      ''' <summary>
      ''' These are the smallest and largest drawn icon radii. RadiusMax is also the hit radius.
      ''' </summary>
      Public Const RadiusMin As Single = 1.5F
      Public Const RadiusMax As Single = 3.0F

#Region "Public Properties"

      Public Property Bounds() As RectangleF
        Get
          Return m_bounds
        End Get
        Set(ByVal value As RectangleF)
          m_bounds = value
        End Set
      End Property
      Public Property Index() As Integer
        Get
          Return m_index
        End Get
        Set(ByVal value As Integer)
          m_index = value
        End Set
      End Property
      Public Property Side() As GH_ParameterSide
        Get
          Return m_side
        End Get
        Set(ByVal value As GH_ParameterSide)
          m_side = value
        End Set
      End Property
#End Region

#Region "Public Methods"

      ''' <summary>
      ''' A cheap bounds rejection runs first, then an exact circle test. A point at (2.5, 2.5) from
      ''' the centre lies inside the square but fails, because its distance is about 3.54.
      ''' </summary>
      Public Overridable Function Contains(ByVal pt As PointF) As Boolean

        If (Bounds.Contains(pt) = False) Then Return False

        Dim ix As Single = 0.5F * (Bounds.Left + Bounds.Right)
        Dim iy As Single = 0.5F * (Bounds.Top + Bounds.Bottom)

        Return (GH_GraphicsUtil.Distance(pt, New PointF(ix, iy)) <= RadiusMax)
      End Function

      ''' <summary>
      ''' While hovered, draws a hatched bar spanning from the outer edge of the whole attribute
      ''' bounds to the region. The icon is drawn whether or not the region is hovered.
      ''' </summary>
      Public Overridable Sub Render(ByVal graphics As Graphics, ByVal cursor As PointF, ByVal alpha As Integer)

        If (Contains(cursor)) Then
          Dim iy_bounds As New RectangleF()
          Dim ix_left As Single
          Dim ix_right As Single

          ' The bar is inset half a unit vertically, giving a height of 5 within the 6-unit
          ' region.
          Dim gy_top As Single = Bounds.Top + 0.5F
          Dim gy_bottom As Single = Bounds.Bottom - 0.5F
          Select Case Side
            Case GH_ParameterSide.Input
              ' For inputs the bar runs from 2 units inside the left edge of the full attribute
              ' bounds to 1 unit before the circle. Outputs mirror this on the right.
              ix_left = Attributes.Bounds.Left + 2.0F
              ix_right = Bounds.Left - 1.0F
            Case GH_ParameterSide.Output
              ix_left = Bounds.Right + 1.0F
              ix_right = Attributes.Bounds.Right - 2.0F
          End Select

          iy_bounds = RectangleF.FromLTRB(ix_left, gy_top, ix_right, gy_bottom)

          Dim hatch As New HatchBrush(HatchStyle.Percent50, Color.Black, Color.Transparent)
          ' The bar shape marks the slot: a top bracket before the first parameter, a bottom
          ' bracket after the last, and a double-sided bar between two parameters.
          If (Index = 0) Then
            graphics.FillPolygon(hatch, InsertBarTop(iy_bounds))
          ElseIf (Side = GH_ParameterSide.Input AndAlso Index = Attributes.Owner.Params.Input.Count) Then
            graphics.FillPolygon(hatch, InsertBarBottom(iy_bounds))
          ElseIf (Side = GH_ParameterSide.Output AndAlso Index = Attributes.Owner.Params.Output.Count) Then
            graphics.FillPolygon(hatch, InsertBarBottom(iy_bounds))
          Else
            graphics.FillPolygon(hatch, InsertBarMiddle(iy_bounds))
          End If
          hatch.Dispose()
        End If

        RenderZUIIcon(graphics, Bounds, cursor, alpha, ZuiIcon.Insert)
      End Sub

#End Region

    End Class
    ''' <summary>
    ''' A circular hit area for removing the parameter at Index. It also keeps that parameter so its
    ''' bounds can be outlined on hover.
    ''' </summary>
    Private Class RemoveParamRegion
      Inherits InsertParamRegion

      Public Sub New(ByVal owner As GH_ComponentAttributes, ByVal side As GH_ParameterSide, ByVal index As Integer, ByVal grip As PointF, ByVal param As IGH_Param)
        MyBase.New(owner, side, index, grip)
        m_param = param
      End Sub
      Private m_param As IGH_Param

      Public ReadOnly Property Param() As IGH_Param
        Get
          Return m_param
        End Get
      End Property

      ''' <summary>
      ''' While hovered, outlines the parameter's bounds with a hatched 1-unit frame, then draws the
      ''' minus icon.
      ''' </summary>
      Public Overloads Overrides Sub Render(ByVal graphics As Graphics, ByVal cursor As PointF, ByVal alpha As Integer)
        Dim c_box As Color = Color.FromArgb(100, 0, 0)
        Dim c_bnd As Color = Color.FromArgb(220, 20, 50)
        Dim c_sym As Color = Color.White

        ' The inner rectangle is the parameter bounds shrunk by 1 horizontally and 2 vertically.
        ' The outer one is shrunk a further unit.
        If (Contains(cursor)) Then
          Dim rc_inner As RectangleF = Param.Attributes.Bounds
          rc_inner.Inflate(-1, -2)
          Dim rc_outer As RectangleF = rc_inner
          rc_outer.Inflate(-1, -1)

          Dim hatch As New HatchBrush(HatchStyle.Percent50, Color.Black, Color.Transparent)
          Dim capsule As New GraphicsPath()
          ' Both rectangles go into one path. Under the path's default alternate fill mode their
          ' overlap cancels, leaving only the ring between them.
          capsule.AddRectangle(rc_inner)
          capsule.AddRectangle(rc_outer)
          graphics.FillPath(hatch, capsule)

          capsule.Dispose()
          hatch.Dispose()
        End If

        ' The icon is drawn on every render, and its size depends on how close the cursor is.
        RenderZUIIcon(graphics, Bounds, cursor, alpha, ZuiIcon.Remove)
      End Sub
    End Class

    ''' <summary>
    ''' Draws a round icon whose radius shrinks as the cursor moves away. Distances from 3 to 9 map
    ''' linearly onto radii from 3 down to 1.5, and the result is clamped to that range.
    ''' </summary>
    Private Shared Sub RenderZUIIcon(ByVal graphics As Graphics, ByVal bounds As RectangleF, ByVal cursor As PointF, ByVal alpha As Integer, ByVal iconType As ZuiIcon)
      Dim bx As Single = bounds.X + 0.5F * bounds.Width
      Dim by As Single = bounds.Y + 0.5F * bounds.Height

      ' Static locals are built once and shared by every call and instance.
      Static iw As New Rhino.Geometry.Interval(3, 9)
      Static iz As New Rhino.Geometry.Interval(InsertParamRegion.RadiusMax, InsertParamRegion.RadiusMin)

      Dim dst As Single = GH_GraphicsUtil.Distance(New PointF(bx, by), cursor)
      ' For example, a distance of 6 normalises to 0.5 and gives radius 2.25. A distance of 0
      ' normalises to -0.5, gives 3.75, and is clamped to 3.
      Dim nrm As Double = iw.NormalizedParameterAt(dst)
      Dim rad As Single = Convert.ToSingle(iz.ParameterAt(nrm))

      rad = Math.Min(rad, InsertParamRegion.RadiusMax)
      rad = Math.Max(rad, InsertParamRegion.RadiusMin)
      bounds = New RectangleF(bx - rad, by - rad, 2 * rad, 2 * rad)

      Dim clr_bnd As Color
      Dim clr_grid As Color
      Dim clr_symb As Color
      ' Remove uses a white disc with a black symbol. Every other type uses a black disc with a
      ' white symbol, and all colours carry the caller's alpha.
      If (iconType = ZuiIcon.Remove) Then
        clr_bnd = Color.FromArgb(alpha, Color.Black)
        clr_grid = Color.FromArgb(alpha, Color.White)
        clr_symb = Color.FromArgb(alpha, Color.Black)
      Else
        clr_bnd = Color.FromArgb(alpha, Color.Black)
        clr_grid = Color.FromArgb(alpha, Color.Black)
        clr_symb = Color.FromArgb(alpha, Color.White)
      End If

      Dim bgbrush As New SolidBrush(clr_grid)
      graphics.FillEllipse(bgbrush, bounds)
      bgbrush.Dispose()

      Dim bndpen As New Pen(clr_bnd, 0.5F)
      graphics.DrawEllipse(bndpen, bounds)
      bndpen.Dispose()

      ' The symbol's half-length is half the radius and its stroke is a quarter of the radius, so
      ' the glyph scales with the disc.
      Dim r As Single = 0.5F * rad
      Dim t As Single = 0.25F * rad

      Dim senspen As New Pen(clr_symb, t)
      Select Case iconType
        Case ZuiIcon.Insert
          graphics.DrawLine(senspen, bx - r, by, bx + r, by)
          graphics.DrawLine(senspen, bx, by - r, bx, by + r)

        Case ZuiIcon.Remove
          graphics.DrawLine(senspen, bx - r, by, bx + r, by)

        ' For the cross, the half-length is shortened by 0.25 so the diagonal ends stay inside the
        ' disc.
        Case ZuiIcon.Cross
          r -= 0.25F
          graphics.DrawLine(senspen, bx - r, by - r, bx + r, by + r)
          graphics.DrawLine(senspen, bx - r, by + r, bx + r, by - r)
      End Select
      senspen.Dispose()
    End Sub
    ''' <summary>
    ''' Selects which glyph RenderZUIIcon draws.
    ''' </summary>
    Private Enum ZuiIcon
      None
      Remove
      Insert
      Cross
    End Enum
    ''' <summary>
    ''' Builds an 8-point polygon: a 1-unit horizontal band at mid-height with 1-unit legs running
    ''' down to the bottom edge. This forms a bracket that opens downward.
    ''' </summary>
    Private Shared Function InsertBarTop(ByVal rec As RectangleF) As PointF()
      Dim cx_l As Single = rec.Left
      Dim lx_l As Single = cx_l + 1
      Dim cx_r As Single = rec.Right
      Dim lx_r As Single = cx_r - 1
      Dim cy_t As Single = rec.Top
      Dim ly_t As Single = rec.Top + 0.5F * rec.Height - 0.5F
      Dim ly_b As Single = rec.Top + 0.5F * rec.Height + 0.5F
      Dim cy_b As Single = rec.Bottom

      Return New PointF() {
        New PointF(cx_l, ly_t), New PointF(cx_r, ly_t),
        New PointF(cx_r, cy_b), New PointF(lx_r, cy_b),
        New PointF(lx_r, ly_b), New PointF(lx_l, ly_b),
        New PointF(lx_l, cy_b), New PointF(cx_l, cy_b)}
    End Function
    ''' <summary>
    ''' Builds a 12-point polygon with the mid-height band and 1-unit legs running both up and down,
    ''' forming an H shape.
    ''' </summary>
    Private Shared Function InsertBarMiddle(ByVal rec As RectangleF) As PointF()
      Dim cx_l As Single = rec.Left
      Dim lx_l As Single = cx_l + 1
      Dim cx_r As Single = rec.Right
      Dim lx_r As Single = cx_r - 1
      Dim cy_t As Single = rec.Top
      Dim ly_t As Single = rec.Top + 0.5F * rec.Height - 0.5F
      Dim ly_b As Single = rec.Top + 0.5F * rec.Height + 0.5F
      Dim cy_b As Single = rec.Bottom

      Return New PointF() {
        New PointF(cx_l, cy_t), New PointF(lx_l, cy_t),
        New PointF(lx_l, ly_t), New PointF(lx_r, ly_t),
        New PointF(lx_r, cy_t), New PointF(cx_r, cy_t),
        New PointF(cx_r, cy_b), New PointF(lx_r, cy_b),
        New PointF(lx_r, ly_b), New PointF(lx_l, ly_b),
        New PointF(lx_l, cy_b), New PointF(cx_l, cy_b)}
    End Function
    ''' <summary>
    ''' Builds an 8-point polygon with 1-unit legs from the top edge down to the mid-height band,
    ''' forming a bracket that opens upward.
    ''' </summary>
    Private Shared Function InsertBarBottom(ByVal rec As RectangleF) As PointF()
      Dim cx_l As Single = rec.Left
      Dim lx_l As Single = cx_l + 1
      Dim cx_r As Single = rec.Right
      Dim lx_r As Single = cx_r - 1
      Dim cy_t As Single = rec.Top
      Dim ly_t As Single = rec.Top + 0.5F * rec.Height - 0.5F
      Dim ly_b As Single = rec.Top + 0.5F * rec.Height + 0.5F
      Dim cy_b As Single = rec.Bottom

      Return New PointF() {
        New PointF(cx_l, cy_t), New PointF(lx_l, cy_t),
        New PointF(lx_l, ly_t), New PointF(lx_r, ly_t),
        New PointF(lx_r, cy_t), New PointF(cx_r, cy_t),
        New PointF(cx_r, ly_b), New PointF(cx_l, ly_b)}
    End Function

    ''' <summary>
    ''' Reports whether a canvas point lies in any cached insert or remove region. It returns False
    ''' when the caches are Nothing.
    ''' </summary>
    Private Function IsZuiCoordinate(ByVal pt As PointF) As Boolean
      If Not (m_insertRegions Is Nothing) Then
        For Each reg As InsertParamRegion In m_insertRegions
          If (reg.Contains(pt)) Then
            Return True
          End If
        Next
      End If

      If Not (m_removeRegions Is Nothing) Then
        For Each reg As RemoveParamRegion In m_removeRegions
          If (reg.Contains(pt)) Then
            Return True
          End If
        Next
      End If

      Return False
    End Function

    ''' <summary>
    ''' Requests a repaint while the cursor is within 15 units of a visible ZUI-enabled component,
    ''' so the hover-scaled icons follow the mouse.
    ''' </summary>
    Public Overrides Function InvalidateCanvas(ByVal canvas As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As Boolean
      If (Not m_drawZui) Then Return False
      If (GH_Canvas.ZoomFadeHigh = 0) Then Return False
      If (Not canvas.Viewport.IsVisible(Bounds, 0)) Then Return False

      Dim center_area As RectangleF = Bounds
      ' The 15-unit margin covers cursor distances where the icons are still changing size and
      ' bars may appear.
      center_area.Inflate(15, 15)
      Return center_area.Contains(e.CanvasLocation)
    End Function

#End Region

#End Region

#Region "Rendering"

    ''' <summary>
    ''' Input wires are drawn through the input parameters' attributes, so this component draws no
    ''' wires itself.
    ''' </summary>
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Wires
          For Each _ghp As IGH_Param In Owner.Params.Input
            _ghp.Attributes.RenderToCanvas(canvas, GH_CanvasChannel.Wires)
          Next

        Case GH_CanvasChannel.Objects
          ' The caches are cleared before every object pass, so RenderVariableParameterUI rebuilds
          ' them against the current parameter bounds.
          m_insertRegions = Nothing
          m_removeRegions = Nothing
          RenderComponentCapsule(canvas, graphics)

        Case Else
          MyBase.Render(canvas, graphics, channel)
      End Select
    End Sub

    ''' <summary>
    ''' Draws input and output nicknames and their state tags. Input text is right-aligned toward
    ''' the box and output text is left-aligned toward it.
    ''' </summary>
    Public Shared Sub RenderComponentParameters(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal owner As IGH_Component, ByVal style As GH_PaletteStyle)
      Dim zoomFade As Integer = GH_Canvas.ZoomFadeLow

      ' Below a low-zoom fade of 5 the names are skipped. Otherwise that fade value is used
      ' directly as the text alpha.
      If zoomFade < 5 Then Return

      Dim boundsFormatFar As StringFormat = GH_TextRenderingConstants.FarCenter

      canvas.SetSmartTextRenderingHint()

      Dim color_edge As Color = Color.FromArgb(zoomFade, style.Text)
      Dim brush_edge As New SolidBrush(color_edge)

      ' Inputs whose bounds are under 1 unit wide are skipped, along with their tags.
      For Each _ghp As IGH_Param In owner.Params.Input
        Dim bounds As RectangleF = _ghp.Attributes.Bounds
        If (bounds.Width < 1) Then Continue For

        graphics.DrawString(_ghp.NickName, GH_FontServer.StandardAdjusted, brush_edge, bounds, boundsFormatFar)

        Dim obj As GH_LinkedParamAttributes = _ghp.Attributes
        If (obj.m_renderTags IsNot Nothing) Then obj.m_renderTags.RenderStateTags(graphics)
      Next

      Dim boundsFormatNear As StringFormat = GH_TextRenderingConstants.NearCenter

      For Each _ghp As IGH_Param In owner.Params.Output
        Dim bounds As RectangleF = _ghp.Attributes.Bounds
        If (bounds.Width < 1) Then Continue For

        graphics.DrawString(_ghp.NickName, GH_FontServer.StandardAdjusted, brush_edge, bounds, boundsFormatNear)

        Dim obj As GH_LinkedParamAttributes = _ghp.Attributes
        If (obj.m_renderTags IsNot Nothing) Then obj.m_renderTags.RenderStateTags(graphics)
      Next

      brush_edge.Dispose()
    End Sub
    ''' <summary>
    ''' Convenience overload that draws every part of the component.
    ''' </summary>
    Protected Sub RenderComponentCapsule(ByVal canvas As GH_Canvas, ByVal graphics As Graphics)
      RenderComponentCapsule(canvas, graphics, True, True, True, True, True, True)
    End Sub
    ''' <summary>
    ''' Draws the capsule, the name or icon, the message, task dots, the obsolete overlay, parameter
    ''' names and the ZUI, each gated by its flag. The ZUI comes last so it lands on top.
    ''' </summary>
    Protected Sub RenderComponentCapsule(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal drawComponentBaseBox As Boolean, ByVal drawComponentNameBox As Boolean, ByVal drawJaggedEdges As Boolean, ByVal drawParameterGrips As Boolean, ByVal drawParameterNames As Boolean, ByVal drawZuiElements As Boolean)
      m_insertRegions = Nothing
      m_removeRegions = Nothing
      MessageRectangle = Rectangle.Empty

      Dim canvasViewport As GH_Viewport = canvas.Viewport
      ' The visibility test uses a 10-unit margin. An off-screen component draws nothing and
      ' leaves the region caches and MessageRectangle cleared.
      Dim visible As Boolean = canvasViewport.IsVisible(Bounds, 10)
      If (visible = True) Then
        Dim palette As GH_Palette = GH_CapsuleRenderEngine.GetImpliedPalette(Owner)
        ' A Normal palette switches to Hidden when the owner cannot preview, which gives the
        ' capsule the hidden look.
        If (palette = GH_Palette.Normal AndAlso DirectCast(Owner, IGH_PreviewObject).IsPreviewCapable = False) Then palette = GH_Palette.Hidden
        Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(Bounds, palette)
        Dim empty_input As Boolean = (Owner.Params.Input.Count = 0)
        Dim empty_output As Boolean = (Owner.Params.Output.Count = 0)
        ' A side with no parameters gets a jagged edge on the capsule.
        capsule.SetJaggedEdges(empty_input, empty_output)
        Dim style As GH_PaletteStyle = GH_CapsuleRenderEngine.GetImpliedStyle(palette, Selected, Owner.Locked, Owner.Hidden)

        ' Grip markers use the Y of each parameter's own grip point, so they follow the slice
        ' layout.
        If drawParameterGrips Then
          For Each _ghp As IGH_Param In Owner.Params.Input
            capsule.AddInputGrip(_ghp.Attributes.InputGrip.Y)
          Next
          For Each _ghp As IGH_Param In Owner.Params.Output
            capsule.AddOutputGrip(_ghp.Attributes.OutputGrip.Y)
          Next
        End If

        graphics.SmoothingMode = SmoothingMode.HighQuality 'High quality needed for AA text for GDI

        canvas.SetSmartTextRenderingHint()
        ' In icon mode the message is drawn only when it is not blank, and its rectangle is kept
        ' for picking. In text mode it is drawn when not Nothing, and MessageRectangle stays
        ' empty.
        If (GH_Attributes(Of IGH_Component).IsIconMode(Owner.IconDisplayMode)) Then
          If (drawComponentBaseBox) Then
            ' The message is rendered before the capsule body, so the body is painted over it.
            If Not (String.IsNullOrWhiteSpace(Owner.Message)) Then
              MessageRectangle = capsule.RenderEngine.RenderMessage(graphics, Owner.Message, style)
            End If
            capsule.Render(graphics, style)
          End If

          If (drawComponentNameBox) Then
            If (Owner.Icon_24x24 Is Nothing) Then
              capsule.RenderEngine.RenderIcon(graphics, My.Resources.Res_ObjectIcons.Icon_White_24x24, m_innerBounds, 0, 0)
            Else
              If (Owner.Locked) Then
                capsule.RenderEngine.RenderIcon(graphics, Owner.Icon_24x24_Locked, m_innerBounds, 0, 0)
              Else
                capsule.RenderEngine.RenderIcon(graphics, Owner.Icon_24x24, m_innerBounds, 0, 0)
              End If
            End If
          End If
        Else
          If (drawComponentBaseBox) Then
            ' Here the returned rectangle is discarded, so messages in text mode cannot be picked.
            If (Owner.Message IsNot Nothing) Then
              capsule.RenderEngine.RenderMessage(graphics, Owner.Message, style)
            End If

            capsule.Render(graphics, style)
          End If

          If (drawComponentNameBox) Then
            Dim full_component As GH_Capsule = GH_Capsule.CreateTextCapsule(m_innerBounds, m_innerBounds, GH_Palette.Black, Owner.NickName, GH_FontServer.LargeAdjusted, GH_Orientation.vertical_center, 3, 6)
            full_component.Render(graphics, Selected, Owner.Locked, False)
            full_component.Dispose()
          End If
        End If

        If drawComponentBaseBox Then
          ' Task-capable owners get boundary dots: two when UseTasks is on, otherwise one. Other
          ' owners get none.
          Dim component_task_capable As IGH_TaskCapableComponent = TryCast(Owner, IGH_TaskCapableComponent)
          If Not component_task_capable Is Nothing Then
            If (component_task_capable.UseTasks) Then
              capsule.RenderEngine.RenderBoundaryDots(graphics, 2, style)
            Else
              capsule.RenderEngine.RenderBoundaryDots(graphics, 1, style)
            End If
          End If
        End If

        If drawComponentNameBox Then
          ' The obsolete overlay needs the owner to be obsolete, the central setting to be on, and
          ' the canvas to be in Draw mode.
          If (Owner.Obsolete) Then
            If (CentralSettings.CanvasObsoleteTags) Then
              If (canvas.DrawingMode = GH_CanvasMode.Draw) Then
                GH_GraphicsUtil.RenderObjectOverlay(graphics, Owner, m_innerBounds)
              End If
            End If
          End If
        End If

        If drawParameterNames Then
          RenderComponentParameters(canvas, graphics, Owner, style)
        End If

        If drawZuiElements Then
          RenderVariableParameterUI(canvas, graphics)
        End If

        capsule.Dispose()
      End If
    End Sub
    ''' <summary>
    ''' Draws all plus and minus regions, building them first if either cache is empty. The cursor
    ''' position sets their size and hover state.
    ''' </summary>
    Protected Sub RenderVariableParameterUI(ByVal canvas As GH_Canvas, ByVal graphics As Graphics)
      If Not (m_drawZui) Then Return
      If (GH_Canvas.ZoomFadeHigh = 0) Then Return
      If (canvas.DrawingMode <> GH_CanvasMode.Draw) Then Return

      ' Either list being Nothing triggers a full rebuild, and the rebuild replaces both lists
      ' together.
      If (m_insertRegions Is Nothing OrElse m_removeRegions Is Nothing) Then
        LayoutVariableParameterZui()
      End If

      ' The screen cursor is converted to client coordinates, then unprojected into canvas
      ' coordinates so it matches the region bounds.
      Dim cursor_loc As PointF = canvas.PointToClient(System.Windows.Forms.Cursor.Position)
      cursor_loc = canvas.Viewport.UnprojectPoint(cursor_loc)

      If Not (m_insertRegions Is Nothing) Then
        For Each reg As InsertParamRegion In m_insertRegions
          reg.Render(graphics, cursor_loc, GH_Canvas.ZoomFadeHigh)
        Next
      End If

      If Not (m_removeRegions Is Nothing) Then
        For Each reg As RemoveParamRegion In m_removeRegions
          reg.Render(graphics, cursor_loc, GH_Canvas.ZoomFadeHigh)
        Next
      End If
    End Sub
    ''' <summary>
    ''' Rebuilds both region lists from the current layout, and only for variable-parameter owners.
    ''' Otherwise the caches stay Nothing.
    ''' </summary>
    Private Sub LayoutVariableParameterZui()
      If Not (m_varParamCast Is Nothing) Then
        Dim param_server As GH_ComponentParamServer = Owner.Params
        Dim total_param_count As Integer = param_server.Input.Count + param_server.Output.Count
        ' Each side can offer one more insert slot than it has parameters, hence the extra 2. The
        ' lists are trimmed once they are filled.
        m_insertRegions = New List(Of InsertParamRegion)(total_param_count + 2)
        m_removeRegions = New List(Of RemoveParamRegion)(total_param_count + 2)

        ' All insert regions are built before any remove region, which is also the order in which
        ' they are later rendered.
        LayoutVariableInsertInputZui()
        LayoutVariableInsertOutputZui()
        LayoutVariableRemoveInputZui()
        LayoutVariableRemoveOutputZui()

        m_removeRegions.TrimExcess()
        m_insertRegions.TrimExcess()
      End If
    End Sub
    ''' <summary>
    ''' Places input insert regions on the box's left edge. An empty side gets a single slot at
    ''' mid-height. Otherwise there are Count+1 candidate slots, one at each parameter boundary.
    ''' </summary>
    Private Sub LayoutVariableInsertInputZui()
      Dim param_server As GH_ComponentParamServer = Owner.Params
      If (param_server.Input.Count = 0) Then
        If (m_varParamCast.CanInsertParameter(GH_ParameterSide.Input, 0)) Then
          Dim cx As Single = m_innerBounds.X
          Dim cy As Single = m_innerBounds.Y + 0.5F * m_innerBounds.Height
          Dim reg As New InsertParamRegion(Me, GH_ParameterSide.Input, 0, New PointF(cx, cy))
          m_insertRegions.Add(reg)
        End If
      Else
        ' The loop runs through Count inclusive, giving the end slot. For 2 inputs, slot 0 sits at
        ' the top of input 0, slot 1 at the bottom of input 0, and slot 2 at the bottom of input
        ' 1.
        For i As Integer = 0 To param_server.Input.Count
          If (m_varParamCast.CanInsertParameter(GH_ParameterSide.Input, i)) Then
            If (i = 0) Then
              Dim cx As Single = m_innerBounds.X
              ' Slot 0 uses the top of the first parameter, because there is no earlier parameter
              ' to take a bottom from.
              Dim gy As Single = param_server.Input(i).Attributes.Bounds.Y
              Dim reg As New InsertParamRegion(Me, GH_ParameterSide.Input, i, New PointF(cx, gy))
              m_insertRegions.Add(reg)
            Else
              Dim cx As Single = m_innerBounds.X
              ' Slot i sits at the bottom of parameter i-1, which is also the top of parameter i
              ' when the slices are contiguous.
              Dim gy As Single = param_server.Input(i - 1).Attributes.Bounds.Bottom
              Dim reg As New InsertParamRegion(Me, GH_ParameterSide.Input, i, New PointF(cx, gy))
              m_insertRegions.Add(reg)
            End If
          End If
        Next
      End If
    End Sub
    Private Sub LayoutVariableInsertOutputZui()
      Dim param_server As GH_ComponentParamServer = Owner.Params
      If (param_server.Output.Count = 0) Then
        If (m_varParamCast.CanInsertParameter(GH_ParameterSide.Output, 0)) Then
          Dim cx As Single = m_innerBounds.Right
          Dim cy As Single = m_innerBounds.Y + 0.5F * m_innerBounds.Height
          Dim reg As New InsertParamRegion(Me, GH_ParameterSide.Output, 0, New PointF(cx, cy))
          m_insertRegions.Add(reg)
        End If
      Else
        For i As Integer = 0 To param_server.Output.Count
          If (m_varParamCast.CanInsertParameter(GH_ParameterSide.Output, i)) Then
            If (i = 0) Then
              Dim cx As Single = m_innerBounds.Right
              Dim gy As Single = param_server.Output(i).Attributes.Bounds.Y
              Dim reg As New InsertParamRegion(Me, GH_ParameterSide.Output, i, New PointF(cx, gy))
              m_insertRegions.Add(reg)
            Else
              Dim cx As Single = m_innerBounds.Right
              Dim gy As Single = param_server.Output(i - 1).Attributes.Bounds.Bottom
              Dim reg As New InsertParamRegion(Me, GH_ParameterSide.Output, i, New PointF(cx, gy))
              m_insertRegions.Add(reg)
            End If
          End If
        Next
      End If
    End Sub
    ''' <summary>
    ''' Places a remove region at the vertical centre of each removable input on the box's left
    ''' edge. With 20-unit slices, these stay 10 units away from the neighbouring insert slots, so
    ''' the 3-unit circles do not overlap.
    ''' </summary>
    Private Sub LayoutVariableRemoveInputZui()
      Dim param_server As GH_ComponentParamServer = Owner.Params
      For i As Integer = 0 To param_server.Input.Count - 1
        If (m_varParamCast.CanRemoveParameter(GH_ParameterSide.Input, i)) Then
          Dim cx As Single = m_innerBounds.X
          ' The centre is the midpoint of the parameter's bounds, which may include state tags.
          Dim cy As Single = 0.5F * (param_server.Input(i).Attributes.Bounds.Y + param_server.Input(i).Attributes.Bounds.Bottom)
          Dim reg As New RemoveParamRegion(Me, GH_ParameterSide.Input, i, New PointF(cx, cy), param_server.Input(i))
          m_removeRegions.Add(reg)
        End If
      Next
    End Sub
    Private Sub LayoutVariableRemoveOutputZui()
      Dim param_server As GH_ComponentParamServer = Owner.Params
      For i As Integer = 0 To param_server.Output.Count - 1
        If (m_varParamCast.CanRemoveParameter(GH_ParameterSide.Output, i)) Then
          Dim cx As Single = m_innerBounds.Right
          Dim cy As Single = 0.5F * (param_server.Output(i).Attributes.Bounds.Y + param_server.Output(i).Attributes.Bounds.Bottom)
          Dim reg As New RemoveParamRegion(Me, GH_ParameterSide.Output, i, New PointF(cx, cy), param_server.Output(i))
          m_removeRegions.Add(reg)
        End If
      Next
    End Sub

    ''' <summary>
    ''' True when the owner implements IGH_VariableParameterComponent. It gates ZUI rendering,
    ''' repaint requests and click handling.
    ''' </summary>
    Private m_drawZui As Boolean
    ''' <summary>
    ''' The area of the drawn message in icon mode, used by IsPickRegion. It is reset to empty at
    ''' the start of each capsule render.
    ''' </summary>
    Friend MessageRectangle As Rectangle

#End Region

  End Class
End Namespace
