Namespace Grasshopper.Documentation
  ''' <summary>
  ''' A piece of help content (text, paragraph, list, formatting or a collection of them); its
  ''' ToString gives the piece as HTML.
  ''' </summary>
  Public Interface IGH_Content
  End Interface
End Namespace
