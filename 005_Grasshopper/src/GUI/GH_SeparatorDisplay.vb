Namespace Grasshopper.GUI
  ''' <summary>How a separator line is drawn.</summary>
  Public Enum GH_SeparatorDisplay
    ''' <summary>A dark and a light line across the full width.</summary>
    Etched = 0
    ''' <summary>The etched pair, fading out towards both ends.</summary>
    EtchedFading = 1
    ''' <summary>A plain separator, drawn as the etched pair.</summary>
    Separator = 2
  End Enum
End Namespace
