Imports GH_IO.Serialization

Imports System

Namespace Grasshopper.Kernel.Special

  Public Enum EH_SamplingFilter
    ''' <summary>No sampling (invalid).</summary>
    none = 0

    ''' <summary>Colour sampling.</summary>
    R = 10
    G = 11
    B = 12
    A = 13

    ''' <summary>
    ''' col is 1, which lies numerically between none and the channel values even though it is
    ''' declared after them.
    ''' </summary>
    col = 1
    ''' <summary>Hue sampling.</summary>
    hue = 20
    sat = 21
    val = 22

  End Enum

End Namespace
