' Publishes a button object as a fixed-height row on a remote panel. The row draws the owner's own
' button box, and a left mouse press flips the owner's phase, clears its cached drawing and
' expires its solution, so the press alone triggers recomputation.
Imports System.ComponentModel
Imports System.ComponentModel.Design

Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports System.Windows.Forms
Imports Grasshopper.GUI.GH_ButtonObjectUI

Namespace Grasshopper.Kernel.Special

  Partial Public Class GH_ButtonObject
    Inherits GH_Param(Of IGH_Goo)
    Implements IRcpAwareObject
#Region " Publishing "

    Public Class GH_ButtonPublishProxy
      Inherits Grasshopper.GUI.RemotePanel.RcpDocumentObjectItem(Of GH_ButtonObject)

      Public Overrides ReadOnly Property DesiredHeight As Integer
        Get
          ' Fixed row height in pixels, independent of the owner's button size.
          Return 18
        End Get
      End Property

      Public Overrides Sub Render(G As Graphics)
        Dim button_rect As rectangle = Owner.ButtonBoundingBox
        ' Drawing is delegated to the owner, so the row and the canvas button share the same box
        ' and appearance.
        Owner.RenderButtonBox(G, button_rect)
      End Sub

      Public Overrides Function MouseDown(e As MouseEventArgs) As GH_ObjectResponse
        ' Only the left button toggles; any other button is ignored so the host can process it.
        If e.Button = MouseButtons.Left Then
          ToggleState()
          Return GH_ObjectResponse.Handled
        End If
        Return GH_ObjectResponse.Ignore
      End Function

      Public Overrides Function MouseUp(e As MouseEventArgs) As GH_ObjectResponse
        ' Releasing the mouse does nothing, so each press toggles exactly once.
        Return GH_ObjectResponse.Ignore
      End Function

      Private Sub ToggleState()
        ' If the owner currently yields True the phase becomes 0, otherwise it becomes 1.
        Owner.Phase = If(Owner.GetValue, 0, 1)
        Owner.ExpireGuiCache()
        ' The GUI cache is expired before the solution so the redrawn button reflects the new
        ' phase.
        Owner.ExpireSolution(True)
      End Sub

    End Class

#End Region

  End Class

End Namespace
