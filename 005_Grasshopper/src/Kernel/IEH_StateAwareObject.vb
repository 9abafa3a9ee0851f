' Lets an object save its state to a string and load it back.
Namespace Grasshopper.Kernel
Public Interface IEH_StateAwareObject
  Function SaveState() As String
  Sub LoadState(ByVal state As String)
End Interface
End Namespace
