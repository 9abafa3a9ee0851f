Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.GUI.Canvas

Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Grasshopper.Kernel.Graphs

  ''' <summary>
  ''' Provides a minimal interface for Grasshopper Graphs.
  ''' </summary>
  Public Interface IEH_Graph

    Inherits GH_ISerializable

    ''' <summary>
    ''' bIntermediate marks a change as still in progress rather than final.
    ''' </summary>
    Event GraphChanged(ByVal sender As IEH_Graph, ByVal bIntermediate As Boolean)

    Sub OnGraphChanged(ByVal bIntermediate As Boolean)

    Function EmitProxyObject() As IEH_GraphProxyObject

    ''' <summary>
    ''' Duplicate returns a graph typed as IEH_Graph.
    ''' </summary>
    Function Duplicate() As IEH_Graph

    ''' <summary>
    ''' Instructs the graph to prepare itself for large runs of ValueAt queries.
    ''' </summary>
    Sub PrepareForUse()

    ''' <summary>
    ''' Instructs the graph to release any preparator resources.
    ''' </summary>
    Sub ClearCaches()

    ''' <summary>
    ''' Returns the (interpolated) value at a location.
    ''' </summary>
    Function ValueAt(ByVal t As Double) As Double

    ''' <summary>
    ''' Returns a GDI-style path object to be used with a graphics canvas.
    ''' </summary>
    Function GDI_GraphPath(ByVal reg As RectangleF) As PointF()

#Region "Rendering Events"
    ''' <summary>
    ''' Every render step has a Pre function and a Post sub. Pre returns an EH_GraphDrawInstruction
    ''' that can skip the default drawing for that step.
    ''' </summary>
    Function Draw_PreRenderGrid(ByVal g As Graphics, ByVal cnt As EH_GraphContainer) As EH_GraphDrawInstruction
    Sub Draw_PostRenderGrid(ByVal g As Graphics, ByVal cnt As EH_GraphContainer)
    Function Draw_PreRenderGraph(ByVal g As Graphics, ByVal cnt As EH_GraphContainer) As EH_GraphDrawInstruction
    Sub Draw_PostRenderGraph(ByVal g As Graphics, ByVal cnt As EH_GraphContainer)
    ''' <summary>
    ''' The grip calls take an index that identifies which grip is being drawn.
    ''' </summary>
    Function Draw_PreRenderGrip(ByVal g As Graphics, ByVal cnt As EH_GraphContainer, ByVal index As Integer) As EH_GraphDrawInstruction
    Sub Draw_PostRenderGrip(ByVal g As Graphics, ByVal cnt As EH_GraphContainer, ByVal index As Integer)
    Function Draw_PreRenderTags(ByVal g As Graphics, ByVal cnt As EH_GraphContainer) As EH_GraphDrawInstruction
    Sub Draw_PostRenderTags(ByVal g As Graphics, ByVal cnt As EH_GraphContainer)
#End Region

  End Interface

End Namespace
