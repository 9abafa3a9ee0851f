Imports GH_IO.Transport

Namespace Grasshopper.Kernel.Expressions

  ''' <summary>
  ''' Specifies high level types of ParserToken.
  ''' </summary>
  Public Enum EH_ParserTokenClass

    ''' <summary>
    ''' Numbering starts at 1, so 0, the value of an unset variable, matches no member.
    ''' </summary>
    Keyword = 1
    Identifier
    Numeric
    Literal
    [Operator]
    Punctuation

  End Enum

End Namespace
