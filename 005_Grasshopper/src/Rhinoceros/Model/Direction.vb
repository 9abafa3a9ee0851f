' Declares a friend enumeration with four members, N, E, S and W, which take the default values 0
' to 3.
Namespace Grasshopper.Rhinoceros.Model

  Friend Enum Direction
    N
    E
    S
    W
  End Enum

End Namespace
