Namespace Grasshopper.Kernel.Graphs
  ''' <summary>
  ''' A fixed table of pseudo-random values between 0 and 1, read by integer index. The table is
  ''' the same in every session, so noise graphs evaluate alike after a document is reopened.
  ''' </summary>
  Public NotInheritable Class GH_NoiseTable
    Private Sub New()
    End Sub

    Private Shared ReadOnly m_table As Double() = CreateTable(1024, 1234)

    Private Shared Function CreateTable(ByVal count As Integer, ByVal seed As Integer) As Double()
      Dim random As New Random(seed)
      Dim table(count - 1) As Double
      For i As Integer = 0 To count - 1
        table(i) = random.NextDouble()
      Next
      Return table
    End Function

    ''' <summary>
    ''' Gets the value at the index. Indices outside the table wrap around it, also negative ones.
    ''' </summary>
    Public Shared Function Sample(ByVal index As Integer) As Double
      Dim i As Integer = index Mod m_table.Length
      If i < 0 Then i += m_table.Length
      Return m_table(i)
    End Function
  End Class
End Namespace
