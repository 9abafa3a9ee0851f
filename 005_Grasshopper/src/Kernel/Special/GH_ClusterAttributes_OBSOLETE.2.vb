' Component attributes for old clusters. The tooltip is forced on and gets a line saying clusters
' cannot be edited, every double click is ignored, and Selected simply forwards to the base.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports System.Windows.Forms


Namespace Grasshopper.Kernel.Special

  Public Class GH_ClusterAttributes_OBSOLETE
    Inherits GH_ComponentAttributes

    Public Sub New(ByVal owner As IGH_Component)
      MyBase.New(owner)
    End Sub

    Public Overrides Property Selected() As Boolean
      Set(ByVal value As Boolean)
        MyBase.Selected = value

      End Set
      Get
        Return MyBase.Selected
      End Get
    End Property

    Public Overrides ReadOnly Property TooltipEnabled() As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides Sub SetupTooltip(ByVal point As PointF, ByVal e As GH_TooltipDisplayEventArgs)

      MyBase.SetupTooltip(point, e)

      ' The note is appended on a new line after whatever description the base set.
      e.Description = e.Description & vbLf & "Clusters cannot be edited"
    End Sub

    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

      ' Returning Ignore for every double click keeps the base double-click handling from running.
      Return GH_ObjectResponse.Ignore
    End Function

  End Class
End Namespace
