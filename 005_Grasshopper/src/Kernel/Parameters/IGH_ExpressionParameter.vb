Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Implemented by parameters that post-process their data with an expression.
  ''' </summary>
  Public Interface IGH_ExpressionParameter
    Inherits IGH_Param
    ''' <summary>
    ''' Gets or sets the expression; Nothing or empty means no expression.
    ''' </summary>
    Property Expression As String
  End Interface
End Namespace
