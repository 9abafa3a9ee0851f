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
        ' Components inside previewed clusters are returned as well.
        For Each component As GH_CustomPreviewComponent In RenderedComponents(document)
          Yield component
        Next
      Next
    End Function

    ''' <summary>
    ''' The custom preview components of a document that take part in the render, then those of
    ''' its clusters that are neither locked nor hidden and preview their content, at any depth.
    ''' </summary>
    Private Shared Iterator Function RenderedComponents(ByVal document As GH_Document) As IEnumerable(Of GH_CustomPreviewComponent)
      For Each obj As IGH_DocumentObject In document.Objects
        Dim component As GH_CustomPreviewComponent = TryCast(obj, GH_CustomPreviewComponent)
        If component Is Nothing OrElse component.Locked OrElse Not component.IncludeInRender OrElse Not component.ClippingBox.IsValid Then Continue For
        Yield component
      Next
      For Each obj As IGH_DocumentObject In document.Objects
        Dim cluster As GH_Cluster = TryCast(obj, GH_Cluster)
        If cluster Is Nothing OrElse cluster.Locked OrElse cluster.Hidden OrElse Not cluster.PreviewContent OrElse cluster.InternalDocument Is Nothing Then Continue For
        For Each child As GH_CustomPreviewComponent In RenderedComponents(cluster.InternalDocument)
          Yield child
        Next
      Next
    End Function

  End Class

End Namespace
