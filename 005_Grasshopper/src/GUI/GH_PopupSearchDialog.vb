Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
  ''' <summary>
  ''' The component search box the canvas opens over empty canvas: a text box at the base point
  ''' that lists the components whose names match what is typed (the component server's search,
  ''' best first). Enter places the chosen one at the base point, Escape closes the box.
  ''' </summary>
  Public Class GH_PopupSearchDialog
    Inherits Form

    Private ReadOnly m_query As New TextBox() With {.Dock = DockStyle.Top}
    Private ReadOnly m_hits As New ListBox() With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    Private m_proxies As IGH_ObjectProxy() = {}

    Public Sub New()
      FormBorderStyle = FormBorderStyle.None
      ShowInTaskbar = False
      StartPosition = FormStartPosition.Manual
      Size = New Size(Global_Proc.UiAdjust(250), Global_Proc.UiAdjust(200))
      Controls.Add(m_hits)
      Controls.Add(m_query)
      AddHandler m_query.TextChanged, AddressOf QueryTextChanged
      AddHandler m_query.KeyDown, AddressOf QueryKeyDown
    End Sub

    ''' <summary>
    ''' The screen point the box opens at; the chosen component is placed there.
    ''' </summary>
    Public Property BasePoint As Point

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
      MyBase.OnLoad(e)
      Location = BasePoint
      m_query.Select()
    End Sub

    Private Sub QueryTextChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim weights As Double() = Nothing
      If Instances.ComponentServer.FindObjects(m_query.Text.Split(" "c), CentralSettings.CanvasMaxSearchResults, m_proxies, weights) = 0 Then m_proxies = {}
      m_hits.Items.Clear()
      For Each proxy As IGH_ObjectProxy In m_proxies
        m_hits.Items.Add(proxy.Desc.Name)
      Next
      If m_hits.Items.Count > 0 Then m_hits.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Up and Down choose among the listed components, Enter places the chosen one, Escape closes.
    ''' </summary>
    Private Sub QueryKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Down
          If m_hits.SelectedIndex < m_hits.Items.Count - 1 Then m_hits.SelectedIndex += 1
        Case Keys.Up
          If m_hits.SelectedIndex > 0 Then m_hits.SelectedIndex -= 1
        Case Keys.Enter
          PlaceChosenComponent()
          Close()
        Case Keys.Escape
          Close()
        Case Else
          Return
      End Select
      e.Handled = True
    End Sub

    ''' <summary>
    ''' Adds the chosen component to the active canvas at the base point, as Edit > Create does.
    ''' </summary>
    Private Sub PlaceChosenComponent()
      Dim canvas As GH_Canvas = Instances.ActiveCanvas
      If canvas Is Nothing OrElse m_hits.SelectedIndex < 0 Then Return
      canvas.InstantiateNewObject(m_proxies(m_hits.SelectedIndex).CreateInstance(), canvas.Viewport.UnprojectPoint(canvas.PointToClient(BasePoint)), True)
      canvas.Refresh()
    End Sub
  End Class
End Namespace
