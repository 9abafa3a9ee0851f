Imports GH_IO.Transport

Namespace Grasshopper.Kernel.Expressions

  ''' <summary>
  ''' Known low level variant types.
  ''' </summary>
  Public Enum EH_VariantType
    ''' <summary>
    ''' Every member except Null is a distinct power of two (1, 2, 4, 8, 16, 32), so each one maps
    ''' to a single bit.
    ''' </summary>
    [Null] = 0

    [Boolean] = 1
    [Integer] = 2
    [Double] = 4
    [String] = 8

    Point = 16

    Plane = 32
  End Enum

  ''' <summary>
  ''' Tries to use the generic script types.
  ''' </summary>
  Public Enum EH_ScriptVariantType
    ''' <summary>
    ''' Numbering here is independent of EH_VariantType. For example, double is 3 here but 4 there,
    ''' so convert between them by name, not by cast.
    ''' </summary>
    [nothing] = 0
    [boolean] = 1
    [integer] = 2
    [double] = 3
    [string] = 5
    datetime = 6
    point = 10
    vector = 11
    plane = 12
    [object] = 20
  End Enum

End Namespace
