' Draws tool strips and menus with the Rhino frame theme: a single shared renderer, built on a
' custom colour table with square corners, recolours arrows and item text by item state before the
' base renderer paints them.
Namespace Grasshopper.GUI.Theme
  Friend Class GH_ThemeRenderer
    Inherits ToolStripProfessionalRenderer

    Public Shared Instance As GH_ThemeRenderer = New GH_ThemeRenderer

    Private Sub New()
      MyBase.New(New GH_RhinoColorTable)
      Me.RoundedEdges = False
    End Sub

    ''' <summary>
    ''' Disabled wins over selection: a disabled item under the cursor still gets the disabled
    ''' colour.
    ''' </summary>
    Private Shared Function ItemForeColor(ByVal item As ToolStripItem) As Color
      If item.Enabled Then
        If item.Selected Then Return Rhino.UI.ThemeSettings.Frame.Text.HighlightHover.ToSD Else Return Rhino.UI.ThemeSettings.Frame.Text.Enabled.ToSD
      Else
        Return Rhino.UI.ThemeSettings.Frame.Text.Disabled.ToSD
      End If
    End Function

    Protected Overrides Sub OnRenderArrow(ByVal e As System.Windows.Forms.ToolStripArrowRenderEventArgs)

      e.ArrowColor = ItemForeColor(e.Item)
      MyBase.OnRenderArrow(e)

    End Sub

    Protected Overrides Sub OnRenderItemText(ByVal e As System.Windows.Forms.ToolStripItemTextRenderEventArgs)

      e.TextColor = ItemForeColor(e.Item)
      MyBase.OnRenderItemText(e)

    End Sub
  End Class
End Namespace
