Namespace Grasshopper.GUI.Canvas
  ''' <summary>What a menu item did with a key press sent to it.</summary>
  Public Enum GH_ToolstripItemKeyHandlerResult
    Ignored = 0
    MaintainMenu = 1
    CloseMenu = 2
  End Enum
End Namespace
