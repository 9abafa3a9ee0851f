' Base for canvas decorations: each instance keeps the Guid given to its constructor as ID, while
' subclasses supply Paint for a given canvas and channel.
Namespace Grasshopper.GUI.Canvas.TagArtists
  Public MustInherit Class GH_TagArtist
    Implements IGH_TagArtist

    Private m_id As Guid
    Public MustOverride Sub Paint(ByVal canvas As GH_Canvas, ByVal channel As GH_CanvasChannel) Implements IGH_TagArtist.Paint
    Protected Sub New(ByVal id As Guid)
      m_id = id
    End Sub
    ''' <summary>
    ''' Gets the ID associated with this particular decoration.
    ''' </summary>
    Public ReadOnly Property ID() As Guid Implements IGH_TagArtist.ID
      Get
        Return m_id
      End Get
    End Property
  End Class
End Namespace
