Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types

''' <summary>
''' Kernel special objects of part 005 solved in a document: the data recorder.
''' </summary>
Public Class KernelExtraTests

  <Fact>
  Public Sub DataRecorderKeepsTheNewestValuesOfEachSolution()
    Dim document As New GH_Document() With {.Enabled = True}
    Dim source As New Param_Number()
    document.AddObject(source, False)
    Dim recorder As New GH_DataRecorder()
    document.AddObject(recorder, False)
    recorder.AddSource(source)
    recorder.DataLimit = 2

    For Each value As Double In New Double() {1, 2, 3}
      source.PersistentData.Clear()
      source.PersistentData.Append(New GH_Number(value))
      source.ExpireSolution(False)
      document.NewSolution(False)
    Next
    ' Only the newest two of the three recorded values are given.
    Assert.Equal("2,3", String.Join(",", recorder.VolatileData.AllData(False).Select(Function(g) g.ToString())))

    ' With recording off, a new value is not added; clearing empties the record.
    recorder.RecordData = False
    source.PersistentData.Clear()
    source.PersistentData.Append(New GH_Number(4))
    source.ExpireSolution(False)
    document.NewSolution(False)
    Assert.Equal("2,3", String.Join(",", recorder.VolatileData.AllData(False).Select(Function(g) g.ToString())))
    recorder.DestroyRecordedData()
    recorder.ExpireSolution(False)
    document.NewSolution(False)
    Assert.Equal(0, recorder.VolatileData.DataCount)
  End Sub

End Class
