' Implementers build a GH_Node for the given parent control front end.
Namespace Grasshopper.Kernel
  Public Interface IGH_RCP_Aware
    Function Publish(ByVal frontend As GUI.RemotePanel.IGH_ParentControl) As GUI.RemotePanel.GH_Node
  End Interface
End Namespace
