Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Graph
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports System.Runtime.Caching
Imports Grasshopper.GUI.Base

Namespace Grasshopper.Kernel.Special
  Public Class GH_ClusterAttributes_OBSOLETE
    Inherits GH_ComponentAttributes

    ''' <summary>
    ''' Create a new Cluster Attributes manager.
    ''' </summary>
    Public Sub New(owner As GH_Cluster_OBSOLETE)
      MyBase.New(owner)
    End Sub

    Private Function ClusterDocument() As GH_Document
      Dim cluster = DirectCast(Owner, GH_Cluster_OBSOLETE)
      Return cluster.InternalDocument
    End Function

    ''' <summary>
    ''' Any time this compound object is selected or deselected, all its contained members get the same selected state.
    ''' </summary>
    Public Overrides Property Selected As Boolean
      Get
        Return MyBase.Selected
      End Get
      Set(value As Boolean)
        ' Unchanged values return early, so the contained objects are only rewritten when this
        ' object's own state actually flips.
        If MyBase.Selected = value Then
          Return
        End If

        ' The own state is stored before the document check, so it still changes when there is no
        ' internal document.
        MyBase.Selected = value

        ' Ensure all contained objects have the same selected state as this object. That sounds tautological, but keep in mind that components
        ' can get unselected in the wild.
        Dim doc = ClusterDocument()
        If doc Is Nothing Then Return
        For Each obj In doc.Objects
          obj.Attributes.Selected = value
        Next
      End Set
    End Property

    Public Overrides ReadOnly Property TooltipEnabled As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides Sub SetupTooltip(point As PointF, e As GUI.GH_TooltipDisplayEventArgs)
      e.Title = Owner.NickName
      e.Text = Owner.Description
      e.Icon = Owner.Icon_24x24

      Dim doc = ClusterDocument()
      If doc Is Nothing Then
        e.Description = "Empty Cluster"
        Return
      End If

      Dim objects = New List(Of IGH_DocumentObject)
      For Each obj In doc.Objects
        ' Input and output hooks are left out of the preview so it shows only the cluster's
        ' working contents.
        If TypeOf obj Is GH_ClusterInputHook OrElse TypeOf obj Is GH_ClusterOutputHook Then Continue For
        objects.Add(obj)
      Next

      Dim diagram = New GH_DocDiagramPainter()
      diagram.IgnoreSelectedStates = True
      diagram.PaintDiagram(objects, 330, 180, 50)

      Dim bmp = diagram.Image
      If bmp IsNot Nothing Then
        Dim g = Graphics.FromImage(bmp)
        GH_GraphicsUtil.ShadowRectangle(g, New Rectangle(0, 0, bmp.Width, bmp.Height), 10, 50)
        Dim copyright = (DirectCast(Owner, GH_Cluster_OBSOLETE)).AuthorCopyright
        If Not String.IsNullOrEmpty(copyright) Then
          ' Alpha 120 of 255 gives a half-transparent black, so the note stays readable without
          ' hiding the diagram.
          Dim brush As New SolidBrush(Color.FromArgb(120, Color.Black))
          g.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
          ' Far/Far alignment inside a rectangle 3 pixels short of the right and bottom edges
          ' places the note in the bottom-right corner.
          g.DrawString(copyright, GH_FontServer.Small, brush, New Rectangle(0, 0, bmp.Width - 3, bmp.Height - 3), GH_TextRenderingConstants.StringFormat(StringAlignment.Far, StringAlignment.Far))
          brush.Dispose()
        End If
        g.Dispose()
      End If

      e.Diagram = diagram.Image
    End Sub

    ''' <summary>
    ''' Double clicking the OBSOLETE component opens its properties editor.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' Returning Handled means the canvas does no further double-click processing.
      DirectCast(Owner, GH_Cluster_OBSOLETE).DisplayClusterPropertiesEditor()
      Return GH_ObjectResponse.Handled
    End Function

  End Class
End Namespace
