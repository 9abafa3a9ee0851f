Imports System
Imports System.ComponentModel
Imports System.Drawing

Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Graphs

Namespace Grasshopper.Kernel.Special


#Region "Attributes"
  Partial Public Class EH_GraphMapperAttributes
    Inherits EH_Attributes

#Region "Constructor"
    Public Sub New(ByVal nOwner As EH_GraphMapper)
      If (nOwner Is Nothing) Then ASSERT(New Guid("{0B41ED0E-D00B-4831-BAB8-4552B70231C6}"), "Attributes cannot be constructed with a null-reference")
      m_Owner = nOwner
      ' Default size only; Layout_Internal later raises either side to at least 100.
      m_boundingbox = New Rectangle(0, 0, 150, 150)
      m_contentbox = m_boundingbox
    End Sub
    Public Overrides Function Duplicate() As IEH_Attributes
      Dim rc As New EH_GraphMapperAttributes(m_Owner)
      rc.CopyDefaultData(Me)
      Return rc
    End Function
#End Region

#Region "Member Access"
    Public Overrides Property Owner() As IEH_DefinitionObject
      Get
        Return m_Owner
      End Get
      Set(ByVal iOwner As IEH_DefinitionObject)
        If (iOwner Is Nothing OrElse Not TypeOf iOwner Is EH_GraphMapper) Then ASSERT(New Guid("{5B5CFABE-7E5B-43e9-B182-5CE83261F4F2}"), "Owner property of EH_GraphMapperAttributes cannot be a non-EH_GraphMapper object")
        m_Owner = iOwner
      End Set
    End Property
    Public Overrides ReadOnly Property PathName() As String
      Get
        Return "GraphMapper"
      End Get
    End Property
#End Region

#Region "Layout"
    Protected Overrides Sub ExpireLayout_Internal()
      ' Dropping the box makes Render_CreateUIObjects rebuild it from the new bounds and the
      ' current message level.
      r_graphbox = Nothing
    End Sub
    Protected Overrides Sub Layout_Internal()
      ' The box follows the pivot and keeps its size, but never goes below 100 by 100.
      m_boundingbox.Location = Pivot
      m_boundingbox = EH_Convert.ToRectangle(m_boundingbox)
      If (m_boundingbox.Width < 100) Then m_boundingbox.Width = 100
      If (m_boundingbox.Height < 100) Then m_boundingbox.Height = 100
      m_contentbox = m_boundingbox
      ' The graph area sits 6 units inside the frame on every side, e.g. 150 by 150 gives 138 by
      ' 138.
      m_contentbox.Inflate(-6, -6)
      ' The container region follows the content box, so the graph is drawn inside the frame.
      If (Not m_Owner.Container Is Nothing) Then m_Owner.Container.Region = m_contentbox
    End Sub
#End Region

#Region "Render"
    Protected m_draw_domain_tags As Boolean = True
    Protected r_graphbox As EH_UI_Box
    Public Property DrawDomainTags() As Boolean
      Get
        Return m_draw_domain_tags
      End Get
      Set(ByVal value As Boolean)
        m_draw_domain_tags = value
      End Set
    End Property
    Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As EH_Canvas)
      ' The palette is chosen only when the box is built, which happens once per layout expiry.
      If (r_graphbox Is Nothing) Then
        If (m_Owner.RuntimeMessageLevel = EH_RuntimeMessageLevel.Error) Then
          r_graphbox = New EH_UI_Box(m_boundingbox, EH_Box_Palette.Error, _
            30.0F, 5)
        Else
          r_graphbox = New EH_UI_Box(m_boundingbox, EH_Box_Palette.Black, _
            30.0F, 5)
        End If
        r_graphbox.AddInputGrip(InputGrip.Y)
        r_graphbox.AddOutputGrip(OutputGrip.Y)
      End If
    End Sub
    Protected Overrides Sub Render_Internal(ByVal iCanvas As EH_Canvas, _
      ByVal iChannel As EH_CanvasChannel)

      If (iChannel = EH_CanvasChannel.First) Then
        If (m_Owner.SourceCount > 0) Then
          RenderConnections(iCanvas.Painter, m_Owner.Sources)
        End If
      End If

      If (iChannel = EH_CanvasChannel.Objects) Then
        r_graphbox.RenderToDevice(iCanvas.Graphics, Selected, False)
        ' Without a graph, only the empty background is painted into the content box.
        If (m_Owner.Graph Is Nothing) Then
          EH_GraphContainer.Render_GraphBackground(iCanvas.Graphics, m_contentbox, _
            False)
        Else
          m_Owner.Container.Render(iCanvas.Graphics, m_draw_domain_tags)
        End If
      End If

    End Sub
#End Region

  End Class

#End Region

End Namespace
