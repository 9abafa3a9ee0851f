Namespace Grasshopper.Kernel.Graphs
  ''' <summary>
  ''' Light description of a graph type (name, description, validity) handed out by graphs.
  ''' </summary>
  Public Interface IGH_GraphProxyObject
    ReadOnly Property Name As String
    ReadOnly Property Description As String
    ReadOnly Property IsValid As Boolean
  End Interface
End Namespace
