' Enumerates kinds of change to a document object, stored as a UShort so that custom can take its
' maximum, 65535.
Namespace Grasshopper.Kernel

  Public Enum GH_Change As UShort
    unset = 0
    NickName = 1
    Layout = 2
    SourceAdded = 3
    SourceRemoved = 4
    Selected = 5
    Unselected = 6
    Enabled = 7
    Disabled = 8
    PreviewOn = 9
    PreviewOff = 10
    PersistentData = 11
    DataMatching = 12
    Flatten = 13
    Options = 14
    custom = 65535
  End Enum

End Namespace
