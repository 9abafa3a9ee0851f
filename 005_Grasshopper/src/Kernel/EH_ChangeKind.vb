' Classifies object changes as 16-bit values: unset is 0, the fixed kinds run 1 to 15, and custom
' takes UInt16.MaxValue, 65535.
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel

  Public Enum EH_ChangeKind As UInt16
    unset = 0
    Nickname = 1
    Pivot = 2
    Layout = 3
    SourceAdded = 4
    SourceRemoved = 5
    Selected = 6
    Unselected = 7
    Enabled = 8
    Disabled = 9
    PreviewOn = 10
    PreviewOff = 11
    PersistentData = 12
    DataMatching = 13
    Flatten = 14
    Options = 15
    custom = UInt16.MaxValue
  End Enum

End Namespace
