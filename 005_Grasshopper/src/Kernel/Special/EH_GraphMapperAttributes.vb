' Canvas attributes for the graph mapper: a resizable capsule whose inner box hosts the owner's
' graph container. Layout insets the bounds by 6 pixels on each side and hands that box to the
' container as its region. PrepareForRender builds the capsule once and keeps it until
' ExpireLayout discards it. Mouse input reaches the owner before the base class's resize handling,
' and rendering draws incoming wires, the capsule, and either the graph or an empty background.
Imports System
Imports System.ComponentModel
Imports System.Drawing

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Graphs

Namespace Grasshopper.Kernel.Special


#Region "Attributes"
  Partial Public Class EH_GraphMapperAttributes
    Inherits GH_ResizableAttributes(Of EH_GraphMapper)

#Region "Constructor"
    Public Sub New(ByVal nOwner As EH_GraphMapper)
      MyBase.New(nOwner)
      ' Default size only; Layout later raises either side to at least 100.
      Bounds = New Rectangle(0, 0, 150, 150)
    End Sub
#End Region

#Region "Member Access"
    Public Overrides ReadOnly Property PathName() As String
      Get
        Return "GraphMapper"
      End Get
    End Property
    Protected Overrides ReadOnly Property MinimumSize As Size
      Get
        Return New Size(100, 100)
      End Get
    End Property
#End Region

#Region "Layout"
    Public Overrides Sub ExpireLayout()
      MyBase.ExpireLayout()
      ' Dropping the box makes PrepareForRender rebuild it from the new bounds and the
      ' current message level.
      If (r_graphbox IsNot Nothing) Then r_graphbox.Dispose()
      r_graphbox = Nothing
    End Sub
    Protected Overrides Sub Layout()
      MyBase.Layout()
      Bounds = GH_Convert.ToRectangle(Bounds)
      Dim content As RectangleF = Bounds
      ' Example: 150 x 150 bounds at the origin give a content box at (6, 6) sized 138 x 138.
      content.Inflate(-6, -6)
      ContentBox = content
      ' The container's region follows the content box, so the graph draws inside the capsule's
      ' inset area; nothing is set when the owner has no container.
      If (Not Owner.Container Is Nothing) Then Owner.Container.Region = content
    End Sub
#End Region

#Region "Interaction"
    ' The graph gets the mouse first; what it ignores goes to the resize borders.
    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Dim response As GH_ObjectResponse = Owner.RespondToMouseDown(sender, e)
      If (response <> GH_ObjectResponse.Ignore) Then Return response
      Return MyBase.RespondToMouseDown(sender, e)
    End Function
    Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Dim response As GH_ObjectResponse = Owner.RespondToMouseMove(sender, e)
      If (response <> GH_ObjectResponse.Ignore) Then Return response
      Return MyBase.RespondToMouseMove(sender, e)
    End Function
    Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Dim response As GH_ObjectResponse = Owner.RespondToMouseUp(sender, e)
      If (response <> GH_ObjectResponse.Ignore) Then Return response
      Return MyBase.RespondToMouseUp(sender, e)
    End Function
    ''' <summary>
    ''' Double clicks go only to the owner; the base class never sees them.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Return Owner.RespondToMouseDoubleClick(sender, e)
    End Function
#End Region

#Region "Render"
    Protected m_draw_domain_tags As Boolean = True
    Protected r_graphbox As GH_Capsule
    Public Property DrawDomainTags() As Boolean
      Get
        Return m_draw_domain_tags
      End Get
      Set(ByVal value As Boolean)
        m_draw_domain_tags = value
      End Set
    End Property
    Protected Overrides Sub PrepareForRender(ByVal iCanvas As GH_Canvas)
      If (r_graphbox Is Nothing) Then
        ' The Error level selects the error palette; every other level, warnings included, uses
        ' the black one.
        If (Owner.RuntimeMessageLevel = GH_RuntimeMessageLevel.Error) Then
          r_graphbox = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Error, 5, 30)
        Else
          r_graphbox = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Black, 5, 30)
        End If
        ' The capsule's grips are placed at the Y of the input and output grips.
        r_graphbox.AddInputGrip(InputGrip.Y)
        r_graphbox.AddOutputGrip(OutputGrip.Y)
      End If
    End Sub
    Protected Overrides Sub Render(ByVal iCanvas As GH_Canvas, ByVal graphics As Graphics, _
      ByVal iChannel As GH_CanvasChannel)

      If (iChannel = GH_CanvasChannel.Wires) Then
        ' Incoming wires are drawn only when the owner has at least one source.
        If (Owner.SourceCount > 0) Then
          RenderIncomingWires(iCanvas.Painter, Owner.Sources, Owner.WireDisplay)
        End If
      End If

      If (iChannel = GH_CanvasChannel.Objects) Then
        ' Uses the capsule built in PrepareForRender.
        r_graphbox.Render(graphics, Selected, Owner.Locked, False)
        ' Without a graph, the content box gets only an empty background.
        If (Owner.Graph Is Nothing) Then
          GH_GraphContainer.Render_GraphBackground(graphics, ContentBox, _
            False)
        Else
          Owner.Container.Render(graphics, m_draw_domain_tags, Nothing)
        End If
      End If

    End Sub
#End Region

  End Class

#End Region

End Namespace
