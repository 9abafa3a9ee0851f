Namespace Grasshopper.GUI.Canvas
''' <summary>
''' Ignore is 0, the default for an uninitialised response.
''' </summary>
Public Enum EH_ObjectResponse
    Ignore
    Capture
    Release
    HandledButNoCaptureRequired
End Enum
End Namespace
