' Host panel contract: its document, an edit-mode flag read by nodes and groups, and its groups.
Namespace Grasshopper.GUI.RemotePanel
  Public Interface IGH_RCP_ParentControl
    Property Document As Kernel.GH_Document
    Property EditMode As Boolean

    ReadOnly Property Groups As List(Of GH_RCP_UI_Group)

  End Interface
End Namespace
