' Contract for an editable graph shown inside a container. A graph serialises itself, exposes a
' list of grips, raises GraphChanged, maps a parameter to a value through ValueAt and supplies a
' screen path for a region. Drawing is split into four layers: grid, graph, grips and tags. Each
' layer has a pre-render hook that returns an instruction and a post-render hook.
Imports System.Drawing
Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Data
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Graphs
  ''' <summary>
  ''' The pre-render hooks return this value; a zero-initialised value reads as none.
  ''' </summary>
  Public Enum GH_GraphDrawInstruction
    none = 0
    skip = 1
  End Enum

  Public Enum GH_GripConstraint
    none = 0
    horizontal = 1
    vertical = 2
  End Enum

  Public Interface IGH_Graph
    Inherits GH_ISerializable

    Event GraphChanged(sender As IGH_Graph, bIntermediate As Boolean)

    ReadOnly Property GraphTypeID As Guid
    ReadOnly Property Name As String
    ReadOnly Property Description As String
    ReadOnly Property Icon_16x16 As Image
    ReadOnly Property IsValid As Boolean
    ReadOnly Property Grips As List(Of GH_GraphGrip)
    Sub OnGraphChanged(bIntermediate As Boolean)
    Function EmitProxyObject() As IGH_GraphProxyObject
    Function Duplicate() As IGH_Graph

    Sub PrepareForUse()
    Sub ClearCaches()

    Function ValueAt(t As Double) As Double
    Function GDI_GraphPath(reg As RectangleF) As PointF()

    Function Draw_PreRenderGrid(g As Graphics, cnt As GH_GraphContainer) As GH_GraphDrawInstruction
    Sub Draw_PostRenderGrid(g As Graphics, cnt As GH_GraphContainer)
    Function Draw_PreRenderGraph(g As Graphics, cnt As GH_GraphContainer) As GH_GraphDrawInstruction
    Sub Draw_PostRenderGraph(g As Graphics, cnt As GH_GraphContainer)
    ''' <summary>
    ''' The grip hooks take an index, so each grip is drawn through its own call.
    ''' </summary>
    Function Draw_PreRenderGrip(g As Graphics, cnt As GH_GraphContainer, index As Integer) As GH_GraphDrawInstruction
    Sub Draw_PostRenderGrip(g As Graphics, cnt As GH_GraphContainer, index As Integer)
    Function Draw_PreRenderTags(g As Graphics, cnt As GH_GraphContainer) As GH_GraphDrawInstruction
    Sub Draw_PostRenderTags(g As Graphics, cnt As GH_GraphContainer)

  End Interface
End Namespace
