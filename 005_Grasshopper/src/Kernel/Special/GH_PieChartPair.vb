' Pairs a text tag with an integer value.
Namespace Grasshopper.Kernel.Special
  Public Class GH_PieChartPair
    Public tag As String
    Public val As Integer

    Sub New(n_tag As String, n_valence As Integer)
      tag = n_tag
      val = n_valence
    End Sub

  End Class
End Namespace
