' Collects the enums used by special canvas objects: cluster file types and protection, colour
' wheel grips and styles, legend layouts, slider and markup options, sampling channels and
' reference synchronisation states.
Namespace Grasshopper.Kernel.Special
  Public Enum GH_ClusterFileType
    None = 0
    Gh = 1
    Ghx = 2
    GhCluster = 3
    Unknown = 4
  End Enum

  Public Enum GH_ClusterProtection
    Unprotected = 0
    [Protected] = 1
  End Enum

  Public Enum GH_ColourWheelGrip
    NoGrip = 0
    LowestIndex = 1
    ''' <summary>
    ''' LowestIndex and A share the value 1, and HighestIndex and LumMax share 16, so a loop from
    ''' LowestIndex to HighestIndex visits all 16 grips and skips NoGrip.
    ''' </summary>
    A = 1
    Amin = 2
    Amax = 3
    B = 4
    Bmin = 5
    Bmax = 6
    C = 7
    Cmin = 8
    Cmax = 9
    D = 10
    Dmin = 11
    Dmax = 12
    SatMin = 13
    SatMax = 14
    LumMin = 15
    LumMax = 16
    HighestIndex = 16
  End Enum

  Public Enum GH_ColourWheelStyle
    Monochromatic = 10
    Bichromatic = 20
    Complementary = 21
    Trichromatic = 30
    Triad = 31
    Tetrachromatic = 40
    Tetrad = 41
  End Enum

  Public Enum GH_LegendType
    None = 0
    DiscreteVertical = 1
    DiscreteHorizontal = 2
    ''' <summary>
    ''' Smooth layouts start at 101 and discrete ones at 1, which keeps the two families apart.
    ''' </summary>
    SmoothVertical = 101
    SmoothHorizontal = 102
  End Enum

  Public Enum GH_MDSliderMode
    ''' <summary>
    ''' The leading underscore is there because a VB identifier cannot begin with a digit.
    ''' </summary>
    _2d = 0
    _3d = 1
  End Enum

  Public Enum GH_MarkupDashPattern
    Solid = 0
    Dot = 1
    Dash = 2
    DashDot = 3
    DoubleDash = 4
  End Enum

  Public Enum GH_QuickGraphSortOrder
    None = 0
    Ascending = 1
    Descending = 2
  End Enum

  Public Enum GH_SamplingFilter
    none = 0
    col = 1
    R = 10
    G = 11
    B = 12
    A = 13
    hue = 20
    sat = 21
    val = 22
  End Enum

  Public Enum GH_Synchronisation
    Unset = 0
    NotReferenced = 1
    MissingReference = 2
    UpToDate = 3
    OutOfDate = 4
  End Enum
End Namespace
