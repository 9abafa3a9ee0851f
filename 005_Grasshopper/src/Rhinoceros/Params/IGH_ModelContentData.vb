' Interface of the model data goo that stands for a piece of content of the host model (layer, material, linetype...).
Namespace Grasshopper.Rhinoceros.Params
  ''' <summary>
  ''' Model data that stands for model content: ContentId is its id in the document as text, Nothing when not in a document.
  ''' </summary>
  Public Interface IGH_ModelContentData
    Inherits IGH_ModelData, Grasshopper.Kernel.Types.IGH_ReferencedData

    ReadOnly Property ContentId As String
    Function ToAttributes(keepId As Boolean, Optional frozen As Boolean = False) As ModelContent.Attributes
  End Interface
End Namespace
