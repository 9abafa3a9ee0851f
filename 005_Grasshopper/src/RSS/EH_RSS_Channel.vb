' Two RSS channels: EH_Messages 0 and EH_Topics 1.
Namespace Grasshopper.RSS

  Public Enum EH_RSS_Channel
    EH_Messages
    EH_Topics
  End Enum

End Namespace
