' Contract for list entries that measure for a width, render into a rectangle and store their
' bounds.
Imports System.Drawing

Namespace Grasshopper.GUI.StringDisplay
  Public Interface IGH_StringListItem
    Property BoundingBox As Rectangle
    Function ComputeSize(ByVal layoutWidth As Integer) As Size

    Sub RenderItem(ByVal G As Graphics, ByVal destination As Rectangle)
  End Interface
End Namespace
