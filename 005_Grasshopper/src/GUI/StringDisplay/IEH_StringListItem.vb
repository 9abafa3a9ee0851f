' Contract for string list items: their text and their bounding rectangle.
Namespace Grasshopper.GUI.StringDisplay
Public Interface IEH_StringListItem
    Property Text() As String
    Property Size() As Rectangle
End Interface
End Namespace
