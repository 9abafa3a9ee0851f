Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' An object that stands in a document for one whose type could not be loaded. It keeps the
  ''' archive chunk of the original, so saving the document writes the original back unchanged.
  ''' </summary>
  Friend Interface IGH_PlaceholderObject
    Inherits IGH_DocumentObject
    ''' <summary>Gets the library the original object came from.</summary>
    ReadOnly Property PluginInfo As GH_Document.PluginInfo
    ''' <summary>Gets the archive chunk the original object was read from.</summary>
    ReadOnly Property OriginalChunk As GH_Chunk
  End Interface
End Namespace
