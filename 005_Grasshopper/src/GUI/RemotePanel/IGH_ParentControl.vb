' Contract for a front end exposing a GH_Document, an edit-mode switch and a read-only list of
' groups.
Imports System.Collections.Generic
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.RemotePanel
  Public Interface IGH_ParentControl

    Property Document() As GH_Document

    Property EditMode() As Boolean

    ReadOnly Property Groups() As List(Of GH_Group)

  End Interface
End Namespace
