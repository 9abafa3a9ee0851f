Namespace Grasshopper.GUI.Canvas.TagArtists
  ''' <summary>
  ''' A canvas decoration with a fixed ID that paints itself in the canvas channels.
  ''' </summary>
  Public Interface IGH_TagArtist
    ReadOnly Property ID() As Guid
    Sub Paint(ByVal canvas As GH_Canvas, ByVal channel As GH_CanvasChannel)
  End Interface
End Namespace
