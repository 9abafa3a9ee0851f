Imports GH_IO.Transport

Namespace Grasshopper.Kernel.Expressions

  ''' <summary>
  ''' Specifies what kind of operator this is.
  ''' </summary>
  Public Enum EH_OperatorType

    ''' <summary>
    ''' UnaryOnLeft is 0 and is the default value.
    ''' </summary>
    UnaryOnLeft

    UnaryOnRight

    Binary

  End Enum

End Namespace
