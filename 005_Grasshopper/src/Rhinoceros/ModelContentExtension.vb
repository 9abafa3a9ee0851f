' Forwards pull and push calls on model content to that content's ContentEnabler, passing the
' content along where the enabler takes it. Only PullContent is an extension method; the other two
' are ordinary module functions.
Imports Rhino

Namespace Grasshopper.Rhinoceros
  Friend Module ModelContentExtension
    Public Function PullReference(modelContent As IGH_ModelContent, document As RhinoDoc) As Boolean
      Return modelContent.ContentEnabler.PullReference(modelContent, document)
    End Function
    <System.Runtime.CompilerServices.Extension>
    Public Function PullContent(modelContent As IGH_ModelContent, id As ModelContentId) As IGH_ModelContent
      Return modelContent.ContentEnabler.PullContent(id)
    End Function
    Public Function PushContent(modelContent As IGH_ModelContent, context As PushContentContext, ByRef contentId As String) As Boolean
      Return modelContent.ContentEnabler.PushContent(modelContent, context, contentId)
    End Function
  End Module
End Namespace
