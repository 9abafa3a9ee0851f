' Setting value types: _unknown -1, _null 0, then _boolean 1 through _rectangle 11.
Imports GH_IO.Transport
Namespace Grasshopper.Plugin
Public Enum EH_SettingsType As Integer
    _unknown = -1

    _null = 0

    _boolean
    _byte
    _integer
    _double
    _char
    _string

    _date

    _color

    _point
    _size
    _rectangle
End Enum
End Namespace
