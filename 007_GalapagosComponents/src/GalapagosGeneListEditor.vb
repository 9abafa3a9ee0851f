' On load, Grasshopper's text rendering fix is applied to the editor's controls, and the decimal
' slider keeps the minimum and maximum scrollers at the same number of decimal places.
Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Attributes

Public Class GalapagosGeneListEditor

    Private Sub GalapagosGeneListEditor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    End Sub

    Private Sub DecimalSlider_ValueChanged(ByVal sender As System.Object, ByVal e As Grasshopper.GUI.Base.GH_SliderEventArgs) Handles DecimalSlider.ValueChanged
        ' CInt rounds the slider value, so 2.6 gives both scrollers 3 decimal places.
        Me.MinimumScroller.DecimalPlaces = CInt(Me.DecimalSlider.Value)
        Me.MaximumScroller.DecimalPlaces = CInt(Me.DecimalSlider.Value)
    End Sub
End Class
