' Where an item (object, layer, boundary...) takes its display colour from.
Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' Source of an item display colour. The values match the host's object colour sources, so one casts to the other.
  ''' </summary>
  Public Enum ItemColorSource
    ColorFromLayer = 0
    ColorFromObject = 1
    ColorFromMaterial = 2
    ColorFromParent = 3
  End Enum
End Namespace
