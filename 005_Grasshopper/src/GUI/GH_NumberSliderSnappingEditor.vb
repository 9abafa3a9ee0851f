' Turns the snapping text box contents into snap entries, one per line, skipping blank lines.
Namespace Grasshopper.GUI
Public Class GH_NumberSliderSnappingEditor

  Public ReadOnly Property SnapLines As List(Of String)
    Get
      Dim snaps As New List(Of String)
      For Each line In SnappingTextBox.Lines
        If Not String.IsNullOrWhiteSpace(line) Then snaps.Add(line)
      Next
      Return snaps
    End Get
  End Property

End Class
End Namespace
