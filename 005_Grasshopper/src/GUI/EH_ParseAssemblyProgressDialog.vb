' A hidden progress dialog that appears only once the first step is reported. SetMaxSteps should
' size the bar before work starts, and each SetStep call then advances it.
Namespace Grasshopper.GUI
  Partial Public Class EH_ParseAssemblyProgressDialog
    Inherits System.Windows.Forms.Form

#Region " Form overrides "
    Private Sub EH_ParseAssemblyProgressDialog_Load(ByVal sender As Object, _
                                                    ByVal e As System.EventArgs) _
                                                    Handles Me.Load
      EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
      ' The height is forced to 50 pixels on every load, whatever the designer set.
      Me.Height = 50
    End Sub
#End Region

#Region " Methods "
    Public Sub SetMaxSteps(ByVal Steps As Integer)
      barProgress.SetMaxSteps(Steps)
    End Sub
    Public Sub SetStep(ByVal Text As String)
      ' Each call advances exactly one step past the bar's current step.
      barProgress.SetStep(barProgress.CurrentStep + 1, Text)
      barProgress.Refresh()
      ' On the first step, Wait(0) and DoEvents let the new window paint before the caller's work
      ' continues.
      If Not Me.Visible Then
        Me.Show()
        RMA.Rhino.RhUtil.RhinoApp().Wait(0)
        System.Windows.Forms.Application.DoEvents()
      End If
    End Sub
#End Region
  End Class
End Namespace
