' RSS work states, from Idle 0 through Aborted 3.
Imports GH_IO.Serialization

Namespace Grasshopper.RSS

  Public Enum EH_RSS_State
    Idle = 0
    Busy = 1
    Completed = 2
    Aborted = 3
  End Enum

End Namespace
