' Supplies the expression parser's shared constants: character classes for the tokenizer, operator
' placement, precedence levels, token classes and two sets of variant-type tags for script and
' parser values.
Namespace Grasshopper.Kernel.Expressions
  Public Enum GH_CharType As Byte
    undefined = 0
    whitespace = 1
    dot = 2
    comma = 3
    colon = 4
    semicolon = 5
    continuation = 6
    newline = 7

    ''' <summary>
    ''' Members sit in separate bands, with punctuation from 0, operators and brackets from
    ''' &amp;H14, string parts from &amp;H32 and comment parts from &amp;H3C, leaving gaps between
    ''' the groups.
    ''' </summary>
    [operator] = &H14
    parenthesis_open = &H15
    parenthesis_close = &H16
    bracket_open = &H17
    bracket_close = &H18
    stringstart = &H32
    stringend = &H33
    stringbody = &H34
    commentstart = &H3C
    commentend = &H3D
    commentbody = &H3E
  End Enum


  Public Enum GH_OperatorType
    UnaryOnLeft
    UnaryOnRight
    Binary
  End Enum
  Public Enum GH_ParserPrecedence
    ''' <summary>
    ''' Invalid is -1 and None is 0, so Level0 through Level5 carry the values 1 to 6.
    ''' </summary>
    Invalid = -1
    None = 0
    Level0 = 1
    Level1 = 2
    Level2 = 3
    Level3 = 4
    Level4 = 5
    Level5 = 6
  End Enum

  Public Enum GH_ParserTokenClass
    Keyword = 1
    Identifier = 2
    Numeric = 3
    Literal = 4
    [Operator] = 5
    Punctuation = 6
  End Enum
  Public Enum GH_ScriptVariantType
    [nothing] = 0
    [boolean] = 1
    [integer] = 2
    [double] = 3
    [string] = 5
    datetime = 6
    point = 10
    vector = 11
    plane = 12

    [object] = &H14
  End Enum

  Public Enum GH_VariantType
    unknown = -1
    [null] = 0
    [bool] = 1
    [int] = 2
    ''' <summary>
    ''' Apart from unknown and null, each member is a distinct power of two.
    ''' </summary>
    [double] = 4
    [string] = 8
    point = 16
    plane = 32
    complex = 64
  End Enum
End Namespace
