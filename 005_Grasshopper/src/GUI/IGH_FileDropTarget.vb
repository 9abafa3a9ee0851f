' Contract for drop targets: filter a file path, then handle the drop at a mouse point.
Imports Microsoft.VisualBasic
Imports System.Drawing

Namespace Grasshopper.GUI
Public Interface IGH_FileDropTarget

    Function AcceptableFile(ByVal path As String) As Boolean
    Function HandleDrop(ByVal path As String, ByVal mouse_pt As PointF) As Boolean

End Interface
End Namespace
