' Outcome codes for a double-buffer operation; the enum is marked obsolete.
Namespace Grasshopper.GUI
''' <summary>
''' Deprecated.
''' </summary>
<Obsolete("This class is no longer used and will be removed soon")> _
Public Enum GH_DoubleBufferResult
  Success = 0
  Failure = 1
  InvalidClientArea = 2
End Enum
End Namespace
