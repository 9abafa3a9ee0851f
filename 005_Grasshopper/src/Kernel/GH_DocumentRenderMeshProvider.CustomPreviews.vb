Imports Grasshopper.Kernel.Components
Imports Grasshopper.Kernel.Special
Imports Rhino.Render.CustomRenderMeshes

Namespace Grasshopper.Kernel

  <DebuggerDisplay("{DisplayName}")>
  Partial Public NotInheritable Class GH_Document
    Implements GH_IO.GH_ISerializable, IDisposable, IComparable(Of GH_Document), IGH_DebugDescription


  End Class

  ''' <summary>
  ''' Document implementation of the Rhino RenderMeshProvider
  ''' </summary>
  Partial Public Class GH_DocumentRenderMeshProvider
    Inherits RenderMeshProvider

    ''' <summary>
    ''' Gets all custom preview components of the registered documents that should be included in the render.
    ''' </summary>
    Private Shared Iterator Function CustomPreviewComponents() As IEnumerable(Of GH_CustomPreviewComponent)
      Dim documents As List(Of GH_Document) = RenderMeshDocuments
      ' With no registered documents the sequence is empty.
      If documents.Count < 1 Then Return

      For Each document As GH_Document In documents
        ' Only top-level document objects are checked here, so components inside clusters are not
        ' returned.
        For Each obj As IGH_DocumentObject In document.Objects
          Dim component As GH_CustomPreviewComponent = TryCast(obj, GH_CustomPreviewComponent)
          If component Is Nothing OrElse component.Locked OrElse Not component.IncludeInRender OrElse Not component.ClippingBox.IsValid Then Continue For
          Yield component
        Next
      Next
    End Function

  End Class

End Namespace
