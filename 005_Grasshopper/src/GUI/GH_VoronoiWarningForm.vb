' Declares a warning form whose Load handler does nothing.
Namespace Grasshopper.GUI
Public Class GH_VoronoiWarningForm
    Private Sub GH_VoronoiWarningForm__Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
End Namespace
