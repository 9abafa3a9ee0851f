Namespace Grasshopper.GUI
  ''' <summary>
  ''' Thin progress strip shown under the banner while libraries load.
  ''' </summary>
  Public Class GH_ParseAssemblyProgressDialog
    Inherits Windows.Forms.Form

    Private ReadOnly m_bar As New Windows.Forms.ProgressBar With {.Dock = Windows.Forms.DockStyle.Fill}
    Private ReadOnly m_label As New Windows.Forms.Label With {.Dock = Windows.Forms.DockStyle.Left, .AutoSize = True}

    Public Sub New()
      FormBorderStyle = Windows.Forms.FormBorderStyle.None
      ShowInTaskbar = False
      StartPosition = Windows.Forms.FormStartPosition.Manual
      Controls.Add(m_bar)
      Controls.Add(m_label)
    End Sub

    Public Sub SetMaxSteps(ByVal count As Integer)
      m_bar.Minimum = 0
      m_bar.Maximum = Math.Max(1, count)
      m_bar.Value = 0
    End Sub

    ''' <summary>Advances one step and shows its description.</summary>
    Public Sub SetStep(ByVal description As String)
      If m_bar.Value < m_bar.Maximum Then m_bar.Value += 1
      m_label.Text = description
      Update()
    End Sub
  End Class
End Namespace
