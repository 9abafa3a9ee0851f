Namespace Grasshopper.GUI.Canvas
  ''' <summary>A menu item, or a control hosted in one, that handles Enter and Escape itself.</summary>
  Public Interface IGH_ToolstripItemKeyHandler
    Function RespondToEnter() As GH_ToolstripItemKeyHandlerResult
    Function RespondToEscape() As GH_ToolstripItemKeyHandlerResult
  End Interface
End Namespace
