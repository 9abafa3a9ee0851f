' Lists the named colours available to the HTML formatter palette.
Namespace Grasshopper.GUI.HTML
Public Enum EH_HtmlFormatterPalette
    Black
    Gray
    White
    Red
    Green
    Blue
    Yellow
    Cyan
    Magenta
End Enum
End Namespace
