' Reports a double-buffer outcome: Success, Failure, or an invalid client area.
Namespace Grasshopper.GUI
Public Enum EH_DoubleBufferResult
    Success
    Failure
    InvalidClientArea
End Enum
End Namespace
