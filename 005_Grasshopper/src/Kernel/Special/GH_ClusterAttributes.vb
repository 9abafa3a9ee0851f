Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Attributes of a cluster: a double click opens the document inside it on the canvas, for
  ''' editing.
  ''' </summary>
  Public Class GH_ClusterAttributes
    Inherits Attributes.GH_ComponentAttributes

    Public Sub New(ByVal owner As GH_Cluster)
      MyBase.New(owner)
    End Sub

    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Dim document As GH_Document = DirectCast(Owner, GH_Cluster).InternalDocument
      If document Is Nothing Then Return MyBase.RespondToMouseDoubleClick(sender, e)
      Instances.DocumentServer.AddDocument(document)
      sender.Document = document
      Return GH_ObjectResponse.Handled
    End Function
  End Class
End Namespace
