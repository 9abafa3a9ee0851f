' Wraps a MeshingParameters value in event arguments for handlers, and when the meshing dialog
' loads it applies the shared text rendering fix to its controls.
Imports System.Windows.Forms
Imports Rhino.Geometry

Namespace Grasshopper.GUI
Public Class GH_MeshingParametersEventArgs : Inherits EventArgs

  Private m_params As MeshingParameters
  Public Sub New(parameters As MeshingParameters)
    m_params = parameters
  End Sub

  Public ReadOnly Property MeshingParameters As MeshingParameters
    Get
      Return m_params
    End Get
  End Property

End Class

Public Class GH_MeshingParameterDialog

  Private Sub GH_MeshParameterDialog_Load(sender As Object, e As EventArgs) Handles Me.Load

    ' Runs from the Load event, so it applies to the controls that exist once the form is first
    ' shown.
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)

  End Sub

End Class
End Namespace
