' Byte-sized character classes for expression text, in bands: separators 1 to 7, operators and
' brackets 20 to 24, string parts 50 to 52, comment parts 60 to 62.
Imports GH_IO.Transport

Namespace Grasshopper.Kernel.Expressions

  Public Enum EH_CharType As Byte
    undefined = 0
    whitespace = 1
    dot = 2
    comma = 3
    colon = 4
    semicolon = 5
    continuation = 6
    newline = 7
    [operator] = 20
    parenthesis_open = 21
    parenthesis_close = 22
    bracket_open = 23
    bracket_close = 24
    stringstart = 50
    stringend = 51
    stringbody = 52
    commentstart = 60
    commentend = 61
    commentbody = 62
  End Enum

End Namespace
