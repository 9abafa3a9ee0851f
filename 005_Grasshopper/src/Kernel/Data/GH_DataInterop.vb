Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Data
  ''' <summary>
  ''' Bundles named data trees into the bytes of a data file (*.ghdata): a binary archive whose
  ''' "Data" node holds the source component's id and one "Tree" chunk for each named tree.
  ''' </summary>
  Public NotInheritable Class GH_DataInterop
    ''' <summary>
    ''' Writes the trees into a data file's bytes. A tree whose name is blank, or that is missing, is
    ''' left out. False, with the reason in message, when the archive cannot be written.
    ''' </summary>
    Public Function TreesToDataFile(source As Guid, names As String(), trees As GH_Structure(Of IGH_Goo)(), <Runtime.InteropServices.Out> ByRef data As Byte(), <Runtime.InteropServices.Out> ByRef message As String) As Boolean
      data = Nothing
      message = String.Empty
      Dim archive As New GH_IO.Serialization.GH_Archive()
      Dim root = archive.CreateTopLevelNode("Data")
      root.SetGuid("Source", source)
      Dim count As Integer = 0
      For i As Integer = 0 To names.Length - 1
        If String.IsNullOrWhiteSpace(names(i)) OrElse trees(i) Is Nothing Then Continue For
        Dim chunk = root.CreateChunk("Tree", count)
        chunk.SetString("Name", names(i))
        If Not trees(i).Write(chunk.CreateChunk("Structure")) Then
          message = "The data of '" & names(i) & "' could not be written."
          Return False
        End If
        count += 1
      Next
      root.SetInt32("TreeCount", count)
      data = archive.Serialize_Binary()
      Return data IsNot Nothing
    End Function
  End Class
End Namespace
