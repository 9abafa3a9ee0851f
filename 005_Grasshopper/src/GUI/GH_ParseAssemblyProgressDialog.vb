Namespace Grasshopper.GUI
  ''' <summary>
  ''' Thin progress strip shown under the banner while libraries load.
  ''' </summary>
  Public Class GH_ParseAssemblyProgressDialog
    Inherits Windows.Forms.Form

    Private ReadOnly m_bar As New GH_ProgressBar With {.Dock = Windows.Forms.DockStyle.Fill}

    Public Sub New()
      FormBorderStyle = Windows.Forms.FormBorderStyle.None
      ShowInTaskbar = False
      StartPosition = Windows.Forms.FormStartPosition.Manual
      Controls.Add(m_bar)
    End Sub

    Public Sub SetMaxSteps(ByVal count As Integer)
      m_bar.SetMaxSteps(count)
    End Sub

    ''' <summary>Advances one step and shows its description.</summary>
    Public Sub SetStep(ByVal description As String)
      m_bar.SetStep(m_bar.CurrentStep + 1, description)
      m_bar.Refresh()
    End Sub
  End Class
End Namespace
