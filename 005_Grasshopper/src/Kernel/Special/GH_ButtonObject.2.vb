' Renders a button object as a capsule button in a remote panel and turns a press-and-release into
' a solution update. MouseDown sets State and captures the mouse so that the matching MouseUp
' returns here. MouseUp then clears State, redraws and expires the solution.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports GH_IO
Imports GH_IO.Serialization
Imports Rhino
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Special
  Partial Public Class GH_ButtonObject
    Inherits GH_Param(Of IGH_Goo)
    Implements IRcpAwareObject

    Public Class GH_ButtonPublishProxy
      Inherits Grasshopper.GUI.RemotePanel.RcpDocumentObjectItem(Of GH_ButtonObject)

      Private Shared ReadOnly m_padding As New Size(2, 2)
      Public Overrides ReadOnly Property DesiredHeight As Integer
        Get
          ' The height is the capsule's own height plus 2 px of padding above and below.
          Return 2 * m_padding.Height + Grasshopper.GUI.Widgets.GH_CapsuleButton.DesiredHeight
        End Get
      End Property

      Public Overrides Sub Render(G As Graphics)
        Dim bounds As Rectangle = MyBounds
        ' The bounds shrink by the padding on every side, so a 100×30 item draws a 96×26 capsule
        ' offset by (2, 2).
        bounds.Inflate(-m_padding.Width, -m_padding.Height)
        Grasshopper.GUI.Widgets.GH_CapsuleButton.DrawControl(G, bounds, CObject.State, CObject.NickName, CObject.Parameters.Count)
      End Sub

      Public Overrides Function MouseDown(e As MouseEventArgs) As Canvas.GH_ObjectResponse
        If e.Button = MouseButtons.Left AndAlso MyBounds.Contains(e.Location) Then
          CObject.State = True
          Instances.RedrawCanvas()
          Return GH_ObjectResponse.Capture
        End If
        Return MyBase.MouseDown(e)
      End Function

      Public Overrides Function MouseUp(e As MouseEventArgs) As Canvas.GH_ObjectResponse
        ' Only a release that follows a press on this item (State True) acts. Neither the mouse
        ' button nor the cursor position is checked at release, so letting go anywhere still
        ' expires the solution.
        If CObject.State Then
          CObject.State = False
          Instances.RedrawCanvas()
          CObject.ExpireSolution(True)

          Return GH_ObjectResponse.Release
        End If
        Return MyBase.MouseUp(e)
      End Function
    End Class

  End Class
End Namespace
